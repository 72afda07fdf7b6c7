/*
 * Runs a pool of COutDeQ workers that send queued outgoing SMTP messages, and serves each worker
 * its next message through their EGetNextMessage event. The handler locks the queue and keeps a
 * sorted snapshot of it across calls. It hands out the first message that is not done, deleted,
 * frozen or already being sent, and marks it as being sent. When nothing is left it drops the
 * snapshot, so the next call re-reads the queue. MStart sizes and creates the workers and the
 * outgoing log, and MStop or MStopAll make the handler return nothing, while logging, status,
 * error flags and sent counters are passed to the service host.
 */
using System;
using System.Collections.Generic;
using ConfigProg;
using TalneFen;
using System.Threading;
using AsyncClientServerLib.Message;
using RenroLin;
using Pmg.Service.Properties;
using GenUtilC;
using System.Globalization;

namespace Pmg.Service.Tasks
{
    public class COutDeQs
    {
        private CServiceHost moServiceHost;
        /// <summary>
        /// One worker per slot; null before MStart and after MStop.
        /// </summary>
        private COutDeQ[] marrCOutDeQ;

        // reading queue
        private COblavikSmtpMsgs moQueuedSmtpMsgs;
        /// <summary>
        /// Sorted snapshot of the queue, reused by every call until a scan finds nothing eligible
        /// or an error occurs. Messages queued after it was built are seen only once it is cleared.
        /// </summary>
        private COblavikSmtpMsg[] marrOblavikMsgsSorted;
        /// <summary>
        /// Guards the snapshot and the P_BeingSent marks, since several workers call the handler,
        /// each on its own thread.
        /// </summary>
        private object mlockQueue = new object();
        private CPmgConfig moPmgConfig;
        private COutgoing moOutgoing;
        private bool mfStopNow = false;
        private CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;

        /// <summary>
        /// A separate lock, so counter updates do not wait on queue scans.
        /// </summary>
        private object mlockMsgCounter = new object();

        private CLogFile mOutgoingLogFile;

        public COutDeQs(CServiceHost oServiceHost, CPmgConfig oPmgConfig)
        {
            moServiceHost = oServiceHost;
            moQueuedSmtpMsgs = oPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs;
            moPmgConfig = oPmgConfig;
            moOutgoing = oPmgConfig.POutgoing;
            PServersWithErrs = new CServersWithErrs();
        }

        #region Properties
        /// <summary>
        /// The setter only ever raises the host flag; assigning false is ignored, so the flag stays
        /// set once an error is recorded.
        /// </summary>
        public bool PSmtpErrorOccurred
        {
            get { return moServiceHost.PSmtpErrorOccurred; }
            set
            {
                if (value && !moServiceHost.PSmtpErrorOccurred)
                {
                    moServiceHost.PSmtpErrorOccurred = true;
                }
            }
        }

        /// <summary>
        /// Write-only, and sticky in the same way as PSmtpErrorOccurred.
        /// </summary>
        public bool PGenErrorOccurred
        {
            set
            {
                if (value && !moServiceHost.PGenErrorOccurred)
                {
                    moServiceHost.PGenErrorOccurred = true;
                }
            }
        }

        public CServersWithErrs PServersWithErrs
        {
            get;
            private set;
        }
        #endregion Properties

        #region Dynamic Methods
        /// <summary>
        /// False when there is no worker array, as before MStart and after MStop; otherwise true if
        /// any worker reports busy.
        /// </summary>
        public bool PIsBusy
        {
            get
            {
                if (marrCOutDeQ == null) { return false; }
                foreach (COutDeQ oOutDeQ in marrCOutDeQ)
                {
                    if (oOutDeQ != null && oOutDeQ.PIsBusy)
                    { return true; }
                }
                return false;
            }
        }

