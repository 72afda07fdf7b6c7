/*
 * Wraps an event-driven SMTP client and a POP3 account object so callers can connect, send,
 * disconnect or send a message collection as blocking calls. Each public method creates a fresh
 * ManualResetEvent, starts the library operation and then waits. The matching completion handler
 * stores its outcome in fields and sets that event, and the method reads those fields after
 * WaitOne returns. Sends also run a System.Timers.Timer watchdog which, unless progress events
 * keep restarting it, sets the same event with a failure result. Connect, send, disconnect and the
 * watchdog all write mstrErrMsg, so overlapping operations on one instance would overwrite each
 * other's outcome.
 */
using System;
using System.Collections.Generic;
using RenroLin;
using System.Security.Authentication;
using System.Threading;
using Pmg.Service.Properties;
using System.Net.Sockets;
using TalneFen;
using System.Net.Security;
using System.Timers;

namespace Pmg.Service
{
    // CRebexSync - allows synchronous use of Async Smtp & Pop Class
	public class CRebexSync
    {
        /// <summary>
        /// Set only by the first constructor. An instance built from a POP3 account leaves this
        /// null, so only MSendMessages works on it, and the SMTP methods need an instance built
        /// from a client.
        /// </summary>
        private RenroLin.C_SmtpClient moSmtpCli;
        /// <summary>
        /// Set only by the second constructor, so MSendMessages needs an instance created from a
        /// POP3 account.
        /// </summary>
        private RenroLin.C_Pop3AccountRebex moPop3Account;

        // watchdog and timeout of send
        private System.Timers.Timer mtimWatchDog;

        // connect
        private ManualResetEvent mWaitforEventConnect;
        /// <summary>
        /// The completion handler writes these outcome fields before it sets its event, and the
        /// waiting method reads them only after WaitOne returns true.
        /// </summary>
        private bool mfConnected;
        private string mstrErrMsg;
        private string mstrLoginMethod;

        // send
        private ManualResetEvent mWaitforEventSend;
        private bool mfOKSend;
        /// <summary>
        /// Hold the event and message the watchdog uses when it fires. WatchDogStart records them
        /// so mtimWatchDog_Elapsed reports through whichever wait is active.
        /// </summary>
        private ManualResetEvent mreseteventForWatchDog;
        private string mstrErrMsgForWatchDog;

        // Disconnect
        private ManualResetEvent mWaitforEventDisconnect;

        // SendMsgs
        private List<CSendResult> mSendResults;
        /// <summary>
        /// The SendMsgs fields are rebuilt at the start of each MSendMessages call and filled by
        /// the POP3 account's handlers while that call waits.
        /// </summary>
        private ManualResetEvent mWaitforEventSendMessages;
        private List<string> mlistRejectedRecipientErrMsg;
        private string mstrSendMsgsDoneErrMsg;


        /// <summary>
        /// Subscribes to every SMTP client event; the rewrite-headers, direct-domain, progress and
        /// debug events are passed on through this class's own events.
        /// </summary>
        public CRebexSync(RenroLin.C_SmtpClient oSmtpCli)
        {
            moSmtpCli = oSmtpCli;
            moSmtpCli.EConnectDone += new C_SmtpClient.EConnectDoneEventHandler(moSmtpCli_EConnectDone);
            moSmtpCli.EDisconnectDone += new C_SmtpClient.EDisconnectDoneEventHandler(moSmtpCli_EDisconnectDone);
            moSmtpCli.ESendMsgDone += new C_SmtpClient.ESendMsgDoneEventHandler(moSmtpCli_ESendMsgDone);
            moSmtpCli.ERewriteMailHeaders += new C_SmtpClient.ERewriteMailHeadersEventHandler(moSmtpCli_ERewriteMailHeaders);
            moSmtpCli.ESendDirectDomainDone += new C_SmtpClient.ESendDirectDomainDoneEventHandler(moSmtpCli_ESendDirectDomainDone);
            moSmtpCli.EProgress += new C_SmtpClient.EProgressEventHandler(moSmtpCli_EProgress);
            moSmtpCli.EDebugMsg += new C_SmtpClient.EDebugMsgEventHandler(moSmtpCli_EDebugMsg);
        }

