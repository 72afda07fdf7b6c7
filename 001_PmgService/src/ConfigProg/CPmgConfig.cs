/*
 * Loads and holds the whole service configuration as a set of component objects built from one
 * CConfig. The constructor opens CConfig, runs ReadConfig, then builds the service data and loads
 * its message IDs. MRefreshConfig runs ReadConfig again, which refreshes the objects already built
 * instead of replacing them. ReadConfig builds the components in dependency order, because later
 * ones take earlier ones; MSave writes them all back and signals the change through CConfig.
 * Errors are collected as message strings, and after a successful read a null list means there
 * were none.
 */
using System.Collections.Generic;

using AsyncClientServerLib.Message;
using Pmg.Service.Tasks;
using TalneFen;


namespace ConfigProg
{
    public class CPmgConfig
    {   // Parm content
        /// <summary>
        /// Components filled by ReadConfig. Each is created on the first read and refreshed in
        /// place on later reads, so the same instances are reused. PServiceData is set only by the
        /// constructor.
        /// </summary>
        public GenUtilB.CLicensePmg PLicensePmg;
        public CConfig PConfig;
        public COptions POptions;
        public CInternalMailServer PInternalMailServer;
        public CPop3Accounts PPop3Accounts;
        public CRecipients PRecipients;
        public CRules PRules;
        public COutgoing POutgoing;
        public CServiceData PServiceData;
        public CSmtpAddresses PSmtpAddresses;
        public CUIConfig PUiConfig = new CUIConfig();

        /// <summary>
        /// When set, ReadConfig takes the license data and remote machine name from
        /// CConfig.Get_Localmachine instead of initializing the license from the registry.
        /// </summary>
        private bool mfSlashI;


        /// <summary>
        /// On success, fSuccess is true and listErrMsgs holds non-fatal messages or is null. If
        /// CConfig cannot be created, the exception message becomes the only entry. Whenever
        /// fSuccess is false, PServiceData stays null.
        /// </summary>
        public CPmgConfig(string strConfigPath, string strAppPath, bool fSlashI, out bool fSuccess, out string strLogMsgIdSource, out List<string> listErrMsgs)
        {
            this.mfSlashI = fSlashI;
            strLogMsgIdSource = string.Empty;

            // read config file
			try
			{
				bool fInitializePmgClient = true;
				this.PConfig = new CConfig(strConfigPath, strAppPath, "SOFTWARE\\Belbedor\\BELBEDOR MailGate", fInitializePmgClient);
			}
			catch (System.Exception exc)
			{
				listErrMsgs = new List<string>();
				listErrMsgs.Add(exc.Message);
                fSuccess = false;
				return;
			}

            ReadConfig(out fSuccess, out listErrMsgs);
            if (fSuccess)
            {
                // ReadConfig's list is null when ReadConfig succeeded with no messages, so a new
                // one is made then for the service data errors below to go into.
                if (listErrMsgs == null)
                {
                    listErrMsgs = new List<string>();
                }

                string strErrMsg;
                // The service data needs POutgoing, which a successful ReadConfig has set. Its
                // errors are recorded but do not make fSuccess false.
                this.PServiceData = new CServiceData(this.POutgoing, out strErrMsg);
                if (!string.IsNullOrEmpty(strErrMsg))
                {
                    listErrMsgs.Add(string.Format("Service data: {0}\r\n", strErrMsg));
                }


                this.PServiceData.MMsgIDsFromFile(this.PConfig, this.PPop3Accounts, out strLogMsgIdSource, out strErrMsg);
                if (!string.IsNullOrEmpty(strErrMsg))
                {
                    listErrMsgs.Add(string.Format("Message IDs from file: {0}\r\n", strErrMsg));
                }

                // Discard possibly empty list, which was initialized above
                if (listErrMsgs.Count == 0)
                {
                    listErrMsgs = null;
                }
            }
        }


        /// <summary>
        /// Rereads every component in place through ReadConfig; PServiceData is not rebuilt here.
        /// </summary>
        public bool MRefreshConfig(out List<string> listErrMsgs)
        {
            bool fSuccess;
            this.ReadConfig(out fSuccess, out listErrMsgs);
            return fSuccess;
        }

