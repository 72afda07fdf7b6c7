/*
 * Loads the gateway's settings from the configuration INI file into typed properties, checks and
 * clamps them, and writes some of them back. COptions reads the Options section itself and owns a
 * CSchedule for the Schedule section and a CLogging for the logging entries of the Options
 * section. Each of the three classes has a private m_FromFile that runs from its constructor and
 * from MRefresh, and an M_ToFile that saves its own part. Every read and write opens a new
 * IniReader on moConfig.ConfigIniFile, so the file is the state the classes share. Reloading
 * replaces in-memory values with what the file holds. Only the constructor that takes a CConfig
 * gives a usable instance.
 */
using System;
using System.IO;
using GenUtilC;
using System.Diagnostics;

namespace TalneFen
{
    /// <summary>
    /// Options that get default values from INI file, but are editable in options dialog
    /// </summary>
    public class COptions
    {
        #region CONSTANTS

        /// <summary>
        /// COptions and CLogging both read and write this section, while CSchedule uses its own
        /// Schedule section.
        /// </summary>
        public const string SECTION_Options = "Options";

        /// <summary>
        /// Splitup RCPT recepients with more than X addresses into multiple messages with this amount of addresses.SMTP idef no more than 1024.
        /// </summary>
        public const int INCMSG_MaxAddresses = 2000;

        private const string BRACKET_Open = "[";
        private const string BRACKET_Close = "]";

        // INI constants: DialUp connection
        private const string INIPARM_RAS_CONNECTION = "DialUp Connection";
        private const string INIPARM_RAS_USERNAME = "DialUp Username";
        private const string INIPARM_RAS_PASSWORD = "DialUp Password";
        private const string INIPARM_USE_RAS = "Use DialUp Connection";
        private const string INIPARM_RAS_RETRIES = "DialUp Retries";
        private const string INIPARM_RasAlwaysHangUp = "Always hang up dial-up connection";

        // INI constants: Debugging
        private const string INIPARM_Debug = "Debug";
        private const string POP3TraceFileRoot = "PmgPOP3Trace{0}.txt";

        private const string INIPARM_POP3Trace = "POP3 Trace";

        private const string INBOUNDSMTPTraceFileRoot = "PmgInboundSmtpTrace{0}.txt";
        private const string INBOUNDSMTPNotifyTraceFile = "PmgSmtpNotifyTrace.txt";

        private const string INIPARM_InboundSMTPTrace = "Inbound SMTP Trace";

        private const string INIPARM_AllowAllSslCipherSuites = "Allow all SSL Cipher Suites";
        private const string INIPARM_AllowAllSslVersions = "Allow all SSL Versions";


        private const string INIPARM_TIMERBIAS_WITHCONNECTION = "Timerbias with connection";
        private const string INIPARM_TIMERBIAS_WITHOUTCONNECTION = "Timerbias without connection";
        private const string INIPARM_TIMEREVENT_STARTPOPTRANSFERT = "Timerevent start POP transfert";
    

        private const string INIPARM_OutgoingTemplatesUpToDate = "Templates up to date";
        private const string INIPARM_TemplateLangID = "Template LangID";

        /// <summary>
        /// Show cipher suite used in session log(?)
        /// </summary>
        public const bool SSLCipher_ShowInSessionLog = false;

        /// <summary>
        /// Preferred language for general info like errormessages
        /// </summary>
        private const string INIPARM_UI_LangID = "UI Language";

        public const string MAILFROM_Application = "Belbedor@MailGate";

        #endregion

        /// <summary>
        /// Option settings for incoming and outgoing messages
        /// </summary>
        public CSchedule PSchedule
        { get; set; }

        /// <summary>
        /// Processing of messages in the gateway
        /// </summary>
        public CLogging PLogging
        { get; set; }

        /// <summary>
        /// These three flags come from the single Debug entry, decoded digit by digit in
        /// m_FromFile. The private setters mean callers can only change them by editing the file
        /// and reloading.
        /// </summary>
        public bool PfDebug { get; private set; }
        public bool PfDebugCrash { get; private set; }
        public bool PfDebugStartupLog { get; private set; }

        /// <summary>
        /// Unlike the debug flags this one can be set at runtime, and PstrPop3TraceFile follows the
        /// change on its next read.
        /// </summary>
        public bool PfPop3Trace { get; set; }
        
        /// <summary>
        /// Builds the trace path under the configuration folder when tracing is on, and returns an
        /// empty string when it is off, so callers can test for an empty string instead of checking
        /// the flag. Reading it with the flag on needs the CConfig constructor, because moConfig is
        /// used here.
        /// </summary>
        public string PstrPop3TraceFile
        {
            get
            {
                if (PfPop3Trace)
                {
                    return Path.Combine(moConfig.PConfigFolder, POP3TraceFileRoot);
                } else
                {
                    return string.Empty;
                }
            }
        }

        public bool PfInboundSmtpTrace { get; set; }

        /// <summary>
        /// Same pattern as the POP3 path: the path is in the configuration folder while bit 1 of
        /// the Inbound SMTP Trace entry is set, and an empty string otherwise.
        /// </summary>
        public string PstrInboundSmtpTraceFile
        {
            get
            {
                if (PfInboundSmtpTrace)
                {
                    return Path.Combine(moConfig.PConfigFolder, INBOUNDSMTPTraceFileRoot);
                }
                else
                {
                    return string.Empty;
                }
            }
        }

        public bool PfInboundSmtpNotifyTrace { get; set; }
        
        /// <summary>
        /// Depends on bit 2 of the same Inbound SMTP Trace entry, so it can be on while the main
        /// inbound trace is off.
        /// </summary>
        public string PstrInBoundSmtpNotifyTraceFile
        {
            get
            {
                if (PfInboundSmtpNotifyTrace)
                {
                    return Path.Combine(moConfig.PConfigFolder, INBOUNDSMTPNotifyTraceFile);
                }
                else
                {
                    return string.Empty;
                }
            }
        }
        
