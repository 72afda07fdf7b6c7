/*
 * Drives the configuration program's main window on the test thread with real WinForms calls. Each
 * test gets a temporary folder holding an ini file, saves into it a configuration with two POP3
 * accounts and three recipients, and opens frmConfigMain on that configuration read back from
 * disk. MainWindow clicks buttons it finds through reflection on fields and pumps the message loop
 * so that Shown handlers, page switches and message boxes run. MessageBoxAnswerer closes each
 * modal message box from a timer on the same thread and records its text. Dispose closes the
 * window with No as the answer, and the test class then deletes the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ConfigProg;
using TalneFen;
using Xunit;

namespace ConfigProg.Tests
{
    /// <summary>
    /// The config program's main window on a configuration folder of its own: two POP3 accounts and
    /// three recipients, opened as the /i start does (config file named on the command line).
    /// </summary>
    public class ConfigMainWindowTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so the Guid gives every test a folder and ini
        /// file of its own.
        /// </summary>
        private readonly string mFolder = Path.Combine(Path.GetTempPath(), "cfgprog-" + Guid.NewGuid().ToString("N"));
        private string IniFile { get { return Path.Combine(mFolder, "PMailGat.ini"); } }
        private static string AppPath { get { return Path.GetDirectoryName(typeof(frmConfigMain).Assembly.Location); } }

        public ConfigMainWindowTests()
        {
            Directory.CreateDirectory(mFolder);
            // LocalMachine as the service writes it on a machine without licence: every option off
            File.WriteAllText(IniFile, "[Options]\r\nLocalMachine=mailgate,0,S,127.0.0.1,00000,,,\r\nUI Language=En\r\n");
            // The minimal ini is read back and then extended, so the save below writes the
            // accounts and recipients into the same file.
            CPmgConfig oCfg = Read();
            oCfg.PInternalMailServer.P_strSendIncomingTo = "127.0.0.1";
            foreach (string strUser in new[] { "anna", "bert" })
            {
                var oAccount = new CPop3Account { PPop3Server = "pop.example.com", PPop3UserName = strUser, PPop3Password = "pw" };
                oCfg.PPop3Accounts.PList.Add(oAccount);
            }
            foreach (string strAddr in new[] { "anna@example.com", "bert@example.com", "carl@example.com" })
            {
                var oRecip = new CRecipient(oCfg.PConfig) { PSmtpAddress = strAddr, PRoutingInfo = "*" };
                // Anna's address gets account 0, and both bert and carl get account 1, so two
                // recipients share one account.
                oRecip.PPop3Account = oCfg.PPop3Accounts.PList[strAddr.StartsWith("anna") ? 0 : 1];
                oCfg.PRecipients.PList.Add(oRecip);
            }
            string strErr;
            // MSave's error text becomes the assertion message, so a failed save shows why.
            Assert.True(oCfg.MSave(out strErr), strErr);
        }

        public void Dispose()
        {
            // An IOException is ignored, so a file still held open does not fail a test that
            // otherwise passed.
            try { Directory.Delete(mFolder, true); } catch (IOException) { }
        }

        private CPmgConfig Read()
        {
            bool fOk; string strSource; List<string> listErr;
            var oCfg = new CPmgConfig(IniFile, AppPath, true, out fOk, out strSource, out listErr);
            // listErr may be null when reading succeeds, which is why it is checked before
            // joining.
            Assert.True(fOk, listErr == null ? "" : string.Join("\n", listErr));
            return oCfg;
        }

        [Fact]
        public void MainWindowOpensOnDashboardAndShowsAccountsAndRecipients()
        {
            using (var ui = new MainWindow(Read()))
            {
                Assert.IsType<uctlDashboard>(ui.Page);
                ui.Click("cmdPop3Accounts");
                var gridAccounts = ui.Field<DataGridView>(ui.Page, "dgridPop3Accounts");
                // The names are sorted because the test does not rely on the grid's row order.
                Assert.Equal(new[] { "anna", "bert" }, gridAccounts.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["COLUsername"].FormattedValue.ToString()).OrderBy(s => s));
                ui.Click("cmdRecips");
                Assert.Equal(3, ui.Field<DataGridView>(ui.Page, "dgridRecipients").Rows.Count);
            }
        }

        [Fact]
        public void ServiceOptionsChangeIsSavedToTheIniFile()
        {
            using (var ui = new MainWindow(Read()))
            {
                ui.Click("cmdServiceOptions");
                ui.Field<TextBox>(ui.Page, "txtSessionLog4Xtern").Text = "logs@example.com";
                ui.Click("cmdSave");
                string strIni = File.ReadAllText(IniFile);
                Assert.Contains("logs@example.com", strIni);
                // A successful save is expected to write ParmsChanged= as well as the typed
                // address, and to disable the Save button.
                Assert.Contains("ParmsChanged=", strIni);
                Assert.False(ui.Field<Button>(ui.Form, "cmdSave").Enabled);
            }
        }

        [Fact]
        public void DeletingARecipientAndSavingLeavesTwo()
        {
            using (var ui = new MainWindow(Read()))
            {
                ui.Click("cmdRecips");
                var grid = ui.Field<DataGridView>(ui.Page, "dgridRecipients");
                grid.CurrentCell = grid.Rows[0].Cells[0];
                grid.Rows[0].Selected = true;
                // OK answers the delete confirmation, and exactly one box is expected to appear.
                ui.Boxes.Answer = DialogResult.OK;
                ui.Click(ui.Page, "cmdDelete");
                Assert.Single(ui.Boxes.Texts);
                Assert.Equal(2, grid.Rows.Count);
                ui.Click("cmdSave");
            }
            // Reading the ini again after the window is disposed shows that the deletion reached
            // the file.
            Assert.Equal(2, Read().PRecipients.PList.Count);
        }

        [Fact]
        public void BadSmtpAddressOnServiceOptionsIsRefused()
        {
            using (var ui = new MainWindow(Read()))
            {
                ui.Click("cmdServiceOptions");
                ui.Field<TextBox>(ui.Page, "txtSessionLog4Xtern").Text = "not an address";
                ui.Boxes.Answer = DialogResult.OK;
                ui.Click("cmdSave");
                // The expected text comes from the program's own resources, so the message is
                // matched by its key and not by fixed wording.
                Assert.Equal(new[] { new System.Resources.ResourceManager("ConfigProg.Properties.Resources", typeof(frmConfigMain).Assembly).GetString("SRVOPT_SessionLogSmtpAddrNOK") }, ui.Boxes.Texts);
                // Save stays enabled and the ini lacks the bad text, which shows that the refused
                // save wrote nothing.
                Assert.True(ui.Field<Button>(ui.Form, "cmdSave").Enabled);
                Assert.DoesNotContain("not an address", File.ReadAllText(IniFile));
            }
        }
    }

    /// <summary>The main window shown on this thread, with its message boxes answered.</summary>
    internal sealed class MainWindow : IDisposable
    {
        public readonly frmConfigMain Form;
        public readonly MessageBoxAnswerer Boxes = new MessageBoxAnswerer();

        public MainWindow(CPmgConfig oCfg)
        {
            Form = new frmConfigMain(oCfg, false);
            Form.StartPosition = FormStartPosition.Manual;
            // Show is not modal, so the test keeps control; the loop below pumps up to 30 times of
            // about 300 ms each until the right panel holds a page.
            Form.Show();
            // the Dashboard opens from the Shown event
            for (int i = 0; i < 30 && Field<SplitContainer>(Form, "splitMain").Panel2.Controls.Count == 0; i++)
                Pump();
        }

        /// <summary>The page shown on the right.</summary>
        public Control Page { get { return Field<SplitContainer>(Form, "splitMain").Panel2.Controls[0]; } }

        public T Field<T>(object o, string strName)
        {
            // A wrong field name gives a NullReferenceException, and a field of another type gives
            // an InvalidCastException.
            return (T)o.GetType().GetField(strName, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(o);
        }

        public void Click(string strButton) { Click(Form, strButton); }

        public void Click(object oOwner, string strButton)
        {
            Field<Button>(oOwner, strButton).PerformClick();
            // Pumping after the click lets queued events and any message box opened by the click
            // run before the test checks the result.
            Pump();
        }

        public static void Pump()
        {
            // DoEvents runs for 300 ms of wall time; a modal box opened during that time runs its
            // own loop, in which the answerer's timer still fires.
            DateTime datEnd = DateTime.Now.AddMilliseconds(300);
            while (DateTime.Now < datEnd)
                Application.DoEvents();
        }

        public void Dispose()
        {
            Boxes.Answer = DialogResult.No;
            Form.Close();
            Pump();
            Form.Dispose();
            Boxes.Dispose();
        }
    }

    /// <summary>
    /// Answers the message boxes the program shows (MessageBox.Show runs a modal form) and keeps
    /// their texts, from a timer of the window's own thread.
    /// </summary>
    internal sealed class MessageBoxAnswerer : IDisposable
    {
        /// <summary>
        /// Cancel is the answer until a test sets another one.
        /// </summary>
        public DialogResult Answer = DialogResult.Cancel;
        public readonly List<string> Texts = new List<string>();
        private readonly Timer mTimer = new Timer { Interval = 50 };

        public MessageBoxAnswerer()
        {
            mTimer.Tick += (s, e) =>
            {
                // Boxes are found by the runtime's internal form type name and private text field;
                // ToList copies the list first because answering closes forms while it is being
                // enumerated.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    Texts.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f));
                    // Setting DialogResult ends the box's modal loop, so MessageBox.Show returns
                    // Answer.
                    f.DialogResult = Answer;
                }
            };
            mTimer.Start();
        }

        /// <summary>
        /// Stopping the timer leaves later message boxes unanswered.
        /// </summary>
        public void Dispose() { mTimer.Dispose(); }
    }
}
