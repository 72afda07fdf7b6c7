/*
 * Listens for SMTP connections over TCP, wraps each accepted socket in a CSmtpClientConn served on
 * its own thread, and re-raises that connection's events as server events tagged with its client
 * index. MServerStart opens the listener and starts an asynchronous accept chain, in which each
 * AcceptClient call re-arms the next accept before handing off the connection. The mtcpClients
 * list is shared by the accept callback and the worker threads, and additions and removals happen
 * under lock(this). MServerStop closes the listener and, if asked, the sockets of the listed
 * connections.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Collections.Generic;
using System.Threading;
using TalneFen;

namespace LannoLix
{
    /// <summary>
    /// Supports ESMTP. MailGate gateway.
    /// MaxClients = 2
    /// </summary>
    public class CSmtpServer
    {
        /// <summary>
        /// Used both for the full flag passed to new connections and as the upper bound of client
        /// indexes 1..MAXCLIENTS.
        /// </summary>
        const int MAXCLIENTS = 2;

        /// <summary>
        /// Set by MServerStart; AcceptClient reads it to re-arm accepting and to detect that the
        /// listener has been stopped.
        /// </summary>
        TcpListener tcpListener;
        /// <summary>
        /// Added to by AcceptClient and removed from by HandleClientComm when MServe returns; its
        /// count drives mCanAccept and its indexes drive mGetClientIndex.
        /// </summary>
        List<CSmtpClientConn> mtcpClients;
        /// <summary>
        /// The same reference is handed to every new connection, so all connections share one
        /// parameter object.
        /// </summary>
        CSmtpClientConnParms mSmtpClientParms;

        /// <summary>
        /// These events are raised from worker threads through the smtpClient_ handlers below, so
        /// handlers can run concurrently for different connections.
        /// </summary>
        public event SMTPConnectionRequestHandler ESMTPConnectionRequest;
        public event SMTPConnectionOpenHandler ESMTPConnectionOpen;
        
        public event SMTPConnectionClosedHandler ESMTPConnectionClosed;
        public event SMTPError ESMTPError;
        public event MailFromReceived EMailFromReceived;
        public event MessageReceived EMessageReceived;
        public event SMTPDialog ESMTPDialog;

        #region ctor
        /// <summary>
        /// Opens no socket; MServerStart must be called before anything is accepted.
        /// </summary>
        public CSmtpServer(CSmtpClientConnParms oSmtpClientParms)
        {
            mtcpClients = new List<CSmtpClientConn>();
            mSmtpClientParms = oSmtpClientParms;
        }
        #endregion

        #region PUBLIC PROPERTIES
        /// <summary>
        /// Holds the address actually used, which can differ from the one passed: IPAddress.Any
        /// becomes IPv6Any, or falls back to Any.
        /// </summary>
        public IPAddress PListeningOnAddr { get; private set; }
        public int PListingOnPort { get; private set; }
        public string PTraceFile { get; set; }
        #endregion

        #region PUBLIC METHODS
        public void MServerStart(IPAddress ipAddress, int intPort)
        {
            // IPAddress has no == operator, so this compares references and only the IPAddress.Any
            // instance itself is switched to IPv6.
            if (ipAddress == IPAddress.Any)
            {
                // use IPv6 by default, unless IPv6 address was explicitly specified:
                ipAddress = IPAddress.IPv6Any;
            }

            //Open port for listening...
            try
            {
                // If an IPv6 socket cannot be created, the resulting SocketException lands in the
                // catch below.
                tcpListener = new TcpListener(ipAddress, intPort);
            }
            catch (SocketException)
            {
                if (ipAddress == IPAddress.IPv6Any)
                {
                    // system does not support IPv6, fallback to IPv4
                    ipAddress = IPAddress.Any;
                    // A failure on the IPv4 fallback is not caught and reaches the caller.
                    tcpListener = new TcpListener(ipAddress, intPort);
                }
                else
                {
                    // Failures for any explicitly given address are rethrown with their original
                    // stack.
                    throw;
                }
            }

            // Clearing IPv6Only makes the IPv6 socket accept IPv4 clients too, as IPv4-mapped
            // addresses; it has to happen before Start binds the socket.
            if (ipAddress == IPAddress.IPv6Any)
            {
                // enable both IPv6 and IPv4:
                tcpListener.Server.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, false);
            }

            // Start binds the port and throws if it is taken, so the two properties below are set
            // only after a successful start.
            tcpListener.Start();
            // Put a null value to start async accepting on a new thread.
            // Call the AcceptClient() callback when the client connects.
            tcpListener.BeginAcceptTcpClient(AcceptClient, null);
            PListeningOnAddr = ipAddress;
            PListingOnPort = intPort;
        }

        /// <summary>
        /// Runs on a thread-pool thread each time a pending accept completes, including when
        /// MServerStop closes the listener.
        /// </summary>
        void AcceptClient(IAsyncResult ar)
        {
            // Check that the listener is still alive.
            if (tcpListener.Server == null || !tcpListener.Server.IsBound)
            {
                // disposed
                return;
            }

            //Acquire new TcpClient
            TcpClient tcpClient = null;

            // After the listener is stopped, EndAcceptTcpClient throws ObjectDisposedException,
            // handled below.
            try
            {
                // Accept the client.
                tcpClient = tcpListener.EndAcceptTcpClient(ar);
            }
            catch (SocketException)
            {
                // Returning here ends the accept chain, because no further BeginAcceptTcpClient is
                // issued.
                return;
            }
            catch (ObjectDisposedException)
            {
                return;
            }

            if (tcpClient == null)
            {
                return;
            }

            // Listen for next client!!
            tcpListener.BeginAcceptTcpClient(AcceptClient, null);

            // Bind Processing to a separate thread:
            Thread tcpHandler = new Thread(new ParameterizedThreadStart(HandleClientComm));
            // A connection beyond the limit is still accepted and handed the full flag from
            // mCanAccept; index and flag are read under the lock together with the Add below. With
            // two clients active, the third gets index 3 and false.
            CSmtpClientConn smtpClientConn;
            lock (this)
            {
                // The connection is created inside the lock so that the index and the full flag
                // reflect the list exactly as it stands when this client is added.
                smtpClientConn = new CSmtpClientConn(tcpClient, this.mGetClientIndex(), this.mCanAccept(), mSmtpClientParms);
                this.mtcpClients.Add(smtpClientConn);
            }
            // The worker thread starts outside the lock; HandleClientComm removes the connection
            // from the list when it ends.
            tcpHandler.Start(smtpClientConn);
        }

        /// <summary>
        /// Does no locking of its own; callers hold lock(this) so the count cannot change
        /// underneath.
        /// </summary>
        private bool mCanAccept()
        {
            return this.mtcpClients.Count < MAXCLIENTS;
        }

        /// <summary>
        /// Get 1 or 2, or MAXCLIENTS + 1 if all indexes are taken.
        /// </summary>
        private int mGetClientIndex()
        {
            // Returns the lowest free index: if index 1 is held and 2 is free it returns 2, and
            // once the client with index 1 leaves, the next client gets 1 again.
            for (int i = 1; i <= MAXCLIENTS; i++)
            {
                bool fIdxExists = false;
                foreach (CSmtpClientConn oSmtpClientConn in this.mtcpClients)
                {
                    if (oSmtpClientConn.PintClientIndex == i)
                    {
                        fIdxExists = true;
                        break;
                    }
                }
                if (!fIdxExists)
                {
                    return i;
                }
            }
            return MAXCLIENTS + 1;
        }

        /// <summary>
        /// Every exception is swallowed, so callers get no indication that closing failed.
        /// </summary>
        public void MServerStop(bool fDisconnectClients)
        {
            //CLOSE PORT
            try
            {
                // Closing the listener completes the pending accept, and AcceptClient then returns
                // without re-arming.
                tcpListener.Stop();
                if (fDisconnectClients)
                {
                    foreach (CSmtpClientConn oSmtpClientConn in mtcpClients)
                    {
                        if (oSmtpClientConn.P_tcpClient != null)
                        {
                            // Each close has its own try, so one failing client does not stop the
                            // others from being closed.
                            try
                            {
                                oSmtpClientConn.P_tcpClient.Close();
                            }
                            catch (Exception) { }
                        }
                    }
                }
            }
            catch (SocketException)
            {
                // I dont want to raise error - may cause circular refrence.
            }
            catch (Exception)
            {
                //Dont wanna raise exceptions -
                //this causes this function to get called again!
            }
        }

        /// <summary>
        /// Broadcasts one line to every listed connection, adding the CRLF terminator that SMTP
        /// lines require.
        /// </summary>
        public void SendData(string strData)
        {
            //send to all clients.
            if (this.mtcpClients != null)
            {
                foreach (CSmtpClientConn oSmtpClientConn in mtcpClients)
                {
                    if (oSmtpClientConn != null)
                    {
                        SendData(oSmtpClientConn.P_tcpClient, strData + "\r\n");
                    }
                }
            }
        }
        #endregion


#pragma warning disable 0168

        //This is called on a separate thread 
        private void HandleClientComm(object client)
        {
            // Subscribes the forwarders before MServe, so every event the connection raises while
            // serving reaches this server; the thread stays here until MServe returns.
            CSmtpClientConn sender = (CSmtpClientConn)client;
            sender.ESMTPConnectionRequest += new CSmtpClientConn.SMTPConnectionRequestHandler(smtpClient_ESMTPConnectionRequest);
            sender.ESMTPConnectionOpen += new CSmtpClientConn.SMTPConnectionOpenHandler(smtpClient_SMTPConnectionOpen);
            sender.ESMTPConnectionClosed += new CSmtpClientConn.SMTPConnectionClosedHandler(smtpClient_ESMTPConnectionClosed);
            sender.ESMTPError += new CSmtpClientConn.SMTPError(smtpClient_ESMTPError);
            sender.EMailFromReceived += new CSmtpClientConn.MailFromReceived(smtpClient_EMailFromReceived);
            sender.EMessageReceived += new CSmtpClientConn.MessageReceived(smtpClient_EMessageReceived);
            sender.ESMTPDialog += new CSmtpClientConn.SMTPDialog(smtpClient_ESMTPDialog);
            sender.MServe();
            lock (this)
            {
                // Removal frees the client index and the connection slot for the next client.
                this.mtcpClients.Remove(sender);
            }
        }


        private void smtpClient_ESMTPConnectionRequest(CSmtpClientConn sender, System.Net.EndPoint remoteIpAddress, out bool fAccept)
        {
            // With no subscriber the connection is accepted; with several, the out value of the
            // last subscriber invoked wins.
            fAccept = true; //DEFAULT
            if (this.ESMTPConnectionRequest != null)
            {
                this.ESMTPConnectionRequest(this, sender.PintClientIndex, remoteIpAddress, out fAccept);
            }
        }

        private void smtpClient_ESMTPDialog(CSmtpClientConn sender, bool fDataSent, string strData)
        {
            if (this.ESMTPDialog != null)
            {
                this.ESMTPDialog(this, sender.PintClientIndex, fDataSent, strData);
            }
        }

        private void smtpClient_EMessageReceived(CSmtpClientConn sender, COblavikSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued)
        {
            // Without a subscriber the message is reported as not queued.
            fSuccessfullyQueued = false;
            if (this.EMessageReceived != null)
            {
                this.EMessageReceived(this, sender.PintClientIndex, oSmtpMsg, out fSuccessfullyQueued);
            }
        }

        /// <summary>
        /// Forwards the MAIL FROM decision; without a subscriber the sender is accepted with reason
        /// Undefined and a max size of 0.
        /// </summary>
        private void smtpClient_EMailFromReceived(CSmtpClientConn sender, string strOrig, int intSize, out bool fAccept, out CSmtpServer.MsgRefusedReason enumReason, out int intMaxSize)
        {
            if (this.EMailFromReceived != null)
            {
                this.EMailFromReceived(this, sender.PintClientIndex, strOrig, intSize, out fAccept, out enumReason, out intMaxSize);
            }
            else
            {
                fAccept = true;
                enumReason = MsgRefusedReason.Undefined;
                intMaxSize = 0;
            }
        }

        private void smtpClient_ESMTPError(CSmtpClientConn sender, string strContext, int intNumber, string strDescr, int intSCode, string strSource)
        {
            if (this.ESMTPError != null)
            {
                this.ESMTPError(this, sender.PintClientIndex, strContext, intNumber, strDescr, intSCode, strSource);
            }
        }

        private void smtpClient_ESMTPConnectionClosed(CSmtpClientConn sender, bool fHasBeenRefused, string strRefusedAddr)
        {
            if (this.ESMTPConnectionClosed != null)
            {
                this.ESMTPConnectionClosed(this, sender.PintClientIndex, fHasBeenRefused, strRefusedAddr);
            }
        }

        private void smtpClient_SMTPConnectionOpen(CSmtpClientConn sender, bool fEsmpt, string strSenderDomain)
        {
            if (this.ESMTPConnectionOpen != null)
            {
                this.ESMTPConnectionOpen(this, sender.PintClientIndex, fEsmpt, strSenderDomain);
            }
        }



        private void SendData(TcpClient tcpClient, string strData)
        {
            // Writes synchronously on the caller's thread; errors from a closed socket propagate
            // to the public SendData and stop the broadcast.
            NetworkStream networkStream = tcpClient.GetStream();
            // ASCII encoding replaces any non-ASCII character with '?'.
            ASCIIEncoding dataEncoding = new ASCIIEncoding();
            Byte[] data = dataEncoding.GetBytes(strData);
            networkStream.Write(data, 0, data.Length);
            networkStream.Flush();
        }



        #region Event Triggers
        #region SMTPConnectionRequest
        /// <summary>
        /// Reasons a MailFromReceived subscriber can report when it refuses a sender.
        /// </summary>
        public enum MsgRefusedReason { Undefined = 0, Forbidden = 1, TooBig = 2, NoSmtpLogin = 3 }
        public delegate void SMTPConnectionRequestHandler(CSmtpServer sender, int intClientIndex, System.Net.EndPoint remoteEndpoint, out bool fAccept);
        public delegate void SMTPConnectionOpenHandler(CSmtpServer sender, int intClientIndex, bool fEsmpt, string strSenderDomain);
        #endregion

        #region SMTPConnectionClosed
        public delegate void SMTPConnectionClosedHandler(CSmtpServer sender, int intClientIndex, bool fHasBeenRefused, string strRefusedAddr);
        #endregion

        #region SMTPError
        public delegate void SMTPError(CSmtpServer sender, int intClientIndex, string strContext, int intNumber, string strDescr, int intSCode, string strSource);
        #endregion

        #region MailFromReceived
        /// <summary>
        /// The subscriber must assign all three out values: whether to accept, the refusal reason,
        /// and a max size.
        /// </summary>
        public delegate void MailFromReceived(CSmtpServer sender, int intClientIndex, string strOrig, int intSize, out bool fAccept, out MsgRefusedReason enumReason, out int intMaxSize);
        #endregion

        #region MessageReceived
        /// <summary>
        /// fSuccessfullyQueued tells the connection whether the subscriber took over the message.
        /// </summary>
        public delegate void MessageReceived(CSmtpServer sender, int intClientIndex, COblavikSmtpMsg oSmtpMsg, out bool fSuccessfullyQueued);
        #endregion

        #region ESMTPDialog
        public delegate void SMTPDialog(CSmtpServer sender, int intClientIndex, bool fDataSent, string strData);
        #endregion
        #endregion
    }
}
