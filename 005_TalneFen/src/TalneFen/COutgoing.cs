using System;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics;

using GenUtilC;

namespace TalneFen
{
    /// <summary>
    /// Gerneral Outgoing SMTP mail settings.
    /// </summary>
    public class COutgoing
    {
        public enum SortOutgoingOption
        {
            KeepOrder,
            BySize,
            ByPriorityThenSize,
            ByPriorityKeepOrder,
            ByFileKey = KeepOrder,
        }

        public enum DSN
        {
            Never = 0,
            Success = 1,
            Failure = 2,
            /// <summary>
            /// Flag values, combinable by bitwise or; Delay is only meaningful together with
            /// Success or Failure.
            /// </summary>
            Delay = 4,
            //      This setting allows specification of conditions under which a
            //      delayed notification is desired.  Note that Delay themes that
            //      Specify *no other condition* (in other words, "NOTIFY=DELAY")
            //      has no meaning.  As such, the only valid uses of this are
            //      SUCCESS,DELAY and FAILURE,DELAY.
        }

        public const int MAXMSGSIZE_Default = 0;
        public const int MAXMSGSIZE_Forbidden = -1;
        public const string UNIQUETAG_DEFAULT = "__";

        public const int DEFAULTPORT_SMTP = 25;         // TCP/IP Standard
        public const int DEFAULTPORT_SMTP_SSL = 465;    // SMTP over SSL (The original SSL/TLS port. Superseded by STARTSSL).
        public const int TCPPORT_AlternativeToListenOn = 2500;

        /// <summary>
        /// Default upper limit for messages accepted via IClient (or UNIX pipe).
        /// 20 MB
        /// </summary>
        public const int DEFAULT_ManualMsgSizeLimit_bytes = 20480000;

        const string OUTGOINGSMTP_SubDir = "Outgoing";
        const string INIFILEROOT_OutMessageQueue = "Pmg_OutQ.ini";
        public const string XMLFILEROOT_OutMessageQueue = "Pmg_OutQ";

        const string INIPARM_IspMaxSize = "Maximum message size announced by ISP ESMTP server";
        const string INIPARM_ManualMaxSize = "Manual Maximum message size setting";

        const string SECTION_Outgoing = "Outgoing mail";
        const string INIPARM_FreeSpaceMini_Mb = "Check free disk space Mb";
        const string INIPARM_ListenOnPort = "Listen for outgoing mail on port";
        const string INIPARM_Unique_ADDRESS_TAG_InSenderDomainOnly = "MakeUniqueAddressTag_CheckInSenderDomainOnly";
        const string INIPARM_TakeCareOf = "Take care of outgoing mail";
        const string INIPARM_MaxTasks = "Max Send tasks";
        const string INIPARM_ISP_IPNAME = "ISP Mailserver IP Name";
        const string INIPARM_ISP_IPNAME2 = "ISP Mailserver IP Name alt";
        const string INIPARM_ISP_SOCKET = "ISP Mailserver SocketNumber";
        const string INIPARM_ISP_SSL = "Use SSL";
        const string INIPARM_ISP_SSL2 = "Use SSL alt";
        const string INIPARM_NOTIFICATION = "Send submission notification";
        const string INIPARM_MaxQueueLen = "Maximum queue length";
        const string INIPARM_MaxMsgPerSmtpConn = "Maximum messages per SMTP connection";
        const string INIPARM_MaxTime2KeepSmtpConn = "Max time 2 keep SMTP Connection (min)";
        const string INIPARM_TempErrFreeze = "Freeze in case of temporary error (min)";
        const string INIPARM_Treat4xxAsTransientErr = "Treat 4xx as transient error";
        const string INIPARM_SortBeforeSend = "Sort before sending";
        const string INIPARM_HeaderPriority = "Delivery priority header";
        const string INIPARM_HeaderValHighPri = "High priority delivery value";
        const string INIPARM_HeaderValLowPri = "Low priority delivery value";
        const string INIPARM_NotSentNotification = "Notify sender if message not sent (lo-norm-hi)";
        const string INIPARM_NotSentReturnAfter = "Remove message from queue after (hrs)";
        const string INIPARM_RelayFromAnyIP = "Relay from any IP address";
        const string INIPARM_AcceptFromIP = "Accept to relay from IP address";
        const string INIPARM_ListenOnIpAddress = "Listen on IP address";
        const string INIPARM_Helo = "Helo";
        const string INIPARM_DoLogin = "Log into SMTP Relay server";
        const string INIPARM_Username = "Username";
        const string INIPARM_Password = "Password";
        const string INIPARM_DoLogin2 = "Log into SMTP Relay server alt";
        const string INIPARM_Username2 = "Username alt";
        const string INIPARM_Password2 = "Password alt";
        const string INIPARM_SwitchToAltForRecips = "Swich to alt for Recips";
        const string INIPARM_UseCramMd5IfAvail = "Use CRAM-MD5 if available";
        const string INIPARM_DoIndividualLogin = "Login with sender credentials";
        const string INIPARM_UNIQUE_ADDRESS_TAG = "Make unique address tag";
        const string INIPARM_RewriteRealNames = "Rewrite real names";
        const string INIPARM_EnableChunking = "Enable chunking";
        const string INIPARM_Archive = "Archive";
        const string TAG_ArchiveToSmtpRelay = "X";
        const string INIPARM_AddDisclaimer = "Add Disclaimer"; // NOT USED: Is not used. Disclaimer setting per recipient.
        const string INIPARM_AllowIdentifiedOnly = "Allow only known SMTP sender address";
        const string INIPARM_Warn4NotIdentified = "Send warning for unknown SMTP sender address";
        const string INIPARM_SmtpCliDSNDefault = "Default DSN Options";
        const string INIPARM_SilentdropSubjectPrefix = "Silent drop subject_prefix";
        const string INIPARM_DontUseEmtpyMailFrom4Notifications = "Dont use empty MAIL FROM for notifications";
        const string INIPARM_AvoidEmptyReturnPath = "Avoid emtpy MAIL FROM";
        const string INIPARM_OofPrefix = "OOF_Reply Prefix";
        const string INIPARM_OofMakeAnonymous = "OOF_Reply make anonymous";
        const string INIPARM_NeverFreezeFrom = "Never freeze From";
        const string INIPARM_NeverFreezeTo = "Never freeze To";

