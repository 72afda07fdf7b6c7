// Stand-in for the paid Rebex library (not to be had here), written from its callers in 004_RenroLin:
// the SMTP client and its Begin/End calls, handing the protocol on to MailKit's SmtpClient, and the
// MX lookup, handing on to the DnsClient package.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using MailKit;
using MailKit.Net.Smtp;
using MimeKit;

namespace Rebex.Net
{
    /// <summary>
    /// Smtp holds one MailKit-based Client at a time; Connect disposes any earlier one, then
    /// applies the enabled extensions once the server's capabilities are known. Login, Send and
    /// disconnecting go through Run, which sets the state for the step and afterwards Ready or
    /// Disconnected. SmtpException.From maps the failure, and for an authentication failure it
    /// builds a response from the last reply line the bridge logged. The nested Client hooks
    /// MailKit's recipient, envelope-id and DSN callbacks to the owner's RejectedRecipient event
    /// and DSN settings. MXResolver queries MX records through the DnsClient package.
    /// </summary>
    public enum SmtpState { Disconnected, Disposed, Connecting, Sending, Transferring, Processing, Reading, Ready }

    /// <summary>Numbers equal to RenroLin's LannetraSmtpAuthentication, which converts between the two by number.</summary>
    public enum SmtpAuthentication { Auto = 0, Plain = 1, DigestMD5 = 2, CramMD5 = 3, Login = 4, Ntlm = 7, GssApi = 9 }

    /// <summary>ESMTP extensions the client may use (this stand-in's own bit table).</summary>
    [Flags]
    public enum SmtpExtensions : long
    {
        None = 0, Pipelining = 0x1, EightBitMime = 0x2, Chunking = 0x4, BinaryMime = 0x8,
        Tls = 0x10000, Size = 0x20000, Dsn = 0x40000, EnhancedStatusCodes = 0x80000, SmtpUtf8 = 0x100000,
        All = 0x1F000F
    }

    public enum DeliveryStatusNotificationOriginalMessageMethod { None = 0, HeadersOnly = 1, FullMessage = 2 }

    /// <summary>Numbers equal to the service's DSN setting (Never 0, Success 1, Failure 2, Delay 4).</summary>
    [Flags]
    public enum DeliveryStatusNotificationConditions { None = 0, Success = 1, Failure = 2, Delay = 4, All = 7 }

    public enum SmtpExceptionStatus { UnclassifiableError, Timeout, AsyncError, ProtocolError, OperationAborted, ConnectionClosed }

    public class SmtpResponse
    {
        internal SmtpResponse(int code, string description)
        {
            Code = code;
            Description = description;
            Raw = code + " " + description;
        }
        public int Code { get; private set; }
        public string Description { get; private set; }
        public string Raw { get; private set; }
    }

    public class SmtpException : NetworkSessionException
    {
        public SmtpException(string message, SmtpExceptionStatus status, SmtpResponse response, Exception inner) : base(message, inner)
        {
            Status = status;
            Response = response;
        }
        public SmtpExceptionStatus Status { get; private set; }
        public SmtpResponse Response { get; private set; }

        internal static Exception From(Exception ex, string lastResponse)
        {
            if (ex is SmtpException) return ex;
            if (Tls.IsTimeout(ex)) return new SmtpException(ex.Message, SmtpExceptionStatus.Timeout, null, ex);
            if (ex is OperationCanceledException) return new SmtpException(ex.Message, SmtpExceptionStatus.OperationAborted, null, ex);
            var ce = ex as SmtpCommandException;
            if (ce != null)
            {
                var r = new SmtpResponse((int)ce.StatusCode, ce.Message);
                return new SmtpException(r.Raw, SmtpExceptionStatus.ProtocolError, r, ex);
            }
            if (ex is MailKit.Security.AuthenticationException || ex is NotSupportedException)
            {
                SmtpResponse r = null;
                int code;
                if (!string.IsNullOrEmpty(lastResponse) && lastResponse.Length > 3 && int.TryParse(lastResponse.Substring(0, 3), out code))
                    r = new SmtpResponse(code, lastResponse.Substring(4));
                return new SmtpException(ex.Message, SmtpExceptionStatus.ProtocolError, r, ex);
            }
            if (ex is MailKit.ServiceNotConnectedException || ex is SmtpProtocolException)
                return new SmtpException(ex.Message, SmtpExceptionStatus.ConnectionClosed, null, ex);
            return ex;
        }
    }