        /// <summary>
        /// Tells the host only when every worker is idle, and returns the stop flag so the calling
        /// worker can end.
        /// </summary>
        public void MCheckAllIdle(out bool fStopNow)
        {
            // called by OutDeQs when no more message to process
            // check all outDeQ are done working
            if (PIsBusy == false)
            { moServiceHost.MOutDeQAllIdle(); }
            fStopNow = mfStopNow;
        }
        #endregion Dynamic Methods

        #region Static Methods
        /// <summary>
        /// Worker count is 1 without the multitask licence. Otherwise it is P_MaxOutDeQTasks, where
        /// 0 means the number of POP3 tasks capped at 12, a negative value means 1 and anything
        /// above 12 becomes 12. For example, 0 with 5 POP3 tasks gives 5, and 20 gives 12.
        /// </summary>
        public void MStart()
        {
            int intNbToStart;
            if (moPmgConfig.PLicensePmg.P_AllowMultitask == true)
            {
                intNbToStart = moOutgoing.P_MaxOutDeQTasks;
                if (intNbToStart == 0)
                { intNbToStart = Math.Min(moPmgConfig.PPop3Accounts.PintNbPop3Tasks, 12); } // should equal number of incoming tasks
                else if (intNbToStart < 0)
                { intNbToStart = 1; }
                else if (intNbToStart > 12)
                { intNbToStart = 12; }
            }
            else { intNbToStart = 1; }

            // An existing array keeps its length, so a new count applies only after MStop has set
            // the array to null.
            if (marrCOutDeQ == null)
            { marrCOutDeQ = new COutDeQ[intNbToStart]; }

            for (int intT = 0; intT < marrCOutDeQ.Length; intT++)
            {
                marrCOutDeQ[intT] = new COutDeQ(this,moPmgConfig,intT);
                // Every worker's requests go to the one shared handler, which is why that handler
                // locks.
                marrCOutDeQ[intT].EGetNextMessage += new COutDeQ.EventGetNextMessage(COutDeQs_EGetNextMessage);
            }

            MConfigLogging();
        }

        /// <summary>
        /// Unhooks and drops each worker. Exceptions are swallowed per worker, so one failure does
        /// not stop the rest.
        /// </summary>
        public void MStop()
        {
            mfStopNow = true;
            for (int intT = 0; intT < marrCOutDeQ.Length; intT++)
            {
                try
                {
                    marrCOutDeQ[intT].EGetNextMessage -= new COutDeQ.EventGetNextMessage(COutDeQs_EGetNextMessage);
                    marrCOutDeQ[intT] = null;
                }
                catch (Exception) { }
            }
            marrCOutDeQ = null;
        }

        /// <summary>
        /// Only sets the stop flag: workers stay hooked but get null from the handler from then on.
        /// </summary>
        public void MStopAll() { mfStopNow = true; }

        /// <summary>
        /// Outgoing logging is on when the first PLogOutgoing entry is true. If creating the log
        /// fails, the error is logged and flagged and mOutgoingLogFile stays null, which makes
        /// MLogOutbound do nothing.
        /// </summary>
        public void MConfigLogging()
        {
            if (moPmgConfig.POptions.PLogging.PLogOutgoing[0] == true)
            {
                try
                {
                    COptions.CLogging oLogging = moPmgConfig.POptions.PLogging;
                    mOutgoingLogFile = new CLogFile(moPmgConfig.PConfig, oLogging, COptions.CLogging.LogType.Out, oLogging.PLogPeriod);
                }
                catch (Exception ex)
                {
                    // Logged under index -1, which MAddToLog maps to 0.
                    MAddToLog(-1, Resources.GEN_Error + string.Format("Error preparing log for {0}: {1}", "outgoing messages", CUtil.RemoveAllCrLf(ex.Message)), false, PmgServiceMessage.MessageStyle.Explosion);
                    PSmtpErrorOccurred = true; // avoid deleting log files
                    PGenErrorOccurred = true;
                    mOutgoingLogFile = null;
                    return; }
            }
            else
            { mOutgoingLogFile = null; }
        }