        const string INIPARM_TimeoutAtTransferComplete = "Timeout at transfer complete state (sec)";

        const string INIPARM_SessionLog4AllSmtpErrors = "Session log for all SMTP errors";

        public const bool P_fUseEsmtp = true; // (Only) supposed to Esmtp today...

        const int MANUALSIZELIMIT_Automatic = -1;

        const string XMLFILE_RemoveList = "PmgDelFromQ.xml";

        public const string TAG_SMTPLOGIN = "LOGIN@SMTP";

        const string USE_DNS_Query = "query dns";

        public const int OUTGOING_MIN_SizeLimit_kB = 100;
        public const int OUTGOING_MAX_SizeLimit_kB = 1000 * 1000; // 1 GB

        // PRIVATE instance PROPERTIES

        CConfig moConfig;
        CInternalMailServer moIntMailServer;
        CRecipients moRecipients;

        string mstrAcceptFromIP = string.Empty;

        bool mfAllowSendingOnly; // default false

        string mstrSaveErrMsg = string.Empty; // moMsg.FileWrite and M_ToFIle may return message, which is picked up very very later by P_SaveErrMsg - because we do not want to be stubborn about the error there and then...

        string mstrStoreInDir;
        string mstrOutQFile; // Ini file name with path which contains the queue. Obsolete as from version 2.96. Serves only for upgrade to later version than 2.95...
        string mstrOutQFileXML;

        int mintIspSizeLimit;

        bool mfTakeCareOf;

        // Constructor

        /// <summary>
        /// We do not pass on a FileLogger as we do not want to have message processing of this class intermingle with sessions.
        /// </summary>
        /// <param name="oConfig"></param>
        public COutgoing(CConfig oConfig, CInternalMailServer oInternalMailServer, CRecipients oRecipients, bool fCloseSmtpRelaysFile, out string strMsg, out bool fFatalError)
        {
            fFatalError = false;
            strMsg = string.Empty;

            moConfig = oConfig;
            moIntMailServer = oInternalMailServer;
            moRecipients = oRecipients;

            IniReader oIniR = new IniReader(moConfig.ConfigIniFile);
            string strDir = oIniR.ReadCreateString(SECTION_Outgoing, "Store outgoing messages in - UNC notation", string.Empty);
            if (string.IsNullOrEmpty(strDir))
            {
                // Without a configured store folder, the queue lives in the Outgoing subfolder of
                // the config folder; with one, Outgoing is appended to the given path.
                mstrStoreInDir = Path.Combine(moConfig.PConfigFolder, OUTGOINGSMTP_SubDir);
            }
            else
            {
                mstrStoreInDir = Path.Combine(strDir, OUTGOINGSMTP_SubDir);
            }

            mstrOutQFile = Path.Combine(mstrStoreInDir, INIFILEROOT_OutMessageQueue);
            // The XML queue file has the same name as the ini queue file with the extension
            // swapped.
            mstrOutQFileXML = Path.Combine(mstrStoreInDir, INIFILEROOT_OutMessageQueue.Replace(".ini", ".xml"));

            // Defaults
            P_intManualSizeLimit = MANUALSIZELIMIT_Automatic;

            // The fatal flag is the inverse of ReadConfig, which as shown always succeeds.
            fFatalError = ! ReadConfig(fCloseSmtpRelaysFile, out strMsg);
        }

        /// <summary>
        /// For constuction for download.
        /// </summary>
        public COutgoing()
        {
        }

        /// <summary>
        /// For MWizFrm when adding license.
        /// </summary>
        public bool MRefresh(bool fCloseSmtpRelaysFile, ref string strMsg)
        {
            return ReadConfig(fCloseSmtpRelaysFile, out strMsg);
        }

