/*
 * Shows the POP3 accounts of a CPmgConfig in a read-only grid and adds, edits and deletes them
 * through frmPropsPop3Account dialogs. M_DisplayConfig must run first: it binds the grid, loads
 * the saved sort column and direction, and applies them. Sorting binds the grid to a sorted copy,
 * so after an add or delete the grid is rebound to the configuration list and sorted again. Every
 * change marks the list dirty, raises SettingsChanged and rechecks the license limit on New, and
 * M_Commit reports that state.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Linq;
using ConfigProg.PropertyPages;
using GenUtilB;
using TalneFen;
using ConfigProg.Properties;

namespace ConfigProg
{
    public partial class uctlPop3Accounts : uctlConfig
    {
        /// <summary>
        /// These must equal the designer column names, because header clicks pass a column's Name
        /// and SortList matches it against them.
        /// </summary>
        private const string COLUMN_Server = "COLServer";
        private const string COLUMN_Username = "COLUsername";
        private const string COLUMN_Comment = "COLComment";

        private CPmgConfig moPmgConfig;
        /// <summary>
        /// Set once any add, edit or delete completes and never cleared here; M_Commit returns it.
        /// </summary>
        private bool mfPop3AccountListDirty;
        private bool mfDirtyRecipients;
        /// <summary>
        /// The grid's text color, captured before any row is repainted and restored on rows of
        /// enabled accounts.
        /// </summary>
        private Color dgridForeColorDefault;
        /// <summary>
        /// Holds the current sort direction per column name; a column gets Ascending the first time
        /// it is looked up.
        /// </summary>
        private ListDictionary sortOrderLD = new ListDictionary();
        
        public uctlPop3Accounts(CPmgConfig oPmgConfig)
        {
            InitializeComponent();
            moPmgConfig = oPmgConfig;
            // Stops the grid from generating extra columns from the bound account properties, so
            // only the three designer columns show.
            dgridPop3Accounts.AutoGenerateColumns = false;
            dgridForeColorDefault = dgridPop3Accounts.DefaultCellStyle.ForeColor;
            mcs = new DataGridViewColumnSelector(dgridPop3Accounts);
            mcs.MaxHeight = 200;
            mcs.Width = 110;
            cmdDelete.Text = Resources.GEN_Delete;
            cmdEdit.Text = Resources.GEN_ViewEdit;
            cmdNew.Text = Resources.GEN_New_N;
            lbListHelp.Text = Resources.GEN_ListHelp;
            COLUsername.HeaderText = Resources.GEN_Username;
        }
        
        /// <summary>
        /// Flips the stored direction and returns the new one, with an unseen column starting at
        /// Ascending. For example, once M_DisplayConfig stores COLServer as Ascending, the first
        /// header click on it returns Descending.
        /// </summary>
        private SortOrder SetOrderDirection(string column)
        {
            if (sortOrderLD.Contains(column))
                sortOrderLD[column] = (SortOrder)sortOrderLD[column] == SortOrder.Ascending ? SortOrder.Descending : SortOrder.Ascending;
            else
                sortOrderLD.Add(column, SortOrder.Ascending);
            return (SortOrder)sortOrderLD[column];
        }

        /// <summary>
        /// Makes sure the column has an entry, then overwrites it, so the next header click flips
        /// from the given direction.
        /// </summary>
        private void SetOrderDirection(string column, SortOrder sortOrder)
        {
            SetOrderDirection(column);
            sortOrderLD[column] = sortOrder;
        }

        /// <summary>
        /// Reads a column's direction without flipping it.
        /// </summary>
        private SortOrder GetOrderDirection(string column)
        {
            if (!sortOrderLD.Contains(column))
                sortOrderLD.Add(column, SortOrder.Ascending);
            return (SortOrder)sortOrderLD[column];
        }

        private CSortBy mSortBy;

        private void SortList(string strColumnName, SortOrder sortOrder)
        {
            Pop3AccountSorter sorter = null;
            // Any other name leaves the sorter null, and then the data, the glyphs and mSortBy all
            // stay as they were.
            if (strColumnName == COLUMN_Server)
                sorter = new Pop3AccountSorter(Pop3AccountSorter.SortField.eServer, sortOrder);
            else if (strColumnName == COLUMN_Username)
                sorter = new Pop3AccountSorter(Pop3AccountSorter.SortField.eUserName, sortOrder);
            else if (strColumnName == COLUMN_Comment)
                sorter = new Pop3AccountSorter(Pop3AccountSorter.SortField.eComment, sortOrder);
            
            if (sorter != null)
            {
                // Sorts a copy of the grid's list, so the configuration's PList keeps its own
                // order while the grid shows the copy.
                List<CPop3Account> Pop3Accounts = new List<CPop3Account>(dgridPop3Accounts.DataSource as BindingList<CPop3Account>);
                Pop3Accounts.Sort(sorter);
                dgridPop3Accounts.DataSource = new BindingList<CPop3Account>(Pop3Accounts); 
                foreach (DataGridViewColumn col in dgridPop3Accounts.Columns)
                {
                    col.HeaderCell.SortGlyphDirection = SortOrder.None;
                }
                // Every other header glyph was cleared above, so only this column shows an arrow.
                dgridPop3Accounts.Columns[strColumnName].HeaderCell.SortGlyphDirection = sortOrder;
                mSortBy.PColumn = strColumnName;
                mSortBy.PSortOrder = sortOrder;
            }
        }

        public override void M_DisplayConfig()
        {
            // Replaces the designer's property names before binding, so the grid reads
            // PPop3Server, PPop3UserName and PstrComment.
            COLServer.DataPropertyName = "PPop3Server";
            COLUsername.DataPropertyName = "PPop3UserName";
            COLComment.DataPropertyName = "PstrComment";
            dgridPop3Accounts.DataSource = new BindingList<CPop3Account>(moPmgConfig.PPop3Accounts.PList);
            CheckNumber();
            // Falls back to COLServer ascending when the UI configuration holds no saved order for
            // this list.
            mSortBy = moPmgConfig.PUiConfig.PSortOrders.MGetFor(CUIConfig.UIElement.Pop3Accounts, new CSortBy(COLUMN_Server, SortOrder.Ascending));
            // Seeds sortOrderLD with the saved direction, so header clicks and later resorts
            // continue from it.
            SetOrderDirection(mSortBy.PColumn, mSortBy.PSortOrder);
            SortList(mSortBy.PColumn, mSortBy.PSortOrder);
        }

        public override bool M_Commit(out bool fDirtyRecipients)
        {
            // fDirtyRecipients is copied out whatever the list state, but the return value is true
            // only when the account list changed.
            fDirtyRecipients = mfDirtyRecipients;
            if (!mfPop3AccountListDirty)
                return false;
            return true;
        }

        private void SetDirtyList(bool fDirtyPop3Accounts)
        {
            // The OR keeps the flag set once it is true; passing false only rechecks the New
            // button.
            mfPop3AccountListDirty |= fDirtyPop3Accounts;
            if (fDirtyPop3Accounts && SettingsChanged != null)
                SettingsChanged.Invoke(null, new EventArgs());
            CheckNumber();
        }

        private void CheckNumber()
        {
            // New stays enabled when P_NombreLicences is 0 or the account count is below it. For
            // example, with a value of 5, five accounts disable New and four leave it enabled.
            cmdNew.Enabled = ((C_License)moPmgConfig.PLicensePmg).P_NombreLicences == 0 || moPmgConfig.PPop3Accounts.PList.Count < ((C_License)moPmgConfig.PLicensePmg).P_NombreLicences;
        }

        private void dgridPop3Accounts_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            string strColumnName = dgridPop3Accounts.Columns[e.ColumnIndex].Name;
            SortOrder nextDirection = SetOrderDirection(strColumnName);
            SortList(strColumnName, nextDirection);
        }

        private void dgridPop3Accounts_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {

        }

        private void cmdEdit_click(object sender, EventArgs e)
        {
            if (dgridPop3Accounts.SelectedRows.Count > 0)
            {
                CPop3Account oPop3AccountSelected = (CPop3Account)dgridPop3Accounts.SelectedRows[0].DataBoundItem;
                Pop3AccountEdit(oPop3AccountSelected);
            }
        }

        /// <summary>
        /// Passes recipient changes, from the account dialog or from a delete, on to
        /// RecipientsChanged with null arguments.
        /// </summary>
        void RecipientsListChanged(object sender, EventArgs e)
        {
            if (RecipientsChanged != null)
                RecipientsChanged(null, null);
        }

        private void Pop3AccountEdit(CPop3Account oSelectedPop3Account)
        {
            if(oSelectedPop3Account != null)
            {
                frmPropsPop3Account Pop3DetailsForm = new frmPropsPop3Account(moPmgConfig, oSelectedPop3Account);
                // Subscribed before the dialog shows, so recipient changes raised inside it are
                // passed on however it closes.
                Pop3DetailsForm.RecipientsChanged += RecipientsListChanged;
                DialogResult goodbyeResult = Pop3DetailsForm.ShowDialog(this);
                // On OK the grid is repainted rather than rebound, then the list is marked dirty.
                if (goodbyeResult == DialogResult.OK)
                {
                    dgridPop3Accounts.Refresh();
                    SetDirtyList(true);
                }
            }
        }

        private void cmdNew_click(object sender, EventArgs e)
        {
            // Passes null instead of an account; after OK, the account to add is read from the
            // dialog's PPop3Account.
            frmPropsPop3Account Pop3DetailsForm = new frmPropsPop3Account(moPmgConfig, null);
            // An exception from the dialog or from the steps after OK is caught and discarded
            // without a message.
            try
            {
                if (Pop3DetailsForm.ShowDialog(this) == DialogResult.OK)
                {
                    moPmgConfig.PPop3Accounts.PList.Add(Pop3DetailsForm.PPop3Account);
                    // Rebinding to PList and sorting again places the new account by the current
                    // sort column and direction.
                    dgridPop3Accounts.DataSource = new BindingList<CPop3Account>(moPmgConfig.PPop3Accounts.PList);
                    SetDirtyList(true);
                    SortList(mSortBy.PColumn, GetOrderDirection(mSortBy.PColumn));
                    // Finds the new account's row by reference, selects it and scrolls it to the
                    // top of the view.
                    foreach (DataGridViewRow oRow in dgridPop3Accounts.Rows)
                    {
                        if (oRow.DataBoundItem == Pop3DetailsForm.PPop3Account)
                        {
                            oRow.Selected = true;
                            break;
                        }
                    }
                    if (dgridPop3Accounts.SelectedRows.Count > 0 &&
                        dgridPop3Accounts.SelectedRows[0] != null)
                        dgridPop3Accounts.FirstDisplayedScrollingRowIndex = dgridPop3Accounts.SelectedRows[0].Index;
                }
            }
            catch (Exception)
            {
            }
        }

        private void cmdDelete_Click(object sender, EventArgs e)
        {
            if(dgridPop3Accounts.SelectedRows.Count > 0 &&
                dgridPop3Accounts.SelectedRows[0] != null)
            {
                CPop3Account oPop3AccountSelected = (CPop3Account)dgridPop3Accounts.SelectedRows[0].DataBoundItem;
                int intNexpRecipients;
                bool fDirectSendRecipient;
                // Counts the recipients and rules that refer to the account, so the confirmation
                // can mention them.
                int intRelatedRecipients = oPop3AccountSelected.MGetNumberOfRelatedRecipients(moPmgConfig.PRecipients, out intNexpRecipients, out fDirectSendRecipient);
                string strRelatedRules;
                int intRelatedRules = oPop3AccountSelected.MGetNumberOfRelatedRules(moPmgConfig.PRules, out strRelatedRules);
                // Rule names go on a new line only when at least one rule refers to the account;
                // otherwise the second placeholder gets an empty string.
                strRelatedRules = intRelatedRules == 0 ? string.Empty : string.Format("\r\n" + Resources.POP3ACCNT_DeleteWarningForRule, strRelatedRules);
                string strMessage = string.Format(Resources.POP3ACCNT_Delete, intRelatedRecipients, strRelatedRules);
                // Button2 makes Cancel the default, so pressing Enter does not delete.
                if (MessageBox.Show(FindForm(), strMessage, FindForm().Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.OK)
                {
                    if (intRelatedRecipients != 0)
                    {
                        // References are cleared before the account is removed, and each list's
                        // change is announced only when it had any.
                        moPmgConfig.PRecipients.MSetPop3AccountRefToNull(oPop3AccountSelected);
                        RecipientsListChanged(null, null);
                    }
                    if (intRelatedRules != 0)
                    {
                        moPmgConfig.PRules.MSetPop3AccountRefToNull(oPop3AccountSelected);
                        SettingsChanged(null, null);
                    }
                    moPmgConfig.PPop3Accounts.PList.Remove(pSelectedPop3Account);
                    // Rebinds to PList and sorts again, since the grid may have been showing a
                    // sorted copy.
                    dgridPop3Accounts.DataSource = new BindingList<CPop3Account>(moPmgConfig.PPop3Accounts.PList);
                    SortList(mSortBy.PColumn, GetOrderDirection(mSortBy.PColumn));
                    SetDirtyList(true);
                }
            }
        }

        private CPop3Account pSelectedPop3Account
        {
            get
            {
                return dgridPop3Accounts.SelectedRows.Count > 0 ? ((CPop3Account)dgridPop3Accounts.SelectedRows[0].DataBoundItem) : null;
            }
        }

        private void dgridPop3Accounts_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // Row index -1 is the header row, so double-clicking a header opens no edit.
            if (e.RowIndex >= 0)
            {
                CPop3Account oSelectedPop3Account = (CPop3Account)dgridPop3Accounts.Rows[e.RowIndex].DataBoundItem;
                Pop3AccountEdit(oSelectedPop3Account);
            }
        }


        private void dgridPop3Accounts_KeyDown(object sender, KeyEventArgs e)
        {
            switch(e.KeyCode)
            {
                case Keys.Return:
                    cmdEdit_click(null, null);
                    // Handled keeps the grid from also acting on the key after the command runs.
                    e.Handled = true;
                    break;
                case Keys.Insert:
                    cmdNew_click(null, null);
                    e.Handled = true;
                    break;
                case Keys.Delete:
                    cmdDelete_Click(null, null);
                    e.Handled = true;
                    break;
                default:
                    break;

            }
   
        }

        /// <summary>
        /// Runs before each row is painted, and the color is set in both cases because the row
        /// style keeps its last value.
        /// </summary>
        private void dgridPop3Accounts_RowPrePaint(object sender, DataGridViewRowPrePaintEventArgs e)
        {
            CPop3Account Pop3AccountRow = (CPop3Account)dgridPop3Accounts.Rows[e.RowIndex].DataBoundItem;
            // Disabled accounts are drawn in red, and a row with no bound item keeps the default
            // color.
            Color RowColor = Pop3AccountRow != null && Pop3AccountRow.PfDisable ? Color.Red : dgridForeColorDefault;
            dgridPop3Accounts.Rows[e.RowIndex].DefaultCellStyle.ForeColor = RowColor;
        }
    }

    /// <summary>
    /// Adds nothing to Panel but a constructor that calls the base one.
    /// </summary>
    internal class PanelNoScrollOnFocus : System.Windows.Forms.Panel
    {
        public PanelNoScrollOnFocus() : base()
        {
        }
    }

    internal class SplitContainterNoScrollOnFocus : System.Windows.Forms.SplitContainer
    {
        public SplitContainterNoScrollOnFocus() : base()
        {
        }
    }
}
