/*
 * Runs the remote-control server and its socket client together on loopback, each test on a
 * freshly picked port, and checks what crosses the link in both directions. The client's
 * ReceiveMessageEvent pushes incoming messages into a BlockingCollection, so the test thread can
 * wait on them with a timeout. WaitForClients polls the server's client list until it reaches the
 * expected count, so the server sends only once every client is known to it. Every test ends with
 * MStop, and the first three make the closes in a finally block, so a failed assertion still frees
 * the port.
 */
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AsyncClientServerLib;
using AsyncClientServerLib.Client;
using AsyncClientServerLib.Message;
using Xunit;

namespace Link.Tests
{
    /// <summary>
    /// The service's CRemoteControlServer and the clients' PmgServiceSocketClient on 127.0.0.1,
    /// each server on a free port of its own.
    /// </summary>
    public class LinkTests
    {
        /// <summary>
        /// Upper bound for every wait here: taking messages and commands, polling for clients, and
        /// waiting for the close signal.
        /// </summary>
        private static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

        private static IPEndPoint FreeLoopbackEndPoint()
        {
            // Port 0 makes the system pick a free port. The listener is stopped at once and only
            // its endpoint is returned, for the server to bind.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var endPoint = (IPEndPoint)listener.LocalEndpoint;
            listener.Stop();
            return endPoint;
        }

        /// <summary>
        /// Connects a client whose received messages, already read by MSetMsgProperties, go to the queue.
        /// </summary>
        private static PmgServiceSocketClient Connect(IPEndPoint endPoint, BlockingCollection<PmgServiceMessage> received)
        {
            var client = new PmgServiceSocketClient();
            client.ReceiveMessageEvent += (handler, message) =>
            {
                var msg = (PmgServiceMessage)message;
                // MSetMsgProperties runs on the event's thread before the message is queued, so
                // the test thread reads properties that are already filled in.
                msg.MSetMsgProperties();
                received.Add(msg);
            };
            client.Connect(endPoint);
            return client;
        }

        private static void WaitForClients(CRemoteControlServer server, int count)
        {
            var deadline = DateTime.Now + Wait;
            // Polls every 20 ms until the count is reached or the 10 s deadline passes. On a
            // timeout, the assertion after the loop reports the actual count.
            while (server.GetConnectedClients().Length < count && DateTime.Now < deadline)
                Thread.Sleep(20);
            Assert.Equal(count, server.GetConnectedClients().Length);
        }

        private static PmgServiceMessage Take(BlockingCollection<PmgServiceMessage> received)
        {
            // TryTake with a timeout returns false instead of blocking forever, and the assertion
            // turns that into "no message arrived".
            Assert.True(received.TryTake(out PmgServiceMessage msg, Wait), "no message arrived");
            return msg;
        }

        [Fact]
        public void RemoteControlStartRequestReachesServiceAsSessionStart()
        {
            var endPoint = FreeLoopbackEndPoint();
            var server = new CRemoteControlServer(endPoint);
            var commands = new BlockingCollection<Tuple<string, PmgServiceMessage.MsgType>>();
            // Each command is recorded as a pair of the sender's endpoint text and the message
            // type the server reports.
            server.CommandReceived += (sender, remoteEndpoint, messType) => commands.Add(Tuple.Create(remoteEndpoint, messType));
            var client = new PmgServiceSocketClient();
            // As the remote control does: the request goes out from the connection event.
            client.ConnectionEvent += handler => client.Send(new PmgServiceMessage(PmgServiceMessage.MsgType.MTYPE_DOSESSION));
            try
            {
                // Connecting raises ConnectionEvent, which sends MTYPE_DOSESSION. The test checks
                // that the server reports this as RequestSessionStart.
                client.Connect(endPoint);
                Assert.Equal("127.0.0.1", client.PRemoteEndPoint.Address.ToString());
                Assert.True(commands.TryTake(out var command, Wait), "no command arrived");
                Assert.Equal(PmgServiceMessage.MsgType.RequestSessionStart, command.Item2);
                // The endpoint text has the form "address:port", and the port varies, so only the
                // prefix is checked.
                Assert.StartsWith("127.0.0.1:", command.Item1);
            }
            finally
            {
                client.Close();
                server.MStop();
            }
        }

