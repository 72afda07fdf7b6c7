// Stand-in for the paid Rebex library (not to be had here), written from its callers in 004_RenroLin:
// the POP3 client and its Begin/End calls, handing the protocol on to MailKit's Pop3Client.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using MailKit.Net.Pop3;

namespace Rebex.Net
{
    /// <summary>
    /// Pop3 holds one MailKit Pop3Client at a time, and Connect disposes any earlier one before
    /// making the next. Login, listing, deleting and retrieval go through Run, which puts the
    /// session in the state for that step and then back to Ready or Disconnected, depending on
    /// whether the client is still connected. Pop3Exception.From maps MailKit's exceptions onto
    /// Pop3Exception statuses and passes any other exception through unchanged. The Begin/End pairs
    /// in Rebex.Legacy wrap these same calls in AsyncOp.
    /// </summary>
    public enum Pop3State { Disconnected, Connecting, Ready, Sending, Reading, DataReceiving, Disconnecting }

    public enum Pop3Authentication { Auto = 0 }

    [Flags]
    public enum Pop3ListFields { SequenceNumber = 1, UniqueId = 2, Length = 4 }

    public enum Pop3ExceptionStatus { UnclassifiableError, Timeout, AsyncError, ConnectionClosed, ProtocolError, ServerProtocolViolation }

    public class Pop3Exception : NetworkSessionException
    {
        public Pop3Exception(string message, Pop3ExceptionStatus status, Exception inner) : base(message, inner) { Status = status; }
        public Pop3ExceptionStatus Status { get; private set; }

        internal static Exception From(Exception ex)
        {
            if (ex is Pop3Exception) return ex;
            if (Tls.IsTimeout(ex)) return new Pop3Exception(ex.Message, Pop3ExceptionStatus.Timeout, ex);
            if (ex is Pop3CommandException || ex is MailKit.Security.AuthenticationException || ex is NotSupportedException || ex is MailKit.ServiceNotAuthenticatedException)
                return new Pop3Exception(ex.Message, Pop3ExceptionStatus.ProtocolError, ex);
            if (ex is MailKit.ServiceNotConnectedException || (ex is Pop3ProtocolException && ex.Message.IndexOf("disconnected", StringComparison.OrdinalIgnoreCase) >= 0))
                return new Pop3Exception(ex.Message, Pop3ExceptionStatus.ConnectionClosed, ex);
            if (ex is Pop3ProtocolException) return new Pop3Exception(ex.Message, Pop3ExceptionStatus.ServerProtocolViolation, ex);
            return ex;
        }
    }

    public class Pop3Settings
    {
        public bool IgnoreInvalidEndings { get; set; }
        public bool IgnoreUnparsableHeaders { get; set; }
        public bool IgnoreUnparsableSignatures { get; set; }
        /// <summary>
        /// Connect hands Tls.Prepare only SslAllowedVersions and the certificate verifier, so
        /// SslAllowedSuites does not narrow the cipher suites here as it does in Rebex.
        /// </summary>
        public ICertificateVerifier SslServerCertificateVerifier { get; set; }
        public TlsCipherSuite SslAllowedSuites { get; set; }
        public TlsVersion SslAllowedVersions { get; set; }
    }

    public class Pop3ConnectionState
    {
        internal Pop3ConnectionState(bool connection) { Connection = connection; }
        public bool Connection { get; private set; }
    }

    public class Pop3MessageInfo
    {
        internal Pop3MessageInfo(int sequenceNumber, string uniqueId, long length)
        {
            SequenceNumber = sequenceNumber;
            UniqueId = uniqueId;
            Length = length;
        }
        public int SequenceNumber { get; private set; }
        public string UniqueId { get; private set; }
        public long Length { get; private set; }
    }

    public class Pop3MessageCollection
    {
        private readonly List<Pop3MessageInfo> mList = new List<Pop3MessageInfo>();
        internal void Add(Pop3MessageInfo info) { mList.Add(info); }
        public int Count { get { return mList.Count; } }
        public Pop3MessageInfo this[int index] { get { return mList[index]; } }
    }

    public class Pop3CommandSentEventArgs : CommandSentEventArgs { internal Pop3CommandSentEventArgs(string command) : base(command) { } }
    public class Pop3ResponseReadEventArgs : ResponseReadEventArgs { internal Pop3ResponseReadEventArgs(string response) : base(response) { } }
    public class Pop3StateChangedEventArgs : StateChangedEventArgs<Pop3State> { internal Pop3StateChangedEventArgs(Pop3State oldState, Pop3State newState) : base(oldState, newState) { } }
    public class Pop3TransferProgressEventArgs : TransferProgressEventArgs { internal Pop3TransferProgressEventArgs(long transferred, long sinceLast) : base(transferred, sinceLast) { } }