        /// <summary>
        /// Called by constructor and MRefreshConfig()
        /// </summary>
        private void ReadConfig(out bool fSuccess, out List<string> listErrMsgs)
        {
            // Components are always loaded from their files here, and rules are not saved after
            // reading.
            bool fFromFile = true;
            bool fSaveNeededAfterRead = false;

            // Failures that stop the read are the POP3 accounts file, the recipients file and a
            // serious outgoing error. They set fSuccess false and return at once, with the list
            // still holding the message. Other problems, such as exceeding the license count or
            // rule errors, only add a message and reading goes on.
            fSuccess = true;
            listErrMsgs = new List<string>();


            // License File
            if (this.PLicensePmg == null)
            {
                this.PLicensePmg = new GenUtilB.CLicensePmg();
            }

            // Remote License
            if (this.mfSlashI)  // license info from remote machine
            {
                bool fOk;
                System.DateTime? datExp;
                string strProprio;
                int intNbAccountsMax;
                bool fAllowOutgoing;
                bool fAllowRules;
                bool fAllowSSL;
                bool fAllowVCheck;
                bool fAllowMultitask;
                string strLicenseFpV2;
                string[] arrstrLogsForMessages;
                // Returns the machine name and fills the license values copied below. The
                // expiration date keeps its previous value when none is returned.
                this.PConfig.P_RemoteMachineName = this.PConfig.Get_Localmachine(
                                                        out fOk, 
                                                        out datExp, 
                                                        out strProprio, 
                                                        out intNbAccountsMax, 
                                                        out fAllowOutgoing, 
                                                        out fAllowRules, 
                                                        out fAllowSSL, 
                                                        out fAllowVCheck, 
                                                        out fAllowMultitask,
                                                        out strLicenseFpV2,
                                                        out arrstrLogsForMessages);

            
                if (datExp.HasValue)
                {
                    this.PLicensePmg.P_datExpiration = datExp.Value;
                }
                this.PLicensePmg.P_Proprio = strProprio;
                this.PLicensePmg.P_NombreLicences = intNbAccountsMax;
                this.PLicensePmg.P_AllowOutgoing = fAllowOutgoing;
                this.PLicensePmg.P_AllowRules = fAllowRules;
                this.PLicensePmg.P_AllowSSL = fAllowSSL;
                this.PLicensePmg.P_AllowVCheck = fAllowVCheck;
                this.PLicensePmg.P_AllowMultitask = fAllowMultitask;
                this.PLicensePmg.P_LicenseFingerPrintV2_OnRemote = strLicenseFpV2;
            }
            else
            {
                this.PLicensePmg.M_Init(GenUtilB.C_License.GetLicenseFrom.Registry, false);
            }

            // Options
            if (this.POptions == null)
            {
                this.POptions = new COptions(this.PConfig);
            }
            else
            {
                this.POptions.MRefresh();
            }

            // Applied right after the options load, before the localized messages below are
            // formatted.
            SetUiLanguage(this.POptions, this.PConfig);

            // Client Accounts
            string strErrMsg = string.Empty;
            if (this.PPop3Accounts == null)
            {
                this.PPop3Accounts = new CPop3Accounts(this.PConfig);
            }
            else
            {
                this.PPop3Accounts.MRefresh();
            }

            if (this.PPop3Accounts.MFromFile(fFromFile, ref strErrMsg) != CConfig.FILEACCESSRESULT.Success)
            {
                listErrMsgs.Add(string.Format(TalneFen.Properties.strings.MAIN_Pop3AccountsProblem, strErrMsg));
                fSuccess = false;
                return;
            }

            // Check acounts quantity
            if (this.PLicensePmg.P_NombreLicences > 0 && 
                this.PPop3Accounts.PList.Count > this.PLicensePmg.P_NombreLicences)
            {
                // A limit of zero skips this check. Exceeding a positive limit, for example 6
                // accounts against 5, is reported but does not fail the read.
                listErrMsgs.Add(string.Format(TalneFen.Properties.strings.MAIN_TooMany,
                                              TalneFen.Properties.strings.GEN_Pop3Accounts,
                                              this.PPop3Accounts.PList.Count, 
                                              this.PLicensePmg.P_NombreLicences));
            }


            // Recipients
            if (this.PRecipients == null)
            {
                this.PRecipients = new CRecipients(this.PConfig, this.PPop3Accounts);
            }
            else
            {
                this.PRecipients.MRefresh();
            }

            if (this.PRecipients.MFromFile(fFromFile, ref strErrMsg) != CConfig.FILEACCESSRESULT.Success)
            {
                listErrMsgs.Add(string.Format(TalneFen.Properties.strings.MAIN_RecipientsProblem, strErrMsg));
                fSuccess = false;
                return;
            }

            // Check recipients quantity
            if (this.PLicensePmg.P_NombreLicences > 0 &&
                this.PRecipients.PList.Count > this.PLicensePmg.P_NombreLicences)
            {
                // Recipients are checked against the same license count as the accounts.
                listErrMsgs.Add(string.Format(TalneFen.Properties.strings.MAIN_TooMany, 
                                              TalneFen.Properties.strings.GEN_Recipients,
                                              this.PRecipients.PList.Count, 
                                              this.PLicensePmg.P_NombreLicences));
            }

            
            // Internal mail server
            if (this.PInternalMailServer == null)
            {
                this.PInternalMailServer = new CInternalMailServer(this.PConfig);
            }
            else
            {
                this.PInternalMailServer.MRefresh();
            }


            // Rules
            if (this.PRules == null)
            {
                // Rules depend on the accounts and recipients read above and on the license's
                // rules permission, which is reapplied on every refresh.
                this.PRules = new CRules(this.PConfig, this.PLicensePmg.P_AllowRules, this.PPop3Accounts, this.PRecipients);
            }
            else
            {
                this.PRules.MRefresh(this.PLicensePmg.P_AllowRules);
            }

            // Definition - File found by configuration program (Tools | Options)
            this.PRules.M_FromXML(ref strErrMsg, fSaveNeededAfterRead);
            if (!string.IsNullOrEmpty(strErrMsg))
            {
                listErrMsgs.Add(string.Format(TalneFen.Properties.strings.MAIN_RulesProblem, strErrMsg));
            }


            bool fSeriousError = false;
            // Ougoing mail
            if (this.POutgoing == null)
            {
                // A serious outgoing error ends the read as a failure; any other outgoing message
                // is only reported.
                this.POutgoing = new COutgoing(this.PConfig, this.PInternalMailServer, this.PRecipients, fFromFile, out strErrMsg, out fSeriousError);
            }
            else
            {
                fSeriousError = !this.POutgoing.MRefresh(fFromFile, ref strErrMsg);
            }

            if (!string.IsNullOrEmpty(strErrMsg))
            {
                listErrMsgs.Add(string.Format(TalneFen.Properties.strings.MAIN_OutgoingMailProblem, strErrMsg));
                if (fSeriousError)
                {
                    fSuccess = false;
                    return;
                }
            }
            this.POutgoing.P_fLic = this.PLicensePmg.P_AllowOutgoing;
            // Sending only is allowed when the license permits outgoing mail but the service does
            // not take care of outgoing mail itself.
            this.POutgoing.PAllowSendingOnly = !this.POutgoing.P_TakeCareOf && this.POutgoing.P_fLic;

            // SMTP addresses

            if (fSuccess)
            {
                if (this.PSmtpAddresses == null)
                {
                    this.PSmtpAddresses = new CSmtpAddresses(this.PRecipients, this.POutgoing, false);
                }
                else
                {
                    this.PSmtpAddresses.MRefresh(this.PRecipients, false);
                }

                // After each read, every account rebuilds its routing list from the current
                // recipients.
                foreach (CPop3Account pPop3Account in this.PPop3Accounts.PList)
                {
                    pPop3Account.M_MakeRoutingAtomList(this.PRecipients);
                }

                this.PPop3Accounts.MSetLeaveUnroutableOnServerStatus(this.PRecipients);
            }

            // Discard possibly empty list
            if (listErrMsgs.Count == 0)
            {
                // An empty list becomes null, matching the convention used by the constructor.
                listErrMsgs = null;
            }
        }


