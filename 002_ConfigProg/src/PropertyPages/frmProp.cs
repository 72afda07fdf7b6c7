/*
 * Base form for the configuration dialogs: it provides shared helpers that fill combo boxes, pick
 * and store file names, set up address autocompletion from a directory, and handle closing. The
 * fill helpers wrap each domain object in a small label class, sort the list case-insensitively
 * and bind it with DisplayMember "PLabel". Closing uses two steps: cmdCancel_Click sets
 * mfCloseClicked, and MCancelCloseAnyway, called while the form is closing, reads that flag and
 * can cancel the close. SelectFile and PrepFilenameForProperty share one rule: a local file must
 * sit in the configuration file's directory, while UNC paths may be anywhere.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using ConfigProg.Properties;

using GenUtilC;
using TalneFen;
using RenroLin;


namespace ConfigProg.PropertyPages {
	public partial class frmProp : Form {
		/// <summary>
		/// Set only by cmdCancel_Click. MCancelCloseAnyway reads it, and resets it when the user
		/// decides to stay on the form, so a later close is judged fresh.
		/// </summary>
		private Boolean mfCloseClicked;

		#region utility subs

		/// <summary>
		/// Combo item that pairs a display label with its account. The "(None)" entry carries a
		/// null account.
		/// </summary>
		protected class CListPop3 {
			public String PLabel { get;set; }
			public CPop3Account PPop3Account { get;set; }
		}

		protected static void FillPop3Combo(ComboBox comboPop3Account, CPop3Accounts oPop3Accounts) {

			List<CListPop3> listPop3Accounts = new List<CListPop3>();
			listPop3Accounts.Clear();
			// Each account becomes one item. Unlike the recipient combo, duplicates are not
			// removed here.
			oPop3Accounts.PList.ForEach(oPop3Account => {
				CListPop3 oCListPop3 = new CListPop3();
				oCListPop3.PLabel = oPop3Account.PstrLabel;
				oCListPop3.PPop3Account = oPop3Account;
				listPop3Accounts.Add(oCListPop3);
			});
			// The list is sorted before "(None)" is inserted, so "(None)" always stays at index 0.
			listPop3Accounts.Sort((x, y) => String.Compare(x.PLabel, y.PLabel, true));

			// Add (None) at the beginning.
			CListPop3 oCListPop3None = new CListPop3();
			oCListPop3None.PLabel = Resources.LABEL_NONE;
			oCListPop3None.PPop3Account = null;
			listPop3Accounts.Insert(0, oCListPop3None);

			comboPop3Account.DataSource = listPop3Accounts;
			// The combo box binds to this property by name, so renaming PLabel would break what is
			// displayed.
			comboPop3Account.DisplayMember = "PLabel";
		}


		internal class CListRecip {
			public String PLabel { get;set; }
			public CRecipient PRecipient { get;set; }
		}

		/// <summary>
		/// Builds recipient items from the SMTP addresses. Addresses that differ only in case are
		/// collapsed to the first one seen; for example "A@x" and "a@X" give a single item labelled
		/// "A@x".
		/// </summary>
		internal static void FillRecipientCombo(ComboBox comboRecipient, CRecipients oRecipients, Boolean fAddNone) {

			List<CListRecip> listRecipients = new List<CListRecip>();
			List<String> uniqueRecipients = new List<String>();	// lower case
			oRecipients.PList.ForEach(oRecipient => {
				CListRecip oCListRecip = new CListRecip();
				oCListRecip.PLabel = oRecipient.PSmtpAddress;
				if (!uniqueRecipients.Contains(oCListRecip.PLabel.ToLower())) {
					oCListRecip.PRecipient = oRecipient;
					listRecipients.Add(oCListRecip);
					uniqueRecipients.Add(oCListRecip.PLabel.ToLower());
				}
			});
			listRecipients.Sort((x, y) => String.Compare(x.PLabel, y.PLabel, true));

			// Add (None) at the beginning.
			if (fAddNone) {
				CListRecip oCListRecipNone = new CListRecip();
				oCListRecipNone.PLabel = Resources.LABEL_NONE;
				oCListRecipNone.PRecipient = null;
				listRecipients.Insert(0, oCListRecipNone);
			}

			comboRecipient.DataSource = listRecipients;
			comboRecipient.DisplayMember = "PLabel";
		}


		internal class CListWhatToSend {
			public String PLabel { get;set; }
			public CRule.WhatToSend PWhatToSend { get;set; }

			public CListWhatToSend(String strLabel, CRule.WhatToSend whatToSend) {
				PLabel = strLabel;
				PWhatToSend = whatToSend;
			}
		}

		/// <summary>
		/// A non-null useDataSource is bound unchanged; its items are also displayed through a
		/// PLabel property. Otherwise a list of two choices is built, or three when
		/// fIncludePlainMsg is true.
		/// </summary>
		internal static void FillWhatToSend(ComboBox cmbWhatToSend, Object useDataSource, Boolean fIncludePlainMsg) {
			if (useDataSource == null) {
				List<CListWhatToSend> lst = new List<CListWhatToSend>();
				lst.Add(new CListWhatToSend(CRule.WhatToSendToString(CRule.WhatToSend.JustAsIs), CRule.WhatToSend.JustAsIs));
				lst.Add(new CListWhatToSend(CRule.WhatToSendToString(CRule.WhatToSend.HtmlAltText), CRule.WhatToSend.HtmlAltText));
				if (fIncludePlainMsg) {
					lst.Add(new CListWhatToSend(CRule.WhatToSendToString(CRule.WhatToSend.PlainAltText), CRule.WhatToSend.PlainAltText));
				}
				cmbWhatToSend.DataSource = lst;
			} else {
				cmbWhatToSend.DataSource = useDataSource;
			}
			cmbWhatToSend.DisplayMember = "PLabel";
		}


		/// <summary>
		/// Only affects a TabControl, and needs at least one tab page, because TabPages[0] throws
		/// on an empty collection. CUtil.AltAccelerator may rewrite the first tab's text through
		/// ref; its result is kept in the control's Tag and the text is written back.
		/// </summary>
		internal static void GetAltAcceleratorKey(Control contr) {
			if (contr is TabControl) {
				TabPage tabPage1 = ((TabControl)contr).TabPages[0];
				String strPg = tabPage1.Text;
				contr.Tag = CUtil.AltAccelerator(ref strPg);
				tabPage1.Text = strPg;
			}
		}

		#endregion



		public frmProp() {
			InitializeComponent();
		}

		public virtual void M_DisplayObject() {
		}

		/// <summary>
		/// Returns true whenever the close came from the cancel button, even if the user then chose
		/// to stay, so the caller knows the close was already handled. A false result leaves the
		/// save decision to the caller.
		/// </summary>
		internal Boolean MCancelCloseAnyway(Boolean fFormDirty, String strDialogTitle, FormClosingEventArgs e) {
			if (mfCloseClicked) {
				if (fFormDirty) {
					// The prompt is only shown for a dirty form. Button2 (Cancel) is the default,
					// so pressing Enter keeps the form open.
					if (MessageBox.Show(Resources.GEN_CancelCloseAnyway,
										strDialogTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Question,
										MessageBoxDefaultButton.Button2) == DialogResult.Cancel) {
						e.Cancel = true;
						mfCloseClicked = false;
					}
				}
				return true;
			} else {
				return false;
			}
		}
		
		
		internal static Boolean MTrySaveBeforeClose(String strTitle, String strText, FormClosingEventArgs e) {
			Boolean fSaveChanges = false;

			// Cancel is the default button. Yes returns true; No returns false and lets the close
			// go on; Cancel also returns false but sets e.Cancel.
			switch (MessageBox.Show(strText, strTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3)) {
			case DialogResult.Yes:
				fSaveChanges = true;
				break;
			case DialogResult.Cancel:
				e.Cancel = true;
				break;
			}
			return fSaveChanges;
		}
		
		
		internal void cmdCancel_Click(Object sender, EventArgs e) {
			mfCloseClicked = true;
		}


		internal static Boolean SelectFile(CConfig oConfig, String strDialogTitle, out String strSelectedFilename) {
			strSelectedFilename = String.Empty;

			// An information box first tells the user which directory the file must be in.
			// Dismissing it with Cancel returns false without opening the file dialog.
			if (MessageBox.Show(String.Format(Resources.SelectFile_FileLocation, Path.GetDirectoryName(oConfig.ConfigIniFile)),
							strDialogTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) == DialogResult.OK) {
				using (OpenFileDialog oFileDialog = new OpenFileDialog()) {
					oFileDialog.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*";
					oFileDialog.FilterIndex = 0;
					oFileDialog.CheckFileExists = false;
					oFileDialog.CheckPathExists = true;
					oFileDialog.AddExtension = true;
					oFileDialog.InitialDirectory = Path.GetDirectoryName(oConfig.ConfigIniFile);
					oFileDialog.Title = strDialogTitle;
					Boolean fOk = false;
					if (oFileDialog.ShowDialog() == DialogResult.OK) {
						// Allow UNC
						if (CUtil.IsUncPath(oFileDialog.FileName)) {
							fOk = true;
						} else {
							// A local file is accepted only if its directory equals the
							// configuration file's directory, ignoring case. Otherwise the same
							// location hint is shown as an error and fOk stays false.
							if (String.Equals(Path.GetDirectoryName(oConfig.ConfigIniFile), Path.GetDirectoryName(oFileDialog.FileName), StringComparison.InvariantCultureIgnoreCase)) {
								fOk = true;
							} else {
								MessageBox.Show(String.Format(Resources.SelectFile_FileLocation, Path.GetDirectoryName(oConfig.ConfigIniFile)),
												strDialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
						}
    
						if (fOk) {
							if (!File.Exists(oFileDialog.FileName)) {
								try {
									// A file name that does not exist yet is accepted and created
									// empty here. Dispose releases the handle straight away, so
									// the file is not left open.
									System.IO.File.Create(oFileDialog.FileName).Dispose();
								} catch (Exception ex) {
									MessageBox.Show(String.Format(Resources.GEN_CantCreateFile, ex.Message), strDialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
									fOk = false;
								}
							}
						}
					}
					// The out name is empty unless the result is true.
					strSelectedFilename = fOk ? oFileDialog.FileName : String.Empty;
					return fOk;
				}
			} else {
				return false;
			}
		}


		internal String PrepFilenameForProperty(String strCompleteFilename) {
			if (String.IsNullOrEmpty(strCompleteFilename)) {
				return String.Empty;
			}
			// Mirrors SelectFile: a UNC path is stored in full, and a local path is reduced to its
			// file name because it must lie in the configuration directory. For example,
			// "C:\cfg\list.txt" becomes "list.txt", and null or "" gives "".
			return CUtil.IsUncPath(strCompleteFilename) ? strCompleteFilename : Path.GetFileName(strCompleteFilename);
		}


		// Returns true, if autocompletion has been set.
		public static Boolean TextboxSetDirectoryAutoComplete(CInternalMailServer oInternalMailServer, TextBox txtSmtpAddress, Boolean fAlwaysRefresh) {

			// Directory addresses are cached on the LDAP object. A search runs only when
			// fAlwaysRefresh is set or nothing is cached yet, with an hourglass shown while it
			// runs.
			if (oInternalMailServer.PLdap is CLdapAdsi) {
				CLdapAdsi oCLdapAdsi = (CLdapAdsi)oInternalMailServer.PLdap;

				if (fAlwaysRefresh || oCLdapAdsi.PSmtpAddresses == null) {
					CHourGlass.Enabled = true;
					using (new CHourGlass(true)) {
						oCLdapAdsi.M_ConnectAndSearch(string.Empty);
					}
				}

				// A search that still leaves the addresses null turns autocompletion off and
				// returns false.
				if (oCLdapAdsi.PSmtpAddresses == null) {
					txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.None;
					return false;
				} else {
					AutoCompleteStringCollection acsc = new AutoCompleteStringCollection();
					foreach (String s in oCLdapAdsi.PSmtpAddresses) {
						acsc.Add(s);
					}
					txtSmtpAddress.AutoCompleteCustomSource = acsc;
					txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.Suggest;
					return true;
				}

			} else if (oInternalMailServer.PLdap is CLdapDomino) {
				CLdapDomino oCLdapDomino = (CLdapDomino)oInternalMailServer.PLdap;

				if (fAlwaysRefresh || oCLdapDomino.PSmtpAddresses == null) {
					using (new CHourGlass(true)) {
						oCLdapDomino.M_ConnectAndSearch(oInternalMailServer.P_strLdapSrvIpAddr, oInternalMailServer.P_intLdapSrvPort, string.Empty);
					}
				}

				if (oCLdapDomino.PSmtpAddresses == null) {
					txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.None;
					return false;
				} else {
					AutoCompleteStringCollection acsc = new AutoCompleteStringCollection();
					foreach (String s in oCLdapDomino.PSmtpAddresses) {
						acsc.Add(s);
					}
					txtSmtpAddress.AutoCompleteCustomSource = acsc;
					txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.Suggest;
					return true;
				}
			}
			// Any other LDAP type leaves the text box untouched.
			return false;
		}



		// This is to determine whether user will have to wait for SmtpAddresses to be filled.
		public static Boolean CanDirectoryAutoComplete(CInternalMailServer oInternalMailServer) {
			// For ADSI the answer depends on whether a current AD domain can be found. For Domino
			// it is always true, and any other type gives false.
			if (oInternalMailServer.PLdap is CLdapAdsi) {
				return !String.IsNullOrEmpty(CLdapAdsi.GetCurrentAdDomain());

			} else if (oInternalMailServer.PLdap is CLdapDomino) {
				return true;
			}

			return false;
		}


		public static Boolean IsServerProtocolViolation(String strErrMsg, C_Pop3AccountRebex.Pop3State enuPop3State) {
			// True only while the POP3 list is being queried and the error text contains
			// "ServerProtocolViolation" in any case; the negated "< 0" test means the text was
			// found.
			return (enuPop3State == C_Pop3AccountRebex.Pop3State.QueryingList	// a somewhat critical operation
					&& !(strErrMsg.IndexOf("ServerProtocolViolation", StringComparison.InvariantCultureIgnoreCase) < 0));
		}


	}
}
