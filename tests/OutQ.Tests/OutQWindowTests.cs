/*
 * Drives the queue window against a per-test configuration folder. Its ini points the internal
 * mail server at an SMTP test server on loopback. QueueThreeMessages writes three message files
 * and the queue index, buttons are pressed with PerformClick, and a DialogAnswerer answers
 * whatever dialogs those clicks open, from a timer on the window's own thread. Delete and freeze
 * requests made in the window land in a request file. A COutQMaint pass, built from a separate
 * CPmgConfig over the same ini, then carries them out. Test parallelization is turned off for the
 * whole assembly, so Application.OpenForms and the UI thread are never shared between tests.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ConfigProg;
using ConfigProg.PropertyPages;
using Pmg.Service;
using TalneFen;
using TestServers;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OutQ.Tests
{
    /// <summary>
    /// The queue window on a configuration folder of its own, read as OutQ.exe reads it; the
    /// internal mail server (for the senders' notices) is an SMTP server on 127.0.0.1.
    /// </summary>
    public class OutQWindowTests : IDisposable
    {
        private readonly string mFolder = Path.Combine(Path.GetTempPath(), "outq-" + Guid.NewGuid().ToString("N"));
        private readonly SmtpTestServer mSmtp = new SmtpTestServer();
        private readonly CConfig moConfig;
        private readonly COutgoing moOutgoing;
        private string IniFile { get { return Path.Combine(mFolder, "PMailGat.ini"); } }

        public OutQWindowTests()
        {
            Directory.CreateDirectory(mFolder);
            File.WriteAllText(IniFile, "[Internal mail server]\r\nSend incoming to=127.0.0.1\r\nPort=" + mSmtp.Port + "\r\n");
            moConfig = new CConfig(IniFile, string.Empty, "SOFTWARE\\Belbedor\\BELBEDOR MailGate", false);
            string strMsg;
            bool fFatal;
            moOutgoing = new COutgoing(moConfig, new CInternalMailServer(moConfig), null, true, out strMsg, out fFatal);
        }

        public void Dispose()
        {
            mSmtp.Dispose();
            try { Directory.Delete(mFolder, true); } catch (IOException) { }
        }

        /// <summary>Three messages in the queue folder and its index, as the SMTP listener leaves them.</summary>
        private void QueueThreeMessages()
        {
            moOutgoing.MCheckDir();
            string strErr;
            COblavikSmtpMsgs oQueue = new COblavikSmtpMsgs(moOutgoing, new CMsgsToDeleteFreeze(moOutgoing), out strErr);
            for (int i = 1; i <= 3; i++)
            {
                // For i = 1, 2 and 3, P_DateQueued is 9, 8 and 7 minutes ago, so message 1 is the
                // oldest. P_FileName is read only after P_FileKey is set, and the message file is
                // written there.
                COblavikSmtpMsg oMsg = new COblavikSmtpMsg(moOutgoing) { P_FileKey = "PmgQUEUED" + i + ".tmp", P_MailFrom = "<user" + i + "@corp.local>",
                    P_MessageSubject = "Subject " + i, P_DateQueued = DateTime.Now.AddMinutes(i - 10) };
                oMsg.M_RcptToAdd("<to" + i + "@else.test>");
                File.WriteAllText(oMsg.P_FileName, "From: <user" + i + "@corp.local>\r\nTo: <to" + i + "@else.test>\r\nSubject: Subject " + i + "\r\n\r\nHello.\r\n");
                // 2048 × i gives 2048, 4096 and 6144 bytes, which the window shows as 2 KB, 4 KB
                // and 6 KB.
                oMsg.P_Size = 2048 * i;
                oQueue.MAdd(oMsg);
            }
            List<string> lstErr = new List<string>();
            int intCount = 0;
            // MToXml writes the queue index to P_OutQFileXML. Its error list and count are passed
            // by ref and not checked, only its result.
            Assert.True(oQueue.MToXml(moOutgoing.P_OutQFileXML, ref lstErr, ref intCount));
        }

        private frmOutQ OpenWindow()
        {
            frmOutQ frm = new frmOutQ(moOutgoing, moConfig, false);
            frm.Show();
            // Show only queues the window's messages, so they are pumped for 300 ms before any
            // control is read.
            Pump();
            return frm;
        }

        private static T Control<T>(Form frm, string strName) where T : Control
        {
            // Searching with true finds the control at any nesting depth; Single throws if the
            // name is missing or appears twice.
            return (T)frm.Controls.Find(strName, true).Single();
        }

        /// <summary>Each row from the second column on: from, to, subject, size, state, frozen until.</summary>
        private static string[] Rows(Form frm)
        {
            // Skip(1) drops the item's own text, and the remaining subitems are joined with '|'. A
            // row ends "…|Subject 1|2 KB|Waiting|", with an empty last column when no freeze date
            // is set.
            return Control<ListView>(frm, "lvwQueue").Items.Cast<ListViewItem>()
                .Select(i => string.Join("|", i.SubItems.Cast<ListViewItem.ListViewSubItem>().Skip(1).Select(s => s.Text))).ToArray();
        }

        private static void Select(Form frm, int intRow)
        {
            ListView lvw = Control<ListView>(frm, "lvwQueue");
            // An index of -1 matches no item, so every row is left unselected.
            foreach (ListViewItem item in lvw.Items)
                item.Selected = item.Index == intRow;
        }

        private static void Pump()
        {
            // The test itself runs on the thread that owns the form, so Application.DoEvents is
            // called in a loop for 300 ms to process the form's queued messages.
            DateTime datEnd = DateTime.Now.AddMilliseconds(300);
            while (DateTime.Now < datEnd)
                Application.DoEvents();
        }

        private static bool WaitFor(Func<bool> condition)
        {
            // Checks the condition every 200 ms for up to 60 s. The result is one final
            // evaluation, so a condition that becomes true at the deadline still counts.
            DateTime until = DateTime.Now.AddSeconds(60);
            while (!condition() && DateTime.Now < until)
                Thread.Sleep(200);
            return condition();
        }

        [Fact]
        public void EmptyQueueOpensEmpty_RefreshListsAQueueOfThreeMessages()
        {
            using (frmOutQ frm = OpenWindow())
            {
                // The queue is empty when the window opens, and messages added afterwards show up
                // only once Refresh is clicked.
                Assert.Empty(Rows(frm));

                QueueThreeMessages();
                Control<Button>(frm, "cmdRefresh").PerformClick();

                Assert.Equal(new[] {
                    "<user1@corp.local>|<to1@else.test>|Subject 1|2 KB|Waiting|",
                    "<user2@corp.local>|<to2@else.test>|Subject 2|4 KB|Waiting|",
                    "<user3@corp.local>|<to3@else.test>|Subject 3|6 KB|Waiting|" }, Rows(frm));
            }
        }

        [Fact]
        public void DeleteAndFreezeMadeInTheWindow_ReachTheRequestFile_AndTheServiceCarriesThemOut()
        {
            QueueThreeMessages();
            // Two days from today at 09:00. The same value is compared later in the request file,
            // the rows and the queue.
            DateTime datUntil = DateTime.Today.AddDays(2).AddHours(9);
            using (frmOutQ frm = OpenWindow())
            using (DialogAnswerer answerer = new DialogAnswerer { FreezeUntil = datUntil })
            {
                // Rows follow the queued order: row 0 is message 1 and row 1 is message 2.
                Select(frm, 0);
                Control<Button>(frm, "cmdDelete").PerformClick();
                Select(frm, 1);
                Control<Button>(frm, "cmdFreeze").PerformClick();

                CMsgsToDeleteFreeze oRequests = new CMsgsToDeleteFreeze(moOutgoing);
                // A delete request records the current Windows user name as P_Admin.
                Assert.Equal(new[] { "PmgQUEUED1.tmp/" + Environment.UserName }, oRequests.PMsgsToDelete.Select(d => d.P_FileKey + "/" + d.P_Admin));
                Assert.Equal(new[] { "PmgQUEUED2.tmp/" + datUntil }, oRequests.PMsgsToFreeze.Select(f => f.P_FileKey + "/" + f.P_FreezeUntil));
                // Skip(4) keeps the state and freeze-until columns. The window shows the requests
                // before any maintenance has run.
                Assert.Equal(new[] { "Deletion requested|", "Frozen|" + datUntil.ToShortDateString() + " " + datUntil.ToLongTimeString(), "Waiting|" },
                    Rows(frm).Select(r => string.Join("|", r.Split('|').Skip(4))));

                // the service's queue maintenance, as the service starts it when outgoing mail is licensed
                bool fOk;
                string strSource;
                List<string> listErr;
                // A second configuration object over the same ini. Its PQueuedSmtpMsgs is the
                // queue the maintenance pass works on.
                CPmgConfig oPmgConfig = new CPmgConfig(IniFile, string.Empty, false, out fOk, out strSource, out listErr);
                Assert.True(fOk);
                COblavikSmtpMsgs oQueue = oPmgConfig.PServiceData.POutgoingTemp.PQueuedSmtpMsgs;
                using (CServiceHost host = new CServiceHost())
                {
                    COutQMaint oOutQMaint = new COutQMaint(host, oPmgConfig);
                    oOutQMaint.MCheckQueueMaint();
                    // The test polls up to 60 s for message 1 to leave that queue object after
                    // maintenance has been started.
                    Assert.True(WaitFor(() => oQueue.FindItem("PmgQUEUED1.tmp") == null));
                    // The index is written before the host is disposed and before Refresh, so the
                    // window then lists the queue without message 1.
                    oOutQMaint.MWriteOutQXML(true);
                    oOutQMaint.MWriteOutQXMLNow();
                }

                Assert.False(File.Exists(Path.Combine(moOutgoing.P_OutQFolder, "PmgQUEUED1.tmp")));
                // Once the requests are carried out, the request file PDelFromOutQXML is gone.
                Assert.False(File.Exists(moOutgoing.PDelFromOutQXML));
                Assert.Equal(datUntil, oQueue.FindItem("PmgQUEUED2.tmp").P_FreezeUntil);
                Control<Button>(frm, "cmdRefresh").PerformClick();
                // Skip(2) starts at the subject column. Only messages 2 and 3 remain, and message
                // 2 is still frozen until datUntil.
                Assert.Equal(new[] { "Subject 2|4 KB|Frozen|" + datUntil.ToShortDateString() + " " + datUntil.ToLongTimeString(), "Subject 3|6 KB|Waiting|" },
                    Rows(frm).Select(r => string.Join("|", r.Split('|').Skip(2))));
            }
        }

        [Fact]
        public void FreezeWithNothingSelected_FreezesAllMessages()
        {
            QueueThreeMessages();
            using (frmOutQ frm = OpenWindow())
            using (new DialogAnswerer { FreezeUntil = DateTime.Today.AddDays(2) })
            {
                // With no row selected, a single Freeze click must produce freeze requests for all
                // three messages.
                Select(frm, -1);
                Control<Button>(frm, "cmdFreeze").PerformClick();

                // OrderBy makes the check independent of the order in which the requests are
                // stored.
                Assert.Equal(new[] { "PmgQUEUED1.tmp", "PmgQUEUED2.tmp", "PmgQUEUED3.tmp" },
                    new CMsgsToDeleteFreeze(moOutgoing).PMsgsToFreeze.Select(f => f.P_FileKey).OrderBy(k => k));
            }
        }
    }

    /// <summary>
    /// Answers the dialogs the window opens, from a timer of the window's own thread: message boxes
    /// with Yes, the freeze dialog with "freeze until FreezeUntil".
    /// </summary>
    internal sealed class DialogAnswerer : IDisposable
    {
        /// <summary>
        /// The field is read at every tick, so an object initializer can set it even though the
        /// constructor has already started the timer.
        /// </summary>
        public DateTime FreezeUntil;
        /// <summary>
        /// A WinForms timer ticks through the UI thread's message loop. That loop keeps running
        /// while a modal dialog is open, so the handler can act while PerformClick has not yet
        /// returned.
        /// </summary>
        private readonly System.Windows.Forms.Timer mTimer = new System.Windows.Forms.Timer { Interval = 50 };

        public DialogAnswerer()
        {
            mTimer.Tick += (s, e) =>
            {
                // ToList copies the visible forms first, because closing a dialog changes
                // Application.OpenForms during the loop.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToList())
                {
                    // The message box is matched by its type name only; setting DialogResult to
                    // Yes ends its dialog.
                    if (f.GetType().Name == "MessageBoxForm")
                        f.DialogResult = DialogResult.Yes;
                    else if (f is frmOutQFreeze)
                    {
                        ((RadioButton)f.Controls.Find("radioFreeze", true).Single()).Checked = true;
                        ((DateTimePicker)f.Controls.Find("dateTimeFreeze", true).Single()).Value = FreezeUntil;
                        ((Button)f.Controls.Find("cmdOK", true).Single()).PerformClick();
                    }
                }
            };
            // The timer starts here, so dialogs are answered from the moment the using block opens
            // until Dispose.
            mTimer.Start();
        }

        public void Dispose() { mTimer.Dispose(); }
    }
}
