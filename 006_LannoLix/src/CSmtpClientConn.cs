/*
 * Acts as the receiving side of an SMTP dialog on one accepted TCP connection: it reads bytes,
 * answers each command through a state machine and, when configured, writes each message body to a
 * queue file. MServe is the entry point. It asks the host through ESMTPConnectionRequest whether
 * to accept, then greets or refuses. After that it keeps reading the socket and passing the text
 * to M_ReceiveData until the peer closes, a read fails or processing throws. M_ReceiveData appends
 * to the shared mstrBuf, and GetDataFromBuffer drains it line by line into AnalyzeData, which
 * replies through DoReply and M_SendData. Every read and send restarts a one-shot inactivity timer
 * that closes the socket when it fires. The out parameters of EMailFromReceived and
 * EMessageReceived decide the replies to MAIL FROM and to the end of a message, and menumState
 * moves from Connected to ChannelOpen, MailFromOK, RcptToOK and DataTransfer, then back to
 * ChannelOpen after each message or RSET.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Timers;
using Microsoft.VisualBasic;
using TalneFen;
using System.Threading;

using GenUtilC;

namespace LannoLix
{
    /// <summary>
    /// One instance carries the dialog state of a single connection; MServe runs the whole session
    /// on the calling thread and returns only when the connection has ended.
    /// </summary>
    internal class CSmtpClientConn
    {
        const string KEY_Size = "KEY_Size";
        const string PRODUCT_NAME = "BELBEDOR MailGate";
        /// <summary>
        /// Sent as soon as the host accepts the connection, before anything is read from the
        /// client.
        /// </summary>
        const string MSG_Greeting = "220 BELBEDOR MailGate ESMTP server ready\r\n";
        const string MSG_Closing = "221 BELBEDOR MailGate ESMTP server closing transmission channel\r\n";
        const string MSG_OK = "250 ";
        const string MSG_OK252 = "252 ";
        const string MSG_OkReply = "250 OK\r\n";
        const string MSG_Ok252Reply = "252 Cannot VRFY user, but will accept message\r\n";
        const string MSG_HeloReply = "250 BELBEDOR.MailGate\r\n";
        const string MSG_SendData = "354 Start mail input; end with <CRLF>.<CRLF>\r\n";
        const string MSG_SyntaxError = "500 Syntax error, command unrecognized\r\n";
        const string MSG_NotImplemented = "502 Command not implemented\r\n";
        const string MSG_BadSequence = "503 Bad sequence of commands\r\n";
        const string MSG_TooBig = "552 message exceeds fixed maximum message size\r\n";
        /// <summary>
        /// Both placeholders are filled with CUtil.ShowSize of the size the client announced and of
        /// the maximum the host returned.
        /// </summary>
        const string MSG_TooBigWithParm = "552 message size {0} exceeds maximum size ({1}).\r\n";
        const string MSG_Refused552 = "552 Relaying denied.\r\n";
        const string MSG_Forbidden552 = "552 Outgoing mail not allowed.\r\n";
        /// <summary>
        /// The placeholder receives the sender address parsed from the MAIL FROM line, without its
        /// angle brackets.
        /// </summary>
        const string MSG_RefusedNoSmtpLogin = "552 Outgoing mail not allowed. No login credentials available for {0}\r\n";
        const string MSG_Unavailable = "421 Service not available\r\n";
        const string MSG_InsuffStorage = "452 Requested action not taken: insufficient system storage\r\n";
        const string MSG_Abort = "451 Requested action aborted: error in processing\r\n";
        /// <summary>
        /// Sent instead of the greeting when the connection request is refused; MServe then skips
        /// the read loop entirely.
        /// </summary>
        const string MSG_Refused = "421 Service unavailable. Connection closed. Relaying denied.\r\n";
        /// <summary>
        /// Matched with a case-insensitive StartsWith, and the trailing space is part of the match,
        /// so a bare "HELO" with no domain falls through to the syntax error reply.
        /// </summary>
        const string CMD_Helo = "Helo ";
        const string CMD_EHelo = "EHLO ";
        const string CMD_MailFrom = "MAIL FROM:";
        const string CMD_RcptTo = "RCPT TO:";
        const string CMD_Data = "DATA";
        const string CMD_EndData = ".";
        /// <summary>
        /// Five characters long; the same length sets how much body tail mstrPrevChunkMem keeps,
        /// and the string is the split point used to end a message in fast mode.
        /// </summary>
        const string CMD_EndData_CrLf = "\r\n.\r\n";
        const string CMD_Rset = "RSET";
        const string CMD_Quit = "QUIT";
        const string CMD_Vrfy = "VRFY";
        const string ERR_SOURCE = "ESMTP Server";
        /// <summary>
        /// Seconds of silence allowed; MServe multiplies by 1000 because Timer.Interval is in
        /// milliseconds, so 300 becomes 300000.
        /// </summary>
        const double TIMEOUT_CloseTask = 300;
        /// <summary>
        /// Enforced only outside DataTransfer and only on buffered text that still has no line
        /// break.
        /// </summary>
        const int LEN_MaxCommandLine = 512; // RFC 5321 4.5.3.1.4, command line length including CRLF
        /// <summary>
        /// The handler sets fAccept; with no handler subscribed, MServe's local flag stays false
        /// and the connection is refused.
        /// </summary>
        public delegate void SMTPConnectionRequestHandler(CSmtpClientConn sender, EndPoint ipAddress, out bool fAccept);
        public delegate void SMTPConnectionOpenHandler(CSmtpClientConn sender, bool fEsmpt, string strSenderDomain);
        public delegate void SMTPConnectionClosedHandler(CSmtpClientConn sender, bool fHasBeenRefused, string strRefusedAddr);
        public delegate void SMTPError(CSmtpClientConn sender, string strContext, int intNumber, string strDescr, int intSCode, string strSource);
        /// <summary>
        /// fAccept decides the 250 or 552 reply; enumReason and intMaxSize are read only on
        /// refusal, to choose and fill the 552 text.
        /// </summary>
        public delegate void MailFromReceived(CSmtpClientConn sender, string strOrig, int intSize, out bool fAccept, out CSmtpServer.MsgRefusedReason enumReason, out int intMaxSize);
        /// <summary>
        /// When saving to disk, a false fSuccessfullyQueued turns the end-of-data reply into 451
        /// and deletes the queue file; otherwise the flag is ignored.
        /// </summary>
        public delegate void MessageReceived(CSmtpClientConn sender, COblavikSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued);
        /// <summary>
        /// fDataSent is true for replies this side sends and false for raw text received from the
        /// client.
        /// </summary>
        public delegate void SMTPDialog(CSmtpClientConn sender, bool fDataSent, string strData);
        public event SMTPConnectionRequestHandler ESMTPConnectionRequest;
        public event SMTPConnectionOpenHandler ESMTPConnectionOpen;
        public event SMTPConnectionClosedHandler ESMTPConnectionClosed;
        public event SMTPError ESMTPError;
        public event MailFromReceived EMailFromReceived;
        public event MessageReceived EMessageReceived;
        public event SMTPDialog ESMTPDialog;
        
        /// <summary>
        /// Numeric order follows the SMTP dialog; QUIT and failures set Disconnected, which makes
        /// M_SendData close the socket after the next write.
        /// </summary>
        private enum State 
        {
            Disconnected = 0,
            Connected = 1,
            ChannelOpen = 2,
            MailFromOK = 3,
            RcptToOK = 4,
            DataTransfer = 5
        }
        
        private TcpClient mtcpClient;
        private CSmtpClientConnParms mParms;
        /// <summary>
        /// Passed to the error events and printed in trace lines to tell connections apart.
        /// </summary>
        private int mintClientIndex;
        State menumState;
        bool mfAccept;
        /// <summary>
        /// Set once the blank line ending the headers arrives; from then on, body data is no longer
        /// split into lines and only its tail is tracked for the terminator.
        /// </summary>
        bool mfFast;
        bool mfEsmtp;
        /// <summary>
        /// Holds at most the last five characters of body data seen in fast mode, so a terminator
        /// split across two reads is still found.
        /// </summary>
        string mstrPrevChunkMem;
        /// <summary>
        /// Taken from the HELO or EHLO argument and reused in the Received header written at DATA.
        /// </summary>
        string mstrSenderDomain;
        /// <summary>
        /// Together with mfHadPriority, limits capture to the first Subject and the first priority
        /// header of each message; both reset on each accepted MAIL FROM.
        /// </summary>
        bool mfHadSubject;
        bool mfHadPriority;
        COblavikSmtpMsg moCurrentMsg;
        /// <summary>
        /// True only for the first line after the 354 reply, where RSET is still honoured as a
        /// cancel.
        /// </summary>
        bool mfFirstLine;
        System.Timers.Timer mtimerTimeout;
        /// <summary>
        /// Set when the end-of-data split leaves the buffer length unchanged; MsgFileClose then
        /// trims the file, and MsgFileOpen clears the flag for each new message.
        /// </summary>
        bool mfEomToBeRemoved;
        /// <summary>
        /// Null whenever no queue file is open, which makes MsgSaveToFile and MsgFileClose return
        /// without doing anything.
        /// </summary>
        TextWriter mtextwrOblavikMsg;
        /// <summary>
        /// The length of the Received header plus its CRLF; a file no longer than this holds no
        /// body and MsgFileClose deletes it.
        /// </summary>
        int mintInitialLength;
        /// <summary>
        /// The last three characters written so far, so RemoveSmtpTransparency can see a
        /// dot-stuffed line that begins right at a chunk boundary.
        /// </summary>
        string mstrPrevBuf3;

        /// <summary>
        /// Only stores the socket and settings; nothing is read or sent until MServe runs.
        /// </summary>
        public CSmtpClientConn(TcpClient tcpClient, int intClientIndex, bool fAccept, CSmtpClientConnParms oParms)
        {
            mtcpClient = tcpClient;
            mintClientIndex = intClientIndex;
            mParms = oParms;
            mfAccept = fAccept;
        }

        public int PintClientIndex
        {
            get
            {
                return mintClientIndex;
            }
        }

        public TcpClient P_tcpClient
        {
            get
            {
                return mtcpClient;
            }
        }

        /// <summary>
        /// Stop followed by Start restarts the countdown from the full interval; the null check
        /// covers calls made before MServe creates the timer or after it has released it.
        /// </summary>
        private void TimerReset(System.Timers.Timer timer)
        {
            if (timer != null)
            {
                timer.Stop();
                timer.Start();
            }
        }

        /// <summary>
        /// Blocks for the whole session; the closed event and the socket cleanup run however the
        /// session ends, including after an exception.
        /// </summary>
        public void MServe()
        {
            bool fAccept = false;
            string strRefusedAddr = string.Empty;

            try
            {
                mtimerTimeout = new System.Timers.Timer();
                // A single shot is enough, because every read and every send restarts the timer,
                // so it only fires after a full interval of silence.
                mtimerTimeout.AutoReset = false;
                mtimerTimeout.Interval = TIMEOUT_CloseTask * 1000;
                mtimerTimeout.Elapsed += new System.Timers.ElapsedEventHandler(timerTimeout_Elapsed);

                menumState = State.Connected;
                // Captured before the request event so the closed event can report the peer's
                // address even when the connection is refused.
                strRefusedAddr = GetIpAddress(mtcpClient.Client.RemoteEndPoint);
                if (ESMTPConnectionRequest != null)
                {
                    ESMTPConnectionRequest(this, mtcpClient.Client.RemoteEndPoint, out fAccept);
                }

                NetworkStream ns = mtcpClient.GetStream();
                if (fAccept)
                {
                    DoReply(MSG_Greeting);
                    Byte[] baBuf = new Byte[4096];
                    int intBytesRead;
                    string strDataReadIn;

                    // Loop until end of transmission...  
                    do
                    {
                        intBytesRead = 0;
                        try
                        {
                            if (ns.CanRead)
                            {
                                // Bytes are decoded as Latin-1, one character each, and the
                                // queue file is written the same way, so 8-bit data stays as sent.
                                intBytesRead = ns.Read(baBuf, 0, 4096);
                            }
                            else
                            {
                                intBytesRead = 0;
                            }
                        }
                        catch (Exception ex)
                        {
                            if (this.ESMTPError != null)
                            {
                                ESMTPError(this, "MServe.SocketError", mintClientIndex, ex.Message, 0, "Exception");
                            }
                            break;
                        }

                        // Zero bytes means the peer closed the connection or the stream could not
                        // be read, which ends the session.
                        if (intBytesRead == 0)
                        {
                            break;
                        }
                        System.Text.Encoding encoding = System.Text.Encoding.GetEncoding(28591);
                        strDataReadIn = encoding.GetString(baBuf, 0, intBytesRead);
                        // Received text goes to the dialog event only when logging is enabled in
                        // the settings, and to the trace file only when a trace path is set.
                        if (mParms.P_fLogSmtpDialog && ESMTPDialog != null)
                        {
                            ESMTPDialog(this, false, strDataReadIn);
                        }
                        if (!string.IsNullOrEmpty(mParms.P_strTraceFile))
                        {
                            WriteTrace(false, strDataReadIn);
                        }
                    } while (M_ReceiveData(strDataReadIn));
                }
                else
                {
                    DoReply(MSG_Refused);
                }
            }
            catch (Exception ex)
            {
                if (this.ESMTPError != null)
                {
                    ESMTPError(this, "MServe", mintClientIndex, ex.Message, 0, "Exception");
                }
            }
            // Raised for accepted and refused connections alike; the negated flag tells the host
            // whether this one was refused.
            if (this.ESMTPConnectionClosed != null)
            {
                ESMTPConnectionClosed(this, !fAccept, strRefusedAddr);
            }
            // Closes the socket first, then releases the timer; errors here are swallowed because
            // the session is over anyway.
            try
            {
                mtcpClient.Close();
                mtimerTimeout.Stop();
                mtimerTimeout.Close();
                mtimerTimeout = null;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// System.Timers.Timer raises Elapsed on a thread-pool thread, so closing the client here
        /// makes the Read blocked in MServe fail or return zero and end the loop.
        /// </summary>
        private void timerTimeout_Elapsed(object sender, ElapsedEventArgs e)
        {
            menumState = State.Disconnected;
            try
            {
                mtcpClient.Close();
                if (ESMTPError != null)
                {
                    ESMTPError(this, "MServe", mintClientIndex, "socket closed after timeout", 0, "timeout");
                }
            }
            catch (Exception ex)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "MServe", mintClientIndex, "exception trying to close socket after timeout: " + ex.Message, 0, "exception");
                }
            }
        }
        
        /// <summary>
        /// Turns the peer endpoint into text for logs and the Received header; for an IPv4-mapped
        /// IPv6 address, only the IPv4 part is kept.
        /// </summary>
        private string GetIpAddress(EndPoint endPoint)
        {
            try
            {
                IPEndPoint ipEndPoint = endPoint as IPEndPoint;
                if (endPoint == null)
                {
                    return endPoint.AddressFamily.ToString();
                }
                string address = ipEndPoint.Address.ToString();
                int idx = address.IndexOf('.');
                if (idx > 0)
                {
                    int lastColonIdx = address.LastIndexOf(':');
                    if (lastColonIdx >= 0 && idx > lastColonIdx)
                    {
                        return address.Substring(lastColonIdx + 1);
                    }
                    return address;
                }
                else
                {
                    return address;
                }
            } catch (Exception ex)
            {
                // Errors come back as text rather than being thrown, so callers put that message
                // where the address would go.
                return "GetIpAddress, ex: " + ex.Message;
            }
        }

        /// <summary>
        /// Returns false only when processing throws, which is what ends MServe's read loop; a
        /// normal QUIT ends it through the socket closing instead.
        /// </summary>
        public bool M_ReceiveData(string strData)
        {
            bool fRetVal;

            try
            {
                TimerReset(mtimerTimeout);
                lock (this)
                {
                    mstrBuf += strData;
                }
                // Complete lines are handled first, so the length check that follows sees only the
                // unfinished remainder.
                GetDataFromBuffer();
                DiscardOverlongCommandLine();
                fRetVal = true;
            }
            catch (Exception ex)
            {
                if (ESMTPError != null)
                {
                    ESMTPError(this, "M_ReceiveData", mintClientIndex, ex.Message, 0, "Exception");
                }
                fRetVal = false;
            }

            return fRetVal;
        }

        /// <summary>
        /// ASCIIEncoding replaces any non-ASCII character with '?', which can only affect replies
        /// that echo client text, such as the sender address in a refusal.
        /// </summary>
        public void M_SendData(string strData)
        {
            TimerReset(mtimerTimeout);
            try
            {
                if (mtcpClient != null && mtcpClient.Connected)
                {
                    NetworkStream ns = mtcpClient.GetStream();
                    System.Text.ASCIIEncoding encoding = new System.Text.ASCIIEncoding();
                    byte[] baData = encoding.GetBytes(strData);
                    ns.Write(baData, 0, baData.Length);
                    ns.Flush();
                    // After a QUIT reply the state is already Disconnected, so the socket closes
                    // right after the 221 or 421 is flushed, and MServe's next Read ends the
                    // session.
                    if (menumState == State.Disconnected)
                    {
                        mtcpClient.Close(); // from now the presentation line is gone... 
                    }
                } 
            }
            catch (Exception ex)
            {
                // Any write failure marks the session disconnected so no further dialog is
                // attempted.
                menumState = State.Disconnected;
                if (this.ESMTPError != null)
                {
                    ESMTPError(this, "M_SendData", mintClientIndex, ex.Message, 0, "Exception");
                }
                mtcpClient.Close(); // from now the presentation line is gone... 
            }
        }

        // ======================================================
        // private stuff
        // ======================================================
        private string mstrBuf =
            string.Empty;

        /// <summary>
        /// Feeds AnalyzeData one line at a time while a line break remains; if a call leaves the
        /// buffer length unchanged, the loop stops and waits for more data.
        /// </summary>
        private void GetDataFromBuffer()
        {
            if (HasCrLf())
            {
                while (HasCrLf())
                {
                    int intOldLen = mstrBuf.Length;
                    AnalyzeData();
                    // to avoid any potential endless loop
                    if (intOldLen == mstrBuf.Length)
                    {
                        return;
                    }
                }
            }
        }
        
        /// <summary>
        /// Example: 600 characters without a line break while in ChannelOpen are thrown away and
        /// answered with 500; 512 characters are kept while the line continues.
        /// </summary>
        private void DiscardOverlongCommandLine()
        {
            bool fTooLong;
            lock (this)
            {
                fTooLong = menumState != State.DataTransfer && !HasCrLf() && mstrBuf.Length > LEN_MaxCommandLine;
                if (fTooLong)
                {
                    mstrBuf = string.Empty;
                }
            }
            if (fTooLong)
            {
                DoReply(MSG_SyntaxError);
            }
        }

        /// <summary>
        /// A lone LF counts as a line end too, so clients that send bare LF are processed.
        /// </summary>
        private bool HasCrLf()
        {
            if (!string.IsNullOrEmpty(mstrBuf))
            {
                return mstrBuf.Contains("\r\n") || mstrBuf.Contains(Convert.ToChar(10).ToString());
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Handles one command or header line per call; in fast body mode, a single call consumes
        /// everything buffered.
        /// </summary>
        private void AnalyzeData()
        {
            string strLine = string.Empty;
            bool fKillChecking;

            // To speed things up, once the message body is being sent, only the tail of the
            // received data is remembered to detect the end of data.
            if (mfFast && (menumState == State.DataTransfer))
            {
                string strPrevBuf3;
                strPrevBuf3 = mstrPrevChunkMem;
                // The space padding guarantees five characters. Example: the tail "\r\n" left by
                // the header blank line plus a buffer of ".\r\n" yields "\r\n.\r\n", the
                // terminator.
                mstrPrevChunkMem = Strings.Right(Strings.Space(CMD_EndData_CrLf.Length) + strPrevBuf3 + mstrBuf, CMD_EndData_CrLf.Length);
            }
            else
            {
                lock (this)
                {
                    // Removes the first line, without its CRLF, from the shared buffer; in fast
                    // mode strLine stays empty, which is fine because only the DataTransfer branch
                    // runs then.
                    strLine = CUtil.Token(ref mstrBuf, "\r\n");
                }
            }

            switch (menumState)
            {
                case State.Connected:
                    {
                        // When the service is marked unavailable, whatever the client sends first
                        // is answered with 421 and the connection closes.
                        if (mParms.P_fAvailable)
                        {
                            if (strLine.StartsWith(CMD_Helo, StringComparison.InvariantCultureIgnoreCase))
                            {
                                // Strings.Right takes everything after the five-character command,
                                // so "HELO host1" gives "host1".
                                mstrSenderDomain = Strings.Right(strLine, strLine.Length - CMD_Helo.Length).Trim();
                                mfEsmtp = false;
                                menumState = State.ChannelOpen;
                                ESMTPConnectionOpen(this, false, mstrSenderDomain);
                                DoReply(MSG_HeloReply);
                            }
                            else if (strLine.StartsWith(CMD_EHelo, StringComparison.InvariantCultureIgnoreCase))
                            {
                                mstrSenderDomain = Strings.Right(strLine, strLine.Length - CMD_EHelo.Length).Trim();
                                // With ESMTP support turned off, EHLO gets 502 and the state stays
                                // Connected, so the client can retry with HELO.
                                if (mParms.P_fSupportEsmtp)
                                {
                                    mfEsmtp = true;
                                    menumState = State.ChannelOpen;
                                    ESMTPConnectionOpen(this, true, mstrSenderDomain);
                                    DoReply(mParms.EHLO_Reply());
                                }
                                else
                                {
                                    DoReply(MSG_NotImplemented);
                                }
                            }
                            else if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                            {
                                AnalyzeData_Do_Quit();
                            }
                            else
                            {
                                DoReply(MSG_SyntaxError);
                            }
                        }
                        else
                        {
                            AnalyzeData_Do_Quit();
                        }
                    }

                    break;
                case State.ChannelOpen:
                    if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Quit();
                    }
                    else if (strLine.StartsWith(CMD_MailFrom, StringComparison.InvariantCultureIgnoreCase))
                    {
                        bool fOk;
                        CSmtpServer.MsgRefusedReason enumReason;
                        int intMaxSize;

                        string strFrom;
                        int intSize;
                        ParseMailFrom(strLine, out strFrom, out intSize);
                        fOk = true;
                        // The host's verdict, usually based on the sender and the announced SIZE,
                        // decides between 250 and a 552 refusal.
                        EMailFromReceived(this, strFrom, intSize, out fOk, out enumReason, out intMaxSize);
                        if(fOk)
                        {
                            DoReply(MSG_OkReply);
                            // Per-message flags are reset here because one connection can carry
                            // several messages.
                            menumState = State.MailFromOK;
                            mfHadSubject = false;
                            mfHadPriority = false;
                            mfFast = false;
                            mstrPrevChunkMem = string.Empty;

                            if (mParms.P_fSaveToDisk)
                            {
                                // A message object is created only when saving to disk; without
                                // it, recipients are not recorded.
                                this.moCurrentMsg = new COblavikSmtpMsg(mParms.POutgoing);
                                // Unlike strFrom, this keeps the raw argument, brackets and any
                                // parameters included, for example "<x> SIZE=1024".
                                this.moCurrentMsg.P_MailFrom = Strings.Right(strLine, strLine.Length - CMD_MailFrom.Length).Trim();
                            }
                        }
                        else
                        {
                            string strReply;
                            switch (enumReason)
                            {
                                case CSmtpServer.MsgRefusedReason.TooBig:
                                    strReply = string.Format(MSG_TooBigWithParm, CUtil.ShowSize(intSize), CUtil.ShowSize(intMaxSize));
                                    break;
                                case CSmtpServer.MsgRefusedReason.Forbidden:
                                    strReply = MSG_Forbidden552;
                                    break;
                                case CSmtpServer.MsgRefusedReason.NoSmtpLogin:
                                    strReply = string.Format(MSG_RefusedNoSmtpLogin, strFrom);
                                    break;
                                default:
                                    strReply = MSG_Refused552;
                                    break;
                            }
                            DoReply(strReply);
                        }
                    }
                    else if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                    }
                    else if (strLine.StartsWith(CMD_Vrfy, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Vrfy();
                    }
                    else
                    {
                        DoReply(MSG_SyntaxError);
                    }
                    break;
                // DATA before any accepted RCPT TO gets 503, not a syntax error.
                case State.MailFromOK:
                    if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Quit();
                    }
                    else if (strLine.StartsWith(CMD_RcptTo, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_RcptTo(strLine);
                    }
                    else if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                    }
                    else if (strLine.StartsWith(CMD_Data, StringComparison.InvariantCultureIgnoreCase))
                    {
                        DoReply(MSG_BadSequence);
                    }
                    else
                    {
                        DoReply(MSG_SyntaxError);
                    }
                    break;
                case State.RcptToOK:
                    if (strLine.StartsWith(CMD_Quit, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Quit();
                    }
                    else if (strLine.StartsWith(CMD_RcptTo, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_RcptTo(strLine);
                    }
                    else if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                    {
                        AnalyzeData_Do_Rset();
                    }
                    else if (strLine.StartsWith(CMD_Data, StringComparison.InvariantCultureIgnoreCase))
                    {
                        bool fDataTransferOk;

                        // Without disk saving, DATA always proceeds and the body is read and
                        // discarded.
                        if (mParms.P_fSaveToDisk)
                        {
                            fDataTransferOk = MsgFileOpen();
                        }
                        else
                        {
                            fDataTransferOk = true;
                        }

                        // On failure, MsgFileOpen has already sent 451 and set Disconnected, so
                        // the socket closes and nothing more is sent here.
                        if (fDataTransferOk)
                        {
                            menumState = State.DataTransfer;
                            mfFirstLine = true;
                            DoReply(MSG_SendData);
                        }
                    }
                    else
                    {
                        DoReply(MSG_SyntaxError);
                    }
                    break;
                case State.DataTransfer:
                    fKillChecking = false;
                    // RSET is recognised only as the very first line after 354; MsgFileClose(true)
                    // forces the partly written file to be deleted.
                    if (mfFirstLine)
                    {
                        if (strLine.StartsWith(CMD_Rset, StringComparison.InvariantCultureIgnoreCase))
                        {
                            AnalyzeData_Do_Rset();
                            fKillChecking = true;
                            if (mParms.P_fSaveToDisk)
                            {
                                MsgFileClose(true);
                            }
                        }
                    }
                    mfFirstLine = false;
                    if (!fKillChecking)
                    {
                        if (mfFast)
                        {
                            if (mParms.P_fSpecialTrace && mParms.P_fLogSmtpDialog)
                            {
                                ESMTPDialog(this, false, "\r\nanalyze fast" + new String('v', 30) + "\r\n" + mstrBuf + "/analyze fast" + new String('^', 30) + "\r\n");
                            }
                            // The terminator is looked for in the remembered tail rather than in
                            // mstrBuf alone, so a terminator split across two reads is still
                            // caught.
                            if (mstrPrevChunkMem.Contains(CMD_EndData_CrLf))
                            {
                                lock (this)
                                {
                                    int intOldLen = mstrBuf.Length;
                                    // The text before the terminator becomes the last piece of the
                                    // body; the buffer is then cleared whole.
                                    strLine = CUtil.Token(ref mstrBuf, CMD_EndData_CrLf);
                                    // True when splitting removed nothing from the buffer; the
                                    // data is then saved unchanged and MsgFileClose later cuts the
                                    // end-of-data marker off the file.
                                    mfEomToBeRemoved = intOldLen == strLine.Length;
                                    mstrBuf = string.Empty;
                                }
                                if (mParms.P_fSaveToDisk)
                                {
                                    // don't push the \r\n in case there was not one at the end... 
                                    if (mfEomToBeRemoved)
                                    {
                                        MsgSaveToFile(strLine);
                                    }
                                    else
                                    {
                                        MsgSaveToFile(strLine + "\r\n");
                                    }
                                }
                                AnalyzeData_Do_MsgEnd();
                                mfFast = false;
                                return;
                            }
                            else
                            {
                                // No terminator yet: the whole buffer is appended to the file (or
                                // dropped when not saving) and cleared, so memory does not grow
                                // with the message.
                                if (mParms.P_fSaveToDisk)
                                {
                                    string strTmp;
                                    lock (this)
                                    {
                                        strTmp = mstrBuf;
                                        mstrBuf = string.Empty;
                                    }
                                    MsgSaveToFile(strTmp);
                                }
                                else
                                {
                                    lock (this)
                                    {
                                        mstrBuf = string.Empty;
                                    }
                                }
                                return;
                            }
                        }
                        else
                        {
                            if (mParms.P_fSpecialTrace && mParms.P_fLogSmtpDialog)
                            {
                                ESMTPDialog(this, false, "analyze normal" + new String('v', 30) + "\r\n" + strLine + "\r\n/analyze normal" + new String('^', 30) + "\r\n");
                            }
                            // Before the header/body blank line, a lone "." line ends the message
                            // directly.
                            if (strLine == ".")
                            {
                                AnalyzeData_Do_MsgEnd();
                            }
                            else
                            {
                                AnalyzeData_Do_HeaderCheck(strLine);
                                if (mParms.P_fSaveToDisk)
                                {
                                    MsgSaveToFile(strLine + "\r\n");
                                }
                                if (string.IsNullOrEmpty(strLine))
                                {
                                    // got the blank line after the header, skip further checking to speed things up... 
                                    mstrPrevChunkMem = "\r\n";
                                    // Setting the tail to "\r\n" lets a body that is only ".\r\n"
                                    // right after the blank line still form the full terminator.
                                    mfFast = true;
                                }
                            }
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Setting Disconnected first makes M_SendData close the socket right after this reply.
        /// </summary>
        private void AnalyzeData_Do_Quit()
        {
            menumState = State.Disconnected;             
            if (mParms.P_fAvailable)
            {            
                DoReply(MSG_Closing);
            }
            else
            {
                DoReply(MSG_Unavailable);
            }
        }

        /// <summary>
        /// Every recipient gets 250; nothing is checked here.
        /// </summary>
        private void AnalyzeData_Do_RcptTo(string strLine)
        {
            DoReply(MSG_OkReply);
            AddToRecipientToArr(strLine);
            menumState = State.RcptToOK;
        }

        /// <summary>
        /// Returns to ChannelOpen so a new MAIL FROM can follow; in DataTransfer, the caller also
        /// discards the queue file.
        /// </summary>
        private void AnalyzeData_Do_Rset()
        {
            DoReply(MSG_OkReply);
            menumState = State.ChannelOpen;
        }

        /// <summary>
        /// Answers 252 without looking the user up; it also drops any MAIL FROM or RCPT TO state by
        /// returning to ChannelOpen.
        /// </summary>
        private void AnalyzeData_Do_Vrfy()
        {
            DoReply(MSG_Ok252Reply);
            menumState = State.ChannelOpen;
        }

        private void AnalyzeData_Do_MsgEnd()
        {
            bool fStoreError = false;
            // With P_fSpecialBadResponse set, every message gets a 451 temporary failure instead
            // of being closed and announced.
            if (mParms.P_fSpecialBadResponse)
            {
                DoReply("451 try again later - pmg");
            }
            else if (fStoreError)
            {
                DoReply(MSG_InsuffStorage);
            }
            else
            {
                // The file is closed before notifying, so P_Size holds the final length when the
                // host receives the message.
                MsgFileClose(false);
                if (this.NotifyMsgReceived())
                {
                    DoReply(MSG_OkReply);
                }
                else
                {
                    // v3.16.0.0, some error occured while notifying pmg we had a new message.
                    DoReply("451 try again later");
                    try
                    {
                        // A message the host could not queue is removed; a failed delete is
                        // ignored.
                        File.Delete(this.moCurrentMsg.P_FileName); // the message file should be deleted. 
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            // Back to ChannelOpen so the client can send another message on the same connection.
            menumState = State.ChannelOpen;
        }

        /// <summary>
        /// Runs only on lines before the header/body blank line, because fast mode bypasses it, so
        /// body text starting with "Subject:" is not picked up.
        /// </summary>
        private void AnalyzeData_Do_HeaderCheck(string strLine)
        {
            if (this.mParms.P_fSaveToDisk)
            {
                if (!this.mfHadSubject)
                {
                    if (strLine.StartsWith("Subject:", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The leading space after the colon is kept: "Subject: Hi" stores " Hi".
                        this.moCurrentMsg.P_MessageSubject = Strings.Right(strLine, strLine.Length - "Subject:".Length);
                        this.mfHadSubject = true;
                    }
                }
                if (!this.mfHadPriority)
                {
                    if (strLine.StartsWith(this.mParms.P_HeaderPriority, StringComparison.InvariantCultureIgnoreCase))
                    {
                        // The text after the configured header name is trimmed, then passed
                        // through CUtil.Token with a space separator before being stored.
                        string strHeaderValue = Strings.Right(strLine, strLine.Length - this.mParms.P_HeaderPriority.Length).Trim();
                        this.moCurrentMsg.P_PriorityHeaderValue = CUtil.Token(ref strHeaderValue, " ");
                        this.mfHadPriority = true;
                    }
                }
            }
        }

        /// <summary>
        /// Every reply passes through here, so logging, tracing and sending stay in one order; if
        /// anything throws, the session is marked disconnected and the socket closed.
        /// </summary>
        private void DoReply(string strResp)
        {
            try
            {
                if (this.mParms.P_fLogSmtpDialog && ESMTPDialog != null)
                {
                    ESMTPDialog(this, true, strResp);
                }
                if (!string.IsNullOrEmpty(mParms.P_strTraceFile))
                {
                    WriteTrace(true, strResp);
                }
                M_SendData(strResp);
            }
            catch (Exception ex)
            {
                if (this.ESMTPError != null)
                {
                    this.ESMTPError(this, "Error sending data", 0, ex.Message, 0, CSmtpClientConn.ERR_SOURCE);
                }
                try
                {
                    menumState = State.Disconnected;
                    mtcpClient.Close();

                } catch (Exception)
                {
                }
            }
        }

        private void ParseMailFrom(string strLine, out string strFrom, out int intSize)
        {
            // MAIL FROM:<E.A-L_IN@z.SDFG2-YZ.zy_oFG> SIZE=1024
            string strTmp;
            string strParms;

            // Parses the sender address and the optional SIZE value; intSize ends up 0 when SIZE
            // is missing or is not a whole number.
            CUtil.TokenEx(ref strLine, CSmtpClientConn.CMD_MailFrom, StringComparison.InvariantCultureIgnoreCase);
            strLine = strLine.Trim();
            strTmp = CUtil.Token(ref strLine, " ");
            strFrom = CInetMail.RemoveBrackets(strTmp);
            // The leading space lets " SIZE=" match even when SIZE is the first parameter after
            // the address.
            strParms = " " + strLine;
            strTmp = CUtil.TokenEx(ref strParms, " SIZE=", StringComparison.InvariantCultureIgnoreCase);
            intSize = 0;
            if (!string.IsNullOrEmpty(strParms))
            {
                strTmp = CUtil.Token(ref strParms, " ");
                // A value too large for int, such as SIZE=99999999999, fails TryParse and leaves
                // 0, as does non-numeric text.
                if (!string.IsNullOrEmpty(strTmp) && !int.TryParse(strTmp, out intSize))
                {
                    intSize = 0;
                }
            }
        }

        private void AddToRecipientToArr(string strLine)
        {
            // RCPT TO:<Postmaster>
            string strTmp;

            if (this.moCurrentMsg != null)
            {
                // Keeps everything after "RCPT TO:", trimmed and with brackets, so "RCPT
                // TO:<Postmaster>" stores "<Postmaster>".
                strTmp = Strings.Right(strLine, strLine.Length - CSmtpClientConn.CMD_RcptTo.Length).Trim();
                this.moCurrentMsg.M_RcptToAdd(strTmp);
            }
        }

        private string ShortID()
        {
            string strFileName = Path.GetFileNameWithoutExtension(this.moCurrentMsg.P_FileName);
            // The queue file name without its extension, with a fixed prefix removed and the
            // licence key ID appended, serves as the message id in the Received header.
            return strFileName.Replace("Pmg", string.Empty) + this.mParms.P_strLicKeyID;
        }

        // Returns true is successful ...
        private bool MsgFileOpen()
        {
            // A fresh queue file name is chosen in the outgoing queue folder for each DATA
            // command.
            this.moCurrentMsg.P_FileName = CSmtpClientConnParms.MFileNameForNewOblavikMsg(mParms.POutgoing.P_OutQFolder);
            string strErr = string.Empty;
            string strErrAdd = string.Empty;
            this.mfEomToBeRemoved = false;
            try
            {
                // FileShare.Read lets other processes read the file while it is being written.
                FileStream fs = new FileStream(this.moCurrentMsg.P_FileName, FileMode.Create, FileAccess.Write, FileShare.Read);
                // Latin-1 writes one byte per character, so a character count equals the byte
                // count that FileInfo.Length later reports.
                this.mtextwrOblavikMsg = new StreamWriter(fs, Encoding.GetEncoding(28591)) { NewLine = "\r\n" };
                // The peer IP appears in the Received header only in debug mode.
                string strIpAddress = mParms.PDebug ? string.Format(" ([{0}])", GetIpAddress(mtcpClient.Client.RemoteEndPoint)) : string.Empty;
                string strMsg = "Received: " +
                       string.Format("From {0}{1}\r\n\tby {2} with {3} ({4} v.{5}) id {6};\r\n\t{7}",
                           mstrSenderDomain,
                           strIpAddress, // ex: 10.0.0.1
                           CInetMail.GetFQDN(),
                           this.mfEsmtp ? "ESMTP" : "SMTP",
                           CSmtpClientConn.PRODUCT_NAME,
                           CUtil.ConstructAppVersionNumber(),
                           ShortID(),
                           CInetMail.DateRFC822(DateTime.Now));
                // Plus two for the CRLF that WriteLine appends, so the value matches the file
                // length before any body data.
                this.mintInitialLength = strMsg.Length + 2;
                // Blank padding, so no "\r\n.." match can be formed with data from an earlier
                // message.
                this.mstrPrevBuf3 = "   ";

                try
                {
                    this.mtextwrOblavikMsg.WriteLine(strMsg);
                }
                catch (Exception ex)
                {
                    strErr = "Error writing to";
                    strErrAdd = ex.Message;
                }
            }
            catch (Exception ex)
            {
                strErr = "Error opening";
                strErrAdd = ex.Message;
            }
            if (string.IsNullOrEmpty(strErr)) 
            {
                return true;    // *** BYE 
            }
            // On either failure, the partial file is removed, 451 is sent, and the Disconnected
            // state makes the socket close after that reply.
            this.TxtWrCloseAndDeleteFile();
            menumState = State.Disconnected;
            DoReply(MSG_Abort);
            if (this.ESMTPError != null)
            {
                this.ESMTPError(this, strErr + " temporary file: " + this.moCurrentMsg.P_FileName, 0, strErrAdd, 0, CSmtpClientConn.ERR_SOURCE);
            }
            return false;
        }

        /// <summary>
        /// Errors are ignored; nulling the writer turns later save and close calls into no-ops.
        /// </summary>
        private void TxtWrCloseAndDeleteFile()
        {
            try
            {
                this.mtextwrOblavikMsg.Close();
                File.Delete(this.moCurrentMsg.P_FileName);
            }
            catch (Exception)
            {
            }
            this.mtextwrOblavikMsg = null;
        }

        /// <summary>
        /// Writes one chunk of body data after undoing dot-stuffing; a write failure sends 451 and
        /// deletes the file, after which further chunks are dropped.
        /// </summary>
        private void MsgSaveToFile(string strBuf)
        {
            if (this.mtextwrOblavikMsg == null)
            {
                return;
            }
            try
            {
                string strSmtpData = RemoveSmtpTransparency(strBuf);
                mtextwrOblavikMsg.Write(strSmtpData);
            }
            catch (Exception ex)
            {
                if (this.ESMTPError != null)
                {
                    this.ESMTPError(this, "Error saving data to file: " + Path.GetFileNameWithoutExtension(this.moCurrentMsg.P_FileName), 0, ex.Message, 0, CSmtpClientConn.ERR_SOURCE);
                }
                DoReply(MSG_Abort);
                this.TxtWrCloseAndDeleteFile();
            }
        }

        private void MsgFileClose(bool fKillIt)
        {
            if (mtextwrOblavikMsg == null) 
            {                
                return;
            }
            try
            {
                this.mtextwrOblavikMsg.Close();
            }
            catch (Exception ex)
            {
                if (this.ESMTPError != null)
                {
                    this.ESMTPError(this, "Error closing file: " + Path.GetFileNameWithoutExtension(this.moCurrentMsg.P_FileName), 0, ex.Message, 0, CSmtpClientConn.ERR_SOURCE);
                }
            }
            finally
            {
                mtextwrOblavikMsg = null;
            }

            try
            {
                if (this.moCurrentMsg != null)
                {
                    // Example: a 200-character Received header gives mintInitialLength 202, so a
                    // 202-byte file has no body and is deleted even when fKillIt was false.
                    fKillIt |= (new FileInfo(this.moCurrentMsg.P_FileName).Length <= this.mintInitialLength);
                    if (fKillIt)
                    {
                        File.Delete(this.moCurrentMsg.P_FileName);
                    }
                    else
                    {
                        if (this.mfEomToBeRemoved)
                        {
                            // Example: a 1000-byte file ending in "\r\n.\r\n" is cut to 1000 - 5 +
                            // 2 = 997 bytes, keeping the final CRLF of the body.
                            FileStream fs = new FileStream(this.moCurrentMsg.P_FileName, FileMode.Open, FileAccess.ReadWrite);

                            // Without CR LF the content will be that of the stream minus the Eom
                            fs.SetLength(fs.Length - CMD_EndData_CrLf.Length + 2);

                            fs.Close();

                            this.mfEomToBeRemoved = false;
                        }
                        // The recorded size includes the Received header this class added.
                        this.moCurrentMsg.P_Size = new FileInfo(this.moCurrentMsg.P_FileName).Length;

                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Undoes SMTP dot-stuffing, where the client doubles a dot at the start of a line; the
        /// saved three-character tail covers lines that start exactly at a chunk boundary.
        /// </summary>
        private string RemoveSmtpTransparency(string strBuf)
        {
            if (strBuf.Length <= 2)
            {
                // Padding and then skipping strBuf.Length characters leaves the last three: "\r\n"
                // becomes " \r\n".
                this.mstrPrevBuf3 = ("   " + strBuf).Substring(strBuf.Length);
                return strBuf;
            }
            string strLast3 = (strBuf + "   ").Substring(0, 3);
            // The pattern is searched in the six characters formed by the previous tail and this
            // chunk's first three, which covers the positions a boundary can split.
            int intIdx = (this.mstrPrevBuf3 + strLast3).IndexOf("\r\n..");
            this.mstrPrevBuf3 = ("   " + strBuf).Substring(strBuf.Length);
            // Index 0 or 1 means the doubled dot begins the chunk, so the first character is
            // dropped. Example: tail " \r\n" and chunk "..x" give index 1 and the result ".x".
            if (intIdx == 0 || intIdx == 1)
            {
                strBuf = strBuf.Substring(1);
            }
            else if (intIdx == 2)
            {
                // Index 2 means the chunk starts with "\n..", so the dot at position 1 is removed.
                strBuf = strBuf.Remove(1, 1);
            }
            // Stuffed lines inside the chunk are handled by a plain replace.
            return strBuf.Replace("\r\n..", "\r\n.");
        }

        private bool NotifyMsgReceived()
        {
            bool fQueued;

            // Without disk saving, the host is told with a null message, and its queued flag is
            // ignored, so the reply is always 250.
            if (this.mParms.P_fSaveToDisk)
            {
                this.EMessageReceived(this, this.moCurrentMsg, out fQueued);
                return fQueued;
            }
            else
            {
                this.EMessageReceived(this, null, out fQueued);
                return true;
            }
        }

        /// <summary>
        /// v3.6.0, helper for special trace.
        /// </summary>
        /// <param name="fDataSent"></param>
        /// <param name="strData"></param>
        private void WriteTrace(bool fDataSent, string strData)
        {
            try
            {
                // The file is opened, appended to and closed on every call; ">>" marks sent text
                // and "<<" received text.
                StreamWriter txtwr = File.AppendText(this.mParms.P_strTraceFile);
                txtwr.Write(string.Format("[{0} {1:HH:mm:ss}] ", this.PintClientIndex, DateTime.Now) + (fDataSent ? ">>" : "<<") + strData);
                txtwr.Close();
            }
            catch (Exception ex)
            {
                // A trace failure is only reported and never interrupts the dialog.
                if (ESMTPError != null)
                {
                    ESMTPError(this, "write SMTP trace", this.PintClientIndex, ex.Message, 0, string.Empty);
                }
            }
        }
    }
}
