/*
 * Lets the user test how one POP3 account would route a message, built either from typed headers
 * or from a message file. A single message object, moPop3ClientWithMsg, holds the message under
 * test whichever way it was loaded. cmdTry_Click first asks the owning account page to save
 * pending edits, then builds the routing list. It passes the message to CRoutingLogic, writes the
 * destination and bounce notices to the result box and shows the warning labels. The owner must be
 * a frmPropsPop3Account, and closing the dialog clears that owner's reference to it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;

using TalneFen;
using RenroLin;
using ConfigProg.PropertyPages;

namespace ConfigProg.Utility
{
	/// <summary>
	/// Try message routing.
	/// </summary>
	public class frmTryMessageRouting : ConfigProg.PropertyPages.frmProp
	{
		/// <summary>
		/// Passed as the first argument to M_ConstructMessage in MakeTestMessage.
		/// </summary>
		private const Boolean POP3AccountRebex_MsgHeaders = false;
		private CPop3Account moPop3Account;
		private CPmgConfig moPmgConfig;
		/// <summary>
		/// Filled by M_IncReadMsg from a file or by M_ConstructMessage from the typed headers, then
		/// handed to the routing logic.
		/// </summary>
		private C_Pop3AccountRebex moPop3ClientWithMsg = new C_Pop3AccountRebex();	// just for content checking
		/// <summary>
		/// Captured at construction and restored in the error handler, which allows for being
		/// raised off the UI thread.
		/// </summary>
		private CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;
		
		private delegate void SetTextCallBack(Control contr, String str);
		
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.Button cmdTry;
		private System.Windows.Forms.GroupBox groupMessageContents;
		private System.Windows.Forms.TextBox txtMessageHeaders;
		private System.Windows.Forms.Button cmdReadMsgFromFile;
		private System.Windows.Forms.Button cmdClose;
		private System.Windows.Forms.TextBox txtResult;
		private System.Windows.Forms.Label lbResultColor;
		private System.Windows.Forms.CheckBox chkMsgFromFile;
		private System.Windows.Forms.Label lbMessageHeaders;
		private System.Windows.Forms.Label lbCannotBeRouted;
		private System.Windows.Forms.Label lbWillNotBeDeleted;
		private System.Windows.Forms.Label lbTooMany;
		
		public frmTryMessageRouting(CPmgConfig oPmgConfig, CPop3Account oPop3Account) : base()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			moPmgConfig = oPmgConfig;
			moPop3Account = oPop3Account;

			// The designer caption is a format string whose {0} becomes the account label.
			this.Text = String.Format(this.Text, oPop3Account.PstrLabel); 
			cmdClose.Text = Properties.Resources.GEN_Close;

			// Keeps the original text, a format string, in Tag so each run can reformat it with a
			// new count instead of overwriting the placeholder.
			lbTooMany.Tag = lbTooMany.Text;
			
			// events
			this.moPop3ClientWithMsg.EUnexpectedError += new C_Pop3AccountRebex.EUnexpectedErrorEventHandler(this.moPop3Client_EUnexpectedError);
		}

		private void cmdTry_Click(object sender, System.EventArgs e)
		{
			// The cast throws unless the owner is a frmPropsPop3Account; a false return from
			// MCheckIfDirtyAndUpdate aborts the test.
			frmPropsPop3Account frmParent = (frmPropsPop3Account) this.Owner;
			if (! frmParent.MCheckIfDirtyAndUpdate( this.Text))
			{
				return;
			}

			this.ClearResult();
			
			// content check here if message comes from clipboard only
			Boolean fMessageIsOk = true;
			// When checked, the file message is already loaded and is used as is. Otherwise the
			// typed headers are parsed, and the checkbox stays disabled until a file is read
			// again.
			if (! this.chkMsgFromFile.Checked)
			{
				fMessageIsOk = this.MakeTestMessage();
				this.chkMsgFromFile.Enabled = false;
			}

			String strDestExch = null;
			String strLeftCompanies = null;
			String strRawAddress = null;
			List<String> arRejects = null;
			List<String> plstrRecipientsUnknownToPmgOrCompanyLeft = null;
			List<String> plstrAddreseeLeftTheCompany = null;
			String strFirstAddressee = null;
			
			int iRecipInd = 0;
			Boolean fMsgWillBeDeleted = false;
			Boolean fCannotBeRouted = false;
			Boolean fAmbiguous = false;
			int iMatchCount = 0;
			
			if (fMessageIsOk)
			{
				// The list must be rebuilt from the current recipients before the criteria are
				// checked; with none, only a notice is shown and the labels stay cleared.
				this.moPop3Account.M_MakeRoutingAtomList(this.moPmgConfig.PRecipients);
				if (this.moPop3Account.ParrRoutingCrit == null || this.moPop3Account.ParrRoutingCrit.Count == 0)
				{
					this.txtResult.Text = Properties.Resources.TRYMSGROUT_NoRoutingCrit;
					return;
				}

				// get info about left companies
				this.moPop3Account.M_GetLeftCompanyList(this.moPmgConfig.PConfig, out strLeftCompanies); 
			
				// try case sensitive first				
				String strResult = String.Empty;
				// All results come back through the ref arguments: destination and raw address,
				// the unknown-recipient and left-company lists, and the deletion, ambiguity,
				// match-count and unroutable flags.
				CRoutingLogic.CalcExchDestination(0, this.moPmgConfig.POptions, this.moPmgConfig.PRecipients, this.moPop3Account, 
					this.moPmgConfig.PPop3Accounts,
					this.moPop3ClientWithMsg, false, this.moPop3ClientWithMsg.get_PIncSubject(false),
					0, ref strDestExch, ref strRawAddress, ref plstrRecipientsUnknownToPmgOrCompanyLeft, ref plstrAddreseeLeftTheCompany, ref iRecipInd, ref fMsgWillBeDeleted, ref arRejects,
					String.Empty, ref strFirstAddressee, ref fAmbiguous, ref iMatchCount, ref fCannotBeRouted, null, null);

				if (!String.IsNullOrEmpty(strDestExch))
				{
					strResult += String.Format(Properties.Resources.TRYMSGROUT_RoutedTo + "\r\n", strDestExch, strRawAddress);
				}
				if (this.moPmgConfig.POptions.PfDebug)
				{
					// A true fMsgWillBeDeleted prints "not", which matches lbWillNotBeDeleted
					// being shown below.
					strResult += String.Format("*** debug *** The  message will {0}be deleted.\r\n", fMsgWillBeDeleted ? "not " : String.Empty);
				}
				
				// One bounce destination feeds both notification lines.
				String strBounceMsgDestinationRecipient = CRoutingLogic.BounceMsgGetDestination(this.moPop3ClientWithMsg, false);
				
				if (plstrRecipientsUnknownToPmgOrCompanyLeft != null)
				{
					// Each non-null list adds one line with its names joined by ", ", as in "a@x,
					// b@y".
					strResult += string.Format(Properties.Resources.TRYMSGROUT_NotifBackToSenderUnknown + "\r\n", strBounceMsgDestinationRecipient, String.Join(", ", plstrRecipientsUnknownToPmgOrCompanyLeft.ToArray()));
				}
				if (plstrAddreseeLeftTheCompany != null)
				{
					strResult += string.Format(Properties.Resources.TRYMSGROUT_NotifBackToSenderLeftCompany + "\r\n", strBounceMsgDestinationRecipient, this.moPmgConfig.PRules.P_LabelLeftOrgList, String.Join(", ", plstrAddreseeLeftTheCompany.ToArray()));
				}
				
				this.ShowResult(strResult, true);
				
				this.lbWillNotBeDeleted.Visible = fMsgWillBeDeleted;
				this.lbCannotBeRouted.Visible = fCannotBeRouted;
				this.lbTooMany.Visible = fAmbiguous;
				if (fAmbiguous)
				{
					// With iMatchCount 3, the {0} in the stored Tag text becomes 3.
					this.lbTooMany.Text = String.Format((String) this.lbTooMany.Tag, iMatchCount);
				}
			}
			
		}

		private void cmdReadMsgFromFile_Click(object sender, System.EventArgs e)
		{
			using (OpenFileDialog frmFile = new OpenFileDialog())
			{
				frmFile.Filter = Properties.Resources.GEN_FileMaskEmail;
				frmFile.FilterIndex = 0;
				frmFile.CheckFileExists = true;
				frmFile.CheckPathExists = true;
				frmFile.AddExtension = true;
				frmFile.Title = Properties.Resources.TRYCONTENTCHECK_SelectFileWithMessage;
		
				DialogResult frmResult = frmFile.ShowDialog();
				if (frmResult == DialogResult.OK)
				{
					try
					{
						// Order matters here. Setting the headers text fires DisableMsgFromFile,
						// which unchecks the box, so the box is checked again only after that.
						this.moPop3ClientWithMsg.M_IncReadMsg(false, frmFile.FileName);
						this.txtMessageHeaders.Text = this.moPop3ClientWithMsg.get_PIncMsgHeaderText(false);
						this.chkMsgFromFile.Checked = true;
						this.chkMsgFromFile.Enabled = true;
						// Runs the test at once; because the box is checked, cmdTry_Click uses the
						// loaded file instead of reparsing the headers.
						this.cmdTry_Click(null, null);
					}
					catch (Exception tExc)
					{
						// Errors from reading the file or from the test run both end up in this
						// box.
						System.Windows.Forms.MessageBox.Show(this, String.Format("Error reading message file: {0}", tExc.Message), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
			}
		}
		
		private Boolean MakeTestMessage()
		{
			// The two newlines add a blank line that ends the header block.
			String strMessage = this.txtMessageHeaders.Text + Environment.NewLine + Environment.NewLine;
			try
			{
				return this.moPop3ClientWithMsg.M_ConstructMessage(POP3AccountRebex_MsgHeaders, strMessage);
			}
			catch (Exception tExp)
			{
				// Parse errors show in red through ShowResult with false.
				ShowResult(String.Format("There seems to be a problem in the format of the message headers: {0}", tExp.Message), false);
				return false;
			}
		}

		private void moPop3Client_EUnexpectedError(C_Pop3AccountRebex.Pop3State enumState, String strErrMsg)
		{
			Thread.CurrentThread.CurrentUICulture = this.mcurrCult;

			// Appends to the result box rather than replacing it, so several errors can pile up.
			SetControlText(this.txtResult, strErrMsg);
		}
		
		private void SetControlText(Control contr, String str)
		{
			// Invoke blocks until the UI thread has run the same method with the same arguments.
			if (this.InvokeRequired)
			{
				SetTextCallBack d = new SetTextCallBack(SetControlText);
				this.Invoke(d, new object[] {contr, str});
			}
			else
			{
				// A TextBox gets the text appended and scrolls to the end; any other control has
				// its text replaced.
				if (contr is TextBox)
				{
					contr.Text += str;
					((TextBox) contr).SelectionStart = contr.Text.Length;
					((TextBox) contr).ScrollToCaret();
				}
				else
				{
					contr.Text = str;
				}
			}
		}

		private void ShowResult(String strResult, Boolean fSuccess)
		{
			this.txtResult.ForeColor = SystemColors.WindowText;
			this.txtResult.Text = strResult;
			// False turns the marker red; true makes it transparent.
			this.lbResultColor.BackColor = fSuccess ? Color.Transparent : Color.Red;
		}
		
		/// <summary>
		/// Returns the result box, marker and warning labels to their state before a run.
		/// </summary>
		private void ClearResult()
		{
			this.txtResult.Text = String.Empty;
			this.lbResultColor.BackColor = Color.Transparent;
			this.lbCannotBeRouted.Visible = false;
			this.lbWillNotBeDeleted.Visible = false;
			this.lbTooMany.Visible = false;
		}

		private void cmdClose_Click(object sender, System.EventArgs e)
		{
			this.Close();
		}
		
		private void frmTryMessageRouting_Shown(object sender, System.EventArgs e)
		{
			this.Icon = this.Owner.Icon;
		}

		private void chkMsgFromFile_CheckedChanged(object sender, System.EventArgs e)
		{
			ClearResult(); // good enough
		}

		/// <summary>
		/// Wired to TextChanged of the headers box: editing the headers means the file message is
		/// no longer the one to test.
		/// </summary>
		private void DisableMsgFromFile(object sender, System.EventArgs e)
		{
			this.chkMsgFromFile.Checked = false;
		}

		private void frmTryMessageRouting_FormClosed(object sender, FormClosedEventArgs e)
		{
			frmPropsPop3Account frmParent = (frmPropsPop3Account) this.Owner;
			// Clears the owner's reference so it does not outlive this dialog.
			frmParent.PfrmMessageRouting = null;
		}
	
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// Sets cmdClose as the CancelButton, so Escape closes the dialog.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmTryMessageRouting));
			this.cmdTry = new System.Windows.Forms.Button();
			this.groupMessageContents = new System.Windows.Forms.GroupBox();
			this.txtMessageHeaders = new System.Windows.Forms.TextBox();
			this.lbMessageHeaders = new System.Windows.Forms.Label();
			this.cmdReadMsgFromFile = new System.Windows.Forms.Button();
			this.cmdClose = new System.Windows.Forms.Button();
			this.txtResult = new System.Windows.Forms.TextBox();
			this.lbResultColor = new System.Windows.Forms.Label();
			this.chkMsgFromFile = new System.Windows.Forms.CheckBox();
			this.lbCannotBeRouted = new System.Windows.Forms.Label();
			this.lbWillNotBeDeleted = new System.Windows.Forms.Label();
			this.lbTooMany = new System.Windows.Forms.Label();
			this.groupMessageContents.SuspendLayout();
			this.SuspendLayout();
			// 
			// cmdTry
			// 
			resources.ApplyResources(this.cmdTry, "cmdTry");
			this.cmdTry.Name = "cmdTry";
			this.cmdTry.UseVisualStyleBackColor = true;
			this.cmdTry.Click += new System.EventHandler(this.cmdTry_Click);
			// 
			// groupMessageContents
			// 
			resources.ApplyResources(this.groupMessageContents, "groupMessageContents");
			this.groupMessageContents.Controls.Add(this.txtMessageHeaders);
			this.groupMessageContents.Controls.Add(this.lbMessageHeaders);
			this.groupMessageContents.Name = "groupMessageContents";
			this.groupMessageContents.TabStop = false;
			// 
			// txtMessageHeaders
			// 
			resources.ApplyResources(this.txtMessageHeaders, "txtMessageHeaders");
			this.txtMessageHeaders.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtMessageHeaders.Name = "txtMessageHeaders";
			this.txtMessageHeaders.TextChanged += new System.EventHandler(this.DisableMsgFromFile);
			// 
			// lbMessageHeaders
			// 
			resources.ApplyResources(this.lbMessageHeaders, "lbMessageHeaders");
			this.lbMessageHeaders.Name = "lbMessageHeaders";
			// 
			// cmdReadMsgFromFile
			// 
			resources.ApplyResources(this.cmdReadMsgFromFile, "cmdReadMsgFromFile");
			this.cmdReadMsgFromFile.Name = "cmdReadMsgFromFile";
			this.cmdReadMsgFromFile.UseVisualStyleBackColor = true;
			this.cmdReadMsgFromFile.Click += new System.EventHandler(this.cmdReadMsgFromFile_Click);
			// 
			// cmdClose
			// 
			resources.ApplyResources(this.cmdClose, "cmdClose");
			this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdClose.Name = "cmdClose";
			this.cmdClose.UseVisualStyleBackColor = true;
			this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
			// 
			// txtResult
			// 
			resources.ApplyResources(this.txtResult, "txtResult");
			this.txtResult.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.txtResult.Name = "txtResult";
			this.txtResult.ReadOnly = true;
			// 
			// lbResultColor
			// 
			resources.ApplyResources(this.lbResultColor, "lbResultColor");
			this.lbResultColor.BackColor = System.Drawing.Color.DimGray;
			this.lbResultColor.Name = "lbResultColor";
			// 
			// chkMsgFromFile
			// 
			resources.ApplyResources(this.chkMsgFromFile, "chkMsgFromFile");
			this.chkMsgFromFile.Name = "chkMsgFromFile";
			this.chkMsgFromFile.UseVisualStyleBackColor = true;
			this.chkMsgFromFile.CheckedChanged += new System.EventHandler(this.chkMsgFromFile_CheckedChanged);
			// 
			// lbCannotBeRouted
			// 
			resources.ApplyResources(this.lbCannotBeRouted, "lbCannotBeRouted");
			this.lbCannotBeRouted.BackColor = System.Drawing.SystemColors.Info;
			this.lbCannotBeRouted.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbCannotBeRouted.Name = "lbCannotBeRouted";
			// 
			// lbWillNotBeDeleted
			// 
			resources.ApplyResources(this.lbWillNotBeDeleted, "lbWillNotBeDeleted");
			this.lbWillNotBeDeleted.BackColor = System.Drawing.SystemColors.Info;
			this.lbWillNotBeDeleted.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbWillNotBeDeleted.Name = "lbWillNotBeDeleted";
			// 
			// lbTooMany
			// 
			resources.ApplyResources(this.lbTooMany, "lbTooMany");
			this.lbTooMany.BackColor = System.Drawing.SystemColors.Info;
			this.lbTooMany.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lbTooMany.Name = "lbTooMany";
			// 
			// frmTryMessageRouting
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdClose;
			this.Controls.Add(this.lbTooMany);
			this.Controls.Add(this.lbWillNotBeDeleted);
			this.Controls.Add(this.lbCannotBeRouted);
			this.Controls.Add(this.chkMsgFromFile);
			this.Controls.Add(this.groupMessageContents);
			this.Controls.Add(this.txtResult);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.cmdTry);
			this.Controls.Add(this.lbResultColor);
			this.Controls.Add(this.cmdReadMsgFromFile);
			this.Name = "frmTryMessageRouting";
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmTryMessageRouting_FormClosed);
			this.Shown += new System.EventHandler(this.frmTryMessageRouting_Shown);
			this.groupMessageContents.ResumeLayout(false);
			this.groupMessageContents.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