        bool ReadConfig(bool fCloseSmtpRelaysFile, out string strMsg)
        {
            bool fError = false;

            m_FromFile(out strMsg);
            P_SmtpRelays = new CSmtpRelays(moConfig);
            string strRelaysMsg;
            if (!P_SmtpRelays.MFromFile(out strRelaysMsg))
            {
                strMsg += strRelaysMsg;
            }

            return ! fError;
        }

        /// <summary>
        /// Called when the configuration program ends: nothing is held open between reads.
        /// </summary>
        public void MTerminate()
        {
        }

        /// <summary>
        /// Relays per sender domain, from the SMTP relay file in the config folder.
        /// </summary>
        public CSmtpRelays P_SmtpRelays { get; private set; }
        public RenroLin.C_SmtpClient.SSLOption P_enuUseSSL { get; set; }
        public RenroLin.C_SmtpClient.SSLOption P_enuUseSSL2 { get; set; }

        // Templates of the notifications sent to the sender of an outgoing message.
        public CTemplate P_MsgTemplateSentSucc { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_SentSucc); } }
        public CTemplate P_MsgTemplateSentSuccUnsucc { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_SentSuccUnsucc); } }
        public CTemplate P_MsgTemplateSentUnsucc { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_SentUnsucc); } }
        public CTemplate P_MsgTemplateNotSentGeneric { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_NotSentGeneric); } }
        public CTemplate P_MsgTemplateSmtpError { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_SmtpError); } }
        public CTemplate P_MsgTemplateNotSentTooBig { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_NotSentTooBig); } }
        public CTemplate P_MsgTemplateDeletedByAdmin { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_DeletedByAdmin); } }
        public CTemplate P_MsgTemplateStillQueued { get { return new CTemplate(moConfig, CTemplate.TemplateType.Out_StillQueued); } }

        /// <summary>
        /// MAIL FROM of a notification: empty (null sender) unless empty MAIL FROM is not to be used,
        /// then the given sender.
        /// </summary>
        public string M_MailFrom4Notification(string strSender)
        {
            return P_DontUseEmptyMailFrom4Notifications ? strSender : string.Empty;
        }

        // PROPERTIES

        /// <summary>
        /// True if licensed.
        /// </summary>
        public bool P_fLic
        {
            get;
            set;
        }

        public string P_OutQFile
        {
            get
            {
                return mstrOutQFile;
            }
        }

        public string P_OutQFileXML
        {
            get
            {
                return mstrOutQFileXML;
            }
        }

        public string P_OutQFolder
        {
            get
            {
                return mstrStoreInDir;
            }
        }

        public int P_intListenOnPort
        {
            get;
            set;
        }

        /// <summary>
        /// In future, this way of doing should be discontinued, and a COutgoingWrkStd created. Same for COutgoingWrkAdm.
        /// </summary>
        public string P_strListenOn
        {
            get;
            set;
        }

        /// <summary>
        /// True if relay with relating from any IP.
        /// </summary>
        public bool P_fRelayFromAnyIP
        {
            get;
            set;
        }

        /// <summary>
        /// In csv format...
        /// If not null or empty, then this format is in use when relaying.
        /// Thus this set will also turn off fRelayFromAnyIP.
        /// The relevance of this parameter is when relaying from LAN for instance for internal machines.
        /// </summary>
        public string P_strAcceptFromIP
        {
            get
            {
                return mstrAcceptFromIP;
            }
        }

        public string P_strSendTo
        {
            get;
            set;
        }

        public string P_strSendTo2
        {
            get;
            set;
        }

        /// <summary>
        /// If the number represents number of recipients at the time of processing.
        /// Only applicable in alt credentials are configured.
        /// </summary>
        public int P_lngSwitchToAltForRecips
        {
            get;
            set;
        }

        public int P_intSendToPort
        {
            get;
            set;
        }

        public string P_strHelo
        {
            get;
            set;
        }

        public bool P_fAuthLogin
        {
            get;
            set;
        }

        public string P_strUsername
        {
            get;
            set;
        }

        public string P_strPassword
        {
            get;
            set;
        }

        public bool P_fAuthLogin2
        {
            get;
            set;
        }

        public string P_strUsername2
        {
            get;
            set;
        }

        public string P_strPassword2
        {
            get;
            set;
        }


        public bool P_fDoIndividualLogin
        {
            get;
            set;
        }

        public bool P_fUseCramMd5IfAvail
        {
            get;
            set;
        }

        /// <summary>
        /// Setting true yields true only when this instance does not take care of outgoing mail;
        /// otherwise the stored value becomes false.
        /// </summary>
        public bool PAllowSendingOnly
        {
            get
            {
                return mfAllowSendingOnly;
            }
            set
            {
                if (value)
                {
                    mfAllowSendingOnly = ! P_TakeCareOf;
                }
                else
                {
                    mfAllowSendingOnly = false;
                }
            }
        }

        /// <summary>
        /// Reports true only when the stored flag is set and a licence is present, so an unlicensed
        /// instance never takes care of mail regardless of the file.
        /// </summary>
        public bool P_TakeCareOf
        {
            get
            {
                return mfTakeCareOf && P_fLic;
            }
            set
            {
                mfTakeCareOf = value;
            }
        }

        /// <summary>
        /// True if send direct without ISP (up to MX, down to A-record).
        /// </summary>
        public bool P_SendDirect
        {
            // Sending direct is encoded as the relay host holding the DNS marker string; setting
            // false leaves the host unchanged.
            get
            {
                return P_strSendTo == USE_DNS_Query;
            }
            set
            {
                if (value)
                {
                    P_strSendTo = USE_DNS_Query;
                }
            }
        }

        /// <summary>
        /// Default out of the box is PmgPri + '__' + EnglishComputerName + '_##_'.
        /// If null or zero length, no unique address tag should be made
        /// </summary>
        public string P_strUniqueAddressTag
        {
            get;
            set;
        }

        public bool P_fUniqueAddressTag_InSenderDomainOnly
        {
            get;
            set;
        }

        /// <summary>
        /// True if also rewriting real names.
        /// </summary>
        public bool P_fRewriteRealNames
        {
            get;
            set;
        }

        /// <summary>
        /// Default is True.
        /// True if message is prepared with CHUNK facility irf server supports: http://tools.ietf.org/html/rfc3030.
        /// </summary>
        public bool P_fEnableChunking
        {
            get;
            set;
        }

        /// <summary>
        /// Archive to relay recipient.
        /// </summary>
        public string P_strArchiveToSmtpRelay
        {
            get;
            set;
        }

        /// <summary>
        /// Recipient object with members of the recipient defined for archiving.
        /// </summary>
        public CRecipient PArchiveToRecipient
        {
            get;
            set;
        }

        /// <summary>
        /// True if disclaimer, disked up google style, is to be added to message at the end.
        /// </summary>
        public bool P_fAddDisclaimer
        {
            get;
            set;
        }

        public bool P_AllowIdentifiedOnly
        {
            get;
            set;
        }

        public bool P_Warn4NotIdentified
        {
            get;
            set;
        }

        /// <summary>
        /// All recipients deserve the same number when this makes sense (mutually exclusive options).
        /// </summary>
        public COutgoing.DSN P_SmtpCliDSNDefault
        {
            get;
            set;
        }

        public bool P_DontUseEmptyMailFrom4Notifications
        {
            get;
            private set;
        }

        public bool P_fAvoidEmptyReturnPath { get; private set; }
        /// <summary>
        /// True if this mode is on.
        /// </summary>
        private bool P_DontUseEmptyMailfrom4Notifications
        {
            get;
            set;
        }

        public bool P_OofMakeAnonymous
        {
            get;
            set;
        }

        public string[] P_OofPrefix
        {
            get;
            set;
        }

        /// <summary>
        /// Lowercase precomputed or null.
        /// </summary>
        public string[] ParrNeverFreezeFrom
        {get; private set;}

        /// <summary>
        /// Lowercase precomputed or null.
        /// </summary>
        public string[] ParrNeverFreezeTo
        {get; private set;}

        /// <summary>
        /// Iff false then execute message insert with the relating value.
        /// </summary>
        public bool P_AllMaxMsgSizesDefault
        {
            get;
            set;
        }

        /// <summary>
        /// 0: are set to P_intManualSizeLimit (incl '0' defaults when P_AllMaxMsgSizesDefault is true). Stored as the client do NOT get as much space...
        /// </summary>
        public int P_MaxMsgSizeForRecips
        {
            get;
            set;
        }

        public int P_lngCheckFreeMb
        {
            get;
            set;
        }

        /// <summary>
        /// Limit in kB to prevent disk from filling up.
        /// </summary>
        public int P_lngMaxQueueLen
        {
            get;
            set;
        }

        /// <summary>
        /// SMTP Submission transaction.
        /// </summary>
        public int P_MaxOutDeQTasks
        {
            get;
            set;
        }

        public string P_strHeaderPriority
        {
            get;
            set;
        }

        public string P_strHeaderValHighPri
        {
            get;
            set;
        }

        public string P_strHeaderValLowPri
        {
            get;
            set;
        }

        public SortOutgoingOption P_enumSendOrder
        {
            get;
            set;
        }

        public int P_intReturnNotSentAfter
        {
            get;
            set;
        }

        public bool P_fReturnNotSentAfterIsDefault
        {
            get;
            set;
        }
        /// <summary>
        /// Lowercase, trimmed..
        /// </summary>
        public string[] ParrSilentDropSubjectPrefix
        {
            get;
            private set;
        }

        public int P_lngMaxMsgPerSmtpConn
        {get;set;}

        public int P_lngMaxTime2KeepSmtpConnection_minutes
        {get;set;}

        /// <summary>
        /// Freeze time on error 451/Local error in processing.
        /// </summary>
        public int P_lngTempErrorFreeze_minutes
        {
            get;
            set;
        }

        public bool P_f4xxErrsAsTransient
        {
            get;
            set;
        }

        public int P_intManualSizeLimit
        {
            get;
            set;
        }

        /// <summary>
        /// Automatic is represented by the manual limit being -1; setting false does not change the
        /// limit, so a concrete value must be assigned separately.
        /// </summary>
        public bool P_fUseAutomaticSizeLimit
        {
            get
            {
                return P_intManualSizeLimit == MANUALSIZELIMIT_Automatic;
            }
            set
            {
                if (value)
                {
                    P_intManualSizeLimit = MANUALSIZELIMIT_Automatic;
                }
            }
        }

        /// <summary>
        /// Value in seconds. Default is 5 minutes.
        /// </summary>
        public int P_TimeoutAtTransferComplete
        {
            get;
            private set;
        }

        /// <summary>
        /// True if sender of outgoing message gets a copy.
        /// </summary>
        public bool P_fNotifySubmission
        {
            get;
            set;
        }

        public int P_intNotifyNotSentLow
        {
            get;
            set;
        }

        public int P_intNotifyNotSentNormal
        {
            get;
            set;
        }

        public int P_intNotifyNotSentHigh
        {
            get;
            set;
        }

        public bool P_SmtpTrace1
        {
            get;
            set;
        }

        public bool P_SmtpTrace2
        {
            get;
            set;
        }

        public string P_SmtpTraceFile1
        {
            get;
            set;
        }

        public string P_SmtpTraceFile2
        {
            get;
            set;
        }

        public bool P_SpecialTrace1
        {
            get;
            set;
        }

        /// <summary>
        /// True if session log shall be written for all SMTP errors.
        /// </summary>
        public bool P_fSessionlog4AllSmtpErrors
        {
            get;
            set;
        }

        // R/O

        public string PDelFromOutQXML
        {
            get
            {
                return Path.Combine(moConfig.PConfigFolder, XMLFILE_RemoveList);
            }
        }

        /// <summary>
        /// Four times the normal notification time, at least 24.
        /// </summary>
        public int P_lngReturnNotSentAfterDefault
        {
            // Four times the normal notification period, floored at 24; for example 3 gives 24 and
            // 10 gives 40.
            get
            {
                int intHours = 4 * P_intNotifyNotSentNormal;
                if (intHours < 24)
                {
                    intHours = 24;
                }
                return intHours;
            }
        }

        /// <summary>
        /// -1 : (automatic)uses the ISP uploaded size. 
        /// 0 : no limit.
        /// </summary>
        public int P_IspSizeLimit
        {
            get
            {
                return mintIspSizeLimit;
            }
            // The ISP limit is written to the queue ini file only when it changes, under the
            // "Options" section.
            set
            {
                if (mintIspSizeLimit != value)
                {
                    mintIspSizeLimit = value;
                    // Write to file
                    IniReader iniR = new IniReader(mstrOutQFile);
                    iniR.Write("Options", INIPARM_IspMaxSize, mintIspSizeLimit);
                }
            }
        }

        public string P_RewriteRealNameFullFileName
        {
            get { return Path.Combine(moConfig.PConfigFolder, "OutgoingRewriteRealNames.txt"); }
        }

        /// <summary>
        /// Error messages stored for possible upload to the client - when writing this class to the client.
        /// </summary>
        public string PSaveErrMsg
        {
            get
            {
                return mstrSaveErrMsg;
            }
        }

        // METHODS

        // PUBLIC INSTANCE METHODS

        public void MCheckDir()
        {
            // Creates the queue folder only when it is missing.
            if ( ! Directory.Exists(P_OutQFolder))
            {
                Directory.CreateDirectory(P_OutQFolder);
            }
        }

        /// <summary>
        /// Writes back the settings the config program changes; everything else read in m_FromFile
        /// keeps its file value. Returns false if any single write fails, but all writes are still attempted.
        /// </summary>
        public bool M_ToFile()
        {
            IniReader oIniR = new IniReader(moConfig.ConfigIniFile);
            bool fOk = true;

            // The licence-masked value is written, so saving while unlicensed stores false for
            // taking care of mail.
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_TakeCareOf, P_TakeCareOf);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_ListenOnPort, P_intListenOnPort);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_ListenOnIpAddress, P_strListenOn);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_RelayFromAnyIP, P_fRelayFromAnyIP);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_FreeSpaceMini_Mb, P_lngCheckFreeMb);

            // The automatic case always stores -1, otherwise the manual limit in force.
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_ManualMaxSize, P_fUseAutomaticSizeLimit ? MANUALSIZELIMIT_Automatic : P_intManualSizeLimit);

            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_AllowIdentifiedOnly, P_AllowIdentifiedOnly);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_Warn4NotIdentified, P_Warn4NotIdentified);

            // The relay is written where m_FromFile reads it (old layout: [Options]).
            string strRelaySection = ParmsInNewSection(oIniR) ? SECTION_Outgoing : "Options";
            fOk &= oIniR.Write(strRelaySection, INIPARM_ISP_IPNAME, P_strSendTo);
            fOk &= oIniR.Write(strRelaySection, INIPARM_ISP_SOCKET, P_intSendToPort);
            fOk &= oIniR.Write(strRelaySection, INIPARM_UNIQUE_ADDRESS_TAG, P_strUniqueAddressTag);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_ISP_SSL, (int)P_enuUseSSL);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_Helo, P_strHelo);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_DoLogin, P_fAuthLogin);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_Username, P_strUsername);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_Password, CConfig.Schluessel(P_strPassword, true));
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_DoIndividualLogin, P_fDoIndividualLogin);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_RewriteRealNames, P_fRewriteRealNames);
            fOk &= oIniR.Write(SECTION_Outgoing, INIPARM_Archive, P_strArchiveToSmtpRelay ?? string.Empty);
            fOk &= P_SmtpRelays == null || P_SmtpRelays.MToFile(ref mstrSaveErrMsg);

            return fOk;
        }

        // PRIVATE

        void m_FromFile(out string strMsg)
        {
            strMsg = string.Empty;

            // Reset before reading so a refresh does not carry over a previous sending-only state.
            PAllowSendingOnly = false;

            IniReader oIniR = new IniReader(moConfig.ConfigIniFile);

            bool fNewSection = ParmsInNewSection(oIniR);
            if (fNewSection)
            {
                P_intListenOnPort = oIniR.ReadInteger(SECTION_Outgoing, INIPARM_ListenOnPort, DEFAULTPORT_SMTP);

                P_strUniqueAddressTag = oIniR.ReadString(SECTION_Outgoing, INIPARM_UNIQUE_ADDRESS_TAG, UNIQUETAG_DEFAULT);

                P_strSendTo = oIniR.ReadString(SECTION_Outgoing, INIPARM_ISP_IPNAME, string.Empty);

                P_intSendToPort = oIniR.ReadInteger(SECTION_Outgoing, INIPARM_ISP_SOCKET, DEFAULTPORT_SMTP);

                P_fNotifySubmission = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_NOTIFICATION, false);
            }
            else
            {
                P_intListenOnPort = oIniR.ReadInteger("Options", INIPARM_ListenOnPort, DEFAULTPORT_SMTP);

                P_strUniqueAddressTag = oIniR.ReadString("Options", INIPARM_UNIQUE_ADDRESS_TAG, UNIQUETAG_DEFAULT);

                P_strSendTo = oIniR.ReadString("Options", INIPARM_ISP_IPNAME, string.Empty);

                P_intSendToPort = oIniR.ReadInteger("Options", INIPARM_ISP_SOCKET, DEFAULTPORT_SMTP);

                P_fNotifySubmission = oIniR.ReadBoolean("Options", INIPARM_NOTIFICATION, false);
            }

            this.P_strSendTo2 = oIniR.ReadString(SECTION_Outgoing, INIPARM_ISP_IPNAME2, string.Empty);

            int intMta = oIniR.ReadInteger(SECTION_Outgoing, INIPARM_TakeCareOf, -1);
            if (intMta == -1)
            {
                this.mfTakeCareOf = ! string.IsNullOrEmpty(P_strSendTo);
            }
            else
            {
                this.mfTakeCareOf = (intMta == 1);
            }

            // With no relay host and not taking care of mail, sending falls back to a DNS lookup
            // of the recipient domain, which the P_SendDirect getter detects by the marker string.
            if ( ! this.mfTakeCareOf && string.IsNullOrEmpty(P_strSendTo))
            {
                P_SendDirect = true;
            }

            P_MaxOutDeQTasks = oIniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxTasks, 1);

            P_strListenOn = oIniR.ReadString(SECTION_Outgoing, INIPARM_ListenOnIpAddress, string.Empty);

            P_fRelayFromAnyIP = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_RelayFromAnyIP, true);
            P_fEnableChunking = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_EnableChunking, true);

            P_lngCheckFreeMb = oIniR.ReadInteger(SECTION_Outgoing, INIPARM_FreeSpaceMini_Mb, 20);

            P_lngMaxQueueLen = oIniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxQueueLen, OUTGOING_MIN_SizeLimit_kB);
            P_lngMaxMsgPerSmtpConn = oIniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxMsgPerSmtpConn, 30); // 15 min. with ISPs...
            P_lngMaxTime2KeepSmtpConnection_minutes = oIniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_MaxTime2KeepSmtpConn, 5);

            P_lngTempErrorFreeze_minutes = oIniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_TempErrFreeze, 5);

            P_f4xxErrsAsTransient = oIniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_Treat4xxAsTransientErr, true);

            P_TimeoutAtTransferComplete = oIniR.ReadCreateInteger(SECTION_Outgoing, INIPARM_TimeoutAtTransferComplete, 300);
            // The transfer-complete timeout is raised to a floor of 300 seconds, so a stored value
            // such as 60 still yields 300.
            if (P_TimeoutAtTransferComplete < 300)
            {
                P_TimeoutAtTransferComplete = 300;
            }

            MGetEsmtpSupportParms(oIniR);

            // A stored integer outside the enum does not throw on the cast, so the catch only
            // covers failures from the read itself; undefined numbers pass through as they are.
            try
            {
                this.P_enumSendOrder = (SortOutgoingOption)oIniR.ReadInteger(SECTION_Outgoing, INIPARM_SortBeforeSend, (int)SortOutgoingOption.KeepOrder);
            }
            catch (Exception)
            {
                this.P_enumSendOrder = SortOutgoingOption.KeepOrder;
            }

            P_strHelo = oIniR.ReadCreateString(SECTION_Outgoing, INIPARM_Helo, string.Empty);

            P_fAuthLogin = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_DoLogin, false);
            P_strUsername = oIniR.ReadString(SECTION_Outgoing, INIPARM_Username, string.Empty);
            // Both passwords pass through CConfig.Schluessel with false before use.
            P_strPassword = CConfig.Schluessel(oIniR.ReadString(SECTION_Outgoing, INIPARM_Password, string.Empty), false);

            P_fAuthLogin2 = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_DoLogin2, false);
            P_strUsername2 = oIniR.ReadString(SECTION_Outgoing, INIPARM_Username2, string.Empty);
            P_strPassword2 = CConfig.Schluessel(oIniR.ReadString(SECTION_Outgoing, INIPARM_Password2, string.Empty), false);

            P_lngSwitchToAltForRecips = oIniR.ReadInteger(SECTION_Outgoing, INIPARM_SwitchToAltForRecips, 0);
            // The switch to the alternate relay is kept only when an alternate host exists and, if
            // login is required there, both username and password are present; otherwise it is
            // forced to 0 so the alternate is never chosen.
            if (P_lngSwitchToAltForRecips > 0)
            {
                if (string.IsNullOrEmpty(P_strSendTo2) || (P_fAuthLogin2 && (string.IsNullOrEmpty(P_strUsername2) || string.IsNullOrEmpty(P_strPassword2))))
                {
                    // Conditions for alt not met
                    P_lngSwitchToAltForRecips = 0;
                }
            }

            P_fUseCramMd5IfAvail = oIniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_UseCramMd5IfAvail, true);
            P_fDoIndividualLogin = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_DoIndividualLogin, false);

            P_fRewriteRealNames = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_RewriteRealNames, false);
            P_AllowIdentifiedOnly = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_AllowIdentifiedOnly, false);
            P_Warn4NotIdentified = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_Warn4NotIdentified, false);

            string strRecipients = oIniR.ReadString(SECTION_Outgoing, INIPARM_Archive, string.Empty);
            // Only the first comma-separated token becomes the archive recipient; any further
            // entries are ignored here.
            P_strArchiveToSmtpRelay = CUtil.Token(ref strRecipients, ','.ToString()).Trim();
            PArchiveToRecipient = moRecipients == null || string.IsNullOrEmpty(P_strArchiveToSmtpRelay) ? null
                : moRecipients.PList.Find(r => string.Equals(r.PSmtpAddress, P_strArchiveToSmtpRelay, StringComparison.OrdinalIgnoreCase));
            P_enuUseSSL = (RenroLin.C_SmtpClient.SSLOption)oIniR.ReadInteger(SECTION_Outgoing, INIPARM_ISP_SSL, 0);
            P_enuUseSSL2 = (RenroLin.C_SmtpClient.SSLOption)oIniR.ReadInteger(SECTION_Outgoing, INIPARM_ISP_SSL2, 0);
            // Hours per priority (lo,norm,hi) after which the sender of a message still queued is told.
            string[] arrNotify = oIniR.ReadString(SECTION_Outgoing, INIPARM_NotSentNotification, string.Empty).Split(',');
            P_intNotifyNotSentLow = CConfig.StringToInt(arrNotify[0], 0);
            P_intNotifyNotSentNormal = arrNotify.Length > 1 ? CConfig.StringToInt(arrNotify[1], 0) : 0;
            P_intNotifyNotSentHigh = arrNotify.Length > 2 ? CConfig.StringToInt(arrNotify[2], 0) : 0;
            P_intReturnNotSentAfter = oIniR.ReadInteger(SECTION_Outgoing, INIPARM_NotSentReturnAfter, 0);
            P_fReturnNotSentAfterIsDefault = P_intReturnNotSentAfter <= 0;
            mstrAcceptFromIP = oIniR.ReadString(SECTION_Outgoing, INIPARM_AcceptFromIP, string.Empty);
            P_SmtpCliDSNDefault = (DSN)oIniR.ReadInteger(SECTION_Outgoing, INIPARM_SmtpCliDSNDefault, (int)DSN.Never);
            P_fSessionlog4AllSmtpErrors = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_SessionLog4AllSmtpErrors, false);
            P_fUniqueAddressTag_InSenderDomainOnly = oIniR.ReadBoolean(SECTION_Outgoing, INIPARM_Unique_ADDRESS_TAG_InSenderDomainOnly, false);
            string[] arrDrop = oIniR.ReadString(SECTION_Outgoing, INIPARM_SilentdropSubjectPrefix, string.Empty).ToLowerInvariant().Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            ParrSilentDropSubjectPrefix = arrDrop.Length == 0 ? null : Array.ConvertAll(arrDrop, x => x.Trim());

            P_strHeaderPriority = oIniR.ReadString(SECTION_Outgoing, INIPARM_HeaderPriority, moIntMailServer.P_DefaultPriHeaderName);
            P_strHeaderValHighPri = oIniR.ReadString(SECTION_Outgoing, INIPARM_HeaderValHighPri, moIntMailServer.P_DefaultPriHiValue);
            P_strHeaderValLowPri = oIniR.ReadString(SECTION_Outgoing, INIPARM_HeaderValLowPri, moIntMailServer.P_DefaultPriLoValue);

            P_DontUseEmptyMailFrom4Notifications = oIniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_DontUseEmtpyMailFrom4Notifications, false);
            P_fAvoidEmptyReturnPath = oIniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_AvoidEmptyReturnPath, false);

            P_OofMakeAnonymous = oIniR.ReadCreateBoolean(SECTION_Outgoing, INIPARM_OofMakeAnonymous, false);
            // Entries are separated by ';' and empty entries dropped; the loop below then removes
            // any prefix of five characters or fewer.
            List<string> lstPrefix = new List<string>(oIniR.ReadCreateString(SECTION_Outgoing, INIPARM_OofPrefix, string.Empty).Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
            if (lstPrefix.Count > 0)
            {
                for (int i = 0; i < lstPrefix.Count; i++)
                {
                    if (lstPrefix[i].Length <= 5)
                    {
                        lstPrefix.RemoveAt(i);
                        // Stepping the index back after RemoveAt keeps the element that moved into
                        // this slot from being skipped.
                        i--;
                    }
                }
            }
            P_OofPrefix = lstPrefix.ToArray();
            // Without any usable prefix the anonymous option is switched off, since it has nothing
            // to act on.
            if (P_OofPrefix == null || P_OofPrefix.Length == 0)
            {
                P_OofMakeAnonymous = false; // Override as on prefix specified - no effect on anonimity
            }

            List<string> lstStoreMessageFor;

            // An empty setting yields null rather than an empty array, so users of the array must
            // test for null. Entries are trimmed but their case is left as read.
            lstStoreMessageFor = new List<string>(oIniR.ReadCreateString(SECTION_Outgoing, INIPARM_NeverFreezeFrom, string.Empty).Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
            if (lstStoreMessageFor.Count == 0)
            {
                this.ParrNeverFreezeFrom = null;
            }
            else
            {
                for (int i = 0; i < lstStoreMessageFor.Count; i++)
                {
                    lstStoreMessageFor[i] = lstStoreMessageFor[i].Trim();
                }
                this.ParrNeverFreezeFrom = lstStoreMessageFor.ToArray();
            }

            lstStoreMessageFor = new List<string>(oIniR.ReadCreateString(SECTION_Outgoing, INIPARM_NeverFreezeTo, string.Empty).Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
            if (lstStoreMessageFor.Count == 0)
            {
                this.ParrNeverFreezeTo = null;
            }
            else
            {
                for (int i = 0; i < lstStoreMessageFor.Count; i++)
                {
                    lstStoreMessageFor[i] = lstStoreMessageFor[i].Trim();
                }
                this.ParrNeverFreezeTo = lstStoreMessageFor.ToArray();
            }

            int intOption;

            // Bit 0x01 enables trace 1, 0x02 trace 2, and 0x04 adds the special trace only when
            // trace 1 is on; for example 5 gives trace 1 with the special trace and no trace 2.
            intOption = oIniR.ReadInteger("Options", "Outbound SMTP Trace", 0x00);
            P_SmtpTrace1 = (intOption & 0x01) == 0x01;
            // Trace file names are set only when the matching bit is set, so they stay null
            // otherwise.
            if (P_SmtpTrace1)
            {
                P_SmtpTraceFile1 = Path.Combine(moConfig.PConfigFolder, "PmgOutboundSmtpTrace1.txt");
                P_SpecialTrace1 = (intOption & 0x04) == 0x04;
            }

            P_SmtpTrace2 = (intOption & 0x02) == 0x02;
            if (P_SmtpTrace2)
            {
                P_SmtpTraceFile2 = Path.Combine(moConfig.PConfigFolder, "PmgOutboundSmtpTrace2.txt");
            }
        }

        /// <summary>
        /// The new section is in use only when the notification key is absent from "Options"; if
        /// that single key is still there, all five settings above are read from "Options" instead.
        /// </summary>
        bool ParmsInNewSection(IniReader oIniR)
        {
            int intTryValue = oIniR.ReadInteger("Options", INIPARM_NOTIFICATION, -1);

            // Any stored value other than -1 counts as the old layout, including 0 and 1 written
            // for the flag.
            return (intTryValue == -1);
        }

        public void MGetEsmtpSupportParms(IniReader iniR)
        {
            //ESMTP -SIZE support. Limit. (0 means not specifed).

            IniReader iniOutQ = new IniReader(mstrOutQFile);

            // The ISP limit comes from the queue ini file, not the main configuration; 0 when
            // absent.
            mintIspSizeLimit = iniOutQ.ReadInteger("Options", INIPARM_IspMaxSize, 0);
            // Absence of the manual limit means automatic.
            P_intManualSizeLimit = iniR.ReadInteger(SECTION_Outgoing, INIPARM_ManualMaxSize, MANUALSIZELIMIT_Automatic);
        }
    }
}