    public class SmtpSettings
    {
        public bool AllowNullSender { get; set; }
        public bool SendWithNoBuffer { get; set; }
        public bool SkipContentTransferEncodingCheck { get; set; }
        public ICertificateVerifier SslServerCertificateVerifier { get; set; }
        /// <summary>
        /// Connect hands Tls.Prepare only SslAllowedVersions and the certificate verifier, so
        /// SslAllowedSuites does not narrow the cipher suites here as it does in Rebex.
        /// </summary>
        public TlsCipherSuite SslAllowedSuites { get; set; }
        public TlsVersion SslAllowedVersions { get; set; }
    }

    public class SmtpCommandSentEventArgs : CommandSentEventArgs { internal SmtpCommandSentEventArgs(string command) : base(command) { } }
    public class SmtpResponseReadEventArgs : ResponseReadEventArgs { internal SmtpResponseReadEventArgs(string response) : base(response) { } }
    public class SmtpStateChangedEventArgs : StateChangedEventArgs<SmtpState> { internal SmtpStateChangedEventArgs(SmtpState oldState, SmtpState newState) : base(oldState, newState) { } }
    public class SmtpTransferProgressEventArgs : TransferProgressEventArgs { internal SmtpTransferProgressEventArgs(long transferred, long sinceLast) : base(transferred, sinceLast) { } }

    public class SmtpRejectedRecipientEventArgs : EventArgs
    {
        internal SmtpRejectedRecipientEventArgs(string recipient, SmtpResponse response) { Recipient = recipient; Response = response; }
        public string Recipient { get; private set; }
        public SmtpResponse Response { get; private set; }
        /// <summary>True: go on with the other recipients; False: the send fails.</summary>
        public bool Ignore { get; set; }
    }

    public class Smtp : IDisposable
    {
        private Client mClient;
        private ProtocolBridge mBridge;
        private SmtpState mState = SmtpState.Disconnected;
        private SmtpExtensions mEnabled = SmtpExtensions.All;
        private string mHost;
        private int mPort;

        public Smtp()
        {
            Settings = new SmtpSettings();
            Timeout = 60000;
        }

        public event EventHandler<SmtpCommandSentEventArgs> CommandSent;
        public event EventHandler<SmtpResponseReadEventArgs> ResponseRead;
        public event EventHandler<SmtpStateChangedEventArgs> StateChanged;
        public event EventHandler<SmtpTransferProgressEventArgs> TransferProgress;
        public event EventHandler<SmtpRejectedRecipientEventArgs> RejectedRecipient;

        /// <summary>
        /// Gives the version of the MailKit assembly that holds SmtpClient, not the Rebex
        /// component's own version as the Rebex property does.
        /// </summary>
        public static Version Version { get { return typeof(SmtpClient).Assembly.GetName().Version; } }

        public SmtpSettings Settings { get; set; }
        public ILogWriter LogWriter { get; set; }
        public string ClientDomain { get; set; }
        public DeliveryStatusNotificationOriginalMessageMethod DeliveryStatusNotificationOriginalMessageMethod { get; set; }
        public DeliveryStatusNotificationConditions DeliveryStatusNotificationConditions { get; set; }

        public int Timeout
        {
            get { return mTimeout; }
            set { mTimeout = value; if (mClient != null) mClient.Timeout = value; }
        }
        private int mTimeout;

        public SmtpState State { get { return mState; } }
        private bool IsConnected { get { return mClient != null && mClient.IsConnected; } }
        public TlsSocket TlsSocket { get { return IsConnected && mClient.IsSecure ? new TlsSocket(mClient) : null; } }
        public long MaxMailSize { get { return mClient == null ? 0 : mClient.MaxSize; } }

        /// <summary>The extensions the server offers (known once connected).</summary>
        public SmtpExtensions SupportedExtensions
        {
            get
            {
                var result = SmtpExtensions.None;
                if (mClient == null) return result;
                foreach (var pair in Map)
                    if ((mClient.Capabilities & pair.Value) != 0) result |= pair.Key;
                return result;
            }
        }

        /// <summary>The extensions the client may use.</summary>
        public SmtpExtensions EnabledExtensions
        {
            get { return mEnabled; }
            set { mEnabled = value; ApplyEnabled(); }
        }