        #endregion Static Methods

        #region Public Methods
        /// <summary>
        /// Write errors are logged and flagged but not rethrown, so a logging failure does not
        /// propagate to the caller recording the send.
        /// </summary>
        public void MLogOutbound(int intTaskNumber, string strFrom, string strTo, string strSubject, long intSize)
        {
            if (mOutgoingLogFile != null)
            {
                try
                { mOutgoingLogFile.MLogOutbound(strFrom, strTo, strSubject, intSize); }
                catch (Exception ex)
                {
                    MAddToLog(intTaskNumber, Resources.GEN_Error + string.Format("Error writing log file for {0} message: {1}", "outgoing", CUtil.RemoveAllCrLf(ex.Message)), false, PmgServiceMessage.MessageStyle.Explosion);
                    PSmtpErrorOccurred = true;
                    PGenErrorOccurred = true;
                }
            }
        }

        #endregion Public Methods

        #region Event Handlers
        /// <summary>
        /// The host counters are nullable: the first call turns null into 1 and the given size, and
        /// later calls add to them. Two sends of 100 and 250 bytes give a count of 2 and a size of
        /// 350.
        /// </summary>
        public void MIncrementSentMsgCount(long lngSize)
        {
            lock (mlockMsgCounter)
            {
                if (moServiceHost.PMsgCountSentInSession != null)
                { moServiceHost.PMsgCountSentInSession = moServiceHost.PMsgCountSentInSession + 1; }
                else
                { moServiceHost.PMsgCountSentInSession = 1; }

                if (moServiceHost.PMsgSizeSentInSession != null)
                { moServiceHost.PMsgSizeSentInSession = moServiceHost.PMsgSizeSentInSession + lngSize; }
                else
                { moServiceHost.PMsgSizeSentInSession = lngSize; }
            }
        }


        /// <summary>
        /// Runs on the calling COutDeQ's thread. oOblavikSmtpMsg is null when stopping, when nothing is
        /// eligible, or after an error. The phase code in the log shows which step failed.
        /// </summary>
        private void COutDeQs_EGetNextMessage(int intTaskNumber, out COblavikSmtpMsg oOblavikSmtpMsg)
        {
            // Called by COutDeQ when it's idle and needs something to do.
            // We must be able to serve multiple requests here.

            // get next smtp message in order of date received
            string strPhase = "01";
            try
            {
                if (mfStopNow)
                {
                    oOblavikSmtpMsg = null;
                    return; }
                lock (mlockQueue)
                {
                    bool fSomethingChanged = false;

                    // The host may flag or remove frozen messages here. If it changed anything,
                    // the queue file is written at once, before scanning.
                    moServiceHost.MCheckAndFlagRemoveFrozen(ref fSomethingChanged);
                    if (fSomethingChanged) { MWriteOutQXML(true); }
                    strPhase = "02";
                    // Built only when no snapshot exists, in the configured send order.
                    if (marrOblavikMsgsSorted == null)
                    { marrOblavikMsgsSorted = moQueuedSmtpMsgs.MGetSortedArray(moOutgoing.P_enumSendOrder); }

                    strPhase = "03";
                    if (marrOblavikMsgsSorted != null)
                    {
                        strPhase = "04";
                        foreach (COblavikSmtpMsg oOblavikSmtp in marrOblavikMsgsSorted)
                        {
                            string strErrMsg;
                            // Eligible means not done, not deleted by an admin, not frozen and not
                            // already taken by another worker.
                            if (oOblavikSmtp.P_Done == false
                                && string.IsNullOrEmpty(oOblavikSmtp.P_DeletedByAdmin) == true
                                && oOblavikSmtp.P_IsFrozen == false
                                && oOblavikSmtp.P_BeingSent == false)
                            {
                                // Messages that fail their own error check are skipped and stay in
                                // the snapshot.
                                if (oOblavikSmtp.MCheckForErrors(out strErrMsg)
                                     == COblavikSmtpMsg.ErrOblavikSmtpMsg.OK)
                                {
                                    strPhase = "05";
                                    // Marked while the lock is held, so another worker scanning
                                    // the same snapshot skips this message.
                                    oOblavikSmtp.P_BeingSent = true;
                                    // beinsent will be set false (allowing resend)
                                    // - never if succeeded
                                    // - if PermanentError occurs (dealt with error and keep)
                                    // - if Error/Aborted, after sleep; beinsent set false (retry allowed)
                                    oOblavikSmtpMsg = oOblavikSmtp;
                                    // Tells the host a worker is busy before the message is handed
                                    // out.
                                    moServiceHost.MOutDeQSetBusy();
                                    return; // to deq
                                }
                            }
                        }
                    }
                    strPhase = "06";
                    oOblavikSmtpMsg = null; // tell COutDeQ there is nothing to do
                    // Dropping the snapshot makes the next request rebuild it, which picks up new
                    // messages and those released for retry.
                    marrOblavikMsgsSorted = null;
                } // end of lock
            }
            catch (Exception ex)
            {
                // Phases run from "01", before the lock, to "06", after an empty scan. The host
                // flags are then set directly rather than through the sticky properties.
                MAddToLog(intTaskNumber, Resources.GEN_Error + string.Format("Unexpected error in GetNextMessage ({0}), ex: {1}", strPhase, CUtil.RemoveAllCrLf(ex.Message)), false, PmgServiceMessage.MessageStyle.Explosion);
                moServiceHost.PGenErrorOccurred = true;
                moServiceHost.PSmtpErrorOccurred = true;
                oOblavikSmtpMsg = null;
                // The snapshot is dropped, so the next call starts from a fresh sort.
                marrOblavikMsgsSorted = null;
            }
        }
        #endregion Event Handlers

