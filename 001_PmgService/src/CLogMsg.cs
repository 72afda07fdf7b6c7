/*
 * Gathers timestamped session log lines in separate buffers, each guarded by its own lock object:
 * one control list, twelve inbound task lists, one outgoing queue list and twelve outgoing send
 * lists. At the end of a session, MPrep either discards everything or renders the buffers into one
 * text and moves their contents aside as a backup. MSend then delivers that text in one of two
 * ways: by mail, either waiting for a direct send or handing it to the outgoing queue, or as a
 * file on disk. Success commits by dropping the backup, while a failure or timeout puts the
 * backed-up lines in front of newer ones, so they reappear in the next session's text.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.IO;
using System.Linq;
using System.Text;
using ConfigProg;
using TalneFen;
using RenroLin;

using Pmg.Service.Properties;

namespace Pmg.Service
{
    public class CLogMsg
    {
        /// <summary>
        /// When session logs are always written to disk the first prefix is used, otherwise the
        /// second; CleanoutSessionLogs picks its search pattern and limits from the same setting.
        /// </summary>
        private const string FILEPREFIX_AlwaysWrite = "PmgLog";
        private const string FILEPREFIX_WriteOnErrorOnly = "PmgLog_";

        public CLogMsg(CServiceHost oServHost, CPmgConfig oPmgConfig, string strRecips, LogType logType)
        {
            mServiceHost = oServHost;
            moPmgConfig = oPmgConfig;
            PRecips = strRecips;
            mlogType = logType;
            // Builds the empty buffers; MAdd depends on every list and on both twelve-slot arrays
            // being filled.
            ClearAllLists();
        }

        public string PRecips { private get; set; }

        public void MAdd(AsyncClientServerLib.Message.PmgServiceMessage.MsgType messType, int taskIndex, string strMsg, bool fAppendToPrevious)
        {
            if (messType == AsyncClientServerLib.Message.PmgServiceMessage.MsgType.InboundLog) {
                // Task indexes outside 0 to 11 are dropped silently, because the per-task arrays
                // hold twelve lists; the other message kinds ignore taskIndex.
                if (taskIndex < 0 || taskIndex >= 12)
                    return;
            }
            if (messType == AsyncClientServerLib.Message.PmgServiceMessage.MsgType.OutSendLog) {
                if (taskIndex < 0 || taskIndex >= 12)
                    return;
            }
            List<string> currList;
            object objLockUsed;
            // Each message kind maps to its list and lock object; any kind not listed returns
            // without recording.
            switch (messType) {
                case AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog:
                    currList = mlogControl;
                    objLockUsed = mlockControl;
                    break;
                case AsyncClientServerLib.Message.PmgServiceMessage.MsgType.InboundLog:
                    currList = mlogInbound[taskIndex];
                    objLockUsed = mlockInbound;
                    break;
                case AsyncClientServerLib.Message.PmgServiceMessage.MsgType.OutQueueLog:
                    currList = mlogOutQ;
                    objLockUsed = mlockOutQ;
                    break;
                case AsyncClientServerLib.Message.PmgServiceMessage.MsgType.OutSendLog:
                    currList = mlogOutSend[taskIndex];
                    objLockUsed = mlockOutSend;
                    break;
                default:
                    return;
            }

            lock (objLockUsed) { Add2List(currList, strMsg, fAppendToPrevious); }
        }

        private void Add2List(List<string> currList, string strMsg, bool fAppendToPrevious)
        {
            lock (currList)
            {
                // Keeps a list near 10000 entries: once more than 10000 are held, the oldest 2000
                // are dropped and a marker is put first. For example, 10001 entries become 8001,
                // then 8002 with the marker, then 8003 after this message.
                if (currList.Count > 10000)
                {
                    currList.RemoveRange(0, 2000);
                    currList.Insert(0, "<Truncated - excessive length>");
                }
                // Appending joins the text to the last entry without a new timestamp. When the
                // list is empty, the message starts a new line instead.
                if (fAppendToPrevious && currList.Count > 0)
                {
                    currList[currList.Count - 1] = currList[currList.Count - 1] + strMsg;
                }
                else
                {
                    strMsg = string.Format("[{0:HH:mm}] {1}", DateTime.Now, strMsg);
                    currList.Add(strMsg);
                }
            }
        }

        public void MPrep(bool fSendLogMsg, string strErrTag)
        {
            // The error tag is kept for the mail subject and the disk file name. When sending is
            // requested, the text is rendered first, and BeginTrans then moves the buffered lines
            // into the backup. Lines added after this point therefore go to fresh lists and are
            // not part of this message. Otherwise all buffered lines are discarded and MSend will
            // do nothing.
            mstrErrTag = strErrTag;
            if (fSendLogMsg)
            {
                mstrPreppedText = LogMsgMake();
                BeginTrans();
            }
            else
            {
                mstrPreppedText = string.Empty;
                ClearAllLists();
            }
        }
        public void MSend()
        {
            // Nothing was prepared, so there is nothing to deliver.
            if (string.IsNullOrEmpty(mstrPreppedText))
            {
                return;
            }
            bool fInternal = false;
            switch (mlogType)
            {
                case LogType.InternalRecips: fInternal = true; break;
                case LogType.ExternaRecips: fInternal = false; break;
                // Disk mode writes the text, which commits inside LogMsgContentsToDisk, then
                // clears the prepared text and every buffer. Since BeginTrans moved nothing aside
                // in this mode, lines added since MPrep are cleared too.
                case LogType.ToFile: LogMsgContentsToDisk(); mstrPreppedText = string.Empty; ClearAllLists(); return;
                default: return;
            }

            // One sender is created on first use, with its two completion events subscribed once;
            // later calls reuse it and only clear its message list.
            if (moPop3SendLog == null)
            {
                moPop3SendLog = new RenroLin.C_Pop3AccountRebex();
                moPop3SendLog.ESendMsgDone += MoPop3SendLog_ESendMsgDone;
                moPop3SendLog.ESendMsgsDone += MoPop3SendLog_ESendMsgsDone;
            }
            moPop3SendLog.M_MsgClear();
            int iMsgId = moPop3SendLog.M_MsgAdd("<>", PRecips);
            moPop3SendLog.M_MsgSetFrom(iMsgId, moPmgConfig.POptions.PLogging.PLogMsgFromAddr);
            moPop3SendLog.M_MsgSetTo(iMsgId, PRecips);
            moPop3SendLog.M_MsgSetSubject(iMsgId, "BELBEDOR MailGate Session Log message" + mstrErrTag);
            moPop3SendLog.M_MsgSetBody(iMsgId, mstrPreppedText);

            // Internal recipients always go directly to the internal mail server. External
            // recipients also go directly when the outgoing settings have neither P_TakeCareOf nor
            // PAllowSendingOnly set; otherwise the message is handed to the outgoing queue.
            bool fStdServer = (fInternal || (!moPmgConfig.POutgoing.P_TakeCareOf && !moPmgConfig.POutgoing.PAllowSendingOnly));
            string strResultingAction = (fInternal ? string.Format("Sending session log.", PRecips) : string.Format("Sending session log message to remote destination: {0}.", PRecips));
            if (fStdServer)
            {
                var oIntMailServ = moPmgConfig.PInternalMailServer;
                string strServerResponse = string.Empty;
                // The event is created before the send starts, as the completion handler that
                // sets it may run before M_SendMsgColl returns.
                mSendCompleted = new ManualResetEvent(false);
                // On a true result, the final outcome is left to ESendMsgsDone, which commits or
                // restores and then signals mSendCompleted. The false branch instead logs the
                // error with the server response and restores the lines.
                if (moPop3SendLog.M_SendMsgColl(oIntMailServ.P_strSendIncomingTo, oIntMailServ.P_intSendIncomingToPort, oIntMailServ.P_enumUseSSL,
                    oIntMailServ.P_strSmtpLogin, oIntMailServ.P_strSmtpPwd, oIntMailServ.P_enumSmtpAuth, 60, ref strServerResponse))
                {
                    if (!fInternal)
                    {
                        // Only external sends note the action in the control log; an internal send
                        // just shows a status line.
                        mServiceHost.MAddToLog(this, AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog, 0,
                            strResultingAction, false, AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle.Normal, false);
                    }
                    mServiceHost.MWriteStatus("Sending session log...");
                    // The wait allows 61000 ms, which is the 60 s send timeout plus 1 s.
                    bool fWaitTimeOut = !mSendCompleted.WaitOne(1 * 60 * 1000 + 1000);
                    mServiceHost.MWriteStatus(string.Empty);
                    if (fWaitTimeOut)
                    {
                        // No completion signal arrived within the wait, so the backed-up lines are
                        // restored to appear in the next session log.
                        Rollback();
                        return;
                    }
                }
                else
                {
                    mServiceHost.MAddToLog(this, AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog, 0,
                            Resources.GEN_Error + strResultingAction + " Server response: " + strServerResponse, false,
                            AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle.Error);
                    Rollback();
                    return;
                }
            }
            else
            {
                mServiceHost.MAddToLog(this, AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog, 0,
                        strResultingAction + " (OutQ)", false, AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle.Normal);
                mServiceHost.M_PutMsgIntoQoutQ("Session log message", moPop3SendLog, iMsgId);
                // The backup is committed as soon as the message is queued; this path does not
                // wait on mSendCompleted.
                CommitTrans();
            }
        }
        private string LabelIntExt()
        {
            // Label for the completion messages: Local or Remote, and empty in disk mode.
            switch(mlogType)
            {
                case LogType.InternalRecips: return "Local";
                case LogType.ExternaRecips: return "Remote";
                default: return string.Empty;
            }
        }

        private void MoPop3SendLog_ESendMsgDone(bool fOK, int intNb, string strServerResponse)
        {
            // Reports a per-message failure only; committing or restoring is left to
            // ESendMsgsDone.
            if (!fOK)
            {
                mServiceHost.MAddToLog(this, AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog, 0, Resources.GEN_Error +
                  string.Format("Problem sending Session Log message ({0}): {1}", LabelIntExt(), strServerResponse), false, AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle.Error);
            }
        }

        private void MoPop3SendLog_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg)
        {
            try
            {
                // Commits on success and restores otherwise. An exception while doing so falls
                // back to a restore, which may itself fail silently. The finally block always
                // releases the wait in MSend.
                if (fOK)
                {
                    CommitTrans();
                    if (moPmgConfig.POptions.PfDebug)
                    {
                        mServiceHost.MAddToLog(this, AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog, 0,
                            Resources.GEN_Debug + string.Format("Session Log message sent ({0})", LabelIntExt()), false,
                            AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle.Debug, false);
                    }
                }
                else { Rollback(); }
            }
            catch (Exception)
            {
                try { Rollback(); }
                catch (Exception) { }
            }
            finally
            {
                mSendCompleted.Set();
            }
        }

        private void ClearAllLists()
        {
            // Replaces every buffer with new empty lists, twelve for each task array; the backups
            // and the transaction flag are left as they are.
            lock (mlockControl) { mlogControl = new List<string>(); }
            lock (mlockInbound)
            {
                mlogInbound = new List<string>[12];
                for (int i = 0; i < mlogInbound.Length; i++) { mlogInbound[i] = new List<string>(); }
                mlogOutSend = new List<string>[12];
                for (int i = 0; i < mlogOutSend.Length; i++) { mlogOutSend[i] = new List<string>(); }
            }
            lock (mlockOutQ) { mlogOutQ = new List<string>(); }
                
        }
        private void LogMsgContentsToDisk()
        {
            try
            {
                string strLogPath;
                // Nothing is written when the log directory cannot be found or created, yet
                // CommitTrans still runs in finally. Old files are pruned before the new one is
                // written, so the new file never counts against the limits.
                if (moPmgConfig.PConfig.MCheckCreateLogDir(out strLogPath))
                {
                    CleanoutSessionLogs(strLogPath);
                    // Turns the error tag into a file name suffix. For a tag of " (Err/POP3)", the
                    // trim gives Err/POP3, removing slashes gives ErrPOP3, and the suffix becomes
                    // _ErrPOP3; an empty tag adds no suffix.
                    string strErrTag2 = mstrErrTag.Trim(new char[] { ' ', '(', ')' });
                    strErrTag2 = strErrTag2.Replace("/", string.Empty);
                    if (!string.IsNullOrEmpty(strErrTag2)) { strErrTag2 = "_" + strErrTag2; }
                    string strPrefixTag = (moPmgConfig.POptions.PLogging.PSessionLogToDisk ? FILEPREFIX_AlwaysWrite : FILEPREFIX_WriteOnErrorOnly);
                    strPrefixTag += "{0:yyyy-MM-dd}_{0:HHmm}{1}.txt";

                    // Yields, for example, PmgLogYYYY-MM-DD_HHmm_ErrPOP3.txt in always-write mode,
                    // or the PmgLog_ form otherwise. A second write within the same minute and tag
                    // overwrites the file, since append is false.
                    var filePath = Path.Combine(strLogPath, string.Format(strPrefixTag, DateTime.Now, strErrTag2));
                    using (var file = new StreamWriter(filePath, false, Encoding.Default))
                    {
                        file.Write(mstrPreppedText);
                    }
                }
            }
            catch (Exception)
            {
            }
            finally { CommitTrans(); }
        }

        /// <summary>
        /// Get rid of files containing logs, depending on parameters set on configuration file.
        /// </summary>
        private void CleanoutSessionLogs(string strLogPath)
        {
            // Always-write mode keeps files of any age, up to 2000 MiB in total (2,097,152,000
            // bytes). Error-only mode also removes files older than 30 days and caps the total at
            // 100 MiB (104,857,600 bytes).
            int intMaxNbDays;
            long i64MaxTotalSize;
            string strFileType;
            if (moPmgConfig.POptions.PLogging.PSessionLogToDisk)
            {
                intMaxNbDays = 0;
                i64MaxTotalSize = 2000L * 1024 * 1024;
                strFileType = FILEPREFIX_AlwaysWrite+ "*.txt";
            }
            else
            {
                intMaxNbDays = 30;
                i64MaxTotalSize = 100L * 1024 * 1024;
                strFileType = FILEPREFIX_WriteOnErrorOnly+ "*.txt";
            }
            try
            {
                DirectoryInfo oDirInfo = new DirectoryInfo(strLogPath);
                var i64CurrLogDirSize = oDirInfo.GetFiles(strFileType).Sum(fi => fi.Length);
                if (i64CurrLogDirSize == 0)
                {
                    return;
                }
                // With an age limit set, the sorted pass always runs; with none, only an oversized
                // total triggers it.
                if ((i64CurrLogDirSize > i64MaxTotalSize) || (intMaxNbDays > 0))
                {
                    var fiSorted = oDirInfo.GetFiles(strFileType).OrderBy(f => f.LastWriteTime).ToList();
                    if (fiSorted == null || fiSorted.Count == 0)
                    {
                        return;
                    }
                    // Removes files oldest-first by last write time while the total exceeds the
                    // cap or the oldest remaining file is past the age limit. For example, in
                    // error-only mode with a 40-day-old file, then a 5-day-old one and a small
                    // total, only the first goes. Each pass drops the head of the list even when
                    // deletion fails, so the loop ends at the latest when the list is empty.
                    while((i64CurrLogDirSize > i64MaxTotalSize) ||
                        (intMaxNbDays > 0 && fiSorted[0].LastWriteTime.AddDays(intMaxNbDays) < DateTime.Now))
                    {
                        try {
                            fiSorted[0].Delete();
                            i64CurrLogDirSize -= fiSorted[0].Length;
                        }
                        catch (Exception) {
                        }
                        finally { fiSorted.RemoveAt(0); }
                        if(fiSorted.Count==0)
                            break;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void BeginTrans()
        {
            // Disk mode only sets the flag, so that CommitTrans has something to clear; no backup
            // is taken.
            if (mlogType == LogType.ToFile) { mfIntransAction = true; return; }
            lock (mlockControl)
            {
                // Each live list is copied into its backup and then emptied. New lines written
                // during a send thus collect separately, and Rollback can restore the copied ones
                // ahead of them.
                mlogControlBack = new List<string>(mlogControl);
                mlogControl.Clear();
            }

            lock (mlockInbound)
            {
                mlogInboundBack = new List<string>[12];
                for (int i = 0; i < mlogInbound.Length; i++){
                    mlogInboundBack[i] = new List<string>(mlogInbound[i]);
                    mlogInbound[i].Clear();
                }
            }
            lock (mlockOutQ)
            {
                mlogOutQBack = new List<string>(mlogOutQ);
                mlogOutQ.Clear();
            }
            lock (mlockOutSend)
            {
                mlogOutSendBack = new List<string>[12];
                for (int i = 0; i < mlogOutSend.Length; i++){
                    mlogOutSendBack[i] = new List<string>(mlogOutSend[i]);
                    mlogOutSend[i].Clear();
                }
            }
            mfIntransAction = true;
        }
        private void CommitTrans()
        {
            // Commit and rollback do nothing outside a transaction, so a second call is a no-op.
            if (!mfIntransAction) { return; }
            lock (mlockControl) { mlogControlBack = null; }
            lock (mlockInbound) { mlogInboundBack = null; }
            lock (mlockOutQ) { mlogOutQBack = null; }
            lock (mlockOutSend) { mlogOutSendBack = null; }

            mfIntransAction = false;
        }
        private void Rollback()
        {
            if (!mfIntransAction) { return; }
            lock (mlockControl)
            {
                // Backed-up lines go in front of lines added during the send, keeping time order:
                // backup [a, b] and live [c] become [a, b, c].
                mlogControl.InsertRange(0, mlogControlBack);
            }
            mlogControlBack = null;

            lock (mlockInbound)
            {
                for (int i = 0; i < mlogInbound.Length; i++)
                {
                    mlogInbound[i].InsertRange(0, mlogInboundBack[i]);
                }
            }
            mlogInboundBack = null;

            lock (mlockOutQ)
            {
                mlogOutQ.InsertRange(0,mlogOutQBack);
            }
            mlogOutQBack = null;

            lock (mlockOutSend)
            {
                for (int i = 0; i < mlogOutSend.Length; i++)
                {
                    mlogOutSend[i].InsertRange(0, mlogOutSendBack[i]);
                }
            }
            mlogOutSendBack = null;

            mfIntransAction = false;
        }

        public void MAllInboundEndWithDone()
        {
            // Runs in debug mode only. For each inbound task, the last line, skipping one trailing
            // debug line, must end with Done or contain the error marker or LOGIN-DELAY. The first
            // task that fails this is reported by its 1-based number, both error flags are set and
            // checking stops. Empty task lists are skipped, as is a list whose only line is a
            // debug line, since the index then drops to -1.
            if (moPmgConfig.POptions.PfDebug)
            {
                for (int i = 0; i < mlogInbound.Length; i++)
                {
                    int intIndexLast = (mlogInbound[i].Count) - 1;
                    if (intIndexLast >= 0 && (mlogInbound[i][intIndexLast].IndexOf( Resources.GEN_Debug, 0) >= 0))
                    {
                        intIndexLast -= 1;
                    }
                    if ((intIndexLast >= 0) &&
                        !(mlogInbound[i][intIndexLast].EndsWith(Resources.GEN_Done, StringComparison.InvariantCultureIgnoreCase) ||
                        (mlogInbound[i][intIndexLast].IndexOf(Resources.GEN_Error, 0) >= 0 ||
                        (mlogInbound[i][intIndexLast].IndexOf("LOGIN-DELAY", StringComparison.InvariantCultureIgnoreCase) >= 0))))
                    {
                        mServiceHost.MAddToLog(this, AsyncClientServerLib.Message.PmgServiceMessage.MsgType.ControlLog, 0,
                            Resources.GEN_Error + string.Format("POP3 Task not correctly terminated ({0}).",i+1), false, AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle.Error);
                        mServiceHost.PPop3ErrorOccurred = true;
                        mServiceHost.PGenErrorOccurred = true;
                        return;
                    }

                }
            }
        }

        private string LogMsgMake()
        {
            // Sections come in this order: the control lines, present even when empty, then each
            // non-empty inbound task, the outgoing queue and each non-empty outgoing send task,
            // with tasks numbered from 1. Headings end with CRLF, while the joined lines use
            // Environment.NewLine.
            string strRes = Resources.SESS_Log + "\r\n========================================\r\n";
            try
            {
                lock (mlockControl)
                {
                    strRes += string.Join(Environment.NewLine,mlogControl.ToArray()) + Environment.NewLine + Environment.NewLine;
                }
                lock (mlockInbound)
                {
                    for (int i = 0; i < mlogInbound.Length; i++)
                    {
                        if (mlogInbound[i] != null && mlogInbound[i].Count > 0)
                        {
                            strRes += Resources.SESS_Inbound + string.Format(" [{0}]", i + 1) + "\r\n========================================\r\n";
                            strRes += string.Join(Environment.NewLine,mlogInbound[i].ToArray()) + Environment.NewLine;
                            strRes += Environment.NewLine;
                        }
                    }
                }
                lock (mlockOutQ)
                {
                    if (mlogOutQ != null && mlogOutQ.Count > 0)
                    {
                        strRes += Resources.SESS_Outbound + "\r\n========================================\r\n";
                        strRes += string.Join(Environment.NewLine,mlogOutQ.ToArray()) + Environment.NewLine;
                        strRes += Environment.NewLine;
                    }
                }
                lock (mlockOutSend)
                {
                    for (int i = 0; i < mlogOutSend.Length; i++)
                    {
                        if (mlogOutSend[i] != null && mlogOutSend[i].Count > 0)
                        {
                            strRes += Resources.SESS_OutSend + string.Format(" [{0}]", i + 1) + "\r\n========================================\r\n";
                            strRes += string.Join(Environment.NewLine,mlogOutSend[i].ToArray()) + Environment.NewLine;
                            strRes += Environment.NewLine;
                        }
                    }
                }
            }
            catch (Exception oEx)
            {
                // The text gathered so far is still returned with the error appended, so MPrep
                // always gets a non-empty text.
                return strRes + "\r\nException in LogMsgMake: " + oEx.Message + "\r\n";
            }
            return strRes;
        }

        /// <summary>
        /// Selects how MSend delivers: mail to internal recipients, mail to external recipients, or
        /// a file on disk.
        /// </summary>
        public enum LogType { InternalRecips, ExternaRecips, ToFile }

                private CServiceHost mServiceHost;
        private CPmgConfig moPmgConfig;
        private LogType mlogType;

        private object mlockControl = new Object();
        private List<string> mlogControl;
        private object mlockInbound = new Object();
        /// <summary>
        /// Twelve lists indexed by task from 0 to 11; the 1-based number appears only in the
        /// rendered text.
        /// </summary>
        private List<string>[] mlogInbound;
        private object mlockOutQ = new object();
        private List<string> mlogOutQ;
        private object mlockOutSend = new object();
        private List<string>[] mlogOutSend;

        private string mstrPreppedText;
        private string mstrErrTag;
        private C_Pop3AccountRebex moPop3SendLog;
        /// <summary>
        /// Created afresh before each direct send, and set by ESendMsgsDone to release the wait in
        /// MSend.
        /// </summary>
        private ManualResetEvent mSendCompleted;
        
        #region Commit/rollback management

        /// <summary>
        /// True between BeginTrans and the next CommitTrans or Rollback. The backups below are
        /// non-null only while it is true, except in disk mode, where none are taken.
        /// </summary>
        private bool mfIntransAction;
        private List<string> mlogControlBack;
        private List<string>[] mlogInboundBack;
        private List<string> mlogOutQBack;
        private List<string>[] mlogOutSendBack;

        #endregion Commit/rollback management
    }
}