        private static readonly Dictionary<SmtpExtensions, SmtpCapabilities> Map = new Dictionary<SmtpExtensions, SmtpCapabilities>
        {
            { SmtpExtensions.Pipelining, SmtpCapabilities.Pipelining }, { SmtpExtensions.EightBitMime, SmtpCapabilities.EightBitMime },
            { SmtpExtensions.Chunking, SmtpCapabilities.Chunking }, { SmtpExtensions.BinaryMime, SmtpCapabilities.BinaryMime },
            { SmtpExtensions.Tls, SmtpCapabilities.StartTLS }, { SmtpExtensions.Size, SmtpCapabilities.Size },
            { SmtpExtensions.Dsn, SmtpCapabilities.Dsn }, { SmtpExtensions.EnhancedStatusCodes, SmtpCapabilities.EnhancedStatusCodes },
            { SmtpExtensions.SmtpUtf8, SmtpCapabilities.UTF8 },
        };

        // MailKit lets a capability be switched off after EHLO, never on
        private void ApplyEnabled()
        {
            if (!IsConnected) return;
            foreach (var pair in Map)
                if ((mEnabled & pair.Key) == 0) mClient.Capabilities &= ~pair.Value;
        }

        public void CheckConnectionState()
        {
            if (!IsConnected) throw new SmtpException("Not connected to the server.", SmtpExceptionStatus.ConnectionClosed, null, null);
        }

        private void SetState(SmtpState state)
        {
            var old = mState;
            if (old == state || old == SmtpState.Disposed) return;
            mState = state;
            var h = StateChanged;
            if (h != null) h(this, new SmtpStateChangedEventArgs(old, state));
        }

        private T Run<T>(SmtpState during, Func<T> step)
        {
            if (mClient == null) throw new SmtpException("Not connected to the server.", SmtpExceptionStatus.ConnectionClosed, null, null);
            SetState(during);
            try
            {
                T result = step();
                SetState(IsConnected ? SmtpState.Ready : SmtpState.Disconnected);
                return result;
            }
            catch (Exception ex)
            {
                SetState(IsConnected ? SmtpState.Ready : SmtpState.Disconnected);
                throw SmtpException.From(ex, mBridge.LastResponse);
            }
        }

        public string Connect(string serverName, int serverPort)
        {
            return Connect(serverName, serverPort, SslMode.None);
        }

        internal string Connect(string serverName, int serverPort, SslMode security)
        {
            if (mClient != null) mClient.Dispose();
            mHost = serverName;
            mPort = serverPort;
            mBridge = new ProtocolBridge(typeof(Smtp), () => LogWriter,
                c => { var h = CommandSent; if (h != null) h(this, new SmtpCommandSentEventArgs(c)); },
                r => { var h = ResponseRead; if (h != null) h(this, new SmtpResponseReadEventArgs(r)); });
            mClient = new Client(this, mBridge);
            mClient.Timeout = Timeout;
            if (!string.IsNullOrEmpty(ClientDomain)) mClient.LocalDomain = ClientDomain;
            mClient.Disconnected += (s, e) => SetState(SmtpState.Disconnected);
            Tls.Prepare(mClient, serverName, Settings.SslAllowedVersions, Settings.SslServerCertificateVerifier);
            SetState(SmtpState.Connecting);
            try
            {
                mClient.Connect(serverName, serverPort, Tls.Options(security));
            }
            catch (Exception ex)
            {
                SetState(SmtpState.Disconnected);
                throw SmtpException.From(ex, mBridge.LastResponse);
            }
            ApplyEnabled();
            SetState(SmtpState.Ready);
            return mBridge.FirstResponse;
        }

        /// <summary>Secures the connection with STARTTLS (MailKit does that only while connecting, so it connects anew).</summary>
        public void Secure()
        {
            Disconnect();
            Connect(mHost, mPort, SslMode.Explicit);
        }

