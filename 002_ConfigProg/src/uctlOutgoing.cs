/*
 * Edits the outgoing-mail settings of a CPmgConfig through its COutgoing object. M_DisplayConfig
 * copies the stored values into the controls while mfLoading is set. Every later edit goes through
 * SetDirty, which updates which controls are enabled, sets mfDirty and raises SettingsChanged.
 * M_Commit checks the page in a fixed order and writes it back to COutgoing only when something is
 * dirty and every check passes. The buttons open test and sub-setting dialogs; these get the
 * values still on screen through CurrentParms, not the saved ones.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;
using ConfigProg.PropertyPages;
using ConfigProg.Utility;
using GenUtilC;
using RenroLin;
using TalneFen;

namespace ConfigProg
{
    /// <summary>
    /// Outgoing mail page: where the gateway listens for the mail the internal mail server sends
    /// out, the SMTP relay it hands that mail to (more relays per sender domain in frmSmtpRelays),
    /// and the options of outgoing mail. A licence option (COutgoing.P_fLic): without it the page
    /// shows the settings and nothing can change.
    /// </summary>
    public class uctlOutgoing : uctlConfig
    {
        /// <summary>The relay settings shown on a page or dialog, before they are saved.</summary>
        public class CCurrentParms
        {
            public string P_strHelo { get; set; }
            public string P_strSendTo { get; set; }
            /// <summary>
            /// Filled from the port text box through CUtil.ZeroForInvalid, as the other port reads
            /// on this page are.
            /// </summary>
            public int P_SmtpPort { get; set; }
            public C_SmtpClient.SSLOption P_SslOption { get; set; }
        }

        private CPmgConfig moPmgConfig;
        private COutgoing moOutgoing;
        /// <summary>
        /// Set by SetDirty and cleared only after a successful M_Commit. M_Commit does nothing
        /// while it is false.
        /// </summary>
        private bool mfDirty;
        /// <summary>
        /// True only inside M_DisplayConfig, so that the change events fired by loading the
        /// controls are not counted as user edits.
        /// </summary>
        private bool mfLoading;

        private TabControl tabOutgoing;
        private TabPage tabRelay, tabOptions;
        private Label lbNotAllowed, lbNotEnabled, lbListenOn, lbListenPort, lbCheckListen, lbSendTo, lbSendToPort, lbUsername, lbPassword,
            lbHelo, lbMoreRelays, lbMaxMsgSize;
        private CheckBox chkTakeCareOf, chkAuthLogin, chkIndividualLogin, chkAutoSize, chkArchive;
        private TextBox txtListenOn, txtListenPort, txtSendTo, txtSendToPort, txtUsername, txtHelo;
        private uctlPassword uctlPassword;
        private uctlSSL uctlSSL;
        private uctlSizelimit uctlSizeLimit;
        private ComboBox cmbArchiveRecipient;
        private Button cmdCheckLogins, cmdTryConnection, cmdMoreRelays, cmdRewriteRealNames;

        /// <summary>
        /// Raised on each user edit, never while the page is loading.
        /// </summary>
        public event EventHandler SettingsChanged;

        /// <summary>
        /// The resource texts are assigned after InitializeComponent because the labels and buttons
        /// exist only from then on. The number restriction is applied to each port box's window
        /// handle.
        /// </summary>
        public uctlOutgoing(CPmgConfig oPmgConfig)
        {
            moPmgConfig = oPmgConfig;
            moOutgoing = oPmgConfig.POutgoing;
            InitializeComponent();
            lbUsername.Text = Resources.GEN_Username;
            lbPassword.Text = Resources.GEN_Password;
            chkIndividualLogin.Text = Resources.GEN_UseSendersCreds;
            cmdCheckLogins.Text = Resources.GEN_CheckLoginCredsAvail;
            cmdTryConnection.Text = Resources.GEN_TryConnection;
            cmdMoreRelays.Text = Resources.OUTGOING_MoreSmtpRelays;
            lbNotEnabled.Text = Resources.OUTGOING_NotEnabled;
            lbCheckListen.Text = Resources.OUTGOING_CheckListenInstructions;
            lbMaxMsgSize.Text = Resources.OUTGOING_MaxMsgSize;
            CUtil.TextboxRestrictToNumbers(txtListenPort.Handle);
            CUtil.TextboxRestrictToNumbers(txtSendToPort.Handle);
        }

        /// <summary>
        /// Builds both tabs and routes every edit event to SetDirty. It also links the SSL control
        /// and the relay port box both ways: choosing an SSL option can write a new port into
        /// txtSendToPort, and each change to that text is fed back into uctlSSL.PCurrentPort.
        /// </summary>
        private void InitializeComponent()
        {
            lbNotAllowed = new Label { Text = "Your licence does not include outgoing mail.", Location = new Point(12, 8), Size = new Size(600, 20),
                BackColor = frmConfigMain.COLOR_Alert, BorderStyle = BorderStyle.FixedSingle, Visible = false };
            chkTakeCareOf = new CheckBox { Name = "chkTakeCareOf", Text = "Send the outgoing mail of the internal mail server", Location = new Point(12, 32), Size = new Size(400, 22) };
            lbNotEnabled = new Label { Location = new Point(12, 56), Size = new Size(600, 18), BackColor = frmConfigMain.COLOR_Alert };
            tabOutgoing = new TabControl { Name = "tabOutgoing", Location = new Point(12, 78), Size = new Size(610, 380) };
            tabRelay = new TabPage { Text = "SMTP relay", BackColor = Color.White };
            tabOptions = new TabPage { Text = "Options", BackColor = Color.White };
            tabOutgoing.TabPages.Add(tabRelay);
            tabOutgoing.TabPages.Add(tabOptions);

            lbListenOn = new Label { Text = "Listen on IP address", Location = new Point(8, 13), Size = new Size(130, 20) };
            txtListenOn = new TextBox { Name = "txtListenOn", Location = new Point(144, 10), Size = new Size(200, 20) };
            lbListenPort = new Label { Text = "Port", Location = new Point(354, 13), Size = new Size(40, 20) };
            txtListenPort = new TextBox { Name = "txtListenPort", Location = new Point(398, 10), Size = new Size(60, 20) };
            lbCheckListen = new Label { Location = new Point(8, 35), Size = new Size(590, 18), ForeColor = Color.DimGray };
            lbSendTo = new Label { Text = "SMTP relay server", Location = new Point(8, 61), Size = new Size(130, 20) };
            txtSendTo = new TextBox { Name = "txtSendTo", Location = new Point(144, 58), Size = new Size(200, 20) };
            lbSendToPort = new Label { Text = "Port", Location = new Point(354, 61), Size = new Size(40, 20) };
            txtSendToPort = new TextBox { Name = "txtSendToPort", Location = new Point(398, 58), Size = new Size(60, 20) };
            uctlSSL = new uctlSSL { Name = "uctlSSL", Location = new Point(144, 84), Size = new Size(260, 72) };
            chkAuthLogin = new CheckBox { Name = "chkAuthLogin", Text = "The relay requires a login", Location = new Point(8, 162), Size = new Size(250, 22) };
            lbUsername = new Label { Location = new Point(8, 189), Size = new Size(130, 20) };
            txtUsername = new TextBox { Name = "txtUsername", Location = new Point(144, 186), Size = new Size(200, 20) };
            lbPassword = new Label { Location = new Point(8, 215), Size = new Size(130, 20) };
            uctlPassword = new uctlPassword { Name = "uctlPassword", Location = new Point(144, 212), Size = new Size(220, 24) };
            chkIndividualLogin = new CheckBox { Name = "chkIndividualLogin", Location = new Point(8, 242), Size = new Size(250, 22) };
            cmdCheckLogins = new Button { Name = "cmdCheckLogins", Location = new Point(264, 240), Size = new Size(220, 26) };
            lbHelo = new Label { Text = "HELO name", Location = new Point(8, 275), Size = new Size(130, 20) };
            txtHelo = new TextBox { Name = "txtHelo", Location = new Point(144, 272), Size = new Size(200, 20) };
            cmdTryConnection = new Button { Name = "cmdTryConnection", Location = new Point(8, 310), Size = new Size(160, 28) };
            cmdMoreRelays = new Button { Name = "cmdMoreRelays", Location = new Point(180, 310), Size = new Size(160, 28) };
            lbMoreRelays = new Label { Name = "lbMoreRelays", Location = new Point(348, 316), Size = new Size(240, 20) };
            tabRelay.Controls.AddRange(new Control[] { lbListenOn, txtListenOn, lbListenPort, txtListenPort, lbCheckListen, lbSendTo, txtSendTo,
                lbSendToPort, txtSendToPort, uctlSSL, chkAuthLogin, lbUsername, txtUsername, lbPassword, uctlPassword, chkIndividualLogin,
                cmdCheckLogins, lbHelo, txtHelo, cmdTryConnection, cmdMoreRelays, lbMoreRelays });

            lbMaxMsgSize = new Label { Location = new Point(8, 13), Size = new Size(150, 20) };
            chkAutoSize = new CheckBox { Name = "chkAutoSize", Text = "As the relay announces it", Location = new Point(164, 10), Size = new Size(200, 22) };
            uctlSizeLimit = new uctlSizelimit { Name = "uctlSizeLimit", Location = new Point(370, 9), Size = new Size(150, 24), PUnit = "kB" };
            chkArchive = new CheckBox { Name = "chkArchive", Text = "Send a copy of each outgoing message to", Location = new Point(8, 46), Size = new Size(260, 22) };
            cmbArchiveRecipient = new ComboBox { Name = "cmbArchiveRecipient", Location = new Point(274, 46), Size = new Size(246, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmdRewriteRealNames = new Button { Name = "cmdRewriteRealNames", Text = "Rewrite real names...", Location = new Point(8, 80), Size = new Size(180, 28) };
            tabOptions.Controls.AddRange(new Control[] { lbMaxMsgSize, chkAutoSize, uctlSizeLimit, chkArchive, cmbArchiveRecipient, cmdRewriteRealNames });

            foreach (Control c in new Control[] { txtListenOn, txtListenPort, txtSendTo, txtSendToPort, txtUsername, txtHelo, cmbArchiveRecipient })
                c.TextChanged += SetDirty;
            foreach (CheckBox c in new[] { chkTakeCareOf, chkAuthLogin, chkIndividualLogin, chkAutoSize, chkArchive })
                c.CheckedChanged += SetDirty;
            uctlPassword.Text_Changed += SetDirty;
            uctlSizeLimit.Value_Changed += SetDirty;
            uctlSSL.SettingsChanged += SetDirty;
            uctlSSL.Change_Port += delegate(object sender, EventArgs e) { txtSendToPort.Text = ((uctlSSL.EventArgsPortChange)e).NewPort.ToString(); };
            txtSendToPort.TextChanged += delegate { uctlSSL.PCurrentPort = CUtil.ZeroForInvalid(txtSendToPort.Text); };
            uctlPassword.txtPassword.Enter += txtPassword_Enter;
            cmdCheckLogins.Click += cmdCheckLogins_Click;
            cmdTryConnection.Click += cmdTryConnection_Click;
            cmdMoreRelays.Click += cmdMoreRelays_Click;
            cmdRewriteRealNames.Click += cmdRewriteRealNames_Click;

            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            Controls.AddRange(new Control[] { lbNotAllowed, chkTakeCareOf, lbNotEnabled, tabOutgoing });
            Name = "uctlOutgoing";
            Size = new Size(635, 470);
        }

        /// <summary>
        /// Sets mfLoading first so the control changes below do not mark the page dirty.
        /// EnableControls still runs through SetDirty, so enabling follows the loaded values.
        /// </summary>
        public override void M_DisplayConfig()
        {
            mfLoading = true;
            chkTakeCareOf.Checked = moOutgoing.P_TakeCareOf;
            txtListenOn.Text = moOutgoing.P_strListenOn;
            txtListenPort.Text = moOutgoing.P_intListenOnPort.ToString();
            // When mail is sent directly, no relay host is shown, so the box stays empty.
            txtSendTo.Text = moOutgoing.P_SendDirect ? string.Empty : moOutgoing.P_strSendTo;
            txtSendToPort.Text = moOutgoing.P_intSendToPort.ToString();
            uctlSSL.PProtocol = CConfig.EnumProtocol.SMTP;
            uctlSSL.PCurrentPort = moOutgoing.P_intSendToPort;
            uctlSSL.PSelectedOption = moOutgoing.P_enuUseSSL;
            chkAuthLogin.Checked = moOutgoing.P_fAuthLogin;
            txtUsername.Text = moOutgoing.P_strUsername;
            uctlPassword.txtPassword.Text = moOutgoing.P_strPassword;
            // A stored password is changed only by whoever knows it (frmCheckPassword).
            uctlPassword.txtPassword.ReadOnly = !string.IsNullOrEmpty(moOutgoing.P_strPassword);
            chkIndividualLogin.Checked = moOutgoing.P_fDoIndividualLogin;
            txtHelo.Text = moOutgoing.P_strHelo;
            chkAutoSize.Checked = moOutgoing.P_fUseAutomaticSizeLimit;
            // With the automatic limit on, the manual box shows 0 instead of a stored value.
            uctlSizeLimit.PValue = moOutgoing.P_fUseAutomaticSizeLimit ? 0 : moOutgoing.P_intManualSizeLimit;
            PropertyPages.frmProp.FillRecipientCombo(cmbArchiveRecipient, moPmgConfig.PRecipients, true);
            PropertyPages.frmAntiSpam.SelectRecipient(cmbArchiveRecipient, moOutgoing.PArchiveToRecipient);
            // Ticked exactly when a recipient is stored; this comes after the combo is filled and
            // its entry selected.
            chkArchive.Checked = moOutgoing.PArchiveToRecipient != null;
            ShowMoreRelays();

            // Outgoing mail is a licence option, SSL another one.
            lbNotAllowed.Visible = !moOutgoing.P_fLic;
            // Without the licence both the main checkbox and the whole tab control are disabled,
            // so nothing on the page can be edited.
            chkTakeCareOf.Enabled = tabOutgoing.Enabled = moOutgoing.P_fLic;
            // The SSL choice depends on its own licence flag, independent of the outgoing licence.
            uctlSSL.Enabled = moPmgConfig.PLicensePmg.P_AllowSSL;
            EnableControls();
            mfLoading = false;
        }

        public override void M_SetFocusToTab()
        {
            tabOutgoing.Focus();
        }

        private void ShowMoreRelays()
        {
            // A missing relay list counts as zero relays.
            int intRelays = moOutgoing.P_SmtpRelays == null ? 0 : moOutgoing.P_SmtpRelays.PList.Count;
            // Shows the relay sender domains joined by commas, for example "a.com, b.org", or the
            // "none" text when there are no relays.
            lbMoreRelays.Text = intRelays == 0 ? Resources.OUTGOING_MoreSmtpRelaysNone : string.Join(", ", moOutgoing.P_SmtpRelays.PList.ConvertAll(o => o.P_Domain).ToArray());
        }

        /// <summary>
        /// Enables each dependent control from its checkbox. It is called on every change, so the
        /// page never shows, for example, an enabled username box while login is off.
        /// </summary>
        private void EnableControls()
        {
            lbNotEnabled.Visible = !chkTakeCareOf.Checked;
            txtUsername.Enabled = uctlPassword.Enabled = chkAuthLogin.Checked;
            uctlSizeLimit.Enabled = !chkAutoSize.Checked;
            cmbArchiveRecipient.Enabled = chkArchive.Checked;
            cmdCheckLogins.Enabled = chkIndividualLogin.Checked;
        }

        private void SetDirty(object sender, EventArgs e)
        {
            EnableControls();
            // EnableControls has already run, so enabling is kept current even during loading;
            // only the dirty flag and the event are suppressed.
            if (mfLoading) return;
            mfDirty = true;
            if (SettingsChanged != null) SettingsChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Takes a snapshot of the unsaved relay values for the test dialogs. Text is trimmed, and
        /// the port is read through CUtil.ZeroForInvalid.
        /// </summary>
        private CCurrentParms CurrentParms()
        {
            return new CCurrentParms { P_strHelo = txtHelo.Text.Trim(), P_strSendTo = txtSendTo.Text.Trim(),
                P_SmtpPort = CUtil.ZeroForInvalid(txtSendToPort.Text), P_SslOption = uctlSSL.PSelectedOption };
        }

        /// <summary>
        /// Writes the page into the outgoing settings; a value that is missing keeps the page open
        /// (fStayInForm) with its message. True when something changed.
        /// </summary>
        public override bool M_Commit(out bool fIntterListDirty, out bool fStayInForm)
        {
            fIntterListDirty = false;
            fStayInForm = false;
            // A page that has not been edited reports no change and leaves COutgoing untouched.
            if (!mfDirty)
                return false;

            string strErr = null;
            string strSizeErr;
            // Read once before the checks so that the archive check and the write-back use the
            // same selection.
            CRecipient oArchive = ArchiveRecipient();
            // The first failing check wins, so only one message is shown. The listen port, relay
            // host and relay port are required only while the main checkbox is ticked. Credentials
            // are required only when the relay login is on, and the archive recipient only when
            // archiving is on. The size limit is checked only when it is not automatic.
            if (chkTakeCareOf.Checked && CUtil.ZeroForInvalid(txtListenPort.Text) <= 0)
                strErr = Resources.OUTGOING_NeedListenTcpPort;
            else if (chkTakeCareOf.Checked && txtSendTo.Text.Trim().Length == 0)
                strErr = Resources.OUTGOING_NeedSmtpRelay;
            else if (chkTakeCareOf.Checked && CUtil.ZeroForInvalid(txtSendToPort.Text) <= 0)
                strErr = Resources.OUTGOING_NeedSmtpRelayTcpPort;
            else if (chkAuthLogin.Checked && (txtUsername.Text.Trim().Length == 0 || uctlPassword.txtPassword.Text.Length == 0))
                strErr = Resources.OUTGOING_NeedAuthCredentials;
            else if (chkArchive.Checked && oArchive == null)
                strErr = Resources.OUTGOING_ArchiveNeedRecipient;
            else if (!chkAutoSize.Checked && !uctlSizeLimit.MCheckSizeLimits(COutgoing.OUTGOING_MIN_SizeLimit_kB, COutgoing.OUTGOING_MAX_SizeLimit_kB, 1024, out strSizeErr))
                strErr = strSizeErr;
            // A failed check keeps the page open, leaves mfDirty set and writes nothing.
            if (strErr != null)
            {
                MessageBox.Show(FindForm(), strErr, Resources.OUTGOING_DialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                fStayInForm = true;
                return false;
            }

            moOutgoing.P_TakeCareOf = chkTakeCareOf.Checked;
            moOutgoing.P_strListenOn = txtListenOn.Text.Trim();
            moOutgoing.P_intListenOnPort = CUtil.ZeroForInvalid(txtListenPort.Text);
            moOutgoing.P_strSendTo = txtSendTo.Text.Trim();
            moOutgoing.P_intSendToPort = CUtil.ZeroForInvalid(txtSendToPort.Text);
            moOutgoing.P_enuUseSSL = uctlSSL.PSelectedOption;
            moOutgoing.P_fAuthLogin = chkAuthLogin.Checked;
            moOutgoing.P_strUsername = txtUsername.Text.Trim();
            moOutgoing.P_strPassword = uctlPassword.txtPassword.Text;
            moOutgoing.P_fDoIndividualLogin = chkIndividualLogin.Checked;
            moOutgoing.P_strHelo = txtHelo.Text.Trim();
            if (chkAutoSize.Checked)
                moOutgoing.P_fUseAutomaticSizeLimit = true;
            else
                moOutgoing.P_intManualSizeLimit = uctlSizeLimit.PValue;
            moOutgoing.PArchiveToRecipient = chkArchive.Checked ? oArchive : null;
            // oArchive cannot be null here when archiving is on, because the check above would
            // have stopped the commit.
            moOutgoing.P_strArchiveToSmtpRelay = chkArchive.Checked ? oArchive.PSmtpAddress : string.Empty;
            // True only when outgoing mail is licensed but the page is not set to take care of it.
            moOutgoing.PAllowSendingOnly = !moOutgoing.P_TakeCareOf && moOutgoing.P_fLic;
            // Called after all values are written, so it sees the new outgoing settings together
            // with the internal mail server settings.
            MCheckAndNotifyIpPortParms(FindForm(), moPmgConfig.PInternalMailServer, moOutgoing);
            mfDirty = false;
            return true;
        }

        /// <summary>The recipient chosen in the archive list (null for none).</summary>
        private CRecipient ArchiveRecipient()
        {
            // Combo items are frmProp.CListRecip wrappers; with no selection the result is null.
            return cmbArchiveRecipient.SelectedItem == null ? null : ((PropertyPages.frmProp.CListRecip)cmbArchiveRecipient.SelectedItem).PRecipient;
        }

        /// <summary>
        /// The password box is read-only while a stored password exists. Entering it asks for that
        /// password in frmCheckPassword. OK unlocks the box; any other result moves focus to the
        /// username box so that the password box is left.
        /// </summary>
        private void txtPassword_Enter(object sender, EventArgs e)
        {
            if (!uctlPassword.txtPassword.ReadOnly)
                return;
            frmCheckPassword frm = new frmCheckPassword(lbSendTo.Text, moOutgoing.P_strPassword);
            if (frm.ShowDialog(FindForm()) == DialogResult.OK)
                uctlPassword.txtPassword.ReadOnly = false;
            else
                txtUsername.Focus();
        }

        /// <summary>
        /// Tests the relay with the values on screen, including unsaved edits and the password as
        /// typed.
        /// </summary>
        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            CCurrentParms oParms = CurrentParms();
            new frmTryConnection(FindForm()).MCheckStmpConnection(oParms.P_strHelo, oParms.P_strSendTo, oParms.P_SmtpPort, oParms.P_SslOption,
                chkAuthLogin.Checked, txtUsername.Text.Trim(), uctlPassword.txtPassword.Text, moPmgConfig.POptions, false, string.Empty);
        }

        private void cmdCheckLogins_Click(object sender, EventArgs e)
        {
            // The null is cast to COutgoing to select that constructor overload.
            frmCheckSmtpLogins frm = new frmCheckSmtpLogins(moPmgConfig.POptions, new CSmtpAddresses(moPmgConfig.PRecipients, (COutgoing)null, true),
                string.Empty, CurrentParms());
            frm.Icon = FindForm().Icon;
            frm.M_DisplayConfig();
            frm.ShowDialog(FindForm());
        }

        private void cmdMoreRelays_Click(object sender, EventArgs e)
        {
            frmSmtpRelays frm = new frmSmtpRelays(moOutgoing.P_SmtpRelays, moPmgConfig.POptions, moPmgConfig.PRecipients, txtHelo.Text.Trim(), moPmgConfig.PConfig);
            frm.M_DisplayConfig();
            // After OK the relay label is rebuilt from moOutgoing.P_SmtpRelays, and the page is
            // marked dirty so that the next M_Commit runs.
            if (frm.ShowDialog(FindForm()) == DialogResult.OK)
            {
                ShowMoreRelays();
                SetDirty(this, EventArgs.Empty);
            }
        }

        private void cmdRewriteRealNames_Click(object sender, EventArgs e)
        {
            frmOutgoingRewriteRealNames frm = new frmOutgoingRewriteRealNames(moPmgConfig.PRecipients, moOutgoing, moPmgConfig.PConfig);
            // OK marks the page dirty so that the change is committed together with the rest of
            // the page.
            if (frm.ShowDialog(FindForm()) == DialogResult.OK)
                SetDirty(this, EventArgs.Empty);
        }
    }
}
