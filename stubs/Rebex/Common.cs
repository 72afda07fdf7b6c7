// Stand-in for the paid Rebex library (not to be had here), written from its callers in 004_RenroLin:
// the shared parts: log writers, TLS settings and certificate check, network exceptions, and the
// bridge that turns MailKit's protocol log into Rebex-style log writes and command/response events.
using System;
using System.IO;
using System.Net.Security;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Rebex.Net;
using Rebex.Security.Certificates;

namespace Rebex
{
    /// <summary>
    /// Imitates Rebex session types on top of MailKit. FileLogWriter appends each log entry to a
    /// file under a lock, with any data as 16-byte hex rows. ProtocolBridge gets MailKit's raw
    /// client and server bytes, holds back a server line until its CRLF arrives, and passes each
    /// command line and reply line to the session's callbacks; the message body is skipped from a
    /// 354 reply until CRLF.CRLF is sent. AsyncOp makes a Begin/End pair from a
    /// TaskCompletionSource filled on the thread pool. Tls maps SslMode and TlsVersion onto MailKit
    /// settings and hands the certificate check to an ICertificateVerifier, or to the system's
    /// policy errors when there is none; CertificateChain turns those errors into ValidationStatus
    /// flags.
    /// </summary>
    public enum LogLevel { Verbose = 0, Debug = 1, Info = 2, Error = 3 }

    /// <summary>Receives the protocol log of a session; area "Info" carries the raw data sent and received.</summary>
    public interface ILogWriter
    {
        LogLevel Level { get; set; }
        void Write(LogLevel level, Type objectType, int objectId, string area, string message);
        void Write(LogLevel level, Type objectType, int objectId, string area, string message, byte[] buffer, int offset, int length);
    }

    /// <summary>Writes the log to a file, the data as hex dump so that no secret is readable at a glance.</summary>
    public class FileLogWriter : ILogWriter
    {
        private readonly string mPath;
        private readonly object mLock = new object();

        public FileLogWriter(string path, LogLevel level)
        {
            mPath = path;
            Level = level;
        }

        public LogLevel Level { get; set; }

        public void Write(LogLevel level, Type objectType, int objectId, string area, string message)
        {
            if (level < Level) return;
            Append(string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}({3}) {4}: {5}\r\n", DateTime.Now, level, objectType == null ? "" : objectType.Name, objectId, area, message));
        }

        public void Write(LogLevel level, Type objectType, int objectId, string area, string message, byte[] buffer, int offset, int length)
        {
            if (level < Level) return;
            var sb = new StringBuilder();
            sb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}({3}) {4}: {5}\r\n", DateTime.Now, level, objectType == null ? "" : objectType.Name, objectId, area, message);
            for (int i = 0; i < length; i += 16)
            {
                sb.AppendFormat(" {0:X4} |", i);
                for (int j = i; j < i + 16 && j < length; j++) sb.AppendFormat(" {0:X2}", buffer[offset + j]);
                sb.Append("\r\n");
            }
            Append(sb.ToString());
        }

