using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CWizConfig = ConfigProg.Wizard.WizardHost.CWizConfig;
using TalneFen;

namespace ConfigProg.Wizard
{
    public interface IWizardPage
    {
        /// <summary>
        /// In case you need some parametrised initialisation. Can probably be done within the Load method otherwise
        /// </summary>
        void Load(CWizConfig oWizConfig);
        void Save();
        void Cancel();
        bool IsBusy { get; }
        UserControl Content { get; }
        int Step { get; set; }
        String StepLabel { get; }
        /// <summary>
        /// Lists the mail server types this page applies to.
        /// </summary>
        List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }
        bool PageValid { get; }
        String ValidationMessage { get; }
    }

    /// <summary>
    /// Marks where a page sits in the wizard sequence, which only the first, last or any page
    /// between them can be.
    /// </summary>
    public enum WizardPageLocation { Start, Middle, End}
}
