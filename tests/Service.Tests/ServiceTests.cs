/*
 * Runs the mail service end to end against in-process POP3 and SMTP test servers on loopback. Each
 * test writes configuration files into a fresh temporary folder that the registry's ConfigPath
 * value points at. It then either drives CServiceHost directly (OnStart, OnCustomCommand(1),
 * OnStop) or runs Program.Main on its own thread, with ScriptedInput typing each command once its
 * condition holds. Results are read from the SMTP server's received messages, the POP3 mailboxes
 * and the log files in the folder's Log subfolder. Parallel runs are turned off because tests swap
 * Console.In and Console.Out and share the registry value.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Threading;
using Microsoft.Win32;
using Pmg.Service;
using TestServers;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Service.Tests
{
    /// <summary>
    /// The service as its console start runs it: Program.Main with /console, commands read from the
    /// console, against POP3 servers and an internal SMTP server on 127.0.0.1. The configuration
    /// folder is found through the registry value ConfigPath (Mono's registry in a temporary folder).
    /// </summary>
    public class ServiceTests : IDisposable
    {
        private const string REGKEY_Service = @"SOFTWARE\Belbedor\BELBEDOR MailGate";
        /// <summary>
        /// One registry folder per test run, made unique by a GUID; it must be set before anything
        /// opens the registry.
        /// </summary>
        private static readonly string RegistryFolder = Path.Combine(Path.GetTempPath(), "ServiceTestsRegistry_" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own configuration
        /// folder.
        /// </summary>
        private readonly string mstrConfigFolder = Path.Combine(Path.GetTempPath(), "ServiceTests_" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Servers registered through Server&lt;T&gt;; Dispose disposes them after each test.
        /// </summary>
        private readonly List<IDisposable> mServers = new List<IDisposable>();

        /// <summary>
        /// A static constructor runs before the first instance constructor opens
        /// Registry.LocalMachine, so the variable is always set in time.
        /// </summary>
        static ServiceTests()
        {
            // Read by Mono's registry on its first use: HKLM then lives in this folder.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", RegistryFolder);
        }

        public ServiceTests()
        {
            Directory.CreateDirectory(mstrConfigFolder);
            // CreateSubKey opens the key or creates it; ConfigPath is overwritten for each test so
            // the service reads this test's folder.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(REGKEY_Service))
                key.SetValue("ConfigPath", mstrConfigFolder);
        }

        public void Dispose()
        {
            mServers.ForEach(s => s.Dispose());
            // An IOException is ignored, so a file still held open cannot fail the test during
            // cleanup.
            try { Directory.Delete(mstrConfigFolder, true); } catch (IOException) { }
        }

        /// <summary>
        /// Registers the server for disposal and returns it, so it can be created and kept in one
        /// expression.
        /// </summary>
        private T Server<T>(T server) where T : IDisposable
        {
            mServers.Add(server);
            return server;
        }

        /// <summary>
        /// Writes PMailGat.ini (internal mail server on 127.0.0.1:intSmtpPort), the POP3 accounts
        /// (server port, user; password "pw") and the recipients (address, account key, optionally
        /// "Y" to leave their messages on the server, and "Y" to receive the session log).
        /// </summary>
        private void WriteConfig(int intSmtpPort, IEnumerable<Pop3TestServer> pop3Servers, int intDaysBeforeDelete, params string[][] recipients)
        {
            // The service sends incoming mail to the SMTP server at this port; the options section
            // turns on the incoming and connection logs that the tests read.
            File.WriteAllText(Path.Combine(mstrConfigFolder, "PMailGat.ini"),
                "[Internal mail server]\r\nSend incoming to=127.0.0.1\r\nPort=" + intSmtpPort + "\r\n"
                + "[Options]\r\nIncoming message log=11111\r\nConnection log=1\r\n");
            File.WriteAllLines(Path.Combine(mstrConfigFolder, "PmgPop3Accounts.csv"),
                pop3Servers.Select(s => string.Join("\t", "127.0.0.1", s.Port.ToString(), s.User, "pw", "0", "", "N", "N", "Y", "N", "0", intDaysBeforeDelete.ToString())));
            File.WriteAllLines(Path.Combine(mstrConfigFolder, "PmgRecipients.csv"),
                recipients.Select(r => string.Join("\t", r[0], r[1], r[0], r.Length > 2 ? r[2] : "N", "N", r.Length > 3 ? r[3] : "N")));
        }

        private static string Message(string strMessageID, string strTo, string strSubject)
        {
            // The Message-ID is what the duplicate tests rely on: two messages with the same ID
            // count as one.
            return "From: sender@outside.example\r\nTo: " + strTo + "\r\nSubject: " + strSubject + "\r\nMessage-ID: <" + strMessageID + ">\r\n"
                + "Date: Tue, 15 Dec 2026 10:00:00 +0000\r\n\r\nHello.\r\n";
        }

        /// <summary>
        /// Runs Program.Main with /console; each command is typed once the condition before it holds
        /// (or after 60 s). Returns what the service wrote to the console.
        /// </summary>
        private static string RunConsole(params Tuple<Func<bool>, string>[] commands)
        {
            // Kept to be restored in finally, so later tests use the real console again.
            TextReader stdin = Console.In;
            TextWriter stdout = Console.Out;
            var output = new StringWriter();
            var input = new ScriptedInput(commands);
            Console.SetIn(input);
            // The synchronized wrapper serializes writes, so lines written from different threads
            // do not interleave inside the StringWriter.
            Console.SetOut(TextWriter.Synchronized(output));
            try
            {
                // Main runs on its own thread so the test can give up after a timeout; it reads
                // its commands from ScriptedInput through Console.In.
                var main = new Thread(() => Program.Main(new[] { Program.SWITCH_Console }));
                main.Start();
                // Three minutes leaves room for several scripted commands that each wait up to 60
                // seconds; the failure message includes all output so far.
                Assert.True(main.Join(TimeSpan.FromSeconds(180)), "the service did not stop: " + output);
            }
            finally
            {
                Console.SetIn(stdin);
                Console.SetOut(stdout);
            }
            return output.ToString();
        }

        private static Tuple<Func<bool>, string> When(Func<bool> condition, string command)
        {
            return Tuple.Create(condition, command);
        }

        private static string Resource(string strName)
        {
            return new ResourceManager("Pmg.Service.Properties.Resources", typeof(Program).Assembly).GetString(strName);
        }

        private sealed class ScriptedInput : TextReader
        {
            private readonly Queue<Tuple<Func<bool>, string>> mCommands;
            public ScriptedInput(Tuple<Func<bool>, string>[] commands) { mCommands = new Queue<Tuple<Func<bool>, string>>(commands); }

            /// <summary>
            /// Once the script is used up, every further read returns Q, so the service is told to
            /// quit.
            /// </summary>
            public override string ReadLine()
            {
                if (mCommands.Count == 0)
                    return "Q";
                Tuple<Func<bool>, string> next = mCommands.Dequeue();
                DateTime until = DateTime.Now.AddSeconds(60);
                // Polls every 200 ms for up to 60 seconds; after that the command is typed anyway,
                // and the test's assertions report what went wrong.
                while (!next.Item1() && DateTime.Now < until)
                    Thread.Sleep(200);
                return next.Item2;
            }
        }

        private static bool WaitFor(Func<bool> condition)
        {
            DateTime until = DateTime.Now.AddSeconds(60);
            while (!condition() && DateTime.Now < until)
                Thread.Sleep(200);
            // The condition is evaluated once more, so one that became true just at the deadline
            // still counts.
            return condition();
        }

        private string[] LogFiles(string strPattern)
        {
            string strLogFolder = Path.Combine(mstrConfigFolder, "Log");
            // The Log folder exists only after the service has written a log, so an empty array
            // stands for no files.
            return Directory.Exists(strLogFolder) ? Directory.GetFiles(strLogFolder, strPattern) : new string[0];
        }

        /// <summary>The Connect log holds a heading and one line per session.</summary>
        private int SessionsInConnectLog()
        {
            string[] files = LogFiles("Connect*.txt");
            // A file with a heading and two session lines has 3 lines and gives 2; no file, or
            // more than one, gives 0.
            return files.Length == 1 ? File.ReadAllLines(files[0]).Length - 1 : 0;
        }

        [Fact]
        public void SessionDeliversTwoMessagesFromTwoAccountsToThreeRecipientsAndDeletesThem()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3a = Server(new Pop3TestServer("sales", "pw"));
            var pop3b = Server(new Pop3TestServer("info", "pw"));
            pop3a.AddMessage(Message("m1@outside.example", "alice@corp.example, bob@corp.example", "first"));
            pop3b.AddMessage(Message("m2@outside.example", "carol@corp.example", "second"));
            WriteConfig(smtp.Port, new[] { pop3a, pop3b }, 0,
                new[] { "alice@corp.example", "sales@127.0.0.1" },
                new[] { "bob@corp.example", "sales@127.0.0.1" },
                new[] { "carol@corp.example", "info@127.0.0.1" });

            // The host is driven without the console: OnStart loads the configuration and
            // OnCustomCommand(1) starts a session.
            using (var host = new CServiceHost())
            {
                host.OnStart(new string[0]);
                host.OnCustomCommand(1);
                // Empty mailboxes show the messages were deleted, and a Connect log shows the
                // session was logged; OnStop comes only after both.
                Assert.True(WaitFor(() => pop3a.Mailbox.Count == 0 && pop3b.Mailbox.Count == 0 && LogFiles("Connect*.txt").Length == 1));
                host.OnStop();
            }

            List<ReceivedMessage> received = smtp.Received.ToList();
            // Three recipients across two messages: the first message goes once with two RCPT TO
            // addresses, the second with one.
            Assert.Equal(new[] { "alice@corp.example", "bob@corp.example", "carol@corp.example" },
                received.SelectMany(m => m.RcptTo).OrderBy(a => a).ToArray());
            Assert.Contains(received, m => m.Data.Contains("Subject: first") && m.RcptTo.Count == 2);
            Assert.Contains(received, m => m.Data.Contains("Subject: second"));
            string strIncomingLog = File.ReadAllText(LogFiles("Incoming*.txt").Single());
            // Each incoming log line holds the account key, then the sender, separated by a tab.
            Assert.Contains("sales@127.0.0.1\tsender@outside.example", strIncomingLog);
            Assert.Contains("info@127.0.0.1\tsender@outside.example", strIncomingLog);
        }

        [Fact]
        public void MessageWithAnIdSeenBeforeIsNotDeliveredAgain()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3 = Server(new Pop3TestServer("sales", "pw"));
            pop3.AddMessage(Message("kept@outside.example", "alice@corp.example", "kept on the server"));
            // the recipient's messages stay on the server (for 7 days)
            WriteConfig(smtp.Port, new[] { pop3 }, 7, new[] { "alice@corp.example", "sales@127.0.0.1", "Y" });
            string strMsgIDsFile = Path.Combine(mstrConfigFolder, "Pmg_MsgIDs.xml");

            // The first run quits once the ID file holds a MessageID entry, so the second start
            // has something to read back.
            RunConsole(
                When(() => true, "1"),
                When(() => File.Exists(strMsgIDsFile) && File.ReadAllText(strMsgIDsFile).Contains("<MessageID "), "Q"));
            Assert.Single(smtp.Received);

            // a new start reads the IDs back; the second session leaves the message alone
            string output = RunConsole(
                When(() => true, "1"),
                When(() => SessionsInConnectLog() == 2, "Q"));

            // The Connect log now shows both runs; the second session sent nothing, and the
            // message is still in the mailbox.
            Assert.Equal(2, SessionsInConnectLog());
            Assert.Single(smtp.Received);
            Assert.Single(pop3.Mailbox);
        }

        [Fact]
        public void MessageAfterOneLeftOnTheServerIsDeleted()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3 = Server(new Pop3TestServer("sales", "pw"));
            pop3.AddMessage(Message("kept@outside.example", "alice@corp.example", "kept on the server"));
            pop3.AddMessage(Message("next@outside.example", "bob@corp.example", "next"));
            // alice's messages stay on the server (for 7 days), bob's do not
            WriteConfig(smtp.Port, new[] { pop3 }, 7,
                new[] { "alice@corp.example", "sales@127.0.0.1", "Y" },
                new[] { "bob@corp.example", "sales@127.0.0.1" });

            // Quits after one session has been logged.
            RunConsole(
                When(() => true, "1"),
                When(() => SessionsInConnectLog() == 1, "Q"));

            // Both messages are delivered, but only alice's stays on the server; the one after it
            // is still deleted.
            Assert.Equal(2, smtp.Received.Count);
            Assert.Contains("Subject: kept on the server", pop3.Mailbox.Single());
        }

        [Fact]
        public void RuleOnTheSubjectSendsTheWholeMessageToAdmin()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3 = Server(new Pop3TestServer("sales", "pw"));
            pop3.AddMessage(Message("m1@outside.example", "alice@corp.example", "monthly report"));
            WriteConfig(smtp.Port, new[] { pop3 }, 0,
                new[] { "alice@corp.example", "sales@127.0.0.1" },
                new[] { "admin@corp.example", "sales@127.0.0.1" });
            // "Message as it is" to admin for a subject with "report"
            File.WriteAllText(Path.Combine(mstrConfigFolder, "PmgRules.xml"),
                "<Content_Rules_Root><Rule Name=\"reports\" Enabled=\"1\" Function=\"0\" Where=\"0\" Keywords=\"report\" Dest1=\"admin@corp.example\" WhatToDest1=\"0\" /></Content_Rules_Root>");

            using (var host = new CServiceHost())
            {
                host.OnStart(new string[0]);
                // No licence key can be made: the configuration's own licence object gets the rules option.
                var config = (ConfigProg.CPmgConfig)typeof(CServiceHost).GetField("moPmgConfig", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(host);
                config.PLicensePmg.P_AllowRules = true;
                // The rules are reloaded after the option is allowed, so the rule is active for
                // the session that follows.
                config.PRules.MRefresh(true);
                host.OnCustomCommand(1);
                Assert.True(WaitFor(() => pop3.Mailbox.Count == 0 && LogFiles("Connect*.txt").Length == 1));
                host.OnStop();
            }

            // Exactly one message arrives, addressed only to admin, and it carries the original
            // body.
            ReceivedMessage copy = smtp.Received.Single();
            Assert.Equal(new[] { "admin@corp.example" }, copy.RcptTo);
            Assert.Contains("Hello.", copy.Data);
        }

        [Fact]
        public void MessageInTwoAccountsIsDeliveredOnceToTheSameRecipient()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3a = Server(new Pop3TestServer("sales", "pw"));
            var pop3b = Server(new Pop3TestServer("info", "pw"));
            pop3a.AddMessage(Message("same@outside.example", "alice@corp.example", "to both accounts"));
            pop3b.AddMessage(Message("same@outside.example", "alice@corp.example", "to both accounts"));
            WriteConfig(smtp.Port, new[] { pop3a, pop3b }, 0,
                new[] { "alice@corp.example", "sales@127.0.0.1" },
                new[] { "alice@corp.example", "info@127.0.0.1" });

            // Quits only when both mailboxes are empty and one session has been logged.
            RunConsole(
                When(() => true, "1"),
                When(() => pop3a.Mailbox.Count == 0 && pop3b.Mailbox.Count == 0 && SessionsInConnectLog() == 1, "Q"));

            // One delivery for the two copies with the same ID, and the copy in the second account
            // is deleted all the same.
            Assert.Single(smtp.Received);
            Assert.Empty(pop3b.Mailbox);
        }

        [Fact]
        public void SessionLogGoesToTheRecipientsSetForIt()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3 = Server(new Pop3TestServer("sales", "pw"));
            pop3.AddMessage(Message("m1@outside.example", "alice@corp.example", "first"));
            WriteConfig(smtp.Port, new[] { pop3 }, 0,
                new[] { "alice@corp.example", "sales@127.0.0.1" },
                new[] { "admin@corp.example", "sales@127.0.0.1", "N", "Y" });

            // Quits once a message addressed to admin has arrived.
            RunConsole(
                When(() => true, "1"),
                When(() => smtp.Received.Any(m => m.RcptTo.Contains("admin@corp.example")), "Q"));

            // The log message contains the SESS_Log text and the subject of the message handled in
            // the session.
            ReceivedMessage log = smtp.Received.Single(m => m.RcptTo.Contains("admin@corp.example"));
            Assert.Contains(Resource("SESS_Log"), log.Data);
            Assert.Contains("Subject: first", log.Data);
        }

        [Fact]
        public void InternalSmtpServerNotAnsweringEndsTheSessionWithTheLoggedError()
        {
            var pop3 = Server(new Pop3TestServer("sales", "pw"));
            pop3.AddMessage(Message("m1@outside.example", "alice@corp.example", "first"));
            int intDeadPort;
            // A server is made and disposed at once, only to get a port on which nothing listens.
            using (var gone = new SmtpTestServer())
                intDeadPort = gone.Port;
            WriteConfig(intDeadPort, new[] { pop3 }, 0, new[] { "alice@corp.example", "sales@127.0.0.1" });

            // Both commands are typed as soon as they are read, so the session can end on the
            // connection error before Q is handled.
            string output = RunConsole(When(() => true, "1"), When(() => true, "Q"));

            // Formatted with an empty last argument, as the service logs it when no further detail
            // is added.
            string strLogged = string.Format(Resource("POP3_SmtpConnectionFailed"), "SMTP listener", intDeadPort, string.Empty);
            Assert.Contains(strLogged, output);
            // The message stays on the POP3 server and no incoming log is written, because nothing
            // was delivered.
            Assert.Single(pop3.Mailbox);
            Assert.Empty(LogFiles("Incoming*.txt"));
        }

        [Fact]
        public void ConsoleCommandsOneAndQRunAndStopASession()
        {
            var smtp = Server(new SmtpTestServer());
            var pop3 = Server(new Pop3TestServer("sales", "pw"));
            pop3.AddMessage(Message("m1@outside.example", "alice@corp.example", "first"));
            WriteConfig(smtp.Port, new[] { pop3 }, 0, new[] { "alice@corp.example", "sales@127.0.0.1" });

            // Every command but the last is typed as soon as it is read; Q waits until session 1
            // has emptied the mailbox.
            string output = RunConsole(
                When(() => true, "P"),
                When(() => true, "P"),
                When(() => true, "C"),
                When(() => true, "C"),
                When(() => true, "1"),
                When(() => pop3.Mailbox.Count == 0, "Q"));

            // a second P or C is not understood, and the menu lists each choice once
            Assert.Contains("[Q]uit, [C]ontinue : ", output);
            Assert.DoesNotContain("[C]ontinue, [C]ontinue", output);
            Assert.DoesNotContain("[P]ause, [P]ause", output);
            Assert.Single(smtp.Received);
            Assert.Empty(pop3.Mailbox);
        }
    }
}
