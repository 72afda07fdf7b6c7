/*
 * Drains an outgoing mail queue as one of several parallel workers. The constructor starts
 * SendMsgs on a thread-pool thread, and that loop asks EGetNextMessage subscribers for a message,
 * sends it and repeats until the owning COutDeQs reports every worker idle. For each message,
 * CheckHowToSend chooses an alternate server, a sender-specific relay, direct delivery or the
 * default relay with credentials, and SendMsg dispatches to SendMsgDirect or SendMsgViaRelay. A
 * relay session is kept open across messages while server and login stay the same. Results from
 * the SMTP client flow into SendMailMsgDone, which merges per-recipient replies into the message
 * and sets its Done, notification, archive and freeze-until state. Handlers on the sync wrapper
 * are attached just before each send and removed in finally blocks, and they read the current
 * message through moMsgToSend.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Net.Mail;
using System.Net.Sockets;
using System.Threading;
using System.ServiceProcess;
using System.Xml.Serialization;
using System.Linq;
using AsyncClientServerLib.Message;
using ConfigProg;
using TalneFen;
using GenUtilC;
using RenroLin;
using LannoLix;
using Pmg.Service.Properties;
using MessageStyle = AsyncClientServerLib.Message.PmgServiceMessage.MessageStyle;

namespace Pmg.Service.Tasks
{
	/// <summary>
	/// One queue worker with its own pool-thread loop and SMTP client. It shares queue state,
	/// logging, sent counters and the error flags with the COutDeQs passed to the constructor.
	/// </summary>
	public class COutDeQ
	{
		//CONSTANTS
		private const int SESSIONLOG_MaxRecips= 20;

		//EVENTS
		public delegate void EventGetNextMessage(int intTaskNumber, out COblavikSmtpMsg oOblavikSmtpMsg);
		/// <summary>
		/// With no handler attached the out message stays null, so the worker behaves exactly as if
		/// the queue were empty.
		/// </summary>
		public event EventGetNextMessage EGetNextMessage;

		//NESTED TYPES
		private enum HowToSend { Direct, ViaRelay, ErrorMissingCredentials }

		//FIELDS
		private COutDeQs mOutDeQs;
		//
		private COutgoing moOutgoing;
		private COptions moOptions;
		private CSmtpAddresses moSmtpAddresses;
		private bool mfLicenseAllowsSSL;
		//
		private int mintTaskNumber;
		/// <summary>
		/// Message currently being sent. The event handlers and SendMailMsgDone read it from here
		/// rather than from a parameter, so SendMsg sets it before any send begins.
		/// </summary>
		private COblavikSmtpMsg moMsgToSend;
		/// <summary>
		/// Set from config in SmtpClientPrep, then cleared there when the trace file check fails.
		/// </summary>
		private bool mfSmtpTrace2;
		//
		private DateTime mLastProgress= DateTime.MinValue;
		/// <summary>
		/// Captured on the constructing thread when the object is created. The pool thread and each
		/// callback reassign it so resource strings for the log come out in the same UI culture.
		/// </summary>
		private CultureInfo mcurrCult= System.Threading.Thread.CurrentThread.CurrentUICulture;

		//PROPERTIES
		public bool PIsBusy { get; private set; }

		//CONSTRUCOR
		public COutDeQ(COutDeQs oOutDeQs, CPmgConfig oPmgConfig, int intTaskNumber)
		{
			this.mintTaskNumber= intTaskNumber;
			this.mOutDeQs= oOutDeQs;
			//
			this.moOutgoing= oPmgConfig.POutgoing;
			this.moOptions= oPmgConfig.POptions;
			// License flag read once here; SetSSLOption checks it on every direct send.
			this.mfLicenseAllowsSSL= oPmgConfig.PLicensePmg.P_AllowSSL;
			this.moSmtpAddresses= oPmgConfig.PSmtpAddresses;
			//
			this.PIsBusy= false;
			// Starts the worker as soon as it is constructed. All config references and PIsBusy
			// must already be set above, because SendMsgs reads them on another thread.
			System.Threading.ThreadPool.QueueUserWorkItem(this.SendMsgs);
		}

		//METHODS
		private void SendMsgs(object threadContext)
		{
			// Pool threads do not carry the creator's culture, so the captured one is restored
			// before anything is logged.
			System.Threading.Thread.CurrentThread.CurrentUICulture= this.mcurrCult;

			//Set up Rebex SMTP Client.
			var oSmtpClient= new C_SmtpClient();
			// Applies tag, real-name, chunking, SSL and trace settings once per worker. The same
			// client and sync wrapper then serve every message this worker sends.
			SmtpClientPrep(oSmtpClient);
			var oRebexSync= new CRebexSync(oSmtpClient);
			//used to decide whether 
			//to reconnect or continue the SMTP session
			var strLastSmtpServer= string.Empty;
			var strLastLogin= string.Empty;

			// Leaves only through the return on the idle path.
			while (true)
			{
				COblavikSmtpMsg oOblavikMsg= null;
				//
				//Read next message from the outgoing queue
				if (this.EGetNextMessage != null)
					this.EGetNextMessage(this.mintTaskNumber, out oOblavikMsg);
				//
				if (oOblavikMsg == null)
				{
					//Queue is empty or contains messages
					//not optimal for this process.

					//Disconnect idle SMTP session if necessary
					if (!string.IsNullOrEmpty(strLastSmtpServer))
					{
						// An open relay session is closed before napping so no connection is held
						// while the queue has nothing for this worker.
						SmtpDisconnect(oRebexSync);
						strLastSmtpServer= string.Empty;
					}
					//
					this.PIsBusy= false;
					//
					//Determine, if all processes are idle
					bool fAreAllIdle;
					// The owner decides whether this worker ends. If some other worker is still
					// busy, this one sleeps 10 seconds and polls again, so messages that become
					// ready meanwhile are still picked up.
					this.mOutDeQs.MCheckAllIdle(out fAreAllIdle);
					if (fAreAllIdle)
						//all processes except this one are idle,
						//so this one must quit:
						return;
					else
						//some other process must still be busy,
						//so this one can nap for a little while:
						System.Threading.Thread.Sleep(10000);
				}
				else
				{
					//Section for current msg only (begin) ------------
					this.PIsBusy= true;
					// The two session strings go by ref so the next loop pass can reuse or drop
					// the open relay connection.
					SendMsg(oOblavikMsg, oSmtpClient, oRebexSync, 
						ref strLastSmtpServer, ref strLastLogin);
					//Section for current msg only (end) --------------
				}
			}
		}

		private void SendMsg(COblavikSmtpMsg oOblavikMsg, 
			C_SmtpClient oSmtpClient, CRebexSync oRebexSync,
			ref string strLastSmtpServer, ref string strLastLogin)
		{
			// Must be set before any send starts, because the wrapper's callbacks read this field.
			this.moMsgToSend= oOblavikMsg;
			try
			{
				// Opens the countdown for this attempt. The finally block closes it with false,
				// and progress callbacks refresh it with null in between.
				this.mOutDeQs.MInitCountdown(true);
				//
				var strSmtpServer= string.Empty;
				var intToPort= -1;
				var fAuth= false;
				var strLogin= string.Empty;
				var strPwd= string.Empty;
				var fStartTLS= false;
				var enuSSLOption= C_SmtpClient.SSLOption.None;

				//CHECK LOGIN ETC..Rebex -----------------
				var enuFetchComplete=
					CheckHowToSend(oOblavikMsg, out strSmtpServer, out intToPort, 
						out strLogin, out strPwd, out fAuth, out enuSSLOption);
				// Each case leaves the session strings consistent with the real connection state
				// before the queue is written to disk.
				switch (enuFetchComplete)
				{
					case HowToSend.Direct:
						// Direct delivery does not use the relay session, so any open one is
						// closed and forgotten.
						if (!string.IsNullOrEmpty(strLastSmtpServer))
						{
							//disconnect relay connection, if any:
							SmtpDisconnect(oRebexSync);
							strLastSmtpServer= string.Empty;
						}
						//
						SendMsgDirect(oOblavikMsg, oSmtpClient, oRebexSync, enuSSLOption);
						//
						break;
					case HowToSend.ViaRelay:
						//compare relay server/login settings of current connection
						//and those of shortly before:
						if (!string.IsNullOrEmpty(strLastSmtpServer))
						{
							// A session is reused only when both server and login match exactly.
							// For example, the same server with a different login disconnects and
							// then reconnects under the new login.
							if (!string.Equals(strLastSmtpServer, strSmtpServer) || 
								!string.Equals(strLastLogin, strLogin))
							{
								//disconnect relay connection, since it looks like
								//we are dealing with a new relay server:
								SmtpDisconnect(oRebexSync);
								strLastSmtpServer= string.Empty;
							}
						}
						//
						var fConnectionEstablished= 
							!string.IsNullOrEmpty(strLastSmtpServer);
						// On entry, true means the open session is reused and the connect step is
						// skipped. On return, the value says whether a session is still open.
						SendMsgViaRelay(oOblavikMsg, oSmtpClient, oRebexSync, ref fConnectionEstablished,
							strSmtpServer, intToPort, strLogin, strPwd, fAuth, enuSSLOption);
						//
						if (fConnectionEstablished)
						{
							//remembner to which
							//relay and login the connection is still open:
							strLastSmtpServer= strSmtpServer;
							// Remembered so the next message can compare its relay settings
							// against the open session.
							strLastLogin= strLogin;
						}
						else
						{
							//connection either was not established or has been closed:
							strLastSmtpServer= string.Empty;
							strLastLogin= string.Empty;
						}
						//
						break;
					// No network activity takes place. The message is closed with an Error
					// notification, so it is not picked up again.
					case HowToSend.ErrorMissingCredentials:
						oOblavikMsg.P_Done= true;
						oOblavikMsg.P_ErrorInfo= 
							"No SMTP login credentials available for sender";
						oOblavikMsg.P_SendNotification= COblavikSmtpMsg.Notification.Error;
						break;
					default:
						break;
				}
				//
				//Update message on disk after every send attempt:
				this.mOutDeQs.MWriteOutQXML(true);
			}
			catch (Exception exc)
			{
				// An exception from the dispatch is logged and sets both owner flags. The message
				// keeps whatever state it had reached, and the finally block still runs.
				AddToLog(Resources.GEN_Error + 
					string.Format("SendMsg, unexpected error, ex: {0}",
					CUtil.RemoveAllCrLf(exc.Message)), false, MessageStyle.Stop);
				this.mOutDeQs.PGenErrorOccurred= true;
				this.mOutDeQs.PSmtpErrorOccurred= true;
			}
			finally
			{
				this.mOutDeQs.MInitCountdown(false);
				// Cleared on every path, including exceptions, so the message can be handed out
				// again later.
				oOblavikMsg.P_BeingSent= false;
			}
		}

		private void SendMsgViaRelay(COblavikSmtpMsg oOblavikMsg,
			C_SmtpClient oSmtpClient, CRebexSync oRebexSync, ref bool fConnectionEstablished,
			string strSmtpServer, int intToPort, string strLogin, string strPwd, bool fAuth,
			C_SmtpClient.SSLOption enuSSLOption)
		{
			// Records how far the method got, so the catch block can name the phase in its log
			// line.
			var stsSteps= "before.conn";
			try
			{
				// Marks the message as relay-sent.
				oOblavikMsg.P_fSendDirect= false;
				//
				PrepRebexSyncEvents(oRebexSync, false, true);
				//
				if (!fConnectionEstablished)
				{
					//Connect to SMTP server (if necessary)
					var strLoginMethod=
						string.IsNullOrEmpty(strLogin) ? string.Empty :
						string.Format(Resources.OUTDEQ_Connect_Login, strLogin);
					//
					var strConnectingTo= string.Format(Resources.OUTDEQ_Connecting, 
						strSmtpServer, 
						CServiceData.MSslOptionForLog(enuSSLOption), 
						strLoginMethod);
					//
					string strAuthInfo;
					// M_Connect below uses the HELO name and the owner's connection timeout. The
					// auth mode comes from fAuth and the CRAM-MD5 preference.
					string strErrMess;
					//
					bool fResult= 
						oRebexSync.M_Connect(moOutgoing.P_strHelo, 
							strSmtpServer, intToPort, enuSSLOption, 
							strLogin, strPwd, 
							CConfig.BoolToSmtpAuth(fAuth, 
								moOutgoing.P_fUseCramMd5IfAvail), 
							mOutDeQs.PConnectionTimeout, 
							out strAuthInfo, out strErrMess);
					//
					if (fResult)
					{
						// A true result alone is not trusted; only P_IsConnected also being true
						// counts as an open session. Otherwise the attempt is logged as a lost
						// connection, fConnectionEstablished stays false, and the message is
						// frozen below.
						stsSteps= "after.conn";
						//
						if (oSmtpClient.P_IsConnected)
						{
							fConnectionEstablished= true;
							SmtpConnectDone(strConnectingTo, oSmtpClient, fAuth, strAuthInfo);
						}
						else
						{
							AddToLog(strConnectingTo,
								false, MessageStyle.None);
							AddToLog(Resources.GEN_Error + 
								"Lost connection to SMTP relay server.", false, MessageStyle.Stop);
						}
					}
					else
					{
						// On a failed connect, the error text is kept as the message's last
						// transient error and the wrapper is disconnected to reset it. The message
						// is then frozen for the relay interval, and the thread sleeps 1 second
						// with individual login or 5 seconds otherwise.
						AddToLog(strConnectingTo,
							false, MessageStyle.None);
						AddToLog(Resources.GEN_Error + 
							string.Format(Resources.OUTDEQ_ErrorConnectingToRelay, 
							strErrMess), 
							false, MessageStyle.Stop);
						//
						oOblavikMsg.P_LastTransientError= strErrMess;
						//
						SmtpDisconnect(oRebexSync);
					}
				}
				//
				if (!fConnectionEstablished)
				{
					//connection could not be established:
					TempErrorFreezeMsg(oOblavikMsg, false);
					//
					//Nap time for this process acc to login setting:
					if (moOutgoing.P_fDoIndividualLogin)
						Thread.Sleep(1000);
					else
						Thread.Sleep(5000);
					//
					return;
				}

				//connection was established,
				//so continue preparing to send off the message:
				stsSteps= "before.prep";
				//
				string[] arrRcptTo;
				// False means no recipients are pending. The message has already been marked Done
				// with an Error notification, and SendMsg still writes it to disk.
				if (!PrepArrRcptToCheckAndDisplay(oOblavikMsg, out arrRcptTo))
				{
					//there is an inconsistency in the message:
					//arrReceivers is empty.
					//Message has been set to done,
					//but must still be saved to disk:
					return;
				}
				// Chunking follows the config only while P_intTempErrRetryFreezeMult is at most 2.
				// Once the multiplier has reached 4, chunking is off for this attempt.
				stsSteps= "after.prep";

				//SEND LOOP (Rebex) --------------
				oSmtpClient.PfEnableChunking= 
					oOblavikMsg.P_intTempErrRetryFreezeMult <= 2 ? 
					moOutgoing.P_fEnableChunking : false;
				// May replace an empty "<>" return path with the header sender before MAIL FROM is
				// sent.
				var strMailFromToSend= 
					strSendMailNextMsgAvoidEmptyReturnPath(oOblavikMsg);
				// The configured DSN default goes by ref, so the send call can replace it.
				var shortDSN= (short)((int)moOutgoing.P_SmtpCliDSNDefault);
				//
				bool fExGood;
				string strErrMsg;
				// A true result leads into SendMailMsgDone. The fExGood value returned here also
				// decides whether the session is kept.
				if (oRebexSync.M_Send(oOblavikMsg.P_FileName, 
					strMailFromToSend, 
					arrRcptTo,
					moOutgoing.P_TimeoutAtTransferComplete,
					ref shortDSN, 
					out strErrMsg, 
					out fExGood))
				{
					stsSteps= "after.send";
					SendMailMsgDone(oOblavikMsg, oSmtpClient, false, fExGood, strErrMsg);
					stsSteps= "after.send.done";
					// With no recipient accepted, the session is closed and reported as not
					// established. SendMsg then forgets it, and the next message reconnects.
					if (!fExGood)
					{
						//All Rcpts failed, 
						//message will be resubmitted next time,
						//which will take a very long time.
						//sibce this can be a temp error state,
						//close the connection to avoid problems,
						//since the client will reopen it next time:
						SmtpDisconnect(oRebexSync);
						//
						fConnectionEstablished= false;
					}
				}
				else
				{
					// The message state is not changed here. SendMsg still writes the queue and
					// clears P_BeingSent.
					AddToLog(Resources.GEN_Error + 
						"sync " + strErrMsg + 
						". Going to next message.",
						false, MessageStyle.Stop);
					this.mOutDeQs.PSmtpErrorOccurred= true;
				}
				//SEND LOOP (Rebex) --------------
			}
			catch (Exception exc)
			{
				// Any unexpected error freezes the message on the fixed relay interval, so it is
				// retried later rather than left in limbo.
				AddToLog(Resources.GEN_Error + 
					"Unexpected error in SendMsg(" + stsSteps + "): " + 
					CUtil.RemoveAllCrLf(exc.Message) + 
					". Going to next message.",
					false, MessageStyle.Stop);
				this.mOutDeQs.PGenErrorOccurred= true;
				this.mOutDeQs.PSmtpErrorOccurred= true;
				//
				TempErrorFreezeMsg(oOblavikMsg, false);
			}
			finally
			{
				// Handlers are always removed. Subscribing again on the next send would otherwise
				// add a second copy of each handler.
				PrepRebexSyncEvents(oRebexSync, false, false);
			}
		}

		/// <summary>
		/// With no auth requested, a connect is simply logged as done. With auth requested, success
		/// is judged by P_AuthMethodUsed being above None; otherwise the connect is logged as done
		/// and followed by a warning that login failed.
		/// </summary>
		private void SmtpConnectDone(string strConnectingTo, 
			C_SmtpClient oSmtpClient, bool fAuth, string strLoginMethod)
		{
			if (!fAuth)
			{
				AddToLog(strConnectingTo + Resources.GEN_Done, false, MessageStyle.Success);
				SmtpConnect_SuppInfo(oSmtpClient);
			}
			else
			{
				if (oSmtpClient.P_AuthMethodUsed > C_SmtpClient.LannetraSmtpAuthentication.None)
				{
					AddToLog(strConnectingTo + string.Format(Resources.OUTDEQ_Connect_AuthSuccessful,
							strLoginMethod), false, MessageStyle.Success);
					SmtpConnect_SuppInfo(oSmtpClient);
				}
				else
				{
					AddToLog(strConnectingTo + Resources.GEN_Done,
						false, MessageStyle.Success);
					SmtpConnect_SuppInfo(oSmtpClient);
					AddToLog(Resources.GEN_Warning + Resources.OUTDEQ_Connect_AuthFailed,
						false, MessageStyle.Ignore);
				}
			}
			//
			moOutgoing.P_IspSizeLimit= oSmtpClient.PintMaxMessageSize;
			//
			if (moOptions.PfDebug)
				AddToLog(Resources.GEN_Debug + "ESMTP response: " + 
					oSmtpClient.P_strEsmtpResponse.Replace("\r\n", " / "),
					false, MessageStyle.Trace);
		}
		/// <summary>
		/// Appends to the previous log line, for example "(Max size: …, DSN)". Parts the server did
		/// not announce are left empty inside the parentheses.
		/// </summary>
		private void SmtpConnect_SuppInfo(C_SmtpClient oSmtpClient)
		{
			AddToLog(string.Format("({0}, {1})",
				oSmtpClient.PintMaxMessageSize > 0 ? 
				"Max size: " + CUtil.ShowSize(oSmtpClient.PintMaxMessageSize) :
				string.Empty, 
				oSmtpClient.PESMTP_DSN ? "DSN" : string.Empty),
				true, MessageStyle.Success);
		}

		/// <summary>
		/// Returns P_MailFrom unchanged unless the avoid-empty option is on and its first
		/// space-separated token is "&lt;&gt;". In that case the bracketed header sender replaces
		/// the token, and any remaining text such as ESMTP parameters is appended after a space.
		/// </summary>
		private string strSendMailNextMsgAvoidEmptyReturnPath(COblavikSmtpMsg oOblavikMsg)
		{
			var strMailFrom= oOblavikMsg.P_MailFrom;
			if (!moOutgoing.P_fAvoidEmptyReturnPath)
				return strMailFrom;
			//
			var strRemainder= oOblavikMsg.P_MailFrom;
			strMailFrom= CUtil.Token(ref strRemainder, " ");
			if (string.Equals(strMailFrom, "<>"))
			{
				var strSOHaddress= oOblavikMsg.P_FromInMsg;
				strSOHaddress= CInetMail.PutSmtpAddressInBrackets(strSOHaddress);
				//
				AddToLog(string.Format(
					Resources.OUTDEQ_EmptyMailFromChanged,
					strSOHaddress),
					false, MessageStyle.Success);
				//
				return strSOHaddress + 
					(string.IsNullOrEmpty(strRemainder) ? string.Empty : " " + strRemainder);
			}
			else
				return oOblavikMsg.P_MailFrom;
		}

		/// <summary>
		/// Direct mode has no connect step. The send call itself reaches each recipient domain and
		/// reports per-domain results through ESendDirectDomainDone, which is subscribed only here.
		/// </summary>
		private void SendMsgDirect(COblavikSmtpMsg oOblavikMsg,
			C_SmtpClient oSmtpClient, CRebexSync oRebexSync,
			C_SmtpClient.SSLOption enuSSLOption)
		{
			try
			{
				//Prepare the message for sending in direct mode:
				oOblavikMsg.P_fSendDirect= true;
				//
				PrepRebexSyncEvents(oRebexSync, true, true);
				//
				string[] arrRcptTo;
				// Same pending-recipient check as the relay path. A false result leaves the
				// message Done for SendMsg to save.
				if (!PrepArrRcptToCheckAndDisplay(oOblavikMsg, out arrRcptTo))
				{
					//there is an inconsistency in the message:
					//arrReceivers is empty.
					//Message has been set to done,
					//but must still be saved to disk:
					return;
				}

				//SEND LOOP (Rebex) --------------
				oSmtpClient.PfEnableChunking= 
					oOblavikMsg.P_intTempErrRetryFreezeMult <= 2 ? 
					moOutgoing.P_fEnableChunking : false;
				//use SSL provisions in message, if any:
				var sslOption= SetSSLOption(oOblavikMsg);
				// The SSL option used for the call comes from SetSSLOption, which weighs config,
				// license and retry count.
				var shortDSN= (short)((int)moOutgoing.P_SmtpCliDSNDefault);
				//
				string strErrMsg;
				bool fExGood;
				// The envelope sender is passed as stored. The empty-return-path replacement
				// applies only on the relay path.
				if (oRebexSync.M_SendDirect(moOutgoing.P_strHelo, oOblavikMsg.P_FileName, 
						oOblavikMsg.P_MailFrom, arrRcptTo, sslOption,
						moOutgoing.P_TimeoutAtTransferComplete,
						ref shortDSN, out strErrMsg, out fExGood))
				{
					// Direct-mode flag set to true, so failures freeze with the doubling back-off.
					SendMailMsgDone(oOblavikMsg, oSmtpClient, true, fExGood, strErrMsg);
				}
				else
				{
					// Logged and flagged only; the message state is left for SendMsg to save.
					AddToLog(Resources.GEN_Error + 
						"/send direct sync " + strErrMsg + 
						". Going to next message.",
						false, MessageStyle.Stop);
					this.mOutDeQs.PSmtpErrorOccurred= true;
				}
				//SEND LOOP (Rebex) --------------
			}
			catch (Exception exc)
			{
				// Unexpected errors are logged, both owner flags are set, and the message is
				// frozen.
				AddToLog(Resources.GEN_Error + 
					"Unexpected error in SendMsgDirect: " + 
					CUtil.RemoveAllCrLf(exc.Message) + 
					". Going to next message.",
					false, MessageStyle.Stop);
				this.mOutDeQs.PSmtpErrorOccurred= true;
				this.mOutDeQs.PGenErrorOccurred= true;
				//
				TempErrorFreezeMsg(oOblavikMsg, false);
			}
			finally
			{
				// Removes the same handlers that were added at the start, including the per-domain
				// one.
				PrepRebexSyncEvents(oRebexSync, true, false);
			}
		}
		//-------------

		private void SendMailMsgDone(COblavikSmtpMsg oOblavikMsg,
			C_SmtpClient oSmtpClient,
			bool fSendDirect,
			bool fSendResult, string strErrMsg)
		{
			// Names the phase reached. Any exception is rethrown with this label and reaches the
			// catch block in SendMsg.
			var strSection= "init";
			//
			try
			{
				// Recipient outcomes are read from the client after the send, independent of the
				// boolean send result.
				var fExGood= oSmtpClient.PHasValidRecips; //after-exclude-some
				var fExBad= oSmtpClient.PHasInvalidRecips; //after-exclude-some
				var strGoodRecips= oSmtpClient.PstrValidRecipients;

				//schedule again to try later shortly:
				if (fExGood)
					oOblavikMsg.P_intTempErrRetryFreezeMult= 1;

				//report the bad:
				strSection= "report.bad";
				// True only when this attempt produced the message's first accepted recipient. It
				// is used so the sent counter and archiving happen once per message.
				bool fRcptSuccessful1stTime;
				SendMailDoneReportBadRecipients(oOblavikMsg, oSmtpClient, 
					fSendDirect, fExGood, fExBad, strErrMsg, out fRcptSuccessful1stTime);
				strSection= "report.bad.after";

				//determine notification:
				var fWithNotifySubmission=
					((moMsgToSend.P_intDsnOptions & 1) == 1);
				// Bit 1 of the stored DSN options marks a requested submission notice. A notice is
				// sent when at least one recipient is good and either the config asks for it or
				// the sender asked and the server lacks DSN. For example, options 3 with a server
				// lacking DSN and one good recipient gives true.
				var fNotify= fExGood && 
					(moOutgoing.P_fNotifySubmission || 
						(fWithNotifySubmission && !oSmtpClient.PESMTP_DSN));
				// Otherwise, when the send succeeded, notify only if some recipients failed. When
				// it failed, notify only if the current results hold permanent errors.
				if (!fNotify)
				{
					//if partial success, notify; if complete failure, do not:
					fNotify= fSendResult ? fExBad : moMsgToSend.P_SmtpResultsCurrent_HasPermanentErrors;
					//if SMTP Permanent Errors and 
					//service is setup to log all SMTP Errors to disk, 
					//then call .PSmtpErrorOccurred:
					if (fNotify && moOutgoing.P_fSessionlog4AllSmtpErrors)
						this.mOutDeQs.PSmtpErrorOccurred= true;
				}

				//error state:
				if (fSendResult)
				{
					//SUCCESS
					strSection= "result.true";
					// The message is logged as sent and counted only when at least one recipient
					// was accepted.
					if (fExGood)
					{
						AddToLog(string.Format(Resources.OUTDEQ_MessageSent,
							oOblavikMsg.P_SizeToString), 
							false, MessageStyle.Success);
						//
						this.mOutDeQs.MLogOutbound(this.mintTaskNumber,
							COblavikSmtpMsg.MCleanAddr(oOblavikMsg.P_MailFrom),
							strGoodRecips,
							oOblavikMsg.P_CompleteSubject,
							oOblavikMsg.P_Size);
						//
						if (fRcptSuccessful1stTime)
							mOutDeQs.MIncrementSentMsgCount(oOblavikMsg.P_Size);
					}
					//
					//recipients deferred with 4xx are tried again after the freeze;
					//until then, only permanent errors are reported:
					oOblavikMsg.P_Done= string.IsNullOrEmpty(oOblavikMsg.MSmtpResults_GetFirstTempError(true));
					// Done only when no temporary error remains among the results. Otherwise the
					// notification narrows to permanent errors and the message is frozen in the
					// caller's mode.
					if (!oOblavikMsg.P_Done)
					{
						fNotify= oOblavikMsg.P_SmtpResultsCurrent_HasPermanentErrors;
						TempErrorFreezeMsg(oOblavikMsg, fSendDirect);
					}
					// NotifyOnly reports a partial success; None means nothing to report.
					oOblavikMsg.P_SendNotification= fNotify ?
						COblavikSmtpMsg.Notification.NotifyOnly : //partial success
						COblavikSmtpMsg.Notification.None; //complete success
					// Archived once, on the first success, and only when an archive recipient is
					// configured.
					oOblavikMsg.P_SendToArchive= 
						fRcptSuccessful1stTime && 
						(moOutgoing.PArchiveToRecipient != null);
				}
				else //FAIL
				{
					//FAILURE
					strSection= "result.false";
					//
					if (fSendDirect)
						SendMailMsgDoneNOKDirect(oOblavikMsg, 
							fNotify, fExGood, strGoodRecips, fRcptSuccessful1stTime);
					else 
						SendMailMsgDoneNOKViaRelay(oOblavikMsg, oSmtpClient, strErrMsg);
				}
			}
			catch (Exception exc)
			{
				throw new Exception(string.Format("SendMailMsgDone({0}, ex: {1}",
					strSection, CUtil.RemoveAllCrLf(exc.Message)));
			}
		}
		/// <summary>
		/// Direct send returned false. Accepted recipients are still logged and counted, and the
		/// message is always frozen with the doubling back-off so pending recipients are retried.
		/// </summary>
		private void SendMailMsgDoneNOKDirect(COblavikSmtpMsg oOblavikMsg,
			bool fNotify,
			bool fExGood, string strGoodRecips,
			bool fRcptSuccessful1stTime)
		{
			oOblavikMsg.P_SendNotification= fNotify ?
				COblavikSmtpMsg.Notification.NotifyOnly :
				COblavikSmtpMsg.Notification.None;
			// Same archive rule as the success path.
			oOblavikMsg.P_SendToArchive= 
				fRcptSuccessful1stTime && 
				(moOutgoing.PArchiveToRecipient != null);
			//
			if (fExGood)
			{
				AddToLog(string.Format("[{0}] Message sent ({1}).",
					oOblavikMsg.P_FileKeyShort, oOblavikMsg.P_SizeToString),
					false, MessageStyle.Success);
				//
				this.mOutDeQs.MLogOutbound(this.mintTaskNumber,
					COblavikSmtpMsg.MCleanAddr(oOblavikMsg.P_MailFrom), strGoodRecips,
					oOblavikMsg.P_CompleteSubject, oOblavikMsg.P_Size);
				//
				if (fRcptSuccessful1stTime)
					this.mOutDeQs.MIncrementSentMsgCount(oOblavikMsg.P_Size);
			}
			//
			//Schedule message for for resubmission shortly,
			//since at least one Rcpt failed due to temp error:
			TempErrorFreezeMsg(oOblavikMsg, true);
		}
		/// <summary>
		/// The reply code is parsed from the last server response. Only 552 adds text, the
		/// size-limit message plus the server's maximum when known. A reply flagged temporary
		/// freezes the message for retry; any other reply closes it with an Error notification
		/// carrying that text.
		/// </summary>
		private void SendMailMsgDoneNOKViaRelay(COblavikSmtpMsg oOblavikMsg,
			C_SmtpClient oSmtpClient, string strErrMsg)
		{
			//FAILURE -----------------
			//
			//determine response:
			var intReplyCode= 
				CInetMail.GetReplyCode(oSmtpClient.P_strServerResponse,
				out bool fTemporaryError);
			string strAttachPlus;
			switch (intReplyCode)
			{
				case 421:
				case 451:
				case 452:
					strAttachPlus= string.Empty;
					break;
				case 500:
				case 501:
					strAttachPlus= string.Empty;
					break;
				case 552:
					strAttachPlus= Resources.OUTDEQ_Err_SizeLimit;
					if (oSmtpClient.PintMaxMessageSize > 0)
						strAttachPlus += "of " + CUtil.ShowSize(oSmtpClient.PintMaxMessageSize);
					strAttachPlus += ".\r\n\r\n";
					break;
				default:
					strAttachPlus= string.Empty;
					break;
			}
			//
			var fSenderNotified= !fTemporaryError;
			//
			AddToLog(Resources.GEN_Error + 
				string.Format(Resources.OUTDEQ_Relay_MsgNotSent,
				strErrMsg, 
				fSenderNotified ? Resources.OUTDEQ_Relay_SenderNotified : string.Empty),
				false, MessageStyle.Stop);
			//
			oOblavikMsg.P_LastTransientError= oSmtpClient.P_strServerResponse;
			// P_LastTransientError is set from the server response in both branches.
			if (fSenderNotified)
			{
				oOblavikMsg.P_Done= true;
				oOblavikMsg.P_ErrorInfo= strAttachPlus;
				oOblavikMsg.P_SendNotification= COblavikSmtpMsg.Notification.Error;
			}
			else
			{
				TempErrorFreezeMsg(oOblavikMsg, false);
			}
		}
		//------------

		/// <summary>
		/// Updates message's FreezeUntil, depending on freeze config
		/// and on sending mode.
		/// </summary>
		private void TempErrorFreezeMsg(COblavikSmtpMsg oOblavikMsg, bool fSendDirect)
		{
			// Direct mode uses the configured minutes, or 5 if not positive, times the retry
			// multiplier. The multiplier then doubles until it reaches 16. For example, base 5
			// gives freezes of 5, 10, 20, 40 and then 80 minutes repeatedly. Relay mode uses a
			// fixed interval of at least 1 minute.
			var intTempErrorFreeze_minutes=
				moOutgoing.P_lngTempErrorFreeze_minutes;
			if (fSendDirect)
			{
				if (intTempErrorFreeze_minutes <= 0)
					intTempErrorFreeze_minutes= 5;
				oOblavikMsg.P_FreezeUntil= DateTime.Now +
					new TimeSpan(0, intTempErrorFreeze_minutes * oOblavikMsg.P_intTempErrRetryFreezeMult, 0);
				// Once the multiplier is 16 it is no longer doubled.
				if (oOblavikMsg.P_intTempErrRetryFreezeMult < 16)
					oOblavikMsg.P_intTempErrRetryFreezeMult *= 2;
			}
			else
			{
				// For example, 0 becomes 1 minute and 3 stays 3 minutes; the multiplier is not
				// used or changed.
				if (intTempErrorFreeze_minutes <= 1)
					intTempErrorFreeze_minutes= 1;
				oOblavikMsg.P_FreezeUntil= DateTime.Now +
					new TimeSpan(0, intTempErrorFreeze_minutes, 0);
			}
			//
			this.mOutDeQs.MWriteOutQXML(false);
		}

		/// <summary>
		/// Logs the MAIL FROM line, computes the recipients still pending and logs them with the
		/// subject. It returns false, after marking the message Done with an Error notification,
		/// when none are pending.
		/// </summary>
		private bool PrepArrRcptToCheckAndDisplay(COblavikSmtpMsg oOblavikMsg,
			out string[] arrRcptTo)
		{
			var strSection= "init";
			try
			{
				AddToLog(string.Format(Resources.OUTDEQ_MailFrom,
					oOblavikMsg.P_FileKeyShort, 
					oOblavikMsg.P_MailFrom,
					oOblavikMsg.P_SizeToString,
					oOblavikMsg.P_DateQueued),
					false, MessageStyle.Success);
				//
				var fArrOutEmpty= false;
				arrRcptTo= ExtractRcptsToDo(oOblavikMsg, out fArrOutEmpty);
				// The error flag is set only when debug logging is on, but the message is closed
				// either way.
				if (fArrOutEmpty)
				{
					//Configuration / programming error:
					//there is an inconsistency in the message:
					//arrReceivers is empty.
					strSection= "arr.empty";
					if (moOptions.PfDebug)
					{
						AddToLog(Resources.GEN_Debug + Resources.GEN_Error +
							"Found message to send with no pending Recipients " +
							"to send it to. The message status has been set to 'Done'.",
							false, MessageStyle.Trace);
						this.mOutDeQs.PGenErrorOccurred= true;
					}
					//
					oOblavikMsg.P_Done= true;
					oOblavikMsg.P_SendNotification= COblavikSmtpMsg.Notification.Error;
					// Appends to any earlier error text, with null treated as empty.
					oOblavikMsg.P_ErrorInfo= 
						(oOblavikMsg.P_ErrorInfo == null ? string.Empty : oOblavikMsg.P_ErrorInfo) + 
						" - Inconsistent message status: Found message with no pending Recipients " +
						"to send it to. You may need to resend the message.";
					return false;
				}
				else
				{
					strSection= "arr.notempty";
					var intRcptCount= 0;
					foreach (var strRecip in arrRcptTo)
					{
						intRcptCount++;
						// The first SESSIONLOG_MaxRecips recipients are logged, and so is the one
						// at position Length-1. For example, with 25 recipients, 1–20 are logged,
						// and at the 21st a line saying 4 more is written before the loop stops.
						if (intRcptCount <= SESSIONLOG_MaxRecips ||
							(intRcptCount == arrRcptTo.Length - 1))
							AddToLog(string.Format(Resources.OUT_RcptTo,
							COblavikSmtpMsg.MCleanAddr(strRecip)),
							false, MessageStyle.Success);
						else
						{
							AddToLog(string.Format(Resources.OUT_RcptTo_More,
								arrRcptTo.Length - intRcptCount),
								false, MessageStyle.Success);
							break;
						}
					}
					//
					AddToLog(string.Format(Resources.OUT_Subject,
						oOblavikMsg.P_CompleteSubject),
						false, MessageStyle.Success);
					return true;
				}
			}
			catch (Exception exc)
			{
				throw new Exception(string.Format(
					"PrepArrRcptToCheckAndDisplay({0}), ex: {1}", strSection, CUtil.RemoveAllCrLf(exc.Message)));
			}
		}
		
		/// <summary>
		/// Returns Auto only when the configured option resolves to Auto, the license allows SSL
		/// and the retry multiplier is at most 2. For example, a multiplier of 4 falls back to
		/// None. A license refusal is logged and sets the SMTP error flag.
		/// </summary>
		private C_SmtpClient.SSLOption SetSSLOption(COblavikSmtpMsg oOblavikMsg)
		{
			//Outgoing:UseSSL - if false, changes nothing;
			//if true, checks if license allows SSL
			//and if it has previously been tried and failed.
			if (CConfig.SslOptionWithoutCertifValidation(moOutgoing.P_enuUseSSL) ==
				C_SmtpClient.SSLOption.Auto)
			{
				//SSL provisions, if any:
				if (mfLicenseAllowsSSL)
				{
					if (oOblavikMsg.P_intTempErrRetryFreezeMult <= 2)
						//
						return C_SmtpClient.SSLOption.Auto;
					else
					{
						//let other processes continue unhindered,
						//set No-SSL for this process:
						if (moOptions.PfDebug)
							AddToLog(Resources.GEN_Debug + 
								"Disabled TLS after 2nd retry", 
								false, MessageStyle.Trace);
						return C_SmtpClient.SSLOption.None;
					}
				}
				else
				{
					AddToLog(Resources.GEN_Error + Resources.GEN_Debug +
						Resources.OUTDEQ_SslNotAllowed, false, MessageStyle.Trace);
					//
					this.mOutDeQs.PSmtpErrorOccurred= true;
					//
					return C_SmtpClient.SSLOption.None;
				}
			}
			else
				return C_SmtpClient.SSLOption.None;
		}

		/// <summary>
		/// Copies the client's per-recipient replies into P_RcptToResult2Notify and merges them
		/// into the stored results. It then works out the first-success flag and logs failed
		/// recipients, returning true if any were logged.
		/// </summary>
		private bool SendMailDoneReportBadRecipients(COblavikSmtpMsg oOblavikMsg,
			C_SmtpClient oSmtpClient,
			bool fSendDirectMode,
			bool fExGood, 
			bool fExBad, 
			string strErrMsg,
			out bool fRcptSuccessful1stTime)
		{
			var strSection= "init";

			try
			{
				// Read before UpdateRcptToResults rewrites the results, so comparing before and
				// after shows whether this attempt produced the first success.
				var fPrevSmptResultHasAtLeast1Successful=
					oOblavikMsg.P_SmptResultHasAtLeast1Successful;

				//
				strSection= "notify";
				//construct informative list of Rcpts to be notified:
				moMsgToSend.P_RcptToResult2Notify= 
					new List<string>(oSmtpClient.ParrRctpToResults);
				//update all the RcptToResult values:
				strSection= "updateresults";
				//1) update the /Rcpt/Results element 
				//	in the ShadowQ-OutData file 
				//(the message.xml file for the OblaVik message):
				UpdateRcptToResults(oOblavikMsg);

				//so that we can see if at least one
				//Recipient had a successful result in the current session:
				fRcptSuccessful1stTime= !fPrevSmptResultHasAtLeast1Successful &&
					oOblavikMsg.P_SmtpResult2NotifyHasAtLeast1Successful;

				var fNotifyPartialSuccess= false; //scope matters, too
				//
				//2) report all bad recips to this session's log:
				strSection= "log";
				// Only when the client reports invalid recipients; "some" or "all" in the header
				// line depends on whether any were good.
				if (fExBad)
				{
					var strStatus= fExGood ? Resources.GEN_Some : Resources.GEN_All;
					//
					AddToLog(Resources.GEN_Error + 
						string.Format(Resources.OUTDEQ_Err_Protocol, strStatus,
						string.IsNullOrEmpty(strErrMsg) ? string.Empty : " (" + strErrMsg + ")"),
						false, MessageStyle.Stop);
					//
					var intRcptCount= 0;
					var isGood= false;
					// Only entries not marked successful are logged, styled by isGood. The counter
					// starts at 0 and is tested with <=, so up to 21 entries are logged before the
					// "hidden" line.
					for (var i= 0; i < oOblavikMsg.P_RcptTo2Notify.Count; i++)
					{
						if (intRcptCount <= SESSIONLOG_MaxRecips)
						{
							var fNotPreviouslyMarkedAsSuccess= 
								!COblavikSmtpMsg.MSmtpResultOK(oOblavikMsg.P_RcptToResult2Notify[i], ref isGood);
							if (fNotPreviouslyMarkedAsSuccess)
							{
								AddToLog(string.Format(Resources.OUTDEQ_Err_ServerResponse,
									oOblavikMsg.P_RcptTo2Notify[i],
									CUtil.RemoveAllCrLf(oOblavikMsg.P_RcptToResult2Notify[i])),
									false, isGood ? MessageStyle.Ignore : MessageStyle.Stop);
								//
								if (!fSendDirectMode && !this.mOutDeQs.PSmtpErrorOccurred)
								{
									// In relay mode a 554 reply sets the owner's SMTP error flag,
									// once per message.
									if (SmtpErrorIsAccessDenied(oOblavikMsg.P_RcptToResult2Notify[i]))
										this.mOutDeQs.PSmtpErrorOccurred= true;
								}
								//
								fNotifyPartialSuccess= true;
								(intRcptCount)++;
							}
						}
						else
						{
							AddToLog("More SMTP error messages for other Recipients have been hidden", 
								false, MessageStyle.Stop);
							break;
						}
					}
				}
				//
				return fNotifyPartialSuccess;
			}
			catch (Exception exc)
			{
				throw new Exception(string.Format("ReportBadRecips ({0}), ex: {1}",
					strSection, CUtil.RemoveAllCrLf(exc.Message)));
			}
		}

		/// <summary>
		/// True only for reply code 554; the temporary-error flag from the parser is not used.
		/// </summary>
		private bool SmtpErrorIsAccessDenied(string strErrMsg)
		{
			bool fTempError;
			var intReplyCode= CInetMail.GetReplyCode(strErrMsg, out fTempError);
			return intReplyCode == 554;
		}
		
		/// <summary>
		/// Updates the /Rcpt/Results element 
		///	in the ShadowQ-OutData file.
		/// </summary>
		private void UpdateRcptToResults(COblavikSmtpMsg oOblavikMsg)
		{
			// j walks P_RcptTo2Notify, which lists pending recipients in P_RcptTo order, while i
			// walks all recipients; j advances only on a match.
			int j;
            bool fLockTaken= false;
            var oOblavikMsgLockObj= oOblavikMsg;
            //
            try
            {
                // Locks on the message itself. The flag ensures Monitor.Exit runs only if the lock
                // was actually taken.
                Monitor.Enter(oOblavikMsgLockObj, ref fLockTaken);
                //
                if (oOblavikMsg.P_RcptToResult == null || oOblavikMsg.P_RcptToResult.Count != oOblavikMsg.P_RcptTo.Count)
                    //cover as yet unknown cases:
                    oOblavikMsg.P_RcptToResult= new List<string>(new string[oOblavikMsg.P_RcptTo.Count]);

                // For example, with recipients [a,b,c], notify list [a,c] and replies ["", "550
                // x"], a gets "250", c gets "550 x" and b keeps its earlier result.
                j= 0;
                for (var i= 0; i < oOblavikMsg.P_RcptTo.Count; i++)
                {
                    // Matched case-sensitively with invariant-culture rules.
                    if (string.Equals(
                        oOblavikMsg.P_RcptTo[i], 
                        oOblavikMsg.P_RcptTo2Notify[j], 
                        StringComparison.InvariantCulture))
                    {
                        if (string.IsNullOrEmpty(oOblavikMsg.P_RcptToResult2Notify[j]))
                        {
                            // An empty reply for a pending recipient is recorded as "250" in both
                            // lists.
                            oOblavikMsg.P_RcptToResult[i]= 250.ToString();
                            oOblavikMsg.P_RcptToResult2Notify[j]= oOblavikMsg.P_RcptToResult[i];
                        }
                        else
                        {
                            oOblavikMsg.P_RcptToResult[i]= oOblavikMsg.P_RcptToResult2Notify[j];
                        }
                        //
                        if (j < oOblavikMsg.P_RcptToResult2Notify.Count - 1)
                            j++;
                    }
                }
            }
            finally
            {
                if (fLockTaken)
                    Monitor.Exit(oOblavikMsgLockObj);
            }
		}

		//Rebex SMTP Client ------------

		private void PrepRebexSyncEvents(CRebexSync oRebexSync, 
			bool fSendDirect, bool fSubscribe)
		{
			// Attaches or detaches the wrapper's callbacks. The per-domain callback is touched
			// only in direct mode.
			if (fSubscribe)
			{
				oRebexSync.ESendMailStarted+=
					new CRebexSync.EventSendMailStarted(moRebexSync_ESendMailStarted);
				oRebexSync.EDebugMsg+= 
					new CRebexSync.EventDebugMsg(moRebexSync_EDebugMsg);
				oRebexSync.EProgress+= 
					new CRebexSync.EventProgress(moRebexSync_EProgress);
                oRebexSync.ERewriteMailHeaders+= 
					new CRebexSync.EventRewriteMailHeaders(moRebexSync_ERewriteMailHeaders);
				if (fSendDirect)
					oRebexSync.ESendDirectDomainDone+= 
						new CRebexSync.EventSendDirectDomainDone(moRebexSync_ESendDirectDomainDone);
			}
			else
			{
				// Removal with a new delegate instance works because delegates compare by target
				// and method. Each removal sits in its own try so one failure does not skip the
				// rest.
				try
				{
					oRebexSync.ESendMailStarted-=
						new CRebexSync.EventSendMailStarted(moRebexSync_ESendMailStarted);
				}
				catch (Exception) {}
				//
				try
				{
					oRebexSync.EDebugMsg-= 
						new CRebexSync.EventDebugMsg(moRebexSync_EDebugMsg);
				}
				catch (Exception) {}
				//
				try
				{
					oRebexSync.EProgress-= 
						new CRebexSync.EventProgress(moRebexSync_EProgress);
				}
				catch (Exception) {}
                try
                {
                    oRebexSync.ERewriteMailHeaders -= 
                        new CRebexSync.EventRewriteMailHeaders(moRebexSync_ERewriteMailHeaders);
                }
                catch (Exception) { }
				if (fSendDirect)
					try
					{
						oRebexSync.ESendDirectDomainDone-= 
							new CRebexSync.EventSendDirectDomainDone(moRebexSync_ESendDirectDomainDone);
					}
					catch (Exception) {}
			}
		}

		/// <summary>
		/// Stores the DSN options the send actually used and saves the queue. SendMailMsgDone later
		/// tests bit 1 of this value.
		/// </summary>
		private void moRebexSync_ESendMailStarted(short shortDSN)
		{
			moMsgToSend.P_intDsnOptions= shortDSN;
			mOutDeQs.MWriteOutQXML(false);
		}

		/// <summary>
		/// Logs one line per destination domain in direct mode. Exceptions are swallowed so a
		/// logging problem cannot abort the send.
		/// </summary>
		private void moRebexSync_ESendDirectDomainDone(string strDomain, 
			string strSmtpServer4Domain, 
			bool fSuccess)
		{
			try
			{
				Thread.CurrentThread.CurrentUICulture= this.mcurrCult;
				//
				if (this.moMsgToSend != null)
					AddToLog(string.Format(Resources.OUTDEQ_DomainDone, 
						strDomain, 
						strSmtpServer4Domain, 
						fSuccess ? Resources.GEN_Success : Resources.GEN_Failed), 
						false, fSuccess ? 
							MessageStyle.Success : 
							MessageStyle.Stop);
			}
			catch (Exception) { }
		}

		/// <summary>
		/// Runs four independent rewrite steps, each in its own try: unique tag in the envelope
		/// sender, out-of-office anonymizing, unique tag in the From header, and real-name
		/// replacement. Results go back through the ref parameters.
		/// </summary>
		private void moRebexSync_ERewriteMailHeaders(ref string strEnvelopeFrom,
			ref bool fEnvelopeFromModified, 
			ref string strFromHeaderAddr, 
			ref string strFromHeaderDisplayName, 
			ref bool fFromHeaderModified, 
			ref string strReplaceInHdrs, ref 
            string strNewValInHdrs)
		{
			Thread.CurrentThread.CurrentUICulture= this.mcurrCult;
			//
			//Section: if active, UaC for Envelope From Tag Suffix
			string strMailFromAddr, strMailFromAddrPrev;
			try
			{
				//First remove brackets:
				strMailFromAddr= CInetMail.RemoveBrackets(strEnvelopeFrom);
				// Keeps the bracket-free address so the envelope text can be patched in place
				// after tag processing.
				strMailFromAddrPrev= strMailFromAddr;
				//then make unique tag processing:
				var fUniqueTagOK= 
					GenUtilC.CInetMail.CheckMakeUniqueTag(
					moOutgoing.P_strUniqueAddressTag, 
					ref strMailFromAddr);
				string strNewMailFromAddr;
				// The address is replaced only when tag processing reports success.
				if (fUniqueTagOK)
					strNewMailFromAddr= strMailFromAddr;
				else
					strNewMailFromAddr= string.Empty;
				//
				if (!string.IsNullOrEmpty(strNewMailFromAddr))
				{
					strEnvelopeFrom= 
						CUtil.ReplaceCaseInsensitive(strEnvelopeFrom, 
						strMailFromAddrPrev, strNewMailFromAddr);
					fEnvelopeFromModified= true;
				}
			}
			catch (Exception exc)
			{
				AddToLog(Resources.GEN_Error + ": Make-unique-tag check in " + 
					"Envelope MAIL FROM: " + 
					CUtil.RemoveAllCrLf(exc.Message), 
					false, MessageStyle.Stop);
				this.mOutDeQs.PSmtpErrorOccurred= true;
			}

			//OOF only-----------------
			if (moOutgoing.P_OofMakeAnonymous)
			{
				try
				{
					// For an out-of-office reply, the envelope becomes "<>" and the From header
					// address becomes postmaster at the same domain. The stored message's
					// P_MailFrom is also set to "<>".
					if (CheckIfOofReply(moMsgToSend.P_MessageSubject))
					{
						strEnvelopeFrom= "<>";
						fEnvelopeFromModified= true;
						//
						if (!string.IsNullOrEmpty(strFromHeaderAddr))
						{
							MakeFromAnonymous(ref strFromHeaderAddr);
							fFromHeaderModified= true;
						}
						//
						moMsgToSend.P_MailFrom= "<>";
						AddToLog(Resources.OUTDEQ_OofAddressRemoved,
							false, MessageStyle.Success);
					}
				}
				catch (Exception exc)
				{
					AddToLog(Resources.GEN_Error + 
						": Out-Of-Office reply check: " + 
						CUtil.RemoveAllCrLf(exc.Message),
						false, MessageStyle.Stop);
					this.mOutDeQs.PSmtpErrorOccurred= true;
				}
			}
			//OOF only-----------------

			//Section: if active, UaC for Header From Tag Suffix.
			//Can be for both dirs!
			var strFromHeaderAddrPrev= strFromHeaderAddr;
			// Stays empty unless a tag was stripped. Note that strFromHeaderAddrPrev was captured
			// after the out-of-office step, so it may already be the postmaster address.
			string strFromHeaderAddrWithoutTag= string.Empty;
			try
			{
				var fUniqueTagOK= 
					GenUtilC.CInetMail.CheckMakeUniqueTag(
					moOutgoing.P_strUniqueAddressTag, 
					ref strFromHeaderAddr);
				if (fUniqueTagOK)
				{
					//Unique tag found:
					strFromHeaderAddrWithoutTag= strFromHeaderAddr;
					fFromHeaderModified= true;
					if (moOptions.PfDebug)
						AddToLog(Resources.GEN_Debug +
							string.Format("Replaced Make-Unique-Tag (FROM: header): {0} => {1}",
							strFromHeaderAddrPrev, strFromHeaderAddrWithoutTag), 
							false, MessageStyle.Trace);
				}
			}
			catch (Exception exc)
			{
				AddToLog(Resources.GEN_Error + ": Check Make-Unique-Tag in From: header: " + 
					CUtil.RemoveAllCrLf(exc.Message),
					false, MessageStyle.Stop);
				this.mOutDeQs.PSmtpErrorOccurred= true;
			}

			try
			{
				//Section: Rewrite "gegenueber realer Adresse" - 
				//if active, rewrite real name in From: Header.
				//This is MAIL FROM-independent.
				if (moOutgoing.P_fRewriteRealNames &&
					moSmtpAddresses != null &&
					moSmtpAddresses.PList.Count > 0)
				{
					// Passes the header address as it was before tag stripping, together with the
					// stripped form, so entries for either can supply the display name.
					if (RewriteRealName(strFromHeaderAddrPrev,
							ref strFromHeaderDisplayName, 
							strFromHeaderAddrWithoutTag))
					{
						fFromHeaderModified= true;
						if (moOptions.PfDebug)
							AddToLog(Resources.GEN_Debug +
								string.Format("Rewrite real name in FROM: header: {0}",
									strFromHeaderDisplayName),
									false, MessageStyle.Trace);
					}
				}
			}
			catch (Exception exc)
			{
				AddToLog(Resources.GEN_Error + 
					": Rewrite real name in FROM: header: " + 
					CUtil.RemoveAllCrLf(exc.Message),
					false, MessageStyle.Stop);
				this.mOutDeQs.PSmtpErrorOccurred= true;
			}

			// Only when a tag was stripped does the wrapper receive an instruction to replace the
			// old header address with the stripped one throughout the headers.
			if (!string.IsNullOrEmpty(strFromHeaderAddrWithoutTag))
			{
				strReplaceInHdrs= strFromHeaderAddrPrev;
				strNewValInHdrs= strFromHeaderAddrWithoutTag;
			}
		}
		//-------------

		private void moRebexSync_EProgress(int intBytesSent)
		{
			// Each progress callback refreshes the owner's countdown. The status line is rewritten
			// at most once per second.
			try
			{
				Thread.CurrentThread.CurrentUICulture= this.mcurrCult;
				//
				this.mOutDeQs.MInitCountdown(null);
				//
				if (DateTime.Now - this.mLastProgress >= new TimeSpan(0, 0, 1))
				{
					WriteStatus(Resources.OUTDEQ_Status + " " + CUtil.ShowSize(intBytesSent));
					this.mLastProgress= DateTime.Now;
				}
			}
			catch (Exception) { }
		}

		/// <summary>
		/// Shown when debug is on or fAlways is set. Forced messages are errors or warnings
		/// according to fSetErrFlag, and errors raise the SMTP error flag; other messages are debug
		/// traces.
		/// </summary>
		private void moRebexSync_EDebugMsg(string strDebugText, 
			bool fAlways, 
			bool fSetErrFlag)
		{
			try
			{
				Thread.CurrentThread.CurrentUICulture= this.mcurrCult;
				//
				if (this.moOptions.PfDebug || fAlways)
				{
					string strPrefix;
					MessageStyle enuStyle;
					if (fAlways)
					{
						strPrefix= fSetErrFlag ? Resources.GEN_Error : Resources.GEN_Warning;
						enuStyle= fSetErrFlag ? 
							MessageStyle.Stop : 
							MessageStyle.Ignore;
					}
					else
					{
						strPrefix= Resources.GEN_Debug;
						enuStyle= MessageStyle.Trace;
					}
					//
					AddToLog(strPrefix + strDebugText, false, enuStyle);
					//
					if (fAlways)
					{
						if (fSetErrFlag)
							this.mOutDeQs.PSmtpErrorOccurred= true;
					}
				}
			}
			catch (Exception) { }
		}
		//---------

		public static CSmtpRelay MGetRelayEvenForEmptyReturnPath(
			COutgoing oOutgoing, COblavikSmtpMsg oOblavikMsg)
		{
			// When the envelope sender is empty, the relay is looked up by the header From address
			// instead. It returns null if that is empty too.
			string strReason;
			if (oOblavikMsg.MHasMailFromEmpty(out strReason))
			{
				//use the sender from MIME headers:
				var strFromHeader= oOblavikMsg.P_FromInMsg;
				if (string.IsNullOrEmpty(strFromHeader))
					return null;
				//
				return oOutgoing.P_SmtpRelays.M_GetRelay(strFromHeader);
			}
			else
				return oOutgoing.P_SmtpRelays.M_GetRelay(oOblavikMsg.P_MailFrom);
		}

		/// <summary>
		/// Tries four rules in a fixed order, and the first that applies wins: the recipient-count
		/// alternate server, a relay matched to the sender, direct delivery, then the default
		/// server with configured or per-sender credentials.
		/// </summary>
		private HowToSend CheckHowToSend(COblavikSmtpMsg oOblavikMsg,
			out string strSmtpServer,
			out int intToPort,
			out string strLogin,
			out string strPwd,
			out bool fAuth,
			out C_SmtpClient.SSLOption enuSSL)
		{
			//1) Recip count - based -------------------
			if (SwitchToAlt(oOblavikMsg))
			{
				// The alternate server is used with its own login and SSL settings.
				strSmtpServer= moOutgoing.P_strSendTo2;
				intToPort= moOutgoing.P_intSendToPort;
				strLogin= moOutgoing.P_strUsername2;
				strPwd= moOutgoing.P_strPassword2;
				fAuth= moOutgoing.P_fAuthLogin2;
				enuSSL= moOutgoing.P_enuUseSSL2;
				return HowToSend.ViaRelay;
			}

			//2) Relay - based -------------------
			if (this.moOutgoing.P_SmtpRelays != null &&
				this.moOutgoing.P_SmtpRelays.PList != null &&
				this.moOutgoing.P_SmtpRelays.PList.Count > 0)
			{
				//use sender address to try to find relay server:
				var oRelay= MGetRelayEvenForEmptyReturnPath(this.moOutgoing, oOblavikMsg);
				if (oRelay != null)
				{
					strSmtpServer= oRelay.P_Server;
					intToPort= oRelay.P_Port;
					enuSSL= oRelay.P_enumSslOption;
					//
					switch (oRelay.P_DoLogin)
					{
						case CSmtpRelay.DoLogin.Yes:
							strLogin= oRelay.P_Login;
							strPwd= oRelay.P_Pwd;
							fAuth= true;
							break;

						// Credentials come from a principal or sender account limited to the
						// relay's domain. If none is found, the message gets
						// ErrorMissingCredentials.
						case CSmtpRelay.DoLogin.POP3Connection:
							var oPop3Acct= SmtpConnectGetPop3Account(oOblavikMsg, oRelay.P_Domain);
							if (oPop3Acct == null)
							{
								strLogin= string.Empty;
								strPwd= string.Empty;
								fAuth= false;
								return HowToSend.ErrorMissingCredentials;
							}
							//
							strLogin= oPop3Acct.PPop3UserName;
							strPwd= oPop3Acct.PPop3Password;
							//
							fAuth= true;
							break;

						// Any other login setting means the relay is used without authentication.
						default:
							strLogin= string.Empty;
							strPwd= string.Empty;
							fAuth= false;
							break;
					}
					return HowToSend.ViaRelay;
				}
			}

			//Get Outgoing:SendDirect.
			//3) Direct Send - based -------------------
			if (moOutgoing.P_SendDirect)
			{
				strSmtpServer= string.Empty;
				strLogin= string.Empty;
				strPwd= string.Empty;
				enuSSL= moOutgoing.P_enuUseSSL;
				// Direct mode uses the default SMTP port for a plain connection.
				intToPort= CConfig.DefaultPort(C_SmtpClient.SSLOption.None,
					CConfig.EnumProtocol.SMTP);
				fAuth= false;
				return HowToSend.Direct;
			}
			//----------------

			//4) PMG providers account - based -------------------
			strSmtpServer= moOutgoing.P_strSendTo;
			enuSSL= moOutgoing.P_enuUseSSL;
			intToPort= moOutgoing.P_intSendToPort;
			fAuth= moOutgoing.P_fAuthLogin;
			if (!fAuth)
			{
				strLogin= string.Empty;
				strPwd= string.Empty;
				return HowToSend.ViaRelay;
			}
			else
			{
				// With individual login, the sender's account supplies the credentials. If none is
				// found, control falls through to ErrorMissingCredentials below.
				if (moOutgoing.P_fDoIndividualLogin)
				{
					var oPop3Acct= SmtpConnectGetPop3Account(oOblavikMsg, string.Empty);
					if (oPop3Acct != null)
					{
						strLogin= oPop3Acct.PPop3UserName;
						strPwd= oPop3Acct.PPop3Password;
						//
						return HowToSend.ViaRelay;
					}
				}
				else
				{
					strLogin= moOutgoing.P_strUsername;
					strPwd= moOutgoing.P_strPassword;
					//
					return HowToSend.ViaRelay;
				}
			}
			strLogin= string.Empty;
			strPwd= string.Empty;
			return HowToSend.ErrorMissingCredentials;
		}

		/// <summary>
		/// A threshold of 0 turns the switch off. For example, with a threshold of 50, a message
		/// with 51 recipients goes to the alternate server and one with 50 does not.
		/// </summary>
		private bool SwitchToAlt(COblavikSmtpMsg oOblavikMsg)
		{
			if (moOutgoing.P_lngSwitchToAltForRecips == 0)
				return false;
			//
			if (oOblavikMsg.P_RcptTo == null)
				return false;
			return (oOblavikMsg.P_RcptTo.Count > moOutgoing.P_lngSwitchToAltForRecips);
		}

		/// <summary>
		/// Get Pop3 Account that is either pertinent to the 
		/// sender's mime headers or that is designated 
		/// Principal SMTP Address in the PMG config file
		/// </summary>
		/// <param name="strDomainSelection">
		/// eg: only send via Network serverB for domain sales.com, 
		/// use that for EHLO and AUTH
		/// </param>
		private CPop3Account SmtpConnectGetPop3Account(
			COblavikSmtpMsg oOblavikMsg, 
			string strDomainSelection)
		{
			// Tries three sources in order: the entry for the envelope sender, the entry for the
			// header From address, then the first principal address that has a password and
			// matches the domain filter.
			CPop3Account oResult= null;
			//
			string strMailFrom;
			// The envelope lookup is skipped when the envelope sender is empty.
			var fSkipMailFromEmpty= oOblavikMsg.MHasMailFromEmpty(out strMailFrom);
			if (!fSkipMailFromEmpty)
			{
				var oAddr= moSmtpAddresses.FindItem(strMailFrom);
				if (oAddr != null)
				{
					//this may give a POP3 pwd 
					//or it may give a #SMTPSRV account,
					//both work with AUTH LOGIN.
					oResult= oAddr.P_SmtpLoginPop3Account;
				}
			}
			//
			if (oResult == null)
			{
				//if null, try with sender info from message headers:
				string strFromInMsg= oOblavikMsg.P_FromInMsg; 
				var oAddr= moSmtpAddresses.FindItem(strFromInMsg);
				if (oAddr != null)
				{
					oResult= oAddr.P_SmtpLoginPop3Account;
				}
			}

			if (oResult == null)
			{
				//if null, try with Principal SMTP Address of any domain:
				foreach (var oAddr in moSmtpAddresses.PList)
				{
					if (oAddr.P_fIsPrincipalSmtpAddress &&
						oAddr.P_SmtpCredStatus == CSmtpAddress.SmtpCred.YesHasPassword)
					{
						// An empty filter accepts any domain. Otherwise the address must end with
						// "@" plus the filter, ignoring case, so a subdomain of the filter does
						// not match.
						if (string.IsNullOrEmpty(strDomainSelection) ||
							oAddr.P_strSmtpAddress.EndsWith("@" + strDomainSelection,
							StringComparison.InvariantCultureIgnoreCase))
						{
							oResult= oAddr.P_SmtpLoginPop3Account;
							break;
						}
					}
				}
			}

			return oResult;
		}

		/// <summary>
		/// Returns whether the disconnect succeeded. Failures are logged only in debug mode, while
		/// exceptions are always logged and set both owner flags.
		/// </summary>
		private bool SmtpDisconnect(CRebexSync oRebexSync)
		{
			try
			{
				string strErrMsg;
				if (oRebexSync.M_Disconnect(out strErrMsg))
				{
					if (moOptions.PfDebug)
						AddToLog(Resources.GEN_Debug + "Disconnected from SMTP server.",
							false, MessageStyle.Trace);
					return true;
				}
				else
				{
					if (moOptions.PfDebug)
						AddToLog(Resources.GEN_Debug + Resources.GEN_Error + 
							string.Format("Error disconecting from SMTP server: {0}",
							CUtil.RemoveAllCrLf(strErrMsg)),
							false, MessageStyle.Trace);
					return false;
				}
			}
			catch (Exception exc)
			{
				AddToLog(Resources.GEN_Error +
					string.Format("Unexpected error disconecting from SMTP server, ex: {0}",
					CUtil.RemoveAllCrLf(exc.Message)), 
					false, MessageStyle.Stop);

				this.mOutDeQs.PGenErrorOccurred= true;
				this.mOutDeQs.PSmtpErrorOccurred= true;
				return false;
			}
		}

		/// <summary>
		/// With no stored results, every recipient is pending. Otherwise a recipient is pending
		/// when its stored reply is empty or parses as temporary; results must line up with
		/// P_RcptTo by index. For example, replies ["250 ok", "451 later", ""] leave the second and
		/// third recipients pending.
		/// </summary>
		private static string[] ExtractRcptsToDo(COblavikSmtpMsg oOblavikMsg,
			out bool fArrOutEmpty)
		{
			if (oOblavikMsg.P_RcptToResult == null ||
				oOblavikMsg.P_RcptToResult.Count == 0)
			{
				fArrOutEmpty= false;
				oOblavikMsg.P_RcptTo2Notify= oOblavikMsg.P_RcptTo;
				return oOblavikMsg.P_RcptTo.ToArray();
			}
			var arrResult= new List<string>();
			//
			//populate the array of recipients that need
			//to be sent to:
			for (var i= 0; i < oOblavikMsg.P_RcptToResult.Count; i++)
			{
				bool fTempError;
				CInetMail.GetReplyCode(oOblavikMsg.P_RcptToResult[i], out fTempError);
				if (fTempError ||
					string.IsNullOrEmpty(oOblavikMsg.P_RcptToResult[i]))
					arrResult.Add(oOblavikMsg.P_RcptTo[i]);
			}
			//
			//return the array of Rcpts that still need to be sent to,
			//or report there are none.
			if (arrResult.Count > 0)
			{
				fArrOutEmpty= false;
				//don't mess with Rcpt/Result:
				oOblavikMsg.P_RcptTo2Notify= arrResult;
				return arrResult.ToArray();
			}
			else
			{
				// No pending recipients: the flag is set, and both the notify list and the return
				// value are null.
				fArrOutEmpty= true;
				oOblavikMsg.P_RcptTo2Notify= null;
				return null;
			}
		}
		
		#region WriteToFile methods - log messages, get progress
		/// <summary>
		/// Tags every log line with this worker's task number.
		/// </summary>
		private void AddToLog(string strText, bool fAddToPrev, MessageStyle messStyle)
		{
			this.mOutDeQs.MAddToLog(this.mintTaskNumber, strText, fAddToPrev, messStyle);
		}
		private void WriteStatus(string strMsg)
		{
			this.mOutDeQs.MWriteStatus(strMsg);
		}
		#endregion WriteToFile methods - log messages, get progress
		
		/// <summary>
		/// return true if subject of message Yet to Send
		/// matches any of those in lst of PROM:OOF Prefixes 
		/// from config.xml, so that sender can be anonymized.  
		/// </summary>
		private bool CheckIfOofReply(string strMsgSubject)
		{
			// Returns true when any configured prefix matches the subject under wildcard rules. An
			// empty list gives false, and errors are logged and also give false.
			try
			{
				if (moOutgoing.P_OofPrefix == null ||
					moOutgoing.P_OofPrefix.Length == 0)
					return false;
				//
				foreach (var strOofPrefix in moOutgoing.P_OofPrefix)
				{
					if (CUtil.StringStartswithWCard(strOofPrefix, strMsgSubject))
						return true;
				}
				//
				return false;
			}
			catch (Exception exc)
			{
				AddToLog(Resources.GEN_Error +
					": OOF Prefix check: " +
					CUtil.RemoveAllCrLf(exc.Message),
					false, MessageStyle.Stop);
				return false;
			}
		}

		/// <summary>
		/// Keeps the domain after "@" and prefixes it with postmaster. An address with nothing
		/// after "@" becomes "&lt;&gt;".
		/// </summary>
		private void MakeFromAnonymous(ref string strAddr)
		{
			var stsAnm= strAddr;
			CUtil.Token(ref stsAnm, "@");
			if (string.IsNullOrEmpty(stsAnm))
				strAddr= "<>";
			else
				strAddr= "postmaster@" + stsAnm;
		}

		/// <summary>
		/// When a stripped form exists, the tagged address's entry wins if it has real-name
		/// rewriting on; otherwise the stripped form's entry is used. A matching entry with
		/// rewriting on supplies the new display name.
		/// </summary>
		private bool RewriteRealName(string strSmtpAddr, 
			ref string strSmtpAddrDisplayName,
			string strSmtpAddrWithoutTag)
		{
			CSmtpAddress oSmtpAddress;
			if (string.IsNullOrEmpty(strSmtpAddrWithoutTag))
				oSmtpAddress= this.moSmtpAddresses.FindItem(strSmtpAddr);
			else
			{
				//I would rather use the w/o tag version, too,
				//but an entry without tag and without xRewRN
				//should not override a(n indicated by key) result with a tag.
				oSmtpAddress= this.moSmtpAddresses.FindItem(strSmtpAddr);
				if (oSmtpAddress == null)
				{
					oSmtpAddress= this.moSmtpAddresses.FindItem(strSmtpAddrWithoutTag);
				}
				else if (!oSmtpAddress.P_fRewriteRealName)
					oSmtpAddress= this.moSmtpAddresses.FindItem(strSmtpAddrWithoutTag);
			}
			//
			if (oSmtpAddress != null && oSmtpAddress.P_fRewriteRealName)
			{
				strSmtpAddrDisplayName= oSmtpAddress.P_strRewriteRealName;
				return true;
			}
			else
				return false;
		}

		#region Smtp Connect, Options
		/// <summary>
		/// Copies outgoing options onto the client once per worker. The message-specific chunking
		/// choice is made again before each send.
		/// </summary>
		private void SmtpClientPrep(C_SmtpClient oSmtpClient)
		{
			//Added Rewrite-Real-Name config PROM:Outgoing:, 20Mar12
			oSmtpClient.PstrMakeUniqueTag= this.moOutgoing.P_strUniqueAddressTag;
			oSmtpClient.PfMakeUniqueTagCheckInSenderDomainOnly= 
				this.moOutgoing.P_fUniqueAddressTag_InSenderDomainOnly;
			oSmtpClient.PfRewriteFromDisplayname= 
				this.moOutgoing.P_fRewriteRealNames;
			//
			//allow/disallow chunking (ie when pmgconfig group Outgoing
			//does not check off chunking)
			oSmtpClient.PfEnableChunking= this.moOutgoing.P_fEnableChunking;
			//
			//
			oSmtpClient.PSslAllowAllSuites= moOptions.PAllowAllSslCipherSuites;
            oSmtpClient.PSslAllowAllVersions= moOptions.PAllowAllSslVersions;
			//.PSslMinVersion, PSslMaxVersion - defaults ok
			//
			this.mfSmtpTrace2= this.moOutgoing.P_SmtpTrace2;
			if (this.mfSmtpTrace2 && 
				!string.IsNullOrEmpty(this.moOutgoing.P_SmtpTraceFile2))
			{
				var stsSmtpTraceFile2= this.moOutgoing.P_SmtpTraceFile2;
				//
				long lngLen;
				// Tracing stays on only when the trace file passes the size check. Otherwise it is
				// disabled and the current file size is logged.
				this.mfSmtpTrace2=
					CServiceHost.MCheckFileTrace(stsSmtpTraceFile2, out lngLen);
				if (this.mfSmtpTrace2)
				{
					oSmtpClient.PTraceOption= C_SmtpClient.TraceOption.File;
					oSmtpClient.PTraceFile= stsSmtpTraceFile2;
				}
				else
				{
					oSmtpClient.PTraceOption= C_SmtpClient.TraceOption.None;
					AddToLog(string.Format("SMTP outgoing trace option has been disabled [{0}]. " +
						"Excessive trace file size: {1}",
						this.mintTaskNumber, CUtil.ShowSize(lngLen)),
						false, MessageStyle.Stop);
				}
			}
			else
				oSmtpClient.PTraceOption= C_SmtpClient.TraceOption.None;
		}

		private void SmtpClientSmtpTraceOption(C_SmtpClient oSmtpClient)
		{
		}
		#endregion Smtp Connect, Options
		//END METHODS
	}
}
