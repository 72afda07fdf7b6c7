/*
 * Keeps an outgoing SMTP queue: it copies messages from a POP3 connection into the queue folder
 * and list, and it runs maintenance passes over the queued messages on a thread-pool thread. Each
 * pass first applies administrator delete and freeze requests. It then goes through the queued
 * entries, builds at most one sender notification and possibly an archive copy for each, sends
 * them through the internal mail server, and finally deletes the entry, moves it to the error
 * subfolder or keeps it for the next pass. Queue changes raise mfNeedWrOutQXml or start the
 * one-shot timer. The timer handler writes the queue to XML through a .new file and then rotates
 * the files to .xml and .old.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Globalization; 
using System.Timers; 
using System.Threading;
using GenUtilB;
using GenUtilC;
using AsyncClientServerLib.Message;
using LannoLix;
using TalneFen;
using RenroLin;
using ConfigProg;
using Pmg.Service.Tasks;
using Pmg.Service.Properties;

namespace Pmg.Service
{
    public class COutQMaint
    {
        /// <summary>
        /// Captures the UI culture of the thread that builds this instance. NotifyPrep assigns it
        /// to the pool thread, so resource strings looked up during a pass use the same language.
        /// </summary>
        CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;
        /// <summary>
        /// Set in MCheckQueueMaint before work is queued and cleared in NotifyPrep's finally block.
        /// While it is set, further maintenance requests return at once. It is a plain bool that is
        /// checked and then set.
        /// </summary>
        private bool mfDoingManagement; 
        private CServiceHost moServiceHost;
        private COutgoingTemp moOutgoingTemp;
        private COblavikSmtpMsgs moQueuedSmtpMsgs;
        private COutgoing moOutgoing;
        private COptions moOptions;
        private CInternalMailServer moInternalMailServer;
        private CSmtpAddresses moSmtpAdresses;
        public string PTraceFile { get; private set; }
        /// <summary>
        /// One-shot timer (AutoReset is false) whose Elapsed handler writes the queue XML.
        /// MWriteOutQXML starts it and the handler stops it, so Enabled means a write is pending.
        /// </summary>
        private System.Timers.Timer timerWriteQutQ;
        /// <summary>
        /// Raised by any notification step that changes a queue entry. NotifyPrep checks it after
        /// the pass, asks for an XML write and clears it.
        /// </summary>
        private bool mfNeedWrOutQXml;
        /// <summary>
        /// Set while timerWriteQutQ_Elapsed is writing. A second entry into the handler during that
        /// time, from the timer or from MWriteOutQXMLNow, returns without writing.
        /// </summary>
        private bool mfWritingXML;
        /// <summary>
        /// Delay in seconds; MWriteOutQXML multiplies it by 1000 for the timer interval (3 s here,
        /// 20 s for the long delay).
        /// </summary>
        int TIM_WriteXML_Short = 3;
        int TIM_WriteXML_Long = 20;
        /// <summary>
        /// Held while the administrator request object is built and its file is handed to
        /// MKillXmlFile, so two callers of MCheckAndFlagRemoveFrozen never do that part at the same
        /// time.
        /// </summary>
        private object mlockCheckAndFlagRemoveFrozen = new object();

        /// <summary>
        /// Caches the configuration sub-objects used by every method. The timer is created stopped
        /// and gets no interval until MWriteOutQXML first starts it.
        /// </summary>
        public COutQMaint(CServiceHost oServiceHost, CPmgConfig oPmgConfig)
        {
            moServiceHost = oServiceHost;
            moOptions = oPmgConfig.POptions;
            moOutgoing = oPmgConfig.POutgoing;
            moInternalMailServer = oPmgConfig.PInternalMailServer;
            moOutgoingTemp = oPmgConfig.PServiceData.POutgoingTemp;
            moQueuedSmtpMsgs = oPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs;
            moSmtpAdresses = oPmgConfig.PSmtpAddresses;

            // timer - write out queue 
            timerWriteQutQ = new System.Timers.Timer();
            timerWriteQutQ.Elapsed += new System.Timers.ElapsedEventHandler(timerWriteQutQ_Elapsed);
            timerWriteQutQ.AutoReset = false;
            timerWriteQutQ.Stop();

            // Debug Trace
            PTraceFile = (this.moOptions.PfInboundSmtpNotifyTrace) ? string.Format(this.moOptions.PstrInboundSmtpTraceFile, "-OutQNotify") : string.Empty;
        }
                
        /// <summary>
        /// Moves message iMsg from the POP3 connection into the outgoing queue. It saves the
        /// message to a new file in the queue folder, creates an entry with that file, its size,
        /// MAIL FROM, the single RCPT TO and the subject, adds the entry to the list and schedules
        /// an XML write. Only then does it remove the message from the connection. Any failure
        /// logs, sets the service host's error flags and leaves the POP3 message where it is.
        /// </summary>
        public void M_PutIntoQutQ(string strTag, C_Pop3AccountRebex oPop3Connection, int iMsg)
        {
            // Read before any check so every log line below can name the recipient.
            string strMail = oPop3Connection.M_MsgGetRcptTo(iMsg);

            try
            {
                // If the queue folder cannot be made available, nothing is saved and the POP3
                // message stays for a later attempt.
                moOutgoing.MCheckDir();
            }
            catch (Exception ex)
            {
                AddToLog(Resources.GEN_Error + String.Format("queue Bounce Message for {0} / " + "create folder for outgoing queue: {1}", strMail, CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.standard);
                moServiceHost.PSmtpQErrorOccurred = true;
                moServiceHost.PGenErrorOccurred = true;
                return;
            }

            Int32 intQueueSize = moQueuedSmtpMsgs.P_List.Count;
            // The limit is twice the configured maximum, and only a count strictly above it
            // rejects. With a maximum of 50 the limit is 100: at 100 queued the message is still
            // accepted (giving 101), at 101 it is refused.
            Int32 intQueueMax = 2*moOutgoing.P_lngMaxQueueLen;
            if (intQueueSize > intQueueMax)
            {
                AddToLog(Resources.GEN_Error + String.Format(Resources.OUTQM_QueueFull, strTag, strMail, intQueueSize), PmgServiceMessage.MessageStyle.standard);
                moServiceHost.PSmtpQErrorOccurred = true;
                return;
            }

            // Declared outside the try so the catch block can delete a file that was saved before
            // the failure.
            String strFileName = null;
            try
            {
                strFileName = CSmtpClientConnParms.MFileNameForNewOblavikMsg(moOutgoing.P_OutQFolder);
                oPop3Connection.M_MsgSaveMsg(iMsg, strFileName);
                COblavikSmtpMsg oOblavikSmtMsg = new COblavikSmtpMsg(moOutgoing);
                oOblavikSmtMsg.P_FileName = strFileName;
                // The size is taken from the saved file on disk, not from the POP3 message.
                oOblavikSmtMsg.P_Size = new FileInfo(strFileName).Length;
                oOblavikSmtMsg.P_MailFrom = oPop3Connection.M_MsgGetMailFrom(iMsg);
                oOblavikSmtMsg.M_RcptToAdd(CInetMail.PutSmtpAddressInBrackets(strMail));
                oOblavikSmtMsg.P_MessageSubject = oPop3Connection.M_MsgGetSubject(iMsg);
                moQueuedSmtpMsgs.MAdd(oOblavikSmtMsg);

                // The entry is in the list and a short-delay write is scheduled before the source
                // message is removed from the POP3 connection.
                MWriteOutQXML(true);
                oPop3Connection.M_MsgRemove(iMsg);
                // don't send to archive folder, as original message has been addressed to the archive folder already.

                AddToLog(string.Format(Resources.OUTQM_PutInOutQ, strTag, strMail), PmgServiceMessage.MessageStyle.info);
            }
            catch (Exception ex)
            {
                AddToLog(Resources.GEN_Error + String.Format("queue '{0}'-Message for {1}: {2}", strTag, strMail, CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.standard);
                // Best-effort removal of the file written for this message; errors during the
                // cleanup are swallowed so the error flags below are still set.
                try
                { if (!String.IsNullOrEmpty(strFileName) && File.Exists(strFileName)) File.Delete(strFileName); }
                catch (Exception) { } // ignore errors
                moServiceHost.PSmtpQErrorOccurred = true;
                moServiceHost.PGenErrorOccurred = true;
            }
        }

        /// <summary>
        /// Starts a maintenance pass on the thread pool and returns at once. Nothing is queued if a
        /// pass is already running or the queue is null or empty.
        /// </summary>
        public void MCheckQueueMaint()
        {
            if (mfDoingManagement) {return;}
            if (moQueuedSmtpMsgs == null || moQueuedSmtpMsgs.P_List.Count == 0)
            {
                return;
            }
            // Set before queuing, so calls arriving while the work item waits also return early.
            mfDoingManagement = true;
            ThreadPool.QueueUserWorkItem(new WaitCallback(NotifyPrep));
        }

        private void NotifyPrep(Object threadContext)
        {
            try
            {
                Thread.CurrentThread.CurrentUICulture = mcurrCult; 

                // Administrator delete and freeze requests are applied before DoOutQManagement, so
                // this pass already sees the new P_DeletedByAdmin and P_FreezeUntil values.
                MCheckAndFlagRemoveFrozen(ref mfNeedWrOutQXml);

                DoOutQManagement();

                if (mfNeedWrOutQXml)
                {
                    // The write is requested through the service host rather than through this
                    // class's own timer.
                    moServiceHost.MWriteOutQXML(true);
                    mfNeedWrOutQXml = false;
                }
            }
            catch (Exception ex)
            {
                AddToLog(Resources.GEN_Error + String.Format("Unexpected error in OutQManagement.NotifyPrep. "+"ex: {0}", CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.standard);
                moServiceHost.PGenErrorOccurred = true;
                moServiceHost.PSmtpQErrorOccurred = true;
            }
            finally
            {
                // Cleared even after an exception, otherwise MCheckQueueMaint would never start
                // another pass.
                mfDoingManagement = false;
            }
        }

        /// <summary>
        /// Loads pending administrator requests through CMsgsToDeleteFreeze. If both lists are null
        /// it returns without touching the flag. The caller's flag is combined with |=, so a true
        /// already set is never cleared here.
        /// </summary>
        public void MCheckAndFlagRemoveFrozen(ref bool fNeedWrOutQXml)
        {
            CMsgsToDeleteFreeze oMsgsToDeleteFreeze;
            string strXmlFile;
            lock (mlockCheckAndFlagRemoveFrozen)
            {
                oMsgsToDeleteFreeze = new CMsgsToDeleteFreeze(moOutgoing);
                if (oMsgsToDeleteFreeze.PMsgsToDelete == null && oMsgsToDeleteFreeze.PMsgsToFreeze == null)
                {
                    return;
                }
                // MKillXmlFile is called inside the lock after the lists have been read. The
                // status changes below run outside the lock.
                oMsgsToDeleteFreeze.MKillXmlFile(out strXmlFile);
            }

            fNeedWrOutQXml |= SetRemovedByAdminStatus(oMsgsToDeleteFreeze.PMsgsToDelete);
            fNeedWrOutQXml |= SetFreezeUnfreezeStatus(oMsgsToDeleteFreeze.PMsgsToFreeze);
        }

        /// <summary>
        /// Writes the administrator's name into P_DeletedByAdmin for each request whose file key
        /// matches a queue entry. It returns true for any non-empty list, even if no key matched:
        /// two requests with no match still return true. A null list returns false.
        /// </summary>
        private bool SetRemovedByAdminStatus(List<CMsgToDelete> listToDelete)
        {
            bool fNeedWrOutQXml = false; 
            if (listToDelete != null)
            {
                foreach (CMsgToDelete oMsgToDelete in listToDelete)
                {
                    var oOblavikSmtpMsg = moQueuedSmtpMsgs.FindItem(oMsgToDelete.P_FileKey);
                    if (oOblavikSmtpMsg != null)
                    {
                        oOblavikSmtpMsg.P_DeletedByAdmin = oMsgToDelete.P_Admin;
                    }
                    fNeedWrOutQXml = true;
                }
            }
            return fNeedWrOutQXml;
        }

        /// <summary>
        /// Applies freeze requests to matching entries. DateTime.MinValue means unfreeze and sets
        /// P_FreezeUntil to null; any other date is copied. Entries already flagged for
        /// administrator deletion are skipped, but any non-empty list still returns true.
        /// </summary>
        private bool SetFreezeUnfreezeStatus(List<CMsgToFreeze> listToFreezeUnfreeze)
        {
            bool fNeedWrOutQXml = false;
            if (listToFreezeUnfreeze != null)
            {
                foreach (CMsgToFreeze oMsgToFreeze in listToFreezeUnfreeze)
                {
                    var oOblavikSmtpMsg = moQueuedSmtpMsgs.FindItem(oMsgToFreeze.P_FileKey);
                    if (oOblavikSmtpMsg != null && string.IsNullOrEmpty(oOblavikSmtpMsg.P_DeletedByAdmin)) // don't change when to be deleted in addition
                    {
                        if (oMsgToFreeze.P_FreezeUntil == DateTime.MinValue) // unfreeze
                        {
                            oOblavikSmtpMsg.P_FreezeUntil = null;
                        }
                        else
                        {
                            oOblavikSmtpMsg.P_FreezeUntil = oMsgToFreeze.P_FreezeUntil;
                        }
                    }
                    fNeedWrOutQXml = true;
                }
            }
            return fNeedWrOutQXml;
        }

        /// <summary>
        /// Runs one maintenance pass over every queued entry. An entry that passes MCheckForErrors
        /// goes through DeletedByAdmin, NotifyShort, NotifyTooBig, NotifySmtpError and
        /// NotifyStillNotSent in that order; the first to return true decides. A failing entry goes
        /// to MsgWithError. Built messages are recorded as indexes in iMsg (notification) and
        /// iMsgItself (archive copy), with -1 meaning none. If none was built, NotifyDone runs at
        /// once; otherwise the messages are sent and each result goes through SendMsgDone first.
        /// </summary>
        private void DoOutQManagement()
        {
            bool fSetNotificationStatus = false;
            bool fDeleteWhenSent;
            bool fFileIsMissing;
            bool fMoveToErrSubDir;
            bool fSendSmtpNow = false;
            int iMsg = -1, iMsgItself = -1;
            string strMsgToLog = String.Empty;
            TalneFen.COblavikSmtpMsg[] oList = null;
            try
            {
                // The loop walks the array returned by MMakeArrayFromList, while NotifyDone and
                // DeleteQueuedMsg change moQueuedSmtpMsgs itself during the loop.
                oList = moQueuedSmtpMsgs.MMakeArrayFromList();
            }
            catch (Exception ex)
            {
                // concurrent access to the queue is possible while another process reads the folder or the XML
                AddToLog(Resources.GEN_Error + String.Format("Unexpected error doing Out-Queue-Management: {0}", CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.standard);
                return;
            }
            foreach (TalneFen.COblavikSmtpMsg oOblavikSmtMsg in oList)
            {
                try
                {
                    // These variables are declared outside the loop, so every entry starts from
                    // cleared flags and -1 indexes. strMsgToLog needs no reset because every
                    // branch assigns it as an out parameter.
                    fSetNotificationStatus = false;
                    fDeleteWhenSent = false;
                    fMoveToErrSubDir = false;
                    fSendSmtpNow = false;
                    fFileIsMissing = false;
                    iMsg = -1;
                    iMsgItself = -1;
                    // A new builder for each entry, so the notification and archive copies of one
                    // entry are sent together and never mixed with those of another.
                    C_Pop3AccountRebex oPop3Rebex = new C_Pop3AccountRebex();
                    oPop3Rebex.PSslAllowAllSuites = moOptions.PAllowAllSslCipherSuites;
                    oPop3Rebex.PSslAllowAllVersions = moOptions.PAllowAllSslVersions;
                    TracefileConfigure(oPop3Rebex);
                    COblavikSmtpMsg.ErrOblavikSmtpMsg errOblavikSmtpMsg = oOblavikSmtMsg.MCheckForErrors(out var strErrText);
                    if (errOblavikSmtpMsg == COblavikSmtpMsg.ErrOblavikSmtpMsg.none)
                    {
                        // Each method resets its out index to -1 and builds a message only on the
                        // path where it returns true. The index of the method that decided is
                        // therefore the one left in iMsg. NotifyStillNotSent receives fSendSmtpNow
                        // as its ref flag.
                        if (DeletedByAdmin(oPop3Rebex, oOblavikSmtMsg, out strMsgToLog, out iMsg, ref fDeleteWhenSent))
                        { fSetNotificationStatus = true; }
                        else if (NotifyShort(oPop3Rebex, oOblavikSmtMsg, out strMsgToLog, out iMsg, out iMsgItself, ref fDeleteWhenSent))
                        { fSetNotificationStatus = true; }
                        else if (NotifyTooBig(oPop3Rebex, oOblavikSmtMsg, out strMsgToLog, out iMsg, ref fDeleteWhenSent))
                        { fSetNotificationStatus = true; }
                        else if (NotifySmtpError(oPop3Rebex, oOblavikSmtMsg, out strMsgToLog, out iMsg, ref fDeleteWhenSent))
                        { fSetNotificationStatus = true; }
                        else if (NotifyStillNotSent(oPop3Rebex, oOblavikSmtMsg, out strMsgToLog, out iMsg, ref fDeleteWhenSent, ref fSendSmtpNow))
                        { fSetNotificationStatus = true; }
                    }
                    else
                    {
                        MsgWithError(oPop3Rebex, oOblavikSmtMsg, errOblavikSmtpMsg, strErrText, out iMsg, out strMsgToLog, ref fFileIsMissing, ref fMoveToErrSubDir, ref fDeleteWhenSent);
                    }
                    if (!String.IsNullOrEmpty(strMsgToLog))
                    {
                        AddToLog(strMsgToLog, PmgServiceMessage.MessageStyle.detail);
                    }

                    // Nothing was built, so the entry is finished directly. P_Done is ORed into
                    // the delete flag: an entry already transferred that has nothing pending is
                    // removed.
                    if (iMsg < 0 && iMsgItself < 0)
                    {
                        fDeleteWhenSent |= oOblavikSmtMsg.P_Done;
                        NotifyDone(oOblavikSmtMsg, fSendSmtpNow, fDeleteWhenSent, fMoveToErrSubDir, fFileIsMissing);
                    }
                    else
                    {
                        CRebexSync oRebexSync = new CRebexSync(oPop3Rebex);
                        List<CRebexSync.CSendResult> listResults;
                        List<string> listMsgsToLog;
                        string strStartupMsgToLog;
                        string strServerResponse;
                        bool fNotificationSent = false;
                        // If the send session cannot be started, only the startup message is
                        // logged. The entry keeps its pending flags and is handled again on the
                        // next pass.
                        if (oRebexSync.MSendMessages(moInternalMailServer, 60, out strStartupMsgToLog, out listMsgsToLog, out listResults, out strServerResponse))
                        {
                            if (moOptions.PfDebug)
                            {
                                if (listMsgsToLog != null && listMsgsToLog.Count > 0)
                                {
                                    foreach (string oMsg in listMsgsToLog)
                                    {
                                        AddToLog(Resources.GEN_Debug + Resources.GEN_Error + oMsg, PmgServiceMessage.MessageStyle.error);
                                    }
                                }
                                if (!String.IsNullOrEmpty(strServerResponse)) AddToLog(Resources.GEN_Debug + Resources.GEN_Error + strServerResponse, PmgServiceMessage.MessageStyle.error);
                            }
                            if (listResults != null && listResults.Count > 0)
                            {
                                // Any send result may change P_SendToArchive or
                                // P_SendNotification, so the XML is marked for writing.
                                mfNeedWrOutQXml = true;
                                foreach (CRebexSync.CSendResult oSendResult in listResults)
                                {
                                    fNotificationSent |= SendMsgDone(oOblavikSmtMsg, oSendResult, iMsgItself, iMsg, fDeleteWhenSent, ref fMoveToErrSubDir);
                                }
                            }
                            // NotifyDone runs here only if at least one message went out or
                            // SendMsgDone chose the error subfolder. It always receives true for
                            // fSendSmtpNow, so P_DateLastNotify is stamped.
                            if (fNotificationSent || fMoveToErrSubDir)
                            {
                                NotifyDone(oOblavikSmtMsg, true, fDeleteWhenSent, fMoveToErrSubDir, fFileIsMissing);
                            }
                        }
                        else
                        {
                                AddToLog(Resources.GEN_Error + String.Format("- Problem when sending notification (sync): {0}",
                                    strStartupMsgToLog), PmgServiceMessage.MessageStyle.standard);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure on one entry is logged and the loop goes on with the next.
                    AddToLog(Resources.GEN_Error + String.Format("Unexpected problem making notificaiton for [{0}]: {1}", oOblavikSmtMsg.P_FileKeyShort, CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.standard);
                }
            }
        }

        /// <summary>
        /// Handles an entry that an administrator flagged for removal. If the entry is already
        /// P_Done, it only logs and returns false, so the later checks still run. Otherwise it
        /// cancels the archive copy and any pending notification, and notifies the sender with the
        /// whole message unless MAIL FROM is empty or PNotifyNever is set. It sets the delete flag
        /// and returns true.
        /// </summary>
        private bool DeletedByAdmin(C_Pop3AccountRebex oPop3Rebex, COblavikSmtpMsg oOblavikMsg, out string strMsgToLog, out int iMsgNotif, ref bool fDeleteWhenSent)
        {
            bool fNotificationSent = !String.IsNullOrEmpty(oOblavikMsg.P_DeletedByAdmin);
            strMsgToLog = string.Empty;
            iMsgNotif = -1;
            if (fNotificationSent)
            {
                if (oOblavikMsg.P_Done)
                {
                    AddToLog(Resources.GEN_Debug + string.Format ("Message [{0}] has been flagged for removal by {1}, but message transfer was already in progress.", oOblavikMsg.P_FileKeyShort, oOblavikMsg.P_DeletedByAdmin), PmgServiceMessage.MessageStyle.error);
                    strMsgToLog = String.Empty;
                    iMsgNotif = -1;
                    fNotificationSent = false;
                }
                else
                {
                    oOblavikMsg.P_SendToArchive = false;
                    oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.none;
                    AddToLog(string.Format(Resources.OUTQM_RemovedByAdmin, oOblavikMsg.P_FileKeyShort, oOblavikMsg.P_DeletedByAdmin), PmgServiceMessage.MessageStyle.detail);
                    if (!oOblavikMsg.MHasMailFromEmpty(out string strMailFrom) && !oOblavikMsg.PNotifyNever)
                    {
                        string strPrefix = null;
                        string strText = oOblavikMsg.MGetMsgTxtDeletedByAdmin(ref strPrefix);
                        bool fSendWholeMsg = true;
                        PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strPrefix, oOblavikMsg.P_CompleteSubject, oOblavikMsg, fSendWholeMsg,
                            out iMsgNotif, out strMsgToLog, out bool fSendersAddressUnknown);
                        if (iMsgNotif < 0)
                        {
                            // No notification was built (sender not valid or a system subject), so
                            // the changed entry state has to be written now.
                            mfNeedWrOutQXml = true;
                        }
                    }
                    fDeleteWhenSent = true; // remove even if notification requested as the holdup has been done by an administrator, so no notifications wanted.
                }
            }
            return fNotificationSent;
        }
        /// <summary>
        /// Handles a pending short notification and the archive copy. It returns true if either was
        /// wanted after the adjustments below, even if neither could be built. Both are built in
        /// the same builder: the notification index goes to iMsgNotify and the archive copy to
        /// iMsgItself, and DoOutQManagement sends them in one session.
        /// </summary>
        private bool NotifyShort(C_Pop3AccountRebex oPop3Rebex, COblavikSmtpMsg oOblavikMsg, out string strMsgToLog, out int iMsgNotify, out int iMsgItself, ref bool fDeleteWhenSent)
        {
            bool fNotificationSent = oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.short_notif;
            iMsgNotify = -1;
            iMsgItself = -1;
            strMsgToLog = String.Empty;

            // The archive copy is dropped when no archive recipient is configured, or when MAIL
            // FROM is empty and PNotifyNever is set.
            if (oOblavikMsg.P_SendToArchive && moOutgoing.PArchiveToRecipient == null)
                oOblavikMsg.P_SendToArchive = false;
            if (oOblavikMsg.P_SendToArchive && oOblavikMsg.MHasMailFromEmpty(out string strMailFrom) && oOblavikMsg.PNotifyNever)
                oOblavikMsg.P_SendToArchive = false;
            bool fNotificationStarted = fNotificationSent || oOblavikMsg.P_SendToArchive;

            // Deletion follows P_Done: an entry whose transfer is finished may be removed once its
            // notifications are out; an entry still being sent is kept.
            fDeleteWhenSent = oOblavikMsg.P_Done;
            if (fNotificationSent)
            {
                if (!oOblavikMsg.MHasMailFromEmpty(out strMailFrom) && !oOblavikMsg.PNotifyNever)
                {
                    string strPrefix;
                    // The text depends on direct sending and on whether the transfer is still
                    // open, and MGetMsgTextSent also decides whether the whole original is
                    // attached.
                    string strText = oOblavikMsg.MGetMsgTextSent(oOblavikMsg.P_fSendDirect, !oOblavikMsg.P_Done && oOblavikMsg.P_fSendDirect, fDeleteWhenSent, out strPrefix, out bool fSendWholeMsg);
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strPrefix, oOblavikMsg.P_CompleteSubject, oOblavikMsg, fSendWholeMsg,
                        out iMsgNotify, out strMsgToLog, out bool fSendersAddressUnknown);
                    if (moOptions.PfDebug && iMsgNotify >= 0)
                    {
                        AddToLog(Resources.GEN_Debug + String.Format(Resources.OUTQM_Notification,
                                     strPrefix, oOblavikMsg.P_FileKeyShort), PmgServiceMessage.MessageStyle.error);
                    }
                }
                // Nothing was built (empty sender, PNotifyNever, unknown sender or system
                // subject), so the pending short notification is cancelled rather than retried on
                // every pass.
                if (iMsgNotify < 0)
                {
                    oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.none;
                    mfNeedWrOutQXml = true;
                }
                fDeleteWhenSent = oOblavikMsg.P_Done;
            }

            // Reads the queued file into the builder and adds a copy with the null reverse-path
            // "<>" addressed to the archive recipient, with the original message attached. If
            // reading fails, the archive flag is cleared, so the copy is not tried again.
            if (oOblavikMsg.P_SendToArchive && moOutgoing.PArchiveToRecipient != null)
            {
                try
                {
                    oPop3Rebex.M_IncReadMsg(false, oOblavikMsg.P_FileName);
                    iMsgItself = oPop3Rebex.M_MsgAdd("<>", moOutgoing.PArchiveToRecipient.PSmtpAddress);
                    oPop3Rebex.M_MsgAddOrigMsg(iMsgItself, false);
                    NotifyShortArchiveCleanHeaders(oPop3Rebex, iMsgItself);
                    AddToLog(String.Format(Resources.OUTQM_ToArchive,
                        oOblavikMsg.P_FileKeyShort, moOutgoing.PArchiveToRecipient.PSmtpAddress), PmgServiceMessage.MessageStyle.detail);
                }
                catch (Exception ex)
                {
                    AddToLog(Resources.GEN_Error + String.Format("Cannot read message. Invalid format? " +
                        "Message [{0}] not sent to archive folder ({1}).", oOblavikMsg.P_FileKeyShort, CUtil.RemoveAllCrLf(ex.Message)),
                        PmgServiceMessage.MessageStyle.standard);
                    oOblavikMsg.P_SendToArchive = false;
                }
            }
            return fNotificationStarted;
        }
        /// <summary>
        /// Handles a pending "too big" notification. The text includes the ISP size limit in use.
        /// The whole message is requested, but PrepareNotificationMessage still falls back to
        /// headers at 2 MiB or more. The entry is always marked for deletion; if nothing was built,
        /// the notification is cancelled.
        /// </summary>
        private bool NotifyTooBig(C_Pop3AccountRebex oPop3Rebex, COblavikSmtpMsg oOblavikMsg, out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent)
        {
            iMsgNotify = -1;
            strMsgToLog = String.Empty;

            bool fNotificationSent = oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.too_big;
            if (fNotificationSent)
            {
                if (!oOblavikMsg.MHasMailFromEmpty(out string strMailFrom) && !oOblavikMsg.PNotifyNever)
                {
                    if (moOptions.PfDebug)
                    {
                        AddToLog(Resources.GEN_Debug + String.Format("'Too big' notification for message [{0}].",
                            oOblavikMsg.P_FileKeyShort), PmgServiceMessage.MessageStyle.error);
                    }
                    string strPrefix;
                    string strText = oOblavikMsg.MGetMsgTextTooBig(this.moOutgoingTemp.P_IspSizeLimitToUse, out strPrefix);
                    bool fSendWholeMsg = true;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strPrefix, oOblavikMsg.P_CompleteSubject, oOblavikMsg, fSendWholeMsg,
                        out iMsgNotify, out strMsgToLog, out bool fSendersAddressUnknown);
                }
                fDeleteWhenSent = true;
                if (iMsgNotify < 0)
                {
                    oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.none;
                    mfNeedWrOutQXml = true;
                }
            }
            return fNotificationSent;
        }
        /// <summary>
        /// Handles a pending SMTP error notification. smtp_error attaches the whole message and
        /// smtp_error_sendnow attaches headers only. SendMsgDone switches a failed smtp_error send
        /// to smtp_error_sendnow, so the next pass retries with the smaller message. The entry is
        /// always marked for deletion.
        /// </summary>
        private bool NotifySmtpError(C_Pop3AccountRebex oPop3Rebex, COblavikSmtpMsg oOblavikMsg, out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent)
        {
            iMsgNotify = -1;
            strMsgToLog = String.Empty;
            bool fNotificationSent = oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.smtp_error || oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.smtp_error_sendnow;
            if (fNotificationSent)
            {
                if (!oOblavikMsg.MHasMailFromEmpty(out string strMailFrom) && !oOblavikMsg.PNotifyNever)
                {
                    if (moOptions.PfDebug)
                    {
                        AddToLog(Resources.GEN_Debug + String.Format(Resources.OUTQM_SmtpErrorNotify,
                            oOblavikMsg.P_FileKeyShort), PmgServiceMessage.MessageStyle.error);
                    }
                    string strPrefix;
                    string strText = oOblavikMsg.MGetMsgTextSmtpError(out strPrefix);
                    bool fSendWholeMsg = oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.smtp_error;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strPrefix, oOblavikMsg.P_CompleteSubject, oOblavikMsg, fSendWholeMsg,
                        out iMsgNotify, out strMsgToLog, out bool fSendersAddressUnknown);
                }
                fDeleteWhenSent = true;
                if (iMsgNotify < 0)
                {
                    oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.none;
                    mfNeedWrOutQXml = true;
                }
            }
            return fNotificationSent;
        }

        /// <summary>
        /// Entries already P_Done are skipped. If MReturnMsgNow says the entry has been queued too
        /// long (nbDays), the archive copy and pending notifications are cancelled and the sender
        /// gets a return notice with the whole message; the entry is then deleted. Otherwise, if
        /// PWarningForTransientErr is set, a header-only "still undelivered" warning is built and
        /// the entry stays queued. The ref flag, which is the caller's fSendSmtpNow, makes
        /// NotifyDone stamp P_DateLastNotify.
        /// </summary>
        private bool NotifyStillNotSent(C_Pop3AccountRebex oPop3Rebex, COblavikSmtpMsg oOblavikMsg, out string strMsgToLog, out int iMsgNotify, ref bool fDeleteWhenSent, ref bool fSetNotificationStatus)
        {
            iMsgNotify = -1;
            strMsgToLog = String.Empty;
            if (oOblavikMsg.P_Done) return false;

            bool fNotificationSent = oOblavikMsg.MReturnMsgNow(out int nbDays);
            if (fNotificationSent)
            {
                oOblavikMsg.P_SendToArchive = false;
                oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.none;
                if (oOblavikMsg.MHasMailFromEmpty(out string strMailFrom) || oOblavikMsg.PNotifyNever)
                {
                    AddToLog(string.Format(Resources.OUTQM_TooLongInQ, oOblavikMsg.P_FileKeyShort, nbDays), PmgServiceMessage.MessageStyle.detail);
                }
                else
                {
                    AddToLog(String.Format(Resources.OUTQM_TooLongReturnToSender, oOblavikMsg.P_FileKeyShort, nbDays), PmgServiceMessage.MessageStyle.detail);
                    // Stored on the entry before the text is built, so the notification text can
                    // report the day count.
                    oOblavikMsg.P_ErrorInfo = string.Format(Resources.OUTQM_TooLongErrorInfo, nbDays);

                    string strPrefix;
                    // Direct-send entries get the "sent" template marked as failed and
                    // to-be-deleted; the others get the SMTP error template.
                    string strText = oOblavikMsg.P_fSendDirect
                        ? oOblavikMsg.MGetMsgTextSent(true, false, true, out strPrefix, out bool _)
                        : oOblavikMsg.MGetMsgTextSmtpError(out strPrefix);
                    bool fSendWholeMsg = true;
                    PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strPrefix, oOblavikMsg.P_CompleteSubject, oOblavikMsg, fSendWholeMsg,
                        out iMsgNotify, out strMsgToLog, out bool fSendersAddressUnknown);

                    if (iMsgNotify < 0)
                    {
                        mfNeedWrOutQXml = true;
                    }
                }
                fDeleteWhenSent = true;
            }
            else if (oOblavikMsg.PWarningForTransientErr)
            {
                    // Even with no warning to send, the branch still returns true and sets the
                    // flag, so P_DateLastNotify is stamped.
                    if (oOblavikMsg.MHasMailFromEmpty(out string strMailFrom) || oOblavikMsg.PNotifyNever)
                    {
                        if (moOptions.PfDebug)
                        {
                            AddToLog(Resources.GEN_Debug + $"No 'Message still undelivered' warning sent to {strMailFrom} "+
                            $"({oOblavikMsg.P_FileKeyShort}, {oOblavikMsg.P_SizeToString}, queued: {oOblavikMsg.P_DateQueued.ToShortDateString() + " " + oOblavikMsg.P_DateQueued.ToShortTimeString()})",
                            PmgServiceMessage.MessageStyle.error);
                        }
                    }
                    else
                    {
                        string strPrefix;
                        string strText = oOblavikMsg.MGetMsgTextInQNotSentWarning(out strPrefix);
                        bool fSendWholeMsg = false;
                        PrepareNotificationMessage(oPop3Rebex, strMailFrom, strText, strPrefix, oOblavikMsg.P_CompleteSubject, oOblavikMsg, fSendWholeMsg,
                            out iMsgNotify, out strMsgToLog, out bool fSendersAddressUnknown);

                        if (iMsgNotify >= 0)
                        {
                            AddToLog(String.Format(Resources.OUTQM_StillUndeliveredWarning,
                                    strMailFrom, strMsgToLog, oOblavikMsg.P_FileKeyShort, oOblavikMsg.P_SizeToString, oOblavikMsg.P_DateQueuedToString),
                                PmgServiceMessage.MessageStyle.detail);
                        }
                        else
                        {
                            mfNeedWrOutQXml = true;
                            string strErr = string.Empty;
                            // Only an unknown sender address is treated as an SMTP error; a
                            // suppressed system subject is logged without the error prefix.
                            if (fSendersAddressUnknown)
                            {
                                strErr = Resources.GEN_Error + ": ";
                                moServiceHost.PSmtpErrorOccurred = true;
                            }
                            AddToLog(strErr + String.Format("Cannot send 'Message still undelivered' warning to {0} ({1}) " +
                                "({2}, {3}, queued: {4})", strMailFrom, strMsgToLog, oOblavikMsg.P_FileKeyShort, oOblavikMsg.P_SizeToString, oOblavikMsg.P_DateQueuedToString),
                                PmgServiceMessage.MessageStyle.important);
                        }
                    }
                fSetNotificationStatus = true;
                fNotificationSent = true;
            }
            return fNotificationSent;
        }

        /// <summary>
        /// Removes the Return-Receipt-To and Disposition-Notification-To headers from the archive
        /// copy. These headers ask the receiving side for a receipt. An exception for one header,
        /// such as one that is absent, is ignored and the other header is still tried.
        /// </summary>
        private void NotifyShortArchiveCleanHeaders(C_Pop3AccountRebex oPop3Rebex, int iMsg)
        {
            bool fModified = false;
            string [] strOloderHeaders = { "Return-Receipt-To", "Disposition-Notification-To" };            
            foreach (string strHeader in strOloderHeaders)
            {
                try
                {
                    fModified |= oPop3Rebex.M_MsgRemoveHeader(iMsg, strHeader);
                }
                catch (Exception) { }; // Header not there, ignore
            }
        }

        /// <summary>
        /// Handles an entry that failed MCheckForErrors. It logs the error and builds a generic
        /// "not sent" notice to the cleaned MAIL FROM, using the plain message subject. The
        /// original is attached unless the file is missing. If no notice was built, the entry goes
        /// to the error subfolder at once. Otherwise it is moved after sending, or deleted when the
        /// file is missing. PGenErrorOccurred is set on every path.
        /// </summary>
        private void MsgWithError(C_Pop3AccountRebex oPop3Rebex, COblavikSmtpMsg oOblavikMsg,
            COblavikSmtpMsg.ErrOblavikSmtpMsg errOblavikSmtpMsg, string strErrMsg, 
            out int iMsg, out string strMsgToLog, 
            ref bool fFileIsMissing, ref bool fMovetoErrSubdir, ref bool fDeleteWhenSent)
        {
            iMsg = -1;
            try
            {
                fFileIsMissing = errOblavikSmtpMsg == COblavikSmtpMsg.ErrOblavikSmtpMsg.fileMissing;
                AddToLog(Resources.GEN_Error + 
                    String.Format("[{0}] {1} (Mail From: {2}, Subject: {3})", oOblavikMsg.P_FileKeyShort, strErrMsg,
                    COblavikSmtpMsg.MCleanAddr(oOblavikMsg.P_MailFrom), oOblavikMsg.P_MessageSubject),
                    PmgServiceMessage.MessageStyle.standard);
                
                string strPrefix;
                string strText = oOblavikMsg.MGetMsgTextGenericNotSent(strErrMsg, out strPrefix);
                bool fSendWholeMsg = !fFileIsMissing; // don't send original message if file is missing
                PrepareNotificationMessage(oPop3Rebex, COblavikSmtpMsg.MCleanAddr(oOblavikMsg.P_MailFrom), strText, strPrefix, oOblavikMsg.P_MessageSubject,
                    oOblavikMsg, fSendWholeMsg, out iMsg, out strMsgToLog, out bool fSendersAddressUnknown);
                if (iMsg < 0)
                {
                    string strErr;
                    moQueuedSmtpMsgs.MMoveToErrSubDir(oOblavikMsg.P_FileKey, fSendWholeMsg, out strErr);
                    AddToLog(Resources.GEN_Error + (strErr), PmgServiceMessage.MessageStyle.standard);
                    mfNeedWrOutQXml = true;
                }
                else
                {
                    fMovetoErrSubdir = !fFileIsMissing;
                    fDeleteWhenSent = !fMovetoErrSubdir; // otherwise always delete handled msg to avoid endless notifications
                }
            }
            catch (Exception ex)
            {
                // Out parameters are assigned on the normal path by PrepareNotificationMessage;
                // this covers the exception path so the caller can log it.
                strMsgToLog = String.Format("Handling queued messages with errors, unexpected error: {0}", CUtil.RemoveAllCrLf(ex.Message));
            }
            finally
            {
                moServiceHost.PGenErrorOccurred = true;
            }
        }

        /// <summary>
        /// Maps one send result to the archive copy (intMsgItself) or the notification
        /// (intMsgNotif) by message index; the label is used only in logs. On success the matching
        /// pending flag is cleared, so NotifyDone can delete the entry, and true is returned. On
        /// failure the pending flags stay for the next pass, except for the changes below.
        /// </summary>
        private bool SendMsgDone(COblavikSmtpMsg oOblavikMsg, CRebexSync.CSendResult oSendResult, int intMsgItself, int intMsgNotif, 
            bool fDeleteWhenSent, ref bool fMoveToErrSubDir)
        {
            bool fSent = false;
            string strType;
            if (oSendResult.PNbMsg == intMsgItself)
                strType = "archive";
            else if (oSendResult.PNbMsg == intMsgNotif)
                strType = "notification";
            else
                strType = "i=" + oSendResult.PNbMsg;
            if (oSendResult.POk)
            {
                if (oSendResult.PNbMsg == intMsgItself)
                    oOblavikMsg.P_SendToArchive = false;
                else if (oSendResult.PNbMsg == intMsgNotif)
                    oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.none;
                fSent = true;
                if (moOptions.PfDebug)
                {
                    AddToLog(Resources.GEN_Debug + String.Format("- {0} sent.", strType), PmgServiceMessage.MessageStyle.error);
                }
            }
            else
            {
                AddToLog(Resources.GEN_Error + String.Format("- Problem sending notification ({0}): {1}",
                    strType, 
                    oSendResult.PServerResponse), PmgServiceMessage.MessageStyle.standard);
                // A failed full SMTP error notice is downgraded to the header-only variant for the
                // retry.
                if (oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.smtp_error)
                {
                    oOblavikMsg.P_SendNotification = COblavikSmtpMsg.Notification.smtp_error_sendnow;
                }
                else if (fDeleteWhenSent)
                {
                    // With the entry marked for deletion, if the reply code is at least -1 and the
                    // response is not an SMTP answer, the SMTP error flag is set and the entry
                    // goes to the error subfolder, unless it was a short notification.
                    if (GenUtilC.CInetMail.GetReplyCode(oSendResult.PServerResponse, out bool fIsSmtpAnswer)
                        >= -1)
                    {
                        if (!fIsSmtpAnswer)
                        {
                            moServiceHost.PSmtpErrorOccurred = true;
                            fMoveToErrSubDir = oOblavikMsg.P_SendNotification != COblavikSmtpMsg.Notification.short_notif;
                        }
                    }
                }
                else if (moOptions.PfDebug)
                {
                        moServiceHost.PSmtpErrorOccurred = true;
                        moServiceHost.PGenErrorOccurred = true;
                }
            }
            return fSent;
        }
        /// <summary>
        /// Finishes an entry. fSendSmtpNow stamps P_DateLastNotify. Moving to the error subfolder
        /// takes precedence over deletion. Deletion needs the delete flag and no pending archive
        /// copy or notification. For example, if the delete flag is set but the archive send
        /// failed, P_SendToArchive is still true and the entry waits for the next pass.
        /// </summary>
        private void NotifyDone(COblavikSmtpMsg oOblavikMsg, bool fSendSmtpNow, bool fDeleteWhenSent, bool fMoveToErrSubDir, bool fFileIsMissing)
        {
            if (oOblavikMsg != null)
            {
                if (fSendSmtpNow)
                {
                    oOblavikMsg.P_DateLastNotify = DateTime.Now;
                    mfNeedWrOutQXml = true;
                }
            }
            if (fMoveToErrSubDir) 
            {
                string strErr = String.Empty;
                if (oOblavikMsg != null)
                    moQueuedSmtpMsgs.MMoveToErrSubDir(oOblavikMsg.P_FileKey, !fFileIsMissing, out strErr);
                AddToLog(strErr, PmgServiceMessage.MessageStyle.detail);
                mfNeedWrOutQXml = true;
            }
            else if (fDeleteWhenSent && !oOblavikMsg.P_SendToArchive && oOblavikMsg.P_SendNotification == COblavikSmtpMsg.Notification.none)
            {
                DeleteQueuedMsg(oOblavikMsg);
                mfNeedWrOutQXml = true;
            }
        }
        /// <summary>
        /// Removes the entry through MRemove with true. A false result is logged and raises the
        /// general error flag; the entry stays in the list.
        /// </summary>
        private void DeleteQueuedMsg(COblavikSmtpMsg oOblavikMsg) 
        {
            if (moQueuedSmtpMsgs.MRemove(oOblavikMsg, true))
            {
                if (moOptions.PfDebug)
                {
                    AddToLog(Resources.GEN_Debug + String.Format("Message [{0}] removed from the queue of outgoing messages.", oOblavikMsg.P_FileKeyShort), PmgServiceMessage.MessageStyle.error);
                }
            }
            else
            {
                AddToLog(Resources.GEN_Error + String.Format("removing outgoing Message from the queue ({0}).",
                    oOblavikMsg.P_FileName), PmgServiceMessage.MessageStyle.error);
                moServiceHost.PGenErrorOccurred = true;
            }
        }
        /// <summary>
        /// Builds a notification to strOrig in the builder and returns its index in iMsg, or -1 if
        /// none was built. The return value is always true, so callers test iMsg instead. A file of
        /// 3,000,000 bytes asked for whole gets only its headers attached, because 2097152 bytes (2
        /// MiB) is the cut-off.
        /// </summary>
        private bool PrepareNotificationMessage(C_Pop3AccountRebex oPop3Rebex, string strOrig, string strText, 
            string strPrefix, string strSubject, COblavikSmtpMsg oOblavikMsg, bool fSendWholeMsg,
            out int iMsg, out string strMsgToLog, out bool fSendersAddressUnknown)
        {
            iMsg = -1;
            fSendersAddressUnknown = false;
            bool fSendWholeMsgOrig = fSendWholeMsg;
            strMsgToLog = String.Empty;
            if (fSendWholeMsg) fSendWholeMsg = oOblavikMsg.P_Size < 2097152L; 
            // If the subject already starts with one of the service's own template prefixes, no
            // notification is built, so notices about notices are not created.
            if (IsPmgSysMsg(strSubject))
            {
                return true;
            }
            if (!COutQ.MValidateSender(moSmtpAdresses, strOrig))
            {
                strMsgToLog = string.Format(Resources.OUTQM_NoNotificationSenderUnknown, strOrig, strSubject);
                // An unknown sender is reported as an error only when the whole message had been
                // asked for; either way the text goes back for the caller to log.
                if (fSendWholeMsgOrig)
                {
                    strMsgToLog = Resources.GEN_Error + ":" + strMsgToLog;
                    moServiceHost.PSmtpErrorOccurred = true;
                }
                fSendersAddressUnknown = true;
                return true;
            }
            // The "<>" envelope sender is the null reverse-path that SMTP uses for notifications.
            // From is the configured log sender, and To is the original sender.
            iMsg = oPop3Rebex.M_MsgAdd("<>", strOrig);
            oPop3Rebex.M_MsgSetFrom(iMsg, moOptions.PLogging.PLogMsgFromAddr);
            oPop3Rebex.M_MsgSetTo(iMsg, strOrig);
            oPop3Rebex.M_MsgSetSubject(iMsg, strPrefix + strSubject);
            oPop3Rebex.M_MsgSetBody(iMsg, strText);

            bool fFileRead = true;
            if (fSendWholeMsg)
            {
                oPop3Rebex.M_IncReadMsg(false, oOblavikMsg.P_FileName);
            }
            else
            {
                string strHeader;
                // If the header text cannot be obtained, the notice is sent without any attachment
                // and the reason goes back in strMsgToLog.
                if (oOblavikMsg.MGetHeaderText(true, out strHeader))
                {
                    oPop3Rebex.M_ConstructMessage(false, strHeader);
                }
                else
                {
                    strMsgToLog = String.Format("Could not get message headers for message ({0}).", strHeader);
                    fFileRead = false;
                }
            }
            if (fFileRead)
                oPop3Rebex.M_MsgAddOrigMsgAsAttachment(iMsg);
            return true;
        }
        /// <summary>
        /// When notification tracing is on and MCheckFileTrace accepts PTraceFile, SMTP tracing of
        /// the builder goes to that file. In every other case PPop3TraceOption is set to Off.
        /// </summary>
        private void TracefileConfigure(RenroLin.C_Pop3AccountRebex oPop3Rebex)
        {
            if (moOptions.PfInboundSmtpNotifyTrace)
            {
                long lngSizeCurrent;
                if (CServiceHost.MCheckFileTrace(PTraceFile, out lngSizeCurrent))
                {
                    oPop3Rebex.PSmtpTraceOption = C_Pop3AccountRebex.TraceOption.fileTracing;
                    oPop3Rebex.PSmtpTraceFile = PTraceFile;
                    return;
                }
                oPop3Rebex.PPop3TraceOption = C_Pop3AccountRebex.TraceOption.Off;
                return;
            }
            oPop3Rebex.PPop3TraceOption = C_Pop3AccountRebex.TraceOption.Off;
        }

        /// <summary>
        /// True if the subject starts with the subject prefix of any of the eight notification
        /// templates, checked in order until the first match.
        /// </summary>
        bool IsPmgSysMsg(string strSubject)
        {
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateSentSucc, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateSentSuccUnsucc, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateSentUnsucc, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateNotSentGeneric, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateSmtpError, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateNotSentTooBig, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateDeletedByAdmin, strSubject)) return true;
            if (IsPmgSysMsgCheckTemplate(moOutgoing.P_MsgTemplateStillQueued, strSubject)) return true;
            return false;
        }
        bool IsPmgSysMsgCheckTemplate(CTemplate oTemplate, string strSubject)
        {
            // Reads PText when the prefix is empty and logs the template's error, if any, before
            // the check uses PSubjectPrefix as it stands after the call.
            IsPmgSysMsgGetPrefix(oTemplate);
            if (IsPmgSysMsgCheckForPrefix(oTemplate.PSubjectPrefix, strSubject)) return true;
            return false;
        }
        bool IsPmgSysMsgCheckForPrefix(string strPrefix, string strSubject)
        {
            // An empty prefix never matches, so a template without a prefix cannot make every
            // subject look like a system message. The comparison is case-sensitive with the
            // invariant culture.
            return !string.IsNullOrEmpty(strPrefix) && strSubject.StartsWith(strPrefix, StringComparison.InvariantCulture);
        }
        void IsPmgSysMsgGetPrefix(CTemplate oTemplate)
        {
            if (String.IsNullOrEmpty(oTemplate.PSubjectPrefix))
            {
                string strTemplateText = oTemplate.PText;
                if (!String.IsNullOrEmpty(oTemplate.PErrorMsg))
                {
                    // The template file name shown in the log is always the one for LangID.de.
                    AddToLog(Resources.GEN_Error + String.Format("Error getting template text; filename: {0} ({1})",
                                oTemplate.PFileName(CConfig.LangID.de), oTemplate.PErrorMsg), PmgServiceMessage.MessageStyle.standard);
                    moServiceHost.PSmtpErrorOccurred = true;
                }
            }
        }

        /// <summary>
        /// Every log line of this class goes to the service host as a log-type message, with the
        /// class as source.
        /// </summary>
        void AddToLog(String strText, PmgServiceMessage.MessageStyle messStyle)
        {
            moServiceHost.MAddToLog(this, PmgServiceMessage.MsgType.log, 0, strText, false, messStyle);
        }


        /// <summary>
        /// Starts the write timer with a 3 s (at once) or 20 s delay only if no write is pending. A
        /// request made while the timer runs does not change its interval: an at-once request made
        /// during a pending 20 s wait still waits for those 20 s.
        /// </summary>
        public void MWriteOutQXML(bool fAtOnce)
        {
            if (!this.timerWriteQutQ.Enabled)
            {
                if (fAtOnce)
                {
                    this.timerWriteQutQ.Interval = TIM_WriteXML_Short * 1000;
                }
                else
                {
                    this.timerWriteQutQ.Interval = TIM_WriteXML_Long * 1000;
                }
                this.timerWriteQutQ.Start();
            }
        }

        /// <summary>
        /// Runs the timer handler synchronously on the calling thread, but only if a write is
        /// pending; otherwise it does nothing.
        /// </summary>
        public void MWriteOutQXMLNow()
        {
            if (this.timerWriteQutQ.Enabled)
            {
                this.timerWriteQutQ_Elapsed(null, null);
            }
        }

        private void timerWriteQutQ_Elapsed(object sender, ElapsedEventArgs e)
        {
            if (mfWritingXML) return;
            // Stopping here clears Enabled before writing, so MWriteOutQXML calls made during the
            // write start a new timer and their changes get another write.
            this.timerWriteQutQ.Stop();
            try
            {
                mfWritingXML = true;
                // Size before the write, for comparison with the new size in the debug line.
                long lngSizeOrig = moQueuedSmtpMsgs.PFileSize;
                WriteOutQXML(out List<string> lstErrMsg, out int totalMsgCount);
                if (lstErrMsg != null && lstErrMsg.Count > 0)
                {
                    foreach (string strErrMsg in lstErrMsg)
                    {
                        AddToLog(Resources.GEN_Error + String.Format("Write OutQ XML file: {0}", strErrMsg), PmgServiceMessage.MessageStyle.standard);
                    }
                    moServiceHost.PGenErrorOccurred = true;
                    moServiceHost.PSmtpErrorOccurred = true;
                }
                if (moOptions.PfDebug) AddToLog(Resources.GEN_Debug + string.Format("Write OutQ XML file finished (nb: {0}, size {1} -> {2})",
                    moQueuedSmtpMsgs.P_List.Count, GenUtilC.CUtil.ShowSize(lngSizeOrig), GenUtilC.CUtil.ShowSize(moQueuedSmtpMsgs.PFileSize)),
                    PmgServiceMessage.MessageStyle.error);
            }
            catch (Exception ex)
            {
                AddToLog(Resources.GEN_Error + String.Format("Write OutQ XML file (ex): {0}", CUtil.RemoveAllCrLf(ex.Message)), PmgServiceMessage.MessageStyle.standard);
                moServiceHost.PGenErrorOccurred = true;
                moServiceHost.PSmtpErrorOccurred = true;
            }
            finally
            {    
                mfWritingXML = false;
            }
        }
        /// <summary>
        /// Writes the queue as three-step file rotation. The .old file is deleted, the queue is
        /// written to .new, the current .xml is renamed to .old and .new is renamed to .xml. If
        /// writing .new fails or produces an empty file, the existing .xml is not touched. Errors
        /// come back in lstErrMsg for the caller to log.
        /// </summary>
        private bool WriteOutQXML(out List<string> lstErrMsg, out int totalMsgCount)
        {
            string strFileOldXml = CServiceData.XMLCompleteFileName(moOutgoing.P_OutQFolder, "Pmg_OutQ", CServiceData.XMLExt.Old);
            string strFileNewXml = CServiceData.XMLCompleteFileName(moOutgoing.P_OutQFolder, "Pmg_OutQ", CServiceData.XMLExt.New);
            string strFileXml = CServiceData.XMLCompleteFileName(moOutgoing.P_OutQFolder, "Pmg_OutQ", CServiceData.XMLExt.Reg);
            lstErrMsg = new List<string>();
            try
            {
                // File.Move throws when the target exists, so any leftover .old must be removed
                // before .xml can be renamed to it.
                if (File.Exists(strFileOldXml))
                {
                    File.Delete(strFileOldXml);
                }
            }
            catch (Exception ex)
            {
                lstErrMsg.Add(String.Format("Error deleting old OutQ xml file ({0}): {1}", Path.GetFileName(strFileOldXml), CUtil.RemoveAllCrLf(ex.Message)));
                totalMsgCount = 0;
                return false;
            }

            List<string> listNonXmlfiles = new List<string>();
            totalMsgCount = 0;
            bool fOk = moQueuedSmtpMsgs.MToXml(strFileNewXml, ref listNonXmlfiles, ref totalMsgCount);
            if (fOk)
            {
                // A zero-length result is not promoted, so an empty write cannot replace the last
                // good .xml.
                if (new FileInfo(strFileNewXml).Length > 0)
                {
                    string strMethod = String.Empty;
                    try
                    {
                        strMethod = "rename .xml to .old";
                        // Between these two moves only .old and .new exist; the phase name in
                        // strMethod tells which rename failed.
                        if (File.Exists(strFileXml)) { File.Move(strFileXml, strFileOldXml); }
                        strMethod = "rename .new to .xml";
                        File.Move(strFileNewXml, strFileXml);
                        return true;
                    }
                    catch (Exception ex)
                    {
                        lstErrMsg.Add(String.Format("Error completing Write OutQ XML, phase {0}: {1}", 
                            strMethod, CUtil.RemoveAllCrLf(ex.Message)));
                        return false;
                    }
                }
                else
                {
                    lstErrMsg.Add("New OutQ XML file size = 0");
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

    } // COutQMaint
} // Pmg.Service
