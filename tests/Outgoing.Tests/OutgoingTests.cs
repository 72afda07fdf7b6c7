/*
 * Runs the outgoing mail path end to end on loopback. OutgoingService hosts the listener and
 * senders, one SmtpTestServer plays the internal mail server and another plays the relay. Each
 * test sends or queues mail, then calls Wait, which runs a queue-maintenance pass about every half
 * second until the relay, the internal server and the queue show the expected state. What reaches
 * the internal server here is a notice to the sender: a bounce, a removal notice, a return or a
 * delay warning. An empty internal inbox therefore means the sender was told nothing. Parallel
 * test runs are turned off for the assembly.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using TalneFen;
using TestServers;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Outgoing.Tests
{
    public class OutgoingTests
    {
        [Fact]
        public void MessageForTwoOutsideRecipients_ReachesRelay_AndLeavesQueue()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, oRelay.Port, true))
            {
                // One message for two outside recipients must reach the relay as a single received
                // message carrying both RCPT TO addresses.
                oService.Send("Quarterly figures", "bob@outside.test", "carol@else.test");

                // The wait also requires an empty queue, so a message that was delivered but is
                // still listed fails the test.
                Assert.True(oService.Wait(() => oRelay.Received.Count == 1 && oService.PQueue.Length == 0, 60), "not sent or still queued");
                ReceivedMessage oSent = oRelay.Received[0];
                Assert.Equal(OutgoingService.SENDER, oSent.MailFrom);
                Assert.Equal(new[] { "bob@outside.test", "carol@else.test" }, oSent.RcptTo);
                Assert.Contains("Subject: Quarterly figures", oSent.Data);
                Assert.Empty(oInternal.Received);
                // The queue index is rewritten without the message; the Outgoing log lists it.
                string strIndex = oService.PConfig.POutgoing.P_OutQFileXML;
                // The index file is awaited separately: it must exist and no longer mention the
                // recipients' domain.
                Assert.True(oService.Wait(() => File.Exists(strIndex) && !File.ReadAllText(strIndex).Contains("outside.test"), 30), "queue index not rewritten");
                // Every file in the Log folder is joined, since the test does not fix the log
                // file's name.
                string strLog = string.Join("\n", Directory.GetFiles(oService.PLogFolder).Select(File.ReadAllText));
                Assert.Contains("bob@outside.test", strLog);
                Assert.Contains("Quarterly figures", strLog);
            }
        }

        [Fact]
        public void MessageWithAn8BitBody_IsQueuedByteForByte()
        {
            // Code page 28591 is ISO-8859-1, which maps each byte 0–255 to the character of the
            // same value. The é and è are therefore written and read back as single bytes.
            Encoding oLatin1 = Encoding.GetEncoding(28591);
            using (var oInternal = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, OutgoingService.FreePort(), false))
            {
                using (var oClient = new TcpClient("127.0.0.1", oService.PListenPort))
                using (var oReader = new StreamReader(oClient.GetStream(), oLatin1))
                using (var oWriter = new StreamWriter(oClient.GetStream(), oLatin1) { NewLine = "\r\n", AutoFlush = true })
                {
                    // Reads the greeting. After that, one ReadLine takes the single-line reply to
                    // each command; the client sends HELO, not EHLO.
                    oReader.ReadLine();
                    foreach (string strCommand in new[] { "HELO corp.local", "MAIL FROM:<" + OutgoingService.SENDER + ">", "RCPT TO:<bob@outside.test>", "DATA",
                        "Subject: Menu\r\nContent-Type: text/plain; charset=iso-8859-1\r\nContent-Transfer-Encoding: 8bit\r\n\r\nCaf\u00e9 cr\u00e8me\r\n.", "QUIT" })
                    {
                        oWriter.WriteLine(strCommand);
                        oReader.ReadLine();
                    }
                }

                Assert.True(oService.Wait(() => oService.PQueue.Length == 1, 30), "not queued");
                // The queued file must hold é and è as the same single bytes that were sent.
                Assert.Contains("\r\n\r\nCaf\u00e9 cr\u00e8me\r\n", File.ReadAllText(oService.PQueue[0].P_FileName, oLatin1));
            }
        }

        [Fact]
        public void RelayRefusingARecipient_BouncesToTheSender()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, oRelay.Port, true))
            {
                // The relay refuses RCPT TO for this one address only.
                oRelay.RefusedRecipients.Add("nobody@outside.test");
                oService.Send("Invitation", "bob@outside.test", "nobody@outside.test");

                // The refusal produces a bounce to the internal server, and the message still
                // leaves the queue because the other recipient was delivered.
                Assert.True(oService.Wait(() => oInternal.Received.Count == 1 && oService.PQueue.Length == 0, 60), "no bounce or still queued");
                Assert.Equal(new[] { "bob@outside.test" }, oRelay.Received.Single().RcptTo);
                ReceivedMessage oBounce = oInternal.Received[0];
                Assert.Equal(new[] { OutgoingService.SENDER }, oBounce.RcptTo);
                // The bounce has an empty MAIL FROM, the null reverse path of SMTP, so no bounce
                // can be sent back for it.
                Assert.Equal(string.Empty, oBounce.MailFrom);
                Assert.Contains("nobody@outside.test", oBounce.Data);
                Assert.Contains("Invitation", oBounce.Data);
            }
        }

        [Fact]
        public void RelayPasswordSavedByTheConfigProgram_IsSentToTheRelay()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer("mainuser", "S3cret pass"))
            using (var oService = new OutgoingService(oInternal.Port, oRelay.Port, true))
            {
                COutgoing oOutgoing = oService.PConfig.POutgoing;
                oOutgoing.P_fAuthLogin = true;
                oOutgoing.P_strUsername = "mainuser";
                oOutgoing.P_strPassword = "S3cret pass";
                // M_ToFile saves the login settings. The in-memory password is then cleared and
                // MRefresh reloads, so the relay accepts only if the password is read back from
                // the saved settings.
                Assert.True(oOutgoing.M_ToFile());
                oOutgoing.P_strPassword = string.Empty;
                string strMsg = string.Empty;
                oOutgoing.MRefresh(false, ref strMsg);

                oService.Send("With login", "bob@outside.test");
                Assert.True(oService.Wait(() => oRelay.Received.Count == 1 && oService.PQueue.Length == 0, 60), "not sent or still queued");
            }
        }

        [Fact]
        public void RecipientDeferredByTheRelay_IsSentWhenTheRelayTakesIt_AndTheSenderIsNotToldBefore()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, oRelay.Port, true))
            {
                // The relay defers this address, so the first attempt delivers only the other
                // recipient and the message is frozen for the rest. The ini sets the freeze after
                // a temporary error to 1 minute, which fits inside the later 150 s wait.
                oRelay.DeferredRecipients.Add("slow@outside.test");
                oService.Send("Minutes", "ok@outside.test", "slow@outside.test");
                Assert.True(oService.Wait(() => oService.PQueue.Any(m => m.P_IsFrozen), 60), "not held for the deferred recipient");
                // The first delivery carries only the accepted recipient.
                Assert.Equal(new[] { "ok@outside.test" }, oRelay.Received.Single().RcptTo);

                oRelay.DeferredRecipients.Clear();
                // Once deferral stops, the retry after the freeze delivers the remaining recipient
                // as a second message.
                Assert.True(oService.Wait(() => oRelay.Received.Count == 2 && oService.PQueue.Length == 0, 150), "not sent after the freeze");
                Assert.Equal(new[] { "slow@outside.test" }, oRelay.Received[1].RcptTo);
                // The sender got no notice during the freeze or after it.
                Assert.Empty(oInternal.Received);
            }
        }

        [Fact]
        public void MessageAboveTheAlternateSwitch_AfterOneThroughTheMainRelay_IsRecordedAsSent()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, oRelay.Port, false))
            {
                // the alternate relay: the same server under another name, so the main one is left
                oService.PConfig.POutgoing.P_strSendTo2 = "localhost";
                // The three-recipient message is above this switch of 2, while the one-recipient
                // message is below it.
                oService.PConfig.POutgoing.P_lngSwitchToAltForRecips = 2;
                oService.Send("Few", "bob@outside.test");
                oService.Send("Many", "a@outside.test", "b@outside.test", "c@outside.test");
                // The service was built with dequeueing off, so both messages are already in the
                // queue when the senders start here.
                oService.Dequeue();

                Assert.True(oService.Wait(() => oRelay.Received.Count == 2 && oService.PQueue.Length == 0, 60), "not sent or still queued");
                // The second message the relay received is the three-recipient one. Both names
                // lead to the same test server.
                Assert.Equal(3, oRelay.Received[1].RcptTo.Count);
                Assert.Empty(oInternal.Received);
            }
        }

        [Fact]
        public void DeleteAndFreezeRequests_RemoveOneMessageAndHoldAnother()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, OutgoingService.FreePort(), false))
            {
                oService.Send("To delete", "bob@outside.test");
                oService.Send("To freeze", "bob@outside.test");
                // With dequeueing off and a relay port that has no listener, both messages stay
                // queued for the requests to act on.
                Assert.True(oService.Wait(() => oService.PQueue.Length == 2, 30), "not queued");
                COblavikSmtpMsg oDelete = oService.PQueue.Single(m => m.P_CompleteSubject == "To delete");
                COblavikSmtpMsg oFreeze = oService.PQueue.Single(m => m.P_CompleteSubject == "To freeze");
                DateTime datUntil = DateTime.Today.AddDays(2).AddHours(9);
                // As the queue manager writes them (PmgDelFromQ.xml).
                var oRequests = new CMsgsToDeleteFreeze(oService.PConfig.POutgoing);
                oRequests.AddToList(new CMsgToDelete { P_FileKey = oDelete.P_FileKey, P_Admin = "admin" });
                oRequests.AddToList(new CMsgToFreeze(oFreeze.P_FileKey, datUntil));
                string strErr;
                // M_ToXML writes the request file that the maintenance pass reads; strErr stays
                // empty on success.
                oRequests.M_ToXML(out strErr);
                Assert.Equal(string.Empty, strErr);

                // The wait ends when one message is left in the queue and one notice has reached
                // the internal server.
                Assert.True(oService.Wait(() => oService.PQueue.Length == 1 && oInternal.Received.Count == 1, 60), "not removed");
                Assert.False(File.Exists(oDelete.P_FileName));
                // Assert.Same proves the frozen message is the same object, updated in place
                // rather than reloaded.
                Assert.Same(oFreeze, oService.PQueue.Single());
                Assert.True(oFreeze.P_IsFrozen);
                Assert.Equal(datUntil, oFreeze.P_FreezeUntil);
                // The request file is removed once the requests are carried out.
                Assert.False(File.Exists(oService.PConfig.POutgoing.PDelFromOutQXML));
                // The sender is told who removed the message.
                Assert.Equal(new[] { OutgoingService.SENDER }, oInternal.Received[0].RcptTo);
                Assert.Contains("To delete", oInternal.Received[0].Data);
                Assert.Contains("admin", oInternal.Received[0].Data);
            }
        }

        [Fact]
        public void MessageSentWhileRelayIsDown_StaysQueued_AndGoesOutWhenItAnswers()
        {
            // A free port with no listener stands for a relay that is down, so connections to it
            // are refused.
            int intRelayPort = OutgoingService.FreePort();
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, intRelayPort, true))
            {
                oService.Send("Later", "bob@outside.test");
                // The failed attempt freezes the message, and it stays as the only entry in the
                // queue.
                Assert.True(oService.Wait(() => oService.PQueue.Any(m => m.P_IsFrozen), 60), "no failed attempt");
                Assert.Single(oService.PQueue);

                // Forward opens the relay's old port and passes each connection on to the test
                // server, so the retry after the freeze gets through.
                var oForward = OutgoingService.Forward(intRelayPort, oRelay.Port);
                try
                {
                    Assert.True(oService.Wait(() => oRelay.Received.Count == 1 && oService.PQueue.Length == 0, 150), "not sent when the relay answered");
                    Assert.Equal(new[] { "bob@outside.test" }, oRelay.Received[0].RcptTo);
                    Assert.Empty(oInternal.Received);
                }
                finally
                {
                    // Stopping the listener makes AcceptTcpClient throw a SocketException, which
                    // ends the forwarding thread's loop.
                    oForward.Stop();
                }
            }
        }

        [Fact]
        public void BounceComposedByTheDownload_QueuedAndSentToRelay()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oRelay = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, oRelay.Port, true))
            {
                // As CPop3Download composes a bounce for an unknown address and hands it on.
                var oPop3 = new RenroLin.C_Pop3AccountRebex();
                // The message is created with "<>" as its sender, and the relay is later checked
                // for an empty MAIL FROM.
                int iMsg = oPop3.M_MsgAdd("<>", "<stranger@outside.test>");
                oPop3.M_MsgSetTo(iMsg, "stranger@outside.test");
                oPop3.M_MsgSetSubject(iMsg, "Undeliverable: Hello");
                oPop3.M_MsgSetBody(iMsg, "Nobody of that name works here.");
                // The composed message is handed to the out queue, where the running senders pick
                // it up for the relay.
                oService.PHost.M_PutMsgIntoQoutQ("Bounce", oPop3, iMsg);

                Assert.True(oService.Wait(() => oRelay.Received.Count == 1 && oService.PQueue.Length == 0, 60), "not sent or still queued");
                Assert.Equal(string.Empty, oRelay.Received[0].MailFrom);
                Assert.Equal(new[] { "stranger@outside.test" }, oRelay.Received[0].RcptTo);
                Assert.Contains("Nobody of that name works here.", oRelay.Received[0].Data);
                // A bounce to an outside address goes only to the relay, never to the internal
                // server.
                Assert.Empty(oInternal.Received);
            }
        }

        [Fact]
        public void ListenPortChanged_ListenerRestartsOnTheNewPort()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, OutgoingService.FreePort(), false))
            {
                int intOldPort = oService.PListenPort;
                // Only the configuration object gets the new port; ApplyRefreshedOutgoing then
                // restarts the listener from it.
                oService.PConfig.POutgoing.P_intListenOnPort = OutgoingService.FreePort();
                oService.ApplyRefreshedOutgoing();

                oService.Send("On the new port", "bob@outside.test");
                // The queue is checked with no wait right after the send returns on the new port.
                Assert.Single(oService.PQueue);
                // Nothing is listening on the old port any more, so the connect fails.
                Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", intOldPort));
            }
        }

        [Fact]
        public void MessagesWaitingTooLong_ReturnedOrWarnedAbout()
        {
            using (var oInternal = new SmtpTestServer())
            using (var oService = new OutgoingService(oInternal.Port, OutgoingService.FreePort(), false))
            {
                COutgoing oOutgoing = oService.PConfig.POutgoing;
                // With 48 for returning and 2 for warning, a message queued 3 days ago is returned
                // to its sender. A message queued 3 hours ago is only warned about and stays
                // queued.
                oOutgoing.P_intReturnNotSentAfter = 48;
                oOutgoing.P_intNotifyNotSentNormal = 2;
                // These messages are added straight to the queue object instead of going through
                // the listener, so their queue dates can lie in the past.
                COblavikSmtpMsg oOld = Queued(oOutgoing, "PmgOLDTEST1.tmp", "Old news", DateTime.Now.AddDays(-3));
                COblavikSmtpMsg oLate = Queued(oOutgoing, "PmgLATETST1.tmp", "Running late", DateTime.Now.AddHours(-3));
                oService.PConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.MAdd(oOld);
                oService.PConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs.MAdd(oLate);

                Assert.True(oService.Wait(() => oInternal.Received.Count == 2 && oService.PQueue.Length == 1, 60), "not returned or not warned");
                Assert.Same(oLate, oService.PQueue.Single());
                // P_DateLastNotify started at the queue date and must now be within the last
                // minute, when the warning went out.
                Assert.True(oLate.P_DateLastNotify > DateTime.Now.AddMinutes(-1));
                Assert.All(oInternal.Received, m => Assert.Equal(new[] { OutgoingService.SENDER }, m.RcptTo));
                Assert.Contains(oInternal.Received, m => m.Data.Contains("Old news") && m.Data.Contains("Hello from long ago."));
                // The warning carries the headers only, without the original's Content-Type.
                Assert.Contains(oInternal.Received, m => m.Data.Contains("Running late") && !m.Data.Contains("Hello from long ago.") && !m.Data.Contains("iso-8859-15"));
                // A warning is not repeated on the next passes.
                oService.Wait(() => false, 3);
                // Waiting on a condition that is always false runs maintenance passes for the full
                // 3 s, yet the count must stay at 2.
                Assert.Equal(2, oInternal.Received.Count);
            }
        }

        private static COblavikSmtpMsg Queued(COutgoing oOutgoing, string strFileKey, string strSubject, DateTime datQueued)
        {
            var oMsg = new COblavikSmtpMsg(oOutgoing) { P_FileKey = strFileKey, P_MailFrom = "<" + OutgoingService.SENDER + ">", P_MessageSubject = strSubject };
            // The body text and the iso-8859-15 Content-Type let the checks tell a full return
            // apart from a header-only warning.
            File.WriteAllText(oMsg.P_FileName, "From: " + OutgoingService.SENDER + "\r\nTo: bob@outside.test\r\nSubject: " + strSubject + "\r\nContent-Type: text/plain; charset=iso-8859-15\r\n\r\nHello from long ago.\r\n");
            oMsg.P_Size = new FileInfo(oMsg.P_FileName).Length;
            oMsg.P_DateQueued = oMsg.P_DateLastNotify = datQueued;
            oMsg.M_RcptToAdd("<bob@outside.test>");
            return oMsg;
        }
    }
}