        /// <summary>
        /// A plain public field rather than a property. It is loaded in m_FromFile, and no method
        /// in this class writes it back.
        /// </summary>
        public bool PAllowAllSslCipherSuites;
       
        public bool PAllowAllSslVersions;

        /// <summary>
        /// Persisted only by M_ToFile_OutgoingTemplatesUpToDate. M_ToFile does not save it.
        /// </summary>
        public bool P_OutgoingTemplatesUpToDate { get; set; }

        /// <summary>
        /// This is the only value that COptions.M_ToFile writes. When the entry is missing,
        /// m_FromFile passes English as the default string.
        /// </summary>
        public CConfig.LangID PenumTemplateLangID{get;set;}

        /// <summary>
        /// Backing field, so that m_FromFile can load the language without going through the
        /// setter, which would write the value straight back to the file.
        /// </summary>
        private CConfig.LangID mUI_Language;
        /// <summary>
        /// Unlike the other options, assigning this property saves it to the INI file at once. No
        /// M_ToFile call is needed, and the write happens on every assignment, even with an
        /// unchanged value.
        /// </summary>
        public CConfig.LangID P_UI_Language
        {
            get
            {
                return mUI_Language;
            }

            set
            {
                mUI_Language = value;
                IniReader oIni = new IniReader(moConfig.ConfigIniFile);
                oIni.Write(SECTION_Options, INIPARM_UI_LangID, CConfig.LangIdToString(value));
            }
        }

        /// <summary>
        /// Get prefered UI Language from ini-file
        /// </summary>
        /// <param name="oConfig"></param>
        /// <returns></returns>
        public static CConfig.LangID MGet_UI_Language(CConfig oConfig)
        {
            // Static, so a caller holding only a CConfig can learn the UI language before a full
            // COptions is built and loaded. What an absent entry maps to is decided by
            // CConfig.StringToLangId.
            IniReader oIni = new IniReader(oConfig.ConfigIniFile);
            return CConfig.StringToLangId(oIni.ReadString(SECTION_Options, INIPARM_UI_LangID, string.Empty));
        }

        /// <summary>
        /// The three timer values are read and clamped only when running as a service. Otherwise
        /// they keep their previous values, which is 0 on a new instance.
        /// </summary>
        public int PTimerbiasWithConnection { get; private set; }

        public int PTimerbiasWithoutConnection { get; private set; }

        public int PTimereventStartPopTransfert { get; private set; }

        /// <summary>
        /// Null only on an instance made by the parameterless constructor. The two M_ToFile methods
        /// check for that, but MRefresh and the path getters do not.
        /// </summary>
        private CConfig moConfig;

        /// <summary>
        /// not initialized, but allows serialization with default
        /// </summary>
        public COptions()
        {
            // Leaves moConfig, PSchedule and PLogging null. On such an instance the M_ToFile
            // methods throw, and MRefresh fails on its first step.
            moConfig = null;
            this.PSchedule = null;
            this.PLogging = null;
        }

        public COptions(CConfig oConfig)
        {
            moConfig = oConfig;
            // Each sub-object loads itself in its own constructor. m_FromFile then fills the
            // Options-section values, so after this constructor all three parts reflect the file.
            this.PSchedule = new CSchedule(oConfig);
            this.PLogging = new CLogging(oConfig);
            m_FromFile();
        }

        /// <summary>
        /// refresh all options
        /// </summary>
        public void MRefresh()
        {
            // Reloads this class's own values first and then both sub-objects. Any unsaved edits
            // to loaded properties are replaced by the file contents.
            m_FromFile();
            this.PSchedule.MRefresh();
            this.PLogging.MRefresh();
        }

