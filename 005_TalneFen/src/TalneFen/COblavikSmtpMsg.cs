/*
 * Holds one queued outgoing SMTP message: its envelope (sender, recipients, per-recipient reply
 * lines), its file on disk, and its queue state (freeze, timestamps, notification mode). Settings
 * such as priority header values, notification intervals, message templates and the queue folder
 * come from the owning COutgoing, so that owner must be passed in before any of those members are
 * read. Priority and the subject/From read from the message file are worked out on first use and
 * then cached. Reply lines feed the success and error checks, which in turn pick the notice
 * template whose placeholders are filled from the message's own values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

//for SMTP exchange:
using GenUtilC;
using OutQ.Properties;

using TalneFen;

namespace TalneFen {
    public class COblavikSmtpMsg {
        /// <summary>
        /// Result codes of MCheckForErrors; the lower-case names are aliases that share the same
        /// numbers.
        /// </summary>
        public enum ErrOblavikSmtpMsg {
            NoError = 0
            ,NotListed = 28000
            ,NoSection = 28001
            ,NoMailFrom = 28002
            ,FileNotFound = 28003
            ,MissingRcptTo = 28004
            ,none = NoError, OK = NoError, fileMissing = FileNotFound
        }

        public enum MsgPriority {
            Low = 0,
            Normal = 1,
            High = 2,
        }

        /// <summary>
        /// Stored as an integer in the text read by P_SendNotificationSet, so these numbers have to
        /// stay stable.
        /// </summary>
        public enum Notification {
            None = 0,
            Short = 1,
            TooBig = 2,
            Error = 3,
            Error_NoOrigMsg = 4,
            none = None, short_notif = Short, NotifyOnly = Short, too_big = TooBig, smtp_error = Error, smtp_error_sendnow = Error_NoOrigMsg
        }

        public const int OUTGOINGSIZELIMIT_Default = 0; //size limit should be used to qualify on FROM-address, now other than for NDNs

        /// <summary>
        /// The SMTP reply code for a completed request; MSmtpResultOK accepts the whole 2xx range,
        /// not just this code.
        /// </summary>
        public const int SMTPRESULT_OK = 250;

        private const int MAX_HeaderLines = 10000;

        /// <summary>
        /// Separates the notification kind from the size limit in the text given to
        /// P_SendNotificationSet.
        /// </summary>
        private const char SEP = ',';

        private COutgoing moOutgoing;  //just a shortcut to the object that owns us

        public COblavikSmtpMsg(COutgoing oOutgoing)
        {
            //base properties:
            moOutgoing = oOutgoing;
            // Not frozen at creation, so P_IsFrozen starts out false.
            this.P_FreezeUntil = null;
            this.P_DateQueued = DateTime.Now;
            // Starting the last-notify time at the queue time makes the first delay warning count
            // from queueing.
            this.P_DateLastNotify = this.P_DateQueued;
            this.P_DisclaimerErrMsg = string.Empty;
            this.P_intTempErrRetryFreezeMult = 1;
        }

        //------- properties of actual message : --------
        public string P_MailFrom { get; set; }
        /// <summary>
        /// The envelope sender with any text after the first space removed, or "&lt;&gt;" when it
        /// is null or blank.
        /// </summary>
        public string P_MailFromClean { get { return MCleanAddr(this.P_MailFrom); } }

        public string P_MessageSubject { get; set; }

        public string P_PriorityHeaderValue { get; set; }

        public long P_Size { get; set; }  //size of outgoing fileinfo.Length
        public string P_SizeToString { get { return CUtil.ShowSize(this.P_Size); } }

        //------- other properties: --------
        public bool P_BeingSent { get; set; }
        public DateTime P_DateLastNotify { get; set; }
        public DateTime P_DateQueued { get; set; }
        public string P_DateQueuedToString { get { return this.P_DateQueued.ToShortDateString() + " " + this.P_DateQueued.ToShortTimeString(); } }
        public bool P_Done { get; set; }
        public DateTime? P_FreezeUntil { get; set; }
        /// <summary>
        /// Frozen only while a freeze time is set and still in the future; once it passes, the
        /// message counts as unfrozen without any reset.
        /// </summary>
        public bool P_IsFrozen { get { return this.P_FreezeUntil != null ? DateTime.Now < this.P_FreezeUntil.Value : false; } }
        public List<string> P_RcptTo { get; set; }
        /// <summary>
        /// Creates the list on first use, so recipients can be added without setting up P_RcptTo
        /// first.
        /// </summary>
        public void M_RcptToAdd(string strNewVal)
        {
            if (this.P_RcptTo == null) {
                this.P_RcptTo = new List<string>();
            }
            this.P_RcptTo.Add(strNewVal);
        }//M_RcptToAdd

        public string P_RcptToToString
        {
            get
            {
                if (this.P_RcptTo == null || this.P_RcptTo.Count == 0) {
                    return string.Empty;
                }
                else {
                    // Cleans a copy of the entries, which leaves the stored recipient strings and
                    // their suffixes unchanged.
                    string[] strAddrs = this.P_RcptTo.ToArray();
                    for (int i = 0; i < strAddrs.Length; i++) {
                        strAddrs[i] = MCleanAddr(strAddrs[i]);
                    }
                    return string.Join(", ", strAddrs);
                }
            }
        }//P_RcptToToString
        public List<string> P_RcptToResult { get; set; }
        public void P_RcptToResultAdd(string strNewVal)
        {
            if (this.P_RcptToResult == null) {
                this.P_RcptToResult = new List<string>();
            }
            this.P_RcptToResult.Add(strNewVal);
        }//P_RcptToResultAdd
        public bool P_SendToArchive { get; set; }
        public string P_LastTransientError { get; set; }
        public List<string> P_RcptTo2Notify { get; set; }
        public List<string> P_RcptToResult2Notify { get; set; }
        public void P_RcptToResult2NotifyAdd(string strNewVal)
        {
            if (this.P_RcptToResult2Notify == null) {
                this.P_RcptToResult2Notify = new List<string>();
            }
            this.P_RcptToResult2Notify.Add(strNewVal);
        }//P_RcptToResult2NotifyAdd
        public int P_intDsnOptions { get; set; }
        /// <summary>
        /// Starts at 1 in the constructor.
        /// </summary>
        public int P_intTempErrRetryFreezeMult { get; set; }  //increased when 4xx replies are obtained when trying to deliver message
        public bool P_fSendDirect { get; set; }
        public string P_DeletedByAdmin { get; set; }
        public string P_ErrorInfo { get; set; }
        public string P_DisclaimerErrMsg { get; set; }

        //------- things passed trough the .outq-file:
        public string P_FileName { get; set; }
        /// <summary>
        /// Setting the key puts the file in the folder of the owner's OutQ file; reading it gives
        /// back only the file name.
        /// </summary>
        public string P_FileKey { get { return Path.GetFileName(this.P_FileName); } set { this.P_FileName = Path.Combine(Path.GetDirectoryName(moOutgoing.P_OutQFile), value); } }
        public string P_FileKeyShort { get { return Path.GetFileNameWithoutExtension(this.P_FileName); } }
        private MsgPriority? mMsgPriority = null;
        public MsgPriority P_MsgPriority { //effective interpretation of X-Priority etc. headers
            get
            {
                // Worked out once and cached; changing P_PriorityHeaderValue later does not change
                // the result.
                if (!this.mMsgPriority.HasValue) {
                    // Both checks ignore case, so "HIGH" matches a configured "high"; a value that
                    // matches neither gives Normal.
                    if (string.Equals(this.P_PriorityHeaderValue, moOutgoing.P_strHeaderValHighPri, StringComparison.InvariantCultureIgnoreCase)) {
                        this.mMsgPriority = MsgPriority.High;
                    }
                    else if (string.Equals(this.P_PriorityHeaderValue, moOutgoing.P_strHeaderValLowPri, StringComparison.InvariantCultureIgnoreCase)) {
                        this.mMsgPriority = MsgPriority.Low;
                    }
                    else {
                        this.mMsgPriority = MsgPriority.Normal;
                    }
                }
                return this.mMsgPriority.Value;
            }
        }
        public string P_MsgPriorityLabel
        {
            get
            {
                switch (this.P_MsgPriority) {
                    case MsgPriority.High:
                        return OutQ.Properties.Resources.OUTQPRIORITY_High;
                    case MsgPriority.Low:
                        return OutQ.Properties.Resources.OUTQPRIORITY_Low;
                    case MsgPriority.Normal:
                    default:
                        return OutQ.Properties.Resources.OUTQPRIORITY_Normal;
                }
            }
        }
        public ErrOblavikSmtpMsg MCheckForErrors(out string strErrMsg)
        {
            // Checks run in this order and stop at the first failure, so a message with no sender
            // is reported as NoMailFrom even if its file is missing too.
            if (string.IsNullOrEmpty(this.P_MailFrom)) {
                strErrMsg = "Outgoing message properties not found (or empty 'Mail From' part)";
                return ErrOblavikSmtpMsg.NoMailFrom;
            }
            else if (!File.Exists(this.P_FileName)) {
                strErrMsg = "File containing outgoing message not found";
                return ErrOblavikSmtpMsg.FileNotFound;
            }
            else if (this.P_RcptTo == null || this.P_RcptTo.Count == 0) {
                strErrMsg = "RCPT TO-list empty";
                return ErrOblavikSmtpMsg.MissingRcptTo;
            }
            strErrMsg = string.Empty;
            return ErrOblavikSmtpMsg.NoError;
        }
        public bool MCopyToErrSubDir(out string strMsg)
        {
            string strPath = Path.Combine(moOutgoing.P_OutQFolder, "MsgsWithErr");
            string strMsg2;
            bool fRet;
            if (GenUtilC.CUtil.CheckCreateFolder(strPath, out strMsg2)) {
                try {
                    // File.Copy is called without overwrite, so an existing file of the same name
                    // in the subfolder throws and the method returns false.
                    File.Copy(this.P_FileName, Path.Combine(strPath, Path.GetFileName(this.P_FileName)));
                    strMsg = string.Format("Message in file {0} has been copied to {1} subfolder.", this.P_FileKey, "MsgsWithErr");
                    fRet = true;
                }
                catch (Exception ex) {
                    strMsg = string.Format("Could not copy message in file {0} to {1} subfolder: {2}", this.P_FileKey, "MsgsWithErr", ex.Message);
                    fRet = false;
                }
            }
            else {
                strMsg = string.Format("Could not copy message in file {0} to {1} subfolder. Subfolder unavailable: {2}.", this.P_FileKey, "MsgsWithErr", strMsg2);
                return false;
            }
            return fRet;
        }//MCopyToErrSubDir

        public static string MCleanAddr(string strDirtyAddr) { //(strips away " (NEVER)" and similar remnants)
            string[] strAddrList = (strDirtyAddr ?? string.Empty).Split(new char[] { ' ' }, 2, StringSplitOptions.RemoveEmptyEntries);
            // Null, empty or all-space input gives the null sender "<>".
            return strAddrList.Length > 0 ? strAddrList[0] : "<>";
        }//MCleanAddr
        
        public bool MHasMailFromEmpty(out string strMailFromClean)
        {
            strMailFromClean = MCleanAddr(this.P_MailFrom);
            // True for an empty or missing envelope sender as well as for a literal "<>", because
            // MCleanAddr maps all of them to "<>".
            return string.Equals(strMailFromClean, "<>");
        }//MHasMailFromEmpty

        private Notification menumNotification;
        private int? mintSendNotificationSizeLimit;
        /// <summary>
        /// Reads "kind,limit" text: "3,500000" gives Error with a limit of 500000, "1" gives Short
        /// with no limit, and null or empty gives None with no limit.
        /// </summary>
        public void P_SendNotificationSet(string strParam)
        {
            Notification enumNotification = Notification.None;
            int? intSendNotificationSizeLimit = null;
            if (!string.IsNullOrEmpty(strParam)) {
                // With a split count of 2, "1,2,3" gives "2,3" as the second piece, which does not
                // parse, so the limit stays null.
                string[] strEnumList = strParam.Split(new char[] { SEP }, 2, StringSplitOptions.RemoveEmptyEntries);
                int intValue;
                // A first piece that is not a number leaves the kind as None, even if a valid
                // limit follows.
                if (strEnumList.Length >= 1 && int.TryParse(strEnumList[0], out intValue)) {
                    enumNotification = (Notification)intValue;
                }
                if (strEnumList.Length >= 2 && int.TryParse(strEnumList[1], out intValue)) {
                    intSendNotificationSizeLimit = intValue;
                }
            }
            this.menumNotification = enumNotification;
            this.mintSendNotificationSizeLimit = intSendNotificationSizeLimit;
        }//P_SendNotificationSet
        public Notification P_SendNotification
        {
            get
            {
                return this.menumNotification;
            }
            set
            {
                this.menumNotification = value;
                // Setting the kind directly clears any size limit earlier set through
                // P_SendNotificationSet.
                this.mintSendNotificationSizeLimit = null;
            }
        }//P_SendNotification
        public int? P_SendNotificationSizeLimit { get { return this.mintSendNotificationSizeLimit; } }

        public bool PNotifyNever
        {
            get
            {
                if (this.P_RcptTo == null || this.P_RcptTo.Count == 0) {
                    return false;
                }
                // Looks only at the first recipient entry, and matches the text anywhere in it,
                // ignoring case.
                return this.P_RcptTo[0].IndexOf("notify=never", StringComparison.InvariantCultureIgnoreCase) >= 0;
            }
        }//PNotifyNever

        public string MSmtpResults_GetFirstTempError(bool fReturnEmptyIfNotAvail)
        {
            string strTempError = null;
            bool fReplyIsTemporaryError = false;
            if (this.P_RcptToResult != null) {
                foreach (string strRcptResult in this.P_RcptToResult) {
                    // Returns the first result whose reply code is a temporary (4xx) error. Later
                    // results are not looked at.
                    GenUtilC.CInetMail.GetReplyCode(strRcptResult, out fReplyIsTemporaryError);
                    if (fReplyIsTemporaryError) {
                        strTempError = strRcptResult;
                        break;
                    }
                }
            }
            if (strTempError != null) {
                return strTempError;
            }
            else {
                string strNA = Resources.GEN_NotAvailable;
                // Callers that pass false get the "not available" text, which
                // MGetMsgTextInQNotSentWarning uses to fill %Error%.
                return fReturnEmptyIfNotAvail ? string.Empty : strNA;
            }
        }//MSmtpResults_GetFirstTempError


        public bool MGetHeaderText(bool fRemoveContentTypeHeader, out string strMsgHeaders)
        {
            strMsgHeaders = string.Empty;
            try {
                using (FileStream fsOrigMsg = new FileStream(this.P_FileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                using (StreamReader sr = new StreamReader(fsOrigMsg)) {
                    string strLine;
                    bool fDelMultiLineHeader = false;
                    while (!sr.EndOfStream) {
                        strLine = sr.ReadLine();
                        // Stopping at the first blank line also means strLine is never empty
                        // below, so reading strLine[0] is in range.
                        if (string.IsNullOrEmpty(strLine)) break;  //header block is empty-line-terminated
                        if (fRemoveContentTypeHeader) {
                            if (fDelMultiLineHeader) {
                                // A Content-type line stays removed only as long as indented lines
                                // follow it; the first line that is not indented ends the removal
                                // and is kept.
                                fDelMultiLineHeader = strLine[0] == '\t' || strLine[0] == ' '; //tab or space indicates continued line of multi-line Content-Type header
                            }
                            else {
                                // The match ignores case and only checks the start of the
                                // line. A following indented line is removed along with it.
                                fDelMultiLineHeader = strLine.StartsWith("Content-type", StringComparison.OrdinalIgnoreCase);
                            }
                        }
                        if (!fDelMultiLineHeader) {
                            strMsgHeaders += strLine + Environment.NewLine;
                        }
                    }
                }
                return true;
            }
            catch (Exception exc) {
                // On failure the out text holds the error message rather than headers, so callers
                // must check the return value before using it.
                strMsgHeaders = string.Format("Error reading message file ({0}): {1}", this.P_FileKey, exc.Message);
                return false;
            }
        }//MGetHeaderText

        private string mstrCompleteSubject;
        private string mstrFromInMessage;

        /// <summary>
        /// Subject header of the message file, decoded; the envelope subject when the file cannot be read.
        /// </summary>
        public string P_CompleteSubject
        {
            get
            {
                GetDetailsFromRebex();
                return mstrCompleteSubject;
            }
        }

        /// <summary>
        /// Address of the From header of the message file; empty when there is none.
        /// </summary>
        public string P_FromInMsg
        {
            get {
                GetDetailsFromRebex();
                return mstrFromInMessage;
            }
        }

        private string GetDetailsFromRebex()
        {
            // A non-null subject marks the details as already loaded, so the file is read at most
            // once, whether that read worked or failed.
            if (mstrCompleteSubject != null)
            {
                return string.Empty;
            }
            // Fallbacks are set before loading, so if the file cannot be read or parsed the
            // envelope subject and an empty From are what stay cached.
            mstrCompleteSubject = this.P_MessageSubject ?? string.Empty;
            mstrFromInMessage = string.Empty;
            try
            {
                Rebex.Mail.MailMessage oMessage = new Rebex.Mail.MailMessage();
                oMessage.Load(this.P_FileName);
                if (oMessage.Subject != null)
                {
                    mstrCompleteSubject = oMessage.Subject;
                }
                if (oMessage.From.Count > 0)
                {
                    mstrFromInMessage = oMessage.From[0].Address;
                }
                // Returns empty on success or the exception text on failure; the property getters
                // ignore the returned text.
                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        //------------------------- notifications to the sender -----------------------------------
        public static bool MSmtpResultOK(string strRcptResult, ref bool fIsGood)
        {
            bool fTemp;
            int intCode = GenUtilC.CInetMail.GetReplyCode(strRcptResult, out fTemp);
            // Only 2xx counts as OK; fIsGood is also true for a temporary reply, so a reply that
            // is neither OK nor temporary is treated as a permanent error.
            bool fOK = intCode >= 200 && intCode < 300;
            fIsGood = fOK || fTemp;
            return fOK;
        }
        private static bool HasResult(List<string> lstResults, bool fWantOK, bool fWantPermanentError)
        {
            if (lstResults == null) return false;
            foreach (string strResult in lstResults)
            {
                bool fGood = false;
                bool fOK = MSmtpResultOK(strResult, ref fGood);
                // Stops at the first match: OK wanted means any 2xx reply, and permanent error
                // wanted means any reply that is neither 2xx nor temporary.
                if ((fWantOK && fOK) || (fWantPermanentError && !fGood)) return true;
            }
            return false;
        }
        public bool P_SmptResultHasAtLeast1Successful { get { return HasResult(this.P_RcptToResult, true, false); } }
        public bool P_SmtpResult2NotifyHasAtLeast1Successful { get { return HasResult(this.P_RcptToResult2Notify, true, false); } }
        /// <summary>
        /// Checks the results queued for notifying the sender, not the full P_RcptToResult list.
        /// </summary>
        public bool P_SmtpResultsCurrent_HasPermanentErrors { get { return HasResult(this.P_RcptToResult2Notify, false, true); } }

        /// <summary>
        /// Hours since the last notice exceed the notice interval of the message's priority (0 = never).
        /// </summary>
        public bool PWarningForTransientErr
        {
            get
            {
                // Example: with a High interval of 4 hours, a message not yet done and last
                // notified 5 hours ago gives true; an interval of 0 turns warnings off for that
                // priority.
                int intHours = this.P_MsgPriority == MsgPriority.High ? moOutgoing.P_intNotifyNotSentHigh
                    : this.P_MsgPriority == MsgPriority.Low ? moOutgoing.P_intNotifyNotSentLow : moOutgoing.P_intNotifyNotSentNormal;
                return !this.P_Done && intHours > 0 && (DateTime.Now - this.P_DateLastNotify).TotalHours >= intHours;
            }
        }
        public bool MReturnMsgNow(out int nbDays)
        {
            TimeSpan tsInQueue = DateTime.Now - this.P_DateQueued;
            // Whole days in the queue, rounded down: 50 hours gives 2.
            nbDays = (int)tsInQueue.TotalDays;
            // A configured value of 0 or less falls back to the default; with 48 hours and 50
            // hours in the queue, the method returns true.
            int intHours = moOutgoing.P_intReturnNotSentAfter > 0 ? moOutgoing.P_intReturnNotSentAfter : moOutgoing.P_lngReturnNotSentAfterDefault;
            return tsInQueue.TotalHours >= intHours;
        }
        private string MsgText(CTemplate oTemplate, out string strPrefix, string strError)
        {
            string strText = oTemplate.PText;
            strPrefix = oTemplate.PSubjectPrefix;
            // Placeholders are matched without regard to case, so "%recipients%" is replaced as
            // well.
            strText = CUtil.ReplaceCaseInsensitive(strText, "%Recipients%", this.P_RcptToToString);
            strText = CUtil.ReplaceCaseInsensitive(strText, "%Queued%", this.P_DateQueuedToString);
            strText = CUtil.ReplaceCaseInsensitive(strText, "%Size%", this.P_SizeToString);
            strText = CUtil.ReplaceCaseInsensitive(strText, "%Results%", this.P_RcptToResult2Notify == null ? string.Empty : string.Join(Environment.NewLine,
                this.P_RcptToResult2Notify.Select((r, i) => (this.P_RcptTo2Notify != null && i < this.P_RcptTo2Notify.Count ? MCleanAddr(this.P_RcptTo2Notify[i]) + ": " : string.Empty) + r).ToArray()));
            // An explicit error text wins over P_ErrorInfo, and empty text is used when both are
            // null.
            return CUtil.ReplaceCaseInsensitive(strText, "%Error%", strError ?? this.P_ErrorInfo ?? string.Empty);
        }
        public string MGetMsgTxtDeletedByAdmin(ref string strPrefix)
        {
            // Passes the deleted-by-admin text as the error text, so it fills %Error%.
            return MsgText(moOutgoing.P_MsgTemplateDeletedByAdmin, out strPrefix, this.P_DeletedByAdmin);
        }
        public string MGetMsgTextSent(bool fSendDirect, bool fNotDoneAndDirect, bool fDeleteWhenSent, out string strPrefix, out bool fSendWholeMsg)
        {
            bool fSomeOK = this.P_SmtpResult2NotifyHasAtLeast1Successful;
            // a message removed before its transfer is done did not reach the recipients still pending
            bool fSomeBad = HasResult(this.P_RcptToResult2Notify, false, true) || fNotDoneAndDirect || (fDeleteWhenSent && !this.P_Done);
            // The whole original message is attached only when some recipient failed or could not
            // be reached.
            fSendWholeMsg = fSomeBad;
            // No failures gives the success template; failures with at least one success give the
            // mixed template; failures only give the unsuccessful template.
            CTemplate oTemplate = !fSomeBad ? moOutgoing.P_MsgTemplateSentSucc : fSomeOK ? moOutgoing.P_MsgTemplateSentSuccUnsucc : moOutgoing.P_MsgTemplateSentUnsucc;
            return MsgText(oTemplate, out strPrefix, null);
        }
        public string MGetMsgTextTooBig(int intIspSizeLimit, out string strPrefix)
        {
            // %SizeLimit% is replaced after the shared placeholders, so only this notice can show
            // the size limit.
            return CUtil.ReplaceCaseInsensitive(MsgText(moOutgoing.P_MsgTemplateNotSentTooBig, out strPrefix, null), "%SizeLimit%", CUtil.ShowSize(intIspSizeLimit));
        }
        public string MGetMsgTextSmtpError(out string strPrefix)
        {
            return MsgText(moOutgoing.P_MsgTemplateSmtpError, out strPrefix, null);
        }
        public string MGetMsgTextInQNotSentWarning(out string strPrefix)
        {
            // Fills %Error% with the first temporary-error reply, or the "not available" text when
            // there is none.
            return MsgText(moOutgoing.P_MsgTemplateStillQueued, out strPrefix, this.MSmtpResults_GetFirstTempError(false));
        }
        public string MGetMsgTextGenericNotSent(string strErrMsg, out string strPrefix)
        {
            return MsgText(moOutgoing.P_MsgTemplateNotSentGeneric, out strPrefix, strErrMsg);
        }

        //--------------------------------- FUNCTIONALITY -----------------------------------------
        public bool MDeleteFromQueue()
        {
            // With no file name there is nothing to delete, so it returns false without touching
            // the disk.
            if (string.IsNullOrEmpty(this.P_FileName)) {
                return false;
            }
            try {
                //physical OutQ-file:
                File.Delete(this.P_FileName);
                return true;
            }
            catch (Exception) {
                return false;
            }
        }//MDeleteFromQueue
    }
}
