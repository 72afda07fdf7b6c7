/*
 * Dialog that turns the rewriting of real names in outgoing mail on or off, and lets the user edit
 * and check the list file behind it. The constructor sets the button captions and help, then
 * M_DisplayConfig loads the flag from the COutgoing object. Changing the checkbox makes sure the
 * list file exists, creating an empty one if needed. It then enables the edit control and the
 * check button and turns on OK. The check button parses the file through CSmtpAddresses and
 * reports the first bad line. OK writes the checkbox state back to moOutgoing and closes; Cancel
 * closes without writing it.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Text;
using TalneFen;

namespace ConfigProg.PropertyPages
{
    /// <summary>
    /// User form to enable and edit the list used to rewrite real names in outgoing mail
    /// </summary>
    public class frmOutgoingRewriteRealNames : Form
    {
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.CheckBox chkEnable;
        private System.Windows.Forms.Label lbExplication;
        private System.Windows.Forms.Button cmdCheck;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private ConfigProg.Controls.uctlDragButton uctlDragEditList;
        private System.Windows.Forms.HelpProvider helpProvider;

        /// <summary>
        /// Passed in by the caller and used only to build CSmtpAddresses for the check button.
        /// </summary>
        private CRecipients moRecipients;
        /// <summary>
        /// Holds the flag and the list file path; only cmdOK_Click writes to it.
        /// </summary>
        private COutgoing moOutgoing;

        public frmOutgoingRewriteRealNames(CRecipients oRecipients, COutgoing oOutgoing, CConfig oConfig)
        {
            InitializeComponent();

            moOutgoing = oOutgoing;
            moRecipients = oRecipients;

            cmdCancel.Text = Properties.Resources.GEN_Cancel;
            cmdOK.Text = Properties.Resources.GEN_Save;
            uctlDragEditList.PstrButtonText = Properties.Resources.GEN_ListEdit;

            // oConfig is used only here and is not kept after the constructor.
            oConfig.SetHelpProvider(helpProvider, this, 728);

            M_DisplayConfig();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmOutgoingRewriteRealNames));
            this.chkEnable = new System.Windows.Forms.CheckBox();
            this.lbExplication = new System.Windows.Forms.Label();
            this.cmdCheck = new System.Windows.Forms.Button();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.uctlDragEditList = new ConfigProg.Controls.uctlDragButton();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.SuspendLayout();
            // 
            // chkEnable
            // 
            resources.ApplyResources(this.chkEnable, "chkEnable");
            this.helpProvider.SetHelpKeyword(this.chkEnable, resources.GetString("chkEnable.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.chkEnable, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("chkEnable.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.chkEnable, resources.GetString("chkEnable.HelpString"));
            this.chkEnable.Name = "chkEnable";
            this.helpProvider.SetShowHelp(this.chkEnable, ((bool)(resources.GetObject("chkEnable.ShowHelp"))));
            this.chkEnable.UseVisualStyleBackColor = true;
            this.chkEnable.CheckedChanged += new System.EventHandler(this.chkEnable_CheckedChanged);
            // 
            // lbExplication
            // 
            resources.ApplyResources(this.lbExplication, "lbExplication");
            this.helpProvider.SetHelpKeyword(this.lbExplication, resources.GetString("lbExplication.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.lbExplication, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("lbExplication.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.lbExplication, resources.GetString("lbExplication.HelpString"));
            this.lbExplication.Name = "lbExplication";
            this.helpProvider.SetShowHelp(this.lbExplication, ((bool)(resources.GetObject("lbExplication.ShowHelp"))));
            // 
            // cmdCheck
            // 
            resources.ApplyResources(this.cmdCheck, "cmdCheck");
            this.helpProvider.SetHelpKeyword(this.cmdCheck, resources.GetString("cmdCheck.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdCheck, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdCheck.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdCheck, resources.GetString("cmdCheck.HelpString"));
            this.cmdCheck.Name = "cmdCheck";
            this.helpProvider.SetShowHelp(this.cmdCheck, ((bool)(resources.GetObject("cmdCheck.ShowHelp"))));
            this.cmdCheck.UseVisualStyleBackColor = true;
            this.cmdCheck.Click += new System.EventHandler(this.cmdCheck_Click);
            // 
            // cmdOK
            // 
            resources.ApplyResources(this.cmdOK, "cmdOK");
            this.helpProvider.SetHelpKeyword(this.cmdOK, resources.GetString("cmdOK.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdOK, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdOK.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdOK, resources.GetString("cmdOK.HelpString"));
            this.cmdOK.Name = "cmdOK";
            this.helpProvider.SetShowHelp(this.cmdOK, ((bool)(resources.GetObject("cmdOK.ShowHelp"))));
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.helpProvider.SetHelpKeyword(this.cmdCancel, resources.GetString("cmdCancel.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdCancel, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdCancel.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdCancel, resources.GetString("cmdCancel.HelpString"));
            this.cmdCancel.Name = "cmdCancel";
            this.helpProvider.SetShowHelp(this.cmdCancel, ((bool)(resources.GetObject("cmdCancel.ShowHelp"))));
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // uctlDragEditList
            // 
            resources.ApplyResources(this.uctlDragEditList, "uctlDragEditList");
            this.helpProvider.SetHelpKeyword(this.uctlDragEditList, resources.GetString("uctlDragEditList.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.uctlDragEditList, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("uctlDragEditList.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.uctlDragEditList, resources.GetString("uctlDragEditList.HelpString"));
            this.uctlDragEditList.Name = "uctlDragEditList";
            this.uctlDragEditList.PfAlwaysUseTxtAssociation = false;
            this.uctlDragEditList.PstrPathToFileToEdit = null;
            this.uctlDragEditList.PstrToolTip = "";
            this.helpProvider.SetShowHelp(this.uctlDragEditList, ((bool)(resources.GetObject("uctlDragEditList.ShowHelp"))));
            // 
            // helpProvider
            // 
            resources.ApplyResources(this.helpProvider, "helpProvider");
            // 
            // frmOutgoingRewriteRealNames
            // 
            this.AcceptButton = this.cmdOK;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.uctlDragEditList);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCheck);
            this.Controls.Add(this.lbExplication);
            this.Controls.Add(this.chkEnable);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.helpProvider.SetHelpString(this, resources.GetString("$this.HelpString"));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmOutgoingRewriteRealNames";
            this.helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        /// <summary>
        /// fill in the details from the objects
        /// </summary>
        private void M_DisplayConfig()
        {
            // The label's designer text is a format string whose {0} becomes the check button's
            // caption. The placeholder is gone after one call, so this must run only once.
            lbExplication.Text = string.Format(lbExplication.Text, cmdCheck.Text);
            // CheckedChanged fires only when the value changes. If the stored flag is false, the
            // handler does not run, and the edit control and check button keep their designer
            // state.
            chkEnable.Checked = moOutgoing.P_fRewriteRealNames;
        }

        /// <summary>
        /// save the form properties back to the objects
        /// </summary>
        private void UpdateProps()
        {
            // Same assignment that cmdOK_Click makes directly.
            moOutgoing.P_fRewriteRealNames = chkEnable.Checked;
        }




        //----------------------------------------------------------

        #region Doing Saves
        private void SetDirty()
        {
            // OK is enabled only through this method, after the checkbox has been changed.
            cmdOK.Enabled = true;
        }
        #endregion

        #region Control events

        /// <summary>
        /// generate an empty file
        /// </summary>
        /// <param name="strFileName"></param>
        private void CreateNewFile(string strFileName)
        {
            // create a small file in a place that can be edited (not in the Program Files folder)
            FileStream oFileStream = File.Create(
                strFileName,
                10,
                FileOptions.None);

            // Closing releases the handle at once, so the external editor can open the new empty
            // file.
            oFileStream.Close();
        }

        /// <summary>
        /// Flow when the checkbox is ticked: the file exists, or is created, and the form is marked
        /// dirty. Unticking always marks it dirty without touching the file.
        /// </summary>
        private void chkEnable_CheckedChanged(object sender, EventArgs e)
        {
            if (chkEnable.Checked)
            {
                String strFullPath = moOutgoing.P_RewriteRealNameFullFileName;
                if (File.Exists(strFullPath))
                {
                    SetDirty();
                }
                else
                {
                    try
                    {
                        CreateNewFile(strFullPath);
                        SetDirty();
                    }
                    catch (Exception oEx)
                    {
                        MessageBox.Show(this,
                            string.Format(Properties.Resources.REWRITEREALNAMES_CannotCreate,
                            Properties.Resources.REWRITEREALNAMES_ListName,
                            strFullPath,
                            oEx.Message),
                            this.Text,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error);
                        // Unticking here runs this handler again through the else branch, which
                        // marks the form dirty and disables the controls. When the outer call
                        // resumes, it reads Checked as false, so the controls stay disabled.
                        chkEnable.Checked = false;
                    }
                }
            }
            else
            {
                SetDirty();
            }

            uctlDragEditList.Enabled = chkEnable.Checked;
            // The path is set even when the control is disabled, so it is ready once the box is
            // ticked.
            uctlDragEditList.PstrPathToFileToEdit = moOutgoing.P_RewriteRealNameFullFileName;

            cmdCheck.Enabled = chkEnable.Checked;
        }

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            // nothing to do really, so just drop right out
            this.Close();
        }

        private void cmdCheck_Click(object sender, EventArgs e)
        {
            CSmtpAddresses SmtpAddresses = new CSmtpAddresses(moRecipients, moOutgoing, false);
            string strFirstErrorLine;
            // True means the file was read. In that case an empty strFirstErrorLine means every
            // line parsed; otherwise it holds the first line that failed. False means the file
            // itself could not be read, and strFirstErrorLine is shown as the error detail.
            if (SmtpAddresses.M_RewriteRealNamesDateFromFile(out strFirstErrorLine))
            {
                if (string.IsNullOrEmpty(strFirstErrorLine))
                {
                    MessageBox.Show(this, 
                        string.Format(Properties.Resources.REWRITEREALNAMES_AllOK, 
                        Properties.Resources.REWRITEREALNAMES_ListName),
                        this.Text,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information);
                }
                else
                {
                    MessageBox.Show(this, 
                        string.Format(Properties.Resources.REWRITEREALNAMES_SomeNOK,
                        Properties.Resources.REWRITEREALNAMES_ListName, 
                        strFirstErrorLine),
                        this.Text, 
                        MessageBoxButtons.OK, 
                        MessageBoxIcon.Warning);
                }
            }
            else
            {
                // file problem
                MessageBox.Show(this, string.Format(Properties.Resources.REWRITEREALNAMES_FileErr, Properties.Resources.REWRITEREALNAMES_ListName, moOutgoing.P_RewriteRealNameFullFileName, strFirstErrorLine),
                    this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            // ok, so save stuff to the property objects
            moOutgoing.P_fRewriteRealNames = chkEnable.Checked;
            // The caller sees OK only after moOutgoing has been updated on the line above.
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
            // nothing to do really, so just drop right out
            this.Close();
        }
        #endregion

    }

}