        private void m_FromFile()
        {
            IniReader oIni = new IniReader(moConfig.ConfigIniFile);

            // ones-digit 1: PfDebug = true
            // tens-digit 1: PfDebugCrash = true
            // tens-digit 2: PfDebugStartupLog = true 
            int iDebug = oIni.ReadInteger(SECTION_Options, INIPARM_Debug, 0);
            // Example: Debug=21 gives 21%10=1, so PfDebug is true. Dividing gives 2, so
            // PfDebugCrash is false and PfDebugStartupLog is true. Digits above the tens digit are
            // ignored.
            this.PfDebug = iDebug%10 == 1;
            iDebug /= 10;
            this.PfDebugCrash = iDebug%10 == 1;
            // Both flags test the same tens digit, so crash debugging and the startup log can
            // never be on together.
            this.PfDebugStartupLog = iDebug%10 == 2;

            this.PAllowAllSslCipherSuites = oIni.ReadCreateBoolean(SECTION_Options, INIPARM_AllowAllSslCipherSuites, false);
            this.PAllowAllSslVersions = oIni.ReadCreateBoolean(SECTION_Options, INIPARM_AllowAllSslVersions, false);

            int iInboundSmtpTrace = oIni.ReadInteger(SECTION_Options, INIPARM_InboundSMTPTrace, 0);
            // The entry is a bit mask: 1 turns on the inbound trace, 2 the notify trace, and 3
            // turns on both.
            this.PfInboundSmtpTrace = (iInboundSmtpTrace & 1) == 1;
            this.PfInboundSmtpNotifyTrace = (iInboundSmtpTrace & 2) == 2;
            this.PfPop3Trace = oIni.ReadBoolean(SECTION_Options, INIPARM_POP3Trace, false);

            this.P_OutgoingTemplatesUpToDate = oIni.ReadBoolean(SECTION_Options, INIPARM_OutgoingTemplatesUpToDate, false);
            // A missing template language falls back to English, while the UI language below
            // passes an empty default and leaves the mapping to StringToLangId.
            this.PenumTemplateLangID = CConfig.StringToLangId(oIni.ReadString(SECTION_Options, INIPARM_TemplateLangID, CConfig.LangIdToString(CConfig.LangID.English)));

            // Assigned to the field rather than to P_UI_Language, because the property setter
            // would rewrite the INI entry during loading.
            this.mUI_Language = CConfig.StringToLangId(oIni.ReadString(SECTION_Options, INIPARM_UI_LangID, string.Empty));

            if (moConfig.PfRunningAsService)
            {
                // Accepted range is 1 to 100. Anything outside it, for example 0 or 250, goes back
                // to the default of 18.
                this.PTimerbiasWithConnection = oIni.ReadCreateInteger(SECTION_Options, INIPARM_TIMERBIAS_WITHCONNECTION, 18);

                if (this.PTimerbiasWithConnection > 100 || this.PTimerbiasWithConnection < 1)
                {
                    this.PTimerbiasWithConnection = 18;
                }

                // Same range check, with a default of 5.
                this.PTimerbiasWithoutConnection = oIni.ReadCreateInteger(SECTION_Options, INIPARM_TIMERBIAS_WITHOUTCONNECTION, 5);

                if (this.PTimerbiasWithoutConnection > 100 || this.PTimerbiasWithoutConnection < 1)
                {
                    this.PTimerbiasWithoutConnection = 5;
                }

                // Raises the lower bound of this value to 2, so a configured 1 ends up as 2.
                if (this.PTimerbiasWithoutConnection < 2)
                {
                    this.PTimerbiasWithoutConnection = 2;
                }

                // Only the upper limit is checked here. Values below 1 are handled after the
                // comparison with PTimerbiasWithoutConnection.
                this.PTimereventStartPopTransfert = oIni.ReadCreateInteger(SECTION_Options, INIPARM_TIMEREVENT_STARTPOPTRANSFERT, 4);

                if (this.PTimereventStartPopTransfert > 100)
                {
                    this.PTimereventStartPopTransfert = 4;
                }

                // Keeps the with-connection bias strictly above the without-connection bias. For
                // example, with=3 and without=5 makes with=6.
                if (this.PTimerbiasWithConnection <= this.PTimerbiasWithoutConnection)
                {
                    this.PTimerbiasWithConnection = this.PTimerbiasWithoutConnection + 1;
                }

                // Clamps the POP start event to the range from 1 to PTimerbiasWithoutConnection.
                // For example, 50 with without=5 becomes 5, and 0 or -5 becomes 1.
                if (this.PTimereventStartPopTransfert > this.PTimerbiasWithoutConnection)
                {
                    this.PTimereventStartPopTransfert = this.PTimerbiasWithoutConnection;
                }
                else
                {
                    if (this.PTimereventStartPopTransfert < 1)
                    {
                        this.PTimereventStartPopTransfert = 1;
                    }
                }
            }
        }

        public bool M_ToFile()
        {
            // Throws on an instance built with the parameterless constructor, because there is no
            // file to write to.
            if (moConfig == null)
            {
                throw new Exception("Options class not initialized. Use other constructor.");
            }

            IniReader oIni = new IniReader(moConfig.ConfigIniFile);

            bool fRet = true;

            // Saves only the template language. Schedule and logging are saved through their own
            // M_ToFile methods, and the UI language through its setter. The result is false if the
            // write reports failure.
            fRet &= oIni.Write(SECTION_Options,
                           INIPARM_TemplateLangID,
                           CConfig.LangIdToString(this.PenumTemplateLangID));
          
           
            return fRet;
        }

        public void M_ToFile_OutgoingTemplatesUpToDate(Boolean fUpToDate)
        {
            if (moConfig == null)
            {
                throw new Exception("Options class not initialized. Use other constructor.");
            }

          

            IniReader oIni = new IniReader(moConfig.ConfigIniFile);

          

           

            bool f;
            // Reads the stored flag first so that the file is written only when the value actually
            // changes. The XOR is true exactly when the stored and new values differ.
            f = oIni.ReadBoolean(SECTION_Options,
                           INIPARM_OutgoingTemplatesUpToDate,
                           false);
            if(f^fUpToDate)
            {
                oIni.Write(SECTION_Options, INIPARM_OutgoingTemplatesUpToDate, fUpToDate);
            }

            // The in-memory value is updated whether or not a write took place.
            this.P_OutgoingTemplatesUpToDate = fUpToDate;
           
         
        }

        /// <summary>
        /// Holds the connection schedule, the retry settings, the session sequence and the
        /// per-priority OutQ send timing, all in the Schedule section. It keeps its own CConfig
        /// reference and loads in its constructor.
        /// </summary>
        public class CSchedule
        {
            #region CONSTANTS

            private const string INISECTION_SCHEDULE = "Schedule";

            private const string INIPARM_CONNECT_EVERY = "Connect every";
            
            private const string INIPARM_CONNECT_BETWEEN = "Connect between";
            
            private const string INIPARM_SendHighPri = "Send High priority messages";
            private const string INIPARM_SendNormalPri = "Send Normal priority messages";
            private const string INIPARM_SendLowPri = "Send Low priority messages";

            private const string INIPARM_MAXRETRIES = "Retries after connection error";

            private const string INIPARM_RETRYDELAY = "Retry after";

            private const string INIPARM_Sequence = "Sequence of operations";

            private const string INIPARM_StayInOutQ = "Stay in OutQ";

            private const string INIPARM_FreezeBigOg = "Send big outgoing msgs";

            #endregion