    public class Pop3 : IDisposable
    {
        private Pop3Client mClient;
        private Pop3State mState = Pop3State.Disconnected;

        public Pop3()
        {
            Settings = new Pop3Settings();
            Timeout = 60000;
        }

        public event EventHandler<Pop3CommandSentEventArgs> CommandSent;
        public event EventHandler<Pop3ResponseReadEventArgs> ResponseRead;
        public event EventHandler<Pop3StateChangedEventArgs> StateChanged;
        public event EventHandler<Pop3TransferProgressEventArgs> TransferProgress;

        /// <summary>
        /// Gives the version of the MailKit assembly that holds Pop3Client, not the Rebex
        /// component's own version as the Rebex property does.
        /// </summary>
        public static Version Version { get { return typeof(Pop3Client).Assembly.GetName().Version; } }

        public Pop3Settings Settings { get; set; }
        public ILogWriter LogWriter { get; set; }

        public int Timeout
        {
            get { return mTimeout; }
            set { mTimeout = value; if (mClient != null) mClient.Timeout = value; }
        }
        private int mTimeout;

        public Pop3State State { get { return mState; } }
        public bool IsAuthenticated { get { return mClient != null && mClient.IsAuthenticated; } }
        public TlsSocket TlsSocket { get { return mClient != null && mClient.IsConnected && mClient.IsSecure ? new TlsSocket(mClient) : null; } }

        public Pop3ConnectionState GetConnectionState() { return new Pop3ConnectionState(mClient != null && mClient.IsConnected); }

        private void SetState(Pop3State state)
        {
            var old = mState;
            if (old == state) return;
            mState = state;
            var h = StateChanged;
            if (h != null) h(this, new Pop3StateChangedEventArgs(old, state));
        }

        // runs one protocol step in the given state; afterwards the session is Ready again or Disconnected
        private T Run<T>(Pop3State during, Func<T> step)
        {
            if (mClient == null) throw new Pop3Exception("Not connected to the server.", Pop3ExceptionStatus.ConnectionClosed, null);
            SetState(during);
            try
            {
                T result = step();
                SetState(mClient.IsConnected ? Pop3State.Ready : Pop3State.Disconnected);
                return result;
            }
            catch (Exception ex)
            {
                SetState(mClient.IsConnected ? Pop3State.Ready : Pop3State.Disconnected);
                throw Pop3Exception.From(ex);
            }
        }

        internal string Connect(string host, int port, SslMode mode)
        {
            if (mClient != null) mClient.Dispose();
            var bridge = new ProtocolBridge(typeof(Pop3), () => LogWriter,
                c => { var h = CommandSent; if (h != null) h(this, new Pop3CommandSentEventArgs(c)); },
                r => { var h = ResponseRead; if (h != null) h(this, new Pop3ResponseReadEventArgs(r)); });
            mClient = new Pop3Client(bridge);
            mClient.Timeout = Timeout;
            mClient.Disconnected += (s, e) => SetState(Pop3State.Disconnected);
            Tls.Prepare(mClient, host, Settings.SslAllowedVersions, Settings.SslServerCertificateVerifier);
            SetState(Pop3State.Connecting);
            try
            {
                mClient.Connect(host, port, Tls.Options(mode));
            }
            catch (Exception ex)
            {
                SetState(Pop3State.Disconnected);
                throw Pop3Exception.From(ex);
            }
            SetState(Pop3State.Ready);
            return bridge.FirstResponse;
        }

        internal void Login(string user, string password)
        {
            Run(Pop3State.Sending, () => { mClient.Authenticate(user, password); return 0; });
        }

        internal Pop3MessageCollection GetMessageList(Pop3ListFields fields)
        {
            return Run(Pop3State.Reading, () =>
            {
                int count = mClient.Count;
                IList<int> sizes = count > 0 && (fields & Pop3ListFields.Length) != 0 ? mClient.GetMessageSizes() : null;
                IList<string> uids = count > 0 && (fields & Pop3ListFields.UniqueId) != 0 ? mClient.GetMessageUids() : null;
                var list = new Pop3MessageCollection();
                for (int i = 0; i < count; i++)
                    list.Add(new Pop3MessageInfo(i + 1, uids == null ? string.Empty : uids[i], sizes == null ? -1 : sizes[i]));
                return list;
            });
        }

