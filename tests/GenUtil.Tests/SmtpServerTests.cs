/*
 * Each test gets an SMTP server on a free loopback port, with its configuration and queue folder
 * under a new temp directory. A raw line-based client then drives the server, and the test checks
 * both the reply codes and what is saved on disk. The constructor builds the configuration and
 * outgoing objects and hooks EMessageReceived to collect each accepted message and signal an
 * event. Only then does it start the server. Dispose stops the server and removes the folder.
 * Tests read mlstReceived only after waiting on mevReceived, because the handler runs on the
 * server's side, not on the test thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using LannoLix;
using TalneFen;
using Xunit;

namespace GenUtil.Tests
{
    /// <summary>LannoLix's SMTP server on 127.0.0.1, talked to by a plain SMTP client over TCP.</summary>
    public class SmtpServerTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets its own folder and never
        /// sees another test's queue files.
        /// </summary>
        private readonly string mstrDir = Path.Combine(Path.GetTempPath(), "LannoLixTests_" + Guid.NewGuid().ToString("N"));
        private readonly COutgoing moOutgoing;
        private readonly CSmtpServer moServer;
        private readonly int mintPort;
        /// <summary>
        /// The EMessageReceived handler fills this list under a lock on the list itself; tests read
        /// it once mevReceived has been signalled.
        /// </summary>
        private readonly List<COblavikSmtpMsg> mlstReceived = new List<COblavikSmtpMsg>();
        /// <summary>
        /// Each Set from the handler releases exactly one WaitOne and then resets the event.
        /// </summary>
        private readonly AutoResetEvent mevReceived = new AutoResetEvent(false);

        public SmtpServerTests()
        {
            Directory.CreateDirectory(mstrDir);
            // the queue folder is <config folder>\Outgoing, as the service reads it from its ini
            string strIni = Path.Combine(mstrDir, "PMailGat.ini");
            File.WriteAllText(strIni, string.Empty);
            var oConfig = new CConfig(strIni, mstrDir, @"SOFTWARE\Belbedor\BELBEDOR MailGate", false);
            moOutgoing = new COutgoing(oConfig, new CInternalMailServer(oConfig), null, false, out string strMsg, out bool fFatal);
            // When fFatal is true, strMsg becomes the assertion message, so the reason the
            // outgoing object could not be set up shows in the failure.
            Assert.False(fFatal, strMsg);
            // The folder is created before the server starts, because with P_fSaveToDisk the
            // accepted message is written here and the first test lists its Pmg*.tmp files.
            Directory.CreateDirectory(moOutgoing.P_OutQFolder);

            // P_intMaxSize is the figure the EHLO reply advertises; the first test expects "250
            // SIZE 100000".
            var oParms = new CSmtpClientConnParms(moOutgoing) { P_fSaveToDisk = true, P_intMaxSize = 100000 };
            moServer = new CSmtpServer(oParms);
            moServer.EMessageReceived += (CSmtpServer sender, int intClient, COblavikSmtpMsg oMsg, out bool fQueued) =>
            {
                lock (mlstReceived) mlstReceived.Add(oMsg);
                // The out flag must be assigned before the handler returns; it is set to true for
                // every message.
                fQueued = true;
                mevReceived.Set();
            };
            // Binding to port 0 lets the system pick a free loopback port. The probe listener is
            // stopped again so the server can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            mintPort = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            moServer.MServerStart(IPAddress.Loopback, mintPort);
        }

        public void Dispose()
        {
            // The server is stopped first and the folder deleted after. An IOException from the
            // delete is swallowed, so cleanup cannot fail a test.
            moServer.MServerStop(true);
            try { Directory.Delete(mstrDir, true); } catch (IOException) { }
        }

        /// <summary>
        /// Minimal blocking SMTP client that writes ASCII lines over TCP. Its 10-second receive
        /// timeout turns a missing reply into a failed test instead of a hang.
        /// </summary>
        private sealed class Client : IDisposable
        {
            private readonly TcpClient mTcp;
            private readonly StreamReader mReader;
            private readonly Stream mStream;

            public Client(int intPort)
            {
                mTcp = new TcpClient();
                mTcp.Connect(IPAddress.Loopback, intPort);
                mTcp.ReceiveTimeout = 10000;
                mStream = mTcp.GetStream();
                mReader = new StreamReader(mStream, Encoding.ASCII);
            }

            /// <summary>The whole reply (all lines of a multi-line reply).</summary>
            public string Reply()
            {
                var sb = new StringBuilder();
                string strLine;
                do
                {
                    // A null from ReadLine means the server closed the socket, which is turned
                    // into an IOException.
                    strLine = mReader.ReadLine() ?? throw new IOException("connection closed");
                    sb.AppendLine(strLine);
                } while (strLine.Length > 3 && strLine[3] == '-');
                return sb.ToString();
            }

            public string Send(string strText)
            {
                // CRLF is appended to every command. For the DATA body, which already ends with a
                // lone ".", this appended CRLF completes the "\r\n.\r\n" terminator.
                byte[] arr = Encoding.ASCII.GetBytes(strText + "\r\n");
                mStream.Write(arr, 0, arr.Length);
                return Reply();
            }

            public void Dispose() => mTcp.Close();
        }

        [Fact]
        public void ReceivesMessageForTwoRecipientsIntoQueueFile()
        {
            using (var client = new Client(mintPort))
            {
                Assert.StartsWith("220 ", client.Reply());
                string strEhlo = client.Send("EHLO lan.example.com");
                Assert.Contains("250 SIZE 100000", strEhlo);
                // The SIZE parameter is kept in P_MailFrom together with the address.
                Assert.StartsWith("250 ", client.Send("MAIL FROM:<boss@lan.example.com> SIZE=120"));
                Assert.StartsWith("250 ", client.Send("RCPT TO:<alice@example.org>"));
                Assert.StartsWith("250 ", client.Send("RCPT TO:<bob@example.net>"));
                Assert.StartsWith("354 ", client.Send("DATA"));
                // "..dotted line" is dot-stuffed: the stored file must hold ".dotted line" with
                // one leading dot removed.
                Assert.StartsWith("250 ", client.Send("From: boss@lan.example.com\r\nSubject: Quarterly figures\r\nX-Priority: 1 (Highest)\r\n\r\nHello both,\r\n..dotted line\r\nbye\r\n."));
                Assert.StartsWith("221 ", client.Send("QUIT"));
            }
            // The handler runs off the test thread, so the test waits up to 10 s for its signal
            // before reading the list.
            Assert.True(mevReceived.WaitOne(10000));
            COblavikSmtpMsg oMsg = mlstReceived.Single();

            Assert.Equal(new[] { "<alice@example.org>", "<bob@example.net>" }, oMsg.P_RcptTo.Select(s => s.Trim()));
            Assert.Equal("<boss@lan.example.com> SIZE=120", oMsg.P_MailFrom);
            Assert.Equal("Quarterly figures", oMsg.P_MessageSubject.Trim());
            // Only the leading "1" of "1 (Highest)" is expected in P_PriorityHeaderValue.
            Assert.Equal("1", oMsg.P_PriorityHeaderValue);

            string strFile = Directory.GetFiles(moOutgoing.P_OutQFolder, "Pmg*.tmp").Single();
            Assert.Equal(strFile, oMsg.P_FileName);
            string strText = File.ReadAllText(strFile);
            // The saved file starts with a Received header that names the EHLO host, placed ahead
            // of the client's data.
            Assert.StartsWith("Received: From lan.example.com\r\n\tby ", strText);
            Assert.Contains(" with ESMTP (BELBEDOR MailGate v.", strText);
            // The file ends with the client's headers and unstuffed body, every line
            // CRLF-terminated, and without the closing "." line.
            Assert.EndsWith("\r\nFrom: boss@lan.example.com\r\nSubject: Quarterly figures\r\nX-Priority: 1 (Highest)\r\n\r\nHello both,\r\n.dotted line\r\nbye\r\n", strText);
            // P_Size equals the file's length on disk, Received header included.
            Assert.Equal(new FileInfo(strFile).Length, oMsg.P_Size);
        }

        [Fact]
        public void RefusesCommandsOutOfOrder()
        {
            using (var client = new Client(mintPort))
            {
                client.Reply();
                // The exact codes are pinned: 500 for MAIL before HELO and for RCPT before MAIL,
                // but 503 for DATA with no recipient yet.
                Assert.StartsWith("500 ", client.Send("MAIL FROM:<boss@lan.example.com>"));   // before HELO
                Assert.StartsWith("250 ", client.Send("HELO lan.example.com"));
                Assert.StartsWith("500 ", client.Send("RCPT TO:<alice@example.org>"));       // before MAIL
                Assert.StartsWith("250 ", client.Send("MAIL FROM:<boss@lan.example.com>"));
                Assert.StartsWith("503 ", client.Send("DATA"));                              // before RCPT
                Assert.StartsWith("221 ", client.Send("QUIT"));
            }
            // After the refused sequence no file is saved and the handler never ran.
            Assert.Empty(Directory.GetFiles(moOutgoing.P_OutQFolder, "Pmg*.tmp"));
            Assert.Empty(mlstReceived);
        }
    }
}
