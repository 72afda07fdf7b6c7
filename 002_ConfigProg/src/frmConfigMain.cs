/*
 * Runs the main configuration dialog. Left-hand buttons pick a task, and each click goes through
 * SwitchTask, which commits the pane now in the right half of the split container. The click
 * handler then builds a new pane over the shared CPmgConfig and shows it with ShowRightPane. Panes
 * raise SettingsChanged, which enables the Save button. Save commits the open pane with JustCommit
 * and then writes everything through MSave. On Shown the buttons are laid out for the current
 * scale, template defaults and the license are checked, and the Dashboard pane opens; closing with
 * Save enabled asks whether to save.
 */
#region Using directives

using ConfigProg.Properties;
using GenUtilC;
using TalneFen;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

#endregion

namespace ConfigProg
{
	/// <summary>
	///    Hauptdialog.
	/// </summary>
	public class frmConfigMain : Form
	{
		#region Fields and Constants

		#region Private

		/// <summary>
		/// None is the state before the first pane and the target used when closing. JustCommit is
		/// only a SwitchTask argument: it commits the open pane but never becomes the current task.
		/// </summary>
		private enum CurrentTask {None, JustCommit, Dashboard, Mailserver, Pop3Accounts, Recipients, ServiceOptions, Rules, Outgoing, About};
		private System.ComponentModel.IContainer components;
		private SplitContainer        splitMain;
		private Button                cmdMailSrv;
		private Button                cmdRecips;
		private Button                cmdPop3Accounts;
		private Button                cmdRules;
		private Button                cmdOutgoing;
		private Button                cmdSave;
		private Button                cmdServiceOptions;
		private Button cmdAbout;
		private Button cmdDashboard;
        private HelpProvider helpProvider;
		/// <summary>
		/// Names the kind of pane in Panel2. SwitchTask picks the commit call from this value, so
		/// it must stay in step with the control ShowRightPane inserts.
		/// </summary>
		private CurrentTask           mCurrentTask                         = CurrentTask.None;

		private CPmgConfig            moPmgConfig;

		/// <summary>
		/// These flags are only ever ORed with commit results, so a later commit that returns false
		/// does not clear an earlier true.
		/// </summary>
		private bool                  mfDirtyRecipients                    = false;
		private bool                  mfDirtyPop3Accounts                  = false;
		private bool                  mfDirtyRules                         = false;
		private bool                  mfDirtyConfig                        = false;
        /// <summary>
        /// Taken from the constructor. When true, Shown asks whether to put a desktop shortcut for
        /// this configuration.
        /// </summary>
        private bool                  mfMakeShortCut = false;
		#endregion

		#endregion
		//-----------------------------------------------------------------------

		#region Consts

		public static Color COLOR_Alert
		{
			get { return Color.Khaki; }
		}

        /// <summary>
        /// Normal and hover match the colors the designer gives the navigation buttons. Selected
        /// (white) marks the active pane's button. Enabled (green) and disabled (white) show
        /// whether Save has pending changes.
        /// </summary>
        private Color buttonHover = Color.FromArgb(127, 193, 222);
        private Color buttonNormal = Color.FromArgb(113, 177, 209);
        private Color buttonSelectedBack = Color.FromArgb(255, 255, 255);
        private Color buttonEnabledBack = Color.FromArgb(139, 197, 63);
		private Color buttonDisabledBack = Color.FromArgb(255, 255, 255);

        /// <summary>
        /// Product of every factor ScaleControl receives, starting at 1 x 1. Shown uses its width
        /// to widen the fixed left panel.
        /// </summary>
        private SizeF mScale = new SizeF(1f, 1f);

		#endregion
		//-----------------------------------------------------------------------

		/// <summary>
		///    Constructor.
		/// </summary>
		public frmConfigMain(CPmgConfig oPmgConfig, bool fCanMakeShortCut)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

            DialogResult = DialogResult.OK;


