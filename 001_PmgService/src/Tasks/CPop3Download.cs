/*
 * Downloads mail for a sequence of POP3 accounts on one worker task: it asks its owner for each
 * account, connects, walks the messages one by one, routes each from its headers and rules, hands
 * the result to the internal SMTP server, then deletes or keeps it. Control moves as a chain of
 * Rbx completion handlers and thread-pool items (GotoNextItemQ, GotoNextPop3Account), not as a
 * loop. Per-message fields are reset by GTNext_PerMsgParms and per-account ones by Pop3Connect.
 * Seen IDs collect in mMsgIDsNewSection and are merged on leaving an account. The task ends when
 * FinishTask sets the done event.
 */
namespace Pmg.Service.Tasks {
	using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.Globalization;
  using System.IO;
  using System.Net.Mail;
  using System.Runtime.InteropServices;
  using System.Text;
  using System.Threading;
  using System.Xml.Serialization;
  using Config = ConfigProg.CPmgConfig;
  using Ipc = AsyncClientServerLib.Message;
  using Rbx = RenroLin.C_Pop3AccountRebex;
  using Mime = GenUtilC.CInetMail;
  using Pop3 = TalneFen.CPop3Account;
  using Res = Pmg.Service.Properties.Resources;
  using Util = GenUtilC.CUtil;