            /// <summary>
            /// How OutQ is handled in Send-Process
            /// </summary>
            public enum SendOutQ
            {
                /// <summary>
                /// The numeric values 0, 1 and 2 are what GetTimingParms parses and M_ToFile writes
                /// as the first part of each priority entry.
                /// </summary>
                WhenConnected = 0,

                /// <summary>
                /// Collect for X amount of time to create less connects
                /// </summary>
                CollectFor = 1,

                Immediately = 2,
                /// <summary>
                /// Each alias is the same constant as its primary name, so a stored value reads
                /// back under either name. A switch can list only one of the two names.
                /// </summary>
                Never = WhenConnected, FreezeInQ = CollectFor, WithinDelay = CollectFor, Immediate = Immediately
            }
            public enum SessionSequence
            {
                /// <summary>
                /// Send before pulling
                /// </summary>
                [Obsolete()]
                OutgoingFirst = 0,
                /// <summary>
                /// Pull before sending
                /// </summary>
                [Obsolete()]
                IncomingFirst = 1,
                /// <summary>
                /// pull and send in one session only. An alternating sequence with days allowed, only one of the two with another interval, etc - let the user sort it out
                /// </summary>
                Both = 2,
                /// <summary>
                /// OutQ and pull are handled independent from each other
                /// </summary>
                OutQIndependent = 3,
                /// <summary>
                /// Alias with the same value 3, so it is saved and loaded as OutQIndependent.
                /// </summary>
                IndependantServicesOnly = OutQIndependent
            }

            private CConfig moConfig;

            /// <summary>
            /// Loads the Schedule section immediately, so a new instance already reflects the file.
            /// </summary>
            public CSchedule(CConfig oConfig)
            {
                moConfig = oConfig;
                MRefresh();
            }

            public void MRefresh()
            {
                m_FromFile();
            }

          

            /// <summary>
            /// connection interval on/off
            /// </summary>
            public bool PfConnectEvery
            { get; set; }

            /// <summary>
            /// connect interval, if PfConnectEvery is switched on
            /// </summary>
            public TimeSpan PtimConnectEvery
            { get; set; }

            /// <summary>
            /// m_FromFile always resets this to false, so any value set by a caller lasts only
            /// until the next reload.
            /// </summary>
            public bool PfConnectAt
            { get; set; }
            
            /// <summary>
            /// Send and pull is only allowed in span [BetweenTimLow, BetweenTimHigh]
            /// </summary>
            public bool P_fBetweenPeriod { get; set; }
            /// <summary>
            /// A send and pull connect is allowed if time now is later than this time (but be in block with high time
            /// </summary>
            public DateTime P_timBetweenLow { get; set; }
            /// <summary>
            /// A send and pull connect is allowed if time now is earlier than this time (but be in block with low time
            /// </summary>
            public DateTime P_timBetweenHigh { get; set; }

            public DateTime P_timConnectAt = DateTime.MinValue;

            /// <summary>
            /// m_FromFile forces this to 0 when the retry delay is missing or out of range, even if
            /// a retry count is configured.
            /// </summary>
            public int P_MaxRetries { get; set; }

            public TimeSpan P_timRetryDelay { get; set; }

            /// <summary>
            /// First pull or first send each morning
            /// </summary>
            public SessionSequence P_enumSequence
            {
                get;
                set;
            }

            /// <summary>
            /// When does Send-Process dump messages from OutQ to Outbasket, If session open
            /// </summary>
            public SendOutQ P_enumSendHighPriOption
            {
                get;
                set;
            }
            /// <summary>
            /// When does Send-Process dump messages from OutQ to Outbasket, If session open
            /// </summary>
            public SendOutQ P_enumSendNormalPriOption
            {
                get;
                set;
            }
            /// <summary>
            /// When does Send-Process dump messages from OutQ to Outbasket, If session open
            /// </summary>
            public SendOutQ P_enumSendLowPriOption
            {
                get;
                set;
            }

            public TimeSpan P_timDelayHighPri { get; set; }
            public TimeSpan P_timDelayNormalPri { get; set; }
            public TimeSpan P_timDelayLowPri { get; set; }

            // Default delay for collecting messages in the OutQ
            public TimeSpan OUTQ_TIMDELAY_Default = new TimeSpan(0, 30, 0);

