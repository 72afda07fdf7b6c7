/*
 * Wizard page that edits the settings of the mail server incoming mail is passed to: the server
 * type, whether it runs on this machine, its host, its port (default or specified), SSL and SMTP
 * authentication. Load copies values from the shared CWizConfig into the controls, and Save writes
 * them back to the same object. Load must run before Save, because moWizConfig is assigned only
 * there. PageValid, Save and the Try Connection button all derive host and port through
 * CurrentSendto and CurrentSendToPort, so what is checked, tested and saved is computed the same
 * way. Event handlers keep control enablement, layout and the default-port label in step with the
 * user's choices.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using static TalneFen.CInternalMailServer;
using GenUtilC;
using ConfigProg.Utility;
using ConfigProg.Properties;


namespace ConfigProg.Wizard
{
    /// <summary>
    /// Represents the mail server settings page of the Wizard.
    /// </summary>
    public partial class uctl02MailServer : UserControl, IWizardPage
    {
        public uctl02MailServer()
        {
            InitializeComponent();

            // Reading Handle creates the text box's window handle if it does not exist yet, so the
            // digit restriction can be applied inside the constructor.
            CUtil.TextboxRestrictToNumbers(txtSendIncomingToPortSpec.Handle);

            // The designer text is kept in Tag as a format template, because Load and
            // uctlSSL_SettingsChanged overwrite Text with the formatted port; without this, the
            // placeholder would be lost after the first format.
            radioSendIncomingToPortDefault.Tag = radioSendIncomingToPortDefault.Text;
            lbUsername.Text = Resources.GEN_Username;
            lbPassword.Text = Resources.GEN_Password;
            cmdTryConnection.Text = Resources.GEN_TryConnection;
        }

        #region IWizardPage Members

        public UserControl Content
        {
            get { return this; }
        }

        public void Load(WizardHost.CWizConfig oWizConfig)
        {
            this.moWizConfig = oWizConfig;

            this.cmbServerType.DataSource = CMailServerType.PList(oWizConfig.PIsInitialConfiguration);
            this.cmbServerType.DisplayMember = "PName";

            // Setting DataSource selects the first item, so the selection is cleared first. If no
            // listed type matches the stored one, nothing stays selected and PageValid reports
            // YMS_SelectServerType.
            this.cmbServerType.SelectedItem = null;
            foreach (CMailServerType item in this.cmbServerType.DataSource as List<CMailServerType>)
            {
                if (item.PType == oWizConfig.PInternalMailServer.P_ServerType)
                {
                    this.cmbServerType.SelectedItem = item;
                    break;
                }
            }
            this.txtSendIncomingTo.Text = oWizConfig.PInternalMailServer.P_strSendIncomingTo;
            // The local/remote choice is restored only outside the initial configuration;
            // otherwise both radios keep their designer state.
            if (!this.moWizConfig.PIsInitialConfiguration)
            {
                this.radioIsLocal.Checked = oWizConfig.PInternalMailServer.P_IsLocal;
                // Setting radioIsLocal to false does not check its sibling, so radioNotLocal is
                // checked explicitly.
                if (!oWizConfig.PInternalMailServer.P_IsLocal)
                    this.radioNotLocal.Checked = true;
            }

            // A stored port of 0 means "use the default for the SSL option". For example, 0 checks
            // the default radio, while 2525 checks the specified radio and fills in "2525".
            this.radioSendIncomingToPortDefault.Checked = oWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig == 0;
            this.radioSendIncomingToPortSpec.Checked = !(oWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig == 0);
            if (this.radioSendIncomingToPortSpec.Checked)
                this.txtSendIncomingToPortSpec.Text = oWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig.ToString();

            if (this.moWizConfig.PLicensePmg.P_AllowSSL)
                this.uctlSSL.PSelectedOption = oWizConfig.PInternalMailServer.P_enumUseSSL;
            else
            {
                // Without the licence flag, SSL is forced to NoSSL and the control is locked, so
                // Save stores NoSSL.
                this.uctlSSL.PSelectedOption = RenroLin.C_SmtpClient.SSLOption.NoSSL;
                this.uctlSSL.Enabled = false;
            }
            // This runs after PSelectedOption is set, so the default branch of CurrentSendToPort
            // and the label below use the chosen option's default port.
            this.uctlSSL.PCurrentPort = CurrentSendToPort();
            this.radioSendIncomingToPortDefault.Text = string.Format(this.radioSendIncomingToPortDefault.Tag as string,
                                                                     this.uctlSSL.PDefaultPortForSelectedOption);

            this.chkSmtpAuth.Checked = CConfig.SmtpAuthToBool(oWizConfig.PInternalMailServer.P_enumSmtpAuth);
            this.txtSmtpUser.Text = oWizConfig.PInternalMailServer.P_strSmtpLogin;
            this.uctlSmtpPwd.txtPassword.Text = oWizConfig.PInternalMailServer.P_strSmtpPwd;

            // CheckedChanged fires only if this differs from the current state, which then moves
            // the button and shows or hides the panel.
            this.chkMoreParms.Checked = oWizConfig.PIntMailSrv_MoreParms;
        }

        public void Save()
        {
            // With no type selected, the enum's DefaultValue is stored instead of failing.
            this.moWizConfig.PInternalMailServer.P_ServerType = (pSelectedMailserverType == null)
                                                                    ? CInternalMailServer.SmtpServerType.DefaultValue
                                                                    : pSelectedMailserverType.PType;
            this.moWizConfig.PInternalMailServer.P_strSendIncomingTo = CurrentSendto();
            this.moWizConfig.PInternalMailServer.P_IsLocal = this.radioIsLocal.Checked;
            this.moWizConfig.PInternalMailServer.P_enumUseSSL = this.uctlSSL.PSelectedOption;
            // 0 is saved for the default radio, so the port follows whichever SSL option is chosen
            // at the next load.
            this.moWizConfig.PInternalMailServer.P_intSendIncomingToPortForConfig = this.radioSendIncomingToPortDefault.Checked
                                                                                        ? 0
                                                                                        : CurrentSendToPort();
            this.moWizConfig.PInternalMailServer.P_enumSmtpAuth = CConfig.BoolToSmtpAuth(this.chkSmtpAuth.Checked);
            this.moWizConfig.PInternalMailServer.P_strSmtpLogin = this.txtSmtpUser.Text;
            this.moWizConfig.PInternalMailServer.P_strSmtpPwd = this.uctlSmtpPwd.txtPassword.Text;

            this.moWizConfig.PIntMailSrv_MoreParms = this.chkMoreParms.Checked;
        }

        public void Cancel()
        {
        }

        public bool IsBusy
        {
            get { return false; }
        }
        public bool PageValid
        {
            // Checks run in order, and the first failure sets the message and returns false. The
            // message is not cleared on success.
            get
            {
                // check Mailserver type
                if (pSelectedMailserverType == null)
                {
                    this.mstrValidationMessage = Resources.YMS_SelectServerType;
                    return false;
                }

                // check SendIncomingTo
                if (string.IsNullOrEmpty(CurrentSendto()))
                {
                    this.mstrValidationMessage = Resources.YMS_NeedServerName;
                    return false;
                }

                // check SendIncomingTo Port
                if (CurrentSendToPort() <= 0)
                {
                    this.mstrValidationMessage = Resources.YMS_NeedServerPort;
                    return false;
                }

                if (!CheckSmtpAuth())
                    return false;

                return true;
            }
        }
        public string ValidationMessage
        {
            get { return this.mstrValidationMessage; }
        }
        public int Step { get; set; }
        public string StepLabel
        {
            get { return this.lbStep.Text; }
        }
        public List<SmtpServerType> RelevantForServerType { get; set; }

        #endregion

        #region Private Members

        private WizardHost.CWizConfig moWizConfig;
        private string mstrValidationMessage;

        /// <summary>
        /// When local is chosen, the loopback address is returned whatever the host box contains.
        /// </summary>
        private String CurrentSendto()
        {
            if (this.radioIsLocal.Checked)
                return "127.0.0.1";
            else
                return this.txtSendIncomingTo.Text;
        }

        /// <summary>
        /// Default radio gives the SSL control's default port for the selected option, the
        /// specified radio gives the parsed text, and neither gives 0, which PageValid rejects.
        /// </summary>
        private Int32 CurrentSendToPort()
        {
            if (this.radioSendIncomingToPortDefault.Checked)
                return this.uctlSSL.PDefaultPortForSelectedOption;
            // else
            if (this.radioSendIncomingToPortSpec.Checked)
                return CUtil.ZeroForInvalid(this.txtSendIncomingToPortSpec.Text);
            // else
            return 0;
        }

        /// <summary>
        /// True when authentication is off. When it is on, both user and password must be
        /// non-empty; for example, auth on, user "a" and an empty password gives false.
        /// </summary>
        private bool SmtpAuthOptionsComplete()
        {
            return !this.chkSmtpAuth.Checked ||
                   (
                    !string.IsNullOrEmpty(this.txtSmtpUser.Text) &&
                    !string.IsNullOrEmpty(this.uctlSmtpPwd.txtPassword.Text)
                   );
        }

        /// <summary>
        /// Sets the validation message only on failure, so callers can show ValidationMessage
        /// afterwards.
        /// </summary>
        private bool CheckSmtpAuth()
        {
            if (SmtpAuthOptionsComplete())
                return true;
            // else
            this.mstrValidationMessage = Resources.YMS_InvalidLoginPwd;
            return false;
        }

        /// <summary>
        /// When shown, the button sits 10 px below the panel; for example, panel Y 100 and height
        /// 150 give Y 260. When hidden, the button takes the panel's top position.
        /// </summary>
        private void chkMoreParms_CheckedChanged(object sender, EventArgs e)
        {
            this.cmdTryConnection.Location = new Point(cmdTryConnection.Location.X,
                                                       this.chkMoreParms.Checked
                                                           ? this.panelMoreParms.Location.Y +
                                                             this.panelMoreParms.Size.Height + 10
                                                           : this.panelMoreParms.Location.Y);
            this.panelMoreParms.Visible = this.chkMoreParms.Checked;
        }

        /// <summary>
        /// Returns null when nothing is selected or the selected item is not a CMailServerType.
        /// </summary>
        private CMailServerType pSelectedMailserverType
        {
            get
            {
                var hasItem = this.cmbServerType.SelectedItem != null;
                CMailServerType item = hasItem
                    ? (this.cmbServerType.SelectedItem as CMailServerType)
                    : null;
                return item;
            }
        }

        #endregion

        /// <summary>
        /// For UsesLocalhost server types the host box stays enabled even when local is chosen; for
        /// other types it is disabled while local is checked. Nothing changes when no type is
        /// selected.
        /// </summary>
        private void radioIsLocal_CheckedChanged(object sender, EventArgs e)
        {
            if (this.pSelectedMailserverType != null)
            {
                var srvrtype = this.pSelectedMailserverType.PType;
                if (srvrtype == SmtpServerType.UsesLocalhost)
                {
                    this.txtSendIncomingTo.Enabled = true;
                    return;
                }
                this.txtSendIncomingTo.Enabled = !this.radioIsLocal.Checked;
            }
        }

        private void radioSendIncomingToPortSpec_CheckedChanged(object sender, EventArgs e)
        {
            this.txtSendIncomingToPortSpec.Enabled = this.radioSendIncomingToPortSpec.Checked;
        }

        private void uctlSSL_Change_Port(object sender, EventArgs e)
        {
           // The SSL control raises this with its own EventArgsPortChange, so the cast assumes
           // that sender.
           uctlSSL.EventArgsPortChange ssl = (uctlSSL.EventArgsPortChange) e;
           // The new port is copied into the specified box even while the default radio is
           // checked, so switching radios later shows it.
           this.txtSendIncomingToPortSpec.Text = ssl.NewPort.ToString();
        }

        private void uctlSSL_SettingsChanged(object sender, EventArgs e)
        {
            // Reformats from the Tag template so the label can be refreshed any number of times.
            this.radioSendIncomingToPortDefault.Text = string.Format(this.radioSendIncomingToPortDefault.Tag as string,
                                                                     this.uctlSSL.PDefaultPortForSelectedOption);
        }

        private void chkSmtpAuth_CheckedChanged(object sender, EventArgs e)
        {
            this.txtSmtpUser.Enabled = this.chkSmtpAuth.Checked;
            this.uctlSmtpPwd.Enabled = this.chkSmtpAuth.Checked;
        }

        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            // Nothing happens when the host is empty or the port resolves to 0; only incomplete
            // authentication produces a message.
            if (!string.IsNullOrEmpty(CurrentSendto()) &&
                CurrentSendToPort() != 0)
            {
                if (this.CheckSmtpAuth())
                {
                    var frmTry = new frmTryConnection(this.FindForm());
                    var propCOptionsCurrent = new COptions();
                    // The test connection allows all SSL cipher suites and versions rather than
                    // the saved options.
                    propCOptionsCurrent.PAllowAllSslCipherSuites = true;
                    propCOptionsCurrent.PAllowAllSslVersions = true;
                    frmTry.MCheckStmpConnection(string.Empty,
                                                CurrentSendto(),
                                                CurrentSendToPort(),
                                                uctlSSL.PSelectedOption,
                                                chkSmtpAuth.Checked,
                                                txtSmtpUser.Text,
                                                uctlSmtpPwd.txtPassword.Text,
                                                propCOptionsCurrent,
                                                false,
                                                string.Empty);
                }
                else
                {
                    MessageBox.Show(this.FindForm(),
                                    this.ValidationMessage,
                                    this.FindForm().Text,
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Stop);
                    return;
                }
            }
        }

        private void groupbox_Paint(object sender, PaintEventArgs e)
        {
            var groupbox = (GroupBox)sender;
            // Shared by both group boxes, which is why the box is taken from sender.
            CUtil.DrawGroupBox(this.BackColor, groupbox, e.Graphics, Color.Black, Color.Black);
        }

        private void radioNotLocal_CheckedChanged(object sender, EventArgs e)
        {
            // Enables the host box only while the remote option is checked.
            this.txtSendIncomingTo.Enabled = this.radioNotLocal.Checked;
        }

    }
}
