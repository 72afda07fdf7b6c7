/*
 * Shows a license key read from a file, the clipboard or the text box, and writes it to the
 * registration on activation. The radio buttons enable the input controls that match them. The
 * file browse button and the read button both call ShowLicence, which loads the key into the
 * shared moLicencePmg, fills the result labels and shows the activate button. cmdActivte_Click
 * then works on that same moLicencePmg, so it relies on ShowLicence having run first.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

using GenUtilB;
using GenUtilC;

namespace ConfigProg.Utility
{
    public partial class frmNewLicenseKey : Form
    {
		/// <summary>
		/// One license object, filled by ShowLicence and written by cmdActivte_Click. Each new read
		/// overwrites the previous key's state.
		/// </summary>
		private CLicensePmg moLicencePmg = new CLicensePmg();
		/// <summary>
		/// Support-contract code read from a license file. It is cleared on every read, so a key
		/// from text or the clipboard leaves it empty and UpdateSupport then does nothing.
		/// </summary>
		private string mstrSupportContract = String.Empty;

        public frmNewLicenseKey()
        {
            InitializeComponent();

			// Size is read after InitializeComponent, so it holds the designed size. The width may
			// grow to twice that size, but the height stays fixed.
			MinimumSize = Size;
			MaximumSize = new Size(2 * Size.Width, Size.Height);

			cmdCancel.Text = ConfigProg.Properties.Resources.GEN_Cancel;
		}

		private void cmdFromFileBrowse_Click(object sender, EventArgs e)
		{
			System.Windows.Forms.OpenFileDialog openFileDialogLicKey = new System.Windows.Forms.OpenFileDialog();
			openFileDialogLicKey.Title = ConfigProg.Properties.Resources.NEWLIC_SelectFile;
			openFileDialogLicKey.Filter = ConfigProg.Properties.Resources.NEWLIC_FileFilter;
			openFileDialogLicKey.FilterIndex = 0;
			openFileDialogLicKey.CheckFileExists = true;

			if (openFileDialogLicKey.ShowDialog() == DialogResult.OK)
			{
				ShowLicence(openFileDialogLicKey.FileName, true);
			}
		}

		/// <summary>
		/// Shared path for all three sources. fFromFile decides whether strFilenameOrLicKey is a
		/// file path or the key text itself.
		/// </summary>
		private void ShowLicence(string strFilenameOrLicKey, bool fFromFile)
		{
			moLicencePmg.P_enumCompany = C_License.EnumLicCompany.BELBEDOR;
			mstrSupportContract = String.Empty;

			if (fFromFile)
			{
                moLicencePmg.M_NichtMogeln(C_License.GetLicenseFrom.FromFile, strFilenameOrLicKey, "BELBEDOR MailGate", 900, false);

                // ... and find the support contract
                CProductSupport oSupp = new CProductSupport("BELBEDOR MailGate");
                // The contract code comes from the same file as the key.
                mstrSupportContract = oSupp.M_GetCodeFromIniFile(strFilenameOrLicKey);

                // file format of Lizenzdatei even wrong?
                if (moLicencePmg.P_enumErrCode == C_License.EnumLicErrCode.ECOdeTyp)
                {
                    // try the old version - it may be a sydezo license file
                    moLicencePmg.M_NichtMogeln(C_License.GetLicenseFrom.FromFile, strFilenameOrLicKey, "OctoMailGate", 900, true);
                    // The fallback read used a different section name, so the section is set back
                    // afterwards.
                    moLicencePmg.P_strSection = "BELBEDOR MailGate";
                }
			}
			else
			{
				// from textbox or clipboard
                // strip off possible description that spans over several lines
                string[] astrLines = strFilenameOrLicKey.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);
                // Split returns at least one element, so only the first line is kept. For example,
                // "ABC-123\r\nnote" becomes "ABC-123".
                if (astrLines != null && astrLines.Length >= 1)
                    strFilenameOrLicKey = astrLines[0].Trim();

                // strip of possible directive "LICSTR="
                if (strFilenameOrLicKey.IndexOf('=') >= 0)
                {
                    // "LICSTR= ABC-123" yields "LICSTR" and " ABC-123", and the trimmed second
                    // part is kept. If there are several '=' signs, only the text between the
                    // first and second is used.
                    astrLines = strFilenameOrLicKey.Split('=');
                    if (astrLines.Length >= 2)
                        strFilenameOrLicKey = astrLines[1].Trim();
                }

				// For text input the key goes in through P_strLCode, so the path and section
				// arguments are left empty.
				moLicencePmg.P_strLCode = strFilenameOrLicKey;
				moLicencePmg.M_NichtMogeln(C_License.GetLicenseFrom.FromText, String.Empty, String.Empty, 900, true);
            }

			// Fill display.
			cmdActivate.Visible = true;
			groupboxNewLicKey.Visible = true;
			txtLicensee.Text = moLicencePmg.P_Proprio;
			// A count of zero is shown as the no-limit text.
			lbNumberPop3Accounts.Text = String.Format(ConfigProg.Properties.Resources.LIC_MaxNumber, moLicencePmg.P_NombreLicences == 0 ? C_License.CONST_NoLimit : moLicencePmg.P_NombreLicences.ToString());
			lbExpires.Text = String.Format(ConfigProg.Properties.Resources.GEN_ExpiresOn, moLicencePmg.P_datExpiration == DateTime.MinValue ? C_License.CONST_Never : moLicencePmg.P_datExpiration.ToShortDateString());

            // Must run before P_OptionsLabel is read.
            moLicencePmg.M_AnalyzeExtra();
            lbLicenseOptions.Text = String.Format(ConfigProg.Properties.Resources.LIC_Options, moLicencePmg.P_OptionsLabel);
		}

		private void UpdateSupport()
		{
			// Only a key read from a file can have set the contract code.
			if (!String.IsNullOrEmpty(mstrSupportContract))
			{
				CProductSupport oSupp = new CProductSupport("BELBEDOR MailGate");
				oSupp.M_UpdateAboutSupport(mstrSupportContract);
			}
		}

		private void radioFromFile_CheckedChanged(object sender, EventArgs e)
		{
			cmdFromFileBrowse.Enabled = radioFromFile.Checked;
		}

		private void radioFromClipboardOrText_CheckedChanged(object sender, EventArgs e)
		{
			cmdFromRead.Enabled = radioFromTextbox.Checked | radioFromClipboard.Checked;
			txtLicKey.Enabled = radioFromTextbox.Checked;
		}

		private void cmdFromRead_Click(object sender, EventArgs e)
		{
			string strLicKey = String.Empty;
			if (radioFromClipboard.Checked)
			{
				strLicKey = Clipboard.GetText();
			}
			if (radioFromTextbox.Checked)
			{
				strLicKey = txtLicKey.Text;
			}

			// An empty clipboard or text box reads nothing, so the earlier display stays.
			if (!String.IsNullOrEmpty(strLicKey))
			{
				ShowLicence(strLicKey, false);
			}
		}

		private void cmdActivte_Click(object sender, EventArgs e)
		{
			bool fNewKeyAccepted;
			// Keys with P_Expires set are accepted at once; otherwise M_SchrActVal(true) decides.
			if (moLicencePmg.P_Expires)
				fNewKeyAccepted = true;
			else
				fNewKeyAccepted = CLicensePmg.M_SchrActVal(true);

			// update registration only if we may upgrade (just demo ended)
			if (fNewKeyAccepted)
			{
				moLicencePmg.P_strSection = "BELBEDOR MailGate";
				moLicencePmg.P_enumCompany = C_License.EnumLicCompany.BELBEDOR;
				if (moLicencePmg.M_UpdateLicenceReg())
				{
					// Called only after the registry update returned true.
					if (!moLicencePmg.P_Expires)
						CLicensePmg.M_SchrActVal(false);

					UpdateSupport();
				}
			}
			else
			{
				// A rejected key still passes its support contract on.
				MessageBox.Show(this, ConfigProg.Properties.Resources.ABOUT_MustUpgradeEval, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				UpdateSupport();
			}
			// Reached on every path, including when M_UpdateLicenceReg returns false.
			Hide();
		}

		private void frmNewLicenseKey_Shown(object sender, EventArgs e)
        {
            // from config prog's main window
            Icon = Owner.Icon;
        }

		private void groupbox_Paint(object sender, PaintEventArgs e)
		{
			// Both group boxes share this handler, so the box comes from sender.
			GroupBox g = (GroupBox)sender;
			// paints border around groupbox
			CUtil.DrawGroupBox(BackColor, g, e.Graphics, Color.Black, Color.Black);
		}
    }
}
