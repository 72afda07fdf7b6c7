/*
 * Runs one POP3 download session by spreading the configured accounts over a pool of worker tasks
 * and collecting their results on the service host. MStart prepares the temp folder, virus-check
 * settings and incoming log, checks the internal SMTP server, and only then queues StartTasks on
 * the thread pool. StartTasks builds the CPop3Download workers, hands them accounts one at a time
 * through a shared cursor, waits for all of them, then closes the session and raises
 * EPop3TasksFinished. Counters and error flags are not stored here but forwarded to the
 * CServiceHost, with increments serialized by a lock because several workers update them at once.
 * A one-shot timer batches writes of the message-ID file.
 */
using System;
using System.Linq;
using System.Globalization;
using System.Threading;
using System.IO;
using System.Diagnostics; // EventLogEntryType
using Pmg.Service.Connection;
using ConfigProg;
using GenUtilC;
using TalneFen;
using AsyncClientServerLib.Message;
using RenroLin;

namespace Pmg.Service.Tasks
   {
   public class CPop3Downloads
      {
      /// <summary>
      /// Marks a worker that has not yet been given a number; taskPop3Download_GetNextPop3Account
      /// replaces it on that worker's first request.
      /// </summary>
      public const int TASKNUMBER_Undefined = -1;
      /// <summary>
      /// Delay between a request to save message IDs and the actual write, so several requests
      /// inside the window lead to a single write.
      /// </summary>
      const int DELAY_TimerWriteMsgIDs_secs = 5;
      /// <summary>
      /// Together with TMPFILE_EXT this forms the pattern "pmg-*.tmp" that CleanAllTempFiles
      /// deletes from the temp folder at the start of each run.
      /// </summary>
      public const string  TMPFILE_Prefix = "pmg-";
      public const string  TMPFILE_EXT    = "tmp";
      public const int INCMSG_MaxAddresses = 2000;

      public event EventWriteLog EWriteLog;
      public event EventWriteStatus EWriteStatus;
      public event EventPop3TasksFinished EPop3TasksFinished;
      /// <summary>
      /// One-shot timer (AutoReset false) whose Elapsed handler writes the message IDs; it runs on
      /// a thread-pool thread, not on the caller's thread.
      /// </summary>
      private System.Timers.Timer timerWriteMsgIDs;
      /// <summary>
      /// Set while the Elapsed handler runs, so MWriteMsgIDsEnable can ask for another write
      /// instead of starting the timer mid-write.
      /// </summary>
      private bool mfInsideTimerWriteMsgIDs = false;
      private bool mfRestartTimerWriteMsgIDs = false;
      /// <summary>
      /// Starts signalled so that StartTasks' final wait returns at once when no write was ever
      /// requested; it is reset on each request and set again when the last write ends.
      /// </summary>
      private System.Threading.ManualResetEvent mtimerWriteMsgIDsFinished = new System.Threading.ManualResetEvent(true);

      private CServiceHost moServiceHost;
      private CPmgConfig moPmgConfig;
      private Object mcounterLock = new object();
      private CPop3Download[] tasksPop3Download;

      private CLogFile mIncomingLogFile;

      /// <summary>
      /// Captured on the constructing thread and copied to the thread-pool thread in StartTasks, so
      /// resource strings there use the same UI language.
      /// </summary>
      private System.Globalization.CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;

      public CPop3Downloads(CServiceHost oServiceHost, CPmgConfig oPmgConfig, bool fIsErrorRetry)
         {
         moServiceHost = oServiceHost;
         moPmgConfig = oPmgConfig;
         PIsErrorRetry = fIsErrorRetry;
         // A retry run starts with this flag already true.
         PAtLeastOneConnEstablished = fIsErrorRetry;
         PDejaVu = new CDejaVus();
         PShouldReconnect = false;

         timerWriteMsgIDs = new System.Timers.Timer();
         timerWriteMsgIDs.Elapsed += new System.Timers.ElapsedEventHandler(timerWriteMsgIDs_Elapsed);
         timerWriteMsgIDs.Interval = DELAY_TimerWriteMsgIDs_secs * 1000;
         // AutoReset false makes the timer fire once per Start; a new write needs another
         // MWriteMsgIDsEnable call.
         timerWriteMsgIDs.AutoReset = false;
         timerWriteMsgIDs.Stop();
         }

      //----------------------------------------------------------------------------------------
      public void MWriteMsgIDsEnable() {
         // Resetting first makes StartTasks wait for this write even if the timer has not fired
         // yet.
         mtimerWriteMsgIDsFinished.Reset();
         // While the handler is writing, a new request only sets the restart flag; the handler's
         // finally block restarts the timer, so the IDs are written again after that write.
         if (mfInsideTimerWriteMsgIDs) {
            mfRestartTimerWriteMsgIDs = true;
            }
         else {
            // If the timer is already counting down it is left alone, so repeated calls do not
            // push the write further out: with calls at 0 s and 3 s, one write happens at about 5
            // s.
            if (! timerWriteMsgIDs.Enabled) {
               timerWriteMsgIDs.Start();
               }
            }
         }

      //----------------------------------------------------------------------------------------
      private void timerWriteMsgIDs_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
         {
         string strMsg;
         int intMsgIDs;

         mfInsideTimerWriteMsgIDs = true;
         // Stopping at entry keeps the timer idle during the write even if it had been restarted.
         timerWriteMsgIDs.Stop();
         try
            {
            if (moPmgConfig.PServiceData.MMsgIDsToFile(moPmgConfig.PConfig, out strMsg, out intMsgIDs)) {
               if (moPmgConfig.POptions.PfDebug) {
                  taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1, Properties.Resources.GEN_Debug + string.Format("Write MessageIDs XML file (total count: {0})", intMsgIDs), false, PmgServiceMessage.MessageStyle.Action);
                  }
               }
            else {
               taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1, Properties.Resources.GEN_Error + Properties.Resources.GEN_Debug
                  + string.Format("Write MessageIDs XML file (toal count: {0}): {1}", intMsgIDs, CUtil.RemoveAllCrLf(strMsg))
                  , false, PmgServiceMessage.MessageStyle.Error);
               // A failed write sets both error flags on the host, like every other error path in
               // this class.
               PGenErrorOccurred = true;
               PPop3ErrorOccurred = true;
               }
            }
         catch (Exception ex)
            {
            if (moPmgConfig.POptions.PfDebug) {
               taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1, Properties.Resources.GEN_Error + Properties.Resources.GEN_Debug
                  + string.Format("Exception dans Write MessageIDs timer event: {0}", CUtil.RemoveAllCrLf(ex.Message))
                  , false, PmgServiceMessage.MessageStyle.Error);
               }
            PGenErrorOccurred = true;
            PPop3ErrorOccurred = true;
            }
         finally {
            // Cleared also when MMsgIDsToFile throws, so later MWriteMsgIDsEnable calls can start
            // the timer again.
            mfInsideTimerWriteMsgIDs = false;
            // The restart flag is read before it is cleared: either the timer starts again and the
            // finished event stays reset, or no further write is pending and the event is set.
            if (mfRestartTimerWriteMsgIDs) {
               timerWriteMsgIDs.Start();
               }
            if (!mfRestartTimerWriteMsgIDs) {
               mtimerWriteMsgIDsFinished.Set();
               }
            mfRestartTimerWriteMsgIDs = false;
            }

         }

      //----------------------------------------------------------------------------------------
      public bool PGenErrorOccurred
         {
         // Write-only and sticky: true is passed to the host once, and false is ignored, so this
         // class never clears the host's general error flag.
         set
            {
            if (value && !moServiceHost.PGenErrorOccurred)
               moServiceHost.PGenErrorOccurred = true;
            }
         }
      public bool PPop3ErrorOccurred
         {
         set
            {
            // Unlike the other flags, this one passes the value straight through, so setting false
            // clears the host's POP3 error flag.
            moServiceHost.PPop3ErrorOccurred = value;
            }
         }    
      public bool PVcheckPositive
         {
         set
            {
            // Sticky in the same way as PGenErrorOccurred: only true reaches the host.
            if (value && !moServiceHost.PVcheckPositive)
               moServiceHost.PVcheckPositive = true;
            }
         }    
         public bool PContentCheckPositive {
            set {
               if (value && !moServiceHost.PContentCheckPositive) {
                  moServiceHost.PContentCheckPositive = true;
               }
            }
         }    

      /// <summary>
      /// Public read/write with no lock; this class only sets it in the constructor.
      /// </summary>
      public bool PAtLeastOneConnEstablished { get; set; }
      /// <summary>
      /// When true, taskPop3Download_GetNextPop3Account only hands out accounts that had an error
      /// in the previous session.
      /// </summary>
      private bool PIsErrorRetry { get; set; }
      public bool PShouldReconnect
         {
         get{  return moServiceHost.PShouldReconnect;}
         set{ moServiceHost.PShouldReconnect = value;}
         }
      public CDejaVus PDejaVu { get; private set; }
      public int PConnectionTimeout
         { get { return moServiceHost.PConnectionTimeout; } }
      public string PTempFolder { get; private set; }
      /// <summary>
      /// Worked out in CheckVcheckLicenseAndFolderPermissions: true when virus checking is
      /// configured and both the license and the folder permissions allow it.
      /// </summary>
      public bool PDoVcheck { get; private set; }

      public int PMsgCount
         {
         get { return moServiceHost.PMsgCount  ; }
         set { moServiceHost.PMsgCount = value  ; }
         }
      private long PMsgSize
         {
         get { return moServiceHost.PMsgSize  ; }
         set { moServiceHost.PMsgSize = value  ; }
         }

      /// <summary>
      /// Called by workers on several threads; the lock keeps the count and the total size of the
      /// host in step with each other.
      /// </summary>
      public void MMsgCountAdd(long lngSize)
         {
         lock (mcounterLock)
            {
            // The read-modify-write goes through the host property, so the lock is needed even
            // though the value lives on the host.
            PMsgCount++;
            PMsgSize += lngSize;
            }
         }

      public int PNotRoutedCount
         {
         get { return moServiceHost.PNotRoutedCount  ; }
         set { moServiceHost.PNotRoutedCount = value  ; }
         }
      public void MNotRoutedCountAdd()
         {
         lock (mcounterLock)
            {
            PNotRoutedCount++;
            }
         }


      private int PSpamCount
         {
         get { return moServiceHost.PSpamCount  ; }
         set { moServiceHost.PSpamCount = value  ; }
         }
      public void MSpamCountAdd()
         {
         lock (mcounterLock)
            PSpamCount++;
         }


      private int PVCheckCount
         {
         get { return moServiceHost.PVCheckCount  ; }
         set { moServiceHost.PVCheckCount = value  ; }
         }
      public void MVCheckCountAdd()
         {
         lock (mcounterLock)
            PVCheckCount++;
         }



      public int PMsgTooBigCount
         {
         get { return moServiceHost.PMsgTooBigCount  ; }
         set { moServiceHost.PMsgTooBigCount = value  ; }
         }
      private long PSizeTooBig
         {
         get { return moServiceHost.PSizeTooBig  ; }
         set { moServiceHost.PSizeTooBig = value  ; }
         }
      /// <summary>
      /// Adds a caller-given amount instead of one; the size of large messages is added separately
      /// through MMsgTooBigSizeAdd.
      /// </summary>
      public void MMsgTooBigCountAdd(int intAdd)
         {
         lock (mcounterLock)
            PMsgTooBigCount += intAdd;
         }
      public void MMsgTooBigSizeAdd(int size)
         {
         lock (mcounterLock)
            PSizeTooBig += size;
         }

      public void MInitCountdown(bool? fIncrement = null)
         {
         moServiceHost.MInitCountdown(fIncrement);
         }

      public bool MStart()
         {
         // An unusable configured folder returns false, and the system temp path is used instead.
         bool fUseTempFolder = UseTempFolder(moPmgConfig.PPop3Accounts.PstrTempFolder);
         string strTempFolder;

         if (fUseTempFolder)
            strTempFolder =  moPmgConfig.PPop3Accounts.PstrTempFolder;
         else
            strTempFolder = System.IO.Path.GetTempPath();

         // Leftover temp files from earlier runs are deleted before any worker starts, so a
         // worker's temp files cannot clash with stale ones.
         CleanAllTempFiles(strTempFolder, TMPFILE_Prefix, TMPFILE_EXT);

         // Must run before StartTasks, because workers read PDoVcheck and write through the
         // incoming log file set up here.
         CheckVcheckLicenseAndFolderPermissions();

         taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1,
            string.Format(Properties.Resources.POP3_TempFolder, (fUseTempFolder ? string.Empty : " " + Properties.Resources.GEN_Default), strTempFolder),
            false, PmgServiceMessage.MessageStyle.Normal);
         // Set before any worker is queued, so every worker sees the final folder.
         PTempFolder = strTempFolder;

         CCheckSmtpConnection oConn = new CCheckSmtpConnection(moPmgConfig);

         string strErrMessage;
         int intMaxMsgSize;
         if (oConn.MCheckToInternalMailServer(out strErrMessage, out intMaxMsgSize))
            {
            string sslDisplay = CConfig.SslOptionDisplay(moPmgConfig.PInternalMailServer.P_enumUseSSL);
            // A separator is added only when there is SSL text, so the logged line has no stray
            // comma when SSL is off.
            if (! string.IsNullOrEmpty(sslDisplay)) {
               sslDisplay = ", " + sslDisplay;
               }

            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1,
               string.Format(Properties.Resources.POP3_SmtpConnectionChecked, new object[]{
                moPmgConfig.PInternalMailServer.PMailServerType.PReceiveConnName,
                moPmgConfig.PInternalMailServer.P_intSendIncomingToPort,
                sslDisplay,
                (intMaxMsgSize > 0 ? CUtil.ShowSize(intMaxMsgSize) : Properties.Resources.GEN_Unknown)
                })
               , false, PmgServiceMessage.MessageStyle.Normal);
            // Stored in the configuration for use by the rest of the program; it holds whatever
            // the check returned, including zero.
            moPmgConfig.PInternalMailServer.PintMaxMsgSize = intMaxMsgSize;

            // Start the tasks --------------------------------------
            ThreadPool.QueueUserWorkItem(StartTasks);
            // True only means the workers were queued; completion is reported later through
            // EPop3TasksFinished.
            return true;
            }
         else
            {
            string strMsgError = string.Format(Properties.Resources.POP3_SmtpConnectionFailed,
               moPmgConfig.PInternalMailServer.PMailServerType.PReceiveConnName, moPmgConfig.PInternalMailServer.P_intSendIncomingToPort,
               strErrMessage
               );

            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1,
               Properties.Resources.GEN_Error + strMsgError
               , false, PmgServiceMessage.MessageStyle.Error);
            // Written to the console or event log under ID 1010 as well, because no session runs
            // after this and the failure must be visible outside the session log.
            CServiceHost.WriteToConsoleOrEventlog(strMsgError, false, EventLogEntryType.Error, 1010);
            return false;
            }
         }

      //----------------------------------------------------------------------------------------
      public bool MMustdoPop3Disconnect()
         {
         // Null until StartTasks has created the workers.
         if (tasksPop3Download == null)
            return false;

         if (moPmgConfig.POptions.PfDebug) {
            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 0, Properties.Resources.GEN_Debug + "Called MustDoPop3Disconnect", false, PmgServiceMessage.MessageStyle.Error);
            }

         bool fMustDoPop3Disconnect = false;
         // Uses |= and not ||, so M_MustDoPop3Disconnect is called on every unfinished worker even
         // after one has returned true.
         for (int i = 0; i < tasksPop3Download.Length; i++)
            {
            if (tasksPop3Download[i] != null) {
               if (! tasksPop3Download[i].PTaskFinished)
               fMustDoPop3Disconnect |= tasksPop3Download[i].M_MustDoPop3Disconnect();
               }

            }

         if (moPmgConfig.POptions.PfDebug)
            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 0,
               Properties.Resources.GEN_Debug + "MustDoPop3Disconnect: found " + (fMustDoPop3Disconnect ? ">=1" : "none") + " connected", false, PmgServiceMessage.MessageStyle.Error);
         return fMustDoPop3Disconnect;
         }

      //----------------------------------------------------------------------------------------
      public void MStopAll()
         {
         // Does nothing before StartTasks has created the workers; after the run the entries are
         // null and are skipped.
         if (tasksPop3Download == null)
            return;

         foreach (CPop3Download oPop3Download in tasksPop3Download)
            if (oPop3Download != null)
               oPop3Download.M_Stop();
         }

      //----------------------------------------------------------------------------------------
      public void MLogInbound(int iTask, String strPop3Account, String strFrom, String strToOrig, String strCcOrig, String strFwdTo, String strSubject, int intSize, String strOrigIP)
         {
         // Null when incoming logging is off or its setup failed, and then the message is not
         // logged; iTask is used only to tag an error line.
         if (mIncomingLogFile != null)
            {
            try
               {
               mIncomingLogFile.MLogInbound(strPop3Account, strFrom, strToOrig, strCcOrig, strFwdTo, strSubject, intSize, strOrigIP);
               }
            catch (Exception ex)
               {
               taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toLog, iTask,
                  Properties.Resources.GEN_Error + string.Format("Error writing log file for {0} message: {1}", "incoming", CUtil.RemoveAllCrLf(ex.Message))
                  , false, PmgServiceMessage.MessageStyle.Error);

               // A failed log write is reported and flagged, but it does not stop the download of
               // the message.
               PGenErrorOccurred = true;
               PPop3ErrorOccurred = true;
               }

            }
         }

      //----------------------------------------------------------------------------------------
      public void M_PutMsgIntoQoutQ(string strTag, C_Pop3AccountRebex oPop3Connection, int iMsg)
         {
         // Passed straight to the host, which owns the outgoing queue.
         moServiceHost.M_PutMsgIntoQoutQ(strTag, oPop3Connection, iMsg);
         }

      //----------------------------------------------------------------------------------------
      public bool PConnectionInProgress
         {
         get { return moServiceHost.PSessionInProgress; }
         }
      #region -------------------------------- Private --------------------------------

      /// <summary>
      /// Shared cursor into the account list for all workers; it only moves forward, so each
      /// account is handed out at most once per run.
      /// </summary>
      private int mintCurrentPop3Index = -1;
      private int mCurrTaskNumber = TASKNUMBER_Undefined;

      //----------------------------------------------------------------------------------------
      private void StartTasks(Object threadpoolContext)
         {
         // Thread-pool threads do not inherit the culture of the thread that queued them.
         Thread.CurrentThread.CurrentUICulture = mcurrCult;

         int intNbTasks;
         // Without the multitask license one worker is used whatever is configured, and a warning
         // is logged when more were requested.
         if (false == moPmgConfig.PLicensePmg.P_AllowMultitask) {
            if (moPmgConfig.PPop3Accounts.PintNbPop3Tasks > 1) {
               taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 0, string.Format(Properties.Resources.POP3_ConcurrentNotAllowed, moPmgConfig.PPop3Accounts.PintNbPop3Tasks), false, PmgServiceMessage.MessageStyle.Error);
               }
            intNbTasks = 1;
            }
         else {
            // With the license the count is capped at 12: 20 configured gives 12 workers, 4
            // configured gives 4.
            intNbTasks = Math.Min(moPmgConfig.PPop3Accounts.PintNbPop3Tasks, 12);
            }

         tasksPop3Download = new CPop3Download[intNbTasks];
         ManualResetEvent[] tasksEvents = new ManualResetEvent[intNbTasks];
         for (int i = 0; i < intNbTasks; i++)
            {
            tasksEvents[i] = new ManualResetEvent(false);
            // Each worker gets its own unsignalled event, which it is expected to set when it
            // ends; WaitAll below relies on this.
            tasksPop3Download[i] = new CPop3Download(moPmgConfig, this, tasksEvents[i]);
            // Handlers are attached before the worker is queued, so its first account request
            // already reaches this class.
            tasksPop3Download[i].GetNextPop3Account += new CPop3Download.EventGetNextPop3Account(taskPop3Download_GetNextPop3Account);
            tasksPop3Download[i].EWriteLog += new CPop3Download.EventWriteLog(taskPop3Download_WriteLog);
            tasksPop3Download[i].EWriteStatus += new CPop3Download.EventWriteStatus(taskPop3Download_WriteStatus);
            ThreadPool.QueueUserWorkItem(tasksPop3Download[i].ThreadPoolCallback);
            }

         // Wait for all tasks to end --------------------------------------
         WaitHandle.WaitAll(tasksEvents);

         // Send complete --------------------------------------
         moServiceHost.PStopSessionRequested = true;
         // Sent after the stop request, once no worker is still running.
         moServiceHost.MSendCountDown(PmgServiceMessage.ConnState.msg_CountDownDone);
         // Gives a pending message-ID write up to 6 seconds to end; after that the method goes on
         // even if the write is still running.
         mtimerWriteMsgIDsFinished.WaitOne(6000);

         if (moPmgConfig.POptions.PfDebug)
            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 0, Properties.Resources.GEN_Debug + "All POP3 download tasks done", false, PmgServiceMessage.MessageStyle.Action);


         // Unregister events --------------------------------------
         for (int i = 0; i < tasksPop3Download.Length; i++)
            {
            // Each detach is wrapped so that one failure does not stop cleanup of the others.
            try { tasksPop3Download[i].GetNextPop3Account -= new CPop3Download.EventGetNextPop3Account(taskPop3Download_GetNextPop3Account); } catch (Exception) { }
            try { tasksPop3Download[i].EWriteLog -= new CPop3Download.EventWriteLog(taskPop3Download_WriteLog); } catch (Exception) { }
            try { tasksPop3Download[i].EWriteStatus -= new CPop3Download.EventWriteStatus(taskPop3Download_WriteStatus); } catch (Exception) { }
            // Clearing the entries makes MMustdoPop3Disconnect and MStopAll skip these workers
            // from now on.
            tasksPop3Download[i] = null;
            }

         // After this the timer no longer writes message IDs for this instance.
         try { timerWriteMsgIDs.Elapsed -= new System.Timers.ElapsedEventHandler(timerWriteMsgIDs_Elapsed); } catch (Exception) { }

         // Notify that the tasks are done 
         if (EPop3TasksFinished != null)
            EPop3TasksFinished(this);

         }
      public delegate void EventPop3TasksFinished(object sender);
      public delegate void EventWriteLog(object sender, PmgServiceMessage.MsgType messType, Int32 intTaskNumber, String strMsg, bool fAppendToPrev, PmgServiceMessage.MessageStyle messStyle);
      public delegate void EventWriteStatus(object sender, String strMsg);

      //----------------------------------------------------------------------------------------
      private void taskPop3Download_GetNextPop3Account(object sender, ref Int32 intTaskNumber, out CPop3Account oPop3Account)
         {
         // Locking the list serializes requests from all workers, so the cursor and the task
         // counter never give out the same value twice.
         lock (moPmgConfig.PPop3Accounts.PList)
            {
            do
               {
               // Numbers are given out in order of first request: 0, 1, 2 and so on. Later calls
               // keep the number the worker already has.
               if (intTaskNumber == TASKNUMBER_Undefined)
                  intTaskNumber = ++mCurrTaskNumber; 
               mintCurrentPop3Index++;
               // Past the end, null is returned, which tells the worker there is nothing left;
               // every later call also returns null.
               if (mintCurrentPop3Index >= moPmgConfig.PPop3Accounts.PList.Count)
                  {
                  oPop3Account = null;
                  break;
                  }
               else
                  {
                  oPop3Account = moPmgConfig.PPop3Accounts.PList[mintCurrentPop3Index];
                  }
               }
            // Disabled accounts, accounts with no matching recipient and, on a retry, accounts
            // without an error in the previous session are skipped. For three accounts with the
            // second disabled, successive calls return the first, the third, then null.
            while (oPop3Account.PfDisable
                     || (!oPop3Account.MHasAtLeastOneRecipient(moPmgConfig.PRecipients))
                     || (PIsErrorRetry
                           && (! moPmgConfig.PServiceData.MGetPop3AccountEntry(oPop3Account).PErrInPevisousSession)
                        )
                  );
            }
         }

      //----------------------------------------------------------------------------------------
      private void taskPop3Download_WriteLog(object sender, PmgServiceMessage.MsgType messType, Int32 intTaskNumber,
         String strMsg, bool fAppendToPrev, PmgServiceMessage.MessageStyle messStyle)
         {
         // With no subscriber, messages from this class and from all workers are dropped without
         // error.
         if (EWriteLog != null)
            EWriteLog(sender, messType, intTaskNumber, strMsg, fAppendToPrev, messStyle);
         }

      //----------------------------------------------------------------------------------------
      private void taskPop3Download_WriteStatus(object sender, String strMsg)
         {
         if (EWriteStatus != null)
            EWriteStatus(sender, strMsg);
         }

      //----------------------------------------------------------------------------------------
      private bool UseTempFolder(string strTempFolder)
         {
         // No configured folder is not an error: false is returned without logging or setting
         // error flags.
         if (string.IsNullOrEmpty(strTempFolder))
            return false;

         bool fOk;
         if (System.IO.Directory.Exists(strTempFolder))
            {
            string strErrMess;
            // Checks write access by using a probe file named pmgpermcheck.tmp in the folder.
            fOk = CVirusCheck.M_CheckRwPermsInFolder(moPmgConfig.PConfig, strTempFolder
               , "pmgpermcheck.tmp", out strErrMess);
            if (false == fOk)
               {
               taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1
                  , Properties.Resources.GEN_Error + string.Format("Insufficient permissions in configured temp folder ({0}): {1}"
                     , strTempFolder, strErrMess)
                  , false
                  , PmgServiceMessage.MessageStyle.Error);
               fOk = false;
               }
            }
         else
            {
            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1, Properties.Resources.GEN_Error + string.Format("Given temp folder ({0}) not found", strTempFolder), false, PmgServiceMessage.MessageStyle.Error);
            fOk = false;
            }
         // Both failure paths, a missing folder or missing permissions, set the error flags,
         // though MStart still goes on with the system temp folder.
         if (! fOk)
            {
            PGenErrorOccurred = true;
            PPop3ErrorOccurred = true;
            }

         return fOk;
         }

      //----------------------------------------------------------------------------------------
      private void CleanAllTempFiles(String strPath, string strPrefix, string strExt)
         {
         try
            {
            // The pattern is built from prefix and extension, for example "pmg-*.tmp"; only the
            // top folder is searched.
            string[] astrFiles = System.IO.Directory.GetFiles(strPath, strPrefix + "*." + strExt);
            foreach (string strFile in astrFiles)
               {
               // A file that cannot be deleted is skipped so the others are still removed.
               try { System.IO.File.Delete(strFile); }
               catch (Exception) { }
               }
            }
         catch (Exception) { }
         }

      //----------------------------------------------------------------------------------------
      private void CheckVcheckLicenseAndFolderPermissions()
         {
         // Any setting other than No turns checking on here; the checks below can turn it off
         // again.
         PDoVcheck = moPmgConfig.PRules.PVirusCheck.PDoVCheck != CVirusCheck.DoIt.No;
         if (PDoVcheck
            && !moPmgConfig.PLicensePmg.P_AllowVCheck
            )
            {
            taskPop3Download_WriteLog(this,
               PmgServiceMessage.MsgType.toCmdLine, 1,
                 Properties.Resources.GEN_Error + Properties.Resources.POP3_VCheck + Properties.Resources.POP3_Vcheck_NotAllowed
               , false, PmgServiceMessage.MessageStyle.Error);
            // The host's virus-check flag is set when checking is wanted but not licensed,
            // alongside switching checking off.
            PVcheckPositive = true;
            PDoVcheck = false;
            }

         string strErrMessage;
         // The permission check runs only if checking is still on after the license test.
         if (PDoVcheck && !moPmgConfig.PRules.PVirusCheck.MChekRwPermsInFolder(moPmgConfig.PConfig, out strErrMessage))
            {
            taskPop3Download_WriteLog(this,
               PmgServiceMessage.MsgType.toCmdLine, 1,
               Properties.Resources.GEN_Error
                  + Properties.Resources.POP3_VCheck
                  + string.Format(Properties.Resources.POP3_Vcheck_InsufficientPermissions, moPmgConfig.PRules.PVirusCheck.PstrVCheckInFolder, strErrMessage)
               , false, PmgServiceMessage.MessageStyle.Error);

            PDoVcheck = false;
            PVcheckPositive = true;
            PPop3ErrorOccurred = true;
            PGenErrorOccurred = true;
            }

         try
            {
            // Only element 0 of the incoming logging setting decides whether a log file is
            // created.
            mIncomingLogFile = !moPmgConfig.POptions.PLogging.PLogIncoming[0] ? null :
               new CLogFile(moPmgConfig.PConfig, moPmgConfig.POptions.PLogging, COptions.CLogging.LogType.Incoming, moPmgConfig.POptions.PLogging.PLogPeriod);
            }
         catch (Exception ex)
            {
            taskPop3Download_WriteLog(this, PmgServiceMessage.MsgType.toCmdLine, 1,
               Properties.Resources.GEN_Error + string.Format("Error preparing log for {0}: {1}", "incoming messages", CUtil.RemoveAllCrLf(ex.Message))
               , false, PmgServiceMessage.MessageStyle.Error);

            PGenErrorOccurred = true;
            PPop3ErrorOccurred = true;
            // Cleared again so a half-built log is never used; MLogInbound then does nothing.
            mIncomingLogFile = null;
            }
         }
      //************************************************************************************
      #endregion

      }
   }