        [Fact]
        public void LogLineReachesEveryClientWithTaskIndexAndStyle()
        {
            var endPoint = FreeLoopbackEndPoint();
            var server = new CRemoteControlServer(endPoint);
            var received1 = new BlockingCollection<PmgServiceMessage>();
            var received2 = new BlockingCollection<PmgServiceMessage>();
            var client1 = Connect(endPoint, received1);
            var client2 = Connect(endPoint, received2);
            try
            {
                WaitForClients(server, 2);
                // A POP3 task's line: a new line gets the time in front, a continuation does not.
                server.MSendTextToAll(PmgServiceMessage.MsgType.Normal, 3, PmgServiceMessage.MessageStyle.Warning, "Download retried", false);
                // The final true marks this call as a continuation of the line sent just before.
                server.MSendTextToAll(PmgServiceMessage.MsgType.Normal, 3, PmgServiceMessage.MessageStyle.Warning, " (2)", true);
                string strFirstText = null;
                foreach (var received in new[] { received1, received2 })
                {
                    var line = Take(received);
                    // The test pins how the sender's names arrive at the client: MsgType.Normal as
                    // MTYPE_INBOUND and MessageStyle.Warning as MTYPESTYLE_WARNING.
                    Assert.Equal(PmgServiceMessage.MsgType.MTYPE_INBOUND, line.PMsgType);
                    Assert.Equal(3, line.PTaskIndex);
                    Assert.Equal(PmgServiceMessage.MessageStyle.MTYPESTYLE_WARNING, line.PMsgStyle);
                    string strText = line.PMsgText(out bool fAppend);
                    Assert.False(fAppend);
                    // The new line arrives with a "[hh:mm] " prefix, for example "[09:41] Download
                    // retried", and fAppend false. The continuation arrives unchanged as " (2)"
                    // with fAppend true.
                    Assert.Matches(@"^\[\d\d:\d\d\] Download retried$", strText);
                    // On the second pass strFirstText holds the first client's text, so both
                    // clients must have received the identical stamped line.
                    Assert.Equal(strFirstText ?? strText, strText);
                    strFirstText = strText;

                    var continuation = Take(received);
                    Assert.Equal(" (2)", continuation.PMsgText(out fAppend));
                    Assert.True(fAppend);
                }
            }
            finally
            {
                client1.Close();
                client2.Close();
                server.MStop();
            }
        }

        [Fact]
        public void CountdownCarriesServiceState()
        {
            var endPoint = FreeLoopbackEndPoint();
            var server = new CRemoteControlServer(endPoint);
            var received = new BlockingCollection<PmgServiceMessage>();
            var client = Connect(endPoint, received);
            try
            {
                WaitForClients(server, 1);
                server.MSendCountDownToAll(PmgServiceMessage.ConnState.Active, "Connection: 5");
                var countdown = Take(received);
                Assert.Equal(PmgServiceMessage.MsgType.MTYPE_SBAR_CDOWN, countdown.PMsgType);
                // The state starts at CONNSTATE_LISTEN, so the assertion below proves that
                // PMsgText(ref state) overwrote it with CONNSTATE_CONNECTED for ConnState.Active.
                var state = PmgServiceMessage.ConnState.CONNSTATE_LISTEN;
                Assert.Equal("Connection: 5", countdown.PMsgText(ref state));
                Assert.Equal(PmgServiceMessage.ConnState.CONNSTATE_CONNECTED, state);
            }
            finally
            {
                client.Close();
                server.MStop();
            }
        }

        [Fact]
        public void ServiceStopClosesClientConnection()
        {
            var endPoint = FreeLoopbackEndPoint();
            var server = new CRemoteControlServer(endPoint);
            var closed = new ManualResetEventSlim();
            var client = new PmgServiceSocketClient();
            client.CloseConnectionEvent += handler => closed.Set();
            client.Connect(endPoint);
            WaitForClients(server, 1);
            // MStop must both drop the open connection, which raises CloseConnectionEvent on the
            // client, and release the port, so a fresh connect then fails with SocketException.
            server.MStop();
            Assert.True(closed.Wait(Wait), "the client saw no close");
            Assert.Throws<SocketException>(() => new PmgServiceSocketClient().Connect(endPoint));
            client.Dispose();
        }
    }
}
