/*
 * Edits a POP3 account in a dialog: a null argument gets a new empty account, while an existing
 * account is changed directly. Its recipients are edited on a separate list built for this account
 * and handed to uctlRecipients, which puts them back only when a save or routing try finds them
 * changed. Two flags track unsaved work, mfDirty for the account fields and mfRecipientsDirty for
 * the recipients, and mfLoading stops the display step from setting the first. MCheckAndUpdate
 * validates and writes both; it is called from Save and from MCheckIfDirtyAndUpdate, which the
 * try-routing window calls before each try.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;
using ConfigProg.Utility;
using GenUtilC;
using RenroLin;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    /// <summary>
    /// Properties of a POP3 account, new (null) or existing (edited in place on Save): server,
    /// port, login, SSL, the header that routes its messages, and its recipients, which are edited
    /// on a copy of their list and put back into the configuration on Save.
    /// </summary>
    public class frmPropsPop3Account : frmProp
    {
        private CPmgConfig moPmgConfig;
        private CPop3Account moPop3Account;
        /// <summary>
        /// True when the constructor got null; this form does not add the new account to the
        /// configuration's account list.
        /// </summary>
        private bool mfNew;
        private bool mfDirty;
        private bool mfRecipientsDirty;
        /// <summary>
        /// Starts true so that text changes during construction and display do not mark the form
        /// dirty.
        /// </summary>
        private bool mfLoading = true;

        private Label lbServer, lbPort, lbUsername, lbPassword, lbComment, lbRoutingHeader, lbSslNotAllowed;
        private TextBox txtServer, txtPort, txtUsername, txtComment, txtRoutingHeader;
        private uctlPassword uctlPassword;
        private uctlSSL uctlSSL;
        private CheckBox chkDisable;
        private GroupBox groupRecipients;
        private uctlRecipients uctlRecipients;
        private Button cmdTryMessageRouting, cmdSave, cmdCancel;

        /// <summary>
        /// Raised after changed recipients have been put back, by Save or before a routing try.
        /// </summary>
        public event EventHandler RecipientsChanged;

        public frmPropsPop3Account(CPmgConfig oPmgConfig, CPop3Account oPop3Account)
        {
            moPmgConfig = oPmgConfig;
            mfNew = oPop3Account == null;
            moPop3Account = mfNew ? new CPop3Account() : oPop3Account;

            // The recipients of this account only, and a list holding this account alone: the
            // account mode of the recipient page (uctlRecipients.MUpdateRecipients puts them back).
            CRecipients oRecipients4Account = new CRecipients(oPmgConfig.PConfig, oPmgConfig.PPop3Accounts);
            oRecipients4Account.PList.AddRange(moPop3Account.RelatedRecipients(oPmgConfig.PRecipients));
            CPop3Accounts oThisAccount = new CPop3Accounts(oPmgConfig.PConfig);
            oThisAccount.PList.Add(moPop3Account);
            uctlRecipients = new uctlRecipients(oPmgConfig, oRecipients4Account, oThisAccount, true, false);

            InitializeComponent();
            cmdSave.Text = Resources.GEN_Save;
            cmdCancel.Text = Resources.GEN_Cancel;
            lbUsername.Text = Resources.GEN_Username;
            lbPassword.Text = Resources.GEN_Password;
            cmdTryMessageRouting.Text = Resources.POP3ACCNT_OpenTryMessageRouting;
            lbSslNotAllowed.Text = Resources.POP3ACCNT_SslNotAllowed;
            // Only digits can be typed in the port box; the range is checked when the fields are
            // written.
            CUtil.TextboxRestrictToNumbers(txtPort.Handle);
            M_DisplayObject();
        }

        /// <summary>
        /// The account being edited: the caller's object, or the new one when null was passed. Read
        /// it after OK to get a new account.
        /// </summary>
        public CPop3Account PPop3Account { get { return moPop3Account; } }

        /// <summary>The open try-routing window (one at most); it clears this when it closes.</summary>
        public frmTryMessageRouting PfrmMessageRouting { get; set; }

        private void InitializeComponent()
        {
            lbServer = new Label { Text = "POP3 server", Location = new Point(12, 15), Size = new Size(110, 20) };
            txtServer = new TextBox { Name = "txtServer", Location = new Point(128, 12), Size = new Size(250, 20) };
            lbPort = new Label { Text = "Port", Location = new Point(392, 15), Size = new Size(40, 20) };
            txtPort = new TextBox { Name = "txtPort", Location = new Point(436, 12), Size = new Size(60, 20) };
            lbUsername = new Label { Location = new Point(12, 43), Size = new Size(110, 20) };
            txtUsername = new TextBox { Name = "txtUsername", Location = new Point(128, 40), Size = new Size(250, 20) };
            lbPassword = new Label { Location = new Point(12, 71), Size = new Size(110, 20) };
            uctlPassword = new uctlPassword { Name = "uctlPassword", Location = new Point(128, 68), Size = new Size(250, 24) };
            uctlSSL = new uctlSSL { Name = "uctlSSL", Location = new Point(403, 40), Size = new Size(260, 72) };
            lbSslNotAllowed = new Label { Location = new Point(403, 114), Size = new Size(260, 18), BackColor = frmConfigMain.COLOR_Alert, Visible = false };
            lbComment = new Label { Text = "Comment", Location = new Point(12, 99), Size = new Size(110, 20) };
            txtComment = new TextBox { Name = "txtComment", Location = new Point(128, 96), Size = new Size(250, 20) };
            lbRoutingHeader = new Label { Text = "Routing header", Location = new Point(12, 127), Size = new Size(110, 20) };
            txtRoutingHeader = new TextBox { Name = "txtRoutingHeader", Location = new Point(128, 124), Size = new Size(250, 20) };
            chkDisable = new CheckBox { Name = "chkDisable", Text = "Disabled (do not download)", Location = new Point(128, 150), Size = new Size(250, 22) };
            groupRecipients = new GroupBox { Text = "Recipients", Location = new Point(12, 178), Size = new Size(740, 520) };
            uctlRecipients.Name = "uctlRecipients";
            // The page keeps its own layout (it grows with the font under Mono): the group fits it.
            uctlRecipients.Dock = DockStyle.Fill;
            groupRecipients.Controls.Add(uctlRecipients);
            cmdTryMessageRouting = new Button { Name = "cmdTryMessageRouting", Location = new Point(12, 708), Size = new Size(160, 28) };
            cmdSave = new Button { Name = "cmdSave", Location = new Point(566, 708), Size = new Size(90, 28) };
            cmdCancel = new Button { Name = "cmdCancel", Location = new Point(662, 708), Size = new Size(90, 28), DialogResult = DialogResult.Cancel };

            foreach (Control c in new Control[] { txtServer, txtPort, txtUsername, txtComment, txtRoutingHeader })
                c.TextChanged += SetDirty;
            txtPort.TextChanged += delegate { uctlSSL.PCurrentPort = CUtil.ZeroForInvalid(txtPort.Text); };
            uctlPassword.Text_Changed += SetDirty;
            uctlSSL.SettingsChanged += SetDirty;
            uctlSSL.Change_Port += delegate(object sender, EventArgs e) { txtPort.Text = ((uctlSSL.EventArgsPortChange)e).NewPort.ToString(); };
            chkDisable.CheckedChanged += SetDirty;
            uctlRecipients.SettingsChanged += delegate { mfRecipientsDirty = true; };
            cmdTryMessageRouting.Click += cmdTryMessageRouting_Click;
            cmdSave.Click += cmdSave_Click;
            FormClosing += frmPropsPop3Account_FormClosing;
            Shown += delegate { if (Owner != null) Icon = Owner.Icon; uctlRecipients.M_DisplayConfig(); };

            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            ClientSize = new Size(764, 748);
            Controls.AddRange(new Control[] { lbServer, txtServer, lbPort, txtPort, lbUsername, txtUsername, lbPassword, uctlPassword,
                uctlSSL, lbSslNotAllowed, lbComment, txtComment, lbRoutingHeader, txtRoutingHeader, chkDisable, groupRecipients,
                cmdTryMessageRouting, cmdSave, cmdCancel });
            AcceptButton = cmdSave;
            CancelButton = cmdCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
        }

        public override void M_DisplayObject()
        {
            // Set again because assigning the fields below raises change events, which must not
            // count as edits.
            mfLoading = true;
            Text = mfNew ? "New POP3 account" : "POP3 account " + moPop3Account.PstrLabel;
            txtServer.Text = moPop3Account.PPop3Server;
            txtPort.Text = moPop3Account.PintPop3Port.ToString();
            txtUsername.Text = moPop3Account.PPop3UserName;
            uctlPassword.txtPassword.Text = moPop3Account.PPop3Password;
            txtComment.Text = moPop3Account.PstrComment;
            txtRoutingHeader.Text = moPop3Account.PstrEnvelopeInfoHeader;
            chkDisable.Checked = moPop3Account.PfDisable;
            uctlSSL.PProtocol = CConfig.EnumProtocol.Pop3;
            uctlSSL.PCurrentPort = moPop3Account.PintPop3Port;
            uctlSSL.PSelectedOption = moPop3Account.PSslOption;
            // SSL is a licence option: without it the choice stays as stored and cannot change.
            uctlSSL.Enabled = moPmgConfig.PLicensePmg.P_AllowSSL;
            lbSslNotAllowed.Visible = !uctlSSL.Enabled;
            mfDirty = false;
            mfLoading = false;
        }

        private void SetDirty(object sender, EventArgs e)
        {
            if (!mfLoading) mfDirty = true;
        }

        /// <summary>Checks the fields and, when they are valid, writes them into the account.</summary>
        private bool MCheckAndUpdate(string strCaption)
        {
            string strErr = null;
            int intPort = CUtil.ZeroForInvalid(txtPort.Text);
            string strServer = txtServer.Text.Trim();
            string strUser = txtUsername.Text.Trim();
            // The first failing check wins. Example: port text "70000" is outside 1 to 65535 and
            // gets the port message; text that ZeroForInvalid turns into 0 gets the same message.
            if (strServer.Length == 0)
                strErr = Resources.POP3ACCNT_NeedHostName;
            else if (intPort <= 0 || intPort > 65535)
                strErr = Resources.POP3ACCNT_InvalidPort;
            else if (strUser.Length == 0 || uctlPassword.txtPassword.Text.Length == 0)
                strErr = Resources.POP3ACCNT_MissingCredentials;
            else if (moPmgConfig.PPop3Accounts.PList.Exists(o => o != moPop3Account
                        && string.Equals(o.PPop3Server, strServer, StringComparison.OrdinalIgnoreCase)
                        && string.Equals(o.PPop3UserName, strUser, StringComparison.OrdinalIgnoreCase)))
                strErr = Resources.POP3ACCNT_Duplicate;
            if (strErr != null)
            {
                MessageBox.Show(this, strErr, strCaption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }

            moPop3Account.PPop3Server = strServer;
            moPop3Account.PintPop3Port = intPort;
            moPop3Account.PPop3UserName = strUser;
            // The password is stored as typed, without the trimming applied to the other text
            // fields.
            moPop3Account.PPop3Password = uctlPassword.txtPassword.Text;
            moPop3Account.PSslOption = uctlSSL.PSelectedOption;
            moPop3Account.PstrComment = txtComment.Text.Trim();
            moPop3Account.PstrEnvelopeInfoHeader = txtRoutingHeader.Text.Trim();
            moPop3Account.PfDisable = chkDisable.Checked;
            // Recipients are put back only when the page reported a change, and the flag is
            // cleared before the event is raised.
            if (mfRecipientsDirty)
            {
                uctlRecipients.MUpdateRecipients();
                mfRecipientsDirty = false;
                if (RecipientsChanged != null) RecipientsChanged(this, EventArgs.Empty);
            }
            mfDirty = false;
            return true;
        }

        /// <summary>
        /// Called by the try-routing window before a try: pending changes are saved into the
        /// account first (after asking); false = do not try.
        /// </summary>
        public bool MCheckIfDirtyAndUpdate(string strCaption)
        {
            // With nothing pending, the try goes ahead without a question.
            if (!mfDirty && !mfRecipientsDirty)
                return true;
            if (MessageBox.Show(this, Resources.POP3ACCNT_Update, strCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
                return false;
            // A Yes whose fields fail validation also returns false, after the error box.
            return MCheckAndUpdate(strCaption);
        }

        /// <summary>
        /// Without a recipient that takes the messages nobody else takes, such messages stay on the
        /// server: the account is marked so, and the user is told (fWarnIfLeft), or told where they
        /// go when there is such a recipient (fWarnIfRouted). True when there is one.
        /// </summary>
        public static bool M_Check4UnroutableDest(Form frmOwner, CPop3Account oPop3Account, CRecipients oRecipients, bool fWarnIfRouted, bool fWarnIfLeft)
        {
            if (oPop3Account == null)
                return false;
            bool fHasDest = oPop3Account.MGetUnroutableDest(oRecipients).Count > 0;
            // The account's flag is set on every call, whether or not a box is shown: with no
            // destination for unroutable messages, they are left on the server.
            oPop3Account.PfLeaveUnroutableOnServer = !fHasDest;
            // A box appears only for the case the caller asked about: routed with fWarnIfRouted,
            // left on the server with fWarnIfLeft.
            if ((fHasDest && fWarnIfRouted) || (!fHasDest && fWarnIfLeft))
                MessageBox.Show(frmOwner, fHasDest ? Resources.POP3ACCNT_UnroutWarn : Resources.POP3ACCNT_DontDeleteChanged,
                    oPop3Account.PstrLabel, MessageBoxButtons.OK, MessageBoxIcon.Information);
            return fHasDest;
        }

        private void cmdTryMessageRouting_Click(object sender, EventArgs e)
        {
            // Only one try window per dialog; another click brings the open one to the front.
            if (PfrmMessageRouting == null)
            {
                PfrmMessageRouting = new frmTryMessageRouting(moPmgConfig, moPop3Account);
                PfrmMessageRouting.Show(this);
            }
            else
            {
                PfrmMessageRouting.Focus();
            }
        }

        private void cmdSave_Click(object sender, EventArgs e)
        {
            // DialogResult is set only after a successful write, so a failed check keeps the
            // dialog open.
            if (MCheckAndUpdate(Text))
            {
                DialogResult = DialogResult.OK;
            }
        }

        private void frmPropsPop3Account_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The try window closes with this dialog, whatever the result.
            if (PfrmMessageRouting != null)
                PfrmMessageRouting.Close();
        }
    }
}
