/*
 * A settings panel that lists the configuration's rules in a grid and lets the user add, edit,
 * delete and reorder them, and also opens the anti-spam, anti-virus and content-check windows.
 * Every list edit acts on moPmgConfig.PRules.PList; after each one the grid is rebound to a new
 * BindingList over that list and the affected row is selected again. Each accepted change sets a
 * dirty flag and raises SettingsChanged, and M_Commit reports those flags. Buttons and keys share
 * the same handlers, and EnableMoveUpDown is rerun after every selection or list change so the
 * move buttons follow the license and the selected row.
 */
namespace ConfigProg
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Data;
    using System.Text;
    using System.Windows.Forms;
    using System.Drawing;

    //=====================================================================================
    /// <summary>
    /// uctlRules - A user control to view the global list of rules and edit the actions
    /// to take for each. Note that the onus is on the creator to save the list of rules
    /// via moPmgConfig.PRules at the appropriate time.
    /// </summary>
    //=====================================================================================
    public class uctlRules : uctlConfig
    {
        private System.ComponentModel.IContainer components;
        private DataGridView dgridRules;
        private Button cmdDelete;
        private BindingSource cRecipientsBindingSource;
        private Label lbSelectedRule;
        private Button cmdEdit;
        private Button cmdNew;
        private Button cmdMoveUp;
        private Button cmdMoveDown;
        private DataGridViewCheckBoxColumn COLEnabled;
        private DataGridViewTextBoxColumn COLName;
        private DataGridViewTextBoxColumn COLType;
        private Button cmdSpamDetection;
        private Button cmdVirusCheck;
        private ToolTip toolTip;
        private CPmgConfig    moPmgConfig;			// Local copy of PmgConfig
        private bool            mfListDirty = false;	// True if we've modified the list (affects the screen)
        private bool            mfDirty     = false;	// True if we've modified an item

        /// <summary>
        /// These must match the Name given to each column in InitializeComponent, because
        /// M_DisplayConfig looks the columns up by these strings.
        /// </summary>
        private const string    COLUMN_Enabled   = "COLEnabled";
        private const string    COLUMN_Name      = "COLName";
        private const string    COLUMN_Type      = "COLType";
        private Label lbListHelp;
        private Label lbRulesProcessing;
        private Label lbNotAllowed;
        private Button cmdTryContentCheck;

        //=================================================================================
        // Constructors / Dispose
        //=================================================================================
        #region Constructors

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Texts and positions come from this control's resources. The grid is read-only, with
        /// single full-row selection and edits only in code, and only the Enabled, Name and Type
        /// columns are defined here.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlRules));
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            this.cRecipientsBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.cmdMoveDown = new System.Windows.Forms.Button();
            this.cmdMoveUp = new System.Windows.Forms.Button();
            this.lbRulesProcessing = new System.Windows.Forms.Label();
            this.lbListHelp = new System.Windows.Forms.Label();
            this.cmdVirusCheck = new System.Windows.Forms.Button();
            this.cmdSpamDetection = new System.Windows.Forms.Button();
            this.cmdNew = new System.Windows.Forms.Button();
            this.cmdEdit = new System.Windows.Forms.Button();
            this.lbSelectedRule = new System.Windows.Forms.Label();
            this.cmdDelete = new System.Windows.Forms.Button();
            this.dgridRules = new System.Windows.Forms.DataGridView();
            this.COLEnabled = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.COLName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COLType = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lbNotAllowed = new System.Windows.Forms.Label();
            this.cmdTryContentCheck = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridRules)).BeginInit();
            this.SuspendLayout();
            // 
            // cRecipientsBindingSource
            // 
            this.cRecipientsBindingSource.DataMember = "PList";
            this.cRecipientsBindingSource.DataSource = typeof(TalneFen.CRecipients);
            // 
            // cmdMoveDown
            // 
            resources.ApplyResources(this.cmdMoveDown, "cmdMoveDown");
            this.cmdMoveDown.Name = "cmdMoveDown";
            this.toolTip.SetToolTip(this.cmdMoveDown, resources.GetString("cmdMoveDown.ToolTip"));
            this.cmdMoveDown.UseVisualStyleBackColor = true;
            this.cmdMoveDown.Click += new System.EventHandler(this.cmdMoveDown_Click);
            // 
            // cmdMoveUp
            // 
            resources.ApplyResources(this.cmdMoveUp, "cmdMoveUp");
            this.cmdMoveUp.Name = "cmdMoveUp";
            this.toolTip.SetToolTip(this.cmdMoveUp, resources.GetString("cmdMoveUp.ToolTip"));
            this.cmdMoveUp.UseVisualStyleBackColor = true;
            this.cmdMoveUp.Click += new System.EventHandler(this.cmdMoveUp_Click);
            // 
            // lbRulesProcessing
            // 
            resources.ApplyResources(this.lbRulesProcessing, "lbRulesProcessing");
            this.lbRulesProcessing.Name = "lbRulesProcessing";
            // 
            // lbListHelp
            // 
            resources.ApplyResources(this.lbListHelp, "lbListHelp");
            this.lbListHelp.Name = "lbListHelp";
            // 
            // cmdVirusCheck
            // 
            resources.ApplyResources(this.cmdVirusCheck, "cmdVirusCheck");
            this.cmdVirusCheck.Name = "cmdVirusCheck";
            this.cmdVirusCheck.UseVisualStyleBackColor = true;
            this.cmdVirusCheck.Click += new System.EventHandler(this.cmdVirusCheck_Click);
            // 
            // cmdSpamDetection
            // 
            resources.ApplyResources(this.cmdSpamDetection, "cmdSpamDetection");
            this.cmdSpamDetection.Name = "cmdSpamDetection";
            this.cmdSpamDetection.UseVisualStyleBackColor = true;
            this.cmdSpamDetection.Click += new System.EventHandler(this.cmdSpamDetection_Click);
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
            // lbSelectedRule
            // 
            resources.ApplyResources(this.lbSelectedRule, "lbSelectedRule");
            this.lbSelectedRule.Name = "lbSelectedRule";
            // 
            // cmdDelete
            // 
            resources.ApplyResources(this.cmdDelete, "cmdDelete");
            this.cmdDelete.Name = "cmdDelete";
            this.cmdDelete.UseVisualStyleBackColor = true;
            this.cmdDelete.Click += new System.EventHandler(this.cmdDelete_Click);
            // 
            // dgridRules
            // 
            this.dgridRules.AllowUserToAddRows = false;
            this.dgridRules.AllowUserToDeleteRows = false;
            this.dgridRules.AllowUserToResizeRows = false;
            resources.ApplyResources(this.dgridRules, "dgridRules");
            this.dgridRules.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridRules.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgridRules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridRules.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COLEnabled,
            this.COLName,
            this.COLType});
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgridRules.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgridRules.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dgridRules.MultiSelect = false;
            this.dgridRules.Name = "dgridRules";
            this.dgridRules.ReadOnly = true;
            this.dgridRules.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgridRules.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgridRules.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dgridRules.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgridRules.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgridRules_CellDoubleClick);
            this.dgridRules.SelectionChanged += new System.EventHandler(this.dgridRules_SelectionChanged);
            this.dgridRules.KeyDown += new System.Windows.Forms.KeyEventHandler(this.dgridRules_KeyDown);
            this.dgridRules.PreviewKeyDown += new System.Windows.Forms.PreviewKeyDownEventHandler(this.dgridRules_PreviewKeyDown);
            // 
            // COLEnabled
            // 
            this.COLEnabled.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COLEnabled.DataPropertyName = "PfEnabled";
            this.COLEnabled.DividerWidth = 2;
            this.COLEnabled.FillWeight = 1F;
            resources.ApplyResources(this.COLEnabled, "COLEnabled");
            this.COLEnabled.Name = "COLEnabled";
            this.COLEnabled.ReadOnly = true;
            this.COLEnabled.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.COLEnabled.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            // 
            // COLName
            // 
            this.COLName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.COLName.DataPropertyName = "PName";
            this.COLName.DividerWidth = 2;
            resources.ApplyResources(this.COLName, "COLName");
            this.COLName.Name = "COLName";
            this.COLName.ReadOnly = true;
            // 
            // COLType
            // 
            this.COLType.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.COLType.DataPropertyName = "PType";
            this.COLType.DividerWidth = 2;
            this.COLType.FillWeight = 1F;
            resources.ApplyResources(this.COLType, "COLType");
            this.COLType.Name = "COLType";
            this.COLType.ReadOnly = true;
            // 
            // lbNotAllowed
            // 
            resources.ApplyResources(this.lbNotAllowed, "lbNotAllowed");
            this.lbNotAllowed.BackColor = System.Drawing.Color.Khaki;
            this.lbNotAllowed.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbNotAllowed.Name = "lbNotAllowed";
            // 
            // cmdTryContentCheck
            // 
            resources.ApplyResources(this.cmdTryContentCheck, "cmdTryContentCheck");
            this.cmdTryContentCheck.Name = "cmdTryContentCheck";
            this.cmdTryContentCheck.UseVisualStyleBackColor = true;
            this.cmdTryContentCheck.Click += new System.EventHandler(this.cmdTryContentCheck_Click);
            // 
            // uctlRules
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.cmdTryContentCheck);
            this.Controls.Add(this.lbNotAllowed);
            this.Controls.Add(this.lbRulesProcessing);
            this.Controls.Add(this.lbListHelp);
            this.Controls.Add(this.cmdVirusCheck);
            this.Controls.Add(this.cmdSpamDetection);
            this.Controls.Add(this.cmdMoveDown);
            this.Controls.Add(this.cmdMoveUp);
            this.Controls.Add(this.cmdNew);
            this.Controls.Add(this.cmdEdit);
            this.Controls.Add(this.lbSelectedRule);
            this.Controls.Add(this.cmdDelete);
            this.Controls.Add(this.dgridRules);
            this.MinimumSize = new System.Drawing.Size(568, 450);
            this.Name = "uctlRules";
            ((System.ComponentModel.ISupportInitialize)(this.cRecipientsBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgridRules)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion Constructors

        private DataGridViewColumnSelector  mcs;

        //=================================================================================
        // Events
        //=================================================================================
        #region Events
        // Event - SettingsChanged
        public event EventHandler SettingsChanged;

        #endregion Events

        //=================================================================================
        /// <summary>
        /// uctlRules constructor 
        /// </summary>
        /// <param name="oPmgConfig">PmgConfig object containing the rules to show</param>
        //=================================================================================
        public uctlRules(CPmgConfig oPmgConfig)
        {
            // The controls must exist before the config and the grid are set up, so
            // InitializeComponent runs first.
            InitializeComponent();
            this.moPmgConfig = oPmgConfig;

            // With auto-generation off, binding the rule list shows only the three designer
            // columns rather than one column per public property of CRule.
            this.dgridRules.AutoGenerateColumns = false;
            this.mcs        = new ConfigProg.DataGridViewColumnSelector(this.dgridRules);
            this.mcs.MaxHeight = 200;
            this.mcs.Width     = 110;

            // Shared texts from the general resources replace those applied from this control's
            // own resources in InitializeComponent.
            lbListHelp.Text = Properties.Resources.GEN_ListHelp;
            cmdDelete.Text  = Properties.Resources.GEN_Delete;
            cmdEdit.Text    = Properties.Resources.GEN_ViewEdit;
            cmdNew.Text     = Properties.Resources.GEN_New_F;
        }

        //=================================================================================
        // Properties
        //=================================================================================
        #region Properties
        #endregion Properties
        
        //=================================================================================
        // Methods
        //=================================================================================
        #region Methods

        //=================================================================================
        /// <summary>
        /// M_DisplayConfig - display the config for this user control
        /// </summary>
        //=================================================================================
        override public void M_DisplayConfig()
        {
            // These names replace PName and PType from the designer. They must match CRule
            // property names, or the cells stay empty.
            this.dgridRules.Columns[COLUMN_Enabled].DataPropertyName = "PfEnabled";
            this.dgridRules.Columns[COLUMN_Name].DataPropertyName    = "PstrDisplayName";
            this.dgridRules.Columns[COLUMN_Type].DataPropertyName    = "PstrFunction";

            // Each display binds a fresh BindingList over the current PRules list, then updates
            // the move buttons for the resulting selection.
            this.dgridRules.DataSource = new BindingList<TalneFen.CRule>(this.moPmgConfig.PRules.PList);
            EnableMoveUpDown();

            // Without the rule license the grid and the add, edit and delete buttons are disabled,
            // the selection is cleared and the warning label is raised above the grid. The move
            // buttons stay off through EnableMoveUpDown's own license check, while the spam, virus
            // and content-check buttons are left as they are.
            bool fAllowed = this.moPmgConfig.PLicensePmg.P_AllowRules;
            this.dgridRules.Enabled = fAllowed;
            if (!fAllowed)
            {
                this.dgridRules.ClearSelection();
                lbNotAllowed.BringToFront();
                lbNotAllowed.Visible = true;
                lbNotAllowed.BackColor = frmConfigMain.COLOR_Alert;
            }
            this.cmdDelete.Enabled  = fAllowed;
            this.cmdNew.Enabled     = fAllowed;
            this.cmdEdit.Enabled    = fAllowed;
        }

        //=================================================================================
        /// <summary>
        /// M_Commit
        /// </summary>
        //=================================================================================
        override public bool M_Commit()
        {
            // Nothing is saved here. The method returns true if either the rule list or another
            // setting was marked changed, and the actual save is left to the owner.
            return (mfListDirty || mfDirty);
        }

        //=================================================================================
        /// <summary>
        /// RuleEdit - Edit the given CRule
        /// </summary>
        /// <param name="oSelectedRule">Rule to edit; nothing happens for null</param>
        //=================================================================================
        private void    RuleEdit(TalneFen.CRule oSelectedRule)
        {
            // A null rule, such as a row with no bound item, is ignored. The dialog receives the
            // rule itself and the whole config. On OK the grid is only repainted, not rebound,
            // since editing a rule leaves the list's length and order unchanged.
            if (oSelectedRule != null)
            {
                Form				frmPropsRule;
                DialogResult		Result;

                frmPropsRule = new PropertyPages.frmPropsRule(oSelectedRule, this.moPmgConfig);
                Result = frmPropsRule.ShowDialog(this);
                if (Result == DialogResult.OK)
                {
                    //  Show any changes
                    this.dgridRules.Refresh();
                    SetDirtyList(true);
                }

            }
        }

        //=================================================================================
        /// <summary>
        /// SetDirtyList
        /// </summary>
        /// <param name="fDirty"></param>
        //=================================================================================
        
        private void SetDirtyList(bool fDirty)
        {
            // Only true raises SettingsChanged, always with a null sender; passing false clears
            // the flag without notifying anyone.
            mfListDirty = fDirty;
            if (fDirty)
            {
                // Signal the change back to our caller
                if (SettingsChanged != null) SettingsChanged(null, new EventArgs());
            }
        }

        private void SetDirty(bool fDirty)
        {
            // Follows the same pattern as SetDirtyList, but records changes made through the
            // anti-spam and anti-virus dialogs in a separate flag.
            mfDirty = fDirty;
            if (fDirty)
            {
                // Signal the change back to our caller
                if (SettingsChanged != null) SettingsChanged(null, new EventArgs());
            }
        }
        #endregion Methods


        //=================================================================================
        // EventHandlers
        //=================================================================================
        #region EventHandlers

        //=================================================================================
        /// <summary>
        /// Edit button press - bring up the edit dialog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        //=================================================================================
        private void cmdEdit_click(object sender, EventArgs e)
        {
            // MultiSelect is off and selection is by full row, so at most one row is selected and
            // index 0 is the only candidate.
            if (dgridRules.SelectedRows.Count > 0)
            {
                TalneFen.CRule rule = (TalneFen.CRule)dgridRules.SelectedRows[0].DataBoundItem;
                RuleEdit(rule);
            }
        }

        //=================================================================================
        /// <summary>
        /// New button handler
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        //=================================================================================
        private void cmdNew_click(object sender, EventArgs e)
        {
            // The rule dialog opens with a null rule; on OK the created rule is read back from its
            // PRule property.
            PropertyPages.frmPropsRule    frmRule   = new ConfigProg.PropertyPages.frmPropsRule(null, this.moPmgConfig);
            DialogResult	        eResult;

            eResult = frmRule.ShowDialog(this);
            if (eResult == DialogResult.OK)
            {
                // Content-check rules are appended at the end and all other rules go to the front.
                // With 4 rules, for example, a new content-check rule becomes row 4, while any
                // other rule becomes row 0 and the rest shift down by one. After rebinding, the
                // new row is selected and made current so keyboard actions apply to it.
                if (frmRule.PRule.PFunction == TalneFen.CRule.RuleFunction.RULE_FUNCTION_CONTENT_CHECK)
                {
                    this.moPmgConfig.PRules.PList.Add(frmRule.PRule);
                    this.dgridRules.DataSource = new BindingList<TalneFen.CRule>(this.moPmgConfig.PRules.PList);
                    dgridRules.Rows[dgridRules.RowCount - 1].Selected = true;
                    dgridRules.CurrentCell = dgridRules.Rows[dgridRules.RowCount - 1].Cells[0];
                }
                else
                {
                    this.moPmgConfig.PRules.PList.Insert(0, frmRule.PRule);
                    this.dgridRules.DataSource = new BindingList<TalneFen.CRule>(this.moPmgConfig.PRules.PList);
                    dgridRules.Rows[0].Selected = true;
                    dgridRules.CurrentCell = dgridRules.Rows[0].Cells[0];
                }

                EnableMoveUpDown();
                SetDirtyList(true);
            }
        }

        private void dgridRules_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // A RowIndex of -1 means a column header was double-clicked, which opens no dialog.
            if (e.RowIndex >= 0)
            {
                TalneFen.CRule rule = (TalneFen.CRule)dgridRules.Rows[e.RowIndex].DataBoundItem;
                RuleEdit(rule);
            }
        }

 
        //=================================================================================
        /// <summary>
        /// cmdMoveUp_Click - Move this rule up the hierarchy a little
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        //=================================================================================
        private void cmdMoveUp_Click(object sender, EventArgs e)
        {
            int index = dgridRules.SelectedRows[0].Index;
            
            if (dgridRules.SelectedRows.Count > 0)
            {
                if (index > 0)
                {
                    // The swap is made in PRules.PList, and the grid is rebound. Reverse(i-1, 2)
                    // swaps the selected row with the one above it. For example, selecting row 3
                    // swaps rows 2 and 3, and row 2 is then selected.
                    List<TalneFen.CRule> rules = this.moPmgConfig.PRules.PList;
                	rules.Reverse(dgridRules.SelectedRows[0].Index-1, 2);
                    dgridRules.DataSource = new BindingList<TalneFen.CRule>(rules);
                    // Rebinding resets the selection, so the moved rule's new row is selected and
                    // made current again before the buttons are updated.
                    dgridRules.Rows[index - 1].Selected = true;
                    dgridRules.CurrentCell = dgridRules.Rows[index - 1].Cells[0];
				    SetDirtyList(true);
                    EnableMoveUpDown();
                }
            }
        }

        private void cmdMoveDown_Click(object sender, EventArgs e)
        {
            int index = dgridRules.SelectedRows[0].Index;

            if (dgridRules.SelectedRows.Count > 0)
            {
                // Only a row above the last one can move down. Reverse(i, 2) swaps the selected
                // rule with the one below it: with 4 rules and row 1 selected, rules 1 and 2 swap
                // and row 2 becomes selected.
                if (index < dgridRules.RowCount - 1)
                {
                    List<TalneFen.CRule> rules = this.moPmgConfig.PRules.PList;
                    rules.Reverse(dgridRules.SelectedRows[0].Index, 2);
                    dgridRules.DataSource = new BindingList<TalneFen.CRule>(rules);
                    dgridRules.Rows[index + 1].Selected = true;
                    dgridRules.CurrentCell = dgridRules.Rows[index + 1].Cells[0];
                    SetDirtyList(true);
                    EnableMoveUpDown();
                }
            }
        }

        private void EnableMoveUpDown()
        {
            // Both buttons are off without the rule license, with fewer than two rows, or with no
            // selection. Otherwise up needs a row above and down needs a row below: with 3 rows
            // and row 2 selected, up is enabled and down is disabled.
            if(!moPmgConfig.PLicensePmg.P_AllowRules || (dgridRules.RowCount <= 1) || (dgridRules.SelectedRows.Count == 0))
            {
                cmdMoveUp.Enabled = false;
                cmdMoveDown.Enabled = false;
                return;
            }
            cmdMoveUp.Enabled   = (dgridRules.SelectedRows[0].Index > 0);
            cmdMoveDown.Enabled = (dgridRules.SelectedRows[0].Index < dgridRules.RowCount - 1);
        }
        #endregion 

        private void cmdDelete_Click(object sender, EventArgs e)
        {
            // After the user confirms in a box captioned with the parent control's text, with
            // Cancel as the default button, the rule returned by pSelectedRule is removed from
            // PList, the grid is rebound and the list is marked dirty.
            if (dgridRules.SelectedRows.Count > 0 && dgridRules.SelectedRows[0] != null)
            {
                TalneFen.CRule rule = (TalneFen.CRule)dgridRules.SelectedRows[0].DataBoundItem;
                if (MessageBox.Show(this, Properties.Resources.RULE_Delete, this.Parent.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.OK)
                {
                    this.moPmgConfig.PRules.PList.Remove(pSelectedRule);
                    this.dgridRules.DataSource = new BindingList<TalneFen.CRule>(this.moPmgConfig.PRules.PList);
                    SetDirtyList(true);
                    EnableMoveUpDown();
                }
            }
        }

        /// <summary>
        /// Returns the bound CRule of the selected row, or null when nothing is selected.
        /// </summary>
        private TalneFen.CRule pSelectedRule
        {
            get
            {
                if (dgridRules.SelectedRows.Count > 0)
                {
                    return (TalneFen.CRule)dgridRules.SelectedRows[0].DataBoundItem;
                }
                return null;
            }
        }

        private void dgridRules_SelectionChanged(object sender, EventArgs e)
        {
            // Runs on every selection change, including those caused by rebinding the grid.
            EnableMoveUpDown();
        }

        private void dgridRules_KeyDown(object sender, KeyEventArgs e)
        {
            // Return, Insert and Delete reuse the button handlers, which ignore their arguments,
            // so null is passed. Up and Down move a rule only with exactly Ctrl or exactly Shift
            // held, not both, and only while the matching button is enabled. This way the keyboard
            // obeys the same limits as the buttons, and plain arrow keys are left to the grid's
            // navigation.
            switch(e.KeyCode)
            {
                case Keys.Return:
                    cmdEdit_click(null, null);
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

                case Keys.Up:
                    if(cmdMoveUp.Enabled && ((e.Modifiers == Keys.Control) || (e.Modifiers == Keys.Shift)))
                    {
                        e.Handled = true;
                        cmdMoveUp_Click(null, null);
                    }
                    break;

                case Keys.Down:
                    if (cmdMoveDown.Enabled)
                    {
                        if ((e.Modifiers == Keys.Control) || (e.Modifiers == Keys.Shift))
                        {
                            e.Handled = true;
                            cmdMoveDown_Click(null, null);
                        }
                    }
                    break;

                case Keys.Right:
                    break;
            }
        }

        private void cmdSpamDetection_Click(object sender, EventArgs e)
        {
            // The dialog receives the whole config. OK marks only the settings flag, not the rule
            // list flag.
            ConfigProg.PropertyPages.frmAntiSpam dlg = new ConfigProg.PropertyPages.frmAntiSpam(this.moPmgConfig);
            if (dlg.ShowDialog(this.FindForm()) == DialogResult.OK)
            {
                SetDirty(true);
            }
        }

        private void cmdVirusCheck_Click(object sender, EventArgs e)
        {
            // Works like the spam button, but for the anti-virus dialog.
            ConfigProg.PropertyPages.frmAntiVirus dlg = new ConfigProg.PropertyPages.frmAntiVirus(this.moPmgConfig);
            if (dlg.ShowDialog(this.FindForm()) == DialogResult.OK)
            {
                SetDirty(true);
            }
        }

        private void dgridRules_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            // When a move is allowed, Ctrl or Shift with Up or Down is marked as an input key for
            // the grid rather than processed as a dialog key, so dgridRules_KeyDown can act on it.
            // These conditions must stay the same as those in the KeyDown handler.
            switch (e.KeyCode)
            {
                case Keys.Up:
                    if (cmdMoveUp.Enabled && ((e.Modifiers == Keys.Control) || (e.Modifiers == Keys.Shift)))
                    {
                        e.IsInputKey = true;
                    }
                    break;

                case Keys.Down:
                    if (cmdMoveDown.Enabled)
                    {
                        if ((e.Modifiers == Keys.Control) || (e.Modifiers == Keys.Shift))
                        {
                            e.IsInputKey = true;
                        }
                    }
                    break;
            }
        }

        private void cmdTryContentCheck_Click(object sender, EventArgs e)
        {
            // Only one test window is kept, stored on the main form's PfrmTryContentCheck, which
            // requires this control to be hosted in frmConfigMain. The first click creates the
            // window with the config and shows it modeless, owned by that form.
            ConfigProg.Utility.frmTryContentCheck frmTry = ((ConfigProg.frmConfigMain)this.FindForm()).PfrmTryContentCheck;
            if (frmTry == null)
            {
                frmTry = new ConfigProg.Utility.frmTryContentCheck(moPmgConfig);
                ((ConfigProg.frmConfigMain)this.FindForm()).PfrmTryContentCheck = frmTry;
                frmTry.Show(this.FindForm());
                return;
            }

            // Later clicks restore the existing window if it is minimized and give it focus; any
            // exception raised while doing so is ignored.
            try
            {
                if (frmTry.WindowState == FormWindowState.Minimized)
                {
                    frmTry.WindowState = FormWindowState.Normal;
                }
                frmTry.Focus();
            }
            catch (Exception)
            { }

        }
    }
}
