/*
 * Shows a dialog grid of SMTP addresses, optionally narrowed to one sender domain, each with its
 * login status, and lets the user test an SMTP login for a selected row. The constructor filters
 * the list and keeps the current outgoing settings. M_DisplayConfig must then be called before the
 * form is shown, because it binds the grid, sorts the rows and reveals the note labels. The Try
 * connection button reads the bound row and pairs those kept settings with the linked POP3
 * account's credentials.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using TalneFen;
using ConfigProg.Utility;

namespace ConfigProg.PropertyPages
{
	/// <summary>Represents the Form which lists all C_SmtpAddress instances from all P_Pop3Accounts' 
	/// mlistAddresses, filtered by the specified sender's domain.
	/// </summary>
	/// <remarks>See <see cref="ConfigProg.PropertyPages.uctlOutgoing"/>.
	/// </remarks>
	public class frmCheckSmtpLogins : Form
	{
		#region Windows Form Designer generated code

		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.Label lbUseOnlyIfNecessary;
		private System.Windows.Forms.Label lbExplic;

		private System.Windows.Forms.DataGridView dgridSmtpAddresses;
		private System.Windows.Forms.Button cmdTryConnection;
		private System.Windows.Forms.Button cmdClose;

		private System.Windows.Forms.Label lbHeadNote1;
		private System.Windows.Forms.Label lbNote1;
		private System.Windows.Forms.Label lbNote2;
		private System.Windows.Forms.Label lbHeadNote2;
		private System.Windows.Forms.Label lbNote3;
		private System.Windows.Forms.Label lbHeadNote3;
		private DataGridViewTextBoxColumn COL_SmtpAddress;
		private DataGridViewTextBoxColumn COL_SmtpCredStatus;

		protected override void Dispose( bool disposing )
		{
			if (disposing && components != null)
				components.Dispose();
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCheckSmtpLogins));
			System.Windows.Forms.DataGridViewCellStyle COL_SmtpAddressDefaultCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle COL_SmtpCredStatusDefaultCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
			this.lbUseOnlyIfNecessary = new System.Windows.Forms.Label();
			this.lbExplic = new System.Windows.Forms.Label();
			this.dgridSmtpAddresses = new System.Windows.Forms.DataGridView();
			this.COL_SmtpAddress = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.COL_SmtpCredStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.cmdTryConnection = new System.Windows.Forms.Button();
			this.cmdClose = new System.Windows.Forms.Button();
			this.lbHeadNote1 = new System.Windows.Forms.Label();
			this.lbNote1 = new System.Windows.Forms.Label();
			this.lbNote2 = new System.Windows.Forms.Label();
			this.lbHeadNote2 = new System.Windows.Forms.Label();
			this.lbNote3 = new System.Windows.Forms.Label();
			this.lbHeadNote3 = new System.Windows.Forms.Label();
			((System.ComponentModel.ISupportInitialize)(this.dgridSmtpAddresses)).BeginInit();
			this.SuspendLayout();
			// 
			// lbUseOnlyIfNecessary
			// 
			resources.ApplyResources(this.lbUseOnlyIfNecessary, "lbUseOnlyIfNecessary");
			this.lbUseOnlyIfNecessary.Name = "lbUseOnlyIfNecessary";
			// 
			// lbExplic
			// 
			resources.ApplyResources(this.lbExplic, "lbExplic");
			this.lbExplic.Name = "lbExplic";
			// 
			// dgridSmtpAddresses
			// 
			this.dgridSmtpAddresses.AllowUserToAddRows = false;
			this.dgridSmtpAddresses.AllowUserToDeleteRows = false;
			this.dgridSmtpAddresses.AllowUserToResizeRows = false;
			resources.ApplyResources(this.dgridSmtpAddresses, "dgridSmtpAddresses");
			this.dgridSmtpAddresses.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			this.dgridSmtpAddresses.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dgridSmtpAddresses.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COL_SmtpAddress,
            this.COL_SmtpCredStatus});
			this.dgridSmtpAddresses.Name = "dgridSmtpAddresses";
			this.dgridSmtpAddresses.RowHeadersVisible = false;
			this.dgridSmtpAddresses.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			// 
			// COL_SmtpAddress
			// 
			this.COL_SmtpAddress.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
			COL_SmtpAddressDefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			this.COL_SmtpAddress.DefaultCellStyle = COL_SmtpAddressDefaultCellStyle;
			this.COL_SmtpAddress.DividerWidth = 1;
			resources.ApplyResources(this.COL_SmtpAddress, "COL_SmtpAddress");
			this.COL_SmtpAddress.Name = "COL_SmtpAddress";
			// 
			// COL_SmtpCredStatus
			// 
			this.COL_SmtpCredStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
			COL_SmtpCredStatusDefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
			this.COL_SmtpCredStatus.DefaultCellStyle = COL_SmtpCredStatusDefaultCellStyle;
			this.COL_SmtpCredStatus.DividerWidth = 1;
			this.COL_SmtpCredStatus.FillWeight = 1F;
			resources.ApplyResources(this.COL_SmtpCredStatus, "COL_SmtpCredStatus");
			this.COL_SmtpCredStatus.Name = "COL_SmtpCredStatus";
			this.COL_SmtpCredStatus.Resizable = System.Windows.Forms.DataGridViewTriState.True;
			// 
			// cmdTryConnection
			// 
			resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
			this.cmdTryConnection.Name = "cmdTryConnection";
			this.cmdTryConnection.UseVisualStyleBackColor = true;
			this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
			// 
			// cmdClose
			// 
			resources.ApplyResources(this.cmdClose, "cmdClose");
			this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdClose.Name = "cmdClose";
			this.cmdClose.UseVisualStyleBackColor = true;
			// 
			// lbHeadNote1
			// 
			resources.ApplyResources(this.lbHeadNote1, "lbHeadNote1");
			this.lbHeadNote1.Name = "lbHeadNote1";
			// 
			// lbNote1
			// 
			resources.ApplyResources(this.lbNote1, "lbNote1");
			this.lbNote1.Name = "lbNote1";
			// 
			// lbNote2
			// 
			resources.ApplyResources(this.lbNote2, "lbNote2");
			this.lbNote2.Name = "lbNote2";
			// 
			// lbHeadNote2
			// 
			resources.ApplyResources(this.lbHeadNote2, "lbHeadNote2");
			this.lbHeadNote2.Name = "lbHeadNote2";
			// 
			// lbNote3
			// 
			resources.ApplyResources(this.lbNote3, "lbNote3");
			this.lbNote3.Name = "lbNote3";
			// 
			// lbHeadNote3
			// 
			resources.ApplyResources(this.lbHeadNote3, "lbHeadNote3");
			this.lbHeadNote3.Name = "lbHeadNote3";
			// 
			// frmCheckSmtpLogins
			// 
			this.AcceptButton = this.cmdClose;
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.CancelButton = this.cmdClose;
			this.Controls.Add(this.lbNote3);
			this.Controls.Add(this.lbHeadNote3);
			this.Controls.Add(this.lbNote2);
			this.Controls.Add(this.lbHeadNote2);
			this.Controls.Add(this.lbNote1);
			this.Controls.Add(this.lbHeadNote1);
			this.Controls.Add(this.cmdClose);
			this.Controls.Add(this.cmdTryConnection);
			this.Controls.Add(this.dgridSmtpAddresses);
			this.Controls.Add(this.lbExplic);
			this.Controls.Add(this.lbUseOnlyIfNecessary);
			this.MinimizeBox = false;
			this.Name = "frmCheckSmtpLogins";
			this.ShowInTaskbar = false;
			((System.ComponentModel.ISupportInitialize)(this.dgridSmtpAddresses)).EndInit();
			this.ResumeLayout(false);
		}
		#endregion

		private TalneFen.COptions moOptions;
		// Not readonly, may be filtered
		private List<CSmtpAddress> mlistSmtpAddresses;
		/// <summary>
		/// Kept as given, with no '@' added; the filter below prefixes it.
		/// </summary>
		private string mstrSenderDomainForSelection;
		private uctlOutgoing.CCurrentParms moCurrentOutgoingParms;

		public frmCheckSmtpLogins(TalneFen.COptions oOptions, CSmtpAddresses oSmtpAddresses, string strSenderDomaiForSelection, 
			uctlOutgoing.CCurrentParms oCurrentOutgoingParms)
		{
			InitializeComponent();

			moOptions = oOptions;
			// No filter, show all
			if (string.IsNullOrEmpty(strSenderDomaiForSelection))
				mlistSmtpAddresses = oSmtpAddresses.PList;
			else
				mlistSmtpAddresses = oSmtpAddresses.PList.FindAll(oSmtpAddress => oSmtpAddress.P_strSmtpAddress.EndsWith("@" + strSenderDomaiForSelection, 
					StringComparison.InvariantCultureIgnoreCase));
			mstrSenderDomainForSelection = strSenderDomaiForSelection;
			moCurrentOutgoingParms = oCurrentOutgoingParms;

			// Only the two designer columns appear; they are bound by DataPropertyName in
			// M_DisplayConfig.
			dgridSmtpAddresses.AutoGenerateColumns = false;

			// Localize
			cmdClose.Text = ConfigProg.Properties.Resources.GEN_Close;
			cmdTryConnection.Text = ConfigProg.Properties.Resources.GEN_TryConnection;
		}
		
		public void M_DisplayConfig()
		{
			// Prepare grid
			COL_SmtpAddress.DataPropertyName = "P_strSmtpAddress";
			COL_SmtpCredStatus.DataPropertyName = "P_SmtpCredStatusLabel";

			// Sort by address
			mlistSmtpAddresses.Sort((x, y) => x.P_strSmtpAddress.CompareTo(y.P_strSmtpAddress));

			// Bind
			dgridSmtpAddresses.DataSource = new BindingList<CSmtpAddress>(mlistSmtpAddresses);

			// Explanations of note numbers in list are hiden by default, we show thos used in actual list
			CSmtpAddress.SmtpCred[] aenmNoteNumbersShown = new CSmtpAddress.SmtpCred[] {
				CSmtpAddress.SmtpCred.OK, CSmtpAddress.SmtpCred.OK, CSmtpAddress.SmtpCred.OK};
			// Slot i of aenmNoteNumbersShown, alabHeadNote and alabNote belong together. OK marks
			// a free slot, because OK rows never need a note.
			Label[] alabHeadNote = new Label[] { lbHeadNote1, lbHeadNote2, lbHeadNote3 };
			Label[] alabNote = new Label[] { lbNote1, lbNote2, lbNote3 };
			// Each distinct non-OK status takes the first free slot once, in sorted row order. For
			// statuses OK, A, B, A, slot 0 gets A, slot 1 gets B and slot 2 stays hidden. A fourth
			// distinct status gets no note.
			foreach (CSmtpAddress oSmtpAddress in mlistSmtpAddresses)
			{
				// First done before = expl with this number already displayed
				if (oSmtpAddress.P_SmtpCredStatus != CSmtpAddress.SmtpCred.OK)
					for (int intNoteNumberIndex = 0; intNoteNumberIndex < 3; intNoteNumberIndex++)
					{
						if (aenmNoteNumbersShown[intNoteNumberIndex] == oSmtpAddress.P_SmtpCredStatus)
							break;  // this smtp address' note number already displayed

						// Slot is free, assign
						if (aenmNoteNumbersShown[intNoteNumberIndex] == CSmtpAddress.SmtpCred.OK)
						{
							// The head label's designer text is a format string, and its
							// placeholder receives the status's note number.
							aenmNoteNumbersShown[intNoteNumberIndex] = oSmtpAddress.P_SmtpCredStatus;
							// Add note if it has not been added yet
							alabHeadNote[intNoteNumberIndex].Text = string.Format(alabHeadNote[intNoteNumberIndex].Text, 
								oSmtpAddress.P_NoteNumber);
							alabNote[intNoteNumberIndex].Text = oSmtpAddress.P_NoteText;
							alabHeadNote[intNoteNumberIndex].Visible = alabNote[intNoteNumberIndex].Visible = true;
							break;
						}
					}
			}
		}

		#region Try connection

		/// <summary>
		/// Tests an SMTP login with the settings currently entered in uctlOutgoing, not saved ones,
		/// using the first selected row. Does nothing when no row is selected.
		/// </summary>
		private void cmdTryConnection_Click(object sender, EventArgs e)
		{
			if (dgridSmtpAddresses.SelectedRows.Count > 0)
			{
				CSmtpAddress oSmtpAddress = (CSmtpAddress)dgridSmtpAddresses.SelectedRows[0].DataBoundItem;
				CPop3Account oPop3Account = oSmtpAddress.P_SmtpLoginPop3Account;
				// Rows without a linked POP3 account have no credentials to try, so the user is
				// warned instead.
				if (object.ReferenceEquals(oPop3Account, null))
				{
					MessageBox.Show(this, ConfigProg.Properties.Resources.SMTPLOGINS_NotAvailable, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					return;
				}

				// The POP3 user name and password are passed as the SMTP login; the true and false
				// flags are forwarded unchanged.
				frmTryConnection oContainer = new frmTryConnection(this);
				oContainer.MCheckStmpConnection(moCurrentOutgoingParms.P_strHelo,
					moCurrentOutgoingParms.P_strSendTo, moCurrentOutgoingParms.P_SmtpPort,
					moCurrentOutgoingParms.P_SslOption, true,
					oPop3Account.PPop3UserName, oPop3Account.PPop3Password, moOptions,
					false, string.Empty);
			}
		} 

		#endregion
	}
}