        public CRebexSync(RenroLin.C_Pop3AccountRebex oPop3Account)
        {
            moPop3Account = oPop3Account;
            moPop3Account.ESmtpRejectedRecipient += new C_Pop3AccountRebex.ESmtpRejectedRecipientEventHandler(moPop3Account_ESmtpRejectedRecipient);
            moPop3Account.ESendMsgDone += new C_Pop3AccountRebex.ESendMsgDoneEventHandler(moPop3Account_ESendMsgDone);
            moPop3Account.ESendMsgsDone += new C_Pop3AccountRebex.ESendMsgsDoneEventHandler(moPop3Account_ESendMsgsDone);
        }

        /// <summary>
        /// Returns true only when the library accepted the request, the done event arrived within
        /// the wait and it reported a connection; strLoginMethod then holds the method that event
        /// reported.
        /// </summary>
        public bool M_Connect(string strHelo, string strServer, int intPort, C_SmtpClient.SSLOption enuUseSSL, string strLogin, string strPwd, C_SmtpClient.LannetraSmtpAuthentication enuSmtpAuth, int intTimeout, out string strLoginMethod, out string strErrMsg)
        {
            strErrMsg = string.Empty;
            mstrLoginMethod = string.Empty;

            strLoginMethod = string.Empty;
            mfConnected = false;

            // Created before the library call, so a completion raised during moSmtpCli.M_Connect
            // itself still finds an event to set and is not lost.
            mWaitforEventConnect = new ManualResetEvent(false);
            if (moSmtpCli.M_Connect(strHelo, strServer, intPort, enuUseSSL, strLogin, strPwd, enuSmtpAuth, intTimeout, ref strErrMsg))
            {
                // The wait is one second longer than the library timeout: for intTimeout 20 it
                // waits 21000 ms, so a library-side timeout normally reports through EConnectDone
                // first.
                bool fMRETimeout = !mWaitforEventConnect.WaitOne((intTimeout + 1) * 1000);
                // add extra 1 secs to the connect timeout. The watchdog should be set to expire.
                if ( fMRETimeout ) // allow for watchdog timeout
                { 
                    strErrMsg = "Timeout connecting to SMTP server (MRE)";
                    return false;
                }
                else if (mfConnected == false)
                {
                    strErrMsg = mstrErrMsg;
                    return false;
                }
                else
                {
                    strLoginMethod = mstrLoginMethod;
                    return true;
                }
            }
            else
            {
                // The library refused to start, so its own message is returned with " (sync)"
                // appended to show which path failed.
                strErrMsg = strErrMsg + " (sync)";
                return false;
            }
        }

        /// <summary>
        /// All three values are stored before Set, so M_Connect sees a complete result once it
        /// wakes.
        /// </summary>
        private void moSmtpCli_EConnectDone(bool fConnected, string strLoginMethod, string strMsg)
        {
            mfConnected = fConnected;
            mstrErrMsg = strMsg;
            mstrLoginMethod = strLoginMethod;
            mWaitforEventConnect.Set();
        }

        #region Send Action Event
        /// <summary>
        /// Raised just after a send has started, with the DSN value the library may have updated
        /// through its ref parameter.
        /// </summary>
        public event EventSendMailStarted ESendMailStarted;
        public delegate void EventSendMailStarted(Int16 shortDSN);
        #endregion


        #region RewriteMailHeaders Event
        public event EventRewriteMailHeaders ERewriteMailHeaders;
        public delegate void EventRewriteMailHeaders(ref string strEnvelopeFrom, ref bool fEnvelopeFromModified, ref string strFromHeaderAddr, ref string strFromHeaderDisplay, ref bool fFromHeaderModified, ref string strReplaceInHdrs, ref string strNewValInHdrs);
        #endregion RewriteMailHeaders Event

        #region SendDirectDomainDone Event
        public event EventSendDirectDomainDone ESendDirectDomainDone;
        public delegate void EventSendDirectDomainDone(string strDomain, string strSmtpServer4Domain, bool fSuccess);
        #endregion SendDirectDomainDone Event

        #region DebugMsg Event
        public event EventDebugMsg EDebugMsg;
        public delegate void EventDebugMsg(string strDebugText, bool fAlways, bool fSetErrFlag);
        #endregion DebugMsg Event

        #region Progress Event
        public event EventProgress EProgress;
        public delegate void EventProgress(int intBytesSent);
        #endregion Progress Event

