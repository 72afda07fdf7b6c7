/*
 * Edits the SpamAssassin rule object taken from a configuration's rules in a fixed dialog. The
 * constructor fills the combo boxes, M_DisplayObject copies each setting into the controls, and
 * Save checks the inputs, then writes every field back into the same object and closes with OK.
 * Forward choices are combo indexes cast to and from SPAMASS_Fwd, so the three item texts must
 * stay in that enum's order. Cancel leaves the object as it was, because nothing is written until
 * Save passes its checks.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ConfigProg.Properties;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    /// <summary>
    /// Spam detection by SpamAssassin: on or off, the size above which messages are not checked,
    /// and where spam and high-level spam go. Save changes the settings in place (OK).
    /// </summary>
    public class frmAntiSpam : frmProp
    {
        /// <summary>
        /// The rule object that Save writes into, read from the configuration passed to the
        /// constructor.
        /// </summary>
        private CRules.CSpamAssassin moSpamAssassin;

        private CheckBox chkEnabled, chkHiSpamApart;
        private Label lbSizeLimit, lbSpamFwd, lbHiSpamLevel, lbHiSpamFwd;
        private uctlSizelimit uctlSizeLimit;
        private ComboBox cmbSpamFwd, cmbSpamFwdTo, cmbHiSpamFwd, cmbHiSpamFwdTo;
        private TextBox txtHiSpamLevel;
        private Button cmdSave, cmdCancel;

        public frmAntiSpam(CPmgConfig oPmgConfig)
        {
            moSpamAssassin = oPmgConfig.PRules.PSpamAssassin;
            InitializeComponent();
            cmdSave.Text = Resources.GEN_Save;
            cmdCancel.Text = Resources.GEN_Cancel;
            // Both combos share the same three choices, and their positions are the SPAMASS_Fwd
            // values that M_DisplayObject and Save cast.
            foreach (ComboBox cmb in new[] { cmbSpamFwd, cmbHiSpamFwd })
                cmb.Items.AddRange(new object[] { "Deliver to its recipients", "Discard", "Forward to" });
            FillRecipientCombo(cmbSpamFwdTo, oPmgConfig.PRecipients, true);
            FillRecipientCombo(cmbHiSpamFwdTo, oPmgConfig.PRecipients, true);
            M_DisplayObject();
        }

        private void InitializeComponent()
        {
            chkEnabled = new CheckBox { Name = "chkEnabled", Text = "Check incoming messages for spam with SpamAssassin", Location = new Point(12, 12), Size = new Size(440, 22) };
            lbSizeLimit = new Label { Text = "Do not check messages larger than", Location = new Point(12, 43), Size = new Size(200, 20) };
            uctlSizeLimit = new uctlSizelimit { Name = "uctlSizeLimit", Location = new Point(218, 40), Size = new Size(150, 24), PUnit = "kB" };
            lbSpamFwd = new Label { Text = "Spam", Location = new Point(12, 75), Size = new Size(120, 20) };
            cmbSpamFwd = new ComboBox { Name = "cmbSpamFwd", Location = new Point(138, 72), Size = new Size(150, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmbSpamFwdTo = new ComboBox { Name = "cmbSpamFwdTo", Location = new Point(296, 72), Size = new Size(220, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            chkHiSpamApart = new CheckBox { Name = "chkHiSpamApart", Text = "Treat high-level spam apart", Location = new Point(12, 104), Size = new Size(220, 22) };
            lbHiSpamLevel = new Label { Text = "from score", Location = new Point(238, 107), Size = new Size(70, 20) };
            txtHiSpamLevel = new TextBox { Name = "txtHiSpamLevel", Location = new Point(310, 104), Size = new Size(50, 20) };
            lbHiSpamFwd = new Label { Text = "High-level spam", Location = new Point(12, 135), Size = new Size(120, 20) };
            cmbHiSpamFwd = new ComboBox { Name = "cmbHiSpamFwd", Location = new Point(138, 132), Size = new Size(150, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmbHiSpamFwdTo = new ComboBox { Name = "cmbHiSpamFwdTo", Location = new Point(296, 132), Size = new Size(220, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmdSave = new Button { Name = "cmdSave", Location = new Point(330, 170), Size = new Size(90, 28) };
            cmdCancel = new Button { Name = "cmdCancel", Location = new Point(426, 170), Size = new Size(90, 28), DialogResult = DialogResult.Cancel };
            cmdSave.Click += cmdSave_Click;
            chkHiSpamApart.CheckedChanged += delegate { txtHiSpamLevel.Enabled = cmbHiSpamFwd.Enabled = cmbHiSpamFwdTo.Enabled = chkHiSpamApart.Checked; };
            Shown += delegate { if (Owner != null) Icon = Owner.Icon; };

            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            ClientSize = new Size(528, 210);
            Controls.AddRange(new Control[] { chkEnabled, lbSizeLimit, uctlSizeLimit, lbSpamFwd, cmbSpamFwd, cmbSpamFwdTo, chkHiSpamApart,
                lbHiSpamLevel, txtHiSpamLevel, lbHiSpamFwd, cmbHiSpamFwd, cmbHiSpamFwdTo, cmdSave, cmdCancel });
            AcceptButton = cmdSave;
            CancelButton = cmdCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "Spam detection";
        }

        public override void M_DisplayObject()
        {
            chkEnabled.Checked = moSpamAssassin.PfEnabled;
            uctlSizeLimit.PValue = moSpamAssassin.PSizeLimit_kB;
            cmbSpamFwd.SelectedIndex = (int)moSpamAssassin.PSpamFwd;
            SelectRecipient(cmbSpamFwdTo, moSpamAssassin.PSpamFwdToRecip);
            chkHiSpamApart.Checked = moSpamAssassin.PHiSpamFwdSpecial;
            txtHiSpamLevel.Text = moSpamAssassin.PHiSpamLevel;
            cmbHiSpamFwd.SelectedIndex = (int)moSpamAssassin.PHiSpamFwd;
            SelectRecipient(cmbHiSpamFwdTo, moSpamAssassin.PHiSpamFwdToRecip);
            // Set explicitly because CheckedChanged does not fire when Checked is assigned the
            // value it already has, which would leave the high-level controls out of step.
            txtHiSpamLevel.Enabled = cmbHiSpamFwd.Enabled = cmbHiSpamFwdTo.Enabled = chkHiSpamApart.Checked;
        }

        /// <summary>
        /// Selects the last item whose recipient equals oRecipient by ==. When nothing matches, the
        /// previous selection stays. Every item must be a CListRecip, or the cast in the loop
        /// throws.
        /// </summary>
        internal static void SelectRecipient(ComboBox cmb, CRecipient oRecipient)
        {
            foreach (CListRecip item in cmb.Items)
            {
                if (item.PRecipient == oRecipient)
                    cmb.SelectedItem = item;
            }
        }

        private void cmdSave_Click(object sender, EventArgs e)
        {
            // Both recipients are read before the checks, so each combo must have a selected item.
            CRecipient oSpamTo = ((CListRecip)cmbSpamFwdTo.SelectedItem).PRecipient;
            CRecipient oHiSpamTo = ((CListRecip)cmbHiSpamFwdTo.SelectedItem).PRecipient;
            string strErr = null;
            // A recipient is required only for the "Forward to" choice, and for high-level spam
            // only when it is treated apart; the first failing check sets the message.
            if (cmbSpamFwd.SelectedIndex == (int)CRules.CSpamAssassin.SPAMASS_Fwd.Other && oSpamTo == null)
                strErr = Resources.SPAM_NeedRecipForSpam;
            else if (chkHiSpamApart.Checked && cmbHiSpamFwd.SelectedIndex == (int)CRules.CSpamAssassin.SPAMASS_Fwd.Other && oHiSpamTo == null)
                strErr = Resources.SPAM_NeedRecipForHiLevelSpam;
            if (strErr != null)
            {
                MessageBox.Show(this, strErr, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            moSpamAssassin.PfEnabled = chkEnabled.Checked;
            moSpamAssassin.PSizeLimit_kB = uctlSizeLimit.PValue;
            moSpamAssassin.PSpamFwd = (CRules.CSpamAssassin.SPAMASS_Fwd)cmbSpamFwd.SelectedIndex;
            moSpamAssassin.PSpamFwdToRecip = oSpamTo;
            moSpamAssassin.PHiSpamFwdSpecial = chkHiSpamApart.Checked;
            // The score is stored as trimmed text and is not parsed here.
            moSpamAssassin.PHiSpamLevel = txtHiSpamLevel.Text.Trim();
            moSpamAssassin.PHiSpamFwd = (CRules.CSpamAssassin.SPAMASS_Fwd)cmbHiSpamFwd.SelectedIndex;
            moSpamAssassin.PHiSpamFwdToRecip = oHiSpamTo;
            DialogResult = DialogResult.OK;
        }
    }
}