			// Set default DialogResult to OK; the dialog will return with DialogResult set to of the cmd which was hit
			moPmgConfig = oPmgConfig;
			// Copied here so that every pane built later sees the license's outgoing permission in
			// the outgoing settings.
			oPmgConfig.POutgoing.P_fLic = oPmgConfig.PLicensePmg.P_AllowOutgoing;
            helpProvider.HelpNamespace = moPmgConfig.PConfig.HelpFile();
            // Topic 10 is the form's starting help topic; each navigation click later sets its
            // own.
            SetHelptopicID(this, 10);

            this.mfMakeShortCut = fCanMakeShortCut;
		}
		//---------------------------------------------------------------------

		public ConfigProg.Utility.frmTryContentCheck PfrmTryContentCheck
		{ get; set; }
		
        /// <summary>
        /// Shows exactly one pane, so GetRightControl can take Controls[0]. With fKeepControlHeight
        /// the panel gets a vertical scroll minimum of intAutoScrollHeight; the width stays 0, so
        /// only vertical scrolling can appear. For example, a 600 px pane in a 400 px panel scrolls
        /// over 600 px, while without the flag it simply fills the panel.
        /// </summary>
        private void ShowRightPane(uctlConfig rightControl, bool fKeepControlHeight, int intAutoScrollHeight)
		{

			// The previous pane was already committed by SwitchTask before any caller gets here.
			splitMain.Panel2.Controls.Clear();
			if (fKeepControlHeight)
			{
				rightControl.Size = new Size(splitMain.Panel2.ClientSize.Width, rightControl.Size.Height);
			}
			else
			{
				rightControl.Size = new Size(splitMain.Panel2.ClientSize.Width, splitMain.Panel2.ClientSize.Height);
			}

			splitMain.Panel2.Controls.Add(rightControl);
			rightControl.Dock = DockStyle.Fill;

			if (fKeepControlHeight)
			{
                splitMain.Panel2.AutoScrollMinSize = new Size(0, intAutoScrollHeight);
			}
			else
			{
                splitMain.Panel2.AutoScrollMinSize = new Size(0, 0);
			}
			// Runs after the pane is docked, so it loads its values into a control that is already
			// in place.
			rightControl.M_DisplayConfig();
			rightControl.Focus();    // not foreign tab
		}
		//----------------------------------------------------------------

		private void cmdDashboard_Click(object sender, EventArgs e)
		{

			// False means either this pane is already open or the open pane refused to commit;
			// either way the current pane stays and nothing is rebuilt.
			if (!SwitchTask(CurrentTask.Dashboard))
			{
				return;
			}
            // A fresh pane is built on every switch. Handlers attached after ShowRightPane do not
            // receive events the pane raises during M_DisplayConfig.
            uctlDashboard frm = new uctlDashboard(moPmgConfig);
            ShowRightPane(frm, true, frm.Size.Height);
            frm.SettingsChanged += SettingsChanged;

			// SwitchTask has already reset the previous button, so only the new one needs marking.
			ButtonColor(cmdDashboard, true);
			SetHelptopicID(this, 10);
		}
		//---------------------------------------------------------------------

		private void cmdMailServer_Click(object sender, EventArgs e)
		{

			if (!SwitchTask(CurrentTask.Mailserver))
			{
				return;
			}
			uctlIntMailSrv frm = new uctlIntMailSrv(moPmgConfig.PInternalMailServer, moPmgConfig);
			ShowRightPane(frm, true, frm.Size.Height);
			frm.SettingsChanged += SettingsChanged;

			ButtonColor(cmdMailSrv, true);
			SetHelptopicID(this, 10);
		}
		//---------------------------------------------------------------------

		private void cmdPop3Accounts_Click(object sender, EventArgs e)
		{
			if (!SwitchTask(CurrentTask.Pop3Accounts))
			{
				return;
			}
			// This pane also raises RecipientsChanged, because account edits can require
			// recipients to be saved too. Both handlers are attached before the pane is displayed.
			uctlPop3Accounts frm = new uctlPop3Accounts(moPmgConfig);
			frm.SettingsChanged += SettingsChanged;
			frm.RecipientsChanged += RecipientsChanged;
			ShowRightPane(frm, false, 0);

			ButtonColor(cmdPop3Accounts, true);
			SetHelptopicID(this, 570);
		}
		//---------------------------------------------------------------------

