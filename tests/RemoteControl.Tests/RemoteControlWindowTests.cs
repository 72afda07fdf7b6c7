/*
 * Drives the remote-control window (frmRemCtrl) against a CRemoteControlServer on loopback, and
 * reads the window's private controls by reflection and its resource strings through its internal
 * resources class. Each test picks a free port and collects every command the server receives into
 * a BlockingCollection. It then shows the window, waits with WaitFor, which pumps window messages,
 * and asserts on control text or enabled state. Message boxes the window opens are answered by a
 * UI timer that fires inside their modal loop. The finally blocks disconnect and dispose the
 * window and stop the server, even when an assertion fails.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using AsyncClientServerLib;
using AsyncClientServerLib.Message;
using FastColoredTextBoxNS;
using Microsoft.Win32;
using Remote_Control;
using Xunit;

namespace RemoteControl.Tests
{
    /// <summary>
    /// The remote control's own window against a CRemoteControlServer on 127.0.0.1, on a free port of
    /// its own. The window runs on the test's thread, which pumps its messages while it waits.
    /// </summary>
    public class RemoteControlWindowTests
    {
        /// <summary>
        /// Upper bound for every WaitFor loop; a condition not met within 10 seconds makes WaitFor
        /// return false, and the calling Assert.True fails with its message.
        /// </summary>
        private static readonly TimeSpan Wait = TimeSpan.FromSeconds(10);

        /// <summary>
        /// Binding to port 0 lets the operating system choose an unused port; the listener is
        /// stopped at once so the server can bind that port itself.
        /// </summary>
        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>
        /// The handler adds each received command type to the collection; BlockingCollection is
        /// thread-safe, so the test thread can take items whatever thread the event runs on.
        /// </summary>
        private static CRemoteControlServer Server(int port, BlockingCollection<PmgServiceMessage.MsgType> commands)
        {
            var server = new CRemoteControlServer(new IPEndPoint(IPAddress.Loopback, port));
            server.CommandReceived += (sender, remoteEndpoint, messType) => commands.Add(messType);
            return server;
        }

        private static frmRemCtrl ShowWindow(string host, int port, bool fConnect = false, bool fExit = false)
        {
            // Host and the connect and exit switches go into the parameters object, and the port
            // is set through PPort.
            var parms = new CRemCtlParms(host, fConnect, fExit) { PPort = port, PInTaskbar = true };
            var form = new frmRemCtrl(parms);
            // Show, not ShowDialog, returns at once, so the test thread keeps control and pumps
            // the window's messages itself through WaitFor.
            form.Show();
            return form;
        }

        private static void Close(frmRemCtrl form)
        {
            // The link to the service is closed before the window and its controls are disposed.
            form.DisconnectFromService();
            form.Dispose();
        }

        private static T Field<T>(frmRemCtrl form, string name)
        {
            // Reads a private instance field by name; a misspelt name makes GetField return null
            // and GetValue throw, and a wrong T fails the cast.
            return (T)typeof(frmRemCtrl).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
        }

        private static string Resource(string name)
        {
            // The generated resources class is internal, so it is found by name in the window's
            // assembly; its string properties are static and non-public, which the binding flags
            // must match.
            Type resources = typeof(frmRemCtrl).Assembly.GetType("Remote_Control.Properties.Resources");
            return (string)resources.GetProperty(name, BindingFlags.Static | BindingFlags.NonPublic).GetValue(null);
        }

        private static string Text(FastColoredTextBox fctb)
        {
            // The box's text is read through its selection, so calling this selects all of it as a
            // side effect.
            fctb.SelectAll();
            return fctb.SelectedText;
        }

        /// <summary>Pumps the window's messages until the condition holds or the wait is over.</summary>
        private static bool WaitFor(Func<bool> condition)
        {
            DateTime deadline = DateTime.Now + Wait;
            // The condition is checked before any pumping, so one that already holds returns true
            // without waiting.
            while (!condition())
            {
                if (DateTime.Now > deadline) return false;
                // DoEvents dispatches queued messages, including work other threads post to the
                // window, which the conditions depend on; the short sleep keeps the loop from
                // spinning.
                Application.DoEvents();
                Thread.Sleep(20);
            }
            return true;
        }

        /// <summary>Runs the action and answers the message box it opens; returns the box's text.</summary>
        private static string AnswerMessageBox(frmRemCtrl form, DialogResult answer, Action action)
        {
            string text = null;
            // A Windows Forms timer ticks on the UI thread, and the message box's modal loop still
            // dispatches its ticks, so Tick runs while action is blocked in the box.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                // OpenForms is copied first because closing the box changes the collection during
                // the loop; any open form other than the window itself is taken to be the box.
                foreach (Form box in new ArrayList(Application.OpenForms))
                {
                    if (box == form || box.IsDisposed) continue;
                    // Stopped before answering, so a later tick cannot answer some other form.
                    timer.Stop();
                    // When the form type has a private msgbox_text field, its value is the
                    // message; otherwise the form's caption is returned. Setting DialogResult
                    // closes the modal form with that answer.
                    text = box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(box) as string ?? box.Text;
                    box.DialogResult = answer;
                    return;
                }
            };
            timer.Start();
            action();
            // Reached only after the box has closed and action has returned; text stays null if no
            // other form opened.
            timer.Dispose();
            return text;
        }

        [Fact]
        public void ConnectsAndShowsALogLineInTheTabOfItsTask()
        {
            int port = FreePort();
            var commands = new BlockingCollection<PmgServiceMessage.MsgType>();
            CRemoteControlServer server = Server(port, commands);
            frmRemCtrl form = ShowWindow("127.0.0.1", port);
            try
            {
                Assert.True(WaitFor(() => server.GetConnectedClients().Length == 1), "the window did not connect");
                // Task index 2 is sent with Warning style; the assertions below expect it in the
                // third inbound page, fctbIn3, not in fctbIn1.
                server.MSendTextToAll(PmgServiceMessage.MsgType.InboundLog, 2, PmgServiceMessage.MessageStyle.Warning, "account carol: 3 messages", false);
                // This line is 64 characters by itself, so title, newline and countdown always
                // exceed the tooltip's limit and Substring(0, 63) cannot run past the end.
                const string countdown = "Next: 04:59  Listening for outgoing messages / queue: 0 messages";
                server.MSendCountDownToAll(PmgServiceMessage.ConnState.Idle, countdown);

                TabControl tabLog = Field<TabControl>(form, "tabLog");
                FastColoredTextBox fctbIn3 = Field<FastColoredTextBox>(form, "fctbIn3");
                // The page has to be in tabLog's pages and its box has to contain the line; both
                // are polled together, since they update after the message arrives.
                Assert.True(WaitFor(() => tabLog.TabPages.Contains(Field<TabPage>(form, "tabpageInbound3")) && Text(fctbIn3).Contains("account carol: 3 messages")),
                            "the line of task index 2 did not reach the third inbound page");
                Assert.DoesNotContain("account carol", Text(Field<FastColoredTextBox>(form, "fctbIn1")));
                Assert.True(WaitFor(() => Field<ToolStripStatusLabel>(form, "statusstripCountDown").Text == countdown));
                // the tray tooltip takes 63 characters at most
                Assert.Equal((form.Text + Environment.NewLine + countdown).Substring(0, 63), Field<NotifyIcon>(form, "notifyIcon").Text);
                // The session log holds the established-link text, formatted with the host name.
                Assert.Contains(string.Format(Resource("CONNECT_Established"), "127.0.0.1"), Text(Field<FastColoredTextBox>(form, "fctbSession")));
            }
            finally
            {
                // Runs even when an assertion fails, so the port and the server are released
                // before the next test.
                Close(form);
                server.MStop();
            }
        }

        [Fact]
        public void StartAndStopSessionButtonsSendTheirRequests()
        {
            int port = FreePort();
            var commands = new BlockingCollection<PmgServiceMessage.MsgType>();
            CRemoteControlServer server = Server(port, commands);
            frmRemCtrl form = ShowWindow("127.0.0.1", port);
            try
            {
                ToolStripButton start = Field<ToolStripButton>(form, "toolcmdConnect");
                ToolStripButton stop = Field<ToolStripButton>(form, "toolcmdDisconnect");
                Assert.True(WaitFor(() => server.GetConnectedClients().Length == 1), "the window did not connect");
                // An Idle state should enable Start session and disable Stop session.
                server.MSendCountDownToAll(PmgServiceMessage.ConnState.Idle, "Next: 04:59");
                Assert.True(WaitFor(() => start.Enabled && !stop.Enabled), "an idle service did not enable Start session");

                // Answering Yes to the confirmation box, whose text must be SESSION_Start, is what
                // sends the request.
                Assert.Equal(Resource("SESSION_Start"), AnswerMessageBox(form, DialogResult.Yes, start.PerformClick));
                // Assigned first because the compiler cannot tell that the lambda's TryTake has
                // run before the assertion reads the variable.
                PmgServiceMessage.MsgType command = PmgServiceMessage.MsgType.MTYPE_HEARTBEAT;
                // TryTake without a timeout returns at once; WaitFor retries it until a command is
                // queued or the wait runs out.
                Assert.True(WaitFor(() => commands.TryTake(out command)), "no request arrived");
                Assert.Equal(PmgServiceMessage.MsgType.RequestSessionStart, command);

                // Active state swaps the buttons: Stop becomes enabled and Start disabled.
                server.MSendCountDownToAll(PmgServiceMessage.ConnState.Active, "Session running");
                Assert.True(WaitFor(() => stop.Enabled && !start.Enabled), "a running session did not enable Stop session");
                AnswerMessageBox(form, DialogResult.Yes, stop.PerformClick);
                Assert.True(WaitFor(() => commands.TryTake(out command)), "no request arrived");
                Assert.Equal(PmgServiceMessage.MsgType.RequestSessionStop, command);
            }
            finally
            {
                Close(form);
                server.MStop();
            }
        }

        [Fact]
        public void ConnectSwitchStartsASessionAndExitSwitchClosesTheWindow()
        {
            int port = FreePort();
            var commands = new BlockingCollection<PmgServiceMessage.MsgType>();
            CRemoteControlServer server = Server(port, commands);
            // With fConnect the window requests a session on its own after connecting, and with
            // fExit it closes afterwards; nothing is clicked in this test.
            frmRemCtrl form = ShowWindow("127.0.0.1", port, fConnect: true, fExit: true);
            try
            {
                PmgServiceMessage.MsgType command = PmgServiceMessage.MsgType.MTYPE_HEARTBEAT;
                Assert.True(WaitFor(() => commands.TryTake(out command)), "no request arrived");
                Assert.Equal(PmgServiceMessage.MsgType.RequestSessionStart, command);
                // Hidden and disposed both count as closed; Close in finally still runs on the
                // form.
                Assert.True(WaitFor(() => !form.Visible || form.IsDisposed), "the window stayed open");
            }
            finally
            {
                Close(form);
                server.MStop();
            }
        }

        [Fact]
        public void ServiceGoingAwayShowsNotConnectedAndItsReturnReconnects()
        {
            int port = FreePort();
            var commands = new BlockingCollection<PmgServiceMessage.MsgType>();
            CRemoteControlServer server = Server(port, commands);
            frmRemCtrl form = ShowWindow("127.0.0.1", port);
            try
            {
                ToolStripStatusLabel status = Field<ToolStripStatusLabel>(form, "statusstripMsg");
                ToolStripButton start = Field<ToolStripButton>(form, "toolcmdConnect");
                Assert.True(WaitFor(() => server.GetConnectedClients().Length == 1), "the window did not connect");
                server.MSendCountDownToAll(PmgServiceMessage.ConnState.Idle, "Next: 04:59");
                Assert.True(WaitFor(() => start.Enabled));

                // Stopping the server drops the link; the window must show STATUS_NoLinkToService,
                // disable Start and log CONNECT_Lost.
                server.MStop();
                Assert.True(WaitFor(() => status.Text == Resource("STATUS_NoLinkToService") && !start.Enabled), "the lost link was not shown");
                Assert.Contains(Resource("CONNECT_Lost"), Text(Field<FastColoredTextBox>(form, "fctbSession")));

                // the window tries again every 20 seconds; the next tick is the 20th
                server = Server(port, commands);
                // Without this the retry could be up to 20 seconds away, longer than WaitFor's
                // 10-second limit; the new server listens on the same port and fills the same
                // command collection.
                typeof(frmRemCtrl).GetField("mintCountDown", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, 19);
                Assert.True(WaitFor(() => server.GetConnectedClients().Length == 1), "the window did not connect again");
                server.MSendCountDownToAll(PmgServiceMessage.ConnState.Idle, "Next: 04:58");
                Assert.True(WaitFor(() => start.Enabled && status.Text != Resource("STATUS_NoLinkToService")));
            }
            finally
            {
                Close(form);
                // server now refers to the second instance; the first was already stopped above.
                server.MStop();
            }
        }

        [Fact]
        public void HostNameThatDoesNotResolveIsReported()
        {
            // a label over 63 characters fails in the resolver itself, so no name server is asked
            string host = new string('x', 70) + ".invalid";
            // Nothing listens on the port, and resolving the host fails before any connection
            // attempt.
            frmRemCtrl form = ShowWindow(host, FreePort());
            try
            {
                Button connect = Field<Button>(form, "cmdConnect");
                Assert.True(WaitFor(() => Field<ToolStripStatusLabel>(form, "statusstripMsg").Text == Resource("STATUS_NoLinkToService")));
                Field<TabControl>(form, "tabLog").SelectedTab = Field<TabPage>(form, "tabpagePreferences");
                string text = AnswerMessageBox(form, DialogResult.OK, connect.PerformClick);
                // Formatting with an empty argument gives the wording up to where the details go,
                // so StartsWith checks the fixed text and Contains checks the host name
                // separately.
                Assert.StartsWith(string.Format(Resource("CONNECT_CouldNotBeEstablished"), string.Format(Resource("CONNECT_DnsResolutionError"), "")), text);
                Assert.Contains(host, text);
            }
            finally
            {
                // No server was started in this test, so only the window is closed.
                Close(form);
            }
        }

        [Fact]
        public void PreferencesSavedOnExitAreReadAtTheNextStart()
        {
            const string strKey = @"Software\Belbedor\BELBEDOR MailGate\Remotecontrol";
            // With throwOnMissing false a missing key is not an error; the test starts with no
            // saved values.
            Registry.CurrentUser.DeleteSubKeyTree(strKey, false);
            try
            {
                var parms = new CRemCtlParms("127.0.0.1", false, false) { PInTaskbar = true, PCloseMinimizes = true };
                // The first object's values are written to the registry key.
                parms.MParmsToReg(false);
                // A new parameters object reads the saved values back: PCloseMinimizes comes back
                // true, and PShowPreferences is false.
                var next = new CRemCtlParms("127.0.0.1", false, false);
                Assert.False(next.PShowPreferences);
                Assert.True(next.PCloseMinimizes);
            }
            finally
            {
                // Removes the key again so other tests and later runs start without saved values.
                Registry.CurrentUser.DeleteSubKeyTree(strKey, false);
            }
        }
    }
}
