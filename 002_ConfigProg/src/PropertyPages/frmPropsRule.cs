/*
 * Edits one content-checking rule in a modal dialog. The constructor builds the controls, fills
 * every combo box from the configuration and only then calls M_DisplayObject, which copies the
 * rule's values into the controls. A new rule takes its values from a fresh CRule. Save checks the
 * input and stops at the first problem. If all is well it writes every control back into the rule
 * object and closes with OK. The caller then reads the result from PRule, which stays null when a
 * new rule is cancelled.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    /// <summary>
    /// Properties of a content-checking rule, new (null) or existing (edited in place on Save):
    /// what it looks at, its keywords, the account it is limited to, and what it does with a
    /// message that matches.
    /// </summary>
    public class frmPropsRule : frmProp
    {
        /// <summary>
        /// Pairs a label shown in cmbWhere with the CRule.Where value it stands for. DisplayMember
        /// shows the label, and SelectedItem gives the pair back on Save.
        /// </summary>
        private class CWhereItem
        {
            public string PLabel { get; set; }
            public CRule.Where PWhere { get; set; }
        }

        private CPmgConfig moPmgConfig;
        /// <summary>
        /// Stays null while a new rule is being made. Save sets it to the rule it wrote. After
        /// Cancel it holds whatever the constructor got.
        /// </summary>
        private CRule moRule;

        private Label lbName, lbFunction, lbPop3Account, lbWhere, lbKeywords, lbBouncePrefix, lbDest1, lbDest2;
        private TextBox txtName, txtKeywords, txtBouncePrefix, txtBounceMsg;
        private CheckBox chkEnabled, chkDontDownload, chkSetErrorFlag, chkForwardToRecips, chkSendBounce;
        private ComboBox cmbFunction, cmbPop3Account, cmbWhere, cmbWhatRecips, cmbDest1, cmbWhatDest1, cmbDest2, cmbWhatDest2;
        private GroupBox groupActions;
        private Button cmdSave, cmdCancel;

        public frmPropsRule(CRule oRule, CPmgConfig oPmgConfig)
        {
            moPmgConfig = oPmgConfig;
            moRule = oRule;
            // Must run before the next lines, which use the controls it creates.
            InitializeComponent();
            cmdSave.Text = Resources.GEN_Save;
            cmdCancel.Text = Resources.GEN_Cancel;

            // The order matters: index 0 means Block and index 1 means PassThrough, both here and
            // in M_DisplayObject and cmdSave_Click.
            cmbFunction.Items.AddRange(new object[] { "Content check: stop the message", "Pass through: deliver it whatever other rules say" });
            FillPop3Combo(cmbPop3Account, oPmgConfig.PPop3Accounts);
            // Binds six entries. With a DataSource set, Items lists these CWhereItem objects, so
            // Select and the cast on Save both find them.
            cmbWhere.DataSource = new[] {
                new CWhereItem { PLabel = Resources.RULE_KwSubjectMatches, PWhere = CRule.Where.Subject },
                new CWhereItem { PLabel = Resources.RULE_SendersAddressMatches, PWhere = CRule.Where.From },
                new CWhereItem { PLabel = "To or Cc matches", PWhere = CRule.Where.ToCc },
                new CWhereItem { PLabel = "Header lines match", PWhere = CRule.Where.Headers },
                new CWhereItem { PLabel = Resources.RULE_KwHtmlMatches, PWhere = CRule.Where.Body },
                new CWhereItem { PLabel = Resources.RULE_AttNameMatches, PWhere = CRule.Where.AttachmentName } };
            cmbWhere.DisplayMember = "PLabel";
            FillRecipientCombo(cmbDest1, oPmgConfig.PRecipients, true);
            FillRecipientCombo(cmbDest2, oPmgConfig.PRecipients, true);
            foreach (ComboBox cmb in new[] { cmbWhatRecips, cmbWhatDest1, cmbWhatDest2 })
                FillWhatToSend(cmb, null, true);
            // Runs last, because Select can only pick among items the combos already hold.
            M_DisplayObject();
        }

        public CRule PRule { get { return moRule; } }

        private void InitializeComponent()
        {
            lbName = new Label { Text = "Name", Location = new Point(12, 15), Size = new Size(110, 20) };
            txtName = new TextBox { Name = "txtName", Location = new Point(128, 12), Size = new Size(300, 20) };
            chkEnabled = new CheckBox { Name = "chkEnabled", Text = "Enabled", Location = new Point(440, 12), Size = new Size(120, 22) };
            lbFunction = new Label { Text = "Function", Location = new Point(12, 43), Size = new Size(110, 20) };
            cmbFunction = new ComboBox { Name = "cmbFunction", Location = new Point(128, 40), Size = new Size(300, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            lbPop3Account = new Label { Text = "POP3 account", Location = new Point(12, 71), Size = new Size(110, 20) };
            cmbPop3Account = new ComboBox { Name = "cmbPop3Account", Location = new Point(128, 68), Size = new Size(300, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            lbWhere = new Label { Text = "Check", Location = new Point(12, 99), Size = new Size(110, 20) };
            cmbWhere = new ComboBox { Name = "cmbWhere", Location = new Point(128, 96), Size = new Size(300, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            lbKeywords = new Label { Text = "Keywords (separated by ;)", Location = new Point(12, 127), Size = new Size(110, 30) };
            txtKeywords = new TextBox { Name = "txtKeywords", Location = new Point(128, 124), Size = new Size(432, 20) };

            groupActions = new GroupBox { Text = "Actions", Location = new Point(12, 160), Size = new Size(548, 250) };
            chkDontDownload = new CheckBox { Name = "chkDontDownload", Text = "Do not download the message", Location = new Point(10, 20), Size = new Size(300, 22) };
            chkSetErrorFlag = new CheckBox { Name = "chkSetErrorFlag", Text = "Set the error flag", Location = new Point(10, 44), Size = new Size(300, 22) };
            chkForwardToRecips = new CheckBox { Name = "chkForwardToRecips", Text = "Forward to its recipients", Location = new Point(10, 68), Size = new Size(300, 22) };
            cmbWhatRecips = new ComboBox { Name = "cmbWhatRecips", Location = new Point(320, 68), Size = new Size(218, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            lbDest1 = new Label { Text = "Forward to", Location = new Point(10, 97), Size = new Size(80, 20) };
            cmbDest1 = new ComboBox { Name = "cmbDest1", Location = new Point(94, 94), Size = new Size(216, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmbWhatDest1 = new ComboBox { Name = "cmbWhatDest1", Location = new Point(320, 94), Size = new Size(218, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            lbDest2 = new Label { Text = "and to", Location = new Point(10, 123), Size = new Size(80, 20) };
            cmbDest2 = new ComboBox { Name = "cmbDest2", Location = new Point(94, 120), Size = new Size(216, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmbWhatDest2 = new ComboBox { Name = "cmbWhatDest2", Location = new Point(320, 120), Size = new Size(218, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            chkSendBounce = new CheckBox { Name = "chkSendBounce", Text = "Send a bounce message to the sender", Location = new Point(10, 148), Size = new Size(300, 22) };
            lbBouncePrefix = new Label { Text = "Subject prefix", Location = new Point(320, 151), Size = new Size(80, 20) };
            txtBouncePrefix = new TextBox { Name = "txtBouncePrefix", Location = new Point(404, 148), Size = new Size(134, 20) };
            txtBounceMsg = new TextBox { Name = "txtBounceMsg", Location = new Point(10, 174), Size = new Size(528, 66), Multiline = true, ScrollBars = ScrollBars.Vertical };
            groupActions.Controls.AddRange(new Control[] { chkDontDownload, chkSetErrorFlag, chkForwardToRecips, cmbWhatRecips, lbDest1, cmbDest1, cmbWhatDest1,
                lbDest2, cmbDest2, cmbWhatDest2, chkSendBounce, lbBouncePrefix, txtBouncePrefix, txtBounceMsg });

            cmdSave = new Button { Name = "cmdSave", Location = new Point(374, 420), Size = new Size(90, 28) };
            cmdCancel = new Button { Name = "cmdCancel", Location = new Point(470, 420), Size = new Size(90, 28), DialogResult = DialogResult.Cancel };
            cmdSave.Click += cmdSave_Click;
            chkSendBounce.CheckedChanged += delegate { txtBouncePrefix.Enabled = txtBounceMsg.Enabled = chkSendBounce.Checked; };
            Shown += delegate { if (Owner != null) Icon = Owner.Icon; };

            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            ClientSize = new Size(572, 460);
            Controls.AddRange(new Control[] { lbName, txtName, chkEnabled, lbFunction, cmbFunction, lbPop3Account, cmbPop3Account,
                lbWhere, cmbWhere, lbKeywords, txtKeywords, groupActions, cmdSave, cmdCancel });
            AcceptButton = cmdSave;
            CancelButton = cmdCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
        }

        public override void M_DisplayObject()
        {
            // A new rule borrows the defaults of a fresh CRule for every control, while moRule
            // stays null so the title and function still show a new rule.
            CRule o = moRule ?? new CRule();
            Text = moRule == null ? "New rule" : "Rule " + o.PstrDisplayname;
            txtName.Text = o.PstrDisplayname;
            chkEnabled.Checked = o.PfEnabled;
            // A new rule has no function until the user picks one.
            cmbFunction.SelectedIndex = moRule == null ? -1 : (o.PFunction == CRule.RuleFunction.PassThrough ? 1 : 0);
            Select(cmbPop3Account, item => ((CListPop3)item).PPop3Account == o.PPop3Account);
            Select(cmbWhere, item => ((CWhereItem)item).PWhere == o.PWhere);
            txtKeywords.Text = o.PstrKeywords;
            chkDontDownload.Checked = o.PfDontDownload;
            chkSetErrorFlag.Checked = o.PfSetErrorFlag;
            chkForwardToRecips.Checked = o.PfForwardToRecips;
            Select(cmbWhatRecips, item => ((CListWhatToSend)item).PWhatToSend == o.PWhatToSendRecips);
            Select(cmbDest1, item => ((CListRecip)item).PRecipient == o.PDest1);
            Select(cmbWhatDest1, item => ((CListWhatToSend)item).PWhatToSend == o.PWhatToSendDest1);
            Select(cmbDest2, item => ((CListRecip)item).PRecipient == o.PDest2);
            Select(cmbWhatDest2, item => ((CListWhatToSend)item).PWhatToSend == o.PWhatToSendDest2);
            chkSendBounce.Checked = o.PfSendBounceMsg;
            txtBouncePrefix.Text = o.PstrBounceMsgSubjectPrefix;
            txtBounceMsg.Text = o.PstrBounceMsg;
            // Needed even though chkSendBounce has a CheckedChanged handler: setting Checked to
            // the value it already has raises no event, so the boxes would keep their old state.
            txtBouncePrefix.Enabled = txtBounceMsg.Enabled = o.PfSendBounceMsg;
        }

        /// <summary>
        /// Selects the first item for which fits is true. If none fits, the current selection,
        /// possibly none, is left as it was.
        /// </summary>
        private static void Select(ComboBox cmb, Predicate<object> fits)
        {
            foreach (object item in cmb.Items)
            {
                if (fits(item))
                {
                    cmb.SelectedItem = item;
                    return;
                }
            }
        }

        private void cmdSave_Click(object sender, EventArgs e)
        {
            CListRecip oDest1 = (CListRecip)cmbDest1.SelectedItem;
            CListRecip oDest2 = (CListRecip)cmbDest2.SelectedItem;
            // Index -1, meaning nothing picked, also gives false here, but the function check
            // below rejects that case before fBlock is used.
            bool fBlock = cmbFunction.SelectedIndex == 0;
            string strErr = null;
            // Only the first failing check is reported, in this order: name, function, keywords,
            // action. Keywords count as empty when nothing is left after trimming whitespace and
            // then the CConfig.SEP_List characters at both ends. The action check applies only to
            // blocking rules. Such a rule needs a ticked action or a forward destination whose
            // PRecipient is not null.
            if (txtName.Text.Trim().Length == 0)
                strErr = Resources.RULE_NoDisplayName;
            else if (cmbFunction.SelectedIndex < 0)
                strErr = Resources.RULE_FunctionMissing;
            else if (txtKeywords.Text.Trim().Trim(CConfig.SEP_List).Length == 0)
                strErr = Resources.RULE_ErrPattern;
            else if (fBlock && !chkDontDownload.Checked && !chkSetErrorFlag.Checked && !chkForwardToRecips.Checked && !chkSendBounce.Checked
                    && oDest1.PRecipient == null && oDest2.PRecipient == null)
                strErr = Resources.RULE_NoActionGiven;
            if (strErr != null)
            {
                MessageBox.Show(this, strErr, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }

            // An existing rule is changed in place, so the caller's object changes only here,
            // after validation. Cancel leaves it untouched.
            CRule o = moRule ?? new CRule();
            o.PstrDisplayname = txtName.Text.Trim();
            o.PfEnabled = chkEnabled.Checked;
            o.PFunction = fBlock ? CRule.RuleFunction.Block : CRule.RuleFunction.PassThrough;
            o.PPop3Account = ((CListPop3)cmbPop3Account.SelectedItem).PPop3Account;
            o.PWhere = ((CWhereItem)cmbWhere.SelectedItem).PWhere;
            // Only the ends are trimmed; separators inside are kept as typed.
            o.PstrKeywords = txtKeywords.Text.Trim();
            o.PfDontDownload = chkDontDownload.Checked;
            o.PfSetErrorFlag = chkSetErrorFlag.Checked;
            o.PfForwardToRecips = chkForwardToRecips.Checked;
            o.PWhatToSendRecips = ((CListWhatToSend)cmbWhatRecips.SelectedItem).PWhatToSend;
            o.PDest1 = oDest1.PRecipient;
            o.PWhatToSendDest1 = ((CListWhatToSend)cmbWhatDest1.SelectedItem).PWhatToSend;
            o.PDest2 = oDest2.PRecipient;
            o.PWhatToSendDest2 = ((CListWhatToSend)cmbWhatDest2.SelectedItem).PWhatToSend;
            o.PfSendBounceMsg = chkSendBounce.Checked;
            o.PstrBounceMsgSubjectPrefix = txtBouncePrefix.Text.Trim();
            // Stored untrimmed, unlike the prefix, so its line breaks and spacing are kept.
            o.PstrBounceMsg = txtBounceMsg.Text;
            moRule = o;
            // Setting DialogResult closes the modal dialog. The early return on an error leaves it
            // open.
            DialogResult = DialogResult.OK;
        }
    }
}