            /// <summary>
            /// Parses comma-separated entries of the Schedule section. Each part falls back to a
            /// default when it is missing or does not parse, and combinations that cannot hold,
            /// such as a low time not below the high time or an out-of-range retry delay, are
            /// switched off or reset.
            /// </summary>
            private void m_FromFile()
            {
                IniReader oIni = new IniReader(moConfig.ConfigIniFile);

                String strParm;
                string[] aParms;
                TimeSpan ts;
                
                //=================== Connect every (Time unit or none)==========
                strParm = oIni.ReadString(INISECTION_SCHEDULE, INIPARM_CONNECT_EVERY, string.Empty);

                // Ten minutes is used whenever the interval is missing or does not parse.
                TimeSpan timConnectEveryDft = new TimeSpan(0, 10, 0);

                if (string.IsNullOrEmpty(strParm))
                {
                    this.PfConnectEvery = false;
                    this.PtimConnectEvery = timConnectEveryDft;
                }
                else
                {
                    // RemoveEmptyEntries drops empty parts. For a value made only of commas the
                    // array is empty, and PfConnectEvery keeps whatever it held before.
                    aParms = strParm.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                    if (aParms.Length > 0)
                    {
                        // The flag is on only when the trimmed first part is exactly "1". For
                        // example, "1,00:15:00" turns it on with a 15-minute interval.
                        this.PfConnectEvery = string.Equals(aParms[0].Trim(), (1).ToString());
                    }
                    this.PtimConnectEvery = timConnectEveryDft;
                    if (aParms.Length > 1)
                    {
                        // The interval part is parsed as given, without trimming. If it does not
                        // parse, the 10-minute default set just above stays.
                        if (TimeSpan.TryParse(aParms[1], out ts))
                        {
                            this.PtimConnectEvery = ts;
                        }
                    }
                }

                // connect between [False, 8:00, 20:00]
                strParm = oIni.ReadString(INISECTION_SCHEDULE, INIPARM_CONNECT_BETWEEN, string.Empty);
                // An empty or missing entry gives an empty array, so the MaxValue sentinels set on
                // the next line remain and the check below disables the period.
                aParms = strParm.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                // DateTime.MaxValue marks a time that was not loaded. It is replaced below, so it
                // never reaches callers.
                this.P_fBetweenPeriod = false; this.P_timBetweenLow = DateTime.MaxValue; this.P_timBetweenHigh = DateTime.MaxValue; DateTime tim;
                if (aParms != null && aParms.Length > 0)
                {
                    this.P_fBetweenPeriod = CConfig.StringToBool(aParms[0]);
                    // A time-only string such as "8:00" parses to that time on the current date.
                    // Only the time of day matters, because M_ToFile saves just TimeOfDay.
                    if (aParms.Length > 1 && DateTime.TryParse(aParms[1], out tim))
                    {
                        this.P_timBetweenLow = tim;
                    }
                    if (aParms.Length > 2 && DateTime.TryParse(aParms[2], out tim))
                    {
                        this.P_timBetweenHigh = tim;
                    }
                }
                // If either bound is missing or does not parse, the whole period is dropped. The
                // flag is turned off and both bounds become MinValue.
                if (this.P_timBetweenLow == DateTime.MaxValue || this.P_timBetweenHigh == DateTime.MaxValue) // structure did not load correctly, either nonexistant or in a wrong format
                {
                    this.P_fBetweenPeriod = false;
                    this.P_timBetweenLow = DateTime.MinValue;
                    this.P_timBetweenHigh = DateTime.MinValue;
                }
                if (this.P_fBetweenPeriod)
                {
                    // A window that does not move forward is switched off. For example, 20:00 to
                    // 8:00, or the MinValue pair saved as 00:00 and 00:00, disables the period.
                    if (this.P_timBetweenLow >= this.P_timBetweenHigh)
                    {
                        this.P_fBetweenPeriod = false;
                    }
                }

                //==================== Connect at (Time of the day)==========
                // Outdated allthrough version 2.0 (historic constant). Left in as a stub for source code compatibility

              

                this.PfConnectAt = false;

                // Retries
                P_MaxRetries = oIni.ReadInteger(INISECTION_SCHEDULE, INIPARM_MAXRETRIES, 0);

                strParm = oIni.ReadString(INISECTION_SCHEDULE, INIPARM_RETRYDELAY, string.Empty);
                // TimeSpan.MaxValue marks a delay that is missing or does not parse, so the single
                // range check below also handles that case.
                this.P_timRetryDelay = TimeSpan.MaxValue;
                if (!string.IsNullOrEmpty(strParm))
                {
                    TimeSpan tsTemp;
                    if (TimeSpan.TryParse(strParm, out tsTemp))
                    {
                        this.P_timRetryDelay = tsTemp;
                    }
                }
                // The valid delay range is 1 minute to 23 hours. For example, "00:00:30" is below
                // it, so retries become 0 and the delay becomes 5 minutes.
                if (P_timRetryDelay == TimeSpan.MaxValue || P_timRetryDelay < new TimeSpan(0, 1, 0) || P_timRetryDelay > new TimeSpan(23, 0, 0))
                {
                    P_MaxRetries = 0;
                    P_timRetryDelay = new TimeSpan(0, 5, 0);
                }

                // Send settings by priority families
                SendOutQ enumSendPri;
                TimeSpan timDelayPri;
                // OUTQ_TIMDELAY_Default (30 minutes) is the fallback delay for each priority.
                // Because it is an instance field with an initializer, it already holds that value
                // when the constructor calls MRefresh.
                COptions.CSchedule.GetTimingParms(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendHighPri, string.Empty), out enumSendPri, out timDelayPri, this.OUTQ_TIMDELAY_Default);
                this.P_enumSendHighPriOption = enumSendPri;
                this.P_timDelayHighPri = timDelayPri;
                COptions.CSchedule.GetTimingParms(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendNormalPri, string.Empty), out enumSendPri, out timDelayPri, this.OUTQ_TIMDELAY_Default);
                this.P_enumSendNormalPriOption = enumSendPri;
                this.P_timDelayNormalPri = timDelayPri;
                COptions.CSchedule.GetTimingParms(oIni.ReadString(INISECTION_SCHEDULE, INIPARM_SendLowPri, string.Empty), out enumSendPri, out timDelayPri, this.OUTQ_TIMDELAY_Default);
                this.P_enumSendLowPriOption = enumSendPri;
                this.P_timDelayLowPri = timDelayPri;

                // obsolete sequences are mapped to "Both", unknown values to "OutQIndependent"
                this.P_enumSequence = (SessionSequence)oIni.ReadInteger(INISECTION_SCHEDULE, INIPARM_Sequence, 3);
                // A missing entry reads as 3, so by default OutQ and pulling run independently.
                switch (this.P_enumSequence)
                {
                    case SessionSequence.OutgoingFirst:
                    case SessionSequence.IncomingFirst:
                        this.P_enumSequence = SessionSequence.Both;
                        break;
                    case SessionSequence.Both:
                    case SessionSequence.OutQIndependent:
                        break;
                    default:
                        this.P_enumSequence = SessionSequence.OutQIndependent;
                        break;
                }

                return;
            }