        private void Append(string text)
        {
            lock (mLock) File.AppendAllText(mPath, text);
        }
    }

    /// <summary>Forwards MailKit's protocol log to the session's ILogWriter and splits it into commands and responses.</summary>
    internal sealed class ProtocolBridge : MailKit.IProtocolLogger
    {
        private readonly Func<ILogWriter> mWriter;
        private readonly Type mType;
        private readonly Action<string> mOnCommand;
        private readonly Action<string> mOnResponse;
        private readonly StringBuilder mServerLine = new StringBuilder();
        private bool mInData;
        private string mDataTail = string.Empty;

        public ProtocolBridge(Type type, Func<ILogWriter> writer, Action<string> onCommand, Action<string> onResponse)
        {
            mType = type;
            mWriter = writer;
            mOnCommand = onCommand;
            mOnResponse = onResponse;
        }

        public string FirstResponse { get; private set; }
        public string LastResponse { get; private set; }
        public MailKit.IAuthenticationSecretDetector AuthenticationSecretDetector { get; set; }

        public void LogConnect(Uri uri)
        {
            FirstResponse = null;
            mServerLine.Length = 0;
            mInData = false;
            var w = mWriter();
            if (w != null) w.Write(LogLevel.Info, mType, 0, "Info", "Connecting to " + uri);
        }

        public void LogClient(byte[] buffer, int offset, int count)
        {
            var w = mWriter();
            if (w != null) w.Write(LogLevel.Debug, mType, 0, "Info", "Sent", buffer, offset, count);
            string text = Encoding.ASCII.GetString(buffer, offset, count);
            if (mInData)
            {
                // the message data of an SMTP DATA command ends with CRLF.CRLF
                mDataTail = (mDataTail + text);
                if (mDataTail.Length > 5) mDataTail = mDataTail.Substring(mDataTail.Length - 5);
                if (mDataTail == "\r\n.\r\n") mInData = false;
                return;
            }
            if (text.StartsWith("BDAT ", StringComparison.OrdinalIgnoreCase))
                text = text.Substring(0, Math.Max(0, text.IndexOf("\r\n", StringComparison.Ordinal)));
            foreach (var line in text.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries))
                mOnCommand(line);
        }

        public void LogServer(byte[] buffer, int offset, int count)
        {
            var w = mWriter();
            if (w != null) w.Write(LogLevel.Debug, mType, 0, "Info", "Received", buffer, offset, count);
            mServerLine.Append(Encoding.ASCII.GetString(buffer, offset, count));
            string all = mServerLine.ToString();
            int end = all.LastIndexOf("\r\n", StringComparison.Ordinal);
            if (end < 0) return;
            mServerLine.Remove(0, end + 2);
            foreach (var line in all.Substring(0, end).Split(new[] { "\r\n" }, StringSplitOptions.None))
            {
                if (!IsResponse(line)) continue;
                if (FirstResponse == null) FirstResponse = line;
                LastResponse = line;
                if (line.StartsWith("354")) { mInData = true; mDataTail = "\r\n"; }
                mOnResponse(line);
            }
        }

        // POP3 replies start with +OK, -ERR or "+ "; SMTP replies with a three-digit code. Other lines are data.
        private static bool IsResponse(string line)
        {
            if (line.StartsWith("+OK", StringComparison.OrdinalIgnoreCase) || line.StartsWith("-ERR", StringComparison.OrdinalIgnoreCase) || line.StartsWith("+ ")) return true;
            return line.Length >= 3 && char.IsDigit(line[0]) && char.IsDigit(line[1]) && char.IsDigit(line[2]) && (line.Length == 3 || line[3] == ' ' || line[3] == '-');
        }

        public void Dispose() { }
    }

    /// <summary>Runs a blocking MailKit call on the thread pool as a Begin/End pair.</summary>
    internal static class AsyncOp
    {
        public static IAsyncResult Begin<T>(Func<T> work, AsyncCallback callback, object state)
        {
            var tcs = new TaskCompletionSource<T>(state);
            ThreadPool.QueueUserWorkItem(_ =>
            {
                try { tcs.SetResult(work()); }
                catch (Exception ex) { tcs.SetException(ex); }
                if (callback != null) callback(tcs.Task);
            });
            return tcs.Task;
        }

        public static T End<T>(IAsyncResult asyncResult)
        {
            return ((Task<T>)asyncResult).GetAwaiter().GetResult();
        }
    }
}

namespace Rebex.Net
{
    public enum SslMode { None = 0, Implicit = 1, Explicit = 2 }

    /// <summary>Allowed cipher suites. MailKit on .NET Framework cannot restrict them, so the value is kept only.</summary>
    [Flags]
    public enum TlsCipherSuite : long { None = 0 }

    [Flags]
    public enum TlsVersion { None = 0, TLS10 = 1, TLS11 = 2, TLS12 = 4, TLS13 = 8 }

    public enum TlsCertificateAcceptance { Accept = 0, Ok = Accept, Reject = 1 }

    public class TlsParameters { }

    public interface ICertificateVerifier
    {
        TlsCertificateAcceptance Verify(TlsSocket socket, string commonName, CertificateChain certificateChain);
    }

    /// <summary>The secured channel of a session; Cipher describes the negotiated protection.</summary>
    public class TlsSocket
    {
        private readonly MailKit.MailService mService;
        internal TlsSocket(MailKit.MailService service) { mService = service; }

        public TlsCipher Cipher
        {
            get { return mService.IsSecure ? new TlsCipher(mService) : null; }
        }
    }

    public class TlsCipher
    {
        private readonly string mText;
        internal TlsCipher(MailKit.MailService s)
        {
            mText = string.Format("{0}, {1} ({2} bit), {3}, {4}", s.SslProtocol, s.SslCipherAlgorithm, s.SslCipherStrength, s.SslHashAlgorithm, s.SslKeyExchangeAlgorithm);
        }
        public override string ToString() { return mText; }
    }

    public class CommandSentEventArgs : EventArgs
    {
        internal CommandSentEventArgs(string command) { Command = command; }
        public string Command { get; private set; }
    }

    public class ResponseReadEventArgs : EventArgs
    {
        internal ResponseReadEventArgs(string response) { Response = response; }
        public string Response { get; private set; }
    }

