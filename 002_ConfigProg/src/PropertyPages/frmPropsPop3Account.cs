// TODO issue 9/10: page not written yet
using System;
using System.Windows.Forms;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    public class frmPropsPop3Account : Form
    {
        public frmPropsPop3Account(CPmgConfig oPmgConfig, CPop3Account oPop3Account) { PPop3Account = oPop3Account; }
        public event EventHandler RecipientsChanged;
        public CPop3Account PPop3Account { get; private set; }
        public Form PfrmMessageRouting { get; set; }
        public bool MCheckIfDirtyAndUpdate(string strCaption) { return true; }
        public static void M_Check4UnroutableDest(Form frmOwner, CPop3Account oPop3Account, CRecipients oRecipients, bool f1, bool f2) { }
    }
}
