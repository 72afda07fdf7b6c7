/*
 * Dialog that tests the configured rules against one message and shows which rule, if any, would
 * act on it. The message is either built from the text fields or loaded from a file into the
 * shared moPop3Client. cmdTry_Click refreshes the rules, builds the message unless the "from file"
 * box is checked, runs the content check with the selected POP3 account, and hands the outcome to
 * ShowResult. Typing in any field unchecks that box through DisableMsgFromFile, so the next test
 * rebuilds the message from the fields. Errors the client raises reach the result box through
 * SetControlText.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

using ConfigProg.PropertyPages;
using ConfigProg.Properties;

using GenUtilC;
using TalneFen;
using RenroLin;



namespace ConfigProg.Utility {
	public partial class frmTryContentCheck : frmProp {

		/// <summary>
		/// Object with mutable attributes, accessible by all threads.
		/// </summary>
		private CRules moRules;
		/// <summary>
		/// Holds the message under test. MakeTestMessage and M_IncReadMsg both load into it, and
		/// the rule check reads from it.
		/// </summary>
		private C_Pop3AccountRebex moPop3Client = new C_Pop3AccountRebex();

		private delegate void SetTextCallBack(Control contr, String str);
		/// <summary>
		/// Captured on the UI thread when the form is created. The error handler applies it to
		/// whatever thread raises the event.
		/// </summary>
		System.Globalization.CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

		// =========================================================================

		public frmTryContentCheck(CPmgConfig oPmgConfig) {
			InitializeComponent();

			moRules = oPmgConfig.PRules;
			FillPop3Combo(cmbPop3Account, oPmgConfig.PPop3Accounts);
			cmdClose.Text = Resources.GEN_Close;

			moPop3Client.EUnexpectedError += moPop3Client_EUnexpectedError;
		}



		private void cmdTry_Click(Object sender, EventArgs e) {
			String strPendingRulesInitMessage;
			// The rules are refreshed before every test. The out message is not used here.
			moRules.M_UpdFileDataAndCheck(out strPendingRulesInitMessage);

			txtResult.Text = CUtil.EmptyString;
			
			CPop3Account oPop3Account = SelectedPop3Account();

			Boolean fMsgIsReady = true;
			// When the fields are the source, the message is rebuilt, and the box is disabled so
			// it cannot be re-checked while the client holds a constructed message. Only loading a
			// file enables it again.
			if (!chkMsgFromFile.Checked) {
				fMsgIsReady = MakeTestMessage();
				chkMsgFromFile.Enabled = false;
			}
			
			if (fMsgIsReady) {
				CRule oActiveRule;
				String strReason;
				
				// False means no rule applied, shown with an empty reason.
				if (moRules.M_ContentCheckWithPriority(txtSubject.Text, moPop3Client, oPop3Account, out oActiveRule, out strReason)) {
					ShowResult(oActiveRule, strReason, oPop3Account);

				} else {
					ShowResult(null, String.Empty, oPop3Account);
				}
			}
		}


		private CPop3Account SelectedPop3Account() {
			// SelectedItem is null for an empty list, and the "(None)" item also yields a null
			// account.
			var oSelectedPop3Account = (CListPop3)cmbPop3Account.SelectedItem;
			if (oSelectedPop3Account != null) {
				return oSelectedPop3Account.PPop3Account;
			}
			return null;
		}


		private Boolean MakeTestMessage() {
			try {
				moPop3Client.M_ConstructContentcheckMsg(txtSenderAddress.Text, txtHeaderName.Text, txtHeaderValue.Text,
														txtSubject.Text, txtHtml.Text, txtAttachments.Text.Trim());
				return true;
			} catch (Exception e) {
				MessageBox.Show(this, String.Format("Error making test message. Avoid using wildcards in file names. ({0})", e.Message), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
		}


		private void EnableControls(Boolean fEnable) {
		}
		private void cmdReadMsgFromFile_Click(Object sender, EventArgs e) {
			using (OpenFileDialog oFileDialog = new OpenFileDialog()) {
				oFileDialog.Filter = Resources.GEN_FileMaskEmail;
				oFileDialog.FilterIndex = 0;
				oFileDialog.CheckFileExists = true;
				oFileDialog.CheckPathExists = true;
				oFileDialog.AddExtension = true;
				oFileDialog.Title = Resources.TRYCONTENTCHECK_SelectFileWithMessage;
				if (oFileDialog.ShowDialog() == DialogResult.OK) {
					try {
						moPop3Client.M_IncReadMsg(false, oFileDialog.FileName);
						EnableControls(false);
						txtSenderAddress.Text = moPop3Client.get_PIncFrom(false, 0, C_Pop3AccountRebex.MailAddressField.Anywhere);
						txtSubject.Text = moPop3Client.get_PIncSubject(false);
						txtHtml.Text = moPop3Client.PIncHtmlText;
						List<String> listAtt = CRule.GetListOfAttachments(moPop3Client);
						// Joins with "; ", for example "a.pdf; b.doc".
						txtAttachments.Text = String.Join(';' + " ", listAtt.ToArray());
						// Setting the text boxes above fires DisableMsgFromFile, so the box is
						// checked after them, and the test below reads the loaded message.
						chkMsgFromFile.Checked = true;
						chkMsgFromFile.Enabled = true;

						// Runs the test at once on the loaded message.
						cmdTry_Click(null, null);	// This should initiate scan.
					} catch (Exception ex) {
						MessageBox.Show(this, String.Format("Error reading message file: {0}", ex.Message), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
			}
		}




		private void moPop3Client_EUnexpectedError(C_Pop3AccountRebex.Pop3State enumState, String strErrMsg) {
			Thread.CurrentThread.CurrentUICulture = mcurrCult;
			SetControlText(txtResult, strErrMsg);
		}



		/// <summary>
		/// Invoked by a background thread.
		/// </summary>
		private void SetControlText(Control contr, String str) {
			// Invoke re-runs this method on the UI thread, and the return stops the calling thread
			// from touching the control.
			if (InvokeRequired) {
				SetTextCallBack oSetTextCallBack = new SetTextCallBack(SetControlText);
				this.Invoke(oSetTextCallBack, new object[] { contr, str });
				return;
			}
			// Text boxes get the text appended and scrolled into view; other controls have their
			// text replaced.
			if (contr is TextBox) {
				contr.Text += str;
				((TextBox)contr).SelectionStart = contr.Text.Length;
				((TextBox)contr).ScrollToCaret();
			} else {
				contr.Text = str;
			}
		}



		private void ShowResult(CRule oActiveRule, String strReason, CPop3Account oPop3Account) {
			String strWarning = String.Empty;
			// Warns that the result may differ per account when some rules depend on a POP3
			// account but none is selected.
			if (moRules.P_fWeHavePop3AccountSelectiveRules && oPop3Account == null) {
				strWarning = Resources.TRYCCHECK_Pop3SensitiveWarning;
			}

			if (oActiveRule == null) {
				txtResult.ForeColor = SystemColors.WindowText;
				txtResult.Text = Resources.TRYCCHECK_NotIntercepted + "\r\n" + strReason + strWarning;
				lbResultColor.BackColor = Color.Transparent;
				return;
			}

			// Only Block and Pass write text. Any other function leaves the result box as
			// cmdTry_Click cleared it, but the rule's colour is still shown.
			switch (oActiveRule.PFunction) {
			case CRule.RuleFunction.Block:
				txtResult.Text = Resources.TRYCCHECK_Intercepted + "\r\n" + strReason + strWarning;
				break;
			case CRule.RuleFunction.Pass:
				txtResult.Text = Resources.TRYCCHECK_PassThrough + "\r\n" + strReason + strWarning;
				break;
			}
			lbResultColor.BackColor = oActiveRule.PDisplayColor;
		}


		private void cmdClose_Click(Object sender, EventArgs e) {
			Close();
		}
		private void frmTryContentCheck_Shown(Object sender, EventArgs e) {
			// Relies on the form being shown with an owner.
			Icon = Owner.Icon;
		}
		/// <summary>
		/// The owner must be a frmConfigMain; its reference to this dialog is cleared when the
		/// dialog closes.
		/// </summary>
		private void frmTryContentCheck_FormClosed(Object sender, FormClosedEventArgs e) {
			((frmConfigMain)Owner).PfrmTryContentCheck = null;
		}

		private void chkMsgFromFile_CheckedChanged(Object sender, EventArgs e) {
			txtResult.Text = CUtil.EmptyString;
		}


		/// <summary>
		/// Hooked to the TextChanged event of every message field.
		/// </summary>
		private void DisableMsgFromFile(Object sender, EventArgs e) {
			chkMsgFromFile.Checked = false;
		}

	}
}