        public void Delete(int sequenceNumber)
        {
            Run(Pop3State.Sending, () => { mClient.DeleteMessage(sequenceNumber - 1); return 0; });
        }

        public long GetMessageHeaders(int sequenceNumber, Stream output)
        {
            return Run(Pop3State.Reading, () => CopyMessage(sequenceNumber, output, true));
        }

        internal long GetMessage(int sequenceNumber, Stream output)
        {
            return Run(Pop3State.DataReceiving, () => CopyMessage(sequenceNumber, output, false));
        }

        // appends the message (or its header) to the caller's stream and returns the number of bytes
        private long CopyMessage(int sequenceNumber, Stream output, bool headersOnly)
        {
            long total = 0;
            using (var input = mClient.GetStream(sequenceNumber - 1, headersOnly, CancellationToken.None, new TransferProgress((t, d) => { var h = TransferProgress; if (h != null) h(this, new Pop3TransferProgressEventArgs(t, d)); })))
            {
                var buffer = new byte[8192];
                int n;
                while ((n = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    output.Write(buffer, 0, n);
                    total += n;
                }
            }
            return total;
        }

        internal string Disconnect(bool rollback)
        {
            if (mClient == null || !mClient.IsConnected) return string.Empty;
            SetState(Pop3State.Disconnecting);
            try
            {
                if (rollback) mClient.Reset();
                mClient.Disconnect(true);
            }
            catch (Exception ex)
            {
                SetState(Pop3State.Disconnected);
                throw Pop3Exception.From(ex);
            }
            SetState(Pop3State.Disconnected);
            return LastResponse;
        }

        private string LastResponse
        {
            get { var b = mClient.ProtocolLogger as ProtocolBridge; return b == null ? string.Empty : b.LastResponse; }
        }

        public void Dispose()
        {
            if (mClient != null) mClient.Dispose();
            SetState(Pop3State.Disconnected);
        }
    }
}

namespace Rebex.Legacy
{
    using Rebex.Net;

    /// <summary>The Begin/End (IAsyncResult) form of the POP3 calls.</summary>
    public static class Pop3Extensions
    {
        public static IAsyncResult BeginConnect(Pop3 pop3, string serverName, int serverPort, SslMode security, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => pop3.Connect(serverName, serverPort, security), callback, state);
        }
        public static string EndConnect(Pop3 pop3, IAsyncResult asyncResult) { return AsyncOp.End<string>(asyncResult); }

        public static IAsyncResult BeginLogin(Pop3 pop3, string userName, string password, Pop3Authentication method, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => { pop3.Login(userName, password); return 0; }, callback, state);
        }
        public static void EndLogin(Pop3 pop3, IAsyncResult asyncResult) { AsyncOp.End<int>(asyncResult); }

        public static IAsyncResult BeginGetMessageList(Pop3 pop3, Pop3ListFields fields, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => pop3.GetMessageList(fields), callback, state);
        }
        public static Pop3MessageCollection EndGetMessageList(Pop3 pop3, IAsyncResult asyncResult) { return AsyncOp.End<Pop3MessageCollection>(asyncResult); }

        public static IAsyncResult BeginDisconnect(Pop3 pop3, bool rollback, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => pop3.Disconnect(rollback), callback, state);
        }
        public static string EndDisconnect(Pop3 pop3, IAsyncResult asyncResult) { return AsyncOp.End<string>(asyncResult); }

        public static IAsyncResult BeginDelete(Pop3 pop3, int sequenceNumber, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => { pop3.Delete(sequenceNumber); return 0; }, callback, state);
        }
        public static void EndDelete(Pop3 pop3, IAsyncResult asyncResult) { AsyncOp.End<int>(asyncResult); }

        public static IAsyncResult BeginGetMessageHeaders(Pop3 pop3, int sequenceNumber, Stream output, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => pop3.GetMessageHeaders(sequenceNumber, output), callback, state);
        }
        public static long EndGetMessageHeaders(Pop3 pop3, IAsyncResult asyncResult) { return AsyncOp.End<long>(asyncResult); }

        public static IAsyncResult BeginGetMessage(Pop3 pop3, int sequenceNumber, Stream output, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => pop3.GetMessage(sequenceNumber, output), callback, state);
        }
        public static long EndGetMessage(Pop3 pop3, IAsyncResult asyncResult) { return AsyncOp.End<long>(asyncResult); }
    }
}