	/// <summary>
	/// One instance serves one task number. Every entry point and every Rbx event handler works on
	/// the same shared fields, so each step relies on the ones before it: connect, per-message
	/// loop, SMTP hand-off, delete, disconnect, next account.
	/// </summary>
	class CPop3Download {
		/// <summary>
		/// The owner fills oPop3Account with the next account, or leaves it null when none remain,
		/// which ends the task. intTaskNumber comes in as the current task number (-1 on the first
		/// call), and the value written back is kept as this task's number.
		/// </summary>
		public delegate void EventGetNextPop3Account(object sender, ref int intTaskNumber, out Pop3 oPop3Account);
		/// <summary>
		/// Raised by WriteLog for every log line; fAddToPrev asks the listener to append to the
		/// previous line, as the connect and disconnect handlers do for their 'done' text.
		/// </summary>
		public delegate void EventWriteLog(object sender, Ipc.PmgServiceMessage.MsgType messType, int intTaskNumber, string strMsg,
      bool fAddToPrev, Ipc.PmgServiceMessage.MessageStyle messStyle);
		/// <summary>
		/// Raised for transient progress text such as the bytes received so far; the progress
		/// handlers send it at most once every 2 seconds.
		/// </summary>
		public delegate void EventWriteStatus(object sender, string strMsg);
		public event EventGetNextPop3Account GetNextPop3Account;
		public event EventWriteLog EWriteLog;
		public event EventWriteStatus EWriteStatus;
		/// <summary>
		/// Only stores its collaborators and creates the per-task parameter block with a fresh temp
		/// file name; no connection is made until ThreadPoolCallback runs. doneEvent is set by
		/// FinishTask when this worker stops.
		/// </summary>
		public CPop3Download(Config oPmgConfig, CPop3Downloads oPop3Downloads, ManualResetEvent doneEvent)  {
			moPmgConfig = oPmgConfig;
			moPop3Downloads = oPop3Downloads;
			mDoneEvent = doneEvent;
			moPop3DownloadParms = new CPop3DownloadParms(oPmgConfig, moPop3Downloads.PTempFolder);
		}	// Constructor of CPop3Download
		/// <summary>
		/// IDs of oversized messages already notified in this account pass; replaced by a new list
		/// per account in Pop3AccountNext but kept across a commit reconnect.
		/// </summary>
		List<string> marrDejaVuTooBig { get;  set;}
		/// <summary>
		/// Returns whether strMsgID was seen before and records it on first sight, so the too-big
		/// notification goes out once per ID. Example: the first call with an ID returns false and
		/// stores it; a second call with the same ID returns true. Pop3AccountNext must have
		/// created the list first, as a null list throws here.
		/// </summary>
		public bool MDejaVuTooBig(string strMsgID) {
			bool fFound = marrDejaVuTooBig.Contains(strMsgID);
			if (fFound) {
				return true;
			} else {
				marrDejaVuTooBig.Add(strMsgID);
				return false;
			}
		}	// MDejaVuTooBig
		/// <summary>
		/// Accepts a null list. An ID counts as bad only after BadMsgIDsAdd stored it following a
		/// server protocol violation during download.
		/// </summary>
		bool BadMsgIDsContain(string strMsgID) {
			if (mvtBadMsgIDs != null && mvtBadMsgIDs.Contains(strMsgID)) {
				return true;
			}
			return false;
		}
		/// <summary>
		/// Records the UID of a message whose download broke the POP3 protocol, so that
		/// AnalyzeMsgHeader leaves it on the server after the reconnect instead of trying it again.
		/// Null or empty IDs are ignored and duplicates are not added.
		/// </summary>
		void BadMsgIDsAdd(string strMsgID) {
			if (string.IsNullOrEmpty(strMsgID)) {
				return;
			}
			if (mvtBadMsgIDs == null) {
				mvtBadMsgIDs = new List<string>();
			}
			if (!BadMsgIDsContain(strMsgID)) {
				mvtBadMsgIDs.Add(strMsgID);
			}
		}	// BadMsgIDsAdd
		private CPop3DownloadParms moPop3DownloadParms;
		private ManualResetEvent mDoneEvent;
		private Config moPmgConfig;
		private CPop3Downloads moPop3Downloads;
		/// <summary>
		/// Time of the last status update; retrieval backdates it so the first progress event of a
		/// download reports at once.
		/// </summary>
		private DateTime mtimeLastProgress = DateTime.Now;
		/// <summary>
		/// Connection for the current account; replaced in Pop3Connect and set to null by
		/// FinishTask.
		/// </summary>
		private Rbx moPop3Rbx;
		/// <summary>
		/// Separator for address and attachment lists in log lines.
		/// </summary>
		private const string DELIM_AddrList = ", ";
		private const int PROGRESS_UpdateRate_seconds = 2;
		private const bool mfUseUIDL = true;
		/// <summary>
		/// Task-wide settings: the task number, -1 until the owner assigns one, and a temp file
		/// path unique to this worker so parallel workers do not write to each other's files.
		/// </summary>
		class CPop3DownloadParms {
			public CPop3DownloadParms(Config oPmgConfig, string strTempFolder) {
				PPmgConfig = oPmgConfig;
				PTaskNumber = -1;
				// The same path, of the form <temp folder>\pmg-<random name>.tmp, is reused for
				// every message this task downloads.
				PtmpFName4Session = Path.Combine(strTempFolder, "pmg-" + Path.GetRandomFileName() + ".tmp");
			}	// Constructor of CPop3DownloadParms
			public Config PPmgConfig { get;  private set;}
			public int PTaskNumber { get;  private set;}
			public string PtmpFName4Session { get;  private set;}
			/// <summary>
			/// True before GetNextPop3Account has supplied a number.
			/// </summary>
			public bool PTaskNumberNotIntialized {
				get {return PTaskNumber == -1;}
			}	// Property PTaskNumberNotIntialized
			public void MSetTaskNumber(int intTaskNumber) {
				PTaskNumber = intTaskNumber;
			}	// MSetTaskNumber
		}	// Class CPop3DownloadParms
		/// <summary>
		/// Entry point queued on the thread pool for the first account and again by
		/// GotoNextPop3Account after each account. It applies the UI culture captured when this
		/// object was built, so resource texts from Res come out in that culture whichever pool
		/// thread runs this.
		/// </summary>
		public void ThreadPoolCallback(Object threadContext) {
			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
			Pop3AccountNext();
		}
		/// <summary>
		/// Chooses the account for the next connection. In commit mode, set by GotoNextItem after a
		/// protocol-error reconnect request, the same account is used again and the per-account
		/// lists (bad IDs, notified too-big IDs) are kept, so a message that broke the protocol is
		/// skipped on the new connection. Otherwise the lists are reset, the finished account's
		/// too-big count goes to the owner's totals, and the owner is asked for the next account; a
		/// null answer ends the task.
		/// </summary>
		void Pop3AccountNext() {
			if (mfFinishTaskNow) {
				FinishTask("Pop3AccountNext.FinishTaskNow");
				return;
			}
			Pop3 oPop3Account = null;
			if (mfCommitDownloads) {
				oPop3Account = moPop3Account;
				if (moPmgConfig.POptions.PfDebug) {
					WriteLog(Res.GEN_Debug + "Commit downloads active", false, Ipc.PmgServiceMessage.MessageStyle.Debug);
				}
				// During a commit reconnect, oversized messages already reported are not logged
				// again; TooBigMsg_WriteLog and GTNextM_HandleTooBig check this flag.
				mfNotifyAlreadyDownloaded = false;
			} else {
				oPop3Account = null;
				marrDejaVuTooBig = new List<string>();
				// Adds the count of the account just left before the counter restarts; on the very
				// first call the count is 0.
				moPop3Downloads.MMsgTooBigCountAdd(mintMsgTooBigCnt);
				mintMsgTooBigCnt = 0;
				mvtBadMsgIDs = new List<string>();
				int intTaskNumber = moPop3DownloadParms.PTaskNumber;
				if (GetNextPop3Account != null) {
					GetNextPop3Account(this, ref intTaskNumber, out oPop3Account);
				}
				// The owner may change the number through the ref parameter; the stored value
				// names log lines and trace files from now on.
				moPop3DownloadParms.MSetTaskNumber(intTaskNumber);
				mfNotifyAlreadyDownloaded = true;
			}
			if (oPop3Account == null) {
				FinishTask("Pop3AccountNext");
			} else {
				Pop3Connect(oPop3Account);
			}
		}	// Pop3AccountNext
		/// <summary>
		/// Called from outside when this worker has run too long. Returns true when it started a
		/// recovery itself: a disconnect after an open connection went silent, or an abort while
		/// still connecting. In every other case it logs a forced termination, finishes the task
		/// and returns false. An exception also yields false after setting the general error flag.
		/// </summary>
		public bool M_MustDoPop3Disconnect() {
			try {
				bool fResult = false;
				if (moPop3Rbx != null) {
					if (mfConnectedToPop3) {
						mfConnectedToPop3 = false;
						// A logged-in connection not waiting for the next connect is taken as
						// timed out. While an SMTP hand-off runs (mfSmtpTakesCare) this is false,
						// so the method falls through to the forced finish below.
						bool fPop3Timeout = (!mfSmtpTakesCare) && (moPop3Rbx.PPop3State != Rbx.Pop3State.WaitingForConnection);
						if (fPop3Timeout) {
							WriteLog(Res.GEN_Error + ": POP3 connection timed out.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
							moPop3Downloads.PPop3ErrorOccurred = true;
							fResult = true;
							string strErrMsg = string.Empty;
							// A refused disconnect request is passed to the connect-failure
							// handler, which logs the text and aborts the account with a
							// disconnect attempt.
							if (!moPop3Rbx.M_Pop3Disconnect(ref strErrMsg)) {
								moPop3_EPop3ConnectDone(false, strErrMsg);
							}
						}
					} else if (moPop3Rbx.PPop3State == Rbx.Pop3State.Connecting) {
						WriteLog(Res.GEN_Error + ": timeout when establishing POP3 connection.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
						AbortCurrentAccount(true, false, false);
						fResult = true;
					}
				}
				if (!fResult) {
					WriteLog(string.Format(Res.POP3_ForceTermination, "scheduler timeout etc."), false, Ipc.PmgServiceMessage.MessageStyle.Error);
					FinishTask("MustDoPop3Disconnect");
				}
				return fResult;
			} catch (Exception ex) {
				WriteLog(Res.GEN_Error + ": unexpected error in MustDoPop3Disconnnect: " + Util.RemoveAllCrLf(ex.Message), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PGenErrorOccurred = true;
				return false;
			}
		}	// M_MustDoPop3Disconnect
		/// <summary>
		/// Only raises a flag; the worker stops at its next check in Pop3AccountNext, Pop3Connect,
		/// GotoNextItem or AbortCurrentAccount, not at once.
		/// </summary>
		public void M_Stop() {
			if (moPmgConfig.POptions.PfDebug) {
				WriteLog(Res.GEN_Debug + "called M_Stop", false, Ipc.PmgServiceMessage.MessageStyle.Error);
			}
			mfFinishTaskNow = true;
		}	// M_Stop
		/// <summary>
		/// Last step of the task: detaches from the connection's events, drops it and signals the
		/// done event. PrepPop3Events swallows the exception from detaching a null connection, so a
		/// later call still only sets the event again.
		/// </summary>
		void FinishTask(string strCaller) {
			if (moPmgConfig.POptions.PfDebug) {
				WriteLog(Res.GEN_Debug + string.Format("called FinishTask({0})", strCaller), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
			}
			PrepPop3Events(moPop3Rbx, false);
			moPop3Rbx = null;
			mDoneEvent.Set();
		}	// FinishTask
		/// <summary>
		/// WaitOne(0) tests the event without blocking; a worker built without an event counts as
		/// finished.
		/// </summary>
		public bool PTaskFinished
		{
			get { return ((mDoneEvent == null) || mDoneEvent.WaitOne(0)); }
		}
		/// <summary>
		/// Resets all per-account state, prepares a new Rbx connection with trace and SSL settings,
		/// and starts the connect. A true result from M_Pop3Connect leaves the next step to
		/// moPop3_EPop3ConnectDone; a false result is passed to that handler at once with the error
		/// text. Any exception aborts the account without a disconnect request.
		/// </summary>
		void Pop3Connect(Pop3 oPop3Account) {
			if (mfFinishTaskNow) {
				FinishTask("Pop3Connect");
				return;
			}
			try {
				moPop3Account = oPop3Account;
				string strErrMsg;
				// A failure to read the left-company list only sets the POP3 error flag; the
				// download goes ahead.
				if (!moPop3Account.M_GetLeftCompanyList(moPmgConfig.PConfig, out strErrMsg)) {
					WriteLog(Res.GEN_Error + string.Format("reading 'left company'-list: {0}", strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
					moPop3Downloads.PPop3ErrorOccurred = true;
				}
				// Extra text for the connect log line when virus checking applies to this account;
				// empty otherwise.
				string strVInfoMsg = CVCheckEC.M_ShouldDoVCheck4Account(moPop3Downloads, moPmgConfig.PRules.PVirusCheck, oPop3Account) ? " (" + Res.POP3_VCheck + Res.POP3_VCheck_Activated : string.Empty;
				// A new connection object per account, with all handlers attached before
				// M_Pop3Connect is called.
				moPop3Rbx = new Rbx();
				PrepPop3Events(moPop3Rbx, true);
				// Stored per-account data used below: saved message IDs, last connection time and
				// connect error counter.
				moPop3AccountTemp = moPmgConfig.PServiceData.MGetPop3AccountEntry(moPop3Account);
				// IDs seen in this session; merged into moPop3AccountTemp when the account is left
				// (MsgIDsCollectionUpdate).
				mMsgIDsNewSection = new Dictionary<string, CIncMsgID>();
				mNotDownloadedMsgLog = new CNotDownloadMsgLog();
				mfDeleteOldMsgIDs = false;
				mfEmergencyCommit = false;
				mfConnectedToPop3 = false;
				mfErrorReconnect = false;
				mfAtLeastOneMsgDeleted = false;
				// Off during a commit reconnect and on otherwise, the same rule Pop3AccountNext
				// applies.
				mfNotifyAlreadyDownloaded = !mfCommitDownloads;
				mfNeverDeleteOldMsgIDs = false;
				moPop3Rbx.PPop3TimeoutSecs = moPop3Downloads.PConnectionTimeout;
				Pop3Connect_TraceOptions();
				// Saving to a folder also prunes that folder by file age before any new file is
				// written into it.
				if (moPop3Account.PSave2Folder) {
					WriteLog(string.Format("Incoming messages are saved to folder: {0}", moPop3Account.PSubFolder)
                + ((moPop3Account.PDelAfterHours > 0) ? string.Format(", cleanup after {0} hour(s)", moPop3Account.PDelAfterHours) : string.Empty), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					if (moPop3Account.PDelAfterHours > 0) {
						CleanFolder(moPop3Account.PSave2FolderPath2Save2, moPop3Account.PDelAfterHours);
					}
				}
				RenroLin.C_SmtpClient.SSLOption enuSslOption;
				int intPop3Port;
				Pop3Connect_SslOption(out enuSslOption, out intPop3Port);
				WriteLog(string.Format(Res.POP3_Connecting,
          oPop3Account.PPop3UserName, oPop3Account.PPop3Server
          , string.IsNullOrEmpty(oPop3Account.PDisplayName) ? string.Empty : " (" + oPop3Account.PDisplayName + ")"
          , strVInfoMsg, CServiceData.MSslOptionForLog(enuSslOption)), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
				// Seconds since this account's last successful connection, passed to M_Pop3Connect
				// when the login-delay setting is honoured; 0 when never connected or the setting
				// is off. Example: a connection 90.4 s ago gives 90. A conversion error leaves 0.
				int intSecs2ConnectDelay = 0;
				try {
					if (moPmgConfig.PPop3Accounts.PCapaLoginDelayRespect) {
						if (moPop3AccountTemp.PLastConnection != DateTime.MinValue) {
							intSecs2ConnectDelay = Convert.ToInt32(DateTime.Now.Subtract(moPop3AccountTemp.PLastConnection).TotalSeconds);
						}
					}
				} catch (Exception) {
				}
				string strConnErrMsg = string.Empty;
				if (moPop3Rbx.M_Pop3Connect(oPop3Account.PPop3Server, intPop3Port, intSecs2ConnectDelay, oPop3Account.PPop3UserName
					, oPop3Account.PPop3Password, enuSslOption, ref strConnErrMsg)) {
					// Restarts the owner's countdown while the connect is pending; the handlers
					// restart it again on each sign of progress.
					moPop3Downloads.MInitCountdown(true);
				} else {
					moPop3_EPop3ConnectDone(false, strConnErrMsg);
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("Unexpected error in Pop3Connect, ex: " + Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PGenErrorOccurred = true;
				AbortCurrentAccount(true, false, false);
			}
		}	//	Pop3Connect
		/// <summary>
		/// Sets POP3 and inbound SMTP tracing on the new connection. Each trace file name is the
		/// configured pattern formatted with the task number plus one, so task 0 fills {0} with 1.
		/// MCheckFileTrace can refuse tracing, reported with the file size, and tracing is then off
		/// for this connection only.
		/// </summary>
		void Pop3Connect_TraceOptions() {
			string strNewFileName = string.Empty;
			long intTraceFileSize;
			bool fTrace = moPmgConfig.POptions.PfPop3Trace;
			if (fTrace && !string.IsNullOrEmpty(moPmgConfig.POptions.PstrPop3TraceFile)) {
				strNewFileName = string.Format(moPmgConfig.POptions.PstrPop3TraceFile, moPop3DownloadParms.PTaskNumber + 1);
				fTrace = CServiceHost.MCheckFileTrace(strNewFileName, out intTraceFileSize);
				if (fTrace) {
					moPop3Rbx.PPop3TraceOption = Rbx.TraceOption.FileAndMemory;
					moPop3Rbx.PPop3TraceFile = strNewFileName;
				} else {
					moPop3Rbx.PPop3TraceOption = Rbx.TraceOption.Off;
					WriteLog(Ipc.PmgServiceMessage.MsgType.None, string.Format("POP3 trace option has been disabled [{0}]. Excessive trace file size: {1}", moPop3DownloadParms.PTaskNumber, Util.ShowSize(intTraceFileSize)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				}
			} else {
				moPop3Rbx.PPop3TraceOption = Rbx.TraceOption.Off;
			}
			fTrace = moPmgConfig.POptions.PfInboundSmtpTrace;
			if (fTrace && !string.IsNullOrEmpty(moPmgConfig.POptions.PstrInboundSmtpTraceFile)) {
				strNewFileName = string.Format(moPmgConfig.POptions.PstrInboundSmtpTraceFile, moPop3DownloadParms.PTaskNumber + 1);
				fTrace = CServiceHost.MCheckFileTrace(strNewFileName, out intTraceFileSize);
				if (fTrace) {
					moPop3Rbx.PSmtpTraceOption = Rbx.TraceOption.FileAndMemory;
					moPop3Rbx.PSmtpTraceFile = strNewFileName;
				} else {
					moPop3Rbx.PSmtpTraceOption = Rbx.TraceOption.Off;
					WriteLog(Ipc.PmgServiceMessage.MsgType.None, string.Format("Inbound SMTP trace option has been disabled [{0}]. Excessive trace file size: {1}", moPop3DownloadParms.PTaskNumber, Util.ShowSize(intTraceFileSize)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				}
			} else {
				moPop3Rbx.PSmtpTraceOption = Rbx.TraceOption.Off;
			}
		}	// Pop3Connect_TraceOptions
		/// <summary>
		/// Takes SSL option and port from the account and copies the global cipher and protocol
		/// allowances to the connection. When the license does not allow SSL the connection falls
		/// back to plain POP3, and the error is logged twice (as a normal line and with
		/// MsgType.None) and flagged. Only an explicit-SSL option, judged without its
		/// certificate-validation variant, is moved to port 110; other ports are kept.
		/// </summary>
		void Pop3Connect_SslOption(out RenroLin.C_SmtpClient.SSLOption sslOption, out int intPop3Port) {
			moPop3Rbx.PSslAllowAllSuites = moPmgConfig.POptions.PAllowAllSslCipherSuites;
			moPop3Rbx.PSslAllowAllVersions = moPmgConfig.POptions.PAllowAllSslVersions;
			sslOption = moPop3Account.PSslOption;
			intPop3Port = moPop3Account.PintPop3Port;
			if (sslOption != RenroLin.C_SmtpClient.SSLOption.None && !moPmgConfig.PLicensePmg.P_AllowSSL) {
				if (TalneFen.CConfig.SslOptionWithoutCertifValidation(sslOption) == RenroLin.C_SmtpClient.SSLOption.ExplicitSslAllCerts) {
					intPop3Port = 110;
				}
				sslOption = RenroLin.C_SmtpClient.SSLOption.None;
				string strErrMsg = Res.GEN_Error + string.Format(Res.OUTDEQ_SslNotAllowed, moPop3Account.PPop3UserName, moPop3Account.PPop3Server, moPop3Account.PDisplayName);
				WriteLog(strErrMsg, false, Ipc.PmgServiceMessage.MessageStyle.Error);
				WriteLog(Ipc.PmgServiceMessage.MsgType.None, strErrMsg, false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PPop3ErrorOccurred = true;
			}
		}	// Pop3Connect_SslOption
		/// <summary>
		/// Attaches or detaches this worker's handlers on all thirteen connection events. Detaching
		/// uses new delegate instances, which .NET removes by matching target and method. Errors
		/// while detaching, such as a null oPop3, are swallowed.
		/// </summary>
		void PrepPop3Events(Rbx oPop3, bool fSubscribe) {
			if (fSubscribe) {
				oPop3.EPop3ConnectDone += new Rbx.EPop3ConnectDoneEventHandler(moPop3_EPop3ConnectDone);
				oPop3.EGetMsgHeadersDone += new Rbx.EGetMsgHeadersDoneEventHandler(moPop3_EGetMsgHeadersDone);
				oPop3.EGetMsgDone += new Rbx.EGetMsgDoneEventHandler(moPop3_EGetMsgDone);
				oPop3.ESMTPRejectedMailFrom += new Rbx.ESMTPRejectedMailFromEventHandler(moPop3_ESMTPRejectedMailFrom);
				oPop3.ESmtpRejectedRecipient += new Rbx.ESmtpRejectedRecipientEventHandler(moPop3_ESmtpRejectedRecipient);
				oPop3.ESendMsgDone += new Rbx.ESendMsgDoneEventHandler(moPop3_ESendMsgDone);
				oPop3.ESendMsgsDone += new Rbx.ESendMsgsDoneEventHandler(moPop3_ESendMsgsDone);
				oPop3.EDeleteMsgDone += new Rbx.EDeleteMsgDoneEventHandler(moPop3_EDeleteMsgDone);
				oPop3.EPop3DisconnectDone += new Rbx.EPop3DisconnectDoneEventHandler(moPop3_EPop3DisconnectDone);
				oPop3.EPop3Progress += new Rbx.EPop3ProgressEventHandler(moPop3_EPop3Progress);
				oPop3.ESmtpProgress += new Rbx.ESmtpProgressEventHandler(oPop3_ESmtpProgress);
				oPop3.EPop3Disconnected += new Rbx.EPop3DisconnectedEventHandler(moPop3_EPop3Disconnected);
				oPop3.EPop3ResetDone += new Rbx.EPop3ResetDoneEventHandler(moPop3_EPop3ResetDone);
			} else {
				try {
					oPop3.EPop3ConnectDone -= new Rbx.EPop3ConnectDoneEventHandler(moPop3_EPop3ConnectDone);
					oPop3.EGetMsgHeadersDone -= new Rbx.EGetMsgHeadersDoneEventHandler(moPop3_EGetMsgHeadersDone);
					oPop3.EGetMsgDone -= new Rbx.EGetMsgDoneEventHandler(moPop3_EGetMsgDone);
					oPop3.ESMTPRejectedMailFrom -= new Rbx.ESMTPRejectedMailFromEventHandler(moPop3_ESMTPRejectedMailFrom);
					oPop3.ESmtpRejectedRecipient -= new Rbx.ESmtpRejectedRecipientEventHandler(moPop3_ESmtpRejectedRecipient);
					oPop3.ESendMsgDone -= new Rbx.ESendMsgDoneEventHandler(moPop3_ESendMsgDone);
					oPop3.ESendMsgsDone -= new Rbx.ESendMsgsDoneEventHandler(moPop3_ESendMsgsDone);
					oPop3.EDeleteMsgDone -= new Rbx.EDeleteMsgDoneEventHandler(moPop3_EDeleteMsgDone);
					oPop3.EPop3DisconnectDone -= new Rbx.EPop3DisconnectDoneEventHandler(moPop3_EPop3DisconnectDone);
					oPop3.EPop3Progress -= new Rbx.EPop3ProgressEventHandler(moPop3_EPop3Progress);
					oPop3.ESmtpProgress -= new Rbx.ESmtpProgressEventHandler(oPop3_ESmtpProgress);
					oPop3.EPop3Disconnected -= new Rbx.EPop3DisconnectedEventHandler(moPop3_EPop3Disconnected);
					oPop3.EPop3ResetDone -= new Rbx.EPop3ResetDoneEventHandler(moPop3_EPop3ResetDone);
				} catch (Exception) {
				}
			}
		}	// PrepPop3Events
		/// <summary>
		/// Completion of connect and login. On success it resets the account's error counter,
		/// stores the connection time, logs the message count and queues the first item. On failure
		/// a LOGIN-DELAY answer is logged as information and not counted; any other error counts
		/// toward the account's error threshold, and the error flag is only passed on once
		/// M_ConnectErrCounterIncrement reports the threshold reached. Either failure aborts the
		/// account with a disconnect attempt.
		/// </summary>
		void moPop3_EPop3ConnectDone(bool fConnected, string strErrMsg) {
			mfConnectedToPop3 = fConnected;
			try {
				System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
				if (fConnected) {
					moPop3Downloads.PAtLeastOneConnEstablished = true;
					moPop3AccountTemp.M_ConnectErrCounterReset();
					moPop3Downloads.MInitCountdown();
					moPop3AccountTemp.PLastConnection = DateTime.Now;
					string strFeature = moPop3Rbx.PSupportsUIDL ? " (UIDL)" : " (no UIDL)";
					if (moPop3Rbx.PPop3MsgCount > 0) {
						WriteLog(string.Format(Res.POP3_ConnectDoneM1, strFeature, moPop3Rbx.PPop3MsgCount), true, Ipc.PmgServiceMessage.MessageStyle.Normal);
					} else {
						WriteLog(Res.POP3_ConnectDoneM0, true, Ipc.PmgServiceMessage.MessageStyle.Normal);
						// With no messages the later disconnect prints no 'Disconnecting' line.
						mfNoDisconnectMessage = true;
					}
					if (!string.IsNullOrEmpty(strErrMsg)) {
						WriteLog(Res.GEN_Warning + string.Format("- {0}", strErrMsg), true, Ipc.PmgServiceMessage.MessageStyle.Warning);
					}
					// After a protocol-error reconnect old stored IDs are never purged and the
					// message counter is kept; a normal connect restarts the counter at 0 so
					// GotoNextItem begins with message 1. Pop3Connect clears mfErrorReconnect
					// before it connects.
					if (mfErrorReconnect) {
						mfNeverDeleteOldMsgIDs = true;
					} else {
						mfNeverDeleteOldMsgIDs = false;
						mintMsgEnCours = 0;
					}
					mfErrorReconnect = false;
					GotoNextItemQ();
				} else {
					bool fProceed2DelMsgsIfNecessary;
					// Example: 'LOGIN-DELAY: wait 15 minutes' is appended to the previous log line
					// as ' wait 15 minutes'.
					if (strErrMsg.StartsWith("LOGIN-DELAY", StringComparison.InvariantCultureIgnoreCase)) {
						WriteLog(Util.ReplaceCaseInsensitive(strErrMsg, "LOGIN-DELAY:", string.Empty), true, Ipc.PmgServiceMessage.MessageStyle.Normal);
						// A login delay still sets the owner's PAtLeastOneConnEstablished flag,
						// and the account is left without the error flag.
						moPop3Downloads.PAtLeastOneConnEstablished = true;
						fProceed2DelMsgsIfNecessary = false;
					} else {
						WriteLog(Res.GEN_Error + string.Format(Res.POP3_ConnectDoneErr, strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
						mfNoDisconnectMessage = true;
						moPop3AccountTemp.PErrInPevisousSession = true;
						moPop3Downloads.PShouldReconnect = true;
						fProceed2DelMsgsIfNecessary = moPop3AccountTemp.M_ConnectErrCounterIncrement(moPmgConfig.POptions.PLogging.PintConnectErrorThreshold, moPop3Account.PNoWarn);
						if (fProceed2DelMsgsIfNecessary) {
							moPop3Downloads.PPop3ErrorOccurred = true;
						}
					}
					AbortCurrentAccount(fProceed2DelMsgsIfNecessary, false, true);
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(Res.POP3_ConnectDoneErr, "ex: " + Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				AbortCurrentAccount(true, false, false);
			}
		}	// moPop3_EPop3ConnectDone
		/// <summary>
		/// Starts an orderly POP3 disconnect with a re-entry guard: a second call while one is
		/// running is logged as an error and ignored. Trace write errors are reported first. When
		/// not connected, the completion handler is called directly with success, so the account is
		/// still closed out through moPop3_EPop3DisconnectDone.
		/// </summary>
		void Pop3_Disconnect() {
			try {
				moPop3Downloads.MInitCountdown();
				if (mfDisconnectionInProgress) {
					WriteLog(Res.GEN_Error + "call to POP3_Disconnect while disconnection in progress", false, Ipc.PmgServiceMessage.MessageStyle.Error);
					moPop3Downloads.PGenErrorOccurred = true;
					return;
				}
				mfDisconnectionInProgress = true;
				if (mfConnectedToPop3) {
					if (!string.IsNullOrEmpty(moPop3Rbx.PPop3TraceFileWriteErr)) {
						WriteLog(Ipc.PmgServiceMessage.MsgType.None, Res.GEN_Error + string.Format("POP3 Trace file [{0}] write error: {1}", moPop3DownloadParms.PTaskNumber, moPop3Rbx.PPop3TraceFileWriteErr), false, Ipc.PmgServiceMessage.MessageStyle.Error);
					}
					if (!string.IsNullOrEmpty(moPop3Rbx.PSmtpTraceFileWriteErr)) {
						WriteLog(Ipc.PmgServiceMessage.MsgType.None, Res.GEN_Error + string.Format("Inbound SMTP Trace file [{0}] write error: {1}", moPop3DownloadParms.PTaskNumber, moPop3Rbx.PSmtpTraceFileWriteErr), false, Ipc.PmgServiceMessage.MessageStyle.Error);
					}
					if (!mfNoDisconnectMessage) {
						WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, "Disconnecting from POP3 server...", false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					}
					mfNoDisconnectMessage = false;
					string strErrMsg = string.Empty;
					if (!moPop3Rbx.M_Pop3Disconnect(ref strErrMsg)) {
						moPop3_EPop3DisconnectDone(false, strErrMsg);
					}
				} else {
					mfNoDisconnectMessage = true;
					moPop3_EPop3DisconnectDone(true, string.Empty);
				}
			}	catch (Exception ex) {
				moPop3_EPop3DisconnectDone(false, "Unexpected error in Pop3_Disconnect: " + Util.RemoveAllCrLf(ex.Message));
			}
		}	// Pop3_Disconnect
		/// <summary>
		/// End of a connection, ordered or forced. Old stored IDs are replaced only when a
		/// connection existed and no protocol-error reconnect applies, so IDs from a partial
		/// session are merged instead. The error flag is set when the disconnect failed after at
		/// least one deletion, as POP3 applies deletions only when the session is ended properly.
		/// </summary>
		void moPop3_EPop3DisconnectDone(bool fOK, string strServerResp) {
			mfDisconnectionInProgress = false;
			try {
				System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
				bool fWasConnected = mfConnectedToPop3;
				mfConnectedToPop3 = false;
				if (fOK) {
					if (!mfNoDisconnectMessage) {
						WriteLog(string.Format(Res.GEN_Done), true, Ipc.PmgServiceMessage.MessageStyle.Normal);
					}
				} else {
					WriteLog(Res.GEN_Error + string.Format(Res.POP3_DisconnectDoneErr, strServerResp), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				}
				AbortCurrentAccount(mfAtLeastOneMsgDeleted && !fOK, fWasConnected && !mfNeverDeleteOldMsgIDs && !mfErrorReconnect, false);
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(Res.POP3_DisconnectDoneErr, "ex: " + Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				AbortCurrentAccount(true, false, false);
			}
		}	// moPop3_EPop3DisconnectDone
		/// <summary>
		/// Unsolicited loss of the POP3 connection. While a message is being handed to SMTP or the
		/// spam check runs, only an error line is logged and the running step finishes the item.
		/// Otherwise the last server response line, if any, is added to the error text. No recovery
		/// is started here.
		/// </summary>
		void moPop3_EPop3Disconnected(Rbx.Pop3State oldState) {
			mfConnectedToPop3 = false;
			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
			if (mfSmtpTakesCare || (moSpamCheckEC != null && moSpamCheckEC.PCurrentlyWorking)) {
				string strErrMsg = Res.GEN_Error + string.Format(": Unexpected disconnection from POP3 server. Waiting for end of message transfer to internal mail server (old state: {0}).", oldState);
				WriteLog(strErrMsg, false, Ipc.PmgServiceMessage.MessageStyle.Error);
				return;
			}
			string strMsgServerResp = Util.LastLine(moPop3Rbx.PPop3ServerResponse).Replace(Environment.NewLine, string.Empty);
			string strErrMsg2 = Res.GEN_Error + string.Format(Res.POP3_UnexpectedDisconnection, oldState,
				string.IsNullOrEmpty(strMsgServerResp) ? string.Empty : " (" + string.Format(Res.GEN_ServerResponse, strMsgServerResp)) + ")";
			WriteLog(strErrMsg2, false, Ipc.PmgServiceMessage.MessageStyle.Error);
		}	// moPop3_EPop3Disconnected
		void moPop3_EPop3ResetDone() {
			WriteLog(Res.GEN_Error + ": POP3 connection reset. Going to next POP3 Account", false, Ipc.PmgServiceMessage.MessageStyle.Error);
			AbortCurrentAccount(true, false, false);
		}	// moPop3_EPop3ResetDone
		/// <summary>
		/// Only the largest lngBytesTransferred is kept as the byte count of the current message,
		/// reset per message in GTNext_PerMsgParms. While a message arrives the status and
		/// countdown refresh at most every 2 seconds; in any other state each event restarts the
		/// countdown.
		/// </summary>
		void moPop3_EPop3Progress(int lngBytesTransferred, int lngSinceLast) {
			if (lngBytesTransferred > mintAlreadyDownloaded) {
				mintAlreadyDownloaded = lngBytesTransferred;
			}
			try {
				if (moPop3Rbx.PPop3State == Rbx.Pop3State.IncomingMsg) {
					// Example: events 1.5 s and 2.4 s after the last update: only the second
					// refreshes the status.
					if ((DateTime.Now - mtimeLastProgress).TotalMilliseconds > (2000)) {
            mtimeLastProgress = DateTime.Now;
            WriteStatus(string.Format("Incoming data: {0}", Util.ShowSize(mintAlreadyDownloaded)));
            moPop3Downloads.MInitCountdown();
          }
				} else {
					moPop3Downloads.MInitCountdown();
				}
			} catch (Exception) {
			}
		}	// moPop3_EPop3Progress
		/// <summary>
		/// Throttled to one status update and countdown restart per 2 seconds; errors are ignored
		/// so reporting never disturbs the transfer.
		/// </summary>
		void oPop3_ESmtpProgress(int lngBytesTransferred, int lngSinceLast) {
			try {
				if ((DateTime.Now - mtimeLastProgress).TotalMilliseconds > (2000)) {
					mtimeLastProgress = DateTime.Now;
					WriteStatus(string.Format("Incoming SMTP: {0}", Util.ShowSize(mintAlreadyDownloaded)));
					moPop3Downloads.MInitCountdown();
				}
			} catch (Exception) {
			}
		}	// oPop3_ESmtpProgress
		/// <summary>
		/// Per-message loop step, always run on the thread pool through GotoNextItemQ. It advances
		/// mintMsgEnCours, 1-based after the increment, and disconnects when the counter passes the
		/// message count, a stop was requested or commit mode is on. Otherwise it resets
		/// per-message state and handles the message as oversized or normal; those handlers return
		/// true when a POP3 or SMTP step will continue the chain, false when this method must queue
		/// the next item.
		/// </summary>
		void GotoNextItem(Object threadContext) {
			try {
  			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
        bool fMsgsLeft = false;
        // Taken before the increment. Example: 5 messages and counter 2 give true; counter 5 gives
        // false.
        if (!mfEmergencyCommit && (moPop3Rbx != null)) {
          fMsgsLeft = mintMsgEnCours < moPop3Rbx.PPop3MsgCount;
        }
        mintMsgEnCours++;
  			// Parsed as (!mfEmergencyCommit && !mfErrorReconnect) ? false : fMsgsLeft. Since
  			// fMsgsLeft stays false under an emergency commit, only an error reconnect with
  			// messages left turns commit mode on. Example: error reconnect, 5 messages, counter 2
  			// before the increment gives true, so the worker disconnects and Pop3AccountNext takes
  			// the same account again.
  			mfCommitDownloads = !mfEmergencyCommit && !mfErrorReconnect ? false : fMsgsLeft;
        if (mintMsgEnCours > moPop3Rbx.PPop3MsgCount || mfFinishTaskNow || mfCommitDownloads) {
          Disconnect(!mfNoDisconnectMessage);
          return;
        }
        GTNext_PerMsgParms();
        moPop3Rbx.M_ResetIncomingMsg();
        if (mfMsgTooBig) {
          if (GTNextM_HandleTooBig()) {
            return;
          }
        } else {
          if (GTNextM_HandleNormal()) {
            return;
          }
        }
        GotoNextItemQ();
      } catch (Exception oEx) {
        WriteLog(Res.GEN_Error + string.Format("while handling next message: {0}", Util.RemoveAllCrLf(oEx.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
        string strErrMsg;
        // The spam helper's temp file is removed before the account is abandoned.
        if (moSpamCheckEC != null) moSpamCheckEC.M_CleanupTempFile(out strErrMsg);
        AbortCurrentAccount(true, false, false);
      }
		}	// GotoNextItem
    /// <summary>
    /// Resets every per-message field before a new item so no flag of the previous message reaches
    /// routing, deletion or logging. Fresh CVCheckEC and CSpamCheckEC objects are made per message,
    /// as they hold that message's verdicts. The size check runs here, so mfMsgTooBig and
    /// mSizeLimitApplied are set before GotoNextItem branches on them.
    /// </summary>
    void GTNext_PerMsgParms() {
      mintCurrrentMsgSize = moPop3Rbx.get_PPop3MsgSize(mintMsgEnCours);
      GTNextM_CheckIfTooBig();
      mstrCurrentMsgUID = string.Empty;
      mfAlreadyDownloaded = false;
      mfDontDelete = false;
      mfWriteToNewSection = true;
      mintAlreadyDownloaded = 0;
      mtimeLastProgress = DateTime.Now;
      mfCntNonRouted = false;
      mfTried2GetSendersIP = false;
      mstrCurrentOrigIP = string.Empty;
      mfDejaVu = false;
      mfDejaVuTooBig = false;
      mfMsgSavedToFolder = false;
      mstrPrefixUnroutableEtc = string.Empty;
      mstrNewToHdrForLog = string.Empty;
      mfContentCheckHit = false;
      mstrActiveRule = string.Empty;
      moVCheckEC = new CVCheckEC(this);
      moSpamCheckEC = new CSpamCheckEC(this, moPop3Downloads.PTempFolder);
      mfSmtpTakesCare = false;
      mfMsgAccepted = false;
      mstrCleanSubject = string.Empty;
      mstrFrom4Log = string.Empty;
      mstrTo4Log = string.Empty;
      mstrCc4Log = string.Empty;
      marrLeftCompany = null;
      marrUnknownInDomain = null;
      mstrRStratTo = string.Empty;
      mfNoDisconnectMessage = false;
      mfDisconnectionInProgress = false;
    }
    /// <summary>
    /// The account limit in kB is checked first and wins; only if it does not apply is the internal
    /// server's byte limit checked, and exceeding that also sets the POP3 error flag. A limit of 0
    /// means none. Example: account limit 500 is 512000 bytes, so a 600000-byte message is
    /// ByPop3Property; with no account limit and a server limit of 10485760, an 11000000-byte
    /// message is BySmtpServerLimit.
    /// </summary>
    void GTNextM_CheckIfTooBig() {
      mSizeLimitApplied = SizeLimit.NoneApplies;
      mfMsgTooBig = moPop3Account.PintIncomingSizeLimit_kB > 0 && mintCurrrentMsgSize > moPop3Account.PintIncomingSizeLimit_kB * 1024;
      if (mfMsgTooBig) {
        mSizeLimitApplied = SizeLimit.ByPop3Property;
        return;
      }
      mfMsgTooBig = moPmgConfig.PInternalMailServer.PintMaxMsgSize > 0 && mintCurrrentMsgSize > moPmgConfig.PInternalMailServer.PintMaxMsgSize;
      if (mfMsgTooBig) {
        mSizeLimitApplied = SizeLimit.BySmtpServerLimit;
        moPop3Downloads.PPop3ErrorOccurred = true;
      }
    }
    /// <summary>
    /// Handles an oversized message without downloading it. With UIDL, a UID recorded before is
    /// deleted if due, or re-recorded and logged; a new one gets its headers fetched when TOP is
    /// supported so a notification can be sent, otherwise it is logged and recorded as too big.
    /// Without UIDL nothing can be recorded, so only a header fetch or a log line is possible.
    /// Returns true when a POP3 or SMTP step continues the chain.
    /// </summary>
    bool GTNextM_HandleTooBig() {
      mintMsgTooBigCnt++;
      bool fTop = moPop3Account.PfTopSupported;
      if (moPop3Rbx.PSupportsUIDL) {
        mstrCurrentMsgUID = moPop3Rbx.get_PPop3MsgGuid(mintMsgEnCours);
        bool fSeenInOldSection;
        // The out date becomes mdatCurrentMsgFirstSeen, which DeleteMsgNow and the log lines use.
        mfAlreadyDownloaded = moPop3AccountTemp.MMsgIDinOldSection(mstrCurrentMsgUID, out mdatCurrentMsgFirstSeen, out fSeenInOldSection);
        if (mfAlreadyDownloaded) {
          bool fDelete;
          if (DeleteMsgNow(mdatCurrentMsgFirstSeen, out mintWillBeDeletedInDays)) {
            POP3_DeleteMessage();
            fDelete = true;
          } else {
            // Keeps the first-seen date of the earlier session so the age rule still counts from
            // then; the too-big mark is stored only for IDs seen in the old section.
            UpdateMsgIdNewSection(mstrCurrentMsgUID, mdatCurrentMsgFirstSeen, mfMsgTooBig && fSeenInOldSection, mintCurrrentMsgSize);
            fDelete = false;
          }
          if (fSeenInOldSection) {
            TooBigMsg_WriteLog(mintWillBeDeletedInDays, mintCurrrentMsgSize);
          } else {
            // Recorded but not in the old section: the skip goes to CNotDownloadMsgLog for a
            // grouped log line.
            mNotDownloadedMsgLog.MNotDownloadMsg(this, false, true, true);
          }
          return fDelete;
        }
        if (fTop) {
          TooBigRetrievingHeaders();
          Pop3_RetrieveMessageHdrs();
          return true;
        }
        TooBigMsg_WriteLog(0, mintCurrrentMsgSize);
        // Without TOP the message goes to the account's unroutable destination and stays on the
        // server.
        marrRouteTo = moPop3Account.MGetUnroutableDest(moPmgConfig.PRecipients);
        mfCntNonRouted = true;
        mfDontDelete = true;
        // With false, SMTP_PrepTooBig logs that notifications need header download and returns
        // false, so this path always goes on to record the ID as too big.
        if (SMTP_PrepTooBig(false)) {
          return true;
        }
        UpdateMsgIdNewSection(mstrCurrentMsgUID, null, mfMsgTooBig, mintCurrrentMsgSize);
      } else {
        if (fTop) {
          TooBigRetrievingHeaders();
          Pop3_RetrieveMessageHdrs();
          return true;
        }
        TooBigMsg_WriteLog(0, mintCurrrentMsgSize);
        // No ID is recorded on this path, so this warning comes again in each session; it is
        // suppressed during a commit reconnect.
        if (mfNotifyAlreadyDownloaded) {
          WriteLog(Res.POP3_Headers_TooBigNoNotification, false, Ipc.PmgServiceMessage.MessageStyle.Warning);
          moPop3Downloads.PPop3ErrorOccurred = true;
        }
      }
      return false;
    }
    void TooBigRetrievingHeaders() {
      WriteLog(string.Format(Res.POP3_Headers_RetrieveTooBig, mintMsgEnCours, moPop3Rbx.PPop3MsgCount,
        Util.ShowSize(mintCurrrentMsgSize)), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
    } // TooBigRetrievingHeaders
    /// <summary>
    /// With UIDL, a UID recorded in an earlier session is deleted when its age rule says so, or
    /// re-recorded and kept, and the skip goes to CNotDownloadMsgLog; a UID reported as seen in the
    /// old section is treated as new. Otherwise the download starts: headers first when TOP is
    /// supported, else the whole message. Without UIDL the duplicate test waits for the Message-ID
    /// in AnalyzeMsgHeader.
    /// </summary>
    bool GTNextM_HandleNormal() {
      bool fSeenInOldSection;
      if (moPop3Rbx.PSupportsUIDL) {
        mstrCurrentMsgUID = moPop3Rbx.get_PPop3MsgGuid(mintMsgEnCours);
        mfAlreadyDownloaded = moPop3AccountTemp.MMsgIDinOldSection(mstrCurrentMsgUID, out mdatCurrentMsgFirstSeen, out fSeenInOldSection);
        if (mfAlreadyDownloaded) {
          if (fSeenInOldSection) {
            mfAlreadyDownloaded = false;
          }
        }
      }
      if (mfAlreadyDownloaded) {
        bool fDelete;
        if (DeleteMsgNow(mdatCurrentMsgFirstSeen, out mintWillBeDeletedInDays)) {
          POP3_DeleteMessage();
          fDelete = true;
        } else {
          UpdateMsgIdNewSection(mstrCurrentMsgUID, mdatCurrentMsgFirstSeen, false, mintCurrrentMsgSize);
          fDelete = false;
        }
        mNotDownloadedMsgLog.MNotDownloadMsg(this, false, true, true);
        return fDelete;
      }
      bool fTop = moPop3Account.PfTopSupported;
      string strInfo = fTop ? Res.POP3_Headers_For + " " : string.Empty;
      WriteLog(string.Format(Res.POP3_Headers_Retrieving, strInfo, mintMsgEnCours, moPop3Rbx.PPop3MsgCount, Util.ShowSize(mintCurrrentMsgSize)), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
      if (fTop) {
        Pop3_RetrieveMessageHdrs();
      } else {
        Pop3_RetrieveMessage();
      }
      return true;
    }
    /// <summary>
    /// Decides whether a recorded message is due for deletion and computes the days left for the
    /// log. DATE_DeleteImm means deletion was due in an earlier session: delete now, 0 days left.
    /// With an age rule of N days, days left = N minus the age rounded to the nearest day (halves
    /// to even), floored at 0, and deletion is due once first-seen plus N days has passed. Example:
    /// N=7, seen 3.6 days ago: 3 days left, not due; seen 8 days ago: 0 left, due. No rule or no
    /// date gives -1 and false.
    /// </summary>
    bool DeleteMsgNow(DateTime? datCurrentMsgFirstSeen, out int intWillBeDeletedInDays) {
      if (datCurrentMsgFirstSeen.HasValue && datCurrentMsgFirstSeen.Value == CIncMsgID.DATE_DeleteImm) {
        if (moPmgConfig.POptions.PfDebug) {
          WriteLog(Res.GEN_Error + Res.GEN_Debug + "Message should have been deleted in previous session", false, Ipc.PmgServiceMessage.MessageStyle.Error);
        }
        intWillBeDeletedInDays = 0;
        return true;
      }
      int intAge = moPop3Account.PintDaysBeforeDeleteMsg;
      if (intAge > 0 && datCurrentMsgFirstSeen.HasValue) {
        int intAlreadyInDays = Convert.ToInt32(Math.Round((DateTime.Now - datCurrentMsgFirstSeen.Value).TotalDays));
        intWillBeDeletedInDays = intAge - intAlreadyInDays;
        if (intWillBeDeletedInDays < 0) {
          intWillBeDeletedInDays = 0;
        }
        return (datCurrentMsgFirstSeen.Value + new TimeSpan(intAge, 0, 0, 0) < DateTime.Now);
      }
      intWillBeDeletedInDays = -1;
      return false;
    }
    /// <summary>
    /// Logs why an oversized message was not downloaded, naming the limit that applied, and adds
    /// its size to the owner's too-big total. Nothing happens while mfNotifyAlreadyDownloaded is
    /// off, which is the case during a commit reconnect. A positive intDelInDays appends the
    /// days-until-deletion text; otherwise only a closing parenthesis is appended.
    /// </summary>
    void TooBigMsg_WriteLog(int intDelInDays, int intSize) {
      if (!mfNotifyAlreadyDownloaded) {
        return;
      }
      string strInfo = string.Empty;
      Ipc.PmgServiceMessage.MessageStyle enmMessStyle = Ipc.PmgServiceMessage.MessageStyle.Error;
      switch (mSizeLimitApplied) {
        case SizeLimit.BySmtpServerLimit:
            strInfo = Res.GEN_Error + string.Format(Res.POP3_TooBig_SmtpServerLimit, mintMsgEnCours, moPop3Rbx.PPop3MsgCount,
              Util.ShowSize(intSize), Util.ShowSize(moPmgConfig.PInternalMailServer.PintMaxMsgSize));
          enmMessStyle = Ipc.PmgServiceMessage.MessageStyle.Error;
          break;
        case SizeLimit.ByPop3Property:
          strInfo = Res.GEN_Error + string.Format(Res.POP3_TooBig_Pop3AccountProperty, mintMsgEnCours, moPop3Rbx.PPop3MsgCount,
              Util.ShowSize(intSize), Util.ShowSize(moPop3Account.PintIncomingSizeLimit_kB * 1024));
          break;
        default:
            strInfo = Res.GEN_Error + string.Format(Res.POP3_TooBig_UnknownReason, mintMsgEnCours, moPop3Rbx.PPop3MsgCount, Util.ShowSize(intSize));
          break;
      }
      if (intDelInDays > 0) {
        strInfo += string.Format(Res.POP3_TooBig_WillBeDeletedIn, intDelInDays);
      } else {
        strInfo += ")";
      }
      WriteLog(strInfo, false, enmMessStyle);
      moPop3Downloads.MMsgTooBigSizeAdd(intSize);
    }	// TooBigMsg_WriteLog
    /// <summary>
    /// Common exit for an account. fSetErrFlag raises the POP3 error flag unless the account is set
    /// to no warnings. When a disconnect is wanted and the connection is not idle, it only starts
    /// Pop3_Disconnect, whose completion handler calls back here with fDisconnectIfNecessary false.
    /// Otherwise, while the owner reports a connection in progress, seen IDs are stored (replacing
    /// old ones when fDeleteOldMsgIDs) and the next account or the task end follows; without one,
    /// the task ends.
    /// </summary>
    void AbortCurrentAccount(bool fSetErrFlag, bool fDeleteOldMsgIDs, bool fDisconnectIfNecessary) {
			if (fSetErrFlag && !moPop3Account.PNoWarn) {
				moPop3Downloads.PPop3ErrorOccurred = true;
			}
			if (moPop3Rbx == null || moPop3Rbx.PPop3State == Rbx.Pop3State.WaitingForConnection || !fDisconnectIfNecessary) {
				mfConnectedToPop3 = false;
				if (moPop3Downloads.PConnectionInProgress) {
					MsgIDsCollectionUpdate(fDeleteOldMsgIDs);
					moPop3Downloads.MInitCountdown(false);
					if (mfFinishTaskNow) {
						FinishTask("FinishtaskNow.AbortCurrentAccount.ConnectionInProgress");
					} else {
						GotoNextPop3Account();
					}
				} else if (mfConnectedToPop3 && moPop3Rbx != null) {
					Pop3_Disconnect();
					mfConnectedToPop3 = false;
					if (mfFinishTaskNow) {
						FinishTask("FinishtaskNow.AbortCurrentAccount.!ConnectionInProgress & ConnectedToPop3");
					}
				} else {
					moPop3Downloads.MInitCountdown(false);
					FinishTask("FinishtaskNow.AbortCurrentAccount.!ConnectionInProgress & !ConnectedToPop3");
				}
			} else {
				Pop3_Disconnect();
			}
		}	//	AbortCurrentAccount
    /// <summary>
    /// Records one message ID for this session. The ID is normalised by CIncMsgID.CleanMsgID and
    /// empty results are dropped, so messages without a usable ID are never remembered. A null date
    /// means first seen now. The first record for an ID wins: later calls for it, including the
    /// DATE_DeleteImm marker from FlagForImmDeletion, leave it unchanged.
    /// </summary>
    void UpdateMsgIdNewSection(string strMsgID, DateTime? datFirstSeen, bool fMsgTooBig, int intMsgSize) {
      strMsgID = CIncMsgID.CleanMsgID(strMsgID);
      if (string.IsNullOrEmpty(strMsgID)) {
        return;
      }
      if (datFirstSeen == null) {
        datFirstSeen = DateTime.Now;
      }
      CIncMsgID oMsgIDEntry = new CIncMsgID(strMsgID);
      oMsgIDEntry.PFirstSeen = (DateTime)datFirstSeen;
      oMsgIDEntry.PTooBig = fMsgTooBig;
      oMsgIDEntry.PMsgSize = intMsgSize;
      if (!mMsgIDsNewSection.ContainsKey(strMsgID)) {
        mMsgIDsNewSection.Add(strMsgID, oMsgIDEntry);
      }
    }	// UpdateMsgIdNewSection
    /// <summary>
    /// Moves this session's IDs into the stored collection and asks the owner to write it when
    /// anything changed. With fDeleteOld the stored set is rebuilt from this session alone, so IDs
    /// of messages no longer on the server drop out, and DATE_DeleteImm entries are left out.
    /// Without it, entries are merged and MAddMsgIdToCollection reports whether each changed the
    /// set. An empty session list returns at once, leaving the stored set as it was even when
    /// fDeleteOld is true.
    /// </summary>
    void MsgIDsCollectionUpdate(bool fDeleteOld) {
      if (mMsgIDsNewSection == null || mMsgIDsNewSection.Count == 0) {
        return;
      }
      bool fModified = false;
      if (fDeleteOld) {
        bool fExisttingColWasNotEmpty = moPop3AccountTemp.PHasMsgIDs;
        moPop3AccountTemp.MClearMsgIDs();
        foreach (KeyValuePair<string, CIncMsgID> pair in mMsgIDsNewSection) {
          if (pair.Value.PFirstSeen != CIncMsgID.DATE_DeleteImm) {
            moPop3AccountTemp.MAddMsgIdToCollection(pair.Key, pair.Value);
          }
        }
        fModified = (fExisttingColWasNotEmpty || mMsgIDsNewSection.Count > 0);
      } else {
        if (mMsgIDsNewSection.Count > 0) {
          foreach (KeyValuePair<string, CIncMsgID> pair in mMsgIDsNewSection) {
            fModified |= moPop3AccountTemp.MAddMsgIdToCollection(pair.Key, pair.Value);
          }
        }
      }
      if (fModified) {
        moPop3Downloads.MWriteMsgIDsEnable();
      }
    }	//	MsgIDsCollectionUpdate
		/// <summary>
		/// Starts the header-only download for the current message; mfHdrDownload makes
		/// AnalyzeMsgHeader and the Rbx getters read the header copy. A refused request goes
		/// straight to the completion handler with the error text.
		/// </summary>
		void Pop3_RetrieveMessageHdrs() {
			// Backdated by the update interval so the first progress event of this download
			// updates the status at once.
			mtimeLastProgress = DateTime.Now.AddSeconds(-PROGRESS_UpdateRate_seconds);
			mfHdrDownload = true;
			string strErrMsg = string.Empty;
			if (!moPop3Rbx.M_GetMsgHeaders(mintMsgEnCours, ref strErrMsg)) {
				moPop3_EGetMsgHeadersDone(false, strErrMsg, false);
			}
		}	// Pop3_RetrieveMessageHdrs
		/// <summary>
		/// After the header download AnalyzeMsgHeader decides routing. A routed oversized message
		/// gets one notification per ID, sent by SMTP_PrepTooBig and kept on the server. A routed
		/// normal message passes the header-only content check, which may intercept it, skip it or
		/// let the full download start. An unrouted message goes to SMTP_SendNormal, which logs and
		/// closes it. A failure with a lost connection aborts the account; otherwise the next
		/// message is tried.
		/// </summary>
		void moPop3_EGetMsgHeadersDone(bool fOK, string strErrMsg, bool fTimeOut) {
			string strDebugInfo = string.Empty;
			try {
				System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
				if (fOK) {
					moPop3Downloads.MInitCountdown();
          strDebugInfo = "Call AnalyzeMsgHeader";
          if (AnalyzeMsgHeader()) {
            Pop3_Done_GetSendersIP();
						if (mfMsgTooBig) {
							if (mfDejaVuTooBig) {
								GotoNextItemQ();
							} else {
								mfDontDelete = true;
								strDebugInfo = "call SendTooBigNotify";
								// A false result normally means nothing went to SMTP, so SMTP_Done
								// closes the item here; if mfSmtpTakesCare is still set, the SMTP
								// completion is left to do it.
								if (!SMTP_PrepTooBig(true)) {
									if (mfSmtpTakesCare) {
										if (moPmgConfig.POptions.PfDebug) {
											WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, Res.GEN_Debug + "Send TooBig msg (first time): SMTP_PrepTooBig failed.", false, Ipc.PmgServiceMessage.MessageStyle.Debug);
										}
									} else {
										SMTP_Done();
									}
								}
							}
						} else {
							bool fDontDownload = false;
							// True means the content check queued its own messages to SMTP, whose
							// completion continues the chain.
							if (ContentCheckIntercept(true, ref fDontDownload)) {
                mfDeleteOldMsgIDs |= (mintMsgEnCours == moPop3Rbx.PPop3MsgCount);
              } else if (fDontDownload) {
                mfDeleteOldMsgIDs |= (mintMsgEnCours == moPop3Rbx.PPop3MsgCount);
								strDebugInfo = "GotoNextItem/NoDownload-ContCheckHeaders";
								Pop3_Done_GotoNext(!mfDontDelete, "H1");
							} else {
								Pop3_RetrieveMessage();
							}
						}
					} else {
						strDebugInfo = "H1";
						SMTP_SendNormal(strDebugInfo);
					}
				} else {
					moPop3AccountTemp.PErrInPevisousSession = true;
					moPop3Downloads.PShouldReconnect = true;
					moPop3Downloads.PPop3ErrorOccurred = true;
					// A timeout, or a connection back in the waiting-for-connection state, means
					// the session is lost, so the account is abandoned instead of trying the next
					// message.
					if (fTimeOut || moPop3Rbx.PPop3State == Rbx.Pop3State.WaitingForConnection) {
						WriteLog(Res.GEN_Error + Res.POP3_ErrHeaderDownload + " " + Res.POP3_ConnectionLost
							+ " " + string.Format(Res.POP3_GoToNextAccount, strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            AbortCurrentAccount(true, false, false);
          } else {
						WriteLog(Res.GEN_Error + Res.POP3_ErrHeaderDownload + " " + Res.POP3_ConnectionLost
							+ " " + string.Format(Res.POP3_GoToNexeMsg, strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            // A protocol violation while receiving sets up a reconnect: the UID is stored so the
            // message is left alone after reconnecting, and GotoNextItem turns mfErrorReconnect
            // into commit mode.
            if (IsServerProtocolViolation(strErrMsg, moPop3Rbx.PPop3State)) {
              mfErrorReconnect = true;
              BadMsgIDsAdd(mstrCurrentMsgUID);
            }
            GotoNextItemQ();  // Next message
					}
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("while downloading message headers from POP3 server. Unexpected error: {0}", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				GotoNextItemQ(); // Continue with next message
			}
		}	// moPop3_EGetMsgHeadersDone
		/// <summary>
		/// Downloads the full message. A file path is passed only when the message must be on disk:
		/// for saving to a folder, a virus check or a spam check; otherwise the path is empty. Each
		/// case uses the one per-task temp file, and the label holds its file name for log lines.
		/// The app version joined with the short license key and the current RFC 822 date go to
		/// M_GetMsg as well.
		/// </summary>
		void Pop3_RetrieveMessage() {
			mtimeLastProgress = DateTime.Now.AddSeconds(-PROGRESS_UpdateRate_seconds);
			mfHdrDownload = false;
			mtmpFName = moPop3DownloadParms.PtmpFName4Session;
			mstrSave2File = string.Empty;
			if (moPop3Account.PSave2Folder) {
				mstrSave2File = mtmpFName;
			}
			string strReason;
			if (string.IsNullOrEmpty(mstrSave2File) &&
          moVCheckEC.M_ShouldDoVCheck4Msg(mintCurrrentMsgSize, moPop3Account, out strReason)) {
				mstrSave2File = mtmpFName;
			}
			bool fDontSpamCheckReason;
			if (string.IsNullOrEmpty(mstrSave2File) &&
          moPmgConfig.PRules.PSpamAssassin.M_SpamCheckThisMessage(mintCurrrentMsgSize, moPop3Account, out fDontSpamCheckReason)) {
				mstrSave2File = mtmpFName;
			}
			mtmpFNameOrigLabel = string.IsNullOrEmpty(mstrSave2File) ? string.Empty : string.Format(" / Temp file: {0}", Path.GetFileName(mstrSave2File));
			string strErrMsg = string.Empty;
			if (!moPop3Rbx.M_GetMsg(mintMsgEnCours, mstrSave2File,
				GenUtilC.CUtil.ConstructAppVersionNumber() + moPmgConfig.PLicensePmg.P_ShortLicKey,
				Mime.DateRFC822(DateTime.Now), ref strErrMsg)) {
				moPop3_EGetMsgDone(false, strErrMsg, false);
			}
		}	// Pop3_RetrieveMessage
    /// <summary>
    /// After the full download. With TOP support the headers were analysed in the header phase
    /// already, so that step is not repeated; otherwise AnalyzeMsgHeader runs now. An allowed
    /// message is post-processed, virus-checked, content-checked and sent, and each step that
    /// handles the message itself ends the chain here. Failures follow the header handler's rule: a
    /// lost connection aborts the account, anything else moves to the next message.
    /// </summary>
    void moPop3_EGetMsgDone(bool fOK, string strErrMsg, bool fTimeOut) {
			try {
				System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
				if (fOK) {
					mfDeleteOldMsgIDs |= (mintMsgEnCours == moPop3Rbx.PPop3MsgCount);
					bool fAnalyzeHeader;
					if (moPop3Account.PfTopSupported) {
						fAnalyzeHeader = true;
					} else {
						fAnalyzeHeader = AnalyzeMsgHeader();
					}
					WriteStatus(string.Format("Incoming done: {0}", Util.ShowSize(moPop3Rbx.get_PPop3MsgSize(mintMsgEnCours))));
					if (fAnalyzeHeader) {
						GetMsgDone_GetIt();
						bool fDontDownload = false;
						// True means a virus notification was handed to SMTP.
						// ContentCheckIntercept returns false at once when fDontDownload is
						// already set, so an infected message without notification goes straight
						// to Pop3_Done_GotoNext.
						if (!moVCheckEC.VCheckMsgDeleted(ref fDontDownload)) {
							if (!ContentCheckIntercept(false, ref fDontDownload)) {
								if (fDontDownload) {
									Pop3_Done_GotoNext(!mfDontDelete, "M1");
								} else {
									SMTP_SendNormal("M2");
								}
							}
						}
					} else {
						SMTP_SendNormal("M3");
					}
				} else {
					moPop3AccountTemp.PErrInPevisousSession = true;
					moPop3Downloads.PShouldReconnect = true;
					moPop3Downloads.PPop3ErrorOccurred = true;
					string strMsg = Res.GEN_Error + string.Format("after downloading {0}/{1} from POP3 server.",
						Util.ShowSize(mintAlreadyDownloaded), Util.ShowSize(mintCurrrentMsgSize));
					if (fTimeOut || moPop3Rbx.PPop3State == Rbx.Pop3State.WaitingForConnection) {
						WriteLog(strMsg + " " + string.Format("Connection lost. Going to next POP3 Account ({0})", strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            AbortCurrentAccount(true, false, false);
          } else {
						WriteLog(strMsg + " " + string.Format("Trying next message. ({0}, {1})", strErrMsg, moPop3Rbx.PPop3State), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            if (IsServerProtocolViolation(strErrMsg, moPop3Rbx.PPop3State)) {
              mfErrorReconnect = true;
              BadMsgIDsAdd(mstrCurrentMsgUID);
            }
            GotoNextItemQ();  // Next message
          }
				}
			}	catch (Exception ex) {
				string strMsg = Res.GEN_Error + string.Format("after downloading {0}/{1} from POP3 server.",
					Util.ShowSize(mintAlreadyDownloaded), Util.ShowSize(mintCurrrentMsgSize));
				WriteLog(strMsg + " " + string.Format("Unexpected error. Going to next item (Exception: {0})", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				GotoNextItemQ(); // Continue with next message
			}
		}	// moPop3_EGetMsgDone
		/// <summary>
		/// Reads sender, subject, recipients and Message-ID (from the header copy when
		/// mfHdrDownload), logs them, and lets CRoutingLogic.CalcExchDestination fill the routing
		/// fields: marrRouteTo, the unknown-in-domain and left-company lists, the allowance level
		/// and the duplicate-filter description. It then thins the bounce lists, picks the subject
		/// prefix for unroutable mail and records known or duplicate IDs. Returns true only for a
		/// positive allowance level, meaning the message is delivered. strDebugInfo names the step
		/// reached for the exception log.
		/// </summary>
		bool AnalyzeMsgHeader() {
			string strDebugInfo = string.Empty;
			try {
				string strDescMsgIDonly;
				int enuAllowanceLevel;
				string strCurMsgID;
				bool fTooManyDest = false;
				int intTooManyDestCnt = 0;

				strDescMsgIDonly = string.Empty;
				enuAllowanceLevel = 0;
				strDebugInfo = "10";
				mstrFrom4Log = moPop3Rbx.get_PIncFrom(mfHdrDownload, 0, Rbx.MailAddressField.Address);
				mstrCleanSubject = moPop3Rbx.get_PIncSubject(mfHdrDownload);
				strDebugInfo = "20";
				string strTo = string.Empty, strToResent = string.Empty;
				moPop3Rbx.M_GetAddressingHeaders(mfHdrDownload, moPmgConfig.PPop3Accounts.PfUseResentToHeader, ref strTo, ref mstrTo4Log, ref strToResent, ref mstrCc4Log);
				strDebugInfo = "30";
				strCurMsgID = moPop3Rbx.get_PIncMessageID(mfHdrDownload);
				// Without UIDL the RFC 822 Message-ID is the only identity, so the
				// already-downloaded test happens here; an ID found only in the old section is
				// treated as new unless the message is oversized.
				if (!moPop3Rbx.PSupportsUIDL) {	// i.e. RFC 822 Message-ID header
					mstrCurrentMsgUID = strCurMsgID;
          bool fSeenInOldSection;
          mfAlreadyDownloaded = moPop3AccountTemp.MMsgIDinOldSection(mstrCurrentMsgUID, out mdatCurrentMsgFirstSeen, out fSeenInOldSection);
					if (mfAlreadyDownloaded) {
						if (fSeenInOldSection && !mfMsgTooBig) {
							mfAlreadyDownloaded = false;
            }
          }
        }
				strDebugInfo = "40";
				if (!mfAlreadyDownloaded) {
					WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, string.Format(Res.POP3_Route_MailFrom, mstrFrom4Log), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					string strTo2Log = string.Empty;
					if (!string.IsNullOrEmpty(strTo)) {
						// Each address list is cut at 800 characters for the log. Example: a
						// 1000-character list logs its first 800 characters followed by '...'.
						strTo2Log = string.Format(Res.POP3_Route_RcptTo, strTo, mstrTo4Log.Length > 800 ? mstrTo4Log.Substring(0, 800) + "..." : mstrTo4Log);
					}
					if (!string.IsNullOrEmpty(strToResent)) {
						if (!string.IsNullOrEmpty(strTo2Log)) {
							strTo2Log += DELIM_AddrList;
						}
						strTo2Log += string.Format(Res.POP3_Route_RcptTo, strToResent, mstrCc4Log.Length > 800 ? mstrCc4Log.Substring(0, 800) + "..." : mstrCc4Log);
					}
					WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, strTo2Log, false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, string.Format(Res.POP3_Route_Subject, mstrCleanSubject), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					// A UID stored after a protocol violation stays on the server this session and
					// is retried next session; no routing is computed for it.
					if (BadMsgIDsContain(mstrCurrentMsgUID)) {
						WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, "Download of this message will be retried in next download session", false, Ipc.PmgServiceMessage.MessageStyle.Warning);
						mfDontDelete = true;
						return false;
					}
					strDebugInfo = "Warn4TooMany";
					AnalyzeMsgHeader_Warn4TooManyToCc(moPop3Rbx.get_PIncToCount(mfHdrDownload), "To");
					AnalyzeMsgHeader_Warn4TooManyToCc(moPop3Rbx.get_PIncCcCount(mfHdrDownload), "Cc");
					strDebugInfo = "CalcExchDest";
					// Fills the routing fields by ref. The last two arguments hand over the
					// owner's shared PDejaVu lookup and add methods; SMTP_Done later commits them
					// for this task number.
					TalneFen.CRoutingLogic.CalcExchDestination(moPop3DownloadParms.PTaskNumber, moPmgConfig.POptions,
						moPmgConfig.PRecipients, moPop3Account, moPmgConfig.PPop3Accounts, moPop3Rbx, mfHdrDownload,
						mstrCleanSubject, mintCurrrentMsgSize, ref mstrNewToHdrForLog, ref mstrRStratTo,
            ref marrUnknownInDomain, ref marrLeftCompany, ref enuAllowanceLevel,
						ref mfDontDelete, ref marrRouteTo, // List created if necessary
            strCurMsgID, ref strDescMsgIDonly, ref fTooManyDest, ref intTooManyDestCnt,
            ref mfCntNonRouted,
            moPop3Downloads.PDejaVu.MGet, moPop3Downloads.PDejaVu.MAdd
          );
					if (fTooManyDest) {
						WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, Res.GEN_Error + string.Format(Res.POP3_Route_TooManyDest, intTooManyDestCnt), false, Ipc.PmgServiceMessage.MessageStyle.Warning);
					}
				}
				strDebugInfo = "60";
				// For a delivered oversized message MDejaVuTooBig tells whether this UID was
				// already notified in this pass; mfDejaVuTooBig then stops a repeat in the header
				// handler.
				if (enuAllowanceLevel > 0) {
					if (mfMsgTooBig) {
						mfDejaVuTooBig = MDejaVuTooBig(mstrCurrentMsgUID);
						string strInfo = ((mfDejaVuTooBig) ? Res.POP3_Route_TooBigNotifNoMore : Res.POP3_Route_TooBigNotif) + string.Format(Res.POP3_Route_TooBigTo, mstrNewToHdrForLog, mstrRStratTo);
						WriteLog(strInfo, false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					}
				} else if (!mfAlreadyDownloaded && string.IsNullOrEmpty(strDescMsgIDonly)) {
					if ((marrUnknownInDomain == null || marrUnknownInDomain.Count == 0 || !moPop3Account.PfUnknownInDomainSendBounceMsgOnly)
              && (marrLeftCompany == null || marrLeftCompany.Count == 0 || !moPop3Account.PfLeftCompanyBounceOnly)) {
            WriteLog(string.Format("Item not downloaded (excluded by routing criteria) ({0})", mstrRStratTo), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
          }
        }
				strDebugInfo = "70";
				// StartsWith on a string of 20 'u' characters is true when mstrRStratTo is empty
				// or a run of up to 20 'u's; the same holds for 'v'. Example: 'uu' or an empty
				// value selects the unknown-in-domain prefix, 'x' the unroutable prefix. The list
				// checks below can still replace the choice.
				if (new string('u', 20).StartsWith(mstrRStratTo, StringComparison.InvariantCulture)) {
					mstrPrefixUnroutableEtc = moPmgConfig.PPop3Accounts.PPrefixUnknownInDomain;
				} else if (new string('v', 20).StartsWith(mstrRStratTo, StringComparison.InvariantCulture)) {
					mstrPrefixUnroutableEtc = moPmgConfig.PPop3Accounts.PPrefixUnknownInDomain;
				} else {
					mstrPrefixUnroutableEtc = moPmgConfig.PPop3Accounts.PPrefixUnroutable;
				}
				strDebugInfo = "80";
				string strBounceMsgSender = TalneFen.CRoutingLogic.BounceMsgGetDestination(moPop3Rbx, mfHdrDownload);
				// Drops addresses for which M_ShouldSend refuses another bounce to this sender;
				// entries are blanked in the loop and removed afterwards so indexes stay valid
				// while looping.
				if (marrUnknownInDomain != null && marrUnknownInDomain.Count > 0) {
					mstrPrefixUnroutableEtc = moPmgConfig.PPop3Accounts.PPrefixUnknownInDomain;
					bool fRemovedItemFromList = false;
					for (int iIdx2=0; iIdx2 < marrUnknownInDomain.Count; iIdx2++) {
						string strUnkAddr = marrUnknownInDomain[iIdx2];
						if (!moPmgConfig.PServiceData.PBounceMsgs.M_ShouldSend(strBounceMsgSender, CBounceMsg.Reason.UnknownInDomain, strUnkAddr)) {
							if (moPmgConfig.POptions.PfDebug) {
								WriteLog(Res.GEN_Debug + Res.GEN_No + " " + string.Format(Res.POP3_NotifUnknownInDomain, strBounceMsgSender, strUnkAddr)
								+ " " + Res.GEN_AlreadyDoneToday, false, Ipc.PmgServiceMessage.MessageStyle.Debug);
							}
							marrUnknownInDomain[iIdx2] = string.Empty;
							fRemovedItemFromList = true;
						}
					}
					if (fRemovedItemFromList) {
						marrUnknownInDomain.RemoveAll(a => string.IsNullOrEmpty(a));
					}
				}
				strDebugInfo = "90";
				if (marrUnknownInDomain != null && marrUnknownInDomain.Count > 0) {
					WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, string.Format(Res.POP3_NotifUnknownInDomain, strBounceMsgSender, string.Join(", ", marrUnknownInDomain.ToArray())), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
				}
				if (marrLeftCompany != null && marrLeftCompany.Count > 0) {
					mstrPrefixUnroutableEtc = moPmgConfig.PPop3Accounts.PPrefixLeftCompany;
					bool fRemovedItemFromList = false;
					for (int iIdx2=0; iIdx2 < marrLeftCompany.Count; iIdx2++) {
						string strLCAddr = marrLeftCompany[iIdx2];
						if (!moPmgConfig.PServiceData.PBounceMsgs.M_ShouldSend(strBounceMsgSender, CBounceMsg.Reason.LeftCompany, strLCAddr)) {
							if (moPmgConfig.POptions.PfDebug) {
								WriteLog(Res.GEN_Debug + "No " + string.Format(Res.POP3NotifLeftCompany, strBounceMsgSender
									, moPmgConfig.PRules.P_LabelLeftOrgList, strLCAddr) + " Already done today.", false, Ipc.PmgServiceMessage.MessageStyle.Debug);
							}
							marrLeftCompany[iIdx2] = string.Empty;
							fRemovedItemFromList = true;
						}
					}
					if (fRemovedItemFromList) {
						marrLeftCompany.RemoveAll(a => string.IsNullOrEmpty(a));
					}
				}
				strDebugInfo = "100";
				if (marrLeftCompany != null && marrLeftCompany.Count > 0) {
          WriteLog(string.Format(Res.POP3NotifLeftCompany, strBounceMsgSender
            , moPmgConfig.PRules.P_LabelLeftOrgList, string.Join(", ", marrLeftCompany.ToArray())), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
				}
				// The duplicate filter matched (strDescMsgIDonly names the match). The ID is
				// recorded only when the message is delivered anyway or kept on the server, and
				// mfDejaVu stops the not-routed statistics in SMTP_SendNormalAndNotify.
				if (!string.IsNullOrEmpty(strDescMsgIDonly)) {
					WriteLog(string.Format("No duplicate message delivery for: {0}", strDescMsgIDonly), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					if (enuAllowanceLevel != 0 || mfDontDelete) {
						UpdateMsgIdNewSection(mstrCurrentMsgUID, mdatCurrentMsgFirstSeen, mfMsgTooBig, mintCurrrentMsgSize);
          }
          mfDejaVu = true;
        } // Item not downloaded (by dupe filter)
				strDebugInfo = "110";
				// For a message recorded earlier a due deletion overrides mfDontDelete; the ID is
				// re-recorded with its first-seen date and the skip goes to CNotDownloadMsgLog for
				// grouped logging.
				if (mfAlreadyDownloaded) {
					if (DeleteMsgNow(mdatCurrentMsgFirstSeen, out mintWillBeDeletedInDays)) {
						mfDontDelete = false;
					}
					UpdateMsgIdNewSection(mstrCurrentMsgUID, mdatCurrentMsgFirstSeen, mfMsgTooBig, mintCurrrentMsgSize);
          if (mfMsgTooBig) {
            TooBigMsg_WriteLog(mintWillBeDeletedInDays, mintCurrrentMsgSize);
          }
          mNotDownloadedMsgLog.MNotDownloadMsg(this, mfMsgTooBig, mfHdrDownload, mfAlreadyDownloaded);
				} else if (mfMsgTooBig) {
          // A newly seen oversized message shows the configured days before deletion in its log
          // line.
          TooBigMsg_WriteLog(moPop3Account.PintDaysBeforeDeleteMsg, mintCurrrentMsgSize);
				}
				return enuAllowanceLevel > 0;
			} catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("Analyze MsgHeader ({0}): {1}", strDebugInfo, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				mfWriteToNewSection = false;
				mfDontDelete = true;
				moPop3Downloads.PGenErrorOccurred = true;
				return false;
			}
		}	// AnalyzeMsgHeader
		/// <summary>
		/// Warns when a header lists more than 2001 addresses. Example: 2001 gives 2000, not above
		/// 2000, so no warning; 2002 warns.
		/// </summary>
		void AnalyzeMsgHeader_Warn4TooManyToCc(int intNumberOfAddresses, string strWhich) {
			if (intNumberOfAddresses - 1 > 2000) {
				WriteLog(Res.GEN_Error + string.Format("Too many '{0}' destination addresses in message ({1}). Only the first {2} are used.", strWhich, intNumberOfAddresses, 2000), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PPop3ErrorOccurred = true;
			}
		}	//	AnalyzeMsgHeader_Warn4TooManyToCc
		/// <summary>
		/// Builds and sends the notification for an oversized message to marrRouteTo, plus an
		/// optional bounce to the sender for the outgoing queue. It always sets the POP3 error flag
		/// and needs downloaded headers; with fHdrDownload false it logs and returns false. The
		/// notice has an empty envelope sender and the logging From address, and the WillBeDeleted
		/// section stays only with an age rule. Returns true when the internal server took the
		/// collection, after which the SMTP completion continues the chain.
		/// </summary>
		bool SMTP_PrepTooBig(bool fHdrDownload) {
			try {
				moPop3Downloads.PPop3ErrorOccurred = true;
				if (!fHdrDownload) {
					WriteLog(Res.GEN_Error + " - Cannot send notifications and bounce messages for oversized messages if the POP3 Account does not support 'Download message headers first'", false, Ipc.PmgServiceMessage.MessageStyle.Error);
					return false;
				}
				TalneFen.CTemplate oTempl = new TalneFen.CTemplate(moPmgConfig.PConfig, TalneFen.CTemplate.TemplateType.TooBigNotification);
				moPop3Rbx.M_MsgClear();
				int iMsg = moPop3Rbx.M_MsgAdd("<>", string.Join(",", marrRouteTo.ToArray()));
				moPop3Rbx.M_MsgSetFrom(iMsg, moPmgConfig.POptions.PLogging.PLogMsgFromAddr);
				string strMsgText = oTempl.PText;
				TemplateCheckError(oTempl);
				string strSubjPrefix = oTempl.PSubjectPrefix;
				if (mfCntNonRouted) {
					strSubjPrefix += string.Format("[{0}] ", mstrPrefixUnroutableEtc);
				}
				string strOrigMsgSubj = fHdrDownload ? moPop3Rbx.get_PIncSubject(true) : oTempl.PPrefix1;
				moPop3Rbx.M_MsgSetTo(iMsg, string.Join(",", marrRouteTo.ToArray()));
				moPop3Rbx.M_MsgSetSubject(iMsg, strSubjPrefix + strOrigMsgSubj);
				strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%Pop3Server%", moPop3Rbx.PPop3Host);
				strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%Pop3UserName%", moPop3Rbx.PPop3User);
				strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%MessageSize%", Util.ShowSize(mintCurrrentMsgSize));
        strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%SizeLimit%", IncomingSizeLimitDisplay());
        int intDaysUntillDeleted = moPop3Account.PintDaysBeforeDeleteMsg;
				if (intDaysUntillDeleted > 0) {
					strMsgText = TalneFen.CTemplate.SectionInText(strMsgText, "WillBeDeleted", true);
					strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%DeletedInDays%", intDaysUntillDeleted.ToString());
				} else {
					strMsgText = TalneFen.CTemplate.SectionInText(strMsgText, "WillBeDeleted", false);
					strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%DeletedInDays%", string.Empty);
				}
				if (fHdrDownload) {
					// A Received line from ConstructReceivedHeader is put above the original
					// headers in the notice text.
					strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%MessageHeaders%", "Received: " + ConstructReceivedHeader()
						+ Environment.NewLine + moPop3Rbx.get_PIncMsgHeaderText(fHdrDownload));
				} else {
					strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%MessageHeaders%", Res.GEN_NotAvailable + " (POP3 server does not support the 'TOP n' command)");
				}
				moPop3Rbx.M_MsgSetBody(iMsg, strMsgText);
				bool fNullReturnPath;
        // The bounce joins the same collection and, when outgoing mail is handled, is also put
        // into the owner's outgoing queue.
        if (moPop3Account.PfTooBigSendBounceMsg) {
					iMsg = SMTP_PrepBounce(marrRouteTo, CBounceMsg.Reason.TooBig, out fNullReturnPath);
					if (iMsg >= 0) {
						string strSender = TalneFen.CRoutingLogic.BounceMsgGetDestination(moPop3Rbx, mfHdrDownload);
						WriteLog(string.Format(Res.POP3_NotifBackToSenderForTooBig, strSender), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
            if (moPmgConfig.POutgoing.P_TakeCareOf || moPmgConfig.POutgoing.PAllowSendingOnly) {
              moPop3Downloads.M_PutMsgIntoQoutQ("Bounce message", moPop3Rbx, iMsg);
            }
					} else if (fNullReturnPath) {
						WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, Res.POP3_EmptyReturnPath, false, Ipc.PmgServiceMessage.MessageStyle.Warning);
					} else {
						WriteLog(Res.GEN_Error + "- Preparation of bounce message for oversized message failed.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
						moPop3Downloads.PPop3ErrorOccurred = true;
					}
				}
				TalneFen.CInternalMailServer oSmtpServer = moPmgConfig.PInternalMailServer;
				string strErrMsg = string.Empty;
				mfSmtpTakesCare = moPop3Rbx.M_SendMsgColl(oSmtpServer.P_strSendIncomingTo, oSmtpServer.P_intSendIncomingToPort,
					oSmtpServer.P_enumUseSSL, oSmtpServer.P_strSmtpLogin, oSmtpServer.P_strSmtpPwd, oSmtpServer.P_enumSmtpAuth, 60, ref strErrMsg);
				if (!mfSmtpTakesCare) {
					WriteLog(Res.GEN_Error + string.Format("Send msgs to server, server response: {0}", strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				}
				return mfSmtpTakesCare;
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("Unexpected error in 'Notify toobig': {0}", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PPop3ErrorOccurred = true;
				moPop3Downloads.PGenErrorOccurred = true;
				return false;
			}
		}	// SMTP_PrepTooBig
		/// <summary>
		/// Always asks the connection to retry with an empty MAIL FROM when the internal server
		/// refuses the sender; log lines and error flags are only produced in debug mode.
		/// </summary>
		void moPop3_ESMTPRejectedMailFrom(string strRecip, string strResp, ref bool fTryWithEmpty) {
			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
			if (moPmgConfig.POptions.PfDebug) {
				WriteLog(Res.GEN_Debug + Res.GEN_Error + string.Format("Rejected MAIL FROM address: {0}, server response: {1}", strRecip, strResp), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
				WriteLog(Res.GEN_Debug + string.Format("Now retrying to send message with empty MAIL FROM address", strRecip, strResp), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
				moPop3Downloads.PGenErrorOccurred = true;
				moPop3Downloads.PPop3ErrorOccurred = true;
			}
			fTryWithEmpty = true;
		}	// moPop3_ESMTPRejectedMailFrom
		void moPop3_ESmtpRejectedRecipient(string strRecip, string strResp) {
			System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
			WriteLog(Res.GEN_Error + string.Format(Res.POP3_RejectedRecipient, strRecip, strResp), false, Ipc.PmgServiceMessage.MessageStyle.Error);
			moPop3Downloads.PGenErrorOccurred = true;
			moPop3Downloads.PPop3ErrorOccurred = true;
		}	// moPop3_ESmtpRejectedRecipient
    /// <summary>
    /// Per-message result of an SMTP hand-off; intNb is 0-based, so log lines show intNb + 1. A
    /// refusal matching the configured spam reply is logged as a normal line and sets
    /// PRejectedAsSpamByExchange; any other refusal sets both error flags.
    /// </summary>
    void moPop3_ESendMsgDone(bool fOK, int intNb, string strServerResponse) {
      try {
        System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
        if (fOK) {
					if (moPmgConfig.POptions.PfDebug) {
            WriteLog(Res.GEN_Debug + string.Format("Msg {0} / {1} sent. (MAIL FROM: {2})", intNb + 1, moPop3Rbx.PMsgsCount, moPop3Rbx.M_MsgGetMailFrom(intNb)), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
					}
				} else if (moSpamCheckEC.SMTP_RejectedAsSpam(strServerResponse)) {
          WriteLog(string.Format(Res.POP3_RejectedAsSpamByInternalMailSrv, (intNb + 1), moPop3Rbx.PMsgsCount, strServerResponse), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
				} else {
					WriteLog(Res.GEN_Error + string.Format(Res.POP3_RejectedByInternalMailSrv, intNb + 1, moPop3Rbx.PMsgsCount, strServerResponse), false, Ipc.PmgServiceMessage.MessageStyle.Error);
					moPop3Downloads.PGenErrorOccurred = true;
					moPop3Downloads.PPop3ErrorOccurred = true;
				}
			} catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("sending message to internal mail server: ex: {0}", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PGenErrorOccurred = true;
				moPop3Downloads.PPop3ErrorOccurred = true;
			}
		}	// moPop3_ESendMsgDone
		/// <summary>
		/// End of an SMTP hand-off. The item counts as accepted only when every queued message was
		/// sent. Example: 2 queued and 1 sent leaves mfMsgAccepted false. SMTP_Done then decides
		/// deletion and the next step.
		/// </summary>
		void moPop3_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg) {
			try {
				System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
				mfMsgAccepted = (intTotalSent == moPop3Rbx.PMsgsCount);
				if (!mfMsgAccepted && !moSpamCheckEC.PRejectedAsSpamByExchange && moPmgConfig.POptions.PfDebug) {
					WriteLog(Res.GEN_Debug + Res.GEN_Error + "SMTP disconnect without message sent.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
					moPop3Downloads.PGenErrorOccurred = true;
				}
				SMTP_Done();
			} catch (Exception ex) {
				WriteLog(Res.GEN_Debug + Res.GEN_Error + "SMTP disconnect without message sent. ex: " + Util.RemoveAllCrLf(ex.Message), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PGenErrorOccurred = true;
				AbortCurrentAccount(true, false, false);
			}
		}	// moPop3_ESendMsgsDone
		/// <summary>
		/// Deletes the current message on the POP3 server; a refused request or an exception
		/// reaches the completion handler as a failure without timeout, so the chain moves to the
		/// next item.
		/// </summary>
		void POP3_DeleteMessage() {
			try {
				string strErrMsg = string.Empty;
				if (!moPop3Rbx.M_DeleteMsg(mintMsgEnCours, ref strErrMsg)) {
					moPop3_EDeleteMsgDone(false, strErrMsg, false);
				}
			}	catch (Exception ex) {
				moPop3_EDeleteMsgDone(false, "Exception in POP3_DeleteMessage: " + Util.RemoveAllCrLf(ex.Message), false);
			}
		}	// POP3_DeleteMessage
		/// <summary>
		/// On success the ID is marked DATE_DeleteImm, so if the message is still listed next
		/// session DeleteMsgNow deletes it at once. On failure the same mark is logged as 'deleted
		/// next time' and mfEmergencyCommit is set, so later items this session are flagged and
		/// kept instead of deleted. Only a failure with timeout aborts the account.
		/// </summary>
		void moPop3_EDeleteMsgDone(bool fOK, string strServerResp, bool fTimeout) {
			try {
				System.Threading.Thread.CurrentThread.CurrentUICulture = mcurrCult;
				
				if (fOK) {
					mfAtLeastOneMsgDeleted = true;
					moPop3Downloads.MInitCountdown();
					WriteLog(string.Format(Res.POP3_Deleted, mintMsgEnCours, moPop3Rbx.PPop3MsgCount), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					FlagForImmDeletion(false);
				} else {
					WriteLog(Res.GEN_Error + string.Format("deleting item {0}/{1} on POP3 server. Will be deleted later. {2}", mintMsgEnCours, moPop3Rbx.PPop3MsgCount, strServerResp), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					WriteLog(string.Format("Item {0}/{1} left on POP3 server.", mintMsgEnCours, moPop3Rbx.PPop3MsgCount), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					FlagForImmDeletion(true);
					mfEmergencyCommit = true;
				}
				if (!fOK && fTimeout) {
					AbortCurrentAccount(true, false, false);
				} else {
					GotoNextItemQ();
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("deleting item {0}/{1} on POP3 server. Will be deleted later. Ex: {2}",
					mintMsgEnCours, moPop3Rbx.PPop3MsgCount, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				AbortCurrentAccount(true, false, false);
			}
		}	// moPop3_EDeleteMsgDone
		/// <summary>
		/// Used by GotoNextItem after the last item. A refused disconnect request goes to
		/// moPop3_EPop3DisconnectDone as a failure with no server text.
		/// </summary>
		void Disconnect(bool fLog) {
			if (fLog) {
				WriteLog(Res.POP3_Disconnecting, false, Ipc.PmgServiceMessage.MessageStyle.Normal);
			}
			string strErrMsg = string.Empty;
			if (!moPop3Rbx.M_Pop3Disconnect(ref strErrMsg)) {
				moPop3_EPop3DisconnectDone(false, string.Empty);
			} else {
				mfNoDisconnectMessage = false;
			}
		}	//	Disconnect
		/// <summary>
		/// Deletes this account's temp files and queues the next account on the thread pool;
		/// deletion errors are logged only in debug mode and never stop the move.
		/// </summary>
		void GotoNextPop3Account() {
			try {
				if (!string.IsNullOrEmpty(mtmpFName)) {
					if (File.Exists(mtmpFName)) {
						File.Delete(mtmpFName);
					}
				}
			}	catch (Exception ex) {
				if (moPmgConfig.POptions.PfDebug) {
					WriteLog(Res.GEN_Debug + "Error deleting temp file: " + Util.RemoveAllCrLf(ex.Message), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				}
			}
			if (moSpamCheckEC != null) {
				string strErrMsg;
				moSpamCheckEC.M_CleanupTempFile(out strErrMsg);
			}
			ThreadPool.QueueUserWorkItem(ThreadPoolCallback);
		}	//	GotoNextPop3Account
		/// <summary>
		/// Item steps are queued, not called, so each completion handler returns before the next
		/// item starts and call depth does not grow with the message count.
		/// </summary>
		void GotoNextItemQ() {
			ThreadPool.QueueUserWorkItem(GotoNextItem);
		}	//	GotoNextItemQ
    /// <summary>
    /// Post-processing of a downloaded message: sender IP, attachment list, the removal of bad
    /// header lines for accounts flagged for it, and the copy to the save folder. After a header
    /// line was removed the message is written back to the file so later steps read the changed
    /// version.
    /// </summary>
    void GetMsgDone_GetIt() {
      Pop3_Done_GetSendersIP();
      MsgAnalyzeShowAttachments();
      if (moPop3Account.PIsBritishTelecom && BtConnectRemoveHeader()) {
        try {
          File.Delete(mstrSave2File);
          moPop3Rbx.M_IncSaveMsg(mstrSave2File);
        } catch (Exception ex) {
          WriteLog(Res.GEN_Error + string.Format("saving message to disk after removing malformed message header (BtConnect fix): {0}", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
          moPop3Downloads.PPop3ErrorOccurred = true;
        }
      }
      if (moPop3Account.PSave2Folder) {
        M_Save2Folder(mtmpFName, mstrCleanSubject);
        mfMsgSavedToFolder = true;
      }
    }	// GetMsgDone_GetIt
    /// <summary>
    /// Closes an item not handed to SMTP. With fDelete the ID is marked for immediate deletion and
    /// the delete started, its completion queuing the next item; otherwise the item stays, its ID
    /// is recorded unless mfWriteToNewSection was cleared, and the next item is queued. strFunc
    /// tags the log line with the calling step.
    /// </summary>
    void Pop3_Done_GotoNext(bool fDelete, string strFunc) {
			if (fDelete) {
        FlagForImmDeletion(false);
				if (moPmgConfig.POptions.PfDebug) {
					WriteLog(Res.GEN_Debug + string.Format("Deleting item {0} on POP3 server ({1}).", mintMsgEnCours, strFunc), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
				}
				POP3_DeleteMessage();
			} else {
				WriteLog(string.Format(Res.POP3_LeftOnServer, mintMsgEnCours, strFunc), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
        if (mfWriteToNewSection) {
          UpdateMsgIdNewSection(mstrCurrentMsgUID, mdatCurrentMsgFirstSeen, false, mintCurrrentMsgSize);
        }
				GotoNextItemQ();
			}
      return;
    }	// Pop3_Done_GotoNext
    /// <summary>
    /// Records the ID with the DATE_DeleteImm marker and stops any later normal record for this
    /// message, so a message still listed next session is deleted on first sight.
    /// </summary>
    void FlagForImmDeletion(bool fNotify) {
      UpdateMsgIdNewSection(mstrCurrentMsgUID, CIncMsgID.DATE_DeleteImm, mfMsgTooBig, mintCurrrentMsgSize);
      mfWriteToNewSection = false;
      if (fNotify) {
        WriteLog("Item will be deleted next time.", false, Ipc.PmgServiceMessage.MessageStyle.Normal);
      }
    }	// FlagForImmDeletion
		/// <summary>
		/// Looks up the sender IP at most once per message and only in debug mode or with both
		/// incoming-log options at index 0 and 4 on; with those options the line is normal,
		/// otherwise a debug line.
		/// </summary>
		void Pop3_Done_GetSendersIP() {
			if (mfTried2GetSendersIP) {
				return;
			}
			bool fLog = (moPmgConfig.POptions.PLogging.PLogIncoming[0] && moPmgConfig.POptions.PLogging.PLogIncoming[4]);
			if (moPmgConfig.POptions.PfDebug || fLog) {
				mstrCurrentOrigIP = GetSenderIP(moPop3Rbx, mfHdrDownload);
				mfTried2GetSendersIP = true;
				Ipc.PmgServiceMessage.MessageStyle enmMessStyle = fLog ? Ipc.PmgServiceMessage.MessageStyle.Normal : Ipc.PmgServiceMessage.MessageStyle.Debug;
				string strDbgPrefix = fLog ? string.Empty : Res.GEN_Debug;
				WriteLog(strDbgPrefix + string.Format(Res.POP3_Msg_SendersIP, mstrCurrentOrigIP), false, enmMessStyle);
			}
		}	// Pop3_Done_GetSendersIP
		/// <summary>
		/// Collects all Received headers and reverses them so the lowest one, written by the first
		/// hop, is tried first; returns the first IP that GetIpFromReceivedHeader finds. No
		/// Received header, or none giving an IP, yields an empty string; a parse failure on one
		/// header moves on to the next.
		/// </summary>
		string GetSenderIP(Rbx oPop3Msg, bool fFromHdr) {
			List<string> arr = new List<string>();
			for (int iIdx = 0; (iIdx <= oPop3Msg.get_PIncMsgHeaderCount(fFromHdr) - 1); iIdx++) {
				if (string.Equals(oPop3Msg.get_PIncMsgHeaderName(fFromHdr, iIdx), "Received", StringComparison.InvariantCultureIgnoreCase)) {
					arr.Add(oPop3Msg.get_PIncMsgHeaderValueByIdx(fFromHdr, iIdx));
				}
			}
			if (arr.Count == 0) {
				return string.Empty;
			}
			arr.Reverse();
			foreach (string strHdr in arr) {
				try {
					string strRet = Mime.GetIpFromReceivedHeader(strHdr);
					if (!string.IsNullOrEmpty(strRet)) {
						return strRet;
					}
				} catch (Exception oEx) {
					if (moPmgConfig.POptions.PfDebug) {
						WriteLog(Res.GEN_Error + Res.GEN_Debug + string.Format("Exception ({0}) in GetSenderIP for header: {1}"
							, Util.RemoveAllCrLf(oEx.Message), strHdr), false, Ipc.PmgServiceMessage.MessageStyle.Error);
						moPop3Downloads.PPop3ErrorOccurred = true;
            moPop3Downloads.PGenErrorOccurred = true;
					}
				}
			}
			return string.Empty;
		}	// GetSenderIP
		/// <summary>
		/// Lists attachments when attachment rules exist, or as a debug line in debug mode.
		/// </summary>
		void MsgAnalyzeShowAttachments() {
			bool fActive = false;
			Ipc.PmgServiceMessage.MessageStyle enmMessStyle = Ipc.PmgServiceMessage.MessageStyle.Normal;
			if (moPmgConfig.PRules.PWeHaveAttCheck) {
				fActive = true;
			} else if (moPmgConfig.POptions.PfDebug) {
				fActive = true;
				enmMessStyle = Ipc.PmgServiceMessage.MessageStyle.Debug;
			}
			if (fActive) {
				List<string> arrAtts = TalneFen.CRule.GetListOfAttachments(moPop3Rbx);
				if (arrAtts != null && arrAtts.Count > 0) {
					string strInfo = string.Format(Res.POP3_Msg_Attachments, string.Join(DELIM_AddrList, arrAtts.ToArray()));
					WriteLog(strInfo, false, enmMessStyle);
				}
			}
		}	//	MsgAnalyzeShowAttachments
		/// <summary>
		/// Removes header lines whose name contains a space, which is not valid in a header name.
		/// Only indexes 0 to 8 of the first 10 headers are examined; each pass removes at most one
		/// line and up to 3 passes run, stopping when a pass removes none. Example: bad lines at 2
		/// and 5 go in passes 1 and 2, and pass 3 finds none. Returns whether anything was removed.
		/// </summary>
		bool BtConnectRemoveHeader() {
			bool fResult = false; string strRemoved = string.Empty;	// Avoid warning in catch clause
			try {
				int intHdrCnt = moPop3Rbx.get_PIncMsgHeaderCount(false);
				if (intHdrCnt > 10) {
					intHdrCnt = 10;
				}
				for (int outer=0; outer < 3; outer++) {
					bool fAerphdrShifter = false;
					for (int inner = 0; inner < intHdrCnt - 1; inner++) {
						string strCur = moPop3Rbx.get_PIncMsgHeaderName(false, inner);
						if (strCur.IndexOf(' ') >= 0) {
							moPop3Rbx.MIncMsgHeaderDeleteByIdx(false, inner);
							fResult = true;
							strRemoved = strCur;
							fAerphdrShifter = true;
							break;
						}
					}
					if (!fAerphdrShifter) {
						break;
					}
				}
				if (moPmgConfig.POptions.PfDebug) {
					if (fResult) {
						WriteLog(Res.GEN_Debug + string.Format("BTConnect Fix: removed malformed header line ({0}:)", strRemoved), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
					}
				}
				return fResult;
			} catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("removing malformed header line ({0}:) from mesage (BTConnect Fix): {1}"
					, strRemoved, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PPop3ErrorOccurred = true;
				return false;
			}
		}	//	BtConnectRemoveHeader
		/// <summary>
		/// Copies the temp file into the save folder under a name from the subject: after
		/// KeepOnlyLettersAndNumbers, runs of spaces are collapsed, spaces become underscores and
		/// the text is cut to 30 characters. Example: a filtered subject 'Hello   world' gives
		/// Hello_world_&lt;ticks&gt;.txt. The ticks suffix keeps names apart; a copy failure is
		/// only logged.
		/// </summary>
		void M_Save2Folder(string strTmpFile, string strSubject) {
			string strOnlyLetters = Util.KeepOnlyLettersAndNumbers(strSubject);
			for (int i = 0; i < 20; i++) {
				if (strOnlyLetters.IndexOf("  ") < 0) {
					break;
				}
				strOnlyLetters = strOnlyLetters.Replace("  ", " ");
			}
			strOnlyLetters = strOnlyLetters.Replace(' ', '_');
			if (strOnlyLetters.Length > 30) {
				strOnlyLetters = strOnlyLetters.Substring(0, 30);
			}
			strOnlyLetters = strOnlyLetters + "_" + DateTime.Now.Ticks.ToString("0") + ".txt";
			string strToFile = Path.Combine(moPop3Account.PSave2FolderPath2Save2, strOnlyLetters);
			try {
				File.Copy(strTmpFile, strToFile);
				if (moPmgConfig.POptions.PfDebug) {
					WriteLog(Res.GEN_Debug + "Msg saved to disk.", false, Ipc.PmgServiceMessage.MessageStyle.Debug);
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("Could not copy file containing message: {0}", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
			}
		}	//	M_Save2Folder
		/// <summary>
		/// Delivery entry for a routed or unrouted message. For a routed message it first decides
		/// on a spam check and, if needed, runs it synchronously, which may change the route list
		/// and the temp file. An exception keeps the message on the server without recording its
		/// ID.
		/// </summary>
		void SMTP_SendNormal(string strStatus) {
			string strDbgInfo = "SN1";
			try {
				moPop3Rbx.M_MsgClear();
				if (marrRouteTo != null && marrRouteTo.Count > 0) {
					bool fSpamCheck = moSpamCheckEC.SpamCheckThisMessage(mintCurrrentMsgSize, moPop3Account);
					if (moSpamCheckEC.PSpamMsgOverSize) {
						WriteLog(Res.POP3_SpamAssassin + " " + string.Format(Res.POP3_SpamAssassin_OnlySmall, moPmgConfig.PRules.PSpamAssassin.PSizeLimit_kB), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					}
					strDbgInfo = "CallSA";
					if (fSpamCheck) {
						if (moSpamCheckEC.SpamAssassinSync()) {
							strStatus = "postSA";
						} else {
							strStatus = "postSA/err";
						}
					} else {
						moSpamCheckEC.POutputFound = false;
					}
					SMTP_SendNormalAndNotify(strStatus);
				} else {
					SMTP_SendNormalAndNotify(strStatus);
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(" Send SMTP message ({0} / {1}): {2}", strStatus, strDbgInfo, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
        mfWriteToNewSection = false;
				moPop3Downloads.PGenErrorOccurred = true;
				Pop3_Done_GotoNext(false, strStatus + "/err");
			}
		}	// SMTP_SendNormal
		/// <summary>
		/// Builds everything that leaves for this item: the delivery copy when routes exist and
		/// bounces for unknown-in-domain and left-company addresses, then sends the collection to
		/// the internal server. With no routes the item is logged as not routed and, unless a
		/// duplicate, counted in the message and spam totals. When nothing is queued or the send
		/// fails, the item is closed at once through Pop3_Done_GotoNext; a failed send keeps it on
		/// the server.
		/// </summary>
		void SMTP_SendNormalAndNotify(string strStatus) {
			string strDeb = "AfterSA";
			try {
				int iMsg = -1;
				string strSpamStatus = string.Empty;
				if (marrRouteTo == null || marrRouteTo.Count == 0) {
					WriteLog(string.Format(Res.POP3_NotRoutedToAny, mtmpFNameOrigLabel), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					// The checked copy replaced the temp file, so its X-Spam-Status header is read
					// for the status line.
					if (!mfDejaVu && moSpamCheckEC.POutputFound) {
						try {
							moPop3Rbx.M_IncReadMsg(false, mtmpFName);
							strSpamStatus = moPop3Rbx.get_PIncMsgHeaderValue(false, "X-Spam-Status");
						} catch (Exception ex) {
							if (moPmgConfig.POptions.PfDebug) {
								WriteLog(Res.GEN_Debug + string.Format("Analyze spam message: {0}", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
							}
						}
					}
				} else {
					WriteLog(string.Format(Res.POP3_Route_To, mstrNewToHdrForLog, mstrRStratTo, mtmpFNameOrigLabel), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					// fReadback reloads the message from the temp file when the spam check
					// produced output, so the delivered copy is the checked one.
					iMsg = SMTP_PrepNormal(string.Join(",", marrRouteTo.ToArray()), moSpamCheckEC.POutputFound);
					if (iMsg >= 0 && moSpamCheckEC.POutputFound) {
						strSpamStatus = moPop3Rbx.M_MsgGetHeader(iMsg, "X-Spam-Status");
					}
				}
				strDeb = "SpamBis";
				if (moSpamCheckEC.POutputFound) {
					moSpamCheckEC.SpamAssassinBis(strSpamStatus);
				}
				strDeb = "Log";
				if (marrRouteTo == null || marrRouteTo.Count == 0) {
					if (!mfDejaVu) {
						LogInbound(moPop3Account.PstrKey, mstrFrom4Log, mstrTo4Log, mstrCc4Log, mstrNewToHdrForLog, Res.POP3_SpamCheck + mstrCleanSubject, mintCurrrentMsgSize, mstrCurrentOrigIP);
						moPop3Downloads.MMsgCountAdd(mintCurrrentMsgSize);
						moPop3Downloads.MSpamCountAdd();
					}
				} else if (moSpamCheckEC.PSpamMsgOverSize) {
					moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-SpamAssassin", string.Format("Not checked. Message over size limit of {0} kB", moPmgConfig.PRules.PSpamAssassin.PSizeLimit_kB), false);
				}
				strDeb = "UnknownInDomain";
				bool fNullReturnPath;
				if (marrUnknownInDomain != null && marrUnknownInDomain.Count > 0) {
					iMsg = SMTP_PrepBounce(marrUnknownInDomain, CBounceMsg.Reason.UnknownInDomain, out fNullReturnPath);
					if (iMsg < 0) {
						if (fNullReturnPath) {
							WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, "No bounce message: empty return path.", false, Ipc.PmgServiceMessage.MessageStyle.Normal);
						} else {
							WriteLog(Res.GEN_Error + "- Preparation of bounce message for unknown address(es) in domain failed.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
							moPop3Downloads.PGenErrorOccurred = true;
						}
					} else if (moPmgConfig.POutgoing.P_TakeCareOf || moPmgConfig.POutgoing.PAllowSendingOnly) {
            moPop3Downloads.M_PutMsgIntoQoutQ("Bounce message", moPop3Rbx, iMsg);
					}
				}
				strDeb = "LeftComp";
				if (marrLeftCompany != null && marrLeftCompany.Count > 0) {
					iMsg = SMTP_PrepBounce(marrLeftCompany, CBounceMsg.Reason.LeftCompany, out fNullReturnPath);
					if (iMsg < 0) {
						WriteLog(Res.GEN_Error + "- Preparation of bounce message for Left-Company address(es) failed.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
						moPop3Downloads.PGenErrorOccurred = true;
					} else if (moPmgConfig.POutgoing.P_TakeCareOf || moPmgConfig.POutgoing.PAllowSendingOnly) {
            moPop3Downloads.M_PutMsgIntoQoutQ("Bounce message", moPop3Rbx, iMsg);
					}
				}
				strDeb = "SendMsgs";
				// PMsgsCount covers everything queued for this item, the delivery copy and bounces
				// alike.
				if (moPop3Rbx.PMsgsCount > 0) {
					TalneFen.CInternalMailServer oSmtpServer = moPmgConfig.PInternalMailServer;
					string strErrMsg2 = string.Empty;
					mfSmtpTakesCare = moPop3Rbx.M_SendMsgColl(oSmtpServer.P_strSendIncomingTo, oSmtpServer.P_intSendIncomingToPort,
						oSmtpServer.P_enumUseSSL, oSmtpServer.P_strSmtpLogin, oSmtpServer.P_strSmtpPwd, oSmtpServer.P_enumSmtpAuth, 60, ref strErrMsg2);
					if (!mfSmtpTakesCare) {
						mfDontDelete = true;
            WriteLog(Res.GEN_Error + string.Format("Send msgs, server response: {0}", strErrMsg2), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            Pop3_Done_GotoNext(!mfDontDelete, strStatus + "/errSMTP");
          }
				} else {
					Pop3_Done_GotoNext(!mfDontDelete, strStatus + "/0");
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format("Send SMTP message/2 ({0}/{1}): {2}", strStatus, strDeb, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
        mfWriteToNewSection = false;
        moPop3Downloads.PGenErrorOccurred = true;
        Pop3_Done_GotoNext(false, strStatus + "/err");
			}
		}	// SMTP_SendNormalAndNotify
		/// <summary>
		/// Adds the delivery copy to the outgoing collection. The envelope sender is the original
		/// sender from BounceMsgGetDestination, or the null path '&lt;&gt;' when that is not a
		/// valid SMTP address. The copy gets the virus-check and routing headers, a [prefix]
		/// subject mark for unrouted mail, and loses the configured headers. Returns its index, or
		/// -1 after an exception, when any added copy is removed and the item kept on the server.
		/// </summary>
		int SMTP_PrepNormal(string strRecips, bool fReadback) {
			int iMsg = -1;
			try {
				string strBounceMsgSender = TalneFen.CRoutingLogic.BounceMsgGetDestination(moPop3Rbx, mfHdrDownload);
				bool fNull;
				if (!Mime.ValidSmtpAddr(strBounceMsgSender, out fNull)) {
					strBounceMsgSender = "<>";
				}
				iMsg = moPop3Rbx.M_MsgAdd(strBounceMsgSender, strRecips);
				if (fReadback) {
					moPop3Rbx.M_IncReadMsg(false, mtmpFName);
				}
				moPop3Rbx.M_MsgAddOrigMsg(iMsg, false);
				string strSubjPrefix = string.Empty;
				if (mfCntNonRouted) {
					strSubjPrefix += string.Format("[{0}] ", mstrPrefixUnroutableEtc);
				}
				moVCheckEC.AddVcheckHeader(iMsg);
				SMTP_AddXRoutedToHeader(iMsg);
				if (!string.IsNullOrEmpty(strSubjPrefix)) {
					moPop3Rbx.M_MsgSetSubject(iMsg, strSubjPrefix + moPop3Rbx.M_MsgGetSubject(iMsg));
				}
				SMTP_PrepNormal_RemoveHeaders(iMsg);
				if (iMsg < 0) {
					mfWriteToNewSection = false;
				}
				return iMsg;
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + "Prep SMTP message: " + Util.RemoveAllCrLf(ex.Message), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				mfDontDelete = true;
        mfWriteToNewSection = false;
				if (iMsg >= 0) {
					moPop3Rbx.M_MsgRemove(iMsg);
					iMsg = -1;
				}
				return iMsg;
			}
		}	//	SMTP_PrepNormal
		/// <summary>
		/// Removes each configured header from the copy; only removals that happened are logged, in
		/// debug mode.
		/// </summary>
		void SMTP_PrepNormal_RemoveHeaders(int iMsg) {
			if (moPmgConfig.PPop3Accounts.PlistDeleteHeaders != null) {
				foreach (string strHeader in moPmgConfig.PPop3Accounts.PlistDeleteHeaders) {
					bool fRemoved = moPop3Rbx.M_MsgRemoveHeader(iMsg, strHeader);
					if (moPmgConfig.POptions.PfDebug) {
						if (fRemoved) {
							WriteLog(Res.GEN_Debug + string.Format("Removed header: {0}", strHeader), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
						}
					}
				}
			}
    }
		int SMTP_PrepBounce(List<string> arrRecipsFromIncoming, CBounceMsg.Reason enumBounceMsgReason, out bool fNullReturnPath) {
			TalneFen.CTemplate.TemplateType enmTemplType;
			switch (enumBounceMsgReason) {
				case CBounceMsg.Reason.UnknownInDomain: enmTemplType = TalneFen.CTemplate.TemplateType.BounceMsg_1_UnknownAddr; break;
				case CBounceMsg.Reason.LeftCompany: enmTemplType = TalneFen.CTemplate.TemplateType.BounceMsg_2_LeftCompany; break;
				case CBounceMsg.Reason.TooBig: enmTemplType = TalneFen.CTemplate.TemplateType.BounceMsg_3_TooBig; break;
				default: enmTemplType = TalneFen.CTemplate.TemplateType.Normal; break;
			}
			TalneFen.CTemplate oTempl = new TalneFen.CTemplate(moPmgConfig.PConfig, enmTemplType);
			string strMessText = oTempl.PText;
			string strSubject = oTempl.PSubjectPrefix;
			TemplateCheckError(oTempl);
			strMessText = Util.ReplaceCaseInsensitive(strMessText, "%MsgSubject%", mstrCleanSubject);
			if (arrRecipsFromIncoming == null || arrRecipsFromIncoming.Count == 0) {
				strMessText = Util.ReplaceCaseInsensitive(strMessText, "%UnsuccessfulRecipients%", "<none>");
				strSubject = Util.ReplaceCaseInsensitive(strSubject, "%UnsuccessfulRecipients%", "<none>");
			} else {
				strMessText = Util.ReplaceCaseInsensitive(strMessText, "%UnsuccessfulRecipients%", string.Join(", ", arrRecipsFromIncoming.ToArray()));
				strSubject = Util.ReplaceCaseInsensitive(strSubject, "%UnsuccessfulRecipients%", string.Join(", ", arrRecipsFromIncoming.ToArray()));
			}
			strMessText = Util.ReplaceCaseInsensitive(strMessText, "%MessageSize%", Util.ShowSize(mintCurrrentMsgSize));
      strMessText = Util.ReplaceCaseInsensitive(strMessText, "%SizeLimit%", IncomingSizeLimitDisplay());
      string strMessHdrs = (enumBounceMsgReason == CBounceMsg.Reason.TooBig && !mfHdrDownload)
          ? "not available"
          : moPop3Rbx.get_PIncMsgHeaderText(mfHdrDownload);
			strMessText = Util.ReplaceCaseInsensitive(strMessText, "%MessageHeaders%", strMessHdrs);
			strSubject = Util.ReplaceCaseInsensitive(strSubject, "%MsgSubject%", mstrCleanSubject);
			return MakeBounceMsg(strSubject, strMessText, out fNullReturnPath);
		}	// SMTP_PrepBounce
		/// <summary>
		/// Only a failure while receiving message data whose text names a server protocol violation
		/// qualifies; the same text in another state does not.
		/// </summary>
		bool IsServerProtocolViolation(string strErrMsg, Rbx.Pop3State enuPop3State) {
			if (enuPop3State == Rbx.Pop3State.IncomingMsg && strErrMsg.IndexOf("ServerProtocolViolation", StringComparison.InvariantCultureIgnoreCase) >= 0) {
				return true;
			}
			return false;
		}	//	IsServerProtocolViolation
    /// <summary>
    /// Shows the limit that made the message oversized, as chosen by GTNextM_CheckIfTooBig; '(???)'
    /// when none applied.
    /// </summary>
    string IncomingSizeLimitDisplay() {
      switch (mSizeLimitApplied) {
        case SizeLimit.ByPop3Property: return Util.ShowSize(moPop3Account.PintIncomingSizeLimit_kB * 1024);
        case SizeLimit.BySmtpServerLimit: return Util.ShowSize(moPmgConfig.PInternalMailServer.PintMaxMsgSize);
        default: return "(???)";
      }
    }	// IncomingSizeLimitDisplay
		/// <summary>
		/// Adds diagnostic X-Pmg headers to a delivery copy: the routing result, whether a copy was
		/// saved to disk, and the sender and addresses of pending unknown-in-domain or left-company
		/// bounces.
		/// </summary>
		void SMTP_AddXRoutedToHeader(int iMsg) {
			if (!string.IsNullOrEmpty(mstrNewToHdrForLog)) {
				moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-Routed-To", mstrNewToHdrForLog, false);
			}
			if (mfMsgSavedToFolder) {
				moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-Saved-To-Disk", "Done", false);
			}
			if ((marrUnknownInDomain != null && marrUnknownInDomain.Count > 0) || (marrLeftCompany != null && marrLeftCompany.Count > 0)) {
				string strBounceMsgSender = TalneFen.CRoutingLogic.BounceMsgGetDestination(moPop3Rbx, mfHdrDownload);
				if (marrUnknownInDomain != null && marrUnknownInDomain.Count > 0) {
					moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-NotifySender-Unknown-in-Domain", string.Format("SENDER {0}, ADDRESS(ES) {1}", strBounceMsgSender, string.Join(", ", marrUnknownInDomain.ToArray())), false);
				}
				if (marrLeftCompany != null && marrLeftCompany.Count > 0) {
					moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-NotifySender-Left-Org-List", string.Format("SENDER {0}, ADDRESS(ES) {1}", strBounceMsgSender, string.Join(", ", marrLeftCompany.ToArray())), false);
				}
			}
		}	// SMTP_AddXRoutedToHeader
		/// <summary>
		/// Closes an item after an SMTP hand-off or a failure to start one. An accepted or
		/// spam-refused item is counted and logged (not when oversized), the shared duplicate
		/// filter is committed, and the item is kept and recorded or flagged and deleted. A refused
		/// item stays for the next session. fNext queues the next item unless a delete or abort
		/// continues the chain.
		/// </summary>
		void SMTP_Done() {
			bool fNext = false;	bool fWasOverSMTP = mfSmtpTakesCare;
			mfSmtpTakesCare = false;
			string strDebugPos = "1";
			try {
				moVCheckEC.M_DeleteVCheckedFile();
				moPop3Rbx.M_MsgClear();
				// The connection must be logged in, waiting for the next command and past the
				// first item; otherwise the rest of the session is committed: no more deletions
				// and the connection is treated as closed.
				bool fMsgDownPending = (mfConnectedToPop3 && moPop3Rbx.PPop3MsgCount > 0
					&& moPop3Rbx.PPop3State == Rbx.Pop3State.WaitingForMessage && mintMsgEnCours > 0);
				if (!fMsgDownPending) {
					mfEmergencyCommit = true;
					mfConnectedToPop3 = false;
				}
				string strVCheckMsg = string.Empty;
				// A spam refusal by the internal server counts as handled, so the message takes
				// the accepted path and is not retried.
				if (mfMsgAccepted || moSpamCheckEC.PRejectedAsSpamByExchange) {
					strDebugPos = "2";
					if (!mfMsgTooBig) {
						moPop3Downloads.MMsgCountAdd(mintCurrrentMsgSize);
						if (mfCntNonRouted) {
							moPop3Downloads.MNotRoutedCountAdd();
						}
						if (moSpamCheckEC.PIsSpam || moSpamCheckEC.PRejectedAsSpamByExchange) {
							moPop3Downloads.MSpamCountAdd();
						}
						if (moVCheckEC.PIsInfected) {
							moPop3Downloads.MVCheckCountAdd();
							strVCheckMsg = Res.POP3_VCheck;
						} else if (moSpamCheckEC.PIsSpam || moSpamCheckEC.PRejectedAsSpamByExchange) {
							strVCheckMsg = Res.POP3_SpamCheck;
						} else {
							strVCheckMsg = string.Empty;
						}
						strDebugPos = "3";
						LogInbound(moPop3Account.PstrKey, mstrFrom4Log, mstrTo4Log, mstrCc4Log, mstrNewToHdrForLog, strVCheckMsg + mstrCleanSubject, mintCurrrentMsgSize, mstrCurrentOrigIP);
					}
					strDebugPos = "4";
					// Commits the shared duplicate filter for this task number now that the item
					// was handed over.
					moPop3Downloads.PDejaVu.MCommit(moPop3DownloadParms.PTaskNumber);
					strDebugPos = "5";
					// Example: after a failed delete set mfEmergencyCommit, a later accepted item
					// with mfDontDelete false is flagged DATE_DeleteImm, logged as deleted next
					// time and kept.
					if (mfEmergencyCommit && !mfDontDelete) {
            if (mintMsgEnCours > 0) {
              FlagForImmDeletion(true);
            }
            mfDontDelete = true;
          }
					if (mfDontDelete) {
						if (mintMsgEnCours > 0) {
              string strLeaving = moPmgConfig.POptions.PfDebug ? " " + Res.GEN_Debug + mstrCurrentMsgUID : string.Empty;
              Ipc.PmgServiceMessage.MessageStyle enmMessStyle = moPmgConfig.POptions.PfDebug
                ? Ipc.PmgServiceMessage.MessageStyle.Debug : Ipc.PmgServiceMessage.MessageStyle.Normal;
              WriteLog(string.Format(Res.POP3_LeftOnServer, mintMsgEnCours, strLeaving), false, enmMessStyle);
						}
						strDebugPos = "6";
            if (mfWriteToNewSection) {
              UpdateMsgIdNewSection(mstrCurrentMsgUID, mdatCurrentMsgFirstSeen, mfMsgTooBig, mintCurrrentMsgSize);
            }
            strDebugPos = "7";
            // With the connection gone the account is closed out; otherwise the loop goes on.
            if (mfEmergencyCommit && !mfConnectedToPop3) {
              AbortCurrentAccount(true, false, false);
            } else {
              fNext = true;
            }
					} else {
						strDebugPos = "8";
            if (mintMsgEnCours > 0) {
              FlagForImmDeletion(false);
            }
						strDebugPos = "9";
						POP3_DeleteMessage();
					}
				} else {
					string strResumeInfo;
					if (fWasOverSMTP) {
						strResumeInfo = string.Format(Res.POP3_RejectedByInternalMailSrvErr, mintMsgEnCours);
					} else {
						strResumeInfo = string.Format("Error when downloading headers or item {0}. Left on POP3 server. Will be retried in next download session.", mintMsgEnCours);
					}
					WriteLog(strResumeInfo, false, Ipc.PmgServiceMessage.MessageStyle.Warning);
          fNext = true;
				}
				if (fNext) {
					GotoNextItemQ();
				}
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(": SMTP_Done ({0} - {1}", strDebugPos, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				GotoNextItemQ();
			}
		}	//	SMTP_Done
		/// <summary>
		/// Applies the content-checking rules, first on headers only and again on the full message;
		/// after a hit in the first call the second only adds the pass-through header. A
		/// pass-through rule lets the message go on. An intercepting rule sorts its targets into
		/// plain, full and notify lists, builds those messages and an optional bounce, and sends
		/// them. Returns true when messages were handed to SMTP or SMTP_Done already ran; false
		/// with fDontDownload set to skip the message; false otherwise to continue.
		/// </summary>
		bool ContentCheckIntercept(bool fOnlyHeaders, ref bool fDontDownload) {
			if (fDontDownload) {
				return false;
			}
			try {
				if (mfContentCheckHit) {
					if (!string.IsNullOrEmpty(mstrActiveRule)) {
						moPop3Rbx.M_IncAddHeader("X-Pmg-ContentCheck-Pass-Through-Rule", mstrActiveRule);
					}
					return false;
				}
				string strReason; TalneFen.CRule oActiveRule;
				bool fHit = moPmgConfig.PRules.M_ContentCheck(fOnlyHeaders, mstrCleanSubject,
          moPop3Rbx, moPop3Account, out oActiveRule, out strReason);
				if (!fHit) {
					return false;
				}
				mfContentCheckHit = true;
				if (oActiveRule.PFunction == TalneFen.CRule.RuleFunction.PassThrough) {
					WriteLog(string.Format(Res.POP3_ByRulePassThrough, oActiveRule.PstrDisplayname), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					if (fOnlyHeaders) {
						mstrActiveRule = oActiveRule.PstrDisplayname;
					} else {
						moPop3Rbx.M_IncAddHeader("X-Pmg-ContentCheck-Pass-Through-Rule", oActiveRule.PstrDisplayname);
					}
					return false;
				}
				WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, "*** " + string.Format(Res.POP3_ByRuleIntercept, oActiveRule.PstrDisplayname), false, Ipc.PmgServiceMessage.MessageStyle.Warning);
				// The rule's own flag decides whether the full download is skipped.
				fDontDownload = oActiveRule.PfDontDownload;
				moPop3Rbx.M_MsgClear();
				int iMsg = -1;
				if (oActiveRule.PfSetErrorFlag) {
					moPop3Downloads.PContentCheckPositive = true;
				}
        // marrUnique spans all three lists, so an address lands in the first category it qualifies
        // for, in the order plain, full, notify. Example: recipients forwarded as plain and Dest1
        // equal to one of them with full: that address gets only the plain copy.
        List<string> marrPlain = new List<string>();
        List<string> marrFull = new List<string>();
        List<string> marrNotify = new List<string>();
        List<string> marrUnique = new List<string>();
        if (!oActiveRule.PfDontDownload) {
          if (oActiveRule.PfForwardToRecips && oActiveRule.PWhatToSendRecips == TalneFen.CRule.WhatToSend.Plain) {
						AddToArray(marrRouteTo, ref marrPlain, ref marrUnique);
					}
					if (oActiveRule.PDest1 != null && oActiveRule.PWhatToSendDest1 == TalneFen.CRule.WhatToSend.Plain) {
						AddToArray(oActiveRule.PDest1.PSmtpAddress, ref marrPlain, ref marrUnique);
					}
					if (oActiveRule.PDest2 != null && oActiveRule.PWhatToSendDest2 == TalneFen.CRule.WhatToSend.Plain) {
						AddToArray(oActiveRule.PDest2.PSmtpAddress, ref marrPlain, ref marrUnique);
          }

					if (oActiveRule.PfForwardToRecips && oActiveRule.PWhatToSendRecips == TalneFen.CRule.WhatToSend.Full) {
						AddToArray(marrRouteTo, ref marrFull, ref marrUnique);
					}
					if (oActiveRule.PDest1 != null && oActiveRule.PWhatToSendDest1 == TalneFen.CRule.WhatToSend.Full) {
						AddToArray(oActiveRule.PDest1.PSmtpAddress, ref marrFull, ref marrUnique);
					}
					if (oActiveRule.PDest2 != null && oActiveRule.PWhatToSendDest2 == TalneFen.CRule.WhatToSend.Full) {
						AddToArray(oActiveRule.PDest2.PSmtpAddress, ref marrFull, ref marrUnique);
          }

          if (oActiveRule.PfForwardToRecips && oActiveRule.PWhatToSendRecips == TalneFen.CRule.WhatToSend.Notify) {
						AddToArray(marrRouteTo, ref marrNotify, ref marrUnique);
					}
					if (oActiveRule.PDest1 != null && oActiveRule.PWhatToSendDest1 == TalneFen.CRule.WhatToSend.Notify) {
						AddToArray(oActiveRule.PDest1.PSmtpAddress, ref marrNotify, ref marrUnique);
					}
					if (oActiveRule.PDest2 != null && oActiveRule.PWhatToSendDest2 == TalneFen.CRule.WhatToSend.Notify) {
						AddToArray(oActiveRule.PDest2.PSmtpAddress, ref marrNotify, ref marrUnique);
					}
				}
				// Kept so the log can show the original routing if the rule turns out to have no
				// action.
				string strNewToHdrForLogBackup = mstrNewToHdrForLog;
        mstrNewToHdrForLog = ArrFusionToStr("Intercept", marrPlain, marrFull, marrNotify, ", ");
        if (marrPlain != null && marrPlain.Count > 0) {
          WriteLog(string.Format(Res.POP3_RuleFwdPlainMsg, string.Join(", ", marrPlain.ToArray())), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
  				iMsg = SMTP_PrepNormal(string.Join(",", marrPlain.ToArray()), false);
	  			if (iMsg >= 0) {
		  			ContentCheckAddHeaders(iMsg, oActiveRule.PstrDisplayname, marrPlain, marrFull, marrNotify);
		  		}
        }
        if (marrFull != null && marrFull.Count > 0) {
          WriteLog(string.Format(Res.POP3_RuleFwdNotifAndMsg, string.Join(", ", marrFull.ToArray())), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
  				iMsg = ContentCheckMakeNotification(string.Join(",", marrFull.ToArray()), strReason, false);
	  			if (iMsg >= 0) {
		  			ContentCheckAddHeaders(iMsg, oActiveRule.PstrDisplayname, marrPlain, marrFull, marrNotify);
		  		}
        }
        if (marrNotify != null && marrNotify.Count > 0) {
          WriteLog(string.Format(Res.POP3_RuleFwdNotif, string.Join(", ", marrNotify.ToArray())), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					iMsg = ContentCheckMakeNotification(string.Join(",", marrNotify.ToArray()), strReason, true);
					if (iMsg >= 0) {
            ContentCheckAddHeaders(iMsg, oActiveRule.PstrDisplayname, marrPlain, marrFull, marrNotify);
					}
				}
				// The bounce joins the same collection and, when outgoing mail is handled, the
				// outgoing queue.
				if (oActiveRule.PfSendBounceMsg) {
					WriteLog(Res.POP3_RuleNotifToSender, false, Ipc.PmgServiceMessage.MessageStyle.Normal);
					iMsg = ContentCheckMakeBounce(oActiveRule, strReason);
					if (iMsg >= 0) {
            if (moPmgConfig.POutgoing.P_TakeCareOf || moPmgConfig.POutgoing.PAllowSendingOnly) {
              moPop3Downloads.M_PutMsgIntoQoutQ("Bounce message", moPop3Rbx, iMsg);
            }
          }
				}
				// A failed send still closes the item through SMTP_Done, which queues the next
				// item, so true is returned in both cases.
				if (moPop3Rbx.PMsgsCount > 0) {
					TalneFen.CInternalMailServer oSmtpServer = moPmgConfig.PInternalMailServer;
					string strErrMsg = string.Empty;
					bool fTakesCare = moPop3Rbx.M_SendMsgColl(oSmtpServer.P_strSendIncomingTo, oSmtpServer.P_intSendIncomingToPort,
						oSmtpServer.P_enumUseSSL, oSmtpServer.P_strSmtpLogin, oSmtpServer.P_strSmtpPwd, oSmtpServer.P_enumSmtpAuth, 60, ref strErrMsg);
					if (fTakesCare) {
						mfSmtpTakesCare = true;
					} else {
						WriteLog(Res.GEN_Error + string.Format("- ContentCheckIntercept, Send msgs to server, server response: {0}", strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
						SMTP_Done();
					}
					return true;
				} else {
          // Nothing was queued. A rule with some action skips the message; a rule without any
          // action is reported as incomplete, yet the message is still skipped.
          if (oActiveRule.PAtLeastOneAction) {
            fDontDownload = true;
          } else {
            WriteLog(Res.GEN_Error + " - incomplete Content-checking Rule detected. Please check configuration. The content-checking rule has been ignored.", false, Ipc.PmgServiceMessage.MessageStyle.Error);
            moPop3Downloads.PPop3ErrorOccurred = true;
            fDontDownload = true;
            // Restore original mstrNewToHdrForLog so it will logged correctly:
            mstrNewToHdrForLog = strNewToHdrForLogBackup;
          }
        }
        return false;
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(Res.GEN_UnexpectedErr, "ContentCheckIntercept", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				moPop3Downloads.PGenErrorOccurred = true;
				return false;
			}
		}	// ContentCheckIntercept
		/// <summary>
		/// Marks an intercept message with the rule name, non-printing characters replaced by '?'
		/// and cut to 60 characters, and with the recipients of each category.
		/// </summary>
		void ContentCheckAddHeaders(int iMsg, string strRule, List<string> arrRecipsPlainMsg, List<string> arrRecipsFullMsg, List<string> arrRecipsNotify) {
			if (!string.IsNullOrEmpty(strRule)) {
        moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-ContentCheck-Rule", Util.ReplaceNonPrinting(strRule, "?").Substring(0, Math.Min(strRule.Length, 60)), false);
			}
			if (arrRecipsPlainMsg != null && arrRecipsPlainMsg.Count > 0) {
				moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-ContentCheck-Plain-Msg-To", string.Join(", ", arrRecipsPlainMsg.ToArray()), false);
			}
			if (arrRecipsFullMsg != null && arrRecipsFullMsg.Count > 0) {
				moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-ContentCheck-Full-Msg-To", string.Join(", ", arrRecipsFullMsg.ToArray()), false);
			}
			if (arrRecipsNotify != null && arrRecipsNotify.Count > 0) {
				moPop3Rbx.M_MsgAddHeader(iMsg, "X-Pmg-ContentCheck-Notify", string.Join(", ", arrRecipsNotify.ToArray()), false);
			}
		}	//	ContentCheckAddHeaders
		/// <summary>
		/// Builds the intercept notice from the Intercepted template with an empty envelope sender.
		/// Without fNotifyOnly the original is attached only when the full message was downloaded;
		/// after a header-only download only the headers appear in the text. '&lt;script&gt;' in
		/// the reason becomes '(script)' before it enters the text.
		/// </summary>
		int ContentCheckMakeNotification(string strSendto, string strReason, bool fNotifyOnly) {
			try {
				int iMsg = moPop3Rbx.M_MsgAdd("<>", strSendto);
				TalneFen.CTemplate oTempl = new TalneFen.CTemplate(moPmgConfig.PConfig, TalneFen.CTemplate.TemplateType.Intercepted);
				string strText = oTempl.PText;
				TemplateCheckError(oTempl);
				strText = Util.ReplaceCaseInsensitive(strText, "%Pop3Server%", moPop3Rbx.PPop3Host);
				strText = Util.ReplaceCaseInsensitive(strText, "%Pop3UserName%", moPop3Rbx.PPop3User);
				strReason = Util.ReplaceCaseInsensitive(strReason, "<script>", "(script)");
				strText = Util.ReplaceCaseInsensitive(strText, "%ErrorMessage%", strReason);
				strText = Util.ReplaceCaseInsensitive(strText, "%MessageHeaders%", moPop3Rbx.get_PIncMsgHeaderText(mfHdrDownload));
				moPop3Rbx.M_MsgSetFrom(iMsg, moPmgConfig.POptions.PLogging.PLogMsgFromAddr);
				string strSubject = mstrCleanSubject;
				moPop3Rbx.M_MsgSetSubject(iMsg, oTempl.PSubjectPrefix + strSubject);
				moPop3Rbx.M_MsgTransferAddrHdrs(iMsg, mfHdrDownload);
				moVCheckEC.AddVcheckHeader(iMsg);
				moPop3Rbx.M_MsgSetBody(iMsg, strText);
				if (!fNotifyOnly) {
					if (!mfHdrDownload) {
						moPop3Rbx.M_MsgAddOrigMsgAsAttachment(iMsg);
					}
				}
				return iMsg;
			} catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(Res.GEN_UnexpectedErr, "ContentCheckMakeNotification", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				return -1;
			}
		}	// ContentCheckMakeNotification
		/// <summary>
		/// Uses the rule's own bounce text and subject prefix, filling subject, reason and original
		/// headers.
		/// </summary>
		int ContentCheckMakeBounce(TalneFen.CRule oActiveRule, string strReason) {
			try {
				string strText = oActiveRule.PstrBounceMsg;
				strText = Util.ReplaceCaseInsensitive(strText, "%MsgSubject%", mstrCleanSubject);
				strText = Util.ReplaceCaseInsensitive(strText, "%ErrorMessage%", strReason);
				strText = Util.ReplaceCaseInsensitive(strText, "%MessageHeaders%", moPop3Rbx.get_PIncMsgHeaderText(mfHdrDownload));
				string strSubject = oActiveRule.PstrBounceMsgSubjectPrefix;
				strSubject = Util.ReplaceCaseInsensitive(strSubject, "%MsgSubject%", mstrCleanSubject);
				bool fNullReturnPath;
				return MakeBounceMsg(strSubject, strText, out fNullReturnPath);
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(Res.GEN_UnexpectedErr, "ContentCheckMakeBounce", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				return -1;
			}
		}	// ContentCheckMakeBounce
		/// <summary>
		/// Adds a bounce addressed to the original sender. An invalid sender gives -1, with
		/// fNullReturnPath from ValidSmtpAddr telling an empty return path, which is not logged,
		/// from an unusable one. An exception also returns -1 with fNullReturnPath true. The
		/// envelope sender comes from M_MailFrom4Notification for the configured bounce sender,
		/// which is also the From header.
		/// </summary>
		int MakeBounceMsg(string strSubject, string strText, out bool fNullReturnPath) {
			try {
				int iMsg = -1;
				string strSender = TalneFen.CRoutingLogic.BounceMsgGetDestination(moPop3Rbx, mfHdrDownload);
				if (!Mime.ValidSmtpAddr(strSender, out fNullReturnPath)) {
					if (!fNullReturnPath) {
						WriteLog(Res.GEN_Error + string.Format("- Preparation of bounce message failed: {0}", string.IsNullOrEmpty(strSender) ? "Couldn't get sender's address" :
							string.Format("Sender's address is not a valid SMTP address ({0})", strSender))
							, false, Ipc.PmgServiceMessage.MessageStyle.Error);
					}
					return -1;
				}
				iMsg = moPop3Rbx.M_MsgAdd(moPmgConfig.POutgoing.M_MailFrom4Notification(moPmgConfig.PPop3Accounts.PstrBounceMsgSender), strSender);
				moPop3Rbx.M_MsgSetFrom(iMsg, moPmgConfig.PPop3Accounts.PstrBounceMsgSender);
				moPop3Rbx.M_MsgSetTo(iMsg, strSender);
				moPop3Rbx.M_MsgSetSubject(iMsg, strSubject);
				moPop3Rbx.M_MsgSetBody(iMsg, strText);
				return iMsg;
			}	catch (Exception ex) {
				WriteLog(Res.GEN_Error + string.Format(Res.GEN_UnexpectedErr, "MakeBounceMsg", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				fNullReturnPath = true;
				return -1;
			}
		}	// MakeBounceMsg
        /// <summary>
        /// Adds every address of arrToAdd through the single-address overload.
        /// </summary>
        void AddToArray(List<string> arrToAdd, ref List<string> arrAddToThis, ref List<string> lstUnique) {
			foreach (string strToAdd in arrToAdd) {
                AddToArray(strToAdd, ref arrAddToThis, ref lstUnique);
			}
		}	// AddToArray
        /// <summary>
        /// Adds strToAdd to arrAddToThis only when AddToListIfNotInIt newly put it into lstUnique,
        /// creating the target list on first use.
        /// </summary>
        void AddToArray(string strToAdd, ref List<string> arrAddToThis, ref List<string> lstUnique) {
			bool fAdded;
            lstUnique = Util.AddToListIfNotInIt(lstUnique, strToAdd, out fAdded);
			if (fAdded) {
				if (arrAddToThis == null) {
					arrAddToThis = new List<string>();
				}
				arrAddToThis.Add(strToAdd);
			}
		}	// AddToArray
		/// <summary>
		/// Builds the routing summary used for logs and headers. Example: prefix 'Intercept', plain
		/// [a], notify [b, c], delimiter ', ' gives 'Intercept-PlainMsg: a, Intercept-Notify: b,
		/// c'. All lists empty or null give an empty string.
		/// </summary>
		string ArrFusionToStr(string strPrefix, List<string> arrPlain, List<string> arrFull, List<string> arrNotify, string strDelim) {
			List<string> arrRet = new List<string>();
			if (arrPlain != null && arrPlain.Count > 0) {
				arrRet.Add(strPrefix + "-PlainMsg: " + string.Join(strDelim, arrPlain.ToArray()));
			}
			if (arrFull != null && arrFull.Count > 0) {
				arrRet.Add(strPrefix + "-FullMsg: " + string.Join(strDelim, arrFull.ToArray()));
			}
			if (arrNotify != null && arrNotify.Count > 0) {
				arrRet.Add(strPrefix + "-Notify: " + string.Join(strDelim, arrNotify.ToArray()));
			}
			if (arrRet != null) {
				return string.Join(strDelim, arrRet.ToArray());
			}
			return string.Empty;
		}	// ArrFusionToStr
		/// <summary>
		/// Received header value naming the POP3 host and user, this machine's FQDN, a fixed
		/// product label with version and short license key, and the current RFC 822 date.
		/// </summary>
		string ConstructReceivedHeader() {
			return string.Format("from {0}/{1} by {2} with POP3 protocol ({3} {4}{5}); {6}",
				moPop3Rbx.PPop3Host, moPop3Rbx.PPop3User, Mime.GetFQDN(), "BELBEDOR MailGate", Util.ConstructAppVersionNumber()
				, moPmgConfig.PLicensePmg.P_ShortLicKey, Mime.DateRFC822(DateTime.Now));
		}	// ConstructReceivedHeader
		/// <summary>
		/// Logs a template read error with the template's language-neutral file name; the caller
		/// goes on with whatever text the template holds.
		/// </summary>
		void TemplateCheckError(TalneFen.CTemplate oTempl) {
        if (!string.IsNullOrEmpty(oTempl.PErrorMsg)) {
          WriteLog(Res.GEN_Error + string.Format("reading text for notification template: {0} ({1})."
            , oTempl.PFileName(TalneFen.CConfig.LangID.None), oTempl.PErrorMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
				}
			}	// TemplateCheckError
		/// <summary>
		/// Deletes files in the folder last written more than intDelAfterHours ago. Example: with
		/// 24, a file written 30 hours ago is deleted and one written 20 hours ago stays. Errors
		/// for one file or for the whole folder are ignored.
		/// </summary>
		void CleanFolder(string strSubfolder, int intDelAfterHours) {
			try {
				string[] strFiles = Directory.GetFiles(strSubfolder);
				foreach (string strCur in strFiles) {
					try {
						DateTime dat = File.GetLastWriteTime(strCur);
						double lngDiffHours = (DateTime.Now - dat).TotalHours;
						if (lngDiffHours > intDelAfterHours) {
							File.Delete(strCur);
						}
					} catch (Exception) {
					}
				}
			} catch (Exception) {
			}
		}	// CleanFolder
		/// <summary>
		/// Every log line first writes a pending not-downloaded summary, so the summary appears
		/// before the line that follows it. NotDownloadMsgCommit clears its state before its own
		/// WriteLog call, which stops this from recursing. Until a task number is set, lines go out
		/// as sender 0 with MsgType.None. Logging errors are swallowed.
		/// </summary>
		void WriteLog(Ipc.PmgServiceMessage.MsgType messType, string strMsg, bool fAddToPrev, Ipc.PmgServiceMessage.MessageStyle messStyle) {
			try {
				
				if (mNotDownloadedMsgLog != null) {
          mNotDownloadedMsgLog.NotDownloadMsgCommit(this, false);
				}
				int intSender;
				if (moPop3DownloadParms.PTaskNumber < 0) {
					intSender = 0;
					messType = Ipc.PmgServiceMessage.MsgType.None;
				} else {
					intSender = moPop3DownloadParms.PTaskNumber;
				}

				if (EWriteLog != null) {
					EWriteLog(this, messType, intSender, strMsg, fAddToPrev, messStyle);
				}
			} catch (Exception) {
			}
		}	// WriteLog
		void WriteLog(string strMsg, bool fAddToPrev, Ipc.PmgServiceMessage.MessageStyle messStyle) {
			WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, strMsg, fAddToPrev, messStyle);
		}	// WriteLog
		void WriteStatus(string strMsg) {
			if (EWriteStatus != null) {
				EWriteStatus(this, strMsg);
			}
		}	// WriteStatus
		/// <summary>
		/// Forwards a delivery record to the owner's inbound log with this task's number.
		/// </summary>
		void LogInbound(string strPop3Account, string strFrom, string strToOrig, string strCcOrig, string strFwdTo, string strSubject, int intSize, string strOrigIP) {
			moPop3Downloads.MLogInbound(moPop3DownloadParms.PTaskNumber, strPop3Account, strFrom, strToOrig, strCcOrig, strFwdTo, strSubject, intSize, strOrigIP);
		}	// LogInbound
		/// <summary>
		/// Captured on the thread that builds the object; every handler applies it to the thread it
		/// runs on.
		/// </summary>
		private CultureInfo mcurrCult = System.Threading.Thread.CurrentThread.CurrentUICulture;
    /// <summary>
    /// Groups consecutive already-downloaded messages into one log line. MNotDownloadMsg extends
    /// the open group when the new message matches it and otherwise writes the old group and opens
    /// a new one; NotDownloadMsgCommit writes the open group and is also triggered by any other log
    /// line through WriteLog. PFirstMsgID of -1 means no group is open.
    /// </summary>
    private class CNotDownloadMsgLog  {
      private const int NO_MSG = -1;
      public CNotDownloadMsgLog() {
        PFirstMsgID = NO_MSG;
        PdatSvCurrentMsgFirstSeen = DateTime.MinValue;
      } // Constructor of CNotDownloadMsgLog
      int PFirstMsgID { get; set; }
      int PLastMsgID { get; set; }
      bool PSvHdrDownload { get; set; }
      bool PSvMsgTooBig { get; set; }
      bool PSvAlreadyDownloaded { get; set; }
      int PSvWillBeDeletedInDays { get; set; }
      DateTime PdatSvCurrentMsgFirstSeen { get; set; }
      bool mfZulangHer;
      /// <summary>
      /// Only already-downloaded messages with a known first-seen date take part. A message joins
      /// the group when the flags match and either it was first seen more than 10 days ago, or its
      /// days until deletion match and an age rule exists or it was first seen on the same day.
      /// Example: messages 3, 4 and 5, all first seen 12 days ago, form one group written with 'or
      /// before'. mfZulangHer remembers whether the last message was over 10 days old, which
      /// chooses that wording.
      /// </summary>
      public void MNotDownloadMsg(CPop3Download oPop3Download, bool fMsgTooBig, bool fHdrDownload, bool fAlreadyDownloaded) {
        if (!fAlreadyDownloaded) {
          return;
        }
        if (oPop3Download.mdatCurrentMsgFirstSeen == null) {
          return;
        }
        int intCurMsgFirstSeenDays = Convert.ToInt32((DateTime.Now - (DateTime)oPop3Download.mdatCurrentMsgFirstSeen).TotalDays);
        if (PFirstMsgID != NO_MSG && fMsgTooBig == PSvMsgTooBig && fHdrDownload == PSvHdrDownload
           && fAlreadyDownloaded == PSvAlreadyDownloaded
           && (intCurMsgFirstSeenDays > 10 || (oPop3Download.mintWillBeDeletedInDays == PSvWillBeDeletedInDays
           && ((oPop3Download.moPop3Account.PintDaysBeforeDeleteMsg > 0) || ((DateTime)oPop3Download.mdatCurrentMsgFirstSeen).Date == PdatSvCurrentMsgFirstSeen.Date)))) {
          PLastMsgID = oPop3Download.mintMsgEnCours;
        } else {
          if (PFirstMsgID != NO_MSG) {
            NotDownloadMsgCommit(oPop3Download, mfZulangHer);
          }
          PFirstMsgID = oPop3Download.mintMsgEnCours;
          PLastMsgID = NO_MSG;
          PSvMsgTooBig = fMsgTooBig;
          PSvHdrDownload = fHdrDownload;
          PSvAlreadyDownloaded = fAlreadyDownloaded;
          PSvWillBeDeletedInDays = oPop3Download.mintWillBeDeletedInDays;
          PdatSvCurrentMsgFirstSeen = (DateTime)oPop3Download.mdatCurrentMsgFirstSeen;
        }
        mfZulangHer = intCurMsgFirstSeenDays > 10;
      } // MNotDownloadMsg
      /// <summary>
      /// Writes the open group as one line and closes it. Oversized groups get a fixed text; others
      /// name one item or a first-last range out of the server count, and whether headers or whole
      /// messages were fetched. For already-downloaded groups it adds the first-seen date, 'or
      /// before' when fAndBefore, and the days until deletion or 'soon'. Example: items 3 to 5 of
      /// 20 with 4 days left give one line for 3-5/20 with the 4-day note.
      /// </summary>
      public void NotDownloadMsgCommit(CPop3Download oPop3Download, bool fAndBefore) {
        if (PFirstMsgID == NO_MSG) {
          return;
        }
        string strMsg;
        if (PSvMsgTooBig) {
          strMsg = Res.POP3_NotDwn_TooBigNotificationNotSent;
        } else {
          int intMsgCnt = oPop3Download.moPop3Rbx.PPop3MsgCount;
          if (PLastMsgID == NO_MSG) {
            strMsg = string.Format(Res.POP3_NotDwn_Item, PFirstMsgID, intMsgCnt);
          } else {
            strMsg = string.Format(Res.POP3_NotDwn_Items, PFirstMsgID, PLastMsgID, intMsgCnt);
          }
          strMsg += " ";
          if (PSvHdrDownload) {
            strMsg += Res.POP3_NotDwn_Downloaded;
          } else {
            strMsg += Res.POP3_NotDwn_Forwarded;
          }
        }
        string strMsg2;
        if (PSvAlreadyDownloaded) {
          // A group first seen as DATE_DeleteImm gets the 'already done' text instead of a date.
          if (PdatSvCurrentMsgFirstSeen == CIncMsgID.DATE_DeleteImm) {
            strMsg2 = " " + Res.POP3_NotDwn_AlreadyDone;
          } else {
            // The first-seen date of the message being handled now takes precedence; the saved one
            // is used only when it is null.
            strMsg2 = " " + string.Format(Res.POP3_NotDwn_DoneOn, ((DateTime?)oPop3Download.mdatCurrentMsgFirstSeen ?? PdatSvCurrentMsgFirstSeen));
          }
          if (fAndBefore) {
            strMsg2 += " " + Res.POP3_NotDwn_OrBefore;
          }
          if (!PSvMsgTooBig) {
            // With fAndBefore the current message's days are shown, followed by 'or earlier';
            // otherwise the group's saved days. A negative current value hides the days.
            int intDelInDays = (oPop3Download.mintWillBeDeletedInDays >= 0) ? (fAndBefore ? oPop3Download.mintWillBeDeletedInDays : PSvWillBeDeletedInDays) : -1;
            if (intDelInDays > 0) {
              strMsg2 += string.Format(Res.POP3_NotDwn_WillBeDeleted, intDelInDays, intDelInDays > 1 ? Res.GEN_Days : Res.GEN_Day);
              if (fAndBefore) {
                strMsg2 += " " + Res.POP3_NotDwn_OrEarlier;
              }
            } else if (PSvWillBeDeletedInDays == 0) {
              strMsg2 += Res.POP3_NotDwn_WillBeDeletedSoon;
            }
          }
          strMsg2 += ").";
        } else {
          strMsg2 = ".";
        }
        // Cleared before logging, as WriteLog calls back into this method.
        PFirstMsgID = NO_MSG;
        oPop3Download.WriteLog(strMsg + strMsg2, false, Ipc.PmgServiceMessage.MessageStyle.Normal);
      } // NotDownloadMsgCommit
    }	//	Class CNotDownloadMsgLog
    private Dictionary<string, CIncMsgID> mMsgIDsNewSection;
    private CNotDownloadMsgLog mNotDownloadedMsgLog;
    /// <summary>
    /// mfEmergencyCommit stops deletions for the rest of the session, mfConnectedToPop3 tracks the
    /// logged-in state, mfCommitDownloads makes the next connection reuse the same account, and
    /// mfErrorReconnect asks for that after a protocol violation.
    /// </summary>
    bool mfDeleteOldMsgIDs,
      mfEmergencyCommit,
      mfConnectedToPop3,
      mfCommitDownloads,
      mfErrorReconnect;
    /// <summary>
    /// Oversized messages of the current account, added to the owner's totals in Pop3AccountNext.
    /// </summary>
    int mintMsgTooBigCnt;
    /// <summary>
    /// Days until the current message is due for deletion; -1 without an age rule, 0 when due.
    /// </summary>
    int mintWillBeDeletedInDays;
    /// <summary>
    /// mfNotifyAlreadyDownloaded gates repeated log lines during a commit reconnect;
    /// mfWriteToNewSection stops normal ID recording once a message is flagged for deletion or its
    /// handling failed.
    /// </summary>
    bool
      mfNotifyAlreadyDownloaded,
      mfNeverDeleteOldMsgIDs,
      mfFinishTaskNow,
      mfAtLeastOneMsgDeleted,
      mfAlreadyDownloaded,
      mfWriteToNewSection;
    /// <summary>
    /// UID from UIDL, or the Message-ID when the server lacks UIDL; empty until known.
    /// </summary>
    string mstrCurrentMsgUID;
    /// <summary>
    /// Null when the message was not recorded in an earlier session.
    /// </summary>
    DateTime? mdatCurrentMsgFirstSeen;
		/// <summary>
		/// Delivery targets and bounce addresses; set by CalcExchDestination and changeable by the
		/// spam check.
		/// </summary>
		List<string> marrRouteTo, marrUnknownInDomain, marrLeftCompany;
    string mstrRStratTo;
    bool mfHdrDownload;
    string mstrCleanSubject;
    /// <summary>
    /// mintMsgEnCours is the 1-based index of the message being handled; mintCurrrentMsgSize its
    /// size in bytes as listed by the server.
    /// </summary>
    int mintMsgEnCours,
      mintCurrrentMsgSize;
    /// <summary>
    /// mtmpFName points at the file holding the current message; the spam check may switch it to
    /// its own output file.
    /// </summary>
    string mstrSave2File, mstrPrefixUnroutableEtc, mstrNewToHdrForLog, mtmpFName, mtmpFNameOrigLabel;
    bool mfTried2GetSendersIP;
    string mstrCurrentOrigIP;
    /// <summary>
    /// mfDontDelete keeps the message on the server; mfDejaVu marks a duplicate-filter match;
    /// mfContentCheckHit stops a second rule run on the full message.
    /// </summary>
    bool mfCntNonRouted,
      mfDontDelete,
      mfDejaVu,
      mfDejaVuTooBig,
      mfMsgSavedToFolder,
      mfContentCheckHit;
    string mstrActiveRule;    // Used for reporting pass-through rule in full header notification;
    bool mfMsgAccepted;
		string mstrFrom4Log, mstrTo4Log, mstrCc4Log;
		/// <summary>
		/// mfSmtpTakesCare: an SMTP hand-off is running and its completion continues the chain.
		/// </summary>
		bool mfSmtpTakesCare, mfNoDisconnectMessage, mfDisconnectionInProgress;
		/// <summary>
		/// UIDs that caused protocol violations; kept across commit reconnects.
		/// </summary>
		List<string> mvtBadMsgIDs;
		Pop3 moPop3Account;
		CVCheckEC moVCheckEC;
		CSpamCheckEC moSpamCheckEC;
		CPop3AccountTemp moPop3AccountTemp;
		/// <summary>
		/// Largest byte count reported by progress events for the current message.
		/// </summary>
		int mintAlreadyDownloaded;
    /// <summary>
    /// Which limit made the current message oversized.
    /// </summary>
    enum SizeLimit { NoneApplies, ByPop3Property, BySmtpServerLimit };
    SizeLimit mSizeLimitApplied;
    bool mfMsgTooBig;
    /// <summary>
    /// Per-message virus-check state: whether checking applies, the result of M_DoVCheck, the
    /// header text for delivery copies and the file the checker left. Created anew for each message
    /// by GTNext_PerMsgParms.
    /// </summary>
    class CVCheckEC {
      public CVCheckEC(CPop3Download oPop3Download) {
        moPop3Download = oPop3Download;
        moPop3Downloads = moPop3Download.moPop3Downloads;
        moPmgConfig = oPop3Download.moPmgConfig;
      } // Constructor of CVCheck
      const string MSGHEADER_PMG_VCHECK = "X-Pmg-Virus-Check";
      public bool PIsInfected {
        get { return mfIsVInfected;}
      } // Property PIsInfected
      public bool MShouldDoVCheck4Account(Pop3 oPop3Account) {
        return M_ShouldDoVCheck4Account(moPop3Downloads, moPmgConfig.PRules.PVirusCheck, oPop3Account);
      } // MShouldDoVCheck4Account
      /// <summary>
      /// Combines the owner's switch, the global mode and the account's optional flag. Owner switch
      /// off: no. Never: no. AccActiv: only when the account flag is true. Always: yes unless the
      /// account flag is false.
      /// </summary>
      public static bool M_ShouldDoVCheck4Account(CPop3Downloads oPop3Downloads, TalneFen.CVirusCheck oVCheck, Pop3 oPop3Account) {
        if (oPop3Downloads.PDoVcheck) {
          switch (oVCheck.PDoVCheck) {
            case TalneFen.CVirusCheck.DoIt.Never: return false;
            case TalneFen.CVirusCheck.DoIt.AccActiv: return (oPop3Account.PVcheck != null ? (bool)oPop3Account.PVcheck : false);
            case TalneFen.CVirusCheck.DoIt.Always:
              if (oPop3Account.PVcheck == null) {
                return true;
              } else {
                return (bool)oPop3Account.PVcheck;
              }
            default: return false;
          }
        } else {
          return false;
        }
      } // M_ShouldDoVCheck4Account
      /// <summary>
      /// Also excludes messages over the size limit in kB, using integer division of the byte size.
      /// Example: limit 1000; 1024999 bytes give 1000, checked; 1025024 bytes give 1001, excluded,
      /// and the reason goes into the header text.
      /// </summary>
      public bool M_ShouldDoVCheck4Msg(int intMsgSize, Pop3 oPop3Account, out string strReason) {
        bool fVCheck = MShouldDoVCheck4Account(oPop3Account);
        if (fVCheck) {
          TalneFen.CVirusCheck oVCheck = moPmgConfig.PRules.PVirusCheck;
          if (oVCheck.PintSizeLimit_kB > 0 && intMsgSize / 1024 > oVCheck.PintSizeLimit_kB) {
            fVCheck = false;
            string strSpaceInfo = string.Format(" (size= {0} kB > {1} kB=size limit).", (intMsgSize / 1024), oVCheck.PintSizeLimit_kB);
            strReason = "message above size limit" + strSpaceInfo;
            mstrVCheckHeader = "messages over size limit are excluded" + strSpaceInfo;
          } else {
            strReason = string.Empty;
          }
        } else {
          strReason = string.Empty;
        }
        return fVCheck;
      } // M_ShouldDoVCheck4Msg

      /// <summary>
      /// Runs the virus check when it applies. Returns true only when an infection notification was
      /// handed to SMTP, whose completion then continues the chain. When the checker blocked or
      /// took the file and no notice went out, fDontDownload is set and the message counted as a
      /// virus hit. A detection without blocking, or no detection, returns false and the message
      /// goes on.
      /// </summary>
      public bool VCheckMsgDeleted(ref bool fDontDownload) {
        string strReason;
        if (!M_ShouldDoVCheck4Msg(moPop3Download.mintCurrrentMsgSize, moPop3Download.moPop3Account, out strReason )) {
          if (!string.IsNullOrEmpty(strReason)) {
            moPop3Download.WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, Res.POP3_VCheck + strReason, false, Ipc.PmgServiceMessage.MessageStyle.Normal);
            mstrVCheckHeader = strReason;
          }
          return false;
        }
        // M_DoVCheck may change mtmpFName through ref, so the path before the check is kept and
        // handed to the notification.
        string strUncleanedFile = moPop3Download.mtmpFName;
        bool fAccessDenied = false, fFileSwallowed = false;
        // True means nothing was detected; on a detection fAccessDenied or fFileSwallowed tell
        // whether the checker blocked or took the file.
        if (moPmgConfig.PRules.PVirusCheck.M_DoVCheck(ref moPop3Download.mtmpFName, ref fFileSwallowed, ref fAccessDenied,
            ref mstrVcheckedFile, ref mstrVCheckHeader)) {
          M_DeleteVCheckedFile();
          mfIsVInfected = false;
          return false;
        } else {
          mfIsVInfected = true;
          moPop3Download.moPop3Downloads.PVcheckPositive = true;
          if (fAccessDenied || fFileSwallowed) {
            string strInfo = fAccessDenied ? Res.POP3_Vcheck_AccessDenied : Res.POP3_Vcheck_Swallowed;
            moPop3Download.WriteLog("*** " + Res.POP3_VCheck + string.Format(strInfo, mstrVcheckedFile, mstrVCheckHeader), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            // Allows deletion even when routing asked to keep the message.
            if (moPop3Download.moPop3Account.PVcheckAlwaysDelete) {
              moPop3Download.mfDontDelete = false;
            }
            bool fErr;
            if (VCheckSendNotificationMsg(strUncleanedFile, out fErr)) {
              return true;
            } else {
              if (fErr) {
                moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_VCheck + string.Format("sending notification for message interception by virus-scanning software ({0})", moPop3Download.mtmpFName), false, Ipc.PmgServiceMessage.MessageStyle.Error);
                moPop3Download.moPop3Downloads.PGenErrorOccurred = true;
                moPop3Download.moPop3Downloads.PPop3ErrorOccurred = true;
              }
              // No notice went out, so the message is not delivered but still counted.
              fDontDownload = true;
              moPop3Downloads.MMsgCountAdd(moPop3Download.mintCurrrentMsgSize);
              moPop3Downloads.MVCheckCountAdd();
              return false;
            }
          } else {
            moPop3Download.WriteLog("*** " + Res.POP3_VCheck + string.Format(Res.POP3_Vcheck_Cleaned, mstrVcheckedFile), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
            if (moPop3Download.moPop3Account.PVcheckAlwaysDelete) {
              moPop3Download.mfDontDelete = false;
            }
            return false;
          }
        }
      } // VCheckMsgDeleted
      /// <summary>
      /// Deletes the file the checker left; the path is cleared only after a successful delete, so
      /// a later call tries again.
      /// </summary>
      public void M_DeleteVCheckedFile() {
        if (!string.IsNullOrEmpty(mstrVcheckedFile)) {
          try {
            File.Delete(mstrVcheckedFile);
            mstrVcheckedFile = string.Empty;
          } catch (Exception) {
          }
        }
      } // M_DeleteVCheckedFile
      public void AddVcheckHeader(int iMsg) {
        if (!string.IsNullOrEmpty(mstrVCheckHeader)) {
          moPop3Download.moPop3Rbx.M_MsgAddHeader(iMsg, MSGHEADER_PMG_VCHECK, mstrVCheckHeader, false);
        }
      } // AddVcheckHeader
      /// <summary>
      /// Sends infection notices when configured: one without the message to the intended
      /// recipients if that option is on, and one with the original attached to the configured
      /// other recipient. Returns false with fErr false when neither is configured. The routing log
      /// text is replaced by a Virus-check summary.
      /// </summary>
      bool VCheckSendNotificationMsg(string strInfectedTempFile, out bool fErr) {
        fErr = false;
        if (!moPmgConfig.PRules.PVirusCheck.PfIntendedNotify && moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo == null) {
          return false;
        }
        try {
          TalneFen.CTemplate oTempl = new TalneFen.CTemplate(moPmgConfig.PConfig, TalneFen.CTemplate.TemplateType.VirusInfected);
          string strMsgText = oTempl.PText;
          moPop3Download.TemplateCheckError(oTempl);
          Rbx oPop3Rbx = moPop3Download.moPop3Rbx;
          List<string> marrAtts = TalneFen.CRule.GetListOfAttachments(oPop3Rbx);
          string strAttachments = string.Join(DELIM_AddrList, marrAtts.ToArray());
          if (marrAtts != null && marrAtts.Count > 0) {
            moPop3Download.WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, Res.POP3_VCheck + string.Format("Attachments: {0}", strAttachments), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
          }
          strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%Pop3Server%", oPop3Rbx.PPop3Host);
          strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%Pop3UserName%", oPop3Rbx.PPop3User);
          strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%MessageSize%", Util.ShowSize(moPop3Download.mintCurrrentMsgSize));
          strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%FileContainingMessage%", mstrVcheckedFile);
          strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%ListOfAttachments%", strAttachments);
          strMsgText = Util.ReplaceCaseInsensitive(strMsgText, "%MessageHeaders%", oPop3Rbx.get_PIncMsgHeaderText(moPop3Download.mfHdrDownload));
          string strSubjectPrefix = oTempl.PSubjectPrefix;
          if (moPop3Download.mfCntNonRouted) {
            strSubjectPrefix += string.Format("[{0}] ", moPop3Download.mstrPrefixUnroutableEtc);
          }
          // 1. "Other" recip as specified in Rules
          string strVNotifyOtherRecip = moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo == null ? string.Empty : moPmgConfig.PRules.PVirusCheck.PFwdInfectedTo.PSmtpAddress;
          // 2. Original recips, if "Notify recipients" is selected in Virus Scanning
          List<string> arrVIntendedTo = moPmgConfig.PRules.PVirusCheck.PfIntendedNotify ? moPop3Download.marrRouteTo : null;
          if (!string.IsNullOrEmpty(strVNotifyOtherRecip)) {
            // Full also adds the other address to the intended list, so it gets both notices; any
            // other choice removes it from that list, so it gets only the attached one.
            switch (moPmgConfig.PRules.PVirusCheck.PFwdInfectedWhat) {
              case TalneFen.CRule.WhatToSend.Full:
                Util.AddToListIfNotInIt(arrVIntendedTo, strVNotifyOtherRecip);
                break;
              case TalneFen.CRule.WhatToSend.Notify:
                Util.RemoveValueFromList(arrVIntendedTo, strVNotifyOtherRecip);
                break;
              default:
                Util.RemoveValueFromList(arrVIntendedTo, strVNotifyOtherRecip);
                break;
            }
          }
          // 3. Prepare message and send if any recips are left:
          oPop3Rbx.M_MsgClear();
          // 4. First, for original recips (if any)
          if (arrVIntendedTo != null && arrVIntendedTo.Count > 0 && VCheckPrepNotificationMsg(string.Empty, string.Join(",", arrVIntendedTo.ToArray()), strSubjectPrefix, strMsgText)) {
            moPop3Download.WriteLog(Res.POP3_VCheck + string.Format(Res.POP3_Vcheck_NotifyRecips, string.Join(DELIM_AddrList, arrVIntendedTo.ToArray())), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
          }
          // 5. Second, for other recip (if any)
          if (!string.IsNullOrEmpty(strVNotifyOtherRecip) && VCheckPrepNotificationMsg(strInfectedTempFile, strVNotifyOtherRecip, strSubjectPrefix, strMsgText)) {
            moPop3Download.WriteLog(Res.POP3_VCheck + string.Format(Res.POP3_Vcheck_NotifyOther, strVNotifyOtherRecip), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
          }
          moPop3Download.mstrNewToHdrForLog = moPop3Download.ArrFusionToStr("Virus-check", null, string.IsNullOrEmpty(strVNotifyOtherRecip)
              ? null : new List<string>() { strVNotifyOtherRecip }, arrVIntendedTo, DELIM_AddrList);
          // 6.
          TalneFen.CInternalMailServer oSmtpServer = moPmgConfig.PInternalMailServer;
          string strErrMsg = string.Empty;
          bool fSendOk = oPop3Rbx.M_SendMsgColl(oSmtpServer.P_strSendIncomingTo, oSmtpServer.P_intSendIncomingToPort,
            oSmtpServer.P_enumUseSSL, oSmtpServer.P_strSmtpLogin, oSmtpServer.P_strSmtpPwd, oSmtpServer.P_enumSmtpAuth, 60, ref strErrMsg);
          // A started send lets the SMTP completion continue the chain, since VCheckMsgDeleted
          // then returns true.
          moPop3Download.mfSmtpTakesCare = fSendOk;
          if (!fSendOk) {
            moPop3Download.WriteLog(Res.GEN_Error + string.Format("Sending notification for virus check ({0}). Server response: {1}", "smtp", strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            fErr = true;
          }
          return fSendOk;
        } catch (Exception ex) {
          moPop3Download.WriteLog(Res.GEN_Error + string.Format("sending notification for virus check ({0})). Server response: {1}", "ex", Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
          fErr = true;
          return false;
        }
      } // VCheckSendNotificationMsg
      /// <summary>
      /// Builds one notice with an empty envelope sender, a Received line and the original address
      /// headers; the InfectedAttached section stays only when the original is attached. Returns
      /// false after logging if building fails.
      /// </summary>
      bool VCheckPrepNotificationMsg(string strInfectedTmpFile, string strSendTo, string strSubjectPrefix, string strMsgText) {
        int iMsg = -1;
        try {
          Rbx oPop3Rbx = moPop3Download.moPop3Rbx;
          iMsg = oPop3Rbx.M_MsgAdd("<>", strSendTo);
          oPop3Rbx.M_MsgAddHeader(iMsg, "Received", moPop3Download.ConstructReceivedHeader(), true);
          oPop3Rbx.M_MsgSetFrom(iMsg, moPmgConfig.POptions.PLogging.PLogMsgFromAddr);
          AddVcheckHeader(iMsg);
          oPop3Rbx.M_MsgTransferAddrHdrs(iMsg, false);
          oPop3Rbx.M_MsgSetSubject(iMsg, strSubjectPrefix + moPop3Download.mstrCleanSubject);
          if (string.IsNullOrEmpty(strInfectedTmpFile)) {
            strMsgText = TalneFen.CTemplate.SectionInText(strMsgText, "InfectedAttached", false);
            oPop3Rbx.M_MsgSetBody(iMsg, strMsgText);
          } else {
            strMsgText = TalneFen.CTemplate.SectionInText(strMsgText, "InfectedAttached", true);
            oPop3Rbx.M_MsgSetBody(iMsg, strMsgText);
            oPop3Rbx.M_MsgAddOrigMsgAsAttachment(iMsg);
          }
          return true;
        } catch (Exception ex) {
          moPop3Download.WriteLog(Res.GEN_Error + string.Format("Preparing notification for Virus check ({0}): {1}", iMsg, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
          moPop3Downloads.PGenErrorOccurred = true;
          return false;
        }
      }   // VCheckPrepNotificationMsg
      CPop3Download moPop3Download;
      CPop3Downloads moPop3Downloads;
      Config moPmgConfig;
      string mstrVcheckedFile = string.Empty;
      string mstrVCheckHeader = string.Empty;
      bool mfIsVInfected;
    }  // Class CVCheckEC
    /// <summary>
    /// Per-message spam-check state. It runs sa.cmd from the application folder on the temp file,
    /// reads X-Spam-Status from the script's output file, and may reroute or drop the message. File
    /// names carry the task number so parallel workers use separate files. It also recognises
    /// refusals by the internal server that the configuration marks as spam.
    /// </summary>
    private class CSpamCheckEC {
      const string SPAMASS_CheckedFile = "PmgSaChk{0}.tmp";
      public const string HEADER_SpamStatus = "X-Spam-Status";
      public const string PMGHEADER_SpamAssassin = "X-Pmg-SpamAssassin";
      public CSpamCheckEC(CPop3Download oPop3Download, string strTempFolder) {
        moPop3Download = oPop3Download;
        moPop3Downloads = oPop3Download.moPop3Downloads;
        moSpamAssConfig = moPop3Download.moPmgConfig.PRules.PSpamAssassin;
        moOptions = moPop3Download.moPmgConfig.POptions;
        PRejectedAsSpamByExchange = false;
        PIsSpam = false;
        PCurrentlyWorking = false;
        int intTastk = oPop3Download.moPop3DownloadParms.PTaskNumber;
        try {
          // A failure to resolve the short path disables spam checking for this message through
          // PMayUse.
          PSpamAssChecked = Path.Combine(Util.ShortPathName(strTempFolder), string.Format(SPAMASS_CheckedFile, intTastk));
          PSpamAssLog = Path.Combine(Util.ShortPathName(strTempFolder), string.Format("PmgSpamA{0}.log", intTastk));
          PMayUse = true;
        } catch (Exception ex) {
          oPop3Download.WriteLog(Res.GEN_Error + string.Format("- Could not get short path name for temp folder: {0}. Doesn't exist? Error message: {1}", strTempFolder, Util.RemoveAllCrLf(ex.Message)), false, Ipc.PmgServiceMessage.MessageStyle.Error);
          moPop3Downloads.PGenErrorOccurred = true;
          moPop3Downloads.PPop3ErrorOccurred = true;
          PMayUse = false;
        }
      } // Constructor of CSpamCheck
      public bool PMayUse { get; private set; }
      public bool PCurrentlyWorking { get; private set; }
      string PSpamAssChecked { get; set; }
      string PSpamAssLog { get; set; }
      public bool PIsSpam { get; private set; }
      public bool PRejectedAsSpamByExchange { get; private set; }
      public bool PSpamMsgOverSize { get; private set; }
      public bool POutputFound { get; set; }
      /// <summary>
      /// Matches an SMTP refusal against up to two configured reply codes, each with a text that
      /// must appear in the reply, ignoring case. Both codes 0 disable the test, and a reply
      /// without a code never matches. Example: code 550 with text 'spam' matches '550 5.7.1
      /// rejected as spam' and sets PRejectedAsSpamByExchange.
      /// </summary>
      public bool SMTP_RejectedAsSpam(string strSmtpErrMsg) {
        if (moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr == 0
         && moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr2 == 0) {
          return false;
        }
        bool fIgnoreRest;
        int intSmtpErrCode = GenUtilC.CInetMail.GetReplyCode(strSmtpErrMsg, out fIgnoreRest);
        if (intSmtpErrCode == 0) {
          return false;
        }
        if (intSmtpErrCode == moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr) {
          PRejectedAsSpamByExchange = strSmtpErrMsg.IndexOf(moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpResponse, StringComparison.InvariantCultureIgnoreCase) >= 0;
          if (PRejectedAsSpamByExchange) {
            return true;
          }
        }
        if (intSmtpErrCode == moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpErr2) {
          PRejectedAsSpamByExchange = strSmtpErrMsg.IndexOf(moPop3Download.moPmgConfig.PRules.P_RejectedAsSpamSmtpResponse2, StringComparison.InvariantCultureIgnoreCase) >= 0;
          if (PRejectedAsSpamByExchange) {
            return true;
          }
        }
        return false;
      } // SMTP_RejectedAsSpam
      /// <summary>
      /// Asks the configuration whether this message is checked; the out flag, kept in
      /// PSpamMsgOverSize, lets SMTP_SendNormal log a size skip.
      /// </summary>
      public bool SpamCheckThisMessage(int intMsgSize, Pop3 oPop3Account) {
        bool fDontSpamCheckReason;
        bool fSpamCheck = moSpamAssConfig.M_SpamCheckThisMessage(intMsgSize, oPop3Account, out fDontSpamCheckReason) && PMayUse;
        PSpamMsgOverSize = fDontSpamCheckReason;
        return fSpamCheck;
      } // SpamCheckThisMessage
      /// <summary>
      /// Runs the check and waits for it on the calling thread. Old output and log files are
      /// removed first; if that fails the run is skipped with an error and false is returned. The
      /// script gets input, output and log file and the account's extra parameters, and may run as
      /// long as the connection timeout. Failed starts return what SpamAssassinCompleted returns; a
      /// finished run returns true.
      /// </summary>
      public bool SpamAssassinSync() {
        bool fOk = true; string strErrMsg;
        // Cleanup before
        if (!M_CleanupTempFile(out strErrMsg)) {
          moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_SpamAssassin + strErrMsg, false, Ipc.PmgServiceMessage.MessageStyle.Error);
          fOk = false;
        }
        if (!M_CleanupLog(out strErrMsg)) {
          moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_SpamAssassin + strErrMsg, false, Ipc.PmgServiceMessage.MessageStyle.Error);
          fOk = false;
        }
        if (!fOk) {
          SpamAssassinCompleted(false, 0, false, "Cannot use SpmaAssassin.");
          return false;
        }
        string strProg = Path.Combine(Util.AppPath(), "sa.cmd");
        bool fContinue = true;
        if (File.Exists(strProg)) {
          // Example argument string: "<short temp file>" "<output file>" "<log file>" followed by
          // the account parameters unquoted.
          string strArguments = string.Format("\"{0}\" \"{1}\" \"{2}\" {3}", Util.ShortPathName(moPop3Download.mtmpFName), PSpamAssChecked, PSpamAssLog, moPop3Download.moPop3Account.PSpamAssassinParms);
          moPop3Downloads.MInitCountdown();
          if (RunSaProcess(strProg, strArguments, moPop3Downloads.PConnectionTimeout, out int intRes, out bool fTimeout, out string strErrMsg2)) {
            SpamAssassinCompleted(true, intRes, fTimeout, strErrMsg2);
          } else {
            fContinue = SpamAssassinCompleted(false, 0, false, string.Format("Cannot intialize task: {0}", strErrMsg2));
          }
        } else { // sa.cmd isn't there
          fContinue = SpamAssassinCompleted(false, 0, false, string.Format(Res.POP3_SpamAssassin_CmdFileNotFound, "sa.cmd"));
        }
        return fContinue;
      } // SpamAssassinSync
      /// <summary>
      /// Starts the script without window or shell and waits up to the timeout plus 1 ms. If it
      /// still runs, the whole process tree is ended with taskkill through ComSpec and the process
      /// is killed, which reports a timeout. Start failures and wait exceptions return false with
      /// exit code -1.
      /// </summary>
      bool RunSaProcess(string strProg, string strArguments, int intTimeout_secs, out int intExitCode, out bool fTimeout, out string strErrMsg) {
        Process oProc = new Process();
        try {
          oProc.StartInfo.WorkingDirectory = Path.GetDirectoryName(strProg);
          oProc.StartInfo.CreateNoWindow = true;
          oProc.StartInfo.UseShellExecute = false;
          oProc.StartInfo.RedirectStandardInput = false;
          oProc.StartInfo.RedirectStandardOutput = false;    // IMPORTANT! This messed up output file!
          oProc.StartInfo.FileName = strProg;
          oProc.StartInfo.Arguments = strArguments;
          oProc.Start();
          strErrMsg = string.Empty;
        } catch (Exception ex) {
          strErrMsg = "SpamAssassin process did not start: " + Util.RemoveAllCrLf(ex.Message);
          intExitCode = -1;
          fTimeout = false;
          return false;
        }
        try {
          // Example: a 120 s timeout waits 120001 ms.
          oProc.WaitForExit(intTimeout_secs * 1000 + 1);
          if (oProc.HasExited) {
            intExitCode = oProc.ExitCode;
            fTimeout = false;
            return true;
          }
          string strExtra = string.Empty;
          try {
            Process oKiller = new Process();
            oKiller.StartInfo.FileName = Environment.GetEnvironmentVariable("ComSpec");
            // /T /F ends the script and every process it started; Process.Kill alone ends only the
            // script itself.
            oKiller.StartInfo.Arguments = string.Format("/c taskkill /pid {0} /T /F", oProc.Id);
            oKiller.StartInfo.CreateNoWindow = true;
            oKiller.StartInfo.UseShellExecute = false;
            oKiller.Start();
            oKiller.WaitForExit();
          } catch (Exception ex) {
            strExtra = string.Format(" Kill process tree failed: {0}.", Util.RemoveAllCrLf(ex.Message));
          }
          oProc.Kill();
          intExitCode = -1;
          fTimeout = true;
          strErrMsg = string.Format("SpamAssassin process timed out.{0}", strExtra);
          return false;
        } catch (Exception ex) {
          strErrMsg = string.Format("SpamAssassin process execution exception: {0}", Util.RemoveAllCrLf(ex.Message));
          if (!oProc.HasExited) {
            oProc.Kill();
          }
          intExitCode = -1;
          fTimeout = false;
          return false;
        }
      } // RunSaProcess
      /// <summary>
      /// Evaluates a finished or failed run. Output counts only when the run succeeded, the output
      /// file exists, the exit code is below 32 and the size check passes. Then the downloaded file
      /// is deleted and mtmpFName points at the output. For spam, the score picks the high-level or
      /// normal forward setting: Discard clears the routes, Other sends only to the configured
      /// address, anything else keeps the routes. Returns false only on an exception.
      /// </summary>
      bool SpamAssassinCompleted(bool fSuccess, int intRes, bool fTimeout, string strErrMsg) {
        try {
          moPop3Downloads.MInitCountdown();
          PCurrentlyWorking = false;
          if (fSuccess) {
            POutputFound = File.Exists(PSpamAssChecked);
          } else {
            POutputFound = false;
            if (fTimeout) {
              strErrMsg = "timeout.";
            }
            moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_SpamAssassin + string.Format(" task error: {0}", strErrMsg), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            moPop3Downloads.PGenErrorOccurred = true;
            moPop3Downloads.PPop3ErrorOccurred = true;
          }
          if (POutputFound) {
            if (moOptions.PfDebug) {
              moPop3Download.WriteLog(Res.GEN_Debug + Res.POP3_SpamAssassin + string.Format(" Result: {0}.", intRes), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
            }
            // Exit codes of 32 and above are taken as a broken installation; lower codes are
            // accepted.
            if (intRes >= 32) {
              moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_SpamAssassin + string.Format(" Got unexpected SpamAssassin exit code ({0}). Please check installation.", intRes), false, Ipc.PmgServiceMessage.MessageStyle.Error);
              moPop3Downloads.PGenErrorOccurred = true;
              moPop3Downloads.PPop3ErrorOccurred = true;
              POutputFound = false;
            }
            if (POutputFound) {
              // The downloaded file's length is the reference for the output size check.
              POutputFound = M_OutputFilesizeOK(new FileInfo(moPop3Download.mtmpFName).Length, out strErrMsg);
              if (!string.IsNullOrEmpty(strErrMsg)) {
                moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_SpamAssassin + strErrMsg, false, Ipc.PmgServiceMessage.MessageStyle.Error);
              }
            }
          } else if (fSuccess) {
            moPop3Download.WriteLog(Res.GEN_Error + Res.POP3_SpamAssassin + string.Format("Output file ({0}) not found. Please check installation.", PSpamAssChecked), false, Ipc.PmgServiceMessage.MessageStyle.Error);
            moPop3Downloads.PGenErrorOccurred = true;
            moPop3Downloads.PPop3ErrorOccurred = true;
          }
          if (POutputFound) {
            try {
              if (File.Exists(moPop3Download.mtmpFName)) {
                File.Delete(moPop3Download.mtmpFName);
              }
            } catch (Exception ex) {
              if (moPop3Download.moPmgConfig.POptions.PfDebug) {
                moPop3Download.WriteLog(Res.GEN_Debug + Res.GEN_Error + Res.POP3_SpamAssassin + string.Format("Error deleting file containing downloaded message: {0}", Util.RemoveAllCrLf(ex.Message))
                    , false, Ipc.PmgServiceMessage.MessageStyle.Error);
              }
            }
            // From here on delivery reads the checked copy instead of the original download.
            moPop3Download.mtmpFName = PSpamAssChecked;
            float fltSpamLevel = SpamAssassinGetSpamLevel();
            if (PIsSpam) {
              bool fForwardAsHiSpam;
              if (moSpamAssConfig.PHiSpamFwdSpecial) {
                // Example: high level 10 with score 12.5 uses the high-level setting; a score of
                // exactly 10 does not, as the test is strictly greater. A score of -9999 from a
                // failed parse never counts as high.
                fForwardAsHiSpam = fltSpamLevel > Convert.ToSingle(moSpamAssConfig.PHiSpamLevel);
                if (fForwardAsHiSpam) {
                  moPop3Download.WriteLog(Res.POP3_SpamAssassin + string.Format(Res.POP3_SpamAssassin_HiLevelSpam, fltSpamLevel, moSpamAssConfig.PHiSpamLevel), false, Ipc.PmgServiceMessage.MessageStyle.Normal);
                } else if (moOptions.PfDebug) {
                  moPop3Download.WriteLog(Res.GEN_Debug + Res.POP3_SpamAssassin + string.Format(Res.POP3_SpamAssassin_LowLevelSpam, fltSpamLevel, moSpamAssConfig.PHiSpamLevel), false, Ipc.PmgServiceMessage.MessageStyle.Debug);
                }
              } else {
                fForwardAsHiSpam = false;
              }
              if (fForwardAsHiSpam) {
                switch (moSpamAssConfig.PHiSpamFwd) {
                  case TalneFen.CRules.CSpamAssassin.SPAMASS_Fwd.Discard:
                    // Clearing the routes makes SMTP_SendNormalAndNotify treat the message as not
                    // routed, so it is logged and closed without delivery.
                    moPop3Download.marrRouteTo = null;       // Discard
                    moPop3Download.mstrRStratTo = string.Empty;
                    moPop3Download.mstrNewToHdrForLog = string.Empty;
                    break;
                  case TalneFen.CRules.CSpamAssassin.SPAMASS_Fwd.Other:
                    moPop3Download.marrRouteTo = new List<string>() { moSpamAssConfig.PHiSpamFwdToRecip.PSmtpAddress };
                    moPop3Download.mstrRStratTo = "HiLevelSpam";
                    moPop3Download.mstrNewToHdrForLog = moSpamAssConfig.PHiSpamFwdToRecip.PSmtpAddress;
                    break;
                  default:
                    ; // Nothing to do: moPop3Download.marrRouteTo is already set to recipients from envelope
                    break;
                }
              } else {
                switch (moSpamAssConfig.PSpamFwd) {
                  case TalneFen.CRules.CSpamAssassin.SPAMASS_Fwd.Discard:
                    moPop3Download.marrRouteTo = null;       // Discard
                    moPop3Download.mstrRStratTo = string.Empty;
                    moPop3Download.mstrNewToHdrForLog = string.Empty;
                    break;
                  case TalneFen.CRules.CSpamAssassin.SPAMASS_Fwd.Other:
                    moPop3Download.marrRouteTo = new List<string>() { moSpamAssConfig.PSpamFwdToRecip.PSmtpAddress };
                    moPop3Download.mstrRStratTo = "Spam";
                    moPop3Download.mstrNewToHdrForLog = moSpamAssConfig.PSpamFwdToRecip.PSmtpAddress;
                    break;
                  default:
                    ; // Nothing to do: moPop3Download.marrRouteTo is already set to recipients from envelope
                    break;
                }
              }
            }
          }
          return true;
        } catch (Exception ex) {
          moPop3Download.WriteLog(Ipc.PmgServiceMessage.MsgType.Normal, Res.GEN_Error + Res.POP3_SpamAssassin + Util.RemoveAllCrLf(ex.Message), false, Ipc.PmgServiceMessage.MessageStyle.Error);
          POutputFound = false;
          return false;
        }
      } // SpamAssassinCompleted
      /// <summary>
      /// Logs the X-Spam-Status value on one line: up to 5 passes collapse double spaces, each pass
      /// halving a run, and tabs become spaces. Example: a run of 4 spaces becomes 2 and then 1.
      /// The line is starred when the message was judged spam.
      /// </summary>
      public void SpamAssassinBis(string strSpamStatus) {
        for (int i = 0; i < 5; i++) {
          if (strSpamStatus.IndexOf("  ") < 0) {
            break;
          }
          strSpamStatus = strSpamStatus.Replace("  ", " ");
        }
        strSpamStatus = strSpamStatus.Replace("\t", " ");
        moPop3Download.WriteLog((PIsSpam ? "*** " : string.Empty) + Res.POP3_SpamAssassin + string.Format(Res.POP3_SpamAssassin_Status, strSpamStatus), false,Ipc.PmgServiceMessage.MessageStyle.Normal);
      } // SpamAssassinBis
      bool M_CleanupLog(out string strErrMsg) {
        return CleanUpFile("previous log", PSpamAssLog, out strErrMsg);
      } // M_CleanupLog
      public bool M_CleanupTempFile(out string strErrMsg) {
        return CleanUpFile("temp", PSpamAssChecked, out strErrMsg);
      } // M_CleanupTempFile
      /// <summary>
      /// Deletes the file if present and checks that it is really gone, turning a silent failure
      /// into an error with both error flags set.
      /// </summary>
      bool CleanUpFile(string strWhat, string strFile, out string strErrMsg) {
        strErrMsg = string.Empty;
        try {
          if (!string.IsNullOrEmpty(PSpamAssChecked)) {
            if (File.Exists(strFile)) {
              File.Delete(strFile);
            }
            if (File.Exists(strFile)) {
              throw new Exception("Delete failed. File still exists.");
            }
          }
          return true;
        } catch (Exception ex) {
          strErrMsg = string.Format("Cannot clean {0} file ({1}): {2}", strWhat, strFile, Util.RemoveAllCrLf(ex.Message));
          moPop3Downloads.PPop3ErrorOccurred = true;
          moPop3Downloads.PGenErrorOccurred = true;
          return false;
        }
      } // CleanUpFile

      /// <summary>
      /// Reads the output file's header block, stopping at the first empty line or after 1000
      /// lines, and takes the X-Spam-Status value after the header name, colon and space. The first
      /// comma-separated token sets PIsSpam when it equals 'yes'; the text after '=' up to the next
      /// space is the score. Example: 'Yes, score=7.3 required=5.0' gives PIsSpam true and 7.3.
      /// -9999 means no header, no value or an unparsable score; as only a decimal point is
      /// allowed, a negative score also gives -9999.
      /// </summary>
      float SpamAssassinGetSpamLevel() {
        try {
          string strVal = string.Empty;
          bool fFound = false;
          using (FileStream fs = new FileStream(PSpamAssChecked, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)) {
            using (StreamReader sr = new StreamReader(fs, System.Text.Encoding.Default)) {
              int intMax = 0;
              do {
                string strCur = sr.ReadLine();
                intMax++;
                if (fFound || sr.EndOfStream || string.IsNullOrEmpty(strCur) || intMax > 1000) {
                  break;
                }
                if (strCur.StartsWith(HEADER_SpamStatus, StringComparison.InvariantCultureIgnoreCase)) {
                  // A line no longer than the header name plus two characters leaves the value
                  // empty.
                  if (strCur.Length > HEADER_SpamStatus.Length + 2) {
                    strVal = strCur.Substring(HEADER_SpamStatus.Length + 2);
                  }
                  fFound = true;
                }
              } while (true);
            }
          }
          if (fFound && !string.IsNullOrEmpty(strVal)) {
            string strWork = Util.Token(ref strVal, ",").Trim();
            PIsSpam = string.Equals(strWork, "yes", StringComparison.InvariantCultureIgnoreCase);
            Util.Token(ref strVal, "=");
            string strAmount = Util.Token(ref strVal, " ");
            float fltLevel;
            if (float.TryParse(strAmount, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, out fltLevel)) {
              return fltLevel;
            } else {
              return -9999;
            }
          } else {
            return -9999;
          }
        } catch (Exception) {
          return -9999;
        }
      }	// SpamAssassinGetSpamLevel
      /// <summary>
      /// Compares the output file with the downloaded file. Empty output fails. Output more than
      /// 200 bytes smaller passes with a warning, unless it is under 100 bytes while the input
      /// exceeds 300, which fails. Example: input 5000: output 4900 passes silently, 3000 passes
      /// with a warning, 50 fails.
      /// </summary>
      bool M_OutputFilesizeOK(long intInputFileSize, out string strErrMsg) {
        strErrMsg = string.Empty;
        long intOutFileSize = new FileInfo(PSpamAssChecked).Length;
        if (intOutFileSize > 0) {
          if (intOutFileSize < intInputFileSize - 200) {
            if (intOutFileSize < 100 && intInputFileSize > 300) {
              strErrMsg = string.Format("Does not seem to be working. Environment points to Perl? Output file practically empty ({0} bytes); should be at least {1} bytes.", intOutFileSize, intInputFileSize);
              moPop3Downloads.PGenErrorOccurred = true;
              return false;
            } else {
              strErrMsg = string.Format("Output file seems incomplete. File size: {0} bytes; should be at least {1} bytes.", intOutFileSize, intInputFileSize);
              moPop3Downloads.PGenErrorOccurred = true;
              return true;
            }
          } else {
            return true;
          } // File length
        } else { // File length
          strErrMsg = string.Format("Output file is empty. Please check installation. See SpamAssassin debug output ({0})", PSpamAssLog);
          moPop3Downloads.PGenErrorOccurred = true;
          return false;
        }
      } // M_OutputFilesizeOK
      CPop3Download moPop3Download;
      CPop3Downloads moPop3Downloads;
      TalneFen.CRules.CSpamAssassin moSpamAssConfig;
      TalneFen.COptions moOptions;
    }  // Class CSpamCheck
	}	// Class CPop3Download
}
