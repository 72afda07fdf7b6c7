/*
 * Edits the virus-check rule of a configuration. The constructor fills the combos and displays the
 * stored values, and M_DisplayObject also disables every control except Cancel when the licence
 * lacks the option, showing the alert label instead. Save validates the scanner folder, writes all
 * fields back and closes with OK. The check-mode combo index is cast to and from CVirusCheck.DoIt,
 * so its three texts follow that enum's order. Folder checks run only when the mode is not Never,
 * so the folder may be empty or missing while checking is off.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using ConfigProg.Properties;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    /// <summary>
    /// Virus check through the folder an on-access virus scanner watches: when to check, the
    /// folder, limits, and what happens to an infected message. A licence option: without it the
    /// settings are shown and cannot change. Save changes them in place (OK).
    /// </summary>
    public class frmAntiVirus : frmProp
    {
        private CPmgConfig moPmgConfig;
        private CVirusCheck moVirusCheck;

        private Label lbNotAllowed, lbDoCheck, lbFolder, lbSizeLimit, lbWait, lbFwdTo;
        private ComboBox cmbDoCheck, cmbFwdTo, cmbFwdWhat;
        private TextBox txtFolder, txtWait;
        private Button cmdBrowse, cmdSave, cmdCancel;
        private uctlSizelimit uctlSizeLimit;
        private CheckBox chkNotify, chkSetErrFlag;

        public frmAntiVirus(CPmgConfig oPmgConfig)
        {
            moPmgConfig = oPmgConfig;
            moVirusCheck = oPmgConfig.PRules.PVirusCheck;
            InitializeComponent();
            cmdSave.Text = Resources.GEN_Save;
            cmdCancel.Text = Resources.GEN_Cancel;
            lbNotAllowed.Text = Resources.VCHECK_LicNo;
            cmbDoCheck.Items.AddRange(new object[] { "Never", "For the accounts that ask for it", "Always" });
            FillRecipientCombo(cmbFwdTo, oPmgConfig.PRecipients, true);
            FillWhatToSend(cmbFwdWhat, null, true);
            M_DisplayObject();
        }

        private void InitializeComponent()
        {
            lbNotAllowed = new Label { Location = new Point(12, 12), Size = new Size(504, 20), BackColor = frmConfigMain.COLOR_Alert, Visible = false };
            lbDoCheck = new Label { Text = "Check messages", Location = new Point(12, 43), Size = new Size(140, 20) };
            cmbDoCheck = new ComboBox { Name = "cmbDoCheck", Location = new Point(158, 40), Size = new Size(250, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            lbFolder = new Label { Text = "Folder watched by the virus scanner", Location = new Point(12, 71), Size = new Size(140, 30) };
            txtFolder = new TextBox { Name = "txtFolder", Location = new Point(158, 68), Size = new Size(300, 20) };
            cmdBrowse = new Button { Name = "cmdBrowse", Text = "...", Location = new Point(464, 66), Size = new Size(52, 24) };
            lbSizeLimit = new Label { Text = "Do not check messages larger than", Location = new Point(12, 105), Size = new Size(140, 30) };
            uctlSizeLimit = new uctlSizelimit { Name = "uctlSizeLimit", Location = new Point(158, 102), Size = new Size(150, 24), PUnit = "kB" };
            lbWait = new Label { Text = "Wait for the scanner (seconds)", Location = new Point(12, 139), Size = new Size(140, 30) };
            txtWait = new TextBox { Name = "txtWait", Location = new Point(158, 136), Size = new Size(50, 20) };
            chkNotify = new CheckBox { Name = "chkNotify", Text = "Tell the intended recipients", Location = new Point(12, 172), Size = new Size(250, 22) };
            chkSetErrFlag = new CheckBox { Name = "chkSetErrFlag", Text = "Set the error flag", Location = new Point(268, 172), Size = new Size(248, 22) };
            lbFwdTo = new Label { Text = "Forward infected messages to", Location = new Point(12, 203), Size = new Size(140, 30) };
            cmbFwdTo = new ComboBox { Name = "cmbFwdTo", Location = new Point(158, 200), Size = new Size(200, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmbFwdWhat = new ComboBox { Name = "cmbFwdWhat", Location = new Point(366, 200), Size = new Size(150, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cmdSave = new Button { Name = "cmdSave", Location = new Point(330, 240), Size = new Size(90, 28) };
            cmdCancel = new Button { Name = "cmdCancel", Location = new Point(426, 240), Size = new Size(90, 28), DialogResult = DialogResult.Cancel };
            cmdSave.Click += cmdSave_Click;
            cmdBrowse.Click += cmdBrowse_Click;
            GenUtilC.CUtil.TextboxRestrictToNumbers(txtWait.Handle);
            Shown += delegate { if (Owner != null) Icon = Owner.Icon; };

            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.White;
            ClientSize = new Size(528, 280);
            Controls.AddRange(new Control[] { lbNotAllowed, lbDoCheck, cmbDoCheck, lbFolder, txtFolder, cmdBrowse, lbSizeLimit, uctlSizeLimit,
                lbWait, txtWait, chkNotify, chkSetErrFlag, lbFwdTo, cmbFwdTo, cmbFwdWhat, cmdSave, cmdCancel });
            AcceptButton = cmdSave;
            CancelButton = cmdCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "Virus check";
        }

        public override void M_DisplayObject()
        {
            cmbDoCheck.SelectedIndex = (int)moVirusCheck.PDoVCheck;
            txtFolder.Text = moVirusCheck.PstrVCheckInFolder;
            uctlSizeLimit.PValue = moVirusCheck.PintSizeLimit_kB;
            txtWait.Text = moVirusCheck.PintWaitSeconds.ToString();
            chkNotify.Checked = moVirusCheck.PfIntendedNotify;
            chkSetErrFlag.Checked = moVirusCheck.PfSetErrFlag;
            frmAntiSpam.SelectRecipient(cmbFwdTo, moVirusCheck.PFwdInfectedTo);
            // Picks the item whose value equals the stored one; if none matches, the earlier
            // selection stays.
            foreach (CListWhatToSend item in cmbFwdWhat.Items)
            {
                if (item.PWhatToSend == moVirusCheck.PFwdInfectedWhat)
                    cmbFwdWhat.SelectedItem = item;
            }

            // The virus check is a licence option: without it nothing here can change.
            bool fAllowed = moPmgConfig.PLicensePmg.P_AllowVCheck;
            lbNotAllowed.Visible = !fAllowed;
            // Walks only the form's direct children. Save is disabled as well, so without the
            // licence the dialog can only be cancelled.
            foreach (Control c in Controls)
            {
                if (c != lbNotAllowed && c != cmdCancel)
                    c.Enabled = fAllowed;
            }
        }

        private void cmdBrowse_Click(object sender, EventArgs e)
        {
            // The dialog starts at the typed folder, and the text is replaced only when the user
            // clicks OK.
            using (FolderBrowserDialog dlg = new FolderBrowserDialog { SelectedPath = txtFolder.Text })
            {
                if (dlg.ShowDialog(this) == DialogResult.OK)
                    txtFolder.Text = dlg.SelectedPath;
            }
        }

        private void cmdSave_Click(object sender, EventArgs e)
        {
            string strFolder = txtFolder.Text.Trim();
            string strErr = null;
            // The checks stop at the first failure. For the last one, the folder and a file name
            // go to CVirusCheck.M_CheckRwPermsInFolder, and on false its message is appended under
            // a heading.
            if (cmbDoCheck.SelectedIndex != (int)CVirusCheck.DoIt.Never)
            {
                if (strFolder.Length == 0)
                    strErr = Resources.VCHECK_NeedFolder;
                else if (!Directory.Exists(strFolder))
                    strErr = Resources.VCHECK_FolderNEX;
                else if (!CVirusCheck.M_CheckRwPermsInFolder(moPmgConfig.PConfig, strFolder, "pmgpermcheck.tmp", out strErr))
                    strErr = Resources.VCHECK_CheckPermsNOK + "\r\n" + strErr;
            }
            // An empty message counts as no error, since strErr also receives the permission
            // check's out value when that check passes.
            if (!string.IsNullOrEmpty(strErr))
            {
                MessageBox.Show(this, strErr, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            moVirusCheck.PDoVCheck = (CVirusCheck.DoIt)cmbDoCheck.SelectedIndex;
            moVirusCheck.PstrVCheckInFolder = strFolder;
            moVirusCheck.PintSizeLimit_kB = uctlSizeLimit.PValue;
            // The wait text goes through CUtil.ZeroForInvalid; the box was limited to digits at
            // setup.
            moVirusCheck.PintWaitSeconds = GenUtilC.CUtil.ZeroForInvalid(txtWait.Text);
            moVirusCheck.PfIntendedNotify = chkNotify.Checked;
            moVirusCheck.PfSetErrFlag = chkSetErrFlag.Checked;
            // Both casts assume the combo has a selected item of the type it was filled with.
            moVirusCheck.PFwdInfectedTo = ((CListRecip)cmbFwdTo.SelectedItem).PRecipient;
            moVirusCheck.PFwdInfectedWhat = ((CListWhatToSend)cmbFwdWhat.SelectedItem).PWhatToSend;
            DialogResult = DialogResult.OK;
        }
    }
}
