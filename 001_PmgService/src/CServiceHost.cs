/*
 * Runs a Windows service that downloads mail from POP3 accounts on a schedule and, depending on
 * configuration, runs an outgoing queue server and outgoing dequeue workers. Output goes to
 * remote-control clients, session logs, and the console or the Windows event log. OnStart reads
 * the configuration and license, then builds the scheduler, the remote-control server, the queues
 * and a ten-second timer. Each timer tick either advances a running session or asks the scheduler
 * whether to start one. A session lasts from a successful POP3 start until the downloads, and any
 * dequeue workers bound to the session, report done. Two manual-reset events track busy tasks so
 * OnStop can wait for them.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Timers;
using System.Runtime.InteropServices;
using System.Threading;

using Pmg.Service.Framework;
using Pmg.Service.Tasks;
using GenUtilB;
using GenUtilC;
using TalneFen;
using AsyncClientServerLib.Message;
using RenroLin;
using Microsoft.Win32;
using Pmg.Service.Properties;
using AsyncClientServerLib;

namespace Pmg.Service
{
  [WindowsService("BELBEDOR.MailGate",
        DisplayName = "BELBEDOR MailGate",
        Description = "Worker process for BELBEDOR MailGate: POP3/SMTP Gateway for Microsoft Exchange, Lotus Domino.",
        EventLogSource = "BELBEDOR.MailGate",
        StartMode = System.ServiceProcess.ServiceStartMode.Automatic,
        CanStop = true,
        CanPauseAndContinue = true,
        CanShutdown = true)]
  public class CServiceHost : IWindowsService, IDisposable
  {
    /// <summary>
    /// UI culture of the thread that constructs the host. Timer callbacks run on thread-pool
    /// threads, so each tick copies this culture back and localized resource strings match the
    /// startup language.
    /// </summary>
    private CultureInfo mcurrCult = Thread.CurrentThread.CurrentUICulture;

    /// <summary>
    /// Configuration and license state. ReadParms(false) creates it during OpenHost, and later
    /// reads refresh it in place. Almost every method dereferences it, so nothing here may run
    /// before OpenHost.
    /// </summary>
    private ConfigProg.CPmgConfig moPmgConfig;

    /// <summary>
    /// True until NotifyInvalidUpgrade first runs. Only that first call sends its messages to the
    /// event log; later calls reach the console only.
    /// </summary>
    private bool mfNotifyInvalidUpgradeInReg = true;
    /// <summary>
    /// Starts as yesterday so the first license-expiry warning of a day reaches the event log. Once
    /// it holds today, later warnings that day are console-only. Example: the first session today
    /// compares yesterday with today, writes the entry, then stores today.
    /// </summary>
    private DateTime mdatLastLicenseExpiresWarningInReg = DateTime.Today.Subtract(new TimeSpan(1, 0, 0, 0));

    /// <summary>
    /// One event per long-running task, signaled while the task is idle and reset while it runs.
    /// CloseHost probes them with WaitOne(0) and then waits on both before shutting down.
    /// </summary>
    private ManualResetEvent[] mCurrentTaskLocks;
    /// <summary>
    /// Indexes into mCurrentTaskLocks, which has exactly these two slots.
    /// </summary>
    private const int TASKLOCK_Pop3Download = 0;
    private const int TASKLOCK_OutDeQ = 1;

    private CRemoteControlServer mRemCtlServer;

    /// <summary>
    /// Non-repeating timer that drives the main loop. The Elapsed handler disables it on entry and
    /// re-enables it in finally. Ticks therefore never overlap, and the next one comes
    /// TIMER_Interval_sec after the previous one finished.
    /// </summary>
    private System.Timers.Timer timerTick;
    /// <summary>
    /// Tick period in seconds. SetConnectionTimeout also multiplies the timer bias by this value.
    /// </summary>
    private const int TIMER_Interval_sec = 10;
    public const string ALERT_LABEL = "*** ";

    /// <summary>
    /// True until the first SendSessionLog completes. It forces the file session log to be written
    /// and adds the /1st marker to the tag.
    /// </summary>
    private bool mfFirstTime = true;
    /// <summary>
    /// Set in SessionStart. SessionEndReporting uses it as the start time and to compute the
    /// session duration in minutes.
    /// </summary>
    private DateTime mdatSessionStart;
    /// <summary>
    /// Event IDs passed with entries to WriteToConsoleOrEventlog and WriteToEventLog, grouped by
    /// the kind of event their names give.
    /// </summary>
    public const int EVENTLOGID_StartConn = 1000;
    public const int EVENTLOG_STARTCONN_PROB = 1010;
    public const int EVENTLOGID_FATAL_ERROR = 1020;
    public const int EVENTLOG_LICENSEPROBLEM = 1030;
    public const int EVENTLOG_LICENSE_EXPIRES = 1040;
    public const int EVENTLOG_LICENSE_EXPIRED = 1050;
    public const int EVENTLOG_CONFIG_PROBLEM = 1060;
    public const int EVENTLOG_GENERAL_PROBLEM = 1070;
    public const int EVENTLOG_ENDCONN_ERR_RETRY = 2001;
    public const int EVENTLOG_ENDCONN_ERR_NORETRY = 2002;
    public const int EVENTLOG_ENDCONN_ERR_RETRY0 = 2003;
    public const int EVENTLOG_ENDCONN_OK = 2010;

    /// <summary>
    /// A remote-control start request sets this together with the requesting endpoint. Every tick
    /// that finds a session in progress clears the flag again; the endpoint is kept.
    /// </summary>
    public bool PStartSessionRequested { get; set; }
    public string PStartSessionEndPoint { get; private set; }
    /// <summary>
    /// Set by a remote-control stop request. While a session runs it makes the tick report
    /// WantToStop. The POP3 finished handler clears it.
    /// </summary>
    public bool PStopSessionRequested { get; set; }

    /// <summary>
    /// Error and detection flags for the current session. They are settable from outside the class.
    /// SendSessionLog combines them into the error flag and tag, and SessionEnd clears all six
    /// afterwards.
    /// </summary>
    public bool PPop3ErrorOccurred { get; set; }
    public bool PContentCheckPositive { get; set; }
    public bool PVcheckPositive { get; set; }
    public bool PGenErrorOccurred { get; set; }
    public bool PSmtpErrorOccurred { get; set; }
    public bool PSmtpQErrorOccurred { get; set; }
    /// <summary>
    /// Per-session counters. SessionStart zeroes them and SessionEndReporting reports them.
    /// </summary>
    public int PMsgCount { get; set; }
    public long PMsgSize { get; set; }
    public int PNotRoutedCount { get; set; }
    public int PSpamCount { get; set; }
    public int PVCheckCount { get; set; }
    public int PMsgTooBigCount { get; set; }
    public long PSizeTooBig { get; set; }
    /// <summary>
    /// Sent-mail totals are nullable. While null, the sent line is skipped and zero is written to
    /// the log file. Once non-null, they are reset to zero after each report rather than back to
    /// null.
    /// </summary>
    public int? PMsgCountSentInSession { get; set; }
    public long? PMsgSizeSentInSession { get; set; }

    private string mstrMsgCounts = string.Empty;

    /// <summary>
    /// Created in StartScheduler before the timer starts. It decides when to connect, runs the
    /// countdown, tracks retries, and its PStopped flag is set when the license key is invalid.
    /// </summary>
    private CScheduler mScheduler;

    /// <summary>
    /// Passed to the scheduler in SessionEnd when it updates the retry count.
    /// </summary>
    public bool PShouldReconnect { get; set; }

    /// <summary>
    /// Forwards to the scheduler. StartPop3Downloads calls the same method with null.
    /// </summary>
    public void MInitCountdown(bool? fIncrement)
    {
      mScheduler.MInitCountdown(fIncrement);
    }

    /// <summary>
    /// Seconds. SetConnectionTimeout recomputes it on every successful configuration read.
    /// </summary>
    public int PConnectionTimeout { get; private set; }

    /// <summary>
    /// Both task events start signaled (idle), so CloseHost does not wait for tasks that never
    /// started.
    /// </summary>
    public CServiceHost()
    {
      mCurrentTaskLocks = new ManualResetEvent[2];
      mCurrentTaskLocks[TASKLOCK_Pop3Download] = new ManualResetEvent(true);
      mCurrentTaskLocks[TASKLOCK_OutDeQ] = new ManualResetEvent(true);
    }

    public void Dispose()
    {
    }

    /// <summary>
    /// Order matters. The configuration must exist before the scheduler and queues use it, and the
    /// timer starts last so the first tick finds everything built. If the outgoing-queue folder
    /// cannot be created, the host closes again and no timer is ever started.
    /// </summary>
    private void OpenHost()
    {
      ReadParms(false);
      StartRemoteControlServer();
      StartScheduler();
      if (!StartOutQ())
      {
        CloseHost();
        return;
      }

      // In independent mode the dequeue workers run for the whole service life instead of per
      // session.
      if (POutDeQIndependant)
      {
        OutDeQStart();
      }
      StartTimer();
      ConfigNotifications();
    }
    /// <summary>
    /// For an old Version, the eventsource can be in the BELBEDOR.Mail gateway subkey
    /// and point to an unexisting pmgatmsg.dll
    /// </summary>
    private static void DeleteOldEventSource()
    {
      try
      {
        RegistryKey eventLogKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\EventLog\Application\BELBEDOR.MailGate", false);
        if (eventLogKey == null)
          return;
        string eventMessageFile = eventLogKey.GetValue("EVENTMESSAGEFILE").ToString();
        if (string.IsNullOrEmpty(eventMessageFile))
          return;
        if (eventMessageFile.EndsWith("pmgatmsg.dll", StringComparison.InvariantCultureIgnoreCase))
        {
          eventLogKey = null;
          // The parent key is reopened writable to delete the whole source subkey. Passing false
          // means a missing subkey does not throw.
          eventLogKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\EventLog\Application", true);
          if (eventLogKey != null)
            eventLogKey.DeleteSubKey("BELBEDOR.MailGate", false);
        }
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Stops busy download or dequeue work and tells remote clients. It then waits up to 30 seconds
    /// for both tasks to signal idle. Finally it stops the timer, writes the outgoing-queue XML and
    /// stops the remote-control server. Because the wait has a timeout, shutdown continues even if
    /// a task never finishes.
    /// </summary>
    private void CloseHost()
    {
      if (mCurrentTaskLocks != null)
      {
        // WaitOne(0) returns false when the event is reset, that is, while the task is still
        // running.
        if (!mCurrentTaskLocks[TASKLOCK_Pop3Download].WaitOne(0) && moPop3Downloads != null)
          moPop3Downloads.MStopAll();
        if (!mCurrentTaskLocks[TASKLOCK_OutDeQ].WaitOne(0) && mOutDeQs != null)
          mOutDeQs.MStopAll();
      }

      if (mRemCtlServer != null)
        mRemCtlServer.MSendTextToAll(
            PmgServiceMessage.MsgType.General,
            0,
            PmgServiceMessage.MessageStyle.Debug,
            "stop requested",
            false);
      if (mCurrentTaskLocks != null)
        WaitHandle.WaitAll(mCurrentTaskLocks, 30000);

      if (timerTick != null)
      {
        timerTick.Stop();
        timerTick.Close();
      }
      if (mOutQMaint != null)
        mOutQMaint.MWriteOutQXMLNow();
      if (mRemCtlServer != null)
        mRemCtlServer.MStop();
    }

    /// <summary>
    /// Reads the configuration and license. With fRefreshOnly false it builds a new CPmgConfig.
    /// With true it refreshes the existing one and reapplies changes to the scheduler, queue
    /// server, dequeue workers and notifications. A failed license read is reported and ends in
    /// Program.WaitOnConsoleOrStopService.
    /// </summary>
    private void ReadParms(bool fRefreshOnly)
    {
      List<string> listMsgReadingLicense;
      bool fReadingLicOk;
      string strExistingLicenseFingerPrint = string.Empty;
      string strConfigInfoMsg = string.Empty;
      // Remembers the current license fingerprint before refreshing, so a changed license can be
      // detected below.
      if (fRefreshOnly && moPmgConfig.PLicensePmg != null)
        strExistingLicenseFingerPrint = moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2;
      if (fRefreshOnly)
        fReadingLicOk = moPmgConfig.MRefreshConfig(out listMsgReadingLicense);
      else
        moPmgConfig = new ConfigProg.CPmgConfig(
            string.Empty,
            string.Empty,
            false,
            out fReadingLicOk,
            out strConfigInfoMsg,
            out listMsgReadingLicense);
      // Session-log channels are reconfigured right after each read, so the MAddToLog calls below
      // already use the new recipients.
      ConfigSessLogMsgIntExt();
      if (fReadingLicOk && listMsgReadingLicense != null)
      {
        WriteToConsoleOrEventlog(
            string.Format(
                "{0} raised the following messages:",
                (fRefreshOnly ? "Updating configuration data" : "Initialization")),
            true,
            (fReadingLicOk ? EventLogEntryType.Warning : EventLogEntryType.Error),
            EVENTLOGID_StartConn);
        foreach (string msg in listMsgReadingLicense)
        {
          WriteToConsoleOrEventlog(
              msg,
              true,
              (fReadingLicOk ? EventLogEntryType.Warning : EventLogEntryType.Error),
              EVENTLOGID_StartConn);
        }
      }

      // Successful read: announces version and configuration source, pushes license data to the
      // machine settings when needed, and on refresh reapplies settings to the running parts.
      if (fReadingLicOk)
      {
        string strConfigFileMsg =
            string.Format(
                Pmg.Service.Properties.Resources.GEN_Config_Read,
                (fRefreshOnly ?
                    Pmg.Service.Properties.Resources.GEN_Config_Update :
                    Pmg.Service.Properties.Resources.GEN_Config_Init));
        WriteToConsoleOrEventlog(
            string.Format(
                "BELBEDOR MailGate {0} {1}",
                string.Format(
                    Pmg.Service.Properties.Resources.GEN_Version,
                    CUtil.ConstructAppVersionNumber()),
                strConfigFileMsg),
            true,
            EventLogEntryType.Information,
            EVENTLOGID_StartConn);
        // Only the initial read gets a configuration info message, from the CPmgConfig
        // constructor.
        if (!fRefreshOnly)
        {
          MAddToLog(
              this,
              PmgServiceMessage.MsgType.General,
              0,
              strConfigInfoMsg,
              false,
              PmgServiceMessage.MessageStyle.Normal);
          WriteToConsoleOrEventlog(
                strConfigInfoMsg,
                true,
                EventLogEntryType.Information,
                EVENTLOGID_StartConn);
        }

        // License data goes into the machine configuration on every initial read. On refresh it
        // goes only when a license exists and its fingerprint differs from the one saved above.
        // Example: an unchanged fingerprint on refresh skips Set_Localmachine.
        if (!fRefreshOnly ||
            moPmgConfig.PLicensePmg != null &&
                !string.Equals(
                    strExistingLicenseFingerPrint,
                    moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2,
                    StringComparison.InvariantCulture))
        {
          // Defaults used when no license object exists: zero users, no features, no owner and no
          // expiry.
          int intLicenseNbUsersFromWeb = 0;
          bool fLicenseAllowOutgoingFromWeb = false;
          bool fLicenseAllowRulesFromWeb = false;
          bool fLicenseAllowSSLFromWeb = false;
          bool fLicenseAllowVCheckFromWeb = false;
          bool fLicenseAllowMultitaskFromWeb = false;
          string strLicenseProprioFromWeb = string.Empty;
          DateTime? datLicenseExpiresFromWeb = null;
          string strLicenseFingerPrint = string.Empty;
          if (moPmgConfig.PLicensePmg != null)
          {
            strLicenseProprioFromWeb = moPmgConfig.PLicensePmg.P_Proprio;
            // DateTime.MinValue means no expiration and is passed on as null.
            if (moPmgConfig.PLicensePmg.P_datExpiration != DateTime.MinValue)
              datLicenseExpiresFromWeb = moPmgConfig.PLicensePmg.P_datExpiration;
            intLicenseNbUsersFromWeb = moPmgConfig.PLicensePmg.P_NombreLicences;
            fLicenseAllowOutgoingFromWeb = moPmgConfig.PLicensePmg.P_AllowOutgoing;
            fLicenseAllowRulesFromWeb = moPmgConfig.PLicensePmg.P_AllowRules;
            fLicenseAllowSSLFromWeb = moPmgConfig.PLicensePmg.P_AllowSSL;
            fLicenseAllowVCheckFromWeb = moPmgConfig.PLicensePmg.P_AllowVCheck;
            fLicenseAllowMultitaskFromWeb = moPmgConfig.PLicensePmg.P_AllowMultitask;
            strLicenseFingerPrint = moPmgConfig.PLicensePmg.P_LicenseFingerPrintV2;
          }
          moPmgConfig.PConfig.Set_Localmachine(
              datLicenseExpiresFromWeb,
              strLicenseProprioFromWeb,
              intLicenseNbUsersFromWeb,
              fLicenseAllowOutgoingFromWeb,
              fLicenseAllowRulesFromWeb,
              fLicenseAllowSSLFromWeb,
              fLicenseAllowVCheckFromWeb,
              fLicenseAllowMultitaskFromWeb,
              strLicenseFingerPrint);
        }
        // Recomputed on each successful read because the timer bias can change with the
        // configuration.
        SetConnectionTimeout();
        
        // The refresh path applies new settings to the objects already running and returns. On the
        // initial path, OpenHost builds those objects afterwards.
        if (fRefreshOnly)
        {
          MAddToLog(
                  this,
                  PmgServiceMessage.MsgType.General,
                  0,
                  strConfigFileMsg,
                  false,
                  PmgServiceMessage.MessageStyle.Normal);
          if (mScheduler != null)
            mScheduler.MInit();
          // Restarts the queue server if its address or port changed. It also starts or stops the
          // server when queue handling was switched on or off.
          QOutgoingCheckForPortChange();
          if (mOutQ != null)
            mOutQ.MUpdateParms();

          // The sequence mode may have changed. Independent mode needs the dequeue workers running
          // now; session-bound mode stops them until the next session starts them.
          if (POutDeQIndependant)
            OutDeQStart();
          else
            OutDeQStop();
          if (mOutDeQs != null)
            mOutDeQs.MConfigLogging();

          ConfigNotifications();
          return;
        }
      }
      else
      {
        if (!fReadingLicOk)
        {
          WriteToConsoleOrEventlog(
              "Fatal error.",
              false,
              EventLogEntryType.Error,
              EVENTLOGID_FATAL_ERROR);
        }
        WriteToConsoleOrEventlog(
            string.Format(
                "{0} raised the following messages:",
                (fRefreshOnly ? "Updating" : "Initialization")),
            false,
            (fReadingLicOk ? EventLogEntryType.Warning : EventLogEntryType.Error),
            EVENTLOG_CONFIG_PROBLEM);
        if (listMsgReadingLicense != null)
        {
          foreach (string msg in listMsgReadingLicense)
          {
            WriteToConsoleOrEventlog(
                msg,
                false,
                EventLogEntryType.Error,
                EVENTLOG_CONFIG_PROBLEM);
          }
        }
        // Hands control to Program, which waits in console mode or stops the service.
        Program.WaitOnConsoleOrStopService();
      }
    }

    /// <summary>
    /// Logs which header removal and outgoing filter options are active, then sets the scheduler's
    /// stopped state from the license key. This runs after every successful read, so a license that
    /// becomes valid on refresh clears PStopped again.
    /// </summary>
    private void ConfigNotifications()
    {
      // The header list is logged only when it has entries. The other lists below are checked only
      // for null.
      if (moPmgConfig.PPop3Accounts.PlistDeleteHeaders != null &&
          moPmgConfig.PPop3Accounts.PlistDeleteHeaders.Count > 0)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.Fatal,
            0,
            string.Format(
                "The following message headers will be removed: {0}",
                string.Join(", ", moPmgConfig.PPop3Accounts.PlistDeleteHeaders.ToArray())),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (moPmgConfig.POutgoing.P_OofMakeAnonymous)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.Pop3,
            0,
            "Sender's address will be removed from Out-of-office replies. " +
                string.Format(
                  "Out-of-office prefixes: {0}",
                  string.Join(", ", moPmgConfig.POutgoing.P_OofPrefix)),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (moPmgConfig.POutgoing.ParrNeverFreezeFrom != null)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.Pop3,
            0,
            string.Format(
                "Never freeze messages from: {0}",
                string.Join(", ", moPmgConfig.POutgoing.ParrNeverFreezeFrom)),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (moPmgConfig.POutgoing.ParrNeverFreezeTo != null)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.Pop3,
            0,
            string.Format(
                "Never freeze messages to: {0}",
                string.Join(", ", moPmgConfig.POutgoing.ParrNeverFreezeTo)),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (moPmgConfig.POutgoing.ParrSilentDropSubjectPrefix != null)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.Pop3,
            0,
            string.Format(
                "Silently drop messages with subject prefix: {0}",
                string.Join(", ", moPmgConfig.POutgoing.ParrSilentDropSubjectPrefix)),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      // An invalid key stops scheduled downloads. The tick still calls MCheckToConnect and
      // connects anyway when it reports fAlsoConnect.
      mScheduler.PStopped = !moPmgConfig.PLicensePmg.M_LicKeyValid();
      if (mScheduler.PStopped)
        NotifyInvalidUpgrade();
    }
    /// <summary>
    /// Derives the connection timeout from the timer bias, counted in 10-second ticks. Normally six
    /// ticks are subtracted; if that leaves under 20 seconds, half the bias (integer division) is
    /// used, with a floor of 3. Examples: bias 12 gives (12-6)*10 = 60; bias 7 gives 10, then
    /// 7/2*10 = 30; bias 1 gives 0, raised to 3.
    /// </summary>
    private void SetConnectionTimeout()
    {
      int intTimerBias = moPmgConfig.POptions.PTimerbiasWithConnection;
      double dblTimeout_sec = (intTimerBias - 6) * TIMER_Interval_sec;
      if (dblTimeout_sec < 20)
        dblTimeout_sec = intTimerBias / 2 * TIMER_Interval_sec;
      if (dblTimeout_sec < 3)
        dblTimeout_sec = 3;

      PConnectionTimeout = Convert.ToInt32(dblTimeout_sec);
    }

    /// <summary>
    /// Clears any pending start request and subscribes to commands from remote-control clients.
    /// </summary>
    private void StartRemoteControlServer()
    {
      PStartSessionRequested = false;
      mRemCtlServer = new CRemoteControlServer();
      mRemCtlServer.CommandReceived += new CRemoteControlServer.EventCommandReceived(RemCtlCommandReceived);
    }
    /// <summary>
    /// Handles remote start and stop requests. Each is written to the console or event log, echoed
    /// to all remote clients, and turned into a flag. A start request only records the flag and
    /// endpoint. A stop request also halts running downloads at once, and the dequeue workers when
    /// they are bound to the session.
    /// </summary>
    private void RemCtlCommandReceived(
        object sender,
        string remoteEndpoint,
        PmgServiceMessage.MsgType messType)
    {
      if (messType == PmgServiceMessage.MsgType.RequestSessionStart)
      {
        WriteToConsoleOrEventlog(
            string.Format(
                Pmg.Service.Properties.Resources.SESS_RequestStart,
                remoteEndpoint),
            true,
            EventLogEntryType.Information,
            EVENTLOGID_StartConn);
        mRemCtlServer.MSendTextToAll(
            PmgServiceMessage.MsgType.General,
            0,
            PmgServiceMessage.MessageStyle.Normal,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_RequestStart,
                remoteEndpoint),
            false);

        PStartSessionRequested = true;
        PStartSessionEndPoint = remoteEndpoint;
      }
      else if (messType == PmgServiceMessage.MsgType.RequestSessionStop)
      {
        WriteToConsoleOrEventlog(
            string.Format(
                Pmg.Service.Properties.Resources.SESS_RequestStop,
                remoteEndpoint),
            true,
            EventLogEntryType.Information,
            EVENTLOGID_StartConn);
        mRemCtlServer.MSendTextToAll(
            PmgServiceMessage.MsgType.General,
            0,
            PmgServiceMessage.MessageStyle.Normal,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_RequestStop,
                remoteEndpoint),
            false);

        PStopSessionRequested = true;

        if (moPop3Downloads != null)
          moPop3Downloads.MStopAll();
        if (!POutDeQIndependant)
        {
          if (mOutDeQs != null)
            mOutDeQs.MStopAll();
        }
      }
    }

    /// <summary>
    /// Needs moPmgConfig, so it runs after ReadParms.
    /// </summary>
    private void StartScheduler()
    {
      mScheduler = new CScheduler(this, moPmgConfig);
    }

    private void StartTimer()
    {
      timerTick = new System.Timers.Timer();
      timerTick.Interval = (double)TIMER_Interval_sec * 1000;
      timerTick.AutoReset = false;
      timerTick.Elapsed += new ElapsedEventHandler(timerTick_Elapsed);
      timerTick.Enabled = true;
    }

    /// <summary>
    /// Connection state last computed by a tick or set by MSendCountDown, and sent to remote
    /// clients with the countdown.
    /// </summary>
    private PmgServiceMessage.ConnState PConnState { get; set; }

    /// <summary>
    /// Main loop. Outside a session it applies configuration changes, clears message IDs marked for
    /// deletion and asks the scheduler whether to connect. Inside a session it lets the scheduler
    /// count down and, once MDecrementAndCheck returns false, winds up the downloads and ends the
    /// session. Any exception is reported and sets error flags so the next session log is flagged.
    /// </summary>
    private void timerTick_Elapsed(object sender, ElapsedEventArgs e)
    {
      // Flag on False after test, waiting the end of the work done, in order to avoid reenty
      timerTick.Enabled = false;
      try
      {
        Thread.CurrentThread.CurrentUICulture = mcurrCult;

        // Active, WantToStop after a stop request, or Idle outside a session. The Connecting state
        // may overwrite it below.
        PConnState = PSessionInProgress ?
            (PStopSessionRequested ?
                PmgServiceMessage.ConnState.WantToStop :
                PmgServiceMessage.ConnState.Active) :
            PmgServiceMessage.ConnState.Idle;

        if (mOutQMaint != null)
          mOutQMaint.MCheckQueueMaint();

        if (PSessionInProgress)
        {
          PStartSessionRequested = false;
          // While this returns true the session continues. When no POP3 download is running, the
          // scheduler may start another download run within the same session.
          if (mScheduler.MDecrementAndCheck(moPop3Downloads))
          {
            bool fIsErrorRetry;
            bool fAlsoConnect;
            if (!mfPop3DownloadCurrent && !mScheduler.PStopped)
            {
              if (mScheduler.MCheckToConnect(out fIsErrorRetry, out fAlsoConnect))
                StartPop3Downloads(fIsErrorRetry);
            }
          }
          else
          {
            // The session is over. If downloads still exist, their finished handler runs directly
            // and may end the session itself. SessionEnd is then called anyway, forcing the end
            // even when the handler left it to busy dequeue workers. A repeated call returns at
            // once.
            if (moPop3Downloads == null)
              SessionEnd();
            else
            {
              moPop3Dwonloads_Pop3TasksFinished(this);
              SessionEnd();
            }
          }
        }
        else
        {
          // Configuration changes are applied only between sessions.
          if (moPmgConfig.PConfig.ParmsChangedGet())
            ReadParms(true);

          ClearIncomingMessageIDs();

          bool fIsErrorRetry;
          bool fAlsoConnect;
          if (mScheduler.MCheckToConnect(out fIsErrorRetry, out fAlsoConnect))
          {
            // With an invalid license this notification repeats on every successful check, but
            // only the first one reaches the event log.
            if (mScheduler.PStopped)
            {
              NotifyInvalidUpgrade();
            }
            // fAlsoConnect lets the scheduler override the stopped state.
            if (!mScheduler.PStopped || fAlsoConnect)
            {
              StartPop3Downloads(fIsErrorRetry);
              PConnState = PmgServiceMessage.ConnState.Connecting;
              // Runs the countdown once right away for the session just started.
              mScheduler.MDecrementAndCheck(moPop3Downloads);
            }
          }
        }

        MSendCountDown(PConnState);
        MWriteStatus(string.Empty);
      }
      catch (Exception ex)
      {
        mRemCtlServer.MSendTextToAll(
            PmgServiceMessage.MsgType.General,
            0,
            PmgServiceMessage.MessageStyle.Highlight,
            string.Format(
                "Exception in ServiceHost.timerTick_Elapsed: {0}",
                CUtil.RemoveAllCrLf(ex.Message)),
            false);

        // Because PPop3ErrorOccurred alone sets the session-log error flag, these assignments make
        // the next session log count as an error.
        PGenErrorOccurred = true;
        PPop3ErrorOccurred = true;
        PSmtpErrorOccurred = true;
        WriteToConsoleOrEventlog(
            string.Format("Exception dans timerTick_Elapsed: {0}", ex.Message),
            false,
            EventLogEntryType.Error,
            EVENTLOGID_FATAL_ERROR);
      }
      finally
      {
        // Finally set the flag to true. Now the timer could raise the events again.
        timerTick.Enabled = true;
      }
    }

    /// <summary>
    /// MDoPop3AccountMsgIDsToDelete returns null when nothing was done, true when IDs were cleared,
    /// and false on error with the reason in strErr. Success is logged only in debug mode; errors
    /// are logged in any mode.
    /// </summary>
    private void ClearIncomingMessageIDs()
    {
      string strErr;
      bool? fClearedOrError = moPmgConfig.PServiceData.MDoPop3AccountMsgIDsToDelete(
          moPmgConfig.PConfig,
          moPmgConfig.PPop3Accounts,
          out strErr);
      if (fClearedOrError.HasValue)
      {
        if (fClearedOrError.Value)
        {
          if (moPmgConfig.POptions.PfDebug)
          {
            MAddToLog(
                this,
                PmgServiceMessage.MsgType.General,
                0,
                "Cleared Incoming Message IDs for POP3 Account(s)",
                false,
                PmgServiceMessage.MessageStyle.Debug);
          }
        }
        else
        {
          MAddToLog(
              this,
              PmgServiceMessage.MsgType.General,
              0,
              Pmg.Service.Properties.Resources.GEN_Error +
                  string.Format(
                      "Clearing list of Incoming Message IDs for POP3 Account(s): {0}",
                      strErr),
              false,
              PmgServiceMessage.MessageStyle.Debug);
        }
      }
    }

    /// <summary>
    /// Marks the dequeue task busy, so CloseHost stops the workers and waits for them.
    /// </summary>
    public void MOutDeQSetBusy()
    {
      mCurrentTaskLocks[TASKLOCK_OutDeQ].Reset();
    }
    /// <summary>
    /// Called when all dequeue workers are idle. In session-bound mode, if downloads have already
    /// finished, the session ends here. This is the counterpart of the busy branch in the POP3
    /// finished handler, which left the ending to the workers.
    /// </summary>
    public void MOutDeQAllIdle()
    {
      mCurrentTaskLocks[TASKLOCK_OutDeQ].Set();
      if (!POutDeQIndependant && PSessionInProgress && !mfPop3DownloadCurrent)
      {
        OutDeQStop();
        SessionEnd();
      }
    }

    public bool PSessionInProgress { get; private set; }
    /// <summary>
    /// Starts session bookkeeping once; calls while a session runs are ignored. Start notifications
    /// are logged before the counters are zeroed.
    /// </summary>
    private void SessionStart()
    {
      if (PSessionInProgress)
        return;
      PSessionInProgress = true;

      // Initial Notifications
      SessionStartNotifications();

      mdatSessionStart = DateTime.Now;

      PMsgCount = 0;
      PMsgSize = 0;
      PNotRoutedCount = 0;
      PSpamCount = 0;
      PVCheckCount = 0;
      PMsgTooBigCount = 0;
      PSizeTooBig = 0;
    }
    /// <summary>
    /// True when the schedule runs the outgoing senders separately from download sessions. It is
    /// read live from configuration, so it follows refreshes.
    /// </summary>
    public bool POutDeQIndependant
    {
      get
      {
        return (moPmgConfig.POptions.PSchedule.P_enumSequence ==
          COptions.CSchedule.SessionSequence.IndependantServicesOnly);
      }
    }
    /// <summary>
    /// Logs which traces are active and reports trace files that MCheckFileTrace finds over the
    /// size limit. It also warns about license expiry and can write a session-start event.
    /// </summary>
    private void SessionStartNotifications()
    {
      if (moPmgConfig.POptions.PfPop3Trace)
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            "POP3 protocol trace activated",
            false,
            PmgServiceMessage.MessageStyle.Normal);
      if (moPmgConfig.POptions.PfInboundSmtpTrace)
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            "SMTP trace for incoming mail activated",
            false,
            PmgServiceMessage.MessageStyle.Normal);
      if (moPmgConfig.POutgoing.P_SmtpTrace1)
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            "SMTP trace for outgoing queue activated",
            false,
            PmgServiceMessage.MessageStyle.Null3);
      // Size in bytes of the checked trace file, reused for each check below.
      long lngCurrSize;
      if (!MCheckFileTrace(moPmgConfig.POutgoing.P_SmtpTraceFile1, out lngCurrSize))
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            -1,
            string.Format(
                "SMTP server trace option has been disabled. Excessive trace file size: {0}",
                CUtil.ShowSize(lngCurrSize)),
            false,
            PmgServiceMessage.MessageStyle.Highlight);
      if (moPmgConfig.POutgoing.P_SmtpTrace2)
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            "SMTP trace for sending outgoing mail activated",
            false,
            PmgServiceMessage.MessageStyle.Null3);
      if (!MCheckFileTrace(moPmgConfig.POutgoing.P_SmtpTraceFile2, out lngCurrSize))
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            -1,
            string.Format(
                "SMTP client trace option has been disabled. Excessive trace file size: {0}",
                CUtil.ShowSize(lngCurrSize)),
            false,
            PmgServiceMessage.MessageStyle.Highlight);
      if (moPmgConfig.POptions.PfInboundSmtpNotifyTrace)
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            "SMTP trace for outgoing queue notifications activated",
            false,
            PmgServiceMessage.MessageStyle.Null3);
      if (mOutQMaint != null)
      {
        if (!MCheckFileTrace(mOutQMaint.PTraceFile, out lngCurrSize))
          MAddToLog(
              this,
              PmgServiceMessage.MsgType.General,
              -1,
              string.Format(
                  "SMTP trace for outgoing queue notrifications ({0}) has been disabled. Excessive trace file size: {1}",
                  Path.GetFileName(mOutQMaint.PTraceFile),
                  CUtil.ShowSize(lngCurrSize)),
              false,
              PmgServiceMessage.MessageStyle.Highlight);
      }
      // Expiry warnings start 14 days ahead, and an expired license logs an error. Both set the
      // general and POP3 error flags so the session log is flagged. Example: 3.5 days left formats
      // 3.5 into SESS_LicWillExpire; 20 days left logs nothing.
      if (moPmgConfig.PLicensePmg.P_Expires)
      {
        double dblRemainingDays = (moPmgConfig.PLicensePmg.P_datExpiration - DateTime.Now).TotalDays;
        if (dblRemainingDays >= 0)
        {
          if (dblRemainingDays <= 14)
          {
            string strMessage = string.Format(Resources.SESS_LicWillExpire, dblRemainingDays);
            MAddToLog(
                this,
                PmgServiceMessage.MsgType.General,
                0,
                strMessage,
                false,
                PmgServiceMessage.MessageStyle.Conditional);
            // Reaches the event log at most once per day through
            // mdatLastLicenseExpiresWarningInReg; remote clients get it every session.
            WriteToConsoleOrEventlog(
                strMessage,
                mdatLastLicenseExpiresWarningInReg == DateTime.Today,
                EventLogEntryType.Warning,
                EVENTLOG_LICENSE_EXPIRES);
            mdatLastLicenseExpiresWarningInReg = DateTime.Today;
            PGenErrorOccurred = true;
            PPop3ErrorOccurred = true;
          }
        }
        else
        {
          string strMessage = Pmg.Service.Properties.Resources.SESS_LicExpired;
          MAddToLog(
              this,
              PmgServiceMessage.MsgType.General,
              0,
              strMessage,
              false,
              PmgServiceMessage.MessageStyle.Highlight);
          WriteToConsoleOrEventlog(
              strMessage,
              mdatLastLicenseExpiresWarningInReg == DateTime.Today,
              EventLogEntryType.Error,
              EVENTLOG_LICENSE_EXPIRES);
          mdatLastLicenseExpiresWarningInReg = DateTime.Today;
          PGenErrorOccurred = true;
          PPop3ErrorOccurred = true;
        }
      }
      // Written straight to the event log, without the console check of WriteToConsoleOrEventlog.
      if (moPmgConfig.POptions.PLogging.PfEventlogStartConn)
      {
        WriteToEventLog(
            EventLogEntryType.Information,
            EVENTLOG_ENDCONN_OK,
            "POP3 Download session started.");
      }
    }
    /// <summary>
    /// Logs the three invalid-upgrade messages to remote clients and session logs on every call,
    /// but to the event log only on the first call.
    /// </summary>
    private void NotifyInvalidUpgrade()
    {
      List<string> listInvalidUpgradeMessage = new List<string>();
      listInvalidUpgradeMessage.Add(Pmg.Service.Properties.Resources.LIC_InvalidUpgrade1);
      listInvalidUpgradeMessage.Add(Pmg.Service.Properties.Resources.LIC_InvalidUpgrade2);
      listInvalidUpgradeMessage.Add(string.Format(Pmg.Service.Properties.Resources.LIC_InvalidUpgrade3, CConfig.URL_Pmg));
      foreach (string strMessage in listInvalidUpgradeMessage)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            -1,
            Pmg.Service.Properties.Resources.GEN_Error + "- " + strMessage,
            false,
            PmgServiceMessage.MessageStyle.Highlight);
        WriteToConsoleOrEventlog(
            strMessage,
            !mfNotifyInvalidUpgradeInReg,
            EventLogEntryType.Error,
            EVENTLOG_LICENSEPROBLEM);
      }
      mfNotifyInvalidUpgradeInReg = false;
    }
    /// <summary>
    /// Ends a session once. It reports counts, lets the scheduler update and reset its retry state,
    /// and sends the session logs. Only then does it clear the error flags, because SendSessionLog
    /// reads them. Repeated calls return at once.
    /// </summary>
    private void SessionEnd()
    {
      if (!PSessionInProgress)
        return;
      PSessionInProgress = false;
      // Priority-received markers are cleared only when no SMTP messages remain queued, so pending
      // messages keep them.
      if (moPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.P_List.Count == 0)
      {
        moPmgConfig.PServiceData.POutgoingTemp.PPriorityHighReceived = false;
        moPmgConfig.PServiceData.POutgoingTemp.PPriorityNormalReceived = false;
        moPmgConfig.PServiceData.POutgoingTemp.PPriorityLowReceived = false;
      }

      string strMsgCounts;
      SessionEndReporting(out strMsgCounts);
      string strMsg;
      // The count summary from the report goes to the scheduler with PShouldReconnect. Any message
      // it returns is logged.
      mScheduler.MUpdateRetryCount(PShouldReconnect, false, strMsgCounts, out strMsg);
      if (!string.IsNullOrEmpty(strMsg))
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            strMsg,
            false,
            PmgServiceMessage.MessageStyle.Conditional);
      }

      mScheduler.MInit();
      bool fSessionLogErrorFlagSet;
      string strErrTag;
      SendSessionLog(out fSessionLogErrorFlagSet, out strErrTag);
      if (fSessionLogErrorFlagSet)
      {
        // Logged with fAlsoToSessionLogMessage false because the session logs have just been sent.
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            string.Format(
                (POutDeQIndependant ?
                    Pmg.Service.Properties.Resources.SESS_Terminated_RecvOnly :
                    Pmg.Service.Properties.Resources.SESS_TerminatedRecvSend) +
                    ": {0}",
                strErrTag),
            false,
            PmgServiceMessage.MessageStyle.Normal,
            false);
      }

      PSmtpQErrorOccurred = false;
      PSmtpErrorOccurred = false;
      PGenErrorOccurred = false;
      PPop3ErrorOccurred = false;
      PVcheckPositive = false;
      PContentCheckPositive = false;

      mstrMsgCounts = string.Empty;
    }
    /// <summary>
    /// Logs the session totals, writes a session record to the log file when enabled, and returns a
    /// formatted count summary. Lines for not-routed, virus, spam, oversized and sent mail appear
    /// only when their count is above zero.
    /// </summary>
    private void SessionEndReporting(
        out string strMsgCounts)
    {
      MAddToLog(
          this,
          PmgServiceMessage.MsgType.General,
          0,
          string.Format(
              Pmg.Service.Properties.Resources.SESS_Received,
              PMsgCount,
              CUtil.ShowSize(PMsgSize)),
          false,
          PmgServiceMessage.MessageStyle.Normal);
      if (PNotRoutedCount > 0)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_NotRouted,
                PNotRoutedCount),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (PVCheckCount > 0)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_VCheck,
                PVCheckCount),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (PSpamCount > 0)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_Spam,
                PSpamCount),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (PMsgTooBigCount > 0)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_TooBig,
                PMsgTooBigCount,
                CUtil.ShowSize(PSizeTooBig)),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      if (PMsgCountSentInSession != null && ((int)PMsgCountSentInSession) > 0)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            string.Format(
                Pmg.Service.Properties.Resources.SESS_Sent,
                PMsgCountSentInSession,
                CUtil.ShowSize((long)PMsgSizeSentInSession)),
            false,
            PmgServiceMessage.MessageStyle.Normal);
      }
      // A failed log-file write is reported but does not stop the session from ending.
      if (moPmgConfig.POptions.PLogging.PLogSession)
      {
        try
        {
          CLogFile lLogFile =
              new CLogFile(
                  moPmgConfig.PConfig,
                  null,
                  COptions.CLogging.LogType.Session,
                  moPmgConfig.POptions.PLogging.PLogPeriod);
          // Duration in minutes since mdatSessionStart. Missing sent totals are written as zero.
          lLogFile.MLogConnect(
              mdatSessionStart,
              (DateTime.Now - mdatSessionStart).TotalMinutes,
              PMsgCount,
              PMsgSize,
              PMsgCountSentInSession ?? (int)0,
              PMsgSizeSentInSession ?? (long)0);
        }
        catch (Exception ex)
        {
          MAddToLog(
              this,
              PmgServiceMessage.MsgType.General,
              1,
              Pmg.Service.Properties.Resources.GEN_Error + string.Format(
                  "Error writing log for download session: {0}",
                  CUtil.RemoveAllCrLf(ex.Message)),
              false,
              PmgServiceMessage.MessageStyle.Highlight);
        }
      }
      strMsgCounts = string.Format(
          Pmg.Service.Properties.Resources.SESS_MsgCounts,
          PMsgCount,
          PNotRoutedCount,
          PMsgTooBigCount,
          PMsgSizeSentInSession ?? (long)0);
      if (PMsgCountSentInSession != null)
      {
        PMsgCountSentInSession = 0;
        PMsgSizeSentInSession = 0;
      }
    }
    #region POP3 download
    /// <summary>
    /// True between a successful MStart and the POP3 finished handler. It keeps the tick from
    /// starting a second download in the same session, and tells MOutDeQAllIdle whether downloads
    /// are still running.
    /// </summary>
    private bool mfPop3DownloadCurrent = false;
    private CPop3Downloads moPop3Downloads = null;
    /// <summary>
    /// Starts a download run. On success it marks the download task busy, starts the session
    /// (ignored if one is running) and, in session-bound mode, starts the dequeue workers. On
    /// failure it unsubscribes and drops the download object.
    /// </summary>
    private void StartPop3Downloads(bool fIsErrorRetry)
    {
      // The scheduler's current status is cleared only when dequeue workers exist and are idle. In
      // debug mode a false result is logged and sets the general error flag.
      if (mOutDeQs != null &&
          !mOutDeQs.PIsBusy)
      {
        if (!mScheduler.MClearEC() && moPmgConfig.POptions.PfDebug)
        {
          MAddToLog(
              this,
              PmgServiceMessage.MsgType.General,
              0,
              Pmg.Service.Properties.Resources.GEN_Debug + "Cleared current session status",
              false,
              PmgServiceMessage.MessageStyle.Debug);
          PGenErrorOccurred = true;
        }
      }
      mScheduler.MInitCountdown(null);
      // An external session log held back at the previous session end is sent now, before the new
      // run.
      if (mLogMsgXtern != null && SessionLogToExternalRecipsDelayed())
      {
        mLogMsgXtern.MSend();
      }
      // Handlers are attached before MStart, so events raised from MStart on reach this host.
      moPop3Downloads = new CPop3Downloads(this, moPmgConfig, fIsErrorRetry);
      PrepPop3Downloads(true);
      if (moPop3Downloads.MStart())
      {
        mfPop3DownloadCurrent = true;
        mCurrentTaskLocks[TASKLOCK_Pop3Download].Reset();
        SessionStart();
        if (!POutDeQIndependant)
          OutDeQStart();
      }
      else
      {
        PrepPop3Downloads(false);
        moPop3Downloads = null;
      }
    }

    /// <summary>
    /// Called when all POP3 tasks are done, either by the download object's event or directly from
    /// the tick. It clears the stop request and the download object, then ends the session unless
    /// session-bound dequeue workers are still busy; in that case MOutDeQAllIdle ends it later.
    /// </summary>
    private void moPop3Dwonloads_Pop3TasksFinished(object sender)
    {
      if (moPmgConfig.POptions.PfDebug)
      {
        MAddToLog(
            this,
            PmgServiceMessage.MsgType.General,
            0,
            Pmg.Service.Properties.Resources.GEN_Debug + "called POP3 Tasks finished",
            false,
            PmgServiceMessage.MessageStyle.Debug);
      }
      PStopSessionRequested = false;
      MWriteStatus("Idle.");
      PrepPop3Downloads(false);
      moPop3Downloads = null;
      mfPop3DownloadCurrent = false;

      // In independent mode the dequeue workers are not part of the session, so it ends here.
      if (POutDeQIndependant)
      {
        //Looks alone, but this final call after POP3 downloads tasks were terminated, is important
        SessionEnd();
      }
      else
      {
        if (mOutDeQs == null)
        {
          SessionEnd();
        }
        else if (mOutDeQs.PIsBusy)
        {
          // OutDeQ did not mark finish until now, so the latest OutDeQ finishing
          // triggers the final SessionEnd()
          mScheduler.MInit();
        }
        else
        {
          // The workers are already idle, so they are stopped and the session ends here.
          OutDeQStop();
          // Looks alone, but this final call after POP3 downloads tasks were terminated, is important
          SessionEnd();
        }
      }

      // Signaled after the session end, so a CloseHost waiting on this event also waits for the
      // session log.
      mCurrentTaskLocks[TASKLOCK_Pop3Download].Set();
    }

    /// <summary>
    /// Attaches or detaches the three download events. Removing with new delegate instances works
    /// because delegates compare equal by target and method.
    /// </summary>
    private void PrepPop3Downloads(bool fAddEvents)
    {
      if (fAddEvents)
      {
        moPop3Downloads.EWriteLog += new CPop3Downloads.EventWriteLog(moPop3Dwonloads_WriteLog);
        moPop3Downloads.EWriteStatus +=
            new CPop3Downloads.EventWriteStatus(moPop3Downloads_WriteStatus);
        moPop3Downloads.EPop3TasksFinished +=
            new CPop3Downloads.EventPop3TasksFinished(moPop3Dwonloads_Pop3TasksFinished);
      }
      else
      {
        moPop3Downloads.EWriteLog -= new CPop3Downloads.EventWriteLog(moPop3Dwonloads_WriteLog);
        moPop3Downloads.EWriteStatus -=
            new CPop3Downloads.EventWriteStatus(moPop3Downloads_WriteStatus);
        moPop3Downloads.EPop3TasksFinished -=
            new CPop3Downloads.EventPop3TasksFinished(moPop3Dwonloads_Pop3TasksFinished);
      }
    }
    #endregion
    #region Logging
    /// <summary>
    /// Session-log channels for internal recipients, external recipients and a log file. The first
    /// two exist only while recipients are configured.
    /// </summary>
    private CLogMsg mLogMsgIntern;
    private CLogMsg mLogMsgXtern;
    private CLogMsg mLogMsgToFile;
    /// <summary>
    /// Builds the error flag and tag and hands them to each channel. Since &amp;&amp; binds tighter
    /// than ||, a general error and the first session count only in debug mode, and a virus hit
    /// only when the rule asks for the flag. Example: a POP3 error plus a virus hit gives "
    /// (P//V)"; in debug mode with a general error on the first session it gives " (P//V/E/1st)".
    /// </summary>
    private void SendSessionLog(
        out bool fSessionLogErrorFlagSet,
        out string strErrTag)
    {
      if (mLogMsgIntern != null) mLogMsgIntern.MAllInboundEndWithDone();

      fSessionLogErrorFlagSet =
          PGenErrorOccurred && moPmgConfig.POptions.PfDebug ||
              PPop3ErrorOccurred ||
              PContentCheckPositive ||
              (PVcheckPositive && moPmgConfig.PRules.PVirusCheck.PfSetErrFlag) ||
              PSmtpErrorOccurred ||
              PSmtpQErrorOccurred ||
              moPmgConfig.POptions.PfDebug && mfFirstTime;
      strErrTag = string.Format(
          " ({0}/{1}/{2}",
          (PPop3ErrorOccurred ? "P" : ""),
          (PSmtpErrorOccurred || PSmtpQErrorOccurred ? "S" : ""),
          (PContentCheckPositive ? "C" : "") + (PVcheckPositive ? "V" : ""));
      // The file log line always carries the general-error and first-session parts, and has no
      // closing parenthesis.
      string strLogLine =
          strErrTag +
              "/" +
              (PGenErrorOccurred ? "E" : "") +
              (mfFirstTime ? "/1st" : "");
      if (moPmgConfig.POptions.PfDebug)
      {
        strErrTag = strErrTag + "/" + (PGenErrorOccurred ? "E" : "") + (mfFirstTime ? "/1st" : "");
      }

      strErrTag = strErrTag + ")";
      if (mLogMsgIntern != null)
      {
        // Prepared with true for every session, unless sending only on error is configured; then
        // only flagged sessions get true.
        mLogMsgIntern.MPrep(
            (fSessionLogErrorFlagSet || !moPmgConfig.POptions.PLogging.PSendLogMsgOnlyIfError),
            strErrTag);
        mLogMsgIntern.MSend();
      }
      if (mLogMsgXtern != null)
      {
        mLogMsgXtern.MPrep(
            (fSessionLogErrorFlagSet || !moPmgConfig.POptions.PLogging.PSendLogMsgOnlyIfError),
            strErrTag);
        // When delayed, the prepared external log is sent at the next StartPop3Downloads instead.
        if (!SessionLogToExternalRecipsDelayed())
          mLogMsgXtern.MSend();
      }
      if (mLogMsgToFile != null)
      {
        // The file log is also prepared with true for the first session or when session logging to
        // disk is on.
        mLogMsgToFile.MPrep(
            fSessionLogErrorFlagSet || mfFirstTime || moPmgConfig.POptions.PLogging.PSessionLogToDisk,
            strLogLine);
        mLogMsgToFile.MSend();
      }
      mfFirstTime = false;
    }
    /// <summary>
    /// External sending waits while outgoing mail is handled and the dequeue workers are bound to
    /// sessions.
    /// </summary>
    private bool SessionLogToExternalRecipsDelayed()
    {
      return moPmgConfig.POutgoing.P_TakeCareOf && !POutDeQIndependant;
    }
    /// <summary>
    /// Creates, updates or removes the internal and external channels to match the current
    /// recipients. The file channel is created once and kept.
    /// </summary>
    private void ConfigSessLogMsgIntExt()
    {
      List<string> listRecips2Session = moPmgConfig.PRecipients.MGetRecips4SessionLog();
      bool fIntOpt = (listRecips2Session != null && listRecips2Session.Count > 0);
      if (fIntOpt)
      {
        string s = String.Join(",", listRecips2Session.ToArray());
        if (mLogMsgIntern == null)
          mLogMsgIntern = new CLogMsg(this, moPmgConfig, s, CLogMsg.LogType.InternalRecips);
        else
          mLogMsgIntern.PRecips = s;
      }
      else
      {
        mLogMsgIntern = null;
      }

      string strXtern = moPmgConfig.POptions.PLogging.PSendLogMsgXtern;
      bool fXtern = !string.IsNullOrEmpty(strXtern);
      if (fXtern)
      {
        if (mLogMsgXtern == null)
          mLogMsgXtern = new CLogMsg(this, moPmgConfig, strXtern, CLogMsg.LogType.ExternaRecips);
        else
          mLogMsgXtern.PRecips = strXtern;
      }
      else
      {
        mLogMsgXtern = null;
      }

      if (mLogMsgToFile == null)
      {
        mLogMsgToFile = new CLogMsg(this, moPmgConfig, string.Empty, CLogMsg.LogType.ToFile);
      }
    }
    private void moPop3Dwonloads_WriteLog(
        object sender,
        PmgServiceMessage.MsgType messType,
        int intTaskNumber,
        string strMsg,
        bool fAppendToPrev,
        PmgServiceMessage.MessageStyle messStyle)
    {
      MAddToLog(
          sender,
          messType,
          intTaskNumber,
          strMsg,
          fAppendToPrev,
          messStyle);
    }
    /// <summary>
    /// Sends a message to all remote clients. When fAlsoToSessionLogMessage is true, it also
    /// appends the message to every session-log channel that exists.
    /// </summary>
    public void MAddToLog(
      object sender,
      PmgServiceMessage.MsgType messType,
      int intTaskNumber,
      string strMsg,
      bool fAppendToPrev,
      PmgServiceMessage.MessageStyle messStyle,
      bool fAlsoToSessionLogMessage)
    {
      if (mRemCtlServer != null)
      {
        mRemCtlServer.MSendTextToAll(
            messType,
            intTaskNumber,
            messStyle,
            strMsg,
            fAppendToPrev);
      }
      if (fAlsoToSessionLogMessage)
      {
        if (mLogMsgIntern != null)
          mLogMsgIntern.MAdd(messType, intTaskNumber, strMsg, fAppendToPrev);
        if (mLogMsgXtern != null)
          mLogMsgXtern.MAdd(messType, intTaskNumber, strMsg, fAppendToPrev);
        if (mLogMsgToFile != null)
          mLogMsgToFile.MAdd(messType, intTaskNumber, strMsg, fAppendToPrev);
      }
    }
    /// <summary>
    /// Short form that also adds the message to the session logs.
    /// </summary>
    public void MAddToLog(
        object sender,
        PmgServiceMessage.MsgType messType,
        int intTaskNumber,
        string strMsg,
        bool fAppendToPrev,
        PmgServiceMessage.MessageStyle messStyle)
    {
      MAddToLog(
          sender,
          messType,
          intTaskNumber,
          strMsg,
          fAppendToPrev,
          messStyle,
          true);
    }
    #endregion
    private void moPop3Downloads_WriteStatus(object sender, string strMsg)
    {
      MWriteStatus(strMsg);
    }
    /// <summary>
    /// A stopped scheduler replaces whatever status text was passed.
    /// </summary>
    public void MWriteStatus(string strMsg)
    {
      if (mScheduler.PStopped)
        mRemCtlServer.MSendStatusToAll("Scheduler stopped");
      else
        mRemCtlServer.MSendStatusToAll(strMsg);
    }
    /// <summary>
    /// Sends the current PConnState together with the countdown held in service data.
    /// </summary>
    public void MSendCountDown()
    {
      mRemCtlServer.MSendCountDownToAll(PConnState, moPmgConfig.PServiceData.PStatusbarCountdown);
    }
    public void MSendCountDown(PmgServiceMessage.ConnState connState)
    {
      PConnState = connState;
      MSendCountDown();
    }
    #region OutQ
    /// <summary>
    /// mOutQ exists only while the queue server listens. mOutQMaint exists when outgoing mail is
    /// handled or send-only is allowed; the forwarding methods below do nothing without it.
    /// </summary>
    private COutQ mOutQ = null;
    private COutQMaint mOutQMaint;
    public void MCheckAndFlagRemoveFrozen(ref bool fNeedWrOutQXml)
    {
      if (mOutQMaint !=null)
        mOutQMaint.MCheckAndFlagRemoveFrozen(ref fNeedWrOutQXml);
    }
    public void M_PutMsgIntoQoutQ(
        string strTag,
        C_Pop3AccountRebex oPop3Connection,
        int iMsg)
    {
      if (mOutQMaint != null)
        mOutQMaint.M_PutIntoQutQ(strTag, oPop3Connection, iMsg);
    }
    /// <summary>
    /// Prepares outgoing handling. The folder check runs when outgoing mail is handled or only
    /// sending is allowed; a failure is reported and returns false, which makes OpenHost close the
    /// host. The queue server is created only when outgoing mail is handled, and discarded if it
    /// could not listen. Every other case returns true, including when nothing is configured.
    /// </summary>
    private bool StartOutQ()
    {
      if (moPmgConfig.POutgoing.P_TakeCareOf ||
          moPmgConfig.POutgoing.PAllowSendingOnly)
      {
        try
        {
          moPmgConfig.POutgoing.MCheckDir();
        }
        catch (Exception ex)
        {
          WriteToConsoleOrEventlog(
              string.Format(
                  "Cannot create folder for outgoing queue ({0}): {1}",
                  moPmgConfig.POutgoing.P_OutQFolder,
                  CUtil.RemoveAllCrLf(ex.Message)),
              true,
              EventLogEntryType.Error,
              EVENTLOGID_StartConn);
          return false;
        }
        mOutQMaint = new COutQMaint(this, moPmgConfig);
      }

      bool fOutQServerListening;
      if (moPmgConfig.POutgoing.P_TakeCareOf)
      {
        mOutQ = new COutQ(this, moPmgConfig, out fOutQServerListening);
        if (!fOutQServerListening)
          mOutQ = null;
      }
      return true;
    }
    /// <summary>
    /// Restarts the queue server when its address or port changed, starts it when missing, and
    /// stops it when handling is turned off. Each StartOutQ call here also creates a new
    /// COutQMaint.
    /// </summary>
    private void QOutgoingCheckForPortChange()
    {
      if (moPmgConfig.POutgoing.P_TakeCareOf)
      {
        if (mOutQ != null && mOutQ.MIpAddressOrPortChanged())
        {
          mOutQ.MStopServer();
          mOutQ = null;
        }
        if (mOutQ == null)
          StartOutQ();
      }
      else
      {
        if (mOutQ != null)
        {
          mOutQ.MStopServer();
          mOutQ = null;
        }
      }
    }
    public void MWriteOutQXML(bool fAtOnce)
    {
      if (mOutQMaint != null)
        mOutQMaint.MWriteOutQXML(fAtOnce);
    }
    #endregion
    #region OutDeQ
    private COutDeQs mOutDeQs = null;
    /// <summary>
    /// Creates and starts the dequeue workers once, if outgoing mail is handled or sending alone is
    /// allowed. Otherwise it stops any that exist.
    /// </summary>
    private void OutDeQStart()
    {
      if (moPmgConfig.POutgoing.P_TakeCareOf ||
          moPmgConfig.POutgoing.PAllowSendingOnly)
      {
        if (mOutDeQs == null)
        {
          mOutDeQs = new COutDeQs(this, moPmgConfig);
          mOutDeQs.MStart();
        }
      }
      else
      {
        if (mOutDeQs != null)
          OutDeQStop();
      }
    }
    /// <summary>
    /// Stops and releases the workers; a later OutDeQStart builds new ones.
    /// </summary>
    private void OutDeQStop()
    {
      if (mOutDeQs != null)
      {
        mOutDeQs.MStop();
        mOutDeQs = null;
      }
    }
    #endregion
    #region Service commands
    // OnStart lets you do one-time initialization tasks, such as 
    // initializing variables and allocating resources.
    public void OnStart(string[] args)
    {
      OpenHost();
    }
    public void OnStop()
    {
      CloseHost();
    }
    /// <summary>
    /// Only disables the timer; running downloads and workers are not stopped here.
    /// </summary>
    public void OnPause()
    {
      timerTick.Enabled = false;
    }
    public void OnContinue()
    {
      timerTick.Enabled = true;
    }
    public void OnShutdown()
    {
    }
    /// <summary>
    /// Custom command 1 starts a download at once unless a session is running. Command 2 reloads
    /// the configuration. Other values are ignored.
    /// </summary>
    public void OnCustomCommand(int command)
    {
      switch (command)
      {
        // Passes false, so this run is not treated as an error retry.
        case 1 :
          if (!PSessionInProgress)
            StartPop3Downloads(false);
          break;
        // Reloads configuration at once, without waiting for the change flag the tick checks.
        case 2:
          ReadParms(true);
          break;
        default :
          break;
      }
    }
    #endregion
    /// <summary>
    /// In an interactive session or console mode, the message goes to the console: cyan for
    /// information, yellow for warnings, red for errors. Running as a service, it goes to the event
    /// log.
    /// </summary>
    public static void WriteToConsoleOrEventlog(
        string strMessage,
        bool fOnlyConsole,
        EventLogEntryType eventlogType,
        int eventlogID)
    {
      // fOnlyConsole is used for notifications during initialization, after which we could inform eventlog.
      if (Environment.UserInteractive || Program.PRunningInConsole)
      {
        ConsoleColor lcolorDefault = ConsoleColor.Cyan;
        switch (eventlogType)
        {
          case EventLogEntryType.Warning:
            lcolorDefault = ConsoleColor.Yellow;
            break;
          case EventLogEntryType.Error:
            lcolorDefault = ConsoleColor.Red;
            break;
        }
        ConsoleHarness.WriteToConsole(lcolorDefault, strMessage);
      }
      else
      {
        if (!fOnlyConsole)
          WriteToEventLog(eventlogType, eventlogID, strMessage);
      }
    }
    /// <summary>
    /// Writes to the Application log under the service's source. Any exception is swallowed, so
    /// logging never breaks the caller.
    /// </summary>
    public static void WriteToEventLog(EventLogEntryType eventlogType, int eventlogID, string strMessage)
    {
      try
      {
        EventLog lEventLog = new EventLog("Application");
        lEventLog.Source = "BELBEDOR.MailGate";
        lEventLog.WriteEntry(
            strMessage,
            eventlogType,
            eventlogID);
      }
      catch (Exception)
      {
      }
    }
    /// <summary>
    /// Returns false when a trace file is at or above 1,024,000,000 bytes. A missing file gives
    /// size 0 and true. If the check throws, it reports 1,024,000,001 and false, so callers treat
    /// the file as too large.
    /// </summary>
    public static bool MCheckFileTrace(string strTraceFileName, out long lngCurrSize)
    {
      try
      {
        FileInfo lFileInfo;
        if (File.Exists(strTraceFileName))
        {
          lFileInfo = new FileInfo(strTraceFileName);
          lngCurrSize = lFileInfo.Length;
          return lngCurrSize < 1024000000;
        }
        else
        {
          lngCurrSize = 0;
          return true;
        }
      }
      catch (Exception)
      {
        lngCurrSize = 1024000001;
        return false;
      }
    }
  }
}