        /// <summary>
        /// Writes every component back. It returns false if any of the accounts, recipients, rules
        /// or outgoing saves fails, with one line per failure in strErrMsg. A failure does not stop
        /// the later saves, and the remaining saves are not checked.
        /// </summary>
        public bool MSave(out string strErrMsg)
        {
            strErrMsg = string.Empty;
            bool fAllSaveOk = true;

            if (!this.PPop3Accounts.M_Pop3AccountsToFile(this.PRecipients))
            {
                strErrMsg += string.Format("Error message when saving POP3 Accounts: {0}\r\n", this.PPop3Accounts.PSaveCSVErrMsg);
                fAllSaveOk = false;
            }

            if (!this.PRecipients.MToFile())
            {
                strErrMsg += string.Format("Error message when saving Recipients: {0}\r\n", this.PRecipients.PSaveCSVErrMsg);
                fAllSaveOk = false;
            }

            if (!this.PRules.MToXml())
            {
                strErrMsg += string.Format("Error message when saving Content-Checking Rules: {0}\r\n", this.PRules.PSaveErrMsg);
                fAllSaveOk = false;
            }

            if (!this.POutgoing.M_ToFile())
            {
                strErrMsg += string.Format( "Error message when saving Outgoiong mail parameters: {0}\r\n", this.POutgoing.PSaveErrMsg);
                fAllSaveOk = false;
            }

            this.PInternalMailServer.M_ToFile();
            this.PPop3Accounts.M_OptionsToFile();

            this.POptions.PLogging.M_ToFile();
            this.POptions.PSchedule.M_ToFile();
            this.POptions.M_ToFile();

            this.PRules.M_ToFileMailSrvAntiSpam();
            this.PRules.PSpamAssassin.M_ToFile();
            this.PRules.PVirusCheck.M_ToFile();

            // Tells service to reload PPmgConfig
            this.PConfig.ParmsChanged();

            return fAllSaveOk;
        }

        /// <summary>
        /// Sets the current thread's UI culture for English, French or German; any other language
        /// value leaves it unchanged. Only the calling thread is affected.
        /// </summary>
        public static void SetUiLanguage(COptions oOptions, CConfig oConfig)
        {
            switch (oOptions.P_UI_Language)
            {
                case CConfig.LangID.en:
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("en");
                    break;
                case CConfig.LangID.fr:
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("fr");
                    break;
                case CConfig.LangID.de:
                    System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("de");
                    break;
            }
        }
    }
}
