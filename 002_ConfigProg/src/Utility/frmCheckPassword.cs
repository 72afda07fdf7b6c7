/*
 * Asks for a password and closes with OK only when the typed text equals the one passed to the
 * constructor. Each wrong entry raises a counter shown in a red label, and the third wrong entry
 * closes the dialog with Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;

namespace ConfigProg.Utility
{
    public partial class frmCheckPassword : Form
    {
        private string mstrPassword;
        private int mintTries;

        public frmCheckPassword(string strAccountLabel, string strPassword)
        {
            InitializeComponent();
            // The resource caption is a format template whose first placeholder takes the account
            // label.
            Text = string.Format(Text, strAccountLabel);
            mstrPassword = strPassword;            
            cmdCancel.Text = Resources.GEN_Cancel;
            // Keeps the original label text in Tag as a template, so each failure formats it
            // afresh; for example, a second wrong try formats it with 2.
            lbIncorrectPassword.Tag = lbIncorrectPassword.Text;
        }
        
        private void cmdOK_Click(object sender, System.EventArgs e)
        {            
            if (string.Equals(uctlPwd.txtPassword.Text, mstrPassword))
            {
                DialogResult = DialogResult.OK;
                Close();
            }
            else
            {
                mintTries++;                
                lbIncorrectPassword.Visible = true;
                lbIncorrectPassword.Text = string.Format((string)lbIncorrectPassword.Tag, mintTries);
                if (mintTries >= 3)
                {
                    DialogResult = DialogResult.Cancel;
                    Close();
                }
            }
        }

        private void frmCheckPassword_Shown(object sender, System.EventArgs e)
        {
            if (Owner != null)
                Icon = Owner.Icon;
        }
    }
}