        internal void Login(string userName, string password, SmtpAuthentication method)
        {
            Run(SmtpState.Processing, () =>
            {
                var credentials = new NetworkCredential(userName, password);
                switch (method)
                {
                    case SmtpAuthentication.Plain: mClient.Authenticate(new MailKit.Security.SaslMechanismPlain(credentials)); break;
                    case SmtpAuthentication.Login: mClient.Authenticate(new MailKit.Security.SaslMechanismLogin(credentials)); break;
                    case SmtpAuthentication.CramMD5: mClient.Authenticate(new MailKit.Security.SaslMechanismCramMd5(credentials)); break;
                    case SmtpAuthentication.DigestMD5: mClient.Authenticate(new MailKit.Security.SaslMechanismDigestMd5(credentials)); break;
                    case SmtpAuthentication.Ntlm: mClient.Authenticate(new MailKit.Security.SaslMechanismNtlm(credentials)); break;
                    case SmtpAuthentication.Auto: mClient.Authenticate(credentials); break;
                    // GssApi has a number in SmtpAuthentication but arrives here and throws
                    // NotSupportedException in this stub, while Rebex can authenticate with
                    // GSSAPI.
                    default: throw new NotSupportedException("Authentication method " + method + " is not supported.");
                }
                return 0;
            });
        }

        /// <summary>Sends the message with its own envelope: from (empty = null sender) and a comma-separated list of recipients.</summary>
        public void Send(Rebex.Mail.MailMessage mail, string from, string to)
        {
            var message = mail.Mime;
            MailboxAddress sender = ToMailbox(from);
            if (sender == null)
            {
                if (!Settings.AllowNullSender) throw new SmtpException("A sender is required.", SmtpExceptionStatus.ProtocolError, null, null);
                sender = new MailboxAddress(string.Empty, string.Empty);
            }
            var recipients = (to ?? string.Empty).Split(',', ';').Select(ToMailbox).Where(m => m != null).ToList();
            if (recipients.Count == 0) recipients = message.To.Mailboxes.Concat(message.Cc.Mailboxes).Concat(message.Bcc.Mailboxes).ToList();
            mClient.EnvelopeId = mail.EnvelopeId;
            mClient.DeliveryStatusNotificationType =
                DeliveryStatusNotificationOriginalMessageMethod == DeliveryStatusNotificationOriginalMessageMethod.FullMessage ? DeliveryStatusNotificationType.Full
                : DeliveryStatusNotificationOriginalMessageMethod == DeliveryStatusNotificationOriginalMessageMethod.HeadersOnly ? DeliveryStatusNotificationType.HeadersOnly
                : DeliveryStatusNotificationType.Unspecified;
            mClient.NoneAccepted = false;
            Run(SmtpState.Sending, () =>
            {
                try { mClient.Send(FormatOptions.Default, message, sender, recipients, CancellationToken.None, new TransferProgress((t, d) => { var h = TransferProgress; if (h != null) h(this, new SmtpTransferProgressEventArgs(t, d)); })); }
                catch (SmtpCommandException) when (mClient.NoneAccepted) { }   // all refused, each one ignored: nothing is sent, no error
                return 0;
            });
        }

        private static MailboxAddress ToMailbox(string address)
        {
            if (address == null) return null;
            address = address.Trim().Trim('<', '>').Trim();
            return address.Length == 0 ? null : new MailboxAddress(string.Empty, address);
        }

        public void Disconnect()
        {
            DisconnectCore();
        }

        internal string DisconnectCore()
        {
            if (!IsConnected) return string.Empty;
            Run(SmtpState.Processing, () => { mClient.Disconnect(true); return 0; });
            SetState(SmtpState.Disconnected);
            return mBridge.LastResponse;
        }

        public void Dispose()
        {
            if (mClient != null) mClient.Dispose();
            SetState(SmtpState.Disposed);
        }

        private sealed class Client : SmtpClient
        {
            private readonly Smtp mOwner;
            public string EnvelopeId;
            public bool NoneAccepted;

            public Client(Smtp owner, MailKit.IProtocolLogger logger) : base(logger) { mOwner = owner; }

            protected override void OnRecipientNotAccepted(MimeMessage message, MailboxAddress mailbox, MailKit.Net.Smtp.SmtpResponse response)
            {
                var e = new SmtpRejectedRecipientEventArgs(mailbox.Address, new SmtpResponse((int)response.StatusCode, response.Response));
                var h = mOwner.RejectedRecipient;
                if (h != null) h(mOwner, e);
                if (!e.Ignore) base.OnRecipientNotAccepted(message, mailbox, response);
            }

