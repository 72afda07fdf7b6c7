/*
 * Runs a desktop configuration tool for a mail gateway service. Command-line flags either trigger
 * a one-shot action (ask the service to reload its parameters, or stop the service) or start the
 * GUI. The GUI path checks for a second instance, loads the configuration through CPmgConfig and
 * may request a trial license. It then loops between an optional setup wizard and the main form
 * until the form returns a result other than Retry or Ignore. ShowWizard builds its page list from
 * the license and the account state, and on OK writes every section before telling the service the
 * parameters changed.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;
using System.Security.Principal;
using GenUtilC;
using GenUtilB;
using TalneFen;
using ConfigProg.Wizard;

namespace ConfigProg {
    static class ConfigProgram {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main(string[] args) {
            // Both calls must happen before any window or message box is created, which is why
            // they come ahead of the touch and stop-service paths that show dialogs.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            bool fSlashI, fTouch, fStopService;
            string strConfigPath, strAppPath;
            bool fCfgMsgIsActive;
            // Every output set here decides the path below: touch and stop-service end the program
            // early, and the remaining flags shape the GUI run.
            CUtil.CommandLineArgs(args, out fSlashI, out strConfigPath, out strAppPath, out fCfgMsgIsActive, out fTouch, out fStopService);

            // The touch and stop-service modes return before the single-instance checks, so they
            // still work while another configuration window is open.
            if (fTouch) {
                DoTouch(strConfigPath, strAppPath);
                return;
            }
            if (fStopService) {
                StopService();
                return;
            }

            CApplicationRunningHelper.DoRegisterWindowMessage();	// for detecting a running application
            if (CApplicationRunningHelper.AlreadyRunning()) {	// another ConfigProg instance is running
                return;
            }

            Mutex autoMutex;
            // A named mutex keyed on the program title is a second guard; when it reports a
            // previous instance the program exits without any message.
            if (CUtil.PrevInstanceIsRunning(Properties.Resources.PROGRAM_Title, out autoMutex)) {
                return;
            }

            // Without the flag on the command line, the mode is derived: it is switched on when
            // RunsOnCommtaskMachine returns false for the application path and the given
            // executable name.
            if (!fSlashI) {
                fSlashI = !CUtil.RunsOnCommtaskMachine(strAppPath, "PMailGat.exe");
            }

            bool fSelectConfigFile = false;
            // In this mode, having no config path forces the user to pick an ini file. Cancelling
            // ends the program, and picking one makes the first main form open with
            // fSelectConfigFile set.
            if (fSlashI && string.IsNullOrEmpty(strConfigPath)) {	// initial config
                if (CUtil.BrowseForIni(Properties.Resources.PROGRAM_Title, ref strConfigPath)) {
                    fSelectConfigFile = true;
                } else {
                    return;
                }
            }

            // Konfiguration lesen
            CPmgConfig oPmgConfig = ReadConfig(strConfigPath, strAppPath, fSlashI);
            // A null result means loading reported it cannot continue; the error messages were
            // already shown by ReadConfig.
            if (oPmgConfig == null) {
                return;
            }

            // An initial configuration is only considered outside the fSlashI mode. For example, a
            // fresh config whose internal mail server has no SendIncomingTo target gets the wizard
            // and a trial license request.
            bool fIsInitialConfig = !fSlashI && IsInitialConfig(oPmgConfig.PInternalMailServer);
            CheckForTrialLicense(oPmgConfig.PInternalMailServer, oPmgConfig.PLicensePmg, fIsInitialConfig);

            if (fIsInitialConfig) {
                // in case of initial config tell CTaskOutgoing to check templates
                oPmgConfig.POptions.M_ToFile_OutgoingTemplatesUpToDate(true);
            }

            frmConfigMain z = null;
            // After the first pass the one-time flags are cleared, so the ini selection and the
            // wizard do not repeat unless a form result asks for them. Any result other than Retry
            // or Ignore ends the loop.
            do {
                if (fCfgMsgIsActive || fIsInitialConfig) {
                    ShowWizard(fIsInitialConfig, oPmgConfig);
                }

                // Hauptdialog anzeigen
                z = new frmConfigMain(oPmgConfig, fSelectConfigFile);
                Application.Run(z);
                fSelectConfigFile = false;
                fIsInitialConfig = false;
                fCfgMsgIsActive = false;

                // Retry re-evaluates the initial-config state and forces the wizard on the next
                // pass. Ignore only reapplies the UI language and reopens the main form without
                // the wizard.
                if (z.DialogResult == DialogResult.Retry) { 
                    fIsInitialConfig = IsInitialConfig(oPmgConfig.PInternalMailServer);
                    fCfgMsgIsActive = true;
                } else if (z.DialogResult == DialogResult.Ignore) {
                    // just switch UI language
                    CPmgConfig.SetUiLanguage(oPmgConfig.POptions, oPmgConfig.PConfig);
                }

            } while (z.DialogResult == DialogResult.Retry || z.DialogResult == DialogResult.Ignore);

            // These three objects are terminated only after the last main form has closed.
            oPmgConfig.PRecipients.MTerminate();
            oPmgConfig.PPop3Accounts.MTerminate();
            oPmgConfig.POutgoing.MTerminate();
        } // Main

        /// <summary>
        /// Builds a CConfig for the given paths and registry key, then signals a parameter change.
        /// The confirmation closes itself after 10000 ms (10 s). Any exception is shown in an error
        /// box instead of leaving the method.
        /// </summary>
        static void DoTouch(string strConfigPath, string strAppPath) {
            try {
                CConfig oCfg = new CConfig(strConfigPath, strAppPath, "SOFTWARE\\Belbedor\\BELBEDOR MailGate", false);
                oCfg.ParmsChanged();
                AutoClosingMessageBox.Show("Configuration data will be reloaded by the BELBEDOR MailGate service.", Properties.Resources.PROGRAM_Title, MessageBoxIcon.Asterisk, 10000);
            } catch (Exception ex) {
                MessageBox.Show(ex.Message,
                                Properties.Resources.PROGRAM_Title,
                                MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        static void StopService() {
            try {
                string strErrMsg;
                // A true result means success and nothing is shown. A false result or an exception
                // produces a self-closing error box, also after 10 s.
                if (uctlDashboard.ControlPmgService(fStartStopBar: false, strErrMsg: out strErrMsg)) {
                    return;
                } else {
                    AutoClosingMessageBox.Show(string.Format("Service could not be stopped: {0}", strErrMsg), Properties.Resources.PROGRAM_Title, MessageBoxIcon.Error, 10000);
                }
            } catch (Exception ex) {
                AutoClosingMessageBox.Show(string.Format("Service could not be stopped (ex): {0}", ex.Message), Properties.Resources.PROGRAM_Title, MessageBoxIcon.Error, 10000);
            }                
        }

        /// <summary>
        /// Each collected loader message gets its own box, with a Warning icon when loading may
        /// continue and an Error icon otherwise. Returning null when fContinue is false makes Main
        /// exit.
        /// </summary>
        static CPmgConfig ReadConfig(string strConfigPath, string strAppPath, bool fSlashI) {
            bool fContinue;
            string strFullPath;
            List<string> rgErrMsg;
            CPmgConfig oPmgConfig = new CPmgConfig(strConfigPath, strAppPath, fSlashI, out fContinue, out strFullPath, out rgErrMsg);
            if (rgErrMsg != null) {
                foreach (string x in rgErrMsg) {
                    MessageBox.Show(x,
                                    Properties.Resources.PROGRAM_Title,
                                    MessageBoxButtons.OK, (fContinue ? MessageBoxIcon.Warning : MessageBoxIcon.Error));
                }
            }
            if (!fContinue) {
                return null;
            }

            return oPmgConfig;
        }

        /// <summary>
        /// Bestellt bei der Erstkonfiguration ohne Lizenzschlüssel einen Ausprobe-Lizenzschlüssel
        /// </summary>
        /// <param name="oLicensePmg">CLicensePmg. Reinitialized after a trial license key was installed</param>
        private static void CheckForTrialLicense(CInternalMailServer oInternalMailServer, CLicensePmg oLicensePmg, bool fIsInitialConfig) {
            bool fHasPmgKey = !String.IsNullOrEmpty(oLicensePmg.P_strLCode);
            // This acts only on an initial configuration whose license code is null or empty. On
            // success the license object is reinitialised from the application path so the new key
            // applies for the rest of the run. On failure only a warning is shown and startup
            // continues.
            if (fIsInitialConfig && !fHasPmgKey) {
                string strErrMsg = string.Empty;
                if ( CLicensePmg.EinbauZumAusprob("BELBEDOR MailGate", 900, ref strErrMsg)) {
                    oLicensePmg.M_Init(C_License.GetLicenseFrom.AppPath, false);
                } else {
                    MessageBox.Show(strErrMsg, Properties.Resources.PROGRAM_Title,
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
        }

        /// <summary>
        /// Indicate whether the configuration is the initial configuration or not
        /// </summary>
        private static bool IsInitialConfig(CInternalMailServer oInternalMailServer) {
            // Both a null and an empty target count as initial, so a config file without the value
            // behaves like a fresh one.
            return String.IsNullOrEmpty(oInternalMailServer.P_strSendIncomingTo);
        }

        private static bool strlike(string strIn, string strSearch) {
            return GenUtilC.CUtil.StringLike(strIn, strSearch);
        }

        private static bool ShowWizard(bool fIsInitialConfig, CPmgConfig oPmgConfig) {

            // The outgoing permission is copied from the license before the pages are built,
            // because the outgoing page is added below only when it is allowed.
            oPmgConfig.POutgoing.P_fLic = oPmgConfig.PLicensePmg.P_AllowOutgoing;
            WizardHost.CWizConfig oWizConfig = null;
            WizardHost oWizardHost;
            // The account and recipient pages appear only when both lists are empty. This is
            // computed once before the loop, so a language restart keeps the same page set.
            bool fAccountCfgIncomplete = oPmgConfig.PPop3Accounts.PListEmpty && oPmgConfig.PRecipients.PListEmpty;
            do
            {
                // Each pass creates a new host. oWizConfig is null on the first pass and
                // afterwards carries the wizard state from the pass that ended with Retry.
                oWizardHost =   new WizardHost(oPmgConfig, oWizConfig);
                oWizardHost.WizardCompleted += new WizardHost.WizardCompletedEventHandler(wiz_WizardCompleted);
                // nPage is the step number and is separate from the fixed page id. For example,
                // with outgoing allowed and empty lists the steps are welcome 1, mail server 2,
                // outgoing 3, server kind 4, account 5, recipient 6 and finished 7; without
                // outgoing, every step after the mail server shifts down by one.
                int nPage = 0;

                // uctl01Welcome
                ++nPage;
                oWizardHost.WizardPages.Add(1, new uctl01Welcome(), nPage);

                // uctl02MailServer
                ++nPage;
                oWizardHost.WizardPages.Add(2, new uctl02MailServer(), nPage);

                if (oPmgConfig.PLicensePmg.P_AllowOutgoing) {
                    // uctl03Outgoing
                    ++nPage;
                    oWizardHost.WizardPages.Add(3, new uctl03Outgoing(), nPage);
                }

                // internal mail server kind
                ++nPage;

                // Pages 4, 5 and 6 share one step number, and each is tagged with the list of
                // internal server types it belongs to.
                oWizardHost.WizardPages.Add(4
                                         , new uctl04MailServerDomino()
                                         , nPage
                                          , new List<CInternalMailServer.SmtpServerType>() {
                                              CInternalMailServer.SmtpServerType.domino962
                                          });


                oWizardHost.WizardPages.Add(5
                                         , new uctl04MailSrvExchange20XX()
                                         , nPage
                                          , new List<CInternalMailServer.SmtpServerType>() {
                                              CInternalMailServer.SmtpServerType.exchange14, 
                                              CInternalMailServer.SmtpServerType.exchange15,
                                              CInternalMailServer.SmtpServerType.exchange19 
                                            });

                oWizardHost.WizardPages.Add(6
                                         , new uctl04MailServerGeneric()
                                         , nPage
                                          , new List<CInternalMailServer.SmtpServerType>() {
                                              CInternalMailServer.SmtpServerType.gmail,
                                              CInternalMailServer.SmtpServerType.imap,
                                              CInternalMailServer.SmtpServerType.notes,
                                              CInternalMailServer.SmtpServerType.imap
                                            });

                if (fAccountCfgIncomplete)
                {
                    // uctl05Pop3Account
                    ++nPage;
                    oWizardHost.WizardPages.Add(7, new uctl05Pop3Account(), nPage);

                    // uctl06Recipient
                    ++nPage;
                    oWizardHost.WizardPages.Add(8, new uctl06Recipient(), nPage);
                }

                // uctl07Finished
                ++nPage;
                oWizardHost.WizardPages.Add(9, new uctl07Finished(), nPage);

                oWizardHost.LoadWizard(fIsInitialConfig);

                Application.Run(oWizardHost);
                // On OK, the account and recipient data is written only if those pages were shown.
                // The other sections are always written, and ParmsChanged comes last so the
                // service is signalled only after all files are updated.
                if (oWizardHost.DialogResult == DialogResult.OK) {
                    if (fAccountCfgIncomplete) {
                        // save definitions for Pop3 accounts
                        oPmgConfig.PPop3Accounts.M_Pop3AccountsToFile(oPmgConfig.PRecipients);
                        // Recipients
                        oPmgConfig.PRecipients.MToFile();
                    }
                    // internal mail server
                    oPmgConfig.PInternalMailServer.M_ToFile();
                    // pop3 timeout
                    oPmgConfig.PPop3Accounts.M_OptionsToFile();
                    // general schedule of PMG
                    oPmgConfig.POptions.PSchedule.M_ToFile();
                    // pop3 schedule
                    oPmgConfig.POptions.M_ToFile();
                    // outgoing options
                    oPmgConfig.POutgoing.M_ToFile();
                    // notify service of parameter change
                    oPmgConfig.PConfig.ParmsChanged();
                } else if (oWizardHost.DialogResult == DialogResult.Retry) {
                    // restart wizard
                    oPmgConfig.POptions.P_UI_Language = oWizardHost.PUI_Lang;
                    // On Retry, the language chosen in the wizard is stored and applied, and the
                    // wizard state is kept so the rebuilt pages start from the previous input. Any
                    // other result saves nothing and leaves the loop.
                    oWizConfig = oWizardHost.PWizConfig;
                    CPmgConfig.SetUiLanguage(oPmgConfig.POptions, oPmgConfig.PConfig);
                }

            } while (oWizardHost.DialogResult == DialogResult.Retry);
            return true;
        } // ShowWizard

        private static void wiz_WizardCompleted() {
        }
    } // ConfigProgram
} // ConfigProg
