/*
 * Edits one recipient entry of the configuration: its SMTP address, the POP3 account it is fetched
 * from, routing keywords, other addresses and delivery flags. The constructor fills the POP3
 * combo, then DisplayProps copies the recipient, or defaults for a new one, into the controls and
 * clears the dirty state. Most edit events after that call SetDirtyState, which enables Save and
 * relabels Cancel. Save, or agreeing to save when a dirty form is closed, runs UpdateRecipient,
 * which validates through ValidateRecipientData and writes the controls back. Routing text is
 * normalized by CleanRInfo both when validating and when building the stored routing string.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using TalneFen;
using System.Collections.Generic;

namespace ConfigProg.PropertyPages
{
	/// <summary>
	/// Holds the edited recipient in moRecipient; callers read it back through PRecipient after an
	/// OK result, since a missing recipient is only created on save.
	/// </summary>
	public class frmPropsRecipient : frmProp
	{
		/// <summary>
		/// Set when the Allow Outgoing box changes; on save it makes the outgoing setting copy to
		/// every recipient with the same address.
		/// </summary>
		private bool mfOutgoingSizeTouched;
		private CPmgConfig moPmgConfig;
		private CRecipient moRecipient;
		private CPop3Accounts moPop3AccountsForList;
		/// <summary>
		/// When true, the account combo and both account buttons are disabled, and a new recipient
		/// gets the first account in the list.
		/// </summary>
		private bool mfNoPop3AccountModfification;
		/// <summary>
		/// True after an edit since DisplayProps; FORM_Closing uses it to decide whether to offer a
		/// save.
		/// </summary>
		private bool mfDirty;
		/// <summary>
		/// Keeps FORM_Closing from offering a save while a Save click is closing the form.
		/// </summary>
		private bool mfSaveClicked;

		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.SplitContainer splitProps;

		private System.Windows.Forms.Button cmdSave;
		private System.Windows.Forms.Button cmdCancel;
		private System.Windows.Forms.Label lbSmtpAddress;
		private System.Windows.Forms.TextBox txtSmtpAddress;
		private System.Windows.Forms.Button cmdPop3AccountAdd;
		private System.Windows.Forms.Button cmdPop3AccountProps;
		private System.Windows.Forms.Label lbPop3Account;
		private System.Windows.Forms.ComboBox cmbPop3Account;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.TextBox txtOtherSmtpAddresses;
		private System.Windows.Forms.Label lbOtherSmtpAddresses;
		private System.Windows.Forms.TextBox txtRoutingInfo;
		private System.Windows.Forms.Label lbKeywords;
		private System.Windows.Forms.CheckBox chkAllMessages;
		private System.Windows.Forms.CheckBox chkSessionLog;
		private System.Windows.Forms.CheckBox chkDontDelete;
		private System.Windows.Forms.CheckBox chkSendNonDeliverable;
		private System.Windows.Forms.Button cmdSendTestMessage;
		private System.Windows.Forms.CheckBox chkAllowOutgoing;
		private System.Windows.Forms.GroupBox groupSuggest;
		private System.Windows.Forms.RadioButton radioSuggestOtherRecip;
		private System.Windows.Forms.RadioButton radioSuggestExisting;
		private System.Windows.Forms.RadioButton radioSuggestNothing;

		private System.Windows.Forms.Label lbPop3AccntComments;
		private System.Windows.Forms.HelpProvider helpProvider;
		private System.Windows.Forms.ToolTip toolTip1;
		/// <summary>
		/// Separator used to show list entries in the text boxes; CleanRInfo turns the space after
		/// ';' back into a plain ';' when the text is read.
		/// </summary>
		private string SEP = ";" + ' ';

		public frmPropsRecipient(CPmgConfig oPmgConfig, CRecipient oRecipient, CPop3Accounts oPop3AccountsForList, bool fNoPop3AccountModification)
		{
			InitializeComponent();

			this.moRecipient = oRecipient;
			this.moPop3AccountsForList = oPop3AccountsForList;
			this.moPmgConfig = oPmgConfig;
			this.mfNoPop3AccountModfification = fNoPop3AccountModification;

			// The combo must be filled before DisplayProps, which selects an entry by setting its
			// Text.
			frmProp.FillPop3Combo(this.cmbPop3Account, this.moPop3AccountsForList);
			
			DisplayProps();

			
			// Restores the saved suggestion mode; checking a radio button fires its handler, which
			// installs the matching auto-complete source. None needs no case because the designer
			// already checks radioSuggestNothing.
			CAutoCompleteModes.AutocompleteMode enm = oPmgConfig.PUiConfig.PAutoCompleteModes.MGetFor(CUIConfig.UIElement.Recipients, CAutoCompleteModes.AutocompleteMode.None);
			switch (enm)
			{
				case CAutoCompleteModes.AutocompleteMode.DirectorySmtpAddresses:
					this.radioSuggestExisting.Checked = true;
					break;

				case CAutoCompleteModes.AutocompleteMode.ExistingSmtpAddresses:
					this.radioSuggestOtherRecip.Checked = true;
					break;
			}
			this.txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.Suggest;
			this.txtSmtpAddress.AutoCompleteSource = AutoCompleteSource.CustomSource;
			// The directory option is disabled when CanDirectoryAutoComplete says the internal
			// mail server cannot serve it.
			this.radioSuggestExisting.Enabled = frmProp.CanDirectoryAutoComplete(oPmgConfig.PInternalMailServer);
			
			this.cmdCancel.Text = ConfigProg.Properties.Resources.GEN_Close;
			this.cmdSave.Text = ConfigProg.Properties.Resources.GEN_Save;
			// Registers this form's help context with the config's help provider.
			oPmgConfig.PConfig.SetHelpProvider(this.helpProvider, this, 430);
		}

		public CRecipient PRecipient
		{
			get
			{
				return this.moRecipient;
			}
		}

		/// <summary>
		/// Copies the recipient into the controls; the handlers fired while filling mark the form
		/// dirty, so the reset at the end must stay last.
		/// </summary>
		private void DisplayProps()
		{
			if (pIsNewRecipient)
			{
				// Autochoose the very first account for the user.
				if (this.mfNoPop3AccountModfification)
				{
					// Requires at least one account in the list whenever the account is fixed.
					this.cmbPop3Account.Text = this.moPop3AccountsForList.PList[0].PstrLabel;
				}

				MakeKeywordComment();
				MakeOtherSmtpComments();
				if (this.moRecipient != null)
				{
					// The same '*' value RoutingInfoCollect writes when All Messages is checked
					// and no other addresses are given.
					this.moRecipient.PRoutingInfo = '*'.ToString();
					RoutingInfoSetControls();
					this.chkDontDelete.Checked = this.moRecipient.PDontDelete;
					// Zero is not -1, so Allow Outgoing starts checked.
					SetMaxOutgoingMsgSize(0);
				}
			}
			else
			{
				this.txtSmtpAddress.Text = this.moRecipient.PSmtpAddress;
				// A recipient without an account shows the resource label for none.
				this.cmbPop3Account.Text = this.moRecipient.PPop3Account == null ? ConfigProg.Properties.Resources.LABEL_NONE : this.moRecipient.PPop3Account.PstrLabel;
				RoutingInfoSetControls();

				this.chkDontDelete.Checked = this.moRecipient.PDontDelete;
				this.chkSendNonDeliverable.Checked = this.moRecipient.PSendUnroutable;
				this.chkSessionLog.Checked = this.moRecipient.PSendLogMessage;
				SetMaxOutgoingMsgSize(this.moRecipient.PMaxMessageSize);
			}

			this.cmbPop3Account.Enabled = !this.mfNoPop3AccountModfification;
			Pop3AccountEditButtons();

			this.txtSmtpAddress.SelectionLength = 0;
			this.txtSmtpAddress.SelectionStart = 0;

			this.mfDirty = false;
			this.cmdSave.Enabled = false;
			this.cmdCancel.Text = ConfigProg.Properties.Resources.GEN_Close;
			// Test sending is disabled only when the config folder came from the command line and
			// incoming mail goes to the loopback address; either condition alone leaves it
			// enabled.
			this.cmdSendTestMessage.Enabled = !moPmgConfig.PConfig.PConfigFolderFromCommandLine || ! string.Equals(moPmgConfig.PInternalMailServer.P_strSendIncomingTo, "127.0.0.1");
		}

		/// <summary>
		/// A null recipient or one without an SMTP address counts as new, which picks the default
		/// branch of DisplayProps.
		/// </summary>
		private bool pIsNewRecipient
		{
			get
			{
				return this.moRecipient == null || string.IsNullOrEmpty(this.moRecipient.PSmtpAddress);
			}
		}

		private void Pop3AccountEditButtons()
		{
			// Properties needs a selected account; both buttons stay off when account changes are
			// forbidden.
			this.cmdPop3AccountProps.Enabled = !this.mfNoPop3AccountModfification && this.SelectedPop3Account() != null;
			this.cmdPop3AccountAdd.Enabled = !this.mfNoPop3AccountModfification;
		}

		private void RoutingInfoSetControls()
		{
			bool fAllMessages;
			List<string> listRoutingInfo, listOtherSmtpAddr;
			bool fSmtpLoginTag;
			// Splits the stored routing string into the All Messages flag, keyword list,
			// other-address list and login tag flag.
			this.moRecipient.MDispatchRoutingInfo(out fAllMessages, out listRoutingInfo, out listOtherSmtpAddr, out fSmtpLoginTag);
			this.chkAllMessages.Checked = fAllMessages;
			// A null keyword list shows as empty; entries are joined with SEP, e.g. [a, b] becomes
			// 'a; b'.
			this.txtRoutingInfo.Text = listRoutingInfo == null ? string.Empty : string.Join(this.SEP, listRoutingInfo.ToArray());
			this.txtOtherSmtpAddresses.Text = this.FormatOtherSmtpAddr(listOtherSmtpAddr, fSmtpLoginTag);
		}

		private string FormatOtherSmtpAddr(List<string> listSmtpAddr, bool fsmtpLoginTag)
		{
			// The tag is appended after the joined list, separated like any other entry, so it is
			// parsed back as its own entry.
			string strmoreSender = fsmtpLoginTag ? COutgoing.TAG_SMTPLOGIN : string.Empty;
			if (listSmtpAddr == null)
			{
				return strmoreSender;
			}

			// Example: entries [x, y] with the tag give 'x; y; ' followed by the tag; no entries
			// with the tag give the tag alone, since the middle separator needs Count > 0.
			return string.Join(this.SEP, listSmtpAddr.ToArray()) + (fsmtpLoginTag && listSmtpAddr.Count > 0 ? this.SEP : string.Empty) + strmoreSender;
		}

		
		// 3.12.32: If smtp->none we postfix smtp address to non-smtp 'other' addresses.
		//			But this doesn't work if noprefix possible, thus 'sender' addresses should not contain smtp address.
		private bool CheckForLocalSmtpInOther()
		{
			bool fDummy;
			// Parses the other-address text twice with a scratch recipient, first with an empty
			// SMTP address and then with the typed one, and compares how many addresses come back.
			CRecipient oRecipient = new CRecipient(this.moPmgConfig.PConfig);
			oRecipient.PSmtpAddress = string.Empty;
			oRecipient.PRoutingInfo = this.CleanRInfo(this.txtOtherSmtpAddresses.Text, out fDummy);
			bool fAllMessages;
			bool fSmtpLoginTag;
			List<string> listRoutingInfo;
			List<string> listSmtpAddrOnly;
			oRecipient.MDispatchRoutingInfo(out fAllMessages, out listRoutingInfo, out listSmtpAddrOnly, out fSmtpLoginTag);

			// Check
			oRecipient.PSmtpAddress = this.txtSmtpAddress.Text;
			List<string> listSmtpAddrAndOther;
			oRecipient.MDispatchRoutingInfo(out fAllMessages, out listRoutingInfo, out listSmtpAddrAndOther, out fSmtpLoginTag);
			bool fProblem;
			if (listSmtpAddrOnly == null || listSmtpAddrOnly.Count == 0)
			{
				fProblem = false;
			}
			else
			{
				if (listSmtpAddrAndOther == null || listSmtpAddrAndOther.Count == 0)
				{
					// This should never be possible.
					fProblem = true;
				}
				else
				{
					// A shorter list once the typed address is set counts as a problem, e.g. 2
					// entries without it and 1 with it gives fProblem true.
					fProblem = listSmtpAddrAndOther.Count < listSmtpAddrOnly.Count;
				}
			}

			if (fProblem)
			{
				MessageBox.Show(ConfigProg.Properties.Resources.RECIP_SmtpAddrDontIncludeInOther, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
			}

			// True when no problem was found; otherwise the message has already been shown.
			return ! fProblem;
		}	

		/// <summary>
		/// Builds the stored routing string from the controls: '*' plus the other addresses when
		/// All Messages is checked, else the cleaned keywords then the other addresses, joined by
		/// ';'. fCharsRemoved tells whether CleanRInfo shaved brackets from either field; fHaveInfo
		/// is false only for empty keywords without All Messages.
		/// </summary>
		private string RoutingInfoCollect(out bool fCharsRemoved, out bool fHaveInfo)
		{
			string strRoutingInfoNew, strOtherSmtpAddresses;
			if (this.chkAllMessages.Checked)
			{
				strOtherSmtpAddresses = this.CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
				fHaveInfo = true;
				// Example: other text 'a@x, b@y' gives '*;a@x;b@y'; empty other text gives just
				// '*'.
				return '*' + (string.IsNullOrEmpty(strOtherSmtpAddresses) ? string.Empty : ';'.ToString()) + strOtherSmtpAddresses;
			}
			else
			{
				strRoutingInfoNew = this.CleanRInfo(this.txtRoutingInfo.Text, out fCharsRemoved);
				fHaveInfo = !string.IsNullOrEmpty(strRoutingInfoNew);

				this.CheckForLocalSmtpInOther();
			
				// Keeps the first field's flag because the next call overwrites the out parameter.
				bool fCharsRemoved2 = fCharsRemoved;
				strOtherSmtpAddresses = this.CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
				fCharsRemoved = fCharsRemoved2 || fCharsRemoved;
				
				// The ';' is added only when both parts are non-empty, e.g. 'kw' and 'a@x' give
				// 'kw;a@x', while 'kw' and '' give 'kw'.
				return strRoutingInfoNew + 
					((!string.IsNullOrEmpty(strRoutingInfoNew) && !string.IsNullOrEmpty(strOtherSmtpAddresses)) ? ';'.ToString() : string.Empty) +
					strOtherSmtpAddresses;
			}
		}


		/// <summary>
		/// Trims before checking and shows the invalid-address message itself on failure, so
		/// callers only add focus or their own follow-up.
		/// </summary>
		private bool ValidateEmailAddress(string strAddr)
		{
			strAddr = strAddr.Trim();
			bool fDummy;
			bool fValid = GenUtilC.CInetMail.ValidSmtpAddr(strAddr, out fDummy);
			if (fValid)
			{
				return true;
			}

			MessageBox.Show(ConfigProg.Properties.Resources.RECIP_SmtpAddrNonValid, this.Text, MessageBoxButtons.OK, 
				MessageBoxIcon.Exclamation);
			return false;
		}

		/// <summary>
		/// Normalizes a user list into ';'-separated entries: commas become ';', spaces beside ';'
		/// and doubled ';' go, non-printing characters are dropped, ';' at the ends is trimmed,
		/// then every '(', ')', '&lt;' and '&gt;' is removed. fCharsRemoved is true only when that
		/// last step shortened the string.
		/// </summary>
		private string CleanRInfo(string strRInfo, out bool fCharsRemoved)
		{
			strRInfo = strRInfo.Trim();
			strRInfo = strRInfo.Replace(',', ';');
			strRInfo = strRInfo.Replace(' '.ToString() + ';', ';'.ToString());
			strRInfo = strRInfo.Replace(';' + " ", ';'.ToString());
			strRInfo = strRInfo.Replace(';'.ToString() + ';', ';'.ToString());

			strRInfo = GenUtilC.CUtil.ReplaceNonPrinting(strRInfo, string.Empty);		// Remove non-printing chars (cut&paste)
			strRInfo = GenUtilC.CUtil.RemovePattern(strRInfo, ';', true, true, true);	// Remove ; at beginning and end. Also two in a row.

			// Pretty lame, but in order to be user friendly, allow us to paste addresses right
			// from a calendar item. And also to paste the mail addresses from the UI of a Microsoft mail app.
			int iLenBefore = strRInfo.Length;
			const string strWhatToShave = "()<>";
			for (int i = 0; i < strWhatToShave.Length; i++)
			{
				// Example: '<a@x>, (b@y)' becomes '<a@x>;(b@y)' and then 'a@x;b@y', with
				// fCharsRemoved true.
				strRInfo = strRInfo.Replace(strWhatToShave[i].ToString(), string.Empty); 
			}

			fCharsRemoved = strRInfo.Length != iLenBefore;
			return strRInfo;
		}

		// Check email addresses in 'other recipient'/'sender address' field.
		// Check for non-'SMTP:' (the @SMTP) part is done by caller.
		// It can also contain non-smtp protocol addresses.
		private bool ValidateSmtpAddresses()
		{
			bool fCharsRemoved;
			string strOtherSmtpAddresses = this.CleanRInfo(this.txtOtherSmtpAddresses.Text, out fCharsRemoved);
			if (string.IsNullOrEmpty(strOtherSmtpAddresses))
			{
				return true;
			}

			// Each ';' entry must pass ValidSmtpAddr; the first failure returns false, and an
			// empty field passed above.
			string[] arStrAddresses = strOtherSmtpAddresses.Split(';');
			bool fDummy;
			foreach (string strAddr in arStrAddresses)
			{
				if (! GenUtilC.CInetMail.ValidSmtpAddr(strAddr, out fDummy))
				{
					return false;
				}
			}

			return true;
		}

		private CPop3Account SelectedPop3Account()
		{
			// Combo items must be CListPop3 for this cast; null means nothing is selected.
			CListPop3 cp = (CListPop3)this.cmbPop3Account.SelectedItem;
			if (cp != null)
			{
				return cp.PPop3Account;
			}
			return null;
		}

		/// <summary>
		/// Checks the SMTP address, then the keyword field, then the other addresses, focusing the
		/// offending box and returning false at the first hard failure.
		/// </summary>
		private bool ValidateRecipientData()
		{
			if (! this.ValidateEmailAddress(this.txtSmtpAddress.Text))
			{
				this.txtSmtpAddress.Focus();
				return false;
			}

			// Starts true and is recomputed only when keywords are in use and an account is
			// selected: true for a 'Received' header, or for a non-empty header not flagged for
			// keywords.
			bool fEmptyEnvelopeHeader = true;
			if (!this.chkAllMessages.Checked && this.SelectedPop3Account() != null)
			{
				CPop3Account oPop3 = ((frmProp.CListPop3)this.cmbPop3Account.SelectedItem).PPop3Account;
				string strHeader = oPop3.PstrEnvelopeInfoHeader;
				fEmptyEnvelopeHeader = string.Equals(strHeader, "Received", StringComparison.CurrentCultureIgnoreCase) || (! string.IsNullOrEmpty(strHeader) && !oPop3.PfEnvelopeHeaderKW);
			}

			bool fCharsRemoved;
			string strRoutingInfoNew = CleanRInfo(this.txtRoutingInfo.Text, out fCharsRemoved);
			// Empty keywords here only warn; validation goes on.
			if (string.IsNullOrEmpty(strRoutingInfoNew) && !fEmptyEnvelopeHeader)
			{
				MessageBox.Show(ConfigProg.Properties.Resources.RECIP_NoRoutingCrit, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}

			// Tests the raw text, so an '@' anywhere in the keyword box stops the save, even while
			// All Messages disables that box.
			if (this.txtRoutingInfo.Text.IndexOf('@') >= 0)
			{
				MessageBox.Show(ConfigProg.Properties.Resources.RECIP_RoutingCritNoAt, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				this.txtRoutingInfo.Focus();
				return false;
			}

			if (!this.ValidateSmtpAddresses())
			{
				MessageBox.Show(ConfigProg.Properties.Resources.RECIP_OtherSmtpAddrNOK, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				this.txtOtherSmtpAddresses.Focus();
				return false;
			}

			return true;
		}

		// return false on failure
		private bool UpdateRecipient()
		{
			// Nothing is written to the recipient when validation fails.
			if (! this.ValidateRecipientData())
			{
				return false;
			}

			if (this.moRecipient == null)
			{
				// Created only here, so PRecipient stays null for a new entry until a save
				// succeeds.
				this.moRecipient = new CRecipient(this.moPmgConfig.PConfig);
			}

			this.moRecipient.PSmtpAddress = this.txtSmtpAddress.Text;
			this.moRecipient.PPop3Account = this.SelectedPop3Account();

			bool fDummy;
			bool fHaveInfo;
			this.moRecipient.PRoutingInfo = this.RoutingInfoCollect(out fDummy, out fHaveInfo);

			// The previous flag is kept so that clearing it can trigger the check below.
			bool fReminderWasSet = this.moRecipient.PSendUnroutable;
			this.moRecipient.PSendUnroutable = this.chkSendNonDeliverable.Checked;
			this.moRecipient.PSendLogMessage = this.chkSessionLog.Checked;

			this.moRecipient.PDontDelete = this.chkDontDelete.Checked;
			// Stores 0 when Allow Outgoing is checked and -1 when not, matching the -1 test in
			// SetMaxOutgoingMsgSize.
			if (this.chkAllowOutgoing.Checked)
			{
				this.moRecipient.PMaxMessageSize = 0;
			}
			else
			{
				this.moRecipient.PMaxMessageSize = -1;
			}

			if (this.mfOutgoingSizeTouched)
			{
				// Apply also to possible other recipients with the same name.
				this.moPmgConfig.PRecipients.PList.ForEach(delegate(CRecipient oRecip)  {
					// Case-insensitive, so 'A@x' and 'a@x' share one setting.
					if (string.Compare(oRecip.PSmtpAddress, this.moRecipient.PSmtpAddress, true) == 0)
					{
						oRecip.PMaxMessageSize = this.moRecipient.PMaxMessageSize;
					}
				});
			}

			// Runs only when the send-unroutable flag went from set to cleared, passing the
			// selected account and the recipient list to the POP3 page's check.
			if (fReminderWasSet && !this.moRecipient.PSendUnroutable)
			{
				frmPropsPop3Account.M_Check4UnroutableDest(this, SelectedPop3Account(), this.moPmgConfig.PRecipients, false, true);
			}

			// Lets the caller see OK and read PRecipient.
			this.DialogResult = DialogResult.OK;
			return true;
		}

		/// <summary>
		/// The label's designer text is cached in Tag on the first call, so later calls rebuild
		/// from it instead of appending lines again.
		/// </summary>
		private void MakeKeywordComment()
		{
			if (this.lbKeywords.Tag == null)
			{
				this.lbKeywords.Tag = this.lbKeywords.Text;
			}

			string str;
			if (this.SelectedPop3Account() == null)
			{
				str = string.Empty;
				this.lbPop3AccntComments.Text = string.Empty;
			}
			else
			{
				str = (string)this.lbKeywords.Tag;
				// The header line is added only for a keyword header other than 'Received'.
				if (!string.IsNullOrEmpty(this.SelectedPop3Account().PstrEnvelopeInfoHeader) && this.SelectedPop3Account().PfEnvelopeHeaderKW
					&& !string.Equals(this.SelectedPop3Account().PstrEnvelopeInfoHeader, "Received", StringComparison.InvariantCultureIgnoreCase)
					)
				{
					str = str + Environment.NewLine + string.Format(ConfigProg.Properties.Resources.RECIP_Routing_InHeader, this.SelectedPop3Account().PstrEnvelopeInfoHeader);
				}
				
				// Only add 'nothing' comment if we can say that the smpt: addresses are always checked irrespective of tag line.
				if (string.IsNullOrEmpty(this.SelectedPop3Account().PstrEnvelopeInfoHeader) || ! this.SelectedPop3Account().PfEnvelopeHeaderExclusive)
				{
					str = str + Environment.NewLine + ConfigProg.Properties.Resources.RECIP_Routing_SmtpName;
				}
				this.lbPop3AccntComments.Text = this.SelectedPop3Account().PstrComment;
			}
			this.lbKeywords.Text = str;
		}

		private void MakeOtherSmtpComments()
		{
			// Same Tag caching as MakeKeywordComment; the header line is added when the account
			// has a header not flagged for keywords.
			if (this.lbOtherSmtpAddresses.Tag == null)
			{
				this.lbOtherSmtpAddresses.Tag = this.lbOtherSmtpAddresses.Text;
			}
			string str = (string)this.lbOtherSmtpAddresses.Tag;
			if (this.SelectedPop3Account() != null && !string.IsNullOrEmpty(this.SelectedPop3Account().PstrEnvelopeInfoHeader)
				&& !this.SelectedPop3Account().PfEnvelopeHeaderKW)
			{
				str = str + Environment.NewLine + string.Format(ConfigProg.Properties.Resources.RECIP_Routing_InHeader, this.SelectedPop3Account().PstrEnvelopeInfoHeader);
			}
			this.lbOtherSmtpAddresses.Text = str;
		}

		private void cmdSave_click(object sender, System.EventArgs e)
		{
			// set before UpdateRecipient: under Mono its DialogResult closes the form at once
			this.mfSaveClicked = true;
			if (this.UpdateRecipient())
			{
				this.Close();
			}
			else
			{
				// Cleared again so a later close still offers to save the changes.
				this.mfSaveClicked = false;
			}
		}

		/// <summary>
		/// When the typed address matches an existing recipient, ignoring case, its outgoing
		/// setting goes into the checkbox; if that changes the box, its handler also sets
		/// mfOutgoingSizeTouched.
		/// </summary>
		private void txtSmtpAddress_Leave(object sender, System.EventArgs e)
		{
			// Propagate to "Allow Outgoing"

			if (string.IsNullOrEmpty(this.txtSmtpAddress.Text))
			{
				return;
			}

			CRecipient oRecipModel = this.moPmgConfig.PRecipients.PList.Find (delegate(CRecipient oR) {
				return string.Equals(oR.PSmtpAddress, this.txtSmtpAddress.Text, StringComparison.CurrentCultureIgnoreCase);
			});

			if (oRecipModel != null)
			{
				SetMaxOutgoingMsgSize(oRecipModel.PMaxMessageSize);
			}
			// else: New recipient, don't touch.
		}

		private void SetMaxOutgoingMsgSize(int intMaxMsgSize)
		{
			// -1 clears the box and any other size, including 0, checks it; the box is editable
			// only while POutgoing.P_TakeCareOf is true.
			this.chkAllowOutgoing.Checked = intMaxMsgSize != -1;
			this.chkAllowOutgoing.Enabled = this.moPmgConfig.POutgoing.P_TakeCareOf;
		}

		private void Form_Load(object sender, System.EventArgs e)
		{
			// Limits the combo to its list entries.
			this.cmbPop3Account.DropDownStyle = ComboBoxStyle.DropDownList;
		}

		private void FORM_Closing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			// If the base check returns true nothing more happens; otherwise a dirty form closed
			// by the user without Save is offered a save, and a failed save cancels the close.
			if (MCancelCloseAnyway(this.mfDirty, this.Text, e))
			{
				return;
			}


			if (this.mfDirty && !this.mfSaveClicked && e.CloseReason == CloseReason.UserClosing
				&& MTrySaveBeforeClose(this.Text, ConfigProg.Properties.Resources.RECIP_Update, e))
			{
				if (!this.UpdateRecipient())
				{
					e.Cancel = true; // could not save
				}
			}
		}

		private void chkAllowOutgoing_CheckedChanged(object sender, System.EventArgs e)
		{
			// Also set by changes made from code, such as txtSmtpAddress_Leave.
			this.mfOutgoingSizeTouched = true;
			this.SetDirtyState();
		}

		private void SelectFileAndSend(int intPort)
		{
			// The using block disposes the dialog; the chosen file goes to the typed address
			// through frmTryConnection with the internal server's host, SSL and login settings.
			using (OpenFileDialog oFdgSelectFile = new OpenFileDialog())
			{
				oFdgSelectFile.Filter = ConfigProg.Properties.Resources.GEN_FileMaskEmail;
				oFdgSelectFile.FilterIndex = 0;
				oFdgSelectFile.CheckFileExists = true;
				oFdgSelectFile.CheckPathExists = true;
				oFdgSelectFile.AddExtension = true;
				oFdgSelectFile.Title = ConfigProg.Properties.Resources.RECIP_SelectFileWithMessage;

				if (oFdgSelectFile.ShowDialog() == DialogResult.OK)
				{
					ConfigProg.Utility.frmTryConnection frm = new ConfigProg.Utility.frmTryConnection(this);
					frm.MSendFile(this.moPmgConfig.POptions, this.moPmgConfig.PInternalMailServer.P_strSendIncomingTo, intPort, this.moPmgConfig.PInternalMailServer.P_enumUseSSL, this.moPmgConfig.PInternalMailServer.P_strSmtpLogin, this.moPmgConfig.PInternalMailServer.P_strSmtpPwd, this.moPmgConfig.PInternalMailServer.P_enumSmtpAuth, this.txtSmtpAddress.Text, oFdgSelectFile.FileName);
				}
			}
		}

		private void cmdSendTestMessage_Click(object sender, System.EventArgs e)
		{
			if (! this.ValidateEmailAddress(this.txtSmtpAddress.Text))
			{
				MessageBox.Show("Please enter a valid SMTP address first.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}

			if (string.IsNullOrEmpty(this.moPmgConfig.PInternalMailServer.P_strSendIncomingTo))
			{
				MessageBox.Show("Mail server configuration incomplete.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return;
			}

			// Port 0 means the SMTP default for the SSL mode from CConfig.DefaultPort; any other
			// value is used as is.
			int intPort = this.moPmgConfig.PInternalMailServer.P_intSendIncomingToPortForConfig == 0 ?
				CConfig.DefaultPort(this.moPmgConfig.PInternalMailServer.P_enumUseSSL, CConfig.EnumProtocol.smtp) : this.moPmgConfig.PInternalMailServer.P_intSendIncomingToPortForConfig;

			// Holding Shift sends a chosen message file instead of the test message and skips the
			// question.
			if (GenUtilC.CUtil.ShiftKeyPressed())
			{
				this.SelectFileAndSend(intPort);
				return;
			}

			// The default button is No.
			if (MessageBox.Show(ConfigProg.Properties.Resources.RECIP_SendTestMessageQu,
				this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
			{
				ConfigProg.Utility.frmTryConnection frm = new ConfigProg.Utility.frmTryConnection(this);
				frm.MSendTestMessage(this.moPmgConfig.POptions, this.moPmgConfig.PInternalMailServer.P_strSendIncomingTo, intPort,  this.moPmgConfig.PInternalMailServer.P_enumUseSSL, this.moPmgConfig.PInternalMailServer.P_strSmtpLogin, this.moPmgConfig.PInternalMailServer.P_strSmtpPwd, this.moPmgConfig.PInternalMailServer.P_enumSmtpAuth, this.txtSmtpAddress.Text);
			}
		}

		/// <summary>
		/// DisplayProps undoes all three of these settings.
		/// </summary>
		private void SetDirtyState()
		{
			this.mfDirty = true;
			this.cmdSave.Enabled = true;
			this.cmdCancel.Text = ConfigProg.Properties.Resources.GEN_Cancel;
		}

		/// <summary>
		/// Shared handler wired to text boxes and check boxes in InitializeComponent.
		/// </summary>
		private void SetDirtySate_call(object sender, System.EventArgs e)
		{
			this.SetDirtyState();
		}

		private void radioSuggestNothing_CheckedChanged(object sender, System.EventArgs e)
		{
			// Turns suggestions off and stores None as the saved mode for the recipients field.
			this.txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.None;
			this.moPmgConfig.PUiConfig.PAutoCompleteModes.MSetFor(CUIConfig.UIElement.Recipients, CAutoCompleteModes.AutocompleteMode.None);
		}

		private void radioSuggestExisting_CheckedChanged(object sender, System.EventArgs e)
		{
			// 'radioSuggest' gets triggered so often for the uncheck case too.
			if (((RadioButton)sender).Checked)
			{
				moPmgConfig.PUiConfig.PAutoCompleteModes.MSetFor(CUIConfig.UIElement.Recipients, CAutoCompleteModes.AutocompleteMode.DirectorySmtpAddresses);
				// If the directory source cannot be installed, the Nothing option is checked
				// instead, and its handler stores None.
				if (! frmProp.TextboxSetDirectoryAutoComplete(this.moPmgConfig.PInternalMailServer, this.txtSmtpAddress, false))
				{
					this.radioSuggestNothing.Checked = true;
				}
			}
		}

		private void radioSuggestOtherRecip_CheckedChanged(object sender, System.EventArgs e)
		{
			if (((RadioButton)sender).Checked)
			{
				moPmgConfig.PUiConfig.PAutoCompleteModes.MSetFor(CUIConfig.UIElement.Recipients, CAutoCompleteModes.AutocompleteMode.ExistingSmtpAddresses);

				// Rebuilt from the current recipient list each time this option is chosen.
				AutoCompleteStringCollection ac = new AutoCompleteStringCollection();
				foreach (CRecipient r in this.moPmgConfig.PRecipients.PList)
				{
					ac.Add(r.PSmtpAddress);
				}
				this.txtSmtpAddress.AutoCompleteCustomSource = ac;
				this.txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.Suggest;
			}
		}

		private void cmdPop3AccountProps_Click(object sender, System.EventArgs e)
		{
			this.Pop3AccountDialog(this.SelectedPop3Account());
		}

		private void cmdPop3AccountAdd_Click(object sender, System.EventArgs e)
		{
			this.Pop3AccountDialog(null);
		}

		/// <summary>
		/// Opens the account (null: a new one) as the POP3 account page does; on Save the list is
		/// filled again with that account selected.
		/// </summary>
		private void Pop3AccountDialog(CPop3Account oPop3Account)
		{
			frmPropsPop3Account frm = new frmPropsPop3Account(this.moPmgConfig, oPop3Account);
			if (frm.ShowDialog(this) == DialogResult.OK)
			{
				if (oPop3Account == null)
				{
					// Only a new account is added; an edited one is already in the list, and
					// refilling the combo shows its new label.
					this.moPop3AccountsForList.PList.Add(frm.PPop3Account);
				}
				frmProp.FillPop3Combo(this.cmbPop3Account, this.moPop3AccountsForList);
				// Selecting by label fires SelectedIndexChanged when the index changes, which
				// refreshes the comments and marks the form dirty.
				this.cmbPop3Account.Text = frm.PPop3Account.PstrLabel;
			}
		}


		private void cmbPop3Account_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			this.Pop3AccountEditButtons();
			this.MakeKeywordComment();
			this.MakeOtherSmtpComments();
			// The nulls are fine because SetDirtySate_call ignores its arguments.
			this.SetDirtySate_call(null, null);
		}

		private void frmPropsRecipient_Shown(object sender, System.EventArgs e)
		{
			// Takes the owner's icon, so the form must be shown with an owner.
			this.Icon = this.Owner.Icon;
		}

		private void groupbox_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
		{
			GroupBox oGrp = (GroupBox)sender;
			GenUtilC.CUtil.DrawGroupBox(this.BackColor, oGrp, e.Graphics, Color.Black, Color.Black);
		}

		// ReSharper disable InconsistentNaming
		private void cmdCancel_Click_1(object sender, EventArgs e)
		{
			// Forwards to cmdCancel_Click inherited from frmProp.
			this.cmdCancel_Click(sender, e);
		}

		private void chkAllMessages_CheckedChanged(object sender, EventArgs e)
		{
			// All Messages makes keywords and the non-deliverable option irrelevant, so their
			// controls are disabled while their values are kept.
			this.txtRoutingInfo.Enabled = !this.chkAllMessages.Checked;
			this.lbKeywords.Enabled = this.txtRoutingInfo.Enabled;
			this.chkSendNonDeliverable.Enabled = !this.chkAllMessages.Checked;
			this.SetDirtyState();
		}

		private void frmPropsRecipient_Resize(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Designer layout: most positions and texts come from the resource file through
		/// ApplyResources, and the event wiring here connects the handlers above.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPropsRecipient));
            this.splitProps = new System.Windows.Forms.SplitContainer();
            this.lbPop3AccntComments = new System.Windows.Forms.Label();
            this.groupSuggest = new System.Windows.Forms.GroupBox();
            this.radioSuggestOtherRecip = new System.Windows.Forms.RadioButton();
            this.radioSuggestExisting = new System.Windows.Forms.RadioButton();
            this.radioSuggestNothing = new System.Windows.Forms.RadioButton();
            this.chkAllowOutgoing = new System.Windows.Forms.CheckBox();
            this.cmdSendTestMessage = new System.Windows.Forms.Button();
            this.chkSessionLog = new System.Windows.Forms.CheckBox();
            this.chkDontDelete = new System.Windows.Forms.CheckBox();
            this.chkSendNonDeliverable = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.txtOtherSmtpAddresses = new System.Windows.Forms.TextBox();
            this.lbOtherSmtpAddresses = new System.Windows.Forms.Label();
            this.txtRoutingInfo = new System.Windows.Forms.TextBox();
            this.lbKeywords = new System.Windows.Forms.Label();
            this.chkAllMessages = new System.Windows.Forms.CheckBox();
            this.cmdPop3AccountAdd = new System.Windows.Forms.Button();
            this.cmdPop3AccountProps = new System.Windows.Forms.Button();
            this.lbPop3Account = new System.Windows.Forms.Label();
            this.cmbPop3Account = new System.Windows.Forms.ComboBox();
            this.lbSmtpAddress = new System.Windows.Forms.Label();
            this.txtSmtpAddress = new System.Windows.Forms.TextBox();
            this.cmdSave = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.splitProps.Panel1.SuspendLayout();
            this.splitProps.Panel2.SuspendLayout();
            this.splitProps.SuspendLayout();
            this.groupSuggest.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitProps
            // 
            resources.ApplyResources(this.splitProps, "splitProps");
            this.splitProps.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitProps.Name = "splitProps";
            // 
            // splitProps.Panel1
            // 
            resources.ApplyResources(this.splitProps.Panel1, "splitProps.Panel1");
            this.splitProps.Panel1.BackColor = System.Drawing.Color.Transparent;
            this.splitProps.Panel1.Controls.Add(this.lbPop3AccntComments);
            this.splitProps.Panel1.Controls.Add(this.groupSuggest);
            this.splitProps.Panel1.Controls.Add(this.chkAllowOutgoing);
            this.splitProps.Panel1.Controls.Add(this.cmdSendTestMessage);
            this.splitProps.Panel1.Controls.Add(this.chkSessionLog);
            this.splitProps.Panel1.Controls.Add(this.chkDontDelete);
            this.splitProps.Panel1.Controls.Add(this.chkSendNonDeliverable);
            this.splitProps.Panel1.Controls.Add(this.groupBox1);
            this.splitProps.Panel1.Controls.Add(this.cmdPop3AccountAdd);
            this.splitProps.Panel1.Controls.Add(this.cmdPop3AccountProps);
            this.splitProps.Panel1.Controls.Add(this.lbPop3Account);
            this.splitProps.Panel1.Controls.Add(this.cmbPop3Account);
            this.splitProps.Panel1.Controls.Add(this.lbSmtpAddress);
            this.splitProps.Panel1.Controls.Add(this.txtSmtpAddress);
            // 
            // splitProps.Panel2
            // 
            this.splitProps.Panel2.BackColor = System.Drawing.Color.Transparent;
            this.splitProps.Panel2.Controls.Add(this.cmdSave);
            this.splitProps.Panel2.Controls.Add(this.cmdCancel);
            // 
            // lbPop3AccntComments
            // 
            resources.ApplyResources(this.lbPop3AccntComments, "lbPop3AccntComments");
            this.lbPop3AccntComments.Name = "lbPop3AccntComments";
            // 
            // groupSuggest
            // 
            resources.ApplyResources(this.groupSuggest, "groupSuggest");
            this.groupSuggest.Controls.Add(this.radioSuggestOtherRecip);
            this.groupSuggest.Controls.Add(this.radioSuggestExisting);
            this.groupSuggest.Controls.Add(this.radioSuggestNothing);
            this.groupSuggest.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupSuggest.Name = "groupSuggest";
            this.groupSuggest.TabStop = false;
            this.groupSuggest.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // radioSuggestOtherRecip
            // 
            resources.ApplyResources(this.radioSuggestOtherRecip, "radioSuggestOtherRecip");
            this.radioSuggestOtherRecip.Name = "radioSuggestOtherRecip";
            this.radioSuggestOtherRecip.UseVisualStyleBackColor = true;
            this.radioSuggestOtherRecip.CheckedChanged += new System.EventHandler(this.radioSuggestOtherRecip_CheckedChanged);
            // 
            // radioSuggestExisting
            // 
            resources.ApplyResources(this.radioSuggestExisting, "radioSuggestExisting");
            this.radioSuggestExisting.Name = "radioSuggestExisting";
            this.radioSuggestExisting.UseVisualStyleBackColor = true;
            this.radioSuggestExisting.CheckedChanged += new System.EventHandler(this.radioSuggestExisting_CheckedChanged);
            // 
            // radioSuggestNothing
            // 
            resources.ApplyResources(this.radioSuggestNothing, "radioSuggestNothing");
            this.radioSuggestNothing.Checked = true;
            this.radioSuggestNothing.Name = "radioSuggestNothing";
            this.radioSuggestNothing.TabStop = true;
            this.radioSuggestNothing.UseVisualStyleBackColor = true;
            this.radioSuggestNothing.CheckedChanged += new System.EventHandler(this.radioSuggestNothing_CheckedChanged);
            // 
            // chkAllowOutgoing
            // 
            resources.ApplyResources(this.chkAllowOutgoing, "chkAllowOutgoing");
            this.chkAllowOutgoing.Name = "chkAllowOutgoing";
            this.chkAllowOutgoing.UseVisualStyleBackColor = true;
            this.chkAllowOutgoing.CheckedChanged += new System.EventHandler(this.chkAllowOutgoing_CheckedChanged);
            // 
            // cmdSendTestMessage
            // 
            resources.ApplyResources(this.cmdSendTestMessage, "cmdSendTestMessage");
            this.cmdSendTestMessage.Name = "cmdSendTestMessage";
            this.toolTip1.SetToolTip(this.cmdSendTestMessage, resources.GetString("cmdSendTestMessage.ToolTip"));
            this.cmdSendTestMessage.UseVisualStyleBackColor = true;
            this.cmdSendTestMessage.Click += new System.EventHandler(this.cmdSendTestMessage_Click);
            // 
            // chkSessionLog
            // 
            resources.ApplyResources(this.chkSessionLog, "chkSessionLog");
            this.chkSessionLog.Name = "chkSessionLog";
            this.chkSessionLog.UseVisualStyleBackColor = true;
            this.chkSessionLog.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkDontDelete
            // 
            resources.ApplyResources(this.chkDontDelete, "chkDontDelete");
            this.chkDontDelete.Name = "chkDontDelete";
            this.chkDontDelete.UseVisualStyleBackColor = true;
            this.chkDontDelete.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // chkSendNonDeliverable
            // 
            resources.ApplyResources(this.chkSendNonDeliverable, "chkSendNonDeliverable");
            this.chkSendNonDeliverable.Name = "chkSendNonDeliverable";
            this.chkSendNonDeliverable.UseVisualStyleBackColor = true;
            this.chkSendNonDeliverable.CheckedChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // groupBox1
            // 
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Controls.Add(this.txtOtherSmtpAddresses);
            this.groupBox1.Controls.Add(this.lbOtherSmtpAddresses);
            this.groupBox1.Controls.Add(this.txtRoutingInfo);
            this.groupBox1.Controls.Add(this.lbKeywords);
            this.groupBox1.Controls.Add(this.chkAllMessages);
            this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            this.groupBox1.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
            // 
            // txtOtherSmtpAddresses
            // 
            resources.ApplyResources(this.txtOtherSmtpAddresses, "txtOtherSmtpAddresses");
            this.txtOtherSmtpAddresses.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtOtherSmtpAddresses.Name = "txtOtherSmtpAddresses";
            this.txtOtherSmtpAddresses.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbOtherSmtpAddresses
            // 
            resources.ApplyResources(this.lbOtherSmtpAddresses, "lbOtherSmtpAddresses");
            this.lbOtherSmtpAddresses.Name = "lbOtherSmtpAddresses";
            // 
            // txtRoutingInfo
            // 
            resources.ApplyResources(this.txtRoutingInfo, "txtRoutingInfo");
            this.txtRoutingInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtRoutingInfo.Name = "txtRoutingInfo";
            this.txtRoutingInfo.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            // 
            // lbKeywords
            // 
            resources.ApplyResources(this.lbKeywords, "lbKeywords");
            this.lbKeywords.Name = "lbKeywords";
            // 
            // chkAllMessages
            // 
            resources.ApplyResources(this.chkAllMessages, "chkAllMessages");
            this.chkAllMessages.Name = "chkAllMessages";
            this.chkAllMessages.UseVisualStyleBackColor = true;
            this.chkAllMessages.CheckedChanged += new System.EventHandler(this.chkAllMessages_CheckedChanged);
            // 
            // cmdPop3AccountAdd
            // 
            resources.ApplyResources(this.cmdPop3AccountAdd, "cmdPop3AccountAdd");
            this.cmdPop3AccountAdd.Name = "cmdPop3AccountAdd";
            this.cmdPop3AccountAdd.UseVisualStyleBackColor = true;
            this.cmdPop3AccountAdd.Click += new System.EventHandler(this.cmdPop3AccountAdd_Click);
            // 
            // cmdPop3AccountProps
            // 
            resources.ApplyResources(this.cmdPop3AccountProps, "cmdPop3AccountProps");
            this.cmdPop3AccountProps.Name = "cmdPop3AccountProps";
            this.cmdPop3AccountProps.UseVisualStyleBackColor = true;
            this.cmdPop3AccountProps.Click += new System.EventHandler(this.cmdPop3AccountProps_Click);
            // 
            // lbPop3Account
            // 
            resources.ApplyResources(this.lbPop3Account, "lbPop3Account");
            this.lbPop3Account.Name = "lbPop3Account";
            // 
            // cmbPop3Account
            // 
            resources.ApplyResources(this.cmbPop3Account, "cmbPop3Account");
            this.cmbPop3Account.Name = "cmbPop3Account";
            this.cmbPop3Account.SelectedIndexChanged += new System.EventHandler(this.cmbPop3Account_SelectedIndexChanged);
            // 
            // lbSmtpAddress
            // 
            resources.ApplyResources(this.lbSmtpAddress, "lbSmtpAddress");
            this.lbSmtpAddress.Name = "lbSmtpAddress";
            // 
            // txtSmtpAddress
            // 
            resources.ApplyResources(this.txtSmtpAddress, "txtSmtpAddress");
            this.txtSmtpAddress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtSmtpAddress.Name = "txtSmtpAddress";
            this.txtSmtpAddress.TextChanged += new System.EventHandler(this.SetDirtySate_call);
            this.txtSmtpAddress.Leave += new System.EventHandler(this.txtSmtpAddress_Leave);
            // 
            // cmdSave
            // 
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.cmdSave.Name = "cmdSave";
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new System.EventHandler(this.cmdSave_click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.CausesValidation = false;
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click_1);
            // 
            // frmPropsRecipient
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.splitProps);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmPropsRecipient";
            this.ShowInTaskbar = false;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FORM_Closing);
            this.Load += new System.EventHandler(this.Form_Load);
            this.Shown += new System.EventHandler(this.frmPropsRecipient_Shown);
            this.Resize += new System.EventHandler(this.frmPropsRecipient_Resize);
            this.splitProps.Panel1.ResumeLayout(false);
            this.splitProps.Panel1.PerformLayout();
            this.splitProps.Panel2.ResumeLayout(false);
            this.splitProps.ResumeLayout(false);
            this.groupSuggest.ResumeLayout(false);
            this.groupSuggest.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

		}
		// ReSharper restore InconsistentNaming
	}
}