        /// <summary>
        /// Returning true means only that the library started the send; the outcome is in
        /// fSendResult, and when that is false strErrMsg holds the library, watchdog or timeout
        /// message. Returning false means nothing was started and strErrMsg carries the library's
        /// reason.
        /// </summary>
        public bool M_Send(string strMsgFileName, string strFrom, string[] arrRcptTo,  int intTimeout_sec, ref short intDsn, out string strErrMsg, out bool fSendResult)
        {
            strErrMsg = string.Empty;
            mstrErrMsg = string.Empty;

            mWaitforEventSend = new ManualResetEvent(false);
            if (moSmtpCli.M_Send(strMsgFileName, strFrom, ref arrRcptTo,  intTimeout_sec, ref intDsn, ref strErrMsg))
            {
                // Started after the library call, so the watchdog covers only the running send. It
                // fires after intTimeout_sec + 1 seconds unless EProgress restarts it.
                WatchDogStart(intTimeout_sec, mWaitforEventSend, "Timeout sending message (WDog)");

                if (ESendMailStarted != null)
                { ESendMailStarted(intDsn); }

                // This limit is intTimeout_sec * 60000 ms, which is 1,800,000 ms for 30. The
                // watchdog, at 31 s, is what normally ends a stalled send, and this wait is the
                // backstop.
                bool fMRETimeout = !mWaitforEventSend.WaitOne(intTimeout_sec * 60000);

                // Stops and unhooks the timer once the wait is over, whichever side ended it.
                WatchDogStop();

                if ( fMRETimeout )
                { 
                    strErrMsg = "Timeout sending message (MRE)";
                    fSendResult = false; // NOT sure should be mfOKSend but probably CRASHED, so give it a chance again
                    // This will cause OutDeq to reconnect
                }
                else
                {
                    // When the watchdog ended the wait, mfOKSend is false and mstrErrMsg holds
                    // "Timeout sending message (WDog)", which is returned here.
                    if (mfOKSend == false)
                    { strErrMsg = mstrErrMsg; }
                    fSendResult = mfOKSend;
                }

                return true;
            }
            else
            {
                fSendResult = false;
                return false;
            }
        }

        /// <summary>
        /// Same return contract as M_Send. Here the library also reports each recipient domain and
        /// the server used for it through ESendDirectDomainDone.
        /// </summary>
        public bool M_SendDirect(string strHelo, string strMsgFileName, string strFrom, string[] arrRcptTo, RenroLin.C_SmtpClient.SSLOption enuSSL, int intTimeout_sec, ref short intDsn, out string strErrMsg, out bool fSendResult)
        {
            strErrMsg = string.Empty;
            mstrErrMsg = string.Empty;

            mWaitforEventSend = new ManualResetEvent(false);
            if (moSmtpCli.M_SendDirect(strHelo, strMsgFileName, strFrom, ref arrRcptTo, enuSSL, intTimeout_sec, ref intDsn, ref strErrMsg))
            {
                WatchDogStart(intTimeout_sec, mWaitforEventSend, "Timeout sending message (WDog)");
                
                if (ESendMailStarted != null)
                { ESendMailStarted(intDsn); }

                // Only the backstop wait is raised to at least 60, which gives 3,600,000 ms. The
                // watchdog has already started with the caller's value, so for 20 it still fires
                // after 21 s.
                if (intTimeout_sec < 60)
                { intTimeout_sec = 60; } // mx lookup sometimes time out 
                bool fMRETimeout = !mWaitforEventSend.WaitOne(intTimeout_sec * 60000);

                WatchDogStop();

                if (fMRETimeout)
                {
                    strErrMsg = "Timeout sending message (MRE)";
                    fSendResult = false; // NOT sure should be mfOKSend but probably CRASHED, so give it a chance again
                    // This will cause OutDeq to reconnect
                }
                else
                {
                    if (mfOKSend == false)
                    { strErrMsg = mstrErrMsg; }
                    fSendResult = mfOKSend;
                }

                return true;
            }
            else
            {
                fSendResult = false;
                return false;
            }
        }

        /// <summary>
        /// Each call creates a new timer and records which event and message it should use.
        /// AutoReset is left at its default of true, so the timer ticks every interval until
        /// WatchDogStop.
        /// </summary>
        private void WatchDogStart(int intTimeout_sec, ManualResetEvent reseteventForWatchDog, string strErrMsgForWatchDog)
        {
            mreseteventForWatchDog = reseteventForWatchDog;
            mstrErrMsgForWatchDog = strErrMsgForWatchDog;

            mtimWatchDog = new System.Timers.Timer();
            mtimWatchDog.Elapsed += new ElapsedEventHandler(mtimWatchDog_Elapsed);
            // For intTimeout_sec 30 the interval is 31000 ms.
            mtimWatchDog.Interval = (intTimeout_sec+1) * 1000; // add a second
            mtimWatchDog.Start();
        }