            /// <summary>
            /// Turns a "mode,delay" string into a SendOutQ value and a delay. Each output starts at
            /// its default, CollectFor and defaultTS, and is replaced only by parts that parse and
            /// are valid.
            /// </summary>
            private static void GetTimingParms(String strParm, out SendOutQ enumSendPri, out TimeSpan timDelayPri, TimeSpan defaultTS)
            {
                enumSendPri = SendOutQ.CollectFor;
                timDelayPri = defaultTS;

                // Nothing is taken from the string unless it has at least two non-empty parts and
                // the first is an integer. For example, "2,00:05:00" gives Immediately with 5
                // minutes, while "2" alone or "x,00:05:00" gives CollectFor with the default
                // delay.
                string[] arrParm = strParm.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                int i;
                if (arrParm!=null && arrParm.Length>1 && int.TryParse(arrParm[0], out i)) 
                {
                    enumSendPri = (SendOutQ)i;
                    // Casting an int to an enum accepts any number, so codes other than 0, 1 and
                    // 2, such as 7, are mapped back to CollectFor.
                    switch (enumSendPri)
                    {
                        case SendOutQ.WhenConnected:
                        case SendOutQ.CollectFor:
                        case SendOutQ.Immediately:
                            break;
                        default:
                            enumSendPri = SendOutQ.CollectFor;
                            break;
                    }
                    TimeSpan tim;
                    // A mode with a delay that does not parse, such as "0,abc", keeps the parsed
                    // mode and the default delay.
                    if (arrParm.Length > 1 && TimeSpan.TryParse(arrParm[1],out tim))
                    {
                        timDelayPri = tim;
                    }
                }
            }

            /// <summary>
            /// Save schedule settings
            /// </summary>
            public bool M_ToFile()
            {
                // Writes every loaded schedule value except PfConnectAt. Each write is ANDed into
                // the result, so one failed write makes it false, and the later writes still run.
                IniReader oIni = new IniReader(moConfig.ConfigIniFile);

                bool fRet = true;

                fRet &= oIni.Write(INISECTION_SCHEDULE,
                               COptions.CSchedule.INIPARM_Sequence,
                               (int)this.P_enumSequence);

                // On reload the flag counts as on only when the first part equals "1", so this
                // string has to round-trip through that test.
                string strParm = CConfig.BoolToString(this.PfConnectEvery) + ',' + CConfig.TimeSpanToString(this.PtimConnectEvery);
                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_CONNECT_EVERY, strParm );