        #region Routing Methods
        public void MWriteOutQXML(bool fAtOnce)
        {
            moServiceHost.MWriteOutQXML(fAtOnce);
        }


        public void MAddToLog(int intOutQIndex, string strText, bool fAddToPrev, PmgServiceMessage.MessageStyle messStyle)
        {
            // Negative worker indexes, such as the -1 used when the log fails to open, are logged
            // as 0.
            if (intOutQIndex < 0) { intOutQIndex = 0; }
            moServiceHost.MAddToLog(this, PmgServiceMessage.MsgType.Outgoing, intOutQIndex, strText, fAddToPrev, messStyle);
        }

        public void MWriteStatus(string strMsg)
        { moServiceHost.MWriteStatus(strMsg); }

        public void MInitCountdown(bool? fIncrement)
        {
            // Forwarded only when the outgoing workers are not independent of the host's
            // countdown.
            if (moServiceHost.POutDeQIndependant == false)
            { moServiceHost.MInitCountdown(fIncrement); }
        }

        public int PConnectionTimeout
        { get { return moServiceHost.PConnectionTimeout; } }

        #endregion Routing Methods


        #region Servers With Errs Const
        /// <summary>
        /// A set of server names stored in lowercase, so names differing only in case share one
        /// entry; MAdd ignores duplicates and MRemove ignores names not present. Adding "SMTP1" and
        /// then "smtp1" keeps one entry, which MRemove("Smtp1") deletes.
        /// </summary>
        public class CServersWithErrs
        {
            private List<string> mlistServers;
            public CServersWithErrs()
            {
                mlistServers = new List<string>();
            }

            public void MAdd(string strServer)
            {
                strServer = strServer.ToLower();
                if (mlistServers.Contains(strServer) == false)
                { mlistServers.Add(strServer); }
            }

            public void MRemove(string strServer)
            {
                strServer = strServer.ToLower();
                if (mlistServers.Contains(strServer) == true)
                { mlistServers.Remove(strServer); }
            }

        }
        #endregion Servers With Errs Const
    }
}
