// TODO issue 9/10: page not written yet
using System.Collections.Generic;
using System.Windows.Forms;
using TalneFen;

namespace ConfigProg.Wizard
{
    public class uctl03Outgoing : UserControl, IWizardPage
    {
        public void Load(WizardHost.CWizConfig oWizConfig) { }
        public void Save() { }
        public void Cancel() { }
        public bool IsBusy { get; }
        public UserControl Content { get { return this; } }
        public int Step { get; set; }
        public string StepLabel { get; }
        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }
        public bool PageValid { get; }
        public string ValidationMessage { get; }
    }
}