                // Only the time of day of each bound is saved. On reload each time gets the
                // current date again.
                strParm = CConfig.BoolToString(this.P_fBetweenPeriod) + ',' + CConfig.TimeSpanToString(this.P_timBetweenLow.TimeOfDay) + ',' + CConfig.TimeSpanToString(this.P_timBetweenHigh.TimeOfDay);
                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_CONNECT_BETWEEN, strParm);

                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_MAXRETRIES, this.P_MaxRetries);
                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_RETRYDELAY, CConfig.TimeSpanToString(this.P_timRetryDelay));

                // Each priority is saved as "mode,delay", the same form that GetTimingParms
                // parses.
                int iSendPri = (int)this.P_enumSendHighPriOption;
                strParm = iSendPri.ToString() + ',' + CConfig.TimeSpanToString(this.P_timDelayHighPri);
                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_SendHighPri, strParm);

                iSendPri = (int)this.P_enumSendNormalPriOption;
                strParm = iSendPri.ToString() + ',' + CConfig.TimeSpanToString(this.P_timDelayNormalPri);
                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_SendNormalPri, strParm);

                strParm = ((int)this.P_enumSendLowPriOption).ToString() + ',' + CConfig.TimeSpanToString(this.P_timDelayLowPri);
                fRet &= oIni.Write(INISECTION_SCHEDULE, INIPARM_SendLowPri, strParm);

                return fRet;
            }

            /// <summary>
            /// Sets send timing defaults in memory only, based on the current P_enumSequence. In
            /// independent mode every priority is sent immediately with a 5-minute delay. Otherwise
            /// high priority is immediate, normal is collected for 30 minutes and low waits for a
            /// connection, with 3 hours. M_ToFile must be called to keep the result.
            /// </summary>
            public void M_SendOutSetDefaults()
            {
                //Sequence Outq independent is called "Independent"
                if (this.P_enumSequence == SessionSequence.OutQIndependent)
                {
                    this.P_enumSendHighPriOption = SendOutQ.Immediately;
                    this.P_timDelayHighPri = new TimeSpan(0, 5, 0);
                    this.P_enumSendNormalPriOption = SendOutQ.Immediately;
                    this.P_timDelayNormalPri = new TimeSpan(0, 5, 0);
                    this.P_enumSendLowPriOption = SendOutQ.Immediately;
                    this.P_timDelayLowPri = new TimeSpan(0, 5, 0);
                }
                else
                {
                    this.P_enumSendHighPriOption = SendOutQ.Immediately;
                    this.P_timDelayHighPri = new TimeSpan(0, 5, 0);
                    this.P_enumSendNormalPriOption = SendOutQ.CollectFor;
                    this.P_timDelayNormalPri = new TimeSpan(0, 30, 0);
                    this.P_enumSendLowPriOption = SendOutQ.WhenConnected;
                    this.P_timDelayLowPri = new TimeSpan(3, 0, 0);
                }
            }
        }

        /// <summary>
        /// Holds event-log flags, message-log column flags, the log period and the settings for
        /// sending log messages. It reads and writes the Options section through its own CConfig
        /// reference.
        /// </summary>
        public class CLogging
        {
            public const string SUBFOLDER_Log = "Log";

            /// <summary>
            /// m_FromFile maps any stored value other than 0 or 1 to Monthly.
            /// </summary>
            public enum LogPeriod
            {
                Daily = 0,
                Monthly = 1
            }

            public enum LogType
            {
                Incoming = 10,
                Outgoing = 11,
                Connect = 12,
                InboundLog = Incoming, OutLog = Outgoing, Out = Outgoing, CnxLog = Connect, Session = Connect
            }

            /// <summary>
            /// Columns of the incoming and outgoing message logs: indexes IDXLOG_* into PLogIncoming and PLogOutgoing.
            /// </summary>
            public enum LogInboundCol { From = IDXLOG_From, Orig = IDXLOG_To, Subject = IDXLOG_Subject, OrigIP = IDXLOG_OrigIP }
            /// <summary>
            /// Stops at index 3 because PLogOutgoing holds four flags. Only the incoming log has
            /// the IP column at index 4.
            /// </summary>
            public enum LogOutgoingCol { From = IDXLOG_From, To = IDXLOG_To, Subject = IDXLOG_Subject }

            public const int IDXLOG_DoIt = 0;
            public const int IDXLOG_From = 1;
            public const int IDXLOG_To = 2;
            public const int IDXLOG_Subject = 3;
            public const int IDXLOG_OrigIP = 4;

            #region CONSTANTS

            private const string INIPARM_EVENTREPORTING = "Windows Eventlog";
            
            private const string INIPARM_LOG_PERIOD = "Message log period";

            private const string INIPARM_LOG_OUTGOING = "Outgoing message log";

            private const string INIPARM_LOG_INCOMING = "Incoming message log";

            private const string INIPARM_LOG_CONNECTION = "Connection log";

            private const string INIPARM_LOG_OnlyIfError = "Send Logmessage only if error";

            private const string INIPARM_ERRTHRESHOLD_Pop3Connect = "ErrorThreshold_Pop3_Connection";

            private const string INIPARM_LOG_SendToRemote = "Send Logmessage to Remote";
            private const string INIPARM_LOG_FromAddr = "Logmessage From Address";

            private const string INIPARM_SessionLogToDisk = "LogMsg to disk";

            #endregion

            private CConfig moConfig;

            /// <summary>
            /// Loads immediately, so the flag arrays exist and are filled once construction
            /// returns.
            /// </summary>
            public CLogging(CConfig oConfig)
            {
                moConfig = oConfig;
                MRefresh();
            }

            public void MRefresh()
            {
                m_FromFile();
            }


            #region Event Viewer Properties
            /// <summary>
            /// Loaded from one three-character entry, one character per flag in this order.
            /// </summary>
            public bool PfEventlogStartConn
            { get; set; }
            public bool PfEventlogEndConnOK
            { get; set; }
            public bool PfEventlogEndConnErr
            { get; set; }
            #endregion

            /// <summary>
            /// Log in folder Day or Month
            /// </summary>
            public LogPeriod PLogPeriod
            {
                get;
                set;
            }

            /// <summary>
            /// The log message can be sent to an external addrss as well. Set from options.
            /// </summary>
            public string PSendLogMsgXtern
            {
                get;
                set;
            }

            public bool PSendLogMsgOnlyIfError
            {
                get;
                set;
            }

            /// <summary>
            /// Read with a default of 1 when the entry is absent. No range is enforced.
            /// </summary>
            public int PintConnectErrorThreshold
            {
                get;
                set;
            }

            public string PstrSendLogMsgFromAddr
            {
                get;
                set;
            }

            public bool PSessionLogToDisk
            { get; set; }



            /// <summary>
            /// 5 flags:
            /// 0: copy to message io:doit
            /// 1: X-from
            /// 2: X-to
            /// 3: Subject
            /// 4: IP Address
            /// </summary>
            public bool[] PLogIncoming
            { get; set; }

            /// <summary>
            /// Four flags, indexed by IDXLOG_DoIt through IDXLOG_Subject. It has no IP column.
            /// </summary>
            public bool[] PLogOutgoing
            { get; set; }


            public bool PLogSession
            { get; set; }


          

            /// <summary>
            /// Each flag string is read one character per flag. Short values are padded with '0',
            /// so missing positions count as off.
            /// </summary>
            private void m_FromFile()
            {
                IniReader oIni = new IniReader(moConfig.ConfigIniFile);

                string strParm = oIni.ReadString(SECTION_Options, INIPARM_EVENTREPORTING, "000");
                // For example, a stored "1" becomes "100", which turns on the start-connection
                // entry only. Extra characters beyond three are ignored.
                strParm = strParm.PadRight(3, '0');
                this.PfEventlogStartConn = CConfig.StringToBool(strParm[0].ToString());
                this.PfEventlogEndConnOK = CConfig.StringToBool(strParm[1].ToString());
                this.PfEventlogEndConnErr = CConfig.StringToBool(strParm[2].ToString());

                // The default is Monthly, and the switch below also sends unknown numbers, for
                // example 5, to Monthly.
                this.PLogPeriod = (LogPeriod)oIni.ReadInteger(SECTION_Options, INIPARM_LOG_PERIOD, (int)LogPeriod.Monthly);
                switch (this.PLogPeriod)
                {
                    case LogPeriod.Daily:
                    case LogPeriod.Monthly:
                        break;

                    default:
                        this.PLogPeriod = LogPeriod.Monthly; 
                        break;
                }



                // The array is created only on the first load. A refresh reuses it, so references
                // held by callers see the new values, and its current length decides how many
                // characters are read.
                if (PLogIncoming == null)
                {
                    PLogIncoming = new bool[5];
                }
                strParm = oIni.ReadString(SECTION_Options, INIPARM_LOG_INCOMING, "00000");
                // For example, "101" becomes "10100", so From and Subject are logged and the other
                // columns are not.
                strParm = strParm.PadRight(PLogIncoming.Length, '0');
                for (int i = 0; i < PLogIncoming.Length; i++)
                {
                    PLogIncoming[i] = CConfig.StringToBool(strParm[i].ToString()); // if parameter too short, do not log that event
                }
                // Same scheme as the incoming flags, with four positions.
                if (PLogOutgoing == null)
                {
                    PLogOutgoing = new bool[4];
                }
                strParm = oIni.ReadString(SECTION_Options, INIPARM_LOG_OUTGOING, "0000");
                strParm = strParm.PadRight(PLogOutgoing.Length, '0');
                for (int i = 0; i < PLogOutgoing.Length; i++)
                {
                    PLogOutgoing[i] = CConfig.StringToBool(strParm[i].ToString()); // if parameter too short, do not log that event
                }

                this.PLogSession = oIni.ReadBoolean(SECTION_Options,
                                INIPARM_LOG_CONNECTION,
                                false);
               
                // An empty string comes back when the entry is absent.
                this.PSendLogMsgXtern = oIni.ReadString(SECTION_Options, INIPARM_LOG_SendToRemote, string.Empty);
                this.PSendLogMsgOnlyIfError = oIni.ReadBoolean(SECTION_Options,
                                INIPARM_LOG_OnlyIfError,
                                false);
                this.PintConnectErrorThreshold = oIni.ReadInteger(SECTION_Options,
                                INIPARM_ERRTHRESHOLD_Pop3Connect,
                                1);


                this.PstrSendLogMsgFromAddr = oIni.ReadString(SECTION_Options, INIPARM_LOG_FromAddr, string.Empty);
                this.PSessionLogToDisk = oIni.ReadBoolean(SECTION_Options, INIPARM_SessionLogToDisk, false);
            }

            /// <summary>
            /// Save Logging configuration
            /// </summary>
            /// <returns></returns>
            public bool M_ToFile()
            {
                // Writes back every loaded logging value. A failed write makes the result false
                // without stopping the writes that follow.
                IniReader oIni = new IniReader(moConfig.ConfigIniFile);

                bool fRet = true;

                // The three event flags are joined into one string in the order m_FromFile reads
                // them.
                fRet &= oIni.Write(SECTION_Options, INIPARM_EVENTREPORTING, CConfig.BoolToString(this.PfEventlogStartConn) + CConfig.BoolToString(this.PfEventlogEndConnOK) + CConfig.BoolToString(this.PfEventlogEndConnErr));

                fRet &= oIni.Write(SECTION_Options,
                                INIPARM_LOG_PERIOD,
                                (int)this.PLogPeriod);
                
                string strParm = string.Empty;
                // The flags are concatenated in array order. Because m_FromFile takes one
                // character per flag, the round trip holds only while each BoolToString result is
                // a single character.
                for (int i = 0; i < PLogIncoming.Length; i++)
                {
                    strParm += CConfig.BoolToString(PLogIncoming[i]);
                }
                fRet &= oIni.Write(SECTION_Options, INIPARM_LOG_INCOMING, strParm);

                strParm = string.Empty;
                for (int i = 0; i < PLogOutgoing.Length; i++)
                {
                    strParm += CConfig.BoolToString(PLogOutgoing[i]);
                }
                fRet &= oIni.Write(SECTION_Options, INIPARM_LOG_OUTGOING, strParm);
                
                fRet &= oIni.Write(SECTION_Options,
                               INIPARM_LOG_CONNECTION,
                               this.PLogSession);
                
                fRet &= oIni.Write(SECTION_Options,
                               INIPARM_LOG_SendToRemote,
                               this.PSendLogMsgXtern);
                fRet &= oIni.Write(SECTION_Options,
                               INIPARM_LOG_OnlyIfError,
                               this.PSendLogMsgOnlyIfError);
                fRet &= oIni.Write(SECTION_Options,
                               INIPARM_ERRTHRESHOLD_Pop3Connect,
                               this.PintConnectErrorThreshold);
                
                fRet &= oIni.Write(SECTION_Options,
                               INIPARM_LOG_FromAddr,
                               this.PstrSendLogMsgFromAddr);
                fRet &= oIni.Write(SECTION_Options,
                               INIPARM_SessionLogToDisk,
                               this.PSessionLogToDisk);
                
                return fRet;
            }

            /// <summary>
            /// Works out the sender address for log messages from PstrSendLogMsgFromAddr, adding a
            /// display name where needed.
            /// </summary>
            public string PLogMsgFromAddr
            {
                get
                {
                    // With no address configured, the application's own sender address is used. An
                    // address without a display name gets "BELBEDOR.MailGate" as its name. An
                    // address that does not parse returns just that name, not an address.
                    if (string.IsNullOrEmpty(this.PstrSendLogMsgFromAddr))
                    {
                        return MAILFROM_Application;
                    }
                    else
                    {
                        string strMailBox;
                        string strPhrase;

                        // The stored value is copied first because the parser takes its argument
                        // by ref, which keeps the parse from altering PstrSendLogMsgFromAddr.
                        string strTemp = this.PstrSendLogMsgFromAddr;

                        if (CInetMail.ParseRFC822Address(ref strTemp, out strMailBox, out strPhrase))
                        {
                            if (string.IsNullOrEmpty(strPhrase))
                            {
                                return CInetMail.MakeRfc822Address(strMailBox, "BELBEDOR.MailGate");
                            }
                            else
                            {
                                // An address that already carries a display name is returned
                                // exactly as configured, not rebuilt from its parsed parts.
                                return this.PstrSendLogMsgFromAddr;
                            }
                        }
                        else
                        {
                            return "BELBEDOR.MailGate";
                        }
                    }
                }
            }
        }
    }
}