		private void cmdRecips_Click(object sender, EventArgs e)
		{
			if (!SwitchTask(CurrentTask.Recipients))
			{
				return;
			}
			// Passes the recipients and the POP3 accounts as well as the whole config.
			uctlRecipients frm = new uctlRecipients(moPmgConfig, moPmgConfig.PRecipients, moPmgConfig.PPop3Accounts, false, false);
			frm.SettingsChanged += SettingsChanged;
			ShowRightPane(frm, false, 0);

			ButtonColor(cmdRecips, true);
			SetHelptopicID(this, 430);
		}
		//---------------------------------------------------------------------

		private void cmdRules_Click(object sender, EventArgs e)
		{
			if (!SwitchTask(CurrentTask.Rules))
			{
				return;
			}
			uctlRules frm = new uctlRules(moPmgConfig);
			frm.SettingsChanged += SettingsChanged;
			ShowRightPane(frm, false, 0);

			ButtonColor(cmdRules, true);
            SetHelptopicID(this, 731);
		}
		//---------------------------------------------------------------------

		private void cmdOutgoing_Click(object sender, EventArgs e)
		{
			// A second click on an already open Outgoing pane only moves focus to its tab.
			// SwitchTask then returns false for the same task, so the pane is not rebuilt.
			if (mCurrentTask == CurrentTask.Outgoing)
			{
				GetRightControl().M_SetFocusToTab();
			}
			if (!SwitchTask(CurrentTask.Outgoing))
			{
				return;
			}
			uctlOutgoing frm = new uctlOutgoing(moPmgConfig);
			ShowRightPane(frm, true, frm.Size.Height);
			frm.SettingsChanged += SettingsChanged;


			ButtonColor(cmdOutgoing, true);
            SetHelptopicID(this, 410);
			frm.Focus();
		}
		//---------------------------------------------------------------------

		private void cmdServiceOptions_Click(object sender, EventArgs e)
		{
			// Same repeat-click behaviour as the Outgoing button.
			if (mCurrentTask == CurrentTask.ServiceOptions)
			{
				GetRightControl().M_SetFocusToTab();
			}

			if (!SwitchTask(CurrentTask.ServiceOptions))
			{
				return;
			}
			uctlServiceOptions frm = new uctlServiceOptions(moPmgConfig);
			ShowRightPane(frm, true, frm.Size.Height);
			frm.SettingsChanged += SettingsChanged;

			ButtonColor(cmdServiceOptions, true);
            SetHelptopicID(this, 370);
			frm.Focus();
		}
		//---------------------------------------------------------------------

		private void cmdAbout_Click(object sender, EventArgs e)
		{
			if (!SwitchTask(CurrentTask.About))
			{
				return;
			}
			uctlAbout frm = new uctlAbout(moPmgConfig);
			ShowRightPane(frm, true, frm.Size.Height);
			// The About pane's change event is routed to the license check, not to
			// SettingsChanged, so it does not enable Save.
			frm.SettingsChanged += LicenseChanged;

			ButtonColor(cmdAbout, true);
			SetHelptopicID(this, 10);
		}
		//---------------------------------------------------------------------

