/*
 * Dashboard page for the configuration program. It shows the license and support-contract details
 * and the state of the local "BELBEDOR.MailGate" Windows service, and lets the user start, stop,
 * install or uninstall that service, open remote control or the outgoing queue. M_DisplayConfig
 * fills the labels from moPmgConfig. Unless the config folder came from the command line, it also
 * starts the status timer, whose ticks call PmgServiceStatus. PmgServiceStatus reads the service
 * through GetPmgServiceStatus and stores the result in the mfIsInstalled, mfIsRunning and
 * mfIsStopped flags. The button handlers and ServiceButtons then read those flags, so each service
 * action is followed by a fresh PmgServiceStatus call to keep them current.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using ConfigProg.PropertyPages;

namespace ConfigProg
{
    public partial class uctlDashboard : uctlConfig
    {

#region EventsAndVars

		/// <summary>
		/// Raised by SetDirty with a null sender whenever the page becomes dirty.
		/// </summary>
		public event System.EventHandler SettingsChanged;

        /// <summary>
        /// Shared configuration and license objects that every display and service method reads
        /// from.
        /// </summary>
        CPmgConfig moPmgConfig;
        /// <summary>
        /// Set only by PmgServiceStatus; read by the click handlers and ServiceButtons to choose
        /// the action and the enabled state.
        /// </summary>
        private bool mfIsRunning;
        private bool mfIsStopped;
        private bool mfIsInstalled;
        /// <summary>
        /// M_Commit reports a change only when this is true.
        /// </summary>
        private bool mfDirty = false;
        private GroupBox groupboxServiceStatus;
        private Button cmdOutQueue;
        private Button cmdRemoteControl;
        private GroupBox groupboxLicensee;
        private Label lbExpires;
        private Label lbLicensee;
        private Label lbServiceStatus;
        private Button cmdServiceControl;
        private LinkLabel linklabelUninstall;
        private Timer timerServiceStatus;
        private Label lbSvStatusImage;
        private ImageList imagelistServiceStatus;
        private GroupBox groupboxSupport;
        private Label lbSupportContractExpires;
        private TextBox txtSupportContractID;
        private Label lbSupportContractID;
        private LinkLabel linkCheckforUpgrade;
        private ToolTip toolTip;
        private Label lbWarnConfigFileSize;
        private Label lbInfoNotAvailable;

#endregion

#region Constructor

        public uctlDashboard(CPmgConfig oPmgConfig)
        {

            InitializeComponent();

            moPmgConfig = oPmgConfig;
            // Keeps the designer text of the label in Tag before M_DisplayConfig overwrites Text.
            lbExpires.Tag = this.lbExpires.Text;
        }

#endregion


#region General

        public override void M_DisplayConfig()
		{
            // When the config folder was given on the command line, the title gets an "on machine"
            // suffix formatted with the remote machine name.
            groupboxLicensee.Text = ConfigProg.Properties.Resources.GEN_Licensee + (moPmgConfig.PConfig.PConfigFolderFromCommandLine ? " " + String.Format(ConfigProg.Properties.Resources.GEN_OnMachine, moPmgConfig.PConfig.P_RemoteMachineName) : String.Empty);
            lbExpires.Text = ConfigProg.Properties.Resources.GEN_ExpiresOn;

            groupboxSupport.Text = ConfigProg.Properties.Resources.GEN_SupportContract;
            lbSupportContractID.Text = ConfigProg.Properties.Resources.GEN_ContractID;
            // A remote configuration hides the support box and shows the "not available" notice
            // instead, so exactly one of the two is visible.
            groupboxSupport.Visible = !moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            lbInfoNotAvailable.Visible = moPmgConfig.PConfig.PConfigFolderFromCommandLine;
            linkCheckforUpgrade.Text = ConfigProg.Properties.Resources.GEN_CheckForUpgrade;

            lbLicensee.Text = moPmgConfig.PLicensePmg.P_Proprio;
            // DateTime.MinValue means the license never expires; the label is then hidden,
            // although its text is still formatted with CONST_Never.
            lbExpires.Visible = (moPmgConfig.PLicensePmg.P_datExpiration != DateTime.MinValue);
            lbExpires.Text = String.Format(ConfigProg.Properties.Resources.GEN_ExpiresOn, (moPmgConfig.PLicensePmg.P_datExpiration == DateTime.MinValue ? GenUtilB.C_License.CONST_Never : moPmgConfig.PLicensePmg.P_datExpiration.ToShortDateString()));
            MShowsupportInfo(moPmgConfig.PLicensePmg, txtSupportContractID, lbSupportContractExpires, toolTip, linkCheckforUpgrade);

            // For a remote configuration the timer is never started, so the local service status
            // is never polled or shown.
            if (moPmgConfig.PConfig.PConfigFolderFromCommandLine)
            {
                groupboxServiceStatus.Visible = false;
            }
            else
            {
                timerServiceStatus.Enabled = true;
                // Tag keeps the designer interval (10000 ms), and the interval is cut to 100 ms so
                // the first poll runs almost at once. The tick handler casts Tag back to int to
                // restore the normal period.
                timerServiceStatus.Tag = timerServiceStatus.Interval;
                timerServiceStatus.Interval = 100;
                timerServiceStatus.Start();
            }

            CheckConfigFileSize();

            cmdRemoteControl.Focus();

		}


        /// <summary>
        /// Returns false when nothing changed. Otherwise it returns the validation result;
        /// fStayInForm comes from ValidateParms, which always sets it to false.
        /// </summary>
        public override bool M_Commit(out bool fStayInForm)
        {
            fStayInForm = false;

            if (!mfDirty) return false;
            if (!ValidateParms(out fStayInForm)) return false;


            return true;
        }

        /// <summary>
        /// Resets all three flags before each read, because GetPmgServiceStatus only ever sets the
        /// running and stopped flags to true and never back to false. mfIsInstalled starts as true
        /// and is overwritten by the call.
        /// </summary>
        private void PmgServiceStatus()
        {

            mfIsRunning = false;
            mfIsStopped = false;
            mfIsInstalled = true;

            string strServiceStatus;
            GetPmgServiceStatus(ref mfIsInstalled, ref mfIsRunning, ref mfIsStopped, out strServiceStatus, moPmgConfig.PLicensePmg);
            lbServiceStatus.Text = strServiceStatus;
            groupboxServiceStatus.Visible = true;

            linklabelUninstall.Visible = mfIsInstalled;

            // For pending or paused states neither flag is set, so the image stays hidden and the
            // button keeps its previous caption.
            lbSvStatusImage.Visible = false;

            #region Update buttons status

            if (mfIsInstalled)
            {
                if (mfIsRunning)
                {
                    cmdServiceControl.Text = ConfigProg.Properties.Resources.DASH_ServcieStop;
                    lbSvStatusImage.ImageKey = "running";
                    lbSvStatusImage.Visible = true;
                }

                if (mfIsStopped)
                {
                    cmdServiceControl.Text = ConfigProg.Properties.Resources.DASH_ServiceStart;
                    lbSvStatusImage.ImageKey = "stopped";
                    lbSvStatusImage.Visible = true;
                }
            }
            else
            {
                cmdServiceControl.Text = ConfigProg.Properties.Resources.DASH_ServiceInstall;
            }


            #endregion


        }



        /// <summary>
        /// Gets the Pmg service's current status into the parameters.  
        /// If any error happens, it sets <strServiceStatus> to the error message.
        /// </summary>
        internal static void GetPmgServiceStatus(ref bool fIsInstalled, ref bool fIsRunning, ref bool fIsStopped, out string strServiceStatus, GenUtilB.CLicensePmg oLicensePmg)
        {
            // The controller is only closed on the normal path of the try block; the exception
            // paths and the not-installed branch do not close it.
            System.ServiceProcess.ServiceController myService = new System.ServiceProcess.ServiceController();

            // The result is nullable; both null and false go to the "not installed" branch.
            bool? fIsKeyedServerInstalled = GenUtilC.CServiceInstaller.ServiceKeyFound("BELBEDOR.MailGate");

            fIsInstalled = true;

            if (fIsKeyedServerInstalled.HasValue && fIsKeyedServerInstalled.Value)
            {
                try
                {
                    myService.ServiceName = "BELBEDOR.MailGate";
                    // Reading Status queries the service manager. Each known state is reported by
                    // its enum name, and only Running and Stopped set an output flag.
                    switch (myService.Status)
                    {
                        case System.ServiceProcess.ServiceControllerStatus.ContinuePending:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.ContinuePending.ToString();
                            break;
                        case System.ServiceProcess.ServiceControllerStatus.PausePending:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.PausePending.ToString();
                            break;
                        case System.ServiceProcess.ServiceControllerStatus.Paused:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.Paused.ToString();
                            break;
                        case System.ServiceProcess.ServiceControllerStatus.Running:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.Running.ToString();
                            fIsRunning = true;
                            break;
                        case System.ServiceProcess.ServiceControllerStatus.StartPending:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.StartPending.ToString();
                            break;
                        case System.ServiceProcess.ServiceControllerStatus.StopPending:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.StopPending.ToString();
                            break;
                        case System.ServiceProcess.ServiceControllerStatus.Stopped:
                            strServiceStatus = System.ServiceProcess.ServiceControllerStatus.Stopped.ToString();
                            fIsStopped = true;
                            break;
                        default:
                            strServiceStatus = "Unknown";
                            break;
                    }

                    myService.Close();

                    if (fIsInstalled)
                    {
                        if (fIsStopped)
                        {
                            // A stopped service with an invalid license gets its status text
                            // replaced by the "cannot start" message, which includes the license
                            // error.
                            if (!oLicensePmg.P_LicenseOK)
                            {
                                strServiceStatus = String.Format(ConfigProg.Properties.Resources.DASH_ServiceCannotStart, oLicensePmg.P_strErrMsg);
                            }
                        }
                    }
                }
                catch (System.InvalidOperationException)
                {
                    strServiceStatus = ConfigProg.Properties.Resources.DASH_ServiceNotInstalled;
                    fIsInstalled = false;
                }
                catch (Exception exc)
                {
                    strServiceStatus = "Unexpected error when trying to read service status: " + exc.Message;
                }
            }
            else
            {
                strServiceStatus = ConfigProg.Properties.Resources.DASH_ServiceNotInstalled;
                fIsInstalled = false;
            }
        }


        private void ShowsupportInfo()
        {
            GenUtilB.CProductSupport oProductSupport = new GenUtilB.CProductSupport("BELBEDOR MailGate");
            oProductSupport.M_AboutSupport();

            bool fMessage = true;

            if (!moPmgConfig.PLicensePmg.P_Expires)
            {
                if (oProductSupport.P_IsValid)
                {
                    if (oProductSupport.P_IsExpired) fMessage = false;
                }
                else fMessage = false;
            }
            else fMessage = false;
        }


        /// <summary>
        /// Example: a 60000-byte INI exceeds the 50000-byte limit and shows the warning. The
        /// label's own text acts as the format string, with the formatted size inserted at {0}.
        /// </summary>
        private void CheckConfigFileSize()
        {
            const long wconMaxSize = 50000;
            long lFileSize = moPmgConfig.PConfig.ConfigIniFileSize;

            if (lFileSize > wconMaxSize)
            {
                lbWarnConfigFileSize.Text = String.Format(lbWarnConfigFileSize.Text, GenUtilC.CUtil.ShowSize(lFileSize) );
                lbWarnConfigFileSize.Visible = true;
            }
        }



        private bool ValidateParms(out bool fStayInForm)
        {
            fStayInForm = false;

            return true;
        }



        /// <returns>true if the page should be exited (Ok was clicked, or control value was okay), false if
        /// we should stay in the current form (Cancelled, and the control's data was not adequate)
        /// </returns>
        private bool DiagResultCancel(string strDialogText, Control ctrl)
        {
            DialogResult result;

            result = MessageBox.Show(this.FindForm(), strDialogText, ConfigProg.Properties.Resources.YMS_DialogTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);

            switch (result)
            {
                case DialogResult.OK:
                    if (ctrl != null) ctrl.Focus();
                    return true;
                default:
                    return false;
            }
        }


		/// <summary>
		/// Clearing the flag does not raise SettingsChanged; only a change to dirty notifies
		/// listeners.
		/// </summary>
		private void SetDirty(bool fDirty)
		{
			mfDirty = fDirty;
			if (fDirty && SettingsChanged != null) SettingsChanged(null, new System.EventArgs());
		}




        /// <summary>
        /// Event-handler shaped wrapper so control change events can mark the page dirty.
        /// </summary>
        private void Setdirty_call(object sender, System.EventArgs e)
		{
			SetDirty(true);
		}
#endregion

#region Paint
        /// <summary>
        /// Shared by all three group boxes; draws their borders in black on this control's back
        /// colour.
        /// </summary>
        private void groupbox_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {

            GroupBox obj = (GroupBox)sender;

            GenUtilC.CUtil.DrawGroupBox(this.BackColor, obj, e.Graphics, Color.Black, Color.Black);
        }

        #endregion

        #region Control Buttons

        private void cmdOutQueue_Click(object sender, EventArgs e)
        {
            // Opens the outgoing-queue window modally, owned by the parent form.
            frmOutQ oFrmOutQ = new frmOutQ(moPmgConfig.POutgoing , moPmgConfig.PConfig, false);
            oFrmOutQ.ShowDialog(this.FindForm());
        }

        /// <summary>
        /// Shows any error from the static overload in a Stop-icon box captioned with the parent
        /// form's title.
        /// </summary>
        private void ControlPmgService(bool fStartStopBar)
        {
            string strErrMsg;
            if (!ControlPmgService(fStartStopBar, out strErrMsg))
            {
                MessageBox.Show(this.FindForm(), strErrMsg, this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
        }

        /// <summary>
        /// fStartStopBar true starts and false stops. The action is only taken when the service is
        /// in the opposite settled state; otherwise nothing is done and true is returned. Returns
        /// false with a message when any step throws.
        /// </summary>
        internal static bool ControlPmgService(bool fStartStopBar, out string strErrMsg)
        {

            // Maximum wait for the target state; a timeout in WaitForStatus throws and ends up in
            // the inner catch as a start/stop failure.
            TimeSpan oLongTime = new TimeSpan(0, 0, 30);

            try 
            {
                System.ServiceProcess.ServiceController pmgService = new System.ServiceProcess.ServiceController();
                pmgService.ServiceName = "BELBEDOR.MailGate";

                try 
                { 

                    // The hourglass object lives only for the status check, the command and the
                    // wait.
                    using (new GenUtilC.CHourGlass(true))
                    {

                        if (fStartStopBar)
                        {
                            if (pmgService.Status == System.ServiceProcess.ServiceControllerStatus.Stopped)
                            {
                                pmgService.Start();
                                pmgService.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, oLongTime);
                            }
                        }
                        else
                        {
                            if (pmgService.Status == System.ServiceProcess.ServiceControllerStatus.Running)
                            {
                                pmgService.Stop();
                                pmgService.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, oLongTime);
                            }
                        }
                    }
                    strErrMsg = String.Empty;
                    return true;
                } 
                catch (Exception exc) 
                {
                    strErrMsg = String.Format("Error: could not {0} the {1} service ({2}).", (fStartStopBar ? "start" : "stop"), "BELBEDOR MailGate", exc.Message);
                }
                finally
                {
                    // Closes the controller whether the command succeeded or threw. The outer
                    // catch only covers failures before this inner try.
                    pmgService.Close();
                }
            } 
            catch (Exception exc) 
            {
                strErrMsg = String.Format("Error: could not get service handle ({0}).", exc.Message);
            }

            return false;
        }





        private void cmdServiceControl_Click(object sender, EventArgs e)
        {
            // Disables the buttons and the timer so no tick can refresh the flags while the action
            // runs.
            ServiceButtons(false);

            if (mfIsInstalled)
            {
                // The flags come from a single switch, so at most one of these calls runs. In a
                // pending state neither runs and the status is simply refreshed.
                if (mfIsStopped) ControlPmgService(true);
                if (mfIsRunning) ControlPmgService(false);

                PmgServiceStatus();
            }
            else
            {
                //Install service
                try
                {
                    using (new GenUtilC.CHourGlass(true))
                    {
                        // Registers the service from the executable in the application folder,
                        // with the configured dependencies; errors appear in a plain message box.
                        GenUtilC.CServiceInstaller.InstallService(System.IO.Path.Combine(moPmgConfig.PConfig.AppPath(), "PMailGat.exe"),
                            "BELBEDOR.MailGate",
                            "BELBEDOR MailGate",
                            "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino.",
                            TalneFen.CConfig.PMG_ServiceDependencies());
                    }
                    PmgServiceStatus();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }

            }
            ServiceButtons(true);
        }

        /// <summary>
        /// The link is only enabled while the service is stopped; after uninstalling, the status is
        /// re-read so the button changes to "install".
        /// </summary>
        private void linklabelUninstall_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            ServiceButtons(false);
            try
            {
                using (new GenUtilC.CHourGlass(true))
                {
                    GenUtilC.CServiceInstaller.UnInstallService("BELBEDOR.MailGate");
                }
                PmgServiceStatus();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

            ServiceButtons(true);
        }

        /// <summary>
        /// Controls the access to the service status buttons.
        /// </summary>
        private void ServiceButtons(bool fEnable)
        {
            // The service button stays usable with a bad license only to stop a running service or
            // to install a missing one. For example, a stopped service with an invalid license
            // leaves the button disabled. Turning the timer off while disabled keeps ticks from
            // re-entering.
            cmdServiceControl.Enabled = fEnable && (moPmgConfig.PLicensePmg.P_LicenseOK || mfIsRunning || !mfIsInstalled);
            linklabelUninstall.Enabled = fEnable && mfIsStopped;
            timerServiceStatus.Enabled = fEnable;
        }


        /// <summary>
        /// Restores the regular interval after the quick first tick; every later tick writes the
        /// same value back.
        /// </summary>
        private void timerServiceStatus_Tick(object sender, EventArgs e)
        {
            ServiceButtons(false);
            timerServiceStatus.Interval = (int)timerServiceStatus.Tag;
            PmgServiceStatus();
            ServiceButtons(true);
        }


        #endregion


        #region RemoteControl
        private void cmdRemoteControl_Click(object sender, EventArgs e)
        {
            // Locally, the remote-control tool is started with " /CommTask localhost" as its
            // arguments; for a remote configuration no arguments are passed.
            frmConfigMain.StartRemoteControl(moPmgConfig.PConfig.RemoteControlPath(), moPmgConfig.PConfig.PConfigFolderFromCommandLine ? String.Empty : " /CommTask localhost", System.Diagnostics.ProcessWindowStyle.Normal, this.FindForm());
        }
        #endregion

        #region Support

        private void linkCheckforUpgrade_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Opens the link carried by the clicked LinkLabel's event data.
            GenUtilC.CUtil.LinkLabelOpenLink(e);
        }
        #endregion

        #region Warn icons

        private void lbWarnConfigFileSize_Click(object sender, EventArgs e)
        {
            // Clicking the size warning opens the matching topic in the configuration's help file.
            frmConfigMain.ShowHelpByTopic(this, moPmgConfig.PConfig.HelpFile(), 730);
        }


        #endregion

    }



}
