/*
 * A fake SMTP server for tests that records each accepted message for later inspection through
 * Received. A session logs in through AUTH when a password is set and names the sender with MAIL.
 * It adds recipients with RCPT, filtered by RefusedRecipients and DeferredRecipients, and sends
 * the content with DATA. On DATA the sender, recipients and data are stored under a lock on
 * mReceived.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace TestServers
{
    /// <summary>One message as the SMTP server received it.</summary>
    public sealed class ReceivedMessage
    {
        public string MailFrom { get; internal set; }
        public List<string> RcptTo { get; internal set; }
        /// <summary>The message data, dot-stuffing removed, CRLF line ends.</summary>
        public string Data { get; internal set; }
    }

    /// <summary>
    /// An SMTP server (EHLO/HELO, AUTH PLAIN/LOGIN when a password is set, MAIL, RCPT, DATA, RSET, NOOP, QUIT)
    /// that keeps what it receives. Recipients in RefusedRecipients get 550, those in DeferredRecipients 451.
    /// </summary>
    public sealed class SmtpTestServer : LineServer
    {
        /// <summary>
        /// Shared by all client threads, so every access locks this list.
        /// </summary>
        private readonly List<ReceivedMessage> mReceived = new List<ReceivedMessage>();

        public SmtpTestServer() : this(null, null) { }

        public SmtpTestServer(string user, string password)
        {
            User = user;
            Password = password;
            RefusedRecipients = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            DeferredRecipients = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        }

        public string User { get; private set; }
        public string Password { get; private set; }
        public ISet<string> RefusedRecipients { get; private set; }
        public ISet<string> DeferredRecipients { get; private set; }

        public IList<ReceivedMessage> Received
        {
            // Returns a copy taken under the lock, so a test can read it while sessions are still
            // adding messages.
            get { lock (mReceived) return mReceived.ToList(); }
        }

        private static string Address(string arg)
        {
            int start = arg.IndexOf('<'), end = arg.IndexOf('>');
            return start >= 0 && end > start ? arg.Substring(start + 1, end - start - 1) : arg.Trim();
        }

        private static string Decode(string base64) { return Encoding.UTF8.GetString(Convert.FromBase64String(base64)); }

        protected override void Session(TextReader reader, TextWriter writer)
        {
            writer.WriteLine("220 127.0.0.1 test SMTP server ready");
            string from = null;
            var rcpt = new List<string>();
            // Without a password, no AUTH is needed and MAIL is accepted at once.
            bool authenticated = Password == null;
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                // Commands are matched on their first four chars, so "MAIL FROM:<x>" is handled as
                // MAIL, and any shorter line is compared whole.
                string cmd = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
                switch (cmd)
                {
                    case "EHLO":
                        // AUTH is advertised only when a password is set, matching the login that
                        // MAIL requires in that case.
                        writer.WriteLine(Password == null ? "250-127.0.0.1\r\n250 SIZE 10240000" : "250-127.0.0.1\r\n250-SIZE 10240000\r\n250 AUTH PLAIN LOGIN");
                        break;
                    case "HELO":
                        writer.WriteLine("250 127.0.0.1");
                        break;
                    case "AUTH":
                        string user, password;
                        if (line.ToUpperInvariant().StartsWith("AUTH PLAIN"))
                        {
                            // "AUTH PLAIN " is 11 chars, so anything after it is the initial
                            // response. Otherwise the server sends an empty 334 challenge and
                            // reads the response from the next line.
                            string arg = line.Length > 11 ? line.Substring(11) : null;
                            if (arg == null) { writer.WriteLine("334 "); arg = reader.ReadLine(); }
                            // A PLAIN response decodes to authorization id, user and password
                            // separated by NUL chars, so the user is field 1 and the password
                            // field 2.
                            var fields = Decode(arg).Split('\0');
                            user = fields[1];
                            password = fields[2];
                        }
                        else
                        {
                            // In the LOGIN form, the client answers each 334 prompt with a base64
                            // line, first the user name and then the password.
                            writer.WriteLine("334 VXNlcm5hbWU6");
                            user = Decode(reader.ReadLine());
                            writer.WriteLine("334 UGFzc3dvcmQ6");
                            password = Decode(reader.ReadLine());
                        }
                        authenticated = user == User && password == Password;
                        writer.WriteLine(authenticated ? "235 2.7.0 authenticated" : "535 5.7.8 authentication failed");
                        break;
                    case "MAIL":
                        if (!authenticated) { writer.WriteLine("530 5.7.0 authentication required"); break; }
                        // Skips "MAIL FROM:", 10 chars. A new MAIL also discards recipients left
                        // over from an earlier transaction.
                        from = Address(line.Substring(10));
                        rcpt.Clear();
                        writer.WriteLine("250 2.1.0 OK");
                        break;
                    case "RCPT":
                        // Skips "RCPT TO:", 8 chars. RCPT needs no login check of its own, because
                        // from stays null until an authenticated MAIL sets it.
                        var to = Address(line.Substring(8));
                        // The checks run in order, so an address in both sets gets the permanent
                        // 550 refusal, not the 451 deferral.
                        if (from == null) writer.WriteLine("503 5.5.1 MAIL first");
                        else if (RefusedRecipients.Contains(to)) writer.WriteLine("550 5.1.1 <" + to + ">: recipient refused");
                        else if (DeferredRecipients.Contains(to)) writer.WriteLine("451 4.7.1 <" + to + ">: try again later");
                        else { rcpt.Add(to); writer.WriteLine("250 2.1.5 OK"); }
                        break;
                    case "DATA":
                        // DATA is refused unless at least one RCPT was accepted, so refused or
                        // deferred recipients alone never produce a stored message.
                        if (rcpt.Count == 0) { writer.WriteLine("554 5.5.1 no valid recipients"); break; }
                        writer.WriteLine("354 end data with <CR><LF>.<CR><LF>");
                        var data = new StringBuilder();
                        // Reads up to a line holding only a dot and removes one leading dot from
                        // each line, which reverses the client's dot-stuffing.
                        while ((line = reader.ReadLine()) != null && line != ".")
                            data.Append(line.StartsWith(".") ? line.Substring(1) : line).Append("\r\n");
                        lock (mReceived) mReceived.Add(new ReceivedMessage { MailFrom = from, RcptTo = rcpt.ToList(), Data = data.ToString() });
                        // Clearing the sender forces a new MAIL before the next message. That MAIL
                        // also clears the recipients, and the stored message keeps its own copy of
                        // them.
                        from = null;
                        writer.WriteLine("250 2.0.0 OK queued");
                        break;
                    case "RSET":
                        // Resets the transaction but keeps the login.
                        from = null;
                        rcpt.Clear();
                        writer.WriteLine("250 2.0.0 OK");
                        break;
                    case "NOOP":
                        writer.WriteLine("250 2.0.0 OK");
                        break;
                    case "QUIT":
                        writer.WriteLine("221 2.0.0 bye");
                        return;
                    default:
                        writer.WriteLine("500 5.5.2 unknown command");
                        break;
                }
            }
        }
    }
}