		/// <summary>
		/// Asks the Rightpane to commit its changes and to switch to a new task.
		/// If rightpane commit is not possible, do not carry out task change and return false.
		/// If there is already a right control with the newTask, return false.
		/// </summary>
		private bool SwitchTask(CurrentTask newTask)
		{

			// Returns false for the task already shown. None is exempt, so SwitchTask(None) with
			// no pane open still returns true and lets a close with "Yes" go on to save.
			if (mCurrentTask == newTask && mCurrentTask != CurrentTask.None)
			{
				return false;
			}


			// fAbort stays false for tasks whose commit has no abort output (Recipients, Rules),
			// so those can never block a switch.
			bool fAbort  = false;
			bool fResult = true;

			Button cmdButtonToDeactivate = null;    // Left nav button to be deactivated (color set to buttonNormal)

			switch (mCurrentTask)
			{
				case CurrentTask.Dashboard:
					// Each case commits the open pane, ORs the result into the matching dirty
					// flag, and records that pane's button for un-highlighting.
					mfDirtyConfig |= GetRightControl().M_Commit(out fAbort);
					cmdButtonToDeactivate = cmdDashboard;
					break;

				case CurrentTask.Mailserver:
					mfDirtyConfig |= ((uctlIntMailSrv)GetRightControl()).M_Commit(out fAbort);
					cmdButtonToDeactivate = cmdMailSrv;
					break;

				case CurrentTask.Pop3Accounts:
					bool fDirty_Pop3AccountsChanged;
					// The out value here is a second dirty flag, not fAbort, so a POP3 commit
					// never stops the switch.
					mfDirtyPop3Accounts |= GetRightControl().M_Commit(out fDirty_Pop3AccountsChanged);
					mfDirtyRecipients   |=  fDirty_Pop3AccountsChanged;     // Changes to keepon server days changes settings changes of Recip -> must update recip fFetchOnServerUntilDaysReceived_Manual
					cmdButtonToDeactivate = cmdPop3Accounts;
					break;

				case CurrentTask.Recipients:
					mfDirtyRecipients |= GetRightControl().M_Commit();
					cmdButtonToDeactivate = cmdRecips;
					break;

				case CurrentTask.Rules:
					mfDirtyRules |= GetRightControl().M_Commit();            // M_Commit "false" is not possible here
					cmdButtonToDeactivate = cmdRules;
					break;

				case CurrentTask.ServiceOptions:
					mfDirtyConfig |= GetRightControl().M_Commit(out fAbort);
					cmdButtonToDeactivate = cmdServiceOptions;
					break;

				case CurrentTask.Outgoing:
					mfDirtyConfig |= GetRightControl().M_Commit(out fResult, out fAbort);
					cmdButtonToDeactivate = cmdOutgoing;
					break;

				case CurrentTask.About:
					mfDirtyConfig |= GetRightControl().M_Commit(out fAbort);
					cmdButtonToDeactivate = cmdAbout;
					break;
			}


			// Exits before mCurrentTask or any button color changes, but the dirty flags above are
			// already updated.
			if (fAbort)
			{
				return false;
			}

			// JustCommit leaves the task and the highlight alone, so the pane stays open after a
			// save. Any other task is recorded here, and the caller must then show the matching
			// pane.
			if (newTask != CurrentTask.JustCommit)
			{
				mCurrentTask = newTask;
				if (cmdButtonToDeactivate != null)
				{
					ButtonColor(cmdButtonToDeactivate, false);
				}
			}

			return true;
		}
		//---------------------------------------------------------------------



		private void ButtonColor(Button cmd, bool fselected)
		{
			// The selected button hovers in its own color, so it does not appear to react to the
			// mouse.
			cmd.BackColor = fselected ? buttonSelectedBack : buttonNormal;
            cmd.FlatAppearance.MouseOverBackColor = fselected ? buttonSelectedBack : buttonHover;
		}
		//---------------------------------------------------------------------

		private uctlConfig GetRightControl()
		{
			// Null when no pane is shown, and also when the child is not a uctlConfig (because of
			// the "as" cast). SwitchTask only calls this for a non-None task, which is set just
			// before a pane is added.
			if (splitMain.Panel2.Controls.Count == 0)
			{
				return null;
			}

			return splitMain.Panel2.Controls[0] as uctlConfig;

		}
		//---------------------------------------------------------------------