            // every recipient was refused and the caller chose to go on: MailKit resets the transaction
            protected override void OnNoRecipientsAccepted(MimeMessage message)
            {
                NoneAccepted = true;
            }

            protected override string GetEnvelopeId(MimeMessage message)
            {
                return string.IsNullOrEmpty(EnvelopeId) ? null : EnvelopeId;
            }

            protected override DeliveryStatusNotification? GetDeliveryStatusNotifications(MimeMessage message, MailboxAddress mailbox)
            {
                var c = mOwner.DeliveryStatusNotificationConditions;
                if (c == DeliveryStatusNotificationConditions.None) return null;
                DeliveryStatusNotification n = 0;
                if ((c & DeliveryStatusNotificationConditions.Success) != 0) n |= DeliveryStatusNotification.Success;
                if ((c & DeliveryStatusNotificationConditions.Failure) != 0) n |= DeliveryStatusNotification.Failure;
                if ((c & DeliveryStatusNotificationConditions.Delay) != 0) n |= DeliveryStatusNotification.Delay;
                return n;
            }
        }
    }

    public enum DnsExceptionStatus { UnclassifiableError, Timeout, ProtocolError }

    public class DnsException : Exception
    {
        public DnsException(string message, DnsExceptionStatus status, Exception inner) : base(message, inner) { Status = status; }
        public DnsExceptionStatus Status { get; private set; }
    }

    public static class DnsClient
    {
        /// <summary>The system's DNS servers (on Linux from /etc/resolv.conf).</summary>
        public static string[] GetDnsList()
        {
            return global::DnsClient.NameServer.ResolveNameServers().Select(n => n.Address).ToArray();
        }
    }

    public class MXResolver
    {
        private readonly string[] mServers;
        public MXResolver(string[] dnsServers) { mServers = dnsServers; }
        public int Timeout { get; set; }

        /// <summary>The domain's mail exchangers, best preference first; none when it has no MX record.</summary>
        public string[] Resolve(string domain)
        {
            var options = new global::DnsClient.LookupClientOptions(mServers.Select(IPAddress.Parse).ToArray());
            if (Timeout > 0) options.Timeout = TimeSpan.FromMilliseconds(Timeout);
            try
            {
                var answer = new global::DnsClient.LookupClient(options).Query(domain, global::DnsClient.QueryType.MX);
                return answer.Answers.OfType<global::DnsClient.Protocol.MxRecord>().OrderBy(r => r.Preference)
                    .Select(r => r.Exchange.Value.TrimEnd('.')).ToArray();
            }
            catch (global::DnsClient.DnsResponseException ex)
            {
                throw new DnsException(ex.Message, ex.Code == global::DnsClient.DnsResponseCode.ConnectionTimeout ? DnsExceptionStatus.Timeout : DnsExceptionStatus.ProtocolError, ex);
            }
        }
    }
}

namespace Rebex.Legacy
{
    using Rebex.Net;

    /// <summary>The Begin/End (IAsyncResult) form of the SMTP calls.</summary>
    public static class SmtpExtensions
    {
        public static IAsyncResult BeginConnect(Smtp smtp, string serverName, int serverPort, SslMode security, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => smtp.Connect(serverName, serverPort, security), callback, state);
        }
        public static string EndConnect(Smtp smtp, IAsyncResult asyncResult) { return AsyncOp.End<string>(asyncResult); }

        public static IAsyncResult BeginLogin(Smtp smtp, string userName, string password, SmtpAuthentication method, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => { smtp.Login(userName, password, method); return 0; }, callback, state);
        }
        public static void EndLogin(Smtp smtp, IAsyncResult asyncResult) { AsyncOp.End<int>(asyncResult); }

        public static IAsyncResult BeginSend(Smtp smtp, Rebex.Mail.MailMessage mail, string from, string to, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => { smtp.Send(mail, from, to); return 0; }, callback, state);
        }
        public static void EndSend(Smtp smtp, IAsyncResult asyncResult) { AsyncOp.End<int>(asyncResult); }

        public static IAsyncResult BeginDisconnect(Smtp smtp, AsyncCallback callback, object state)
        {
            return AsyncOp.Begin(() => smtp.DisconnectCore(), callback, state);
        }
        public static string EndDisconnect(Smtp smtp, IAsyncResult asyncResult) { return AsyncOp.End<string>(asyncResult); }
    }
}