        /// <summary>
        /// Does nothing if no watchdog was ever started; otherwise it unhooks the handler, so the
        /// stopped timer no longer reaches this instance.
        /// </summary>
        private void WatchDogStop()
        {
            if ( mtimWatchDog == null ) { return; }

            mtimWatchDog.Elapsed -= new ElapsedEventHandler(mtimWatchDog_Elapsed);
            mtimWatchDog.Stop();
        }

        /// <summary>
        /// Stop followed by Start restarts the interval count, so each progress report gives the
        /// send a full new interval, for example another 31 s for a 30 s timeout.
        /// </summary>
        private void WatchDogReset()
        {
            if (mtimWatchDog == null) { return; }
            mtimWatchDog.Stop();
            mtimWatchDog.Start();
        }

        /// <summary>
        /// Runs on a thread-pool thread. It fakes a failed completion so the blocked M_Send or
        /// M_SendDirect wakes and reports the watchdog message.
        /// </summary>
        private void mtimWatchDog_Elapsed(object sender, ElapsedEventArgs e)
        {
            mstrErrMsg = mstrErrMsgForWatchDog;
            mfOKSend = false;
            mreseteventForWatchDog.Set();
        }

        private void moSmtpCli_ESendDirectDomainDone(string strDomain, string strSmtpServer4Domain, bool fSuccess)
        {
            if (ESendDirectDomainDone != null)
            { ESendDirectDomainDone(strDomain, strSmtpServer4Domain, fSuccess); }
        }

        /// <summary>
        /// Arguments pass by ref, so values a subscriber changes go back to the SMTP client; with
        /// no subscriber they come back unchanged.
        /// </summary>
        private void moSmtpCli_ERewriteMailHeaders(ref string strEnvelopeFrom, ref bool fEnvelopeFromModified, ref string strFromHeaderAddr, ref string strFromHeaderDisplayName, ref bool fFromHeaderModified, ref string strReplaceInHdrs, ref string strNewValInHdrs)
        {
            if (ERewriteMailHeaders != null)
            { ERewriteMailHeaders(ref strEnvelopeFrom, ref fEnvelopeFromModified, ref strFromHeaderAddr, ref strFromHeaderDisplayName, ref fFromHeaderModified, ref strReplaceInHdrs, ref strNewValInHdrs); }
        }

        /// <summary>
        /// Real completion of a send: it writes the outcome, then releases the waiting caller.
        /// </summary>
        private void moSmtpCli_ESendMsgDone(bool fOK, string strErrMsg)
        {
            mstrErrMsg = strErrMsg;
            mfOKSend = fOK;
            mWaitforEventSend.Set();
        }

        private void moSmtpCli_EDebugMsg(string strDebugText, bool fAlways, bool fSetErrFlag)
        { if (EDebugMsg != null) { EDebugMsg(strDebugText, fAlways, fSetErrFlag); } }

        private void moSmtpCli_EProgress(int lngBytesSent)
        {
            // Progress counts as activity for the watchdog, so a long upload is not cut off while
            // bytes are still moving.
            WatchDogReset(); // reset watchdog here because we could be uploading large file
            if (EProgress != null) { EProgress(lngBytesSent); }
        }

        /// <summary>
        /// Waits a fixed 61000 ms for EDisconnectDone. On success, strErrMsg carries the server's
        /// response text from that event rather than an error.
        /// </summary>
        public bool M_Disconnect(out string strErrMsg)
        {
            strErrMsg = string.Empty;
            mWaitforEventDisconnect = new ManualResetEvent(false);
            if (moSmtpCli.M_Disconnect(ref strErrMsg))
            {
                bool fMRETimeout = !mWaitforEventDisconnect.WaitOne(61000);
                if (fMRETimeout)
                { 
                    strErrMsg = "Timeout disconnecting from SMTP server (MRE)";
                    return false;
                }
                else
                {
                    strErrMsg = mstrErrMsg;
                    return true;
                }
            }
            else
            {
                strErrMsg = mstrErrMsg;
                return false;
            }
        }

        /// <summary>
        /// The server response is kept in mstrErrMsg, which M_Disconnect returns.
        /// </summary>
        private void moSmtpCli_EDisconnectDone(bool fOK, string strServerResponse)
        {
            mstrErrMsg = strServerResponse;
            mWaitforEventDisconnect.Set();
        }