		private void frmConfigMain_FormClosing(object sender, FormClosingEventArgs e)
		{
			// Called also after the cmd* have set the mCurrenttask

			if (!cmdSave.Enabled)
			{
				// Save is disabled only when nothing is pending, so the form closes without
				// asking.
				return;
			}

			// No closes without saving. Cancel, or closing the message box, falls to default and
			// keeps the form open.
			DialogResult result = MessageBox.Show(this, Resources.CONFIG_SettingsChanged, Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

			switch (result)
			{
				case DialogResult.No:
					break;

				// Yes commits the open pane first. An aborted commit cancels the close. Otherwise
				// the save runs. If that save fails, the form stays open after the error
				// message.
				case DialogResult.Yes:
					if (!SwitchTask(CurrentTask.None))
					{
						e.Cancel = true;
					}
					else
					{
						// mCurrentTask is None after the line above, so the JustCommit inside
						// cmdSave_Click commits nothing again and goes straight to MSave. Save
						// disables its button only on success, so the Enabled check below tells
						// whether the save failed.
						cmdSave_Click(null, null);
						e.Cancel = cmdSave.Enabled;
					}
					break;

				default:
					e.Cancel = true;
					break;
			}
		}
		//---------------------------------------------------------------------

		private void SettingsChanged(object sender, EventArgs e)
		{
			// Any pane edit lands here. The Enabled state is what FormClosing and the
			// close-after-save check test.
			cmdSave.Enabled   = true;
			cmdSave.BackColor = buttonEnabledBack;
		}
		//---------------------------------------------------------------------
		
		private void RecipientsChanged(object sender, EventArgs e)
		{
			// Marks recipients for saving even though the recipients pane may never have been
			// opened.
			mfDirtyRecipients = true;
			SettingsChanged(null, null);
		}
		//---------------------------------------------------------------------

        private void LicenseChanged(object sender, EventArgs e)
        {
            // Re-runs the license check so the user sees at once whether a license change from the
            // About pane is valid.
            GetLicenseInfo();
        }
        //---------------------------------------------------------------------

        public bool P_NeedAllowSendingOnly
        {
            get
            {
                // True when the license allows rules, or when an external address for log messages
                // is configured (the string is non-empty).
                return moPmgConfig.PLicensePmg.P_AllowRules || !string.IsNullOrEmpty(moPmgConfig.POptions.PLogging.PSendLogMsgXtern);
            }
        }
        //---------------------------------------------------------------------

		private void cmdSave_Click(object sender, EventArgs e)
		{
			// Commits the open pane but keeps it displayed. An aborted commit saves nothing and
			// leaves Save enabled.
			if (!SwitchTask(CurrentTask.JustCommit))
			{
				return;
			}

			string strErr = string.Empty;
			// Writes the whole shared configuration; strErr carries the text shown if it fails.
			bool fOk      = moPmgConfig.MSave(out strErr);

			if (fOk)
			{
				// Clears the pending-changes state that FormClosing relies on.
				cmdSaveDisable();
			}
			else
			{
				MessageBox.Show(this, string.Format(Resources.CONFIG_ErrOnSave, strErr), Text, MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}
		//---------------------------------------------------------------------

		private void cmdSaveDisable()
		{
			cmdSave.Enabled   = false;
			cmdSave.BackColor = buttonDisabledBack;
		}
		//---------------------------------------------------------------------


		private void TemplatesCheckCreateDefaults()
		{
			// One result list is shared by both template-creation calls, and this form is passed
			// to both of them.
			System.Collections.Generic.List<string> lstres = new System.Collections.Generic.List<string>();
            CTemplate.MIncomingTemplatesCreateAllDefaults(moPmgConfig.PConfig, moPmgConfig.POptions.PenumTemplateLangID, false, this, lstres);
			bool fOptsChanged;
			CTemplate.MoutgoingTemplatesCreateAllDefaults(moPmgConfig.PConfig, moPmgConfig.POptions, moPmgConfig.POutgoing, moPmgConfig.POptions.PenumTemplateLangID, false, this, lstres, out fOptsChanged);

			// Always - also if no new created, because to init version control
            moPmgConfig.POptions.M_ToFile_OutgoingTemplatesUpToDate(true);

			// Creating outgoing templates can change the options, which then still have to be
			// saved, so Save is enabled.
			if (fOptsChanged)
			{
				SettingsChanged(null, null);
			}
		}
		//---------------------------------------------------------------------

		private void GetLicenseInfo()
		{
			// Only reports problems: a failed license load shows its own error, and a loaded but
			// invalid key shows a warning. The config is not changed.
			if (!moPmgConfig.PConfig.PConfigFolderFromCommandLine)    // Do not update license for testcode configs
			{
				if (!moPmgConfig.PLicensePmg.PInitResult)	// error on "load-from-file"
				{
					MessageBox.Show(this, moPmgConfig.PLicensePmg.P_strErrMsg, Text, MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
				else // Lic file was found
				{
					if (!moPmgConfig.PLicensePmg.M_LicKeyValid())
					{
						MessageBox.Show(this, Resources.LIC_IllegalUpgrade, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
					}
				}
			}
		}
		//---------------------------------------------------------------------

		protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
        {
            // Factors multiply because scaling can happen more than once. For example, 1.25 then
            // 1.2 gives a width factor of 1.5.
            mScale = new SizeF(mScale.Width * factor.Width, mScale.Height * factor.Height);

            base.ScaleControl(factor, specified);
        }
        //----------------------------------------------------------------------

        /// <summary>
        /// After scaling the Main Window, autolayout calculates its new size.
        /// In the event handler OnShown the size is known and we can draw the left buttons at their proper position.
        /// Cannot use OnlayOut because draws controls sequentially from top to bottom.
        /// </summary>
        private void frmConfigMain_Shown(object sender, EventArgs e)
        {
            // The left panel is fixed, so automatic scaling does not widen it. With a factor of
            // 1.5, a distance of 200 becomes 300.
            splitMain.SplitterDistance = (int)Math.Round(splitMain.SplitterDistance * mScale.Width);
            // The first navigation button sits 9 px below Save, and VPos stacks the rest 6 px
            // apart, in the same order as the buttons appear on screen.
            cmdDashboard.Top = cmdSave.Top + cmdSave.Height + 9;

            VPos(cmdDashboard, cmdMailSrv);
            VPos(cmdMailSrv, cmdPop3Accounts);
            VPos(cmdPop3Accounts, cmdRecips);
            VPos(cmdRecips, cmdServiceOptions);
            VPos(cmdServiceOptions, cmdRules);
            VPos(cmdRules, cmdOutgoing);
            VPos(cmdOutgoing, cmdAbout);

            // The default button is No, so pressing Enter creates no shortcut.
            if (this.mfMakeShortCut
                && MessageBox.Show(this,
                                    Resources.CONFIG_CreateShortcut,
                                    this.Text,
                                    MessageBoxButtons.YesNo,
                                    MessageBoxIcon.Question,
                                    MessageBoxDefaultButton.Button2) == DialogResult.Yes)
            {
                // The shortcut starts this executable with /i and the quoted configuration ini
                // path, and uses the dialog title as its name.
                CShellLink.MakeShortCut(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                        CUtil.ExeFullPath(),
                                        "/i \"" + moPmgConfig.PConfig.ConfigIniFile  + "\"",
                                        this.Text);
            }
            
            // Templates and the license are handled before the first pane opens, so the Dashboard
            // shows the state after any defaults were created.
            this.TemplatesCheckCreateDefaults();

            GetLicenseInfo();
			
			// mCurrentTask is still None here, so this switch commits nothing.
			cmdDashboard_Click(null, null);

        }
        //---------------------------------------------------------------------

        private void VPos(Button btu, Button btl)
        {
            // Places btl 6 px below the bottom edge of btu.
            btl.Top = btu.Top + btu.Height + 6;
        }

        #region HelpTopic handling

        /// <summary>
        /// F1 on the control opens the topic with this numeric ID in the help file set as
        /// HelpNamespace in the constructor.
        /// </summary>
        internal void SetHelptopicID(Control control, int topic)
        {
            helpProvider.SetHelpNavigator(control, HelpNavigator.TopicId);
            helpProvider.SetHelpKeyword(control, topic.ToString());
        }
        //---------------------------------------------------------------------

        internal static void ShowHelpByTopic(Control parent, string helpFile, int topic)
        {
            try
            {
                // Any failure to open the help file is shown as an error box instead of being
                // thrown to the caller.
                Help.ShowHelp(parent, helpFile, HelpNavigator.TopicId, topic.ToString());
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format("Cannot open help file: {0}", ex.Message),
                                Resources.PROGRAM_Title,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error);
            }
        }
        //---------------------------------------------------------------------

        #endregion


        #region Remote Control handling

        internal static void StartRemoteControl(string strRemotControlPath,
                                                string strCmdLine,
                                                ProcessWindowStyle winStyle,
                                                Form frmOwner)
        {
            try
            {
                // Starts the program with the given arguments and window style. A start failure is
                // shown in a message box owned by frmOwner.
                Process.Start(new ProcessStartInfo
                {
                    FileName = strRemotControlPath,
                    Arguments = strCmdLine,
                    WindowStyle = winStyle
                });
            }
            catch (Exception ex)
            {
                MessageBox.Show(frmOwner,
                                string.Format("Error: cannot start Remote Control Program: {0}", ex.Message),
                                frmOwner.Text,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error);
            }
        }
        //---------------------------------------------------------------------

        #endregion

		//---------------------------------------------------------------------
		#region Windows Form Designer generated code

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmConfigMain));
            this.splitMain = new System.Windows.Forms.SplitContainer();
            this.cmdAbout = new System.Windows.Forms.Button();
            this.cmdDashboard = new System.Windows.Forms.Button();
            this.cmdServiceOptions = new System.Windows.Forms.Button();
            this.cmdSave = new System.Windows.Forms.Button();
            this.cmdOutgoing = new System.Windows.Forms.Button();
            this.cmdRules = new System.Windows.Forms.Button();
            this.cmdPop3Accounts = new System.Windows.Forms.Button();
            this.cmdRecips = new System.Windows.Forms.Button();
            this.cmdMailSrv = new System.Windows.Forms.Button();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.splitMain.Panel1.SuspendLayout();
            this.splitMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitMain
            // 
            resources.ApplyResources(this.splitMain, "splitMain");
            this.splitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitMain.Name = "splitMain";
            // 
            // splitMain.Panel1
            // 
            this.splitMain.Panel1.BackColor = System.Drawing.Color.White;
            this.splitMain.Panel1.Controls.Add(this.cmdAbout);
            this.splitMain.Panel1.Controls.Add(this.cmdDashboard);
            this.splitMain.Panel1.Controls.Add(this.cmdServiceOptions);
            this.splitMain.Panel1.Controls.Add(this.cmdSave);
            this.splitMain.Panel1.Controls.Add(this.cmdOutgoing);
            this.splitMain.Panel1.Controls.Add(this.cmdRules);
            this.splitMain.Panel1.Controls.Add(this.cmdPop3Accounts);
            this.splitMain.Panel1.Controls.Add(this.cmdRecips);
            this.splitMain.Panel1.Controls.Add(this.cmdMailSrv);
            // 
            // splitMain.Panel2
            // 
            resources.ApplyResources(this.splitMain.Panel2, "splitMain.Panel2");
            this.splitMain.Panel2.BackColor = System.Drawing.Color.White;
            // 
            // cmdAbout
            // 
            resources.ApplyResources(this.cmdAbout, "cmdAbout");
            this.cmdAbout.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdAbout.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.cmdAbout.Name = "cmdAbout";
            this.cmdAbout.UseVisualStyleBackColor = false;
            this.cmdAbout.Click += new System.EventHandler(this.cmdAbout_Click);
            // 
            // cmdDashboard
            // 
            resources.ApplyResources(this.cmdDashboard, "cmdDashboard");
            this.cmdDashboard.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdDashboard.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpNavigator(this.cmdDashboard, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdDashboard.HelpNavigator"))));
            this.cmdDashboard.Name = "cmdDashboard";
            this.helpProvider.SetShowHelp(this.cmdDashboard, ((bool)(resources.GetObject("cmdDashboard.ShowHelp"))));
            this.cmdDashboard.UseVisualStyleBackColor = false;
            this.cmdDashboard.Click += new System.EventHandler(this.cmdDashboard_Click);
            // 
            // cmdServiceOptions
            // 
            resources.ApplyResources(this.cmdServiceOptions, "cmdServiceOptions");
            this.cmdServiceOptions.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdServiceOptions.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.cmdServiceOptions.Name = "cmdServiceOptions";
            this.cmdServiceOptions.UseVisualStyleBackColor = false;
            this.cmdServiceOptions.Click += new System.EventHandler(this.cmdServiceOptions_Click);
            // 
            // cmdSave
            // 
            resources.ApplyResources(this.cmdSave, "cmdSave");
            this.cmdSave.Name = "cmdSave";
            this.cmdSave.UseVisualStyleBackColor = true;
            this.cmdSave.Click += new System.EventHandler(this.cmdSave_Click);
            // 
            // cmdOutgoing
            // 
            resources.ApplyResources(this.cmdOutgoing, "cmdOutgoing");
            this.cmdOutgoing.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdOutgoing.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.cmdOutgoing.Name = "cmdOutgoing";
            this.cmdOutgoing.UseVisualStyleBackColor = false;
            this.cmdOutgoing.Click += new System.EventHandler(this.cmdOutgoing_Click);
            // 
            // cmdRules
            // 
            resources.ApplyResources(this.cmdRules, "cmdRules");
            this.cmdRules.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdRules.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.cmdRules.Name = "cmdRules";
            this.cmdRules.UseVisualStyleBackColor = false;
            this.cmdRules.Click += new System.EventHandler(this.cmdRules_Click);
            // 
            // cmdPop3Accounts
            // 
            resources.ApplyResources(this.cmdPop3Accounts, "cmdPop3Accounts");
            this.cmdPop3Accounts.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdPop3Accounts.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.cmdPop3Accounts.Name = "cmdPop3Accounts";
            this.cmdPop3Accounts.UseVisualStyleBackColor = false;
            this.cmdPop3Accounts.Click += new System.EventHandler(this.cmdPop3Accounts_Click);
            // 
            // cmdRecips
            // 
            resources.ApplyResources(this.cmdRecips, "cmdRecips");
            this.cmdRecips.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdRecips.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.cmdRecips.Name = "cmdRecips";
            this.cmdRecips.UseVisualStyleBackColor = false;
            this.cmdRecips.Click += new System.EventHandler(this.cmdRecips_Click);
            // 
            // cmdMailSrv
            // 
            resources.ApplyResources(this.cmdMailSrv, "cmdMailSrv");
            this.cmdMailSrv.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(113)))), ((int)(((byte)(177)))), ((int)(((byte)(209)))));
            this.cmdMailSrv.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(193)))), ((int)(((byte)(222)))));
            this.helpProvider.SetHelpNavigator(this.cmdMailSrv, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdMailSrv.HelpNavigator"))));
            this.cmdMailSrv.Name = "cmdMailSrv";
            this.helpProvider.SetShowHelp(this.cmdMailSrv, ((bool)(resources.GetObject("cmdMailSrv.ShowHelp"))));
            this.cmdMailSrv.UseVisualStyleBackColor = false;
            this.cmdMailSrv.Click += new System.EventHandler(this.cmdMailServer_Click);
            // 
            // frmConfigMain
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.splitMain);
            this.HelpButton = true;
            this.helpProvider.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.Name = "frmConfigMain";
            this.helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmConfigMain_FormClosing);
            this.Shown += new System.EventHandler(this.frmConfigMain_Shown);
            this.splitMain.Panel1.ResumeLayout(false);
            this.splitMain.Panel1.PerformLayout();
            this.splitMain.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion
	}
}
