/*
 * A WinForms user control that lists recipient objects in a read-only grid and lets the user add,
 * edit and delete them through a properties dialog, buttons or keys. The grid is bound once in
 * M_DisplayConfig and rebound after each add or delete. SortList then replaces the binding with a
 * sorted copy and records the column and direction in mSortBy. The direction for each column is
 * kept in sortOrderLD and flips on every header click. Changes mark the list dirty, raise
 * SettingsChanged and re-check the licence limit for the New button. For a single POP3 account,
 * MUpdateRecipients merges the shown recipients back into the global list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Specialized;
using ConfigProg.PropertyPages;

namespace ConfigProg
{
	public class uctlRecipients : uctlConfig
	{
		/// <summary>
		/// These names serve as the grid column Name values set in InitializeComponent, as keys in
		/// sortOrderLD and mSortBy, and as the values SortList matches to pick a sort field.
		/// </summary>
		private const String COLUMN_SmtpAddress = "COLSmtpAddress";
		private const String COLUMN_Pop3Server = "COLPop3Server";
		private const String COLUMN_Pop3UserName = "COLPop3UserName";
		private const String COLUMN_RoutingCrit = "COLRoutingCrit";
		/// <summary>
		/// Flips the stored direction for a column and returns the new value; a column seen for the
		/// first time starts at Ascending. Example: the first click on the SMTP column gives
		/// Ascending, the second Descending, the third Ascending again.
		/// </summary>
		private SortOrder SetOrderDirection(String column)
		{
			if (sortOrderLD.Contains(column))
				sortOrderLD[column] = ((SortOrder)sortOrderLD[column] == SortOrder.Ascending ? SortOrder.Descending : SortOrder.Ascending);
			else
				sortOrderLD.Add(column, SortOrder.Ascending);
			return (SortOrder)sortOrderLD[column];
		}
		/// <summary>
		/// Calls the toggle first only so the key is sure to exist; its result is then overwritten
		/// with the given direction.
		/// </summary>
		private void SetOrderDirection(String column, SortOrder sortOrder)
		{
			SetOrderDirection(column);
			sortOrderLD[column] = sortOrder;
		}

		/// <summary>
		/// Reads a column's direction without flipping it, adding Ascending for a column not yet
		/// stored.
		/// </summary>
		private SortOrder GetOrderDirection(String column)
		{
			if (!sortOrderLD.Contains(column))
				sortOrderLD.Add(column, SortOrder.Ascending);
			return (SortOrder)sortOrderLD[column];
		}

		/// <summary>
		/// An unknown column name leaves rSorter null, so nothing changes: no re-sort, no glyph
		/// update and no mSortBy update.
		/// </summary>
		private void SortList(String column, SortOrder sortOrder)
		{
			TalneFen.RecipSorter rSorter = null;

			if (column == COLUMN_SmtpAddress)
				rSorter = new TalneFen.RecipSorter(TalneFen.RecipSorter.SortField.SmtpAddress, sortOrder);
			else if (column == COLUMN_Pop3Server)
				rSorter = new TalneFen.RecipSorter(TalneFen.RecipSorter.SortField.Pop3Server, sortOrder);
			else if (column == COLUMN_Pop3UserName)
				rSorter = new TalneFen.RecipSorter(TalneFen.RecipSorter.SortField.Pop3UserName, sortOrder);
			else if (column == COLUMN_RoutingCrit)
				rSorter = new TalneFen.RecipSorter(TalneFen.RecipSorter.SortField.RoutingCrit, sortOrder);

			if (rSorter != null)
			{
				// Copies the currently bound rows; the sort works on this copy, so the grid order
				// can differ from the order in PList.
				List<TalneFen.CRecipient> sortedList = new List<TalneFen.CRecipient>(dgridRecipients.DataSource as BindingList<TalneFen.CRecipient>);
				sortedList.Sort(rSorter);
				dgridRecipients.DataSource = new BindingList<TalneFen.CRecipient>(sortedList);
				// All header glyphs are cleared so only the sorted column shows an arrow.
				foreach (DataGridViewColumn dc in dgridRecipients.Columns)
					dc.HeaderCell.SortGlyphDirection = System.Windows.Forms.SortOrder.None;
				dgridRecipients.Columns[column].HeaderCell.SortGlyphDirection = sortOrder;
				// Remembered so that after an add or delete the list can be re-sorted by the same
				// column.
				mSortBy.PColumn = column;
				mSortBy.PSortOrder = sortOrder;
			}
		}
		/// <summary>
		/// Values are boxed SortOrder values, hence the casts when reading them.
		/// </summary>
		private ListDictionary sortOrderLD = new ListDictionary();


		private DataGridViewColumnSelector mcs;
		private CPmgConfig moPmgConfig;
		/// <summary>
		/// The recipient collection the grid shows; New and Delete change its PList directly.
		/// </summary>
		private TalneFen.CRecipients moRecipients4Pop3Account;
		private TalneFen.CPop3Accounts moPop3Accounts4List;
		/// <summary>
		/// When true, the POP3 server and user name columns are hidden, new recipients get the
		/// first account in moPop3Accounts4List, and MUpdateRecipients merges the changes back.
		/// </summary>
		private Boolean mfRecipients4Pop3Account;
		/// <summary>
		/// Initial PDontDelete value given to recipients created with New.
		/// </summary>
		private Boolean mfSuggestDontDelete;
		private Boolean mfListDirty;
		/// <summary>
		/// Captured after InitializeComponent so RowPrePaint can restore the normal text colour on
		/// rows it does not paint red.
		/// </summary>
		private Color dgridForeColorDefault;
		private CSortBy mSortBy;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.DataGridView dgridRecipients;
		private System.Windows.Forms.Button cmdDelete;
		private System.Windows.Forms.BindingSource cRecipientsBindingSource;
		private System.Windows.Forms.Label lbSelectedRecipient;
		private System.Windows.Forms.Button cmdEdit;
		private System.Windows.Forms.Button cmdNew;
		private System.Windows.Forms.DataGridViewTextBoxColumn COLSmtpAddress;
		private System.Windows.Forms.DataGridViewTextBoxColumn COLPop3Server;
		private System.Windows.Forms.DataGridViewTextBoxColumn COLPop3UserName;
		private System.Windows.Forms.DataGridViewTextBoxColumn COLRoutingCrit;
		private System.Windows.Forms.Label lbListHelp;
		private System.Windows.Forms.Button cmdCheckSmtpAddresses;

		public event EventHandler SettingsChanged;

		public uctlRecipients(CPmgConfig oPmgConfig, TalneFen.CRecipients oRecipientsInList, TalneFen.CPop3Accounts oPop3Accounts4List,
			Boolean fRecipients4Pop3Account, Boolean fSuggestDontDelete)
		{
			// This call is required by the Windows Form Designer.
			InitializeComponent();

			moPmgConfig = oPmgConfig;
			moRecipients4Pop3Account = oRecipientsInList;
			moPop3Accounts4List = oPop3Accounts4List;
			mfRecipients4Pop3Account = fRecipients4Pop3Account;
			mfSuggestDontDelete = fSuggestDontDelete;

			// Columns come from the designer; turning off autogeneration stops binding from adding
			// a column for each public property of CRecipient.
			dgridRecipients.AutoGenerateColumns = false;
			dgridForeColorDefault = dgridRecipients.DefaultCellStyle.ForeColor;

			if (fRecipients4Pop3Account)
			{
				dgridRecipients.Columns[COLUMN_Pop3Server].Visible = false;
				dgridRecipients.Columns[COLUMN_Pop3UserName].Visible = false;
			}

			mcs = new DataGridViewColumnSelector(this.dgridRecipients);
			mcs.MaxHeight = 200;
			mcs.Width = 110;

			// The address check needs an LDAP setting on the internal mail server, so the button
			// is disabled when PLdap is null.
			cmdCheckSmtpAddresses.Enabled = oPmgConfig.PInternalMailServer.PLdap != null;

			lbListHelp.Text = Properties.Resources.GEN_ListHelp;
			cmdDelete.Text = Properties.Resources.GEN_Delete;
			cmdEdit.Text = Properties.Resources.GEN_ViewEdit;
			cmdNew.Text = Properties.Resources.GEN_New_M;
			COLPop3UserName.HeaderText = Properties.Resources.GEN_Username;
		}


		/// <summary>
		/// Counts the shown list, not the global recipient list.
		/// </summary>
		public int PRecipientCount
		{
			get
			{
				return this.moRecipients4Pop3Account.PList.Count;
			}
		}

		public Boolean PSuggestDontDelete
		{ 
			set
			{
				this.mfSuggestDontDelete = value;
			}
		}

		/// <summary>
		/// Binds only on the first call, so later calls keep the current binding and sort. The
		/// saved sort from the UI config defaults to SMTP address ascending. It is stored in
		/// sortOrderLD before it is applied, so the next header click on that column flips it.
		/// </summary>
		public override void M_DisplayConfig()
		{
			if (this.dgridRecipients.DataSource == null)
			{
				this.dgridRecipients.Columns[COLUMN_SmtpAddress].DataPropertyName = "PSmtpAddress";
				this.dgridRecipients.Columns[COLUMN_Pop3Server].DataPropertyName = "PPop3Server";
				this.dgridRecipients.Columns[COLUMN_Pop3UserName].DataPropertyName = "PPop3UserName";
				this.dgridRecipients.Columns[COLUMN_RoutingCrit].DataPropertyName = "PRoutingCritToString";
				this.dgridRecipients.DataSource = new BindingList<TalneFen.CRecipient>(this.moRecipients4Pop3Account.PList);

				CheckNumber();

				mSortBy = moPmgConfig.PUiConfig.PSortOrders.MGetFor(CUIConfig.UIElement.Recipients, new CSortBy(COLUMN_SmtpAddress, SortOrder.Ascending));
				SetOrderDirection(mSortBy.PColumn, mSortBy.PSortOrder);
				SortList(mSortBy.PColumn, mSortBy.PSortOrder);
			}
		}

		/// <summary>
		/// Reports only whether anything changed. Edits already act on the shared recipient objects
		/// and lists, so nothing is copied back here.
		/// </summary>
		public override Boolean M_Commit()
		{
			if (!mfListDirty)
				return false;

			// lets do nothing, because the items are reference objects
			return true;
		}

		/// <summary>
		/// Raises SettingsChanged with a null sender only when marking dirty. The New button is
		/// re-checked every time because adds and deletes change the count.
		/// </summary>
		private void SetDirtyList(Boolean fDirty)
		{
			this.mfListDirty = fDirty;
			if (fDirty && this.SettingsChanged != null)
				SettingsChanged(null, new EventArgs());
			CheckNumber();
		}

		private void CheckNumber()
		{
			// A licence count of zero means no limit. Otherwise New stays enabled only while the
			// global count (PRecipients, not the shown list) is below the licence count: with a
			// limit of 10, 9 recipients enable it and 10 disable it.
			this.cmdNew.Enabled = (moPmgConfig.PLicensePmg.P_NombreLicences ==0 || moPmgConfig.PRecipients.PList.Count < moPmgConfig.PLicensePmg.P_NombreLicences);
		}

		private void dgridRecipients_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
		{            
			// The column Name matches the COLUMN_ constants, so it serves directly as the sort
			// key.
			String column = this.dgridRecipients.Columns[e.ColumnIndex].Name;
			SortOrder sortOrder = SetOrderDirection(column);
			SortList(column, sortOrder);
		}

		private void dgridRecipients_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e) { }

		/// <summary>
		/// MultiSelect is off and FullRowSelect is on, so at most one row is selected; the property
		/// returns null when none is.
		/// </summary>
		private TalneFen.CRecipient pSelectedRecipient 
		{
			get
			{
				if (this.dgridRecipients.SelectedRows.Count > 0)
					return (TalneFen.CRecipient)this.dgridRecipients.SelectedRows[0].DataBoundItem;

				return null;
			}
		}

	   /// <summary>
	   /// The dialog edits the recipient object in place. On OK the list is marked dirty and the
	   /// grid repainted to show the new values; Cancel leaves the dirty flag as it was.
	   /// </summary>
	   private void RecipientEdit(TalneFen.CRecipient oSelectedRecip)
	   {
			frmPropsRecipient dlgRecipient = new frmPropsRecipient(moPmgConfig, oSelectedRecip, moPop3Accounts4List, mfRecipients4Pop3Account);
			if (dlgRecipient.ShowDialog(this) == DialogResult.OK)
			{
				SetDirtyList(true);
				this.dgridRecipients.Refresh();
			}
	   }

		private void cmdEdit_click(object sender, EventArgs e)
		{
			TalneFen.CRecipient oSelectedRecip = pSelectedRecipient;
			if (oSelectedRecip != null)
				RecipientEdit(oSelectedRecip);
		}

		private void cmdNew_click(object sender, EventArgs e)
		{
			// For an account-specific list, the new recipient is tied to the account at index 0 of
			// moPop3Accounts4List.
			TalneFen.CRecipient newRecp = new TalneFen.CRecipient(moPmgConfig.PConfig);
			if (mfRecipients4Pop3Account)
				newRecp.PPop3Account = this.moPop3Accounts4List.PList[0];
			newRecp.PDontDelete = mfSuggestDontDelete;

			frmPropsRecipient dlgRecipient = new frmPropsRecipient(moPmgConfig, newRecp, moPop3Accounts4List, mfRecipients4Pop3Account);
			if(dlgRecipient.ShowDialog(this) == DialogResult.OK)	
			{
				// The dialog's PRecipient is the object added, rather than newRecp.
				this.moRecipients4Pop3Account.PList.Add(dlgRecipient.PRecipient);

				// Rebinds so the new row appears. SortList then re-sorts by the remembered column,
				// reading the direction without flipping it.
				dgridRecipients.DataSource = new BindingList<TalneFen.CRecipient>(this.moRecipients4Pop3Account.PList);

				this.SetDirtyList(true);
				SortList(mSortBy.PColumn, GetOrderDirection(mSortBy.PColumn));
				// Finds the new recipient by reference among the sorted rows, selects it, and
				// scrolls so its row is the first one visible.
				foreach (DataGridViewRow row in dgridRecipients.Rows)
				{
					TalneFen.CRecipient oRecipiFromGrid = row.DataBoundItem as TalneFen.CRecipient;
					if (oRecipiFromGrid == dlgRecipient.PRecipient)
					{
						row.Selected = true;
						break;
					}
				}
				if (dgridRecipients.SelectedRows.Count > 0 && dgridRecipients.SelectedRows[0] != null)
					dgridRecipients.FirstDisplayedScrollingRowIndex = dgridRecipients.SelectedRows[0].Index;
			}
		}

		private void dgridRecipients_DataError(object sender, DataGridViewDataErrorEventArgs e)
		{
			// Any binding or formatting error in the grid is reported with a plain message box.
			MessageBox.Show("data error");
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Vom Designer generierter Code
		/// <summary> 
		/// Erforderliche Methode für die Designerunterstützung. 
		/// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new ComponentResourceManager(typeof(uctlRecipients));
			DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
			DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
			DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();

			this.cRecipientsBindingSource = new System.Windows.Forms.BindingSource(this.components);
			this.lbListHelp = new System.Windows.Forms.Label();
			this.cmdNew = new System.Windows.Forms.Button();
			this.cmdEdit = new System.Windows.Forms.Button();
			this.lbSelectedRecipient = new System.Windows.Forms.Label();
			this.cmdDelete = new System.Windows.Forms.Button();
			this.dgridRecipients = new DataGridView();
			this.COLSmtpAddress = new DataGridViewTextBoxColumn();
			this.COLPop3Server = new DataGridViewTextBoxColumn();
			this.COLPop3UserName = new DataGridViewTextBoxColumn();
			this.COLRoutingCrit = new DataGridViewTextBoxColumn();
			this.cmdCheckSmtpAddresses = new System.Windows.Forms.Button();
			((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.dgridRecipients)).BeginInit();
			this.SuspendLayout();
			// 
			// cRecipientsBindingSource
			// 
			this.cRecipientsBindingSource.DataMember = "PList";
			this.cRecipientsBindingSource.DataSource = typeof(TalneFen.CRecipients);
			// 
			// lbListHelp
			// 
			resources.ApplyResources(this.lbListHelp, "lbListHelp");
			this.lbListHelp.Name = "lbListHelp";
			// 
			// cmdNew
			// 
			resources.ApplyResources(this.cmdNew, "cmdNew");
			this.cmdNew.Name = "cmdNew";
			this.cmdNew.UseVisualStyleBackColor = true;
			this.cmdNew.Click += new System.EventHandler(this.cmdNew_click);
			// 
			// cmdEdit
			// 
			resources.ApplyResources(this.cmdEdit, "cmdEdit");
			this.cmdEdit.Name = "cmdEdit";
			this.cmdEdit.UseVisualStyleBackColor = true;
			this.cmdEdit.Click += new System.EventHandler(this.cmdEdit_click);
			// 
			// lbSelectedRecipient
			// 
			resources.ApplyResources(this.lbSelectedRecipient, "lbSelectedRecipient");
			this.lbSelectedRecipient.Name = "lbSelectedRecipient";
			// 
			// cmdDelete
			// 
			resources.ApplyResources(this.cmdDelete, "cmdDelete");
			this.cmdDelete.Name = "cmdDelete";
			this.cmdDelete.UseVisualStyleBackColor = true;
			this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
			// 
			// dgridRecipients
			// 
			this.dgridRecipients.AllowUserToAddRows = false;
			this.dgridRecipients.AllowUserToDeleteRows = false;
			this.dgridRecipients.AllowUserToResizeRows = false;
			resources.ApplyResources(this.dgridRecipients, "dgridRecipients");
			this.dgridRecipients.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
			dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
			dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
			dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.dgridRecipients.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
			this.dgridRecipients.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dgridRecipients.Columns.AddRange(new DataGridViewColumn[] {
            this.COLSmtpAddress,
            this.COLPop3Server,
            this.COLPop3UserName,
            this.COLRoutingCrit});
			dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
			dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
			dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
			this.dgridRecipients.DefaultCellStyle = dataGridViewCellStyle2;
			this.dgridRecipients.MultiSelect = false;
			this.dgridRecipients.Name = "dgridRecipients";
			this.dgridRecipients.ReadOnly = true;
			this.dgridRecipients.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
			dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
			dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
			dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
			dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
			dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.dgridRecipients.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
			this.dgridRecipients.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
			this.dgridRecipients.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			this.dgridRecipients.CellDoubleClick += new DataGridViewCellEventHandler(this.dgridRecipients_CellDoubleClick);
			this.dgridRecipients.CellMouseClick += new DataGridViewCellMouseEventHandler(this.dgridRecipients_CellMouseClick);
			this.dgridRecipients.ColumnHeaderMouseClick += new DataGridViewCellMouseEventHandler(this.dgridRecipients_ColumnHeaderMouseClick);
			this.dgridRecipients.DataError += new DataGridViewDataErrorEventHandler(this.dgridRecipients_DataError);
			this.dgridRecipients.RowPrePaint += new DataGridViewRowPrePaintEventHandler(this.dgridRecipients_RowPrePaint);
			this.dgridRecipients.KeyDown += new KeyEventHandler(this.dgridRecipients_KeyDown);
			// 
			// COLSmtpAddress
			// 
			this.COLSmtpAddress.DataPropertyName = "PSmtpAddress";
			resources.ApplyResources(this.COLSmtpAddress, uctlRecipients.COLUMN_SmtpAddress);
			this.COLSmtpAddress.Name = uctlRecipients.COLUMN_SmtpAddress;
			this.COLSmtpAddress.ReadOnly = true;
			// 
			// COLPop3Server
			// 
			this.COLPop3Server.DataPropertyName = "PPop3Server";
			resources.ApplyResources(this.COLPop3Server, uctlRecipients.COLUMN_Pop3Server);
			this.COLPop3Server.Name = uctlRecipients.COLUMN_Pop3Server;
			this.COLPop3Server.ReadOnly = true;
			// 
			// COLPop3UserName
			// 
			this.COLPop3UserName.DataPropertyName = "PPop3UserName";
			resources.ApplyResources(this.COLPop3UserName, uctlRecipients.COLUMN_Pop3UserName);
			this.COLPop3UserName.Name = uctlRecipients.COLUMN_Pop3UserName;
			this.COLPop3UserName.ReadOnly = true;
			// 
			// COLRoutingCrit
			// 
			resources.ApplyResources(this.COLRoutingCrit, uctlRecipients.COLUMN_RoutingCrit);
			this.COLRoutingCrit.Name = uctlRecipients.COLUMN_RoutingCrit;
			this.COLRoutingCrit.ReadOnly = true;
			// 
			// cmdCheckSmtpAddresses
			// 
			resources.ApplyResources(this.cmdCheckSmtpAddresses, "cmdCheckSmtpAddresses");
			this.cmdCheckSmtpAddresses.Name = "cmdCheckSmtpAddresses";
			this.cmdCheckSmtpAddresses.UseVisualStyleBackColor = true;
			this.cmdCheckSmtpAddresses.Click += new System.EventHandler(this.cmdCheckSmtpAddresses_Click);
			// 
			// uctlRecipients
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.cmdCheckSmtpAddresses);
			this.Controls.Add(this.lbListHelp);
			this.Controls.Add(this.cmdNew);
			this.Controls.Add(this.cmdEdit);
			this.Controls.Add(this.lbSelectedRecipient);
			this.Controls.Add(this.cmdDelete);
			this.Controls.Add(this.dgridRecipients);
			this.MinimumSize = new System.Drawing.Size(500, 100);
			this.Name = "uctlRecipients";
			((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.dgridRecipients)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion

		private void cmdDelete_Click(object sender, EventArgs e)
		{
			TalneFen.CRecipient oSelectedRecip = pSelectedRecipient;
			if (oSelectedRecip != null)
			{
				String sMsg = String.Empty;
				// The call fills sMsg with details of the rules that use this recipient, and a
				// non-zero count wraps them in the rule warning. The later checks compare by
				// reference and add warnings for the outgoing archive target, the spam forward
				// targets and the infected-mail forward target.
				int iUsedInRule = oSelectedRecip.MGetNumberOfRelatedRules(moPmgConfig.PRules, ref sMsg);
				if (iUsedInRule != 0)
					sMsg = String.Format("\r\n" + Properties.Resources.RECIP_DeleteWarningForRule, sMsg);
				if (oSelectedRecip == moPmgConfig.POutgoing.PArchiveToRecipient)
					sMsg += "\r\n" + Properties.Resources.RECIP_DeleteWarningOgArchive;
				if (oSelectedRecip == moPmgConfig.PRules.PSpamAssassin.PSpamFwdToRecip || oSelectedRecip == moPmgConfig.PRules.PSpamAssassin.PHiSpamFwdToRecip)
					sMsg += "\r\n" + Properties.Resources.RECIP_DeleteWarningSpam;
				if (oSelectedRecip == moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo)
					sMsg += "\r\n" + Properties.Resources.RECIP_DeleteWarningAV;

				// Cancel is the default button. On OK, each reference found above is set to null
				// before removal, so no setting still points to the removed recipient.
				if (MessageBox.Show(this, String.Format(Properties.Resources.RECIP_Delete, sMsg), this.ParentForm.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, 
						MessageBoxDefaultButton.Button2) == DialogResult.OK)
				{
					if (iUsedInRule != 0)
						moPmgConfig.PRules.MSetRecipientRefsToNull(oSelectedRecip);
					if (oSelectedRecip == moPmgConfig.POutgoing.PArchiveToRecipient)
						moPmgConfig.POutgoing.PArchiveToRecipient = null;
					if (oSelectedRecip == moPmgConfig.PRules.PSpamAssassin.PSpamFwdToRecip)
						moPmgConfig.PRules.PSpamAssassin.PSpamFwdToRecip = null;
					if (oSelectedRecip == moPmgConfig.PRules.PSpamAssassin.PHiSpamFwdToRecip)
						moPmgConfig.PRules.PSpamAssassin.PHiSpamFwdToRecip = null;
					if (oSelectedRecip == moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo)
						moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo = null;
					moRecipients4Pop3Account.PList.Remove(oSelectedRecip);
					// Rebinds and re-sorts by the remembered column, as after an add.
					dgridRecipients.DataSource = new BindingList<TalneFen.CRecipient>(moRecipients4Pop3Account.PList);
					SortList(mSortBy.PColumn, GetOrderDirection(mSortBy.PColumn));
					
					this.SetDirtyList(true);
				}
			}
		}

		private void dgridRecipients_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
		{
			// RowIndex is -1 for a header double-click, which must not open the editor.
			if (e.RowIndex >= 0)
			{
				TalneFen.CRecipient selectedRecipient = (TalneFen.CRecipient)dgridRecipients.Rows[e.RowIndex].DataBoundItem;
				RecipientEdit(selectedRecipient);
			}
		}

		/// <summary>
		/// Only for an account-specific control: removes from the global list every recipient whose
		/// PPop3Account is the account at index 0, then appends the shown list. Example: global A1,
		/// A2 (this account) and B, shown A1, A3, gives B, A1, A3.
		/// </summary>
		public void MUpdateRecipients()
		{
			if (this.mfRecipients4Pop3Account)
			{
				moPmgConfig.PRecipients.PList.RemoveAll(new Predicate<TalneFen.CRecipient>(oRecip => oRecip.PPop3Account == this.moPop3Accounts4List.PList[0]));
				List<TalneFen.CRecipient> arrRecipients4Pop3Account = moRecipients4Pop3Account.PList;
				arrRecipients4Pop3Account.ForEach(new Action<TalneFen.CRecipient>(oRecip => moPmgConfig.PRecipients.PList.Add(oRecip)));
			}
		}

		private void cmdCheckSmtpAddresses_Click(object sender, EventArgs e)
		{
			// The check runs over the global recipient list, not only the shown one.
			Form dlg = new Utility.frmCheckSmtpAddresses(moPmgConfig.PRecipients, moPmgConfig.PInternalMailServer, moPmgConfig.POutgoing);
			dlg.ShowDialog(this.FindForm());
		}
		private void dgridRecipients_KeyDown(object sender, KeyEventArgs e)
		{
			// Enter edits, Insert adds and Delete removes the selected row, reusing the button
			// handlers; each handled key is marked as handled.
			switch (e.KeyCode)
			{
				case Keys.Return :
					cmdEdit_click(null, null);
					e.Handled = true;
					break;
				case Keys.Insert :
					cmdNew_click(null, null);
					e.Handled = true;
					break;
				case Keys.Delete :
					cmdDelete_Click(null, null);
					e.Handled = true;
					break;
			}
		}
		/// <summary>
		/// Rows whose recipient's POP3 account has PfDisable set are drawn in red. Other rows get
		/// the colour captured in the constructor, which must be set back each time because a row's
		/// style keeps its last colour.
		/// </summary>
		private void dgridRecipients_RowPrePaint(object sender, DataGridViewRowPrePaintEventArgs e)
		{
			TalneFen.CRecipient selectedRecipient = (TalneFen.CRecipient)dgridRecipients.Rows[e.RowIndex].DataBoundItem;
			Color rowForeColor = (selectedRecipient != null && selectedRecipient.PPop3Account != null && selectedRecipient.PPop3Account.PfDisable ? Color.Red : dgridForeColorDefault);
			dgridRecipients.Rows[e.RowIndex].DefaultCellStyle.ForeColor = rowForeColor;

		}
	}
}