        #region moSendMessages
        // here we wrap the asynchronous CRex library into a synchronous one. This is more work, but it
        // is needed to preserve PMG's code (since it's based on synchronous CRex).

        #region CSendResult Const
        public class CSendResult
        {
            /// <summary>
            /// Immutable record of one message reported by the POP3 account: its success flag, the
            /// number given with it and the server response.
            /// </summary>
            public CSendResult(bool fOK, int intNbMsg, string strServerResponse)
            {
                POk = fOK;
                PNbMsg = intNbMsg;
                PServerResponse = strServerResponse;
            }

            public bool POk
            {get; private set; }

            public int PNbMsg
            {get; private set; }

            public string PServerResponse
            {get; private set; }
        }
        #endregion CSendResult Const

        /// <summary>
        /// Returns true once ESendMsgsDone arrives within intTimeoutSecs + 1 seconds, even if that
        /// event reported failure, in which case strSendMsgsDoneErrMsg is non-empty. On timeout it
        /// returns false but still hands back the partial result lists. If the account refused to
        /// start, strErrMsgSync holds its reason and both lists are null.
        /// </summary>
        public bool MSendMessages(CInternalMailServer oInternalMailsrv, int intTimeoutSecs, out string strErrMsgSync, out List<string> listRejectedRecipientErrMsg, out List<CSendResult> oSendResults, out string strSendMsgsDoneErrMsg)
        {
            // set event ESendMsgDone Fired when message sent

            mSendResults = new List<CSendResult>();
            strErrMsgSync = string.Empty;
            mlistRejectedRecipientErrMsg = new List<string>();
            mstrSendMsgsDoneErrMsg = string.Empty;

            mWaitforEventSendMessages = new ManualResetEvent(false);
            if (moPop3Account.M_SendMsgColl(
                 oInternalMailsrv.P_strSendIncomingTo, oInternalMailsrv.P_intSendIncomingToPort, 
                 oInternalMailsrv.P_enumUseSSL, oInternalMailsrv.P_strSmtpLogin,oInternalMailsrv.P_strSmtpPwd, oInternalMailsrv.P_enumSmtpAuth, intTimeoutSecs, ref strErrMsgSync))
            {
                // For intTimeoutSecs 60 the wait is 61000 ms.
                bool fMRETimeout = !mWaitforEventSendMessages.WaitOne((intTimeoutSecs + 1) * 1000);
                // add extra 1 secs to the connect timeout. The watchdog should be set to expire.
                listRejectedRecipientErrMsg = mlistRejectedRecipientErrMsg;
                // These are the same list objects the handlers fill, returned as they stand at
                // this point.
                oSendResults = mSendResults;
                if ( fMRETimeout ) // allow for watchdog timeout
                { 
                    strSendMsgsDoneErrMsg = string.Empty;
                    strErrMsgSync = "Timeout sending messages to SMTP server (MRE)";
                    return false;
                }
                else
                {
                    strSendMsgsDoneErrMsg = mstrSendMsgsDoneErrMsg;
                    return true;
                }
            }
            else
            {
                // not much can be said here as we did not attempt to do anything (uses callback which gives some results)
                oSendResults = null;
                listRejectedRecipientErrMsg = null;
                strSendMsgsDoneErrMsg = string.Empty;
                return false;
            }
        }

        private void moPop3Account_ESmtpRejectedRecipient(string strRecip, string strResp)
        {
            // Adds one line per rejected recipient, in the order the account reports them.
            mlistRejectedRecipientErrMsg.Add(string.Format("- Problem when sending notification. Recipient {0} rejected: {1}", strRecip, strResp));
        }

        private void moPop3Account_ESendMsgDone(bool fOK, int intNb, string strServerResponse)
        {
            // called when a msg is sent.
            mSendResults.Add(new CSendResult(fOK, intNb, strServerResponse));
        }

        /// <summary>
        /// Only a failure produces text. A failure after 3 messages gives "- Problem when sending
        /// notification. (total sent: 3): " followed by the account's message, while success leaves
        /// the string empty.
        /// </summary>
        private void moPop3Account_ESendMsgsDone(bool fOK, int intTotalSent, string strErrMsg)
        {
            if (fOK == false)
            { mstrSendMsgsDoneErrMsg = string.Format("- Problem when sending notification. (total sent: {0}): {1}", intTotalSent, strErrMsg); }
            mWaitforEventSendMessages.Set();
        }
        #endregion moSendMessages

    }
}
