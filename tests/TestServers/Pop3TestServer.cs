/*
 * A fake POP3 mailbox for tests. Messages are added with AddMessage and read back through Mailbox,
 * and both lock mLock because sessions run on other threads. Each session works on its own
 * snapshot of the mailbox. It marks deletions by 1-based message number and, on QUIT after a
 * successful login, removes the matching entries from the shared list by uid. Commands other than
 * CAPA, USER, PASS and QUIT require a login and are handled by Transaction.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace TestServers
{
    /// <summary>
    /// A POP3 server with one mailbox (USER/PASS, STAT, LIST, UIDL, TOP, RETR, DELE, RSET, QUIT).
    /// Deletions are committed on QUIT. With a null password any password is accepted.
    /// </summary>
    public sealed class Pop3TestServer : LineServer
    {
        private readonly object mLock = new object();
        private readonly List<KeyValuePair<string, string>> mMailbox = new List<KeyValuePair<string, string>>();
        /// <summary>
        /// Only ever incremented, so uids stay unique ("uid-1", "uid-2", ...) even after messages
        /// are deleted.
        /// </summary>
        private int mNextUid;

        public Pop3TestServer(string user, string password)
        {
            User = user;
            Password = password;
            Capabilities = new List<string> { "USER", "UIDL", "TOP" };
        }

        /// <summary>The lines of the CAPA answer (e.g. add "LOGIN-DELAY 900").</summary>
        public IList<string> Capabilities { get; private set; }

        public string User { get; private set; }
        public string Password { get; private set; }

        /// <summary>Puts a message (raw RFC 822 text, CRLF line ends) into the mailbox.</summary>
        public void AddMessage(string rawMessage)
        {
            lock (mLock) mMailbox.Add(new KeyValuePair<string, string>("uid-" + (++mNextUid), rawMessage));
        }

        /// <summary>The messages now in the mailbox.</summary>
        public IList<string> Mailbox
        {
            // Returns a copy taken under the lock, so callers can enumerate it while sessions
            // change the mailbox.
            get { lock (mLock) return mMailbox.Select(m => m.Value).ToList(); }
        }

        protected override void Session(TextReader reader, TextWriter writer)
        {
            writer.WriteLine("+OK test POP3 server ready");
            List<KeyValuePair<string, string>> messages;
            // The snapshot keeps message numbers stable for the whole session. A message added
            // during the session is not visible to that session.
            lock (mLock) messages = mMailbox.ToList();
            var deleted = new HashSet<int>();
            string user = null;
            bool authenticated = false;
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                var parts = line.Split(' ');
                var cmd = parts[0].ToUpperInvariant();
                // "RETR 2" gives n = 2. With no argument or a non-number, n is 0, which the
                // validity check below rejects.
                int n = parts.Length > 1 && int.TryParse(parts[1], out n) ? n : 0;
                // Message numbers are 1-based, and a message already marked deleted counts as
                // missing.
                bool valid = n >= 1 && n <= messages.Count && !deleted.Contains(n);
                switch (cmd)
                {
                    case "CAPA":
                        writer.WriteLine("+OK\r\n" + string.Join("\r\n", Capabilities) + "\r\n.");
                        break;
                    case "USER":
                        // Takes everything after "USER ", so the name may contain spaces.
                        user = line.Substring(5);
                        writer.WriteLine("+OK");
                        break;
                    case "PASS":
                        // The user name must always match. A null Password skips only the password
                        // check.
                        authenticated = user == User && (Password == null || line.Substring(5) == Password);
                        writer.WriteLine(authenticated ? "+OK logged in" : "-ERR [AUTH] invalid user or password");
                        break;
                    case "QUIT":
                        if (authenticated)
                            lock (mLock) mMailbox.RemoveAll(m => deleted.Select(i => messages[i - 1].Key).Contains(m.Key));
                        writer.WriteLine("+OK bye");
                        return;
                    default:
                        if (!authenticated) { writer.WriteLine("-ERR not logged in"); break; }
                        Transaction(writer, cmd, parts, n, valid, messages, deleted);
                        break;
                }
            }
        }

        private static void Transaction(TextWriter writer, string cmd, string[] parts, int n, bool valid, List<KeyValuePair<string, string>> messages, HashSet<int> deleted)
        {
            // The 1-based numbers not yet marked deleted. STAT and the list forms of LIST and UIDL
            // report only these.
            var live = Enumerable.Range(1, messages.Count).Where(i => !deleted.Contains(i)).ToList();
            switch (cmd)
            {
                case "STAT":
                    // Sizes are string lengths in chars, not the byte counts a real server would
                    // give.
                    writer.WriteLine("+OK {0} {1}", live.Count, live.Sum(i => messages[i - 1].Value.Length));
                    break;
                case "LIST":
                case "UIDL":
                    // LIST and UIDL share the reply format and differ only in whether the size or
                    // the uid follows the number.
                    Func<int, string> item = i => cmd == "LIST" ? messages[i - 1].Value.Length.ToString() : messages[i - 1].Key;
                    // With an argument, the reply is one line. Without one, it is a multi-line
                    // list ended by a lone dot.
                    if (parts.Length > 1) { writer.WriteLine(valid ? "+OK " + n + " " + item(n) : "-ERR no such message"); break; }
                    writer.WriteLine("+OK");
                    foreach (var i in live) writer.WriteLine(i + " " + item(i));
                    writer.WriteLine(".");
                    break;
                case "RETR":
                case "TOP":
                    if (!valid) { writer.WriteLine("-ERR no such message"); break; }
                    var text = messages[n - 1].Value;
                    if (cmd == "TOP")
                    {
                        // TOP always returns the header plus the blank line after it. Any
                        // line-count argument is ignored, and a message with no blank line is sent
                        // whole.
                        int end = text.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                        text = end < 0 ? text : text.Substring(0, end + 4);
                    }
                    writer.WriteLine("+OK");
                    // Trailing empty lines are dropped so the reply does not end with blank lines
                    // before the final dot. Lines starting with a dot get a second one, as POP3
                    // dot-stuffing requires.
                    foreach (var l in text.Split(new[] { "\r\n" }, StringSplitOptions.None).Reverse().SkipWhile(l => l.Length == 0).Reverse())
                        writer.WriteLine(l.StartsWith(".") ? "." + l : l);
                    writer.WriteLine(".");
                    break;
                case "DELE":
                    if (!valid) { writer.WriteLine("-ERR no such message"); break; }
                    // Deletion only marks the number. Nothing leaves the shared mailbox before an
                    // authenticated QUIT.
                    deleted.Add(n);
                    writer.WriteLine("+OK deleted");
                    break;
                case "RSET":
                    // Unmarks every message deleted in this session.
                    deleted.Clear();
                    writer.WriteLine("+OK");
                    break;
                case "NOOP":
                    writer.WriteLine("+OK");
                    break;
                default:
                    writer.WriteLine("-ERR unknown command");
                    break;
            }
        }
    }
}
