/*
 * A wizard page that collects one POP3 account (server, SSL option, user name, password,
 * keep-on-server flag) and writes it into the shared wizard configuration. Load must run first,
 * because it stores the configuration object that Save writes into. PageValid trims and checks the
 * inputs in place, records a message that the host reads through ValidationMessage, and moves
 * focus to the first bad field. The connection-test button runs the same check before it opens a
 * test dialog.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using CWizConfig = ConfigProg.Wizard.WizardHost.CWizConfig;
using GenUtilC;
using TalneFen;
using ConfigProg.Utility;

namespace ConfigProg.Wizard
{
    public partial class uctl05Pop3Account : UserControl, IWizardPage
    {
        /// <summary>
        /// Shared wizard configuration set by Load; Save dereferences it without a null check.
        /// </summary>
        private CWizConfig moWizConfig;
        /// <summary>
        /// Only PageValid sets this, and a later check that passes leaves the earlier text in
        /// place.
        /// </summary>
        private string mstrValidationMessage;

        public uctl05Pop3Account()
        {
            InitializeComponent();
        }

        public UserControl Content
        {
            get { return this; }
        }

        public void Load(CWizConfig oWizConfig)
        {
            moWizConfig = oWizConfig;

            // The SSL control can be used only when the license allows SSL; otherwise it keeps its
            // designer default of no SSL.
            uctlSslOption.Enabled = oWizConfig.PLicensePmg.P_AllowSSL;

            lbUsername.Text = Properties.Resources.GEN_Username;
            lbPassword.Text = Properties.Resources.GEN_Password;
            cmdTryConnection.Text = Properties.Resources.GEN_TryConnection;
        }

        public void Save()
        {
            // The account is created on the first save and reused afterwards, so saving again
            // overwrites the same account.
            if (moWizConfig.PFirstPop3Account == null)
            {
                moWizConfig.PFirstPop3Account = new CPop3Account();
            }

            moWizConfig.PFirstPop3Account.PPop3Server = txtPop3Server.Text;
            // The user never enters a port; it is the default port for the chosen SSL option.
            moWizConfig.PFirstPop3Account.PintPop3Port = uctlSslOption.PDefaultPortForSelectedOption;
            moWizConfig.PFirstPop3Account.PSslOption = uctlSslOption.PSelectedOption;
            moWizConfig.PFirstPop3Account.PPop3UserName = txtUsername.Text;
            moWizConfig.PFirstPop3Account.PPop3Password = uctlPop3Password.txtPassword.Text;
            moWizConfig.PFirstPop3AccountDontDelete = chkDontDelete.Checked;
        }

        public void Cancel()
        {
        }

        public Boolean IsBusy
        {
            get { return false; }
        }

        public String ValidationMessage
        {
            get { return mstrValidationMessage; }
        }

        public Int32 Step { get; set; }

        public String StepLabel
        {
            get { return lbStep.Text; }
        }

        public List<CInternalMailServer.SmtpServerType> RelevantForServerType { get; set; }

        /// <summary>
        /// Reading this trims the text boxes and moves focus. Checks run in order (host present,
        /// host a valid DNS name, user name and password non-empty), and the first failure decides
        /// the message. The password is not trimmed.
        /// </summary>
        public Boolean PageValid
        {
            get
            {
                txtPop3Server.Text = txtPop3Server.Text.Trim();
                if (String.IsNullOrEmpty(txtPop3Server.Text))
                {
                    mstrValidationMessage = Properties.Resources.POP3ACCNT_NeedHostName;
                    txtPop3Server.Focus();
                    return false;
                }

                String strError;
                // On failure, the error text from the DNS-name check becomes the validation
                // message unchanged.
                if (CInetMail.ValidDnsName(txtPop3Server.Text, true, out strError) == false)
                {
                    mstrValidationMessage = strError;
                    txtPop3Server.Focus();
                    return false;
                }

                txtUsername.Text = txtUsername.Text.Trim();
                if (String.IsNullOrEmpty(txtUsername.Text) || String.IsNullOrEmpty(uctlPop3Password.txtPassword.Text))
                {
                    mstrValidationMessage = Properties.Resources.POP3ACCNT_MissingCredentials;
                    txtUsername.Focus();
                    return false;
                }

                return true;
            }
        }

        private void cmdTryConnection_Click(object sender, System.EventArgs e)
        {
            if (PageValid)
            {
                // The test uses the same values Save would store, but allows all SSL versions and
                // cipher suites for this test only.
                frmTryConnection frm = new frmTryConnection(this.FindForm());
                COptions oOptions = new COptions();
                oOptions.PAllowAllSslCipherSuites = true;
                oOptions.PAllowAllSslVersions = true;
                frm.MCheckPop3Connection(txtPop3Server.Text, uctlSslOption.PSelectedOption, uctlSslOption.PDefaultPortForSelectedOption, txtUsername.Text, uctlPop3Password.txtPassword.Text, oOptions, false);
                return;
            }

            // Reached only when validation fails; it shows the message PageValid just set, titled
            // with the host form's caption.
            System.Windows.Forms.MessageBox.Show(this.FindForm(), mstrValidationMessage, this.FindForm().Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
        }
    }
}