    public class StateChangedEventArgs<TState> : EventArgs
    {
        internal StateChangedEventArgs(TState oldState, TState newState) { OldState = oldState; NewState = newState; }
        public TState OldState { get; private set; }
        public TState NewState { get; private set; }
    }

    public class TransferProgressEventArgs : EventArgs
    {
        internal TransferProgressEventArgs(long transferred, long sinceLast) { BytesTransferred = transferred; BytesSinceLastEvent = sinceLast; }
        public long BytesTransferred { get; private set; }
        public long BytesSinceLastEvent { get; private set; }
    }

    /// <summary>Hands MailKit's progress reports on as (bytes so far, bytes since the last report).</summary>
    internal sealed class TransferProgress : MailKit.ITransferProgress
    {
        private readonly Action<long, long> mReport;
        private long mLast;
        public TransferProgress(Action<long, long> report) { mReport = report; }
        public void Report(long bytesTransferred, long totalSize) { Report(bytesTransferred); }
        public void Report(long bytesTransferred)
        {
            mReport(bytesTransferred, bytesTransferred - mLast);
            mLast = bytesTransferred;
        }
    }

    public class NetworkSessionException : Exception
    {
        public NetworkSessionException(string message, Exception inner) : base(message, inner) { }
    }

    internal static class Tls
    {
        public static MailKit.Security.SecureSocketOptions Options(SslMode mode)
        {
            switch (mode)
            {
                case SslMode.Implicit: return MailKit.Security.SecureSocketOptions.SslOnConnect;
                case SslMode.Explicit: return MailKit.Security.SecureSocketOptions.StartTls;
                default: return MailKit.Security.SecureSocketOptions.None;
            }
        }

        // sets the allowed TLS versions and the certificate check on a MailKit client before it connects
        public static void Prepare(MailKit.MailService service, string host, TlsVersion versions, ICertificateVerifier verifier)
        {
            if (versions != TlsVersion.None)
            {
                SslProtocols p = SslProtocols.None;
                if ((versions & TlsVersion.TLS10) != 0) p |= SslProtocols.Tls;
                if ((versions & TlsVersion.TLS11) != 0) p |= SslProtocols.Tls11;
                if ((versions & TlsVersion.TLS12) != 0) p |= SslProtocols.Tls12;
                if ((versions & TlsVersion.TLS13) != 0) p |= (SslProtocols)12288;
                service.SslProtocols = p;
            }
            service.ServerCertificateValidationCallback = (sender, cert, chain, errors) =>
            {
                if (verifier == null) return errors == SslPolicyErrors.None;
                var acceptance = verifier.Verify(new TlsSocket(service), host, new CertificateChain(cert, errors));
                return acceptance == TlsCertificateAcceptance.Accept;
            };
        }

        public static bool IsTimeout(Exception ex)
        {
            for (var e = ex; e != null; e = e.InnerException)
            {
                if (e is TimeoutException) return true;
                var se = e as System.Net.Sockets.SocketException;
                // under Mono a receive timeout shows as WouldBlock
                if (se != null && (se.SocketErrorCode == System.Net.Sockets.SocketError.TimedOut || se.SocketErrorCode == System.Net.Sockets.SocketError.WouldBlock)) return true;
            }
            return false;
        }
    }
}

namespace Rebex.Security.Certificates
{
    public enum ValidationOptions { None = 0 }

    [Flags]
    public enum ValidationStatus { None = 0, CertificateNotAvailable = 1, NameMismatch = 2, ChainErrors = 4 }

    /// <summary>The server's certificate with the outcome of the system's chain and name check.</summary>
    public class CertificateChain
    {
        private readonly SslPolicyErrors mErrors;
        internal CertificateChain(X509Certificate certificate, SslPolicyErrors errors)
        {
            Certificate = certificate;
            mErrors = errors;
        }

        public X509Certificate Certificate { get; private set; }

        public ValidationResult Validate(string commonName, ValidationOptions options)
        {
            var status = ValidationStatus.None;
            if ((mErrors & SslPolicyErrors.RemoteCertificateNotAvailable) != 0) status |= ValidationStatus.CertificateNotAvailable;
            if ((mErrors & SslPolicyErrors.RemoteCertificateNameMismatch) != 0) status |= ValidationStatus.NameMismatch;
            if ((mErrors & SslPolicyErrors.RemoteCertificateChainErrors) != 0) status |= ValidationStatus.ChainErrors;
            return new ValidationResult(status);
        }
    }

    public class ValidationResult
    {
        internal ValidationResult(ValidationStatus status) { Status = status; }
        public ValidationStatus Status { get; private set; }
        public bool Valid { get { return Status == ValidationStatus.None; } }
    }
}
