/*
 * Drives the configuration program's real main window and its dialogs through the Ui helper, then
 * reads the INI configuration back from disk to check what was saved. Each test gets a fresh
 * folder holding a minimal PMailGat.ini. Read builds a CPmgConfig from that file, a Ui shows
 * frmConfigMain on it, and queued Then actions fill in each dialog as it opens. An action must be
 * queued before the click that opens its dialog, because that click blocks in the dialog's modal
 * loop and the Ui timer runs the action from inside that loop. Tests that change settings click
 * the main window's cmdSave and check the result with a fresh Read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using ConfigProg;
using ConfigProg.PropertyPages;
using ConfigProg.Utility;
using RenroLin;
using TalneFen;
using TestServers;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ConfigProgPages.Tests
{
    /// <summary>
    /// The POP3 account, rule, spam, virus and connection dialogs and the Outgoing and About pages
    /// in the main window, on a configuration folder of their own
    /// (no licence; a test that needs a licence option sets it on its own CLicensePmg object).
    /// </summary>
    public class ConfigProgPagesTests : IDisposable
    {
        /// <summary>
        /// Unique for each test instance; xUnit builds a new class instance for every test, so no
        /// two tests share configuration files.
        /// </summary>
        private readonly string mFolder = Path.Combine(Path.GetTempPath(), "cfgpages-" + Guid.NewGuid().ToString("N"));
        private string IniFile { get { return Path.Combine(mFolder, "PMailGat.ini"); } }

        public ConfigProgPagesTests()
        {
            Directory.CreateDirectory(mFolder);
            // Read parses this file, so every test starts from this content plus whatever rule XML
            // it writes into the same folder before its first Read.
            File.WriteAllText(IniFile, "[Options]\r\nLocalMachine=mailgate,0,S,127.0.0.1,00000,,,\r\nUI Language=En\r\n");
        }

        public void Dispose()
        {
            // An IOException while removing the folder is swallowed, so cleanup cannot fail a
            // test; in that case the folder stays in the temp path.
            try { Directory.Delete(mFolder, true); } catch (IOException) { }
        }

        private CPmgConfig Read()
        {
            bool fOk; string strSource; List<string> listErr;
            // The second argument is the folder of the program's assembly; the error list is
            // joined into the assertion message, so a parse failure shows its reasons.
            var oCfg = new CPmgConfig(IniFile, Path.GetDirectoryName(typeof(frmConfigMain).Assembly.Location), true, out fOk, out strSource, out listErr);
            Assert.True(fOk, listErr == null ? "" : string.Join("\n", listErr));
            return oCfg;
        }

        private static string Res(string strName)
        {
            // Texts come from the program's own resource table, so assertions follow the wording
            // the dialogs show instead of copying it.
            return new System.Resources.ResourceManager("ConfigProg.Properties.Resources", typeof(frmConfigMain).Assembly).GetString(strName);
        }

        [Fact]
        public void Pop3AccountWithTwoRecipientsIsSavedReadBackAndEditedAgain()
        {
            using (var ui = new Ui(Read()))
            {
                ui.Click("cmdPop3Accounts");
                // Queued before cmdNew opens the account dialog; inside it the action queues each
                // recipient dialog's step before the click that opens that dialog.
                ui.Then<frmPropsPop3Account>(f =>
                {
                    Ui.Field<TextBox>(f, "txtServer").Text = "pop.example.com";
                    Ui.Field<TextBox>(f, "txtUsername").Text = "dora";
                    Ui.Field<uctlPassword>(f, "uctlPassword").txtPassword.Text = "secret";
                    foreach (string strAddr in new[] { "dora@example.com", "sales@example.com" })
                    {
                        // One step per address, each queued just before its cmdNew click, so the
                        // queue in Ui matches the order in which the recipient dialogs appear.
                        ui.Then<frmPropsRecipient>(r =>
                        {
                            Ui.Field<TextBox>(r, "txtSmtpAddress").Text = strAddr;
                            Ui.Click(r, "cmdSave");
                        });
                        Ui.Click(Ui.Field<uctlRecipients>(f, "uctlRecipients"), "cmdNew");
                    }
                    Ui.Click(f, "cmdSave");
                });
                // This click blocks until the account dialog closes, which the queued action does
                // with cmdSave.
                Ui.Click(ui.Page, "cmdNew");
                // Writes the configuration so the next Read can check it.
                ui.Click("cmdSave");
            }

            CPmgConfig oCfg = Read();
            CPop3Account oAccount = Assert.Single(oCfg.PPop3Accounts.PList);
            Assert.Equal("pop.example.com", oAccount.PPop3Server);
            // RelatedRecipients looks the addresses up in the configuration's recipient list; they
            // are sorted so the check does not depend on the order they are read back in.
            Assert.Equal(new[] { "dora@example.com", "sales@example.com" }, oAccount.RelatedRecipients(oCfg.PRecipients).Select(r => r.PSmtpAddress).OrderBy(s => s));

            // The configuration just read back is edited, so this half checks that a saved account
            // and its recipients reload into the dialog.
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdPop3Accounts");
                ui.Then<frmPropsPop3Account>(f =>
                {
                    // Both recipients saved earlier must appear as rows in the dialog's grid.
                    Assert.Equal(2, Ui.Field<DataGridView>(Ui.Field<uctlRecipients>(f, "uctlRecipients"), "dgridRecipients").Rows.Count);
                    Ui.Field<TextBox>(f, "txtComment").Text = "Sales";
                    Ui.Click(f, "cmdSave");
                });
                Ui.Click(ui.Page, "cmdEdit");
                ui.Click("cmdSave");
            }
            oCfg = Read();
            Assert.Equal("Sales", oCfg.PPop3Accounts.PList[0].PstrComment);
            // Changing only the comment must keep both recipient links.
            Assert.Equal(2, oCfg.PPop3Accounts.PList[0].RelatedRecipients(oCfg.PRecipients).Count);
        }

        [Fact]
        public void Pop3AccountMadeWithNewInTheRecipientDialogIsSelectedAndSaved()
        {
            // A refused save (its message box is kept) is saved again without the other addresses.
            Action<frmPropsRecipient> save = r =>
            {
                Ui.Click(r, "cmdSave");
                // DialogResult stays None when the dialog refuses the save and stays open.
                if (r.DialogResult == DialogResult.None)
                {
                    Ui.Field<TextBox>(r, "txtOtherSmtpAddresses").Text = "";
                    Ui.Click(r, "cmdSave");
                }
            };
            using (var ui = new Ui(Read()))
            {
                ui.Click("cmdRecips");
                ui.Then<frmPropsRecipient>(r =>
                {
                    // Queued before cmdPop3AccountAdd, which opens the account dialog from within
                    // the recipient dialog.
                    ui.Then<frmPropsPop3Account>(f =>
                    {
                        Ui.Field<TextBox>(f, "txtServer").Text = "pop.example.com";
                        Ui.Field<TextBox>(f, "txtUsername").Text = "dora";
                        Ui.Field<uctlPassword>(f, "uctlPassword").txtPassword.Text = "secret";
                        Ui.Click(f, "cmdSave");
                    });
                    Ui.Click(r, "cmdPop3AccountAdd");
                    // The new account is selected in the combo straight away, shown as user name,
                    // @ and server.
                    Assert.Equal("dora@pop.example.com", Ui.Field<ComboBox>(r, "cmbPop3Account").Text);
                    Ui.Field<TextBox>(r, "txtSmtpAddress").Text = "dora@example.com";
                    // The LOGIN@SMTP entry is expected back later as the SMTP login flag, not as
                    // one of the other addresses.
                    Ui.Field<TextBox>(r, "txtOtherSmtpAddresses").Text = "dora.smith@example.com; LOGIN@SMTP";
                    save(r);
                });
                Ui.Click(ui.Page, "cmdNew");
                ui.Click("cmdSave");
                // No message box was shown, so neither dialog refused its input.
                Assert.Empty(ui.Boxes);
            }
            CPmgConfig oCfg = Read();
            CPop3Account oAccount = Assert.Single(oCfg.PPop3Accounts.PList);
            Assert.Equal("dora@example.com", Assert.Single(oAccount.RelatedRecipients(oCfg.PRecipients)).PSmtpAddress);

            // Opened again and changed elsewhere, the other address and the SMTP login tag stay.
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdRecips");
                ui.Then<frmPropsRecipient>(r =>
                {
                    // Only an unrelated checkbox changes, so the other address and the login tag
                    // must come through a reload and a second save.
                    Ui.Field<CheckBox>(r, "chkDontDelete").Checked = true;
                    save(r);
                });
                Ui.Click(ui.Page, "cmdEdit");
                ui.Click("cmdSave");
                Assert.Empty(ui.Boxes);
            }
            bool fAllMessages, fSmtpLoginTag;
            List<string> listRoutingInfo, listOtherSmtpAddr;
            // The recipient's routing info is split into its parts; only the other addresses and
            // the login flag are checked.
            Assert.Single(Read().PRecipients.PList).MDispatchRoutingInfo(out fAllMessages, out listRoutingInfo, out listOtherSmtpAddr, out fSmtpLoginTag);
            Assert.Equal(new[] { "dora.smith@example.com" }, listOtherSmtpAddr);
            Assert.True(fSmtpLoginTag);
        }

        [Fact]
        public void RuleMadeInFrmPropsRuleIsSaved()
        {
            CPmgConfig oCfg = Read();
            // The rules page depends on this licence option; it is set on the object so the
            // configuration file needs no licence.
            oCfg.PLicensePmg.P_AllowRules = true;
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdRules");
                ui.Then<frmPropsRule>(f =>
                {
                    Ui.Field<TextBox>(f, "txtName").Text = "Stop invoices";
                    Ui.Field<TextBox>(f, "txtKeywords").Text = "invoice;payment";
                    // No function chosen yet: refused with the rule's message.
                    Ui.Click(f, "cmdSave");
                    // Index 0 is expected to be the Block function, as checked after the reload.
                    Ui.Field<ComboBox>(f, "cmbFunction").SelectedIndex = 0;
                    Ui.Field<CheckBox>(f, "chkDontDownload").Checked = true;
                    Ui.Click(f, "cmdSave");
                });
                Ui.Click(ui.Page, "cmdNew");
                // The refusal raised exactly one message box with the missing-function text; the
                // dialog stayed open and saved on the second try.
                Assert.Equal(new[] { Res("RULE_FunctionMissing") }, ui.Boxes);
                // The same rule, opened again with cmdEdit, must show its saved name.
                ui.Then<frmPropsRule>(f =>
                {
                    Assert.Equal("Stop invoices", Ui.Field<TextBox>(f, "txtName").Text);
                    // New keywords on edit replace the saved ones rather than adding to them.
                    Ui.Field<TextBox>(f, "txtKeywords").Text = "invoice";
                    Ui.Click(f, "cmdSave");
                });
                Ui.Click(ui.Page, "cmdEdit");
                ui.Click("cmdSave");
            }
            CRule oRule = Assert.Single(Read().PRules.PList);
            Assert.Equal("Stop invoices", oRule.PstrDisplayname);
            Assert.Equal("invoice", oRule.PstrKeywords);
            Assert.Equal(CRule.RuleFunction.Block, oRule.PFunction);
            Assert.True(oRule.PfDontDownload);
        }

        [Fact]
        public void RuleMovedDownIsSavedInItsNewPlace()
        {
            // Written before Read so the configuration loads two rules in this order;
            // CRules.XMLFILE_Rules is the rules file's name inside the configuration folder.
            File.WriteAllText(Path.Combine(mFolder, CRules.XMLFILE_Rules), "<Content_Rules_Root>"
                + "<Rule Name=\"first\" Enabled=\"1\" Function=\"0\" Keywords=\"invoice\" DontDownload=\"1\" />"
                + "<Rule Name=\"second\" Enabled=\"1\" Function=\"0\" Keywords=\"payment\" DontDownload=\"1\" /></Content_Rules_Root>");
            CPmgConfig oCfg = Read();
            oCfg.PLicensePmg.P_AllowRules = true;
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdRules");
                // cmdMoveDown acts on the selected grid row.
                Ui.Field<DataGridView>(ui.Page, "dgridRules").Rows[0].Selected = true;
                Ui.Click(ui.Page, "cmdMoveDown");
                ui.Click("cmdSave");
            }
            Assert.Equal(new[] { "second", "first" }, Read().PRules.PList.Select(r => r.PstrDisplayname));
        }

        [Fact]
        public void MessageLoadedFromFileIsTriedWithItsOwnHeaders()
        {
            // The rule's only keyword appears in the X-Campaign header and nowhere in the subject
            // or body, so an intercept shows the rule was matched against the loaded headers.
            File.WriteAllText(Path.Combine(mFolder, CRules.XMLFILE_Rules), "<Content_Rules_Root>"
                + "<Rule Name=\"campaign\" Enabled=\"1\" Function=\"0\" Where=\"3\" Keywords=\"spring-offer\" /></Content_Rules_Root>");
            string strMsgFile = Path.Combine(mFolder, "offer.eml");
            File.WriteAllText(strMsgFile, "From: shop@outside.example\r\nX-Campaign: spring-offer\r\nSubject: hello\r\n\r\nHello.\r\n");
            CPmgConfig oCfg = Read();
            oCfg.PLicensePmg.P_AllowRules = true;
            // as CPmgConfig passes the option on after reading a licence that holds it
            oCfg.PRules.MRefresh(oCfg.PLicensePmg.P_AllowRules);
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdRules");
                Ui.Click(ui.Page, "cmdTryContentCheck");
                // The test window does not block the click, so it is reached through the main form
                // and its file dialog is driven next.
                frmTryContentCheck frmTry = ui.Form.PfrmTryContentCheck;
                // Queued before the click, because the file dialog opens modally from it.
                ui.ThenOpen(strMsgFile);
                Ui.Click(frmTry, "cmdReadMsgFromFile");
                Assert.Empty(ui.Boxes);
                // A result text that starts with the intercepted message shows the rule fired on
                // this file.
                Assert.StartsWith(Res("TRYCCHECK_Intercepted"), Ui.Field<TextBox>(frmTry, "txtResult").Text);
            }
        }

        [Fact]
        public void SpamAndVirusSettingsAreSaved()
        {
            string strScanFolder = Path.Combine(mFolder, "scan");
            Directory.CreateDirectory(strScanFolder);
            CPmgConfig oCfg = Read();
            // Set so the virus-check settings can be used; no option is set for the spam dialog.
            oCfg.PLicensePmg.P_AllowVCheck = true;
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdRules");
                ui.Then<frmAntiSpam>(f =>
                {
                    Ui.Field<CheckBox>(f, "chkEnabled").Checked = true;
                    // The combo's item order is taken to follow the SPAMASS_Fwd values, so the
                    // enum value serves as the index.
                    Ui.Field<ComboBox>(f, "cmbSpamFwd").SelectedIndex = (int)CRules.CSpamAssassin.SPAMASS_Fwd.Discard;
                    Ui.Click(f, "cmdSave");
                });
                Ui.Click(ui.Page, "cmdSpamDetection");
                ui.Then<frmAntiVirus>(f =>
                {
                    // As above, the DoIt value is used directly as the combo index.
                    Ui.Field<ComboBox>(f, "cmbDoCheck").SelectedIndex = (int)CVirusCheck.DoIt.Always;
                    // The folder was created above, so the dialog gets a path that exists.
                    Ui.Field<TextBox>(f, "txtFolder").Text = strScanFolder;
                    Ui.Field<TextBox>(f, "txtWait").Text = "3";
                    Ui.Click(f, "cmdSave");
                });
                Ui.Click(ui.Page, "cmdVirusCheck");
                ui.Click("cmdSave");
                // Neither dialog nor the save raised a message box.
                Assert.Empty(ui.Boxes);
            }
            CRules oRules = Read().PRules;
            Assert.True(oRules.PSpamAssassin.PfEnabled);
            Assert.Equal(CRules.CSpamAssassin.SPAMASS_Fwd.Discard, oRules.PSpamAssassin.PSpamFwd);
            Assert.Equal(CVirusCheck.DoIt.Always, oRules.PVirusCheck.PDoVCheck);
            Assert.Equal(strScanFolder, oRules.PVirusCheck.PstrVCheckInFolder);
            Assert.Equal(3, oRules.PVirusCheck.PintWaitSeconds);
        }

        [Fact]
        public void TryConnectionReportsSuccessAgainstTheTestServerAndFailureWhereNothingListens()
        {
            int intFreePort;
            // Binding to port 0 lets the system pick a free port; the listener is stopped at once
            // so nothing listens there during the second pass.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            intFreePort = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            CPmgConfig oCfg = Read();
            using (var server = new SmtpTestServer())
            using (var ui = new Ui(oCfg))
            {
                // The first pass, against the test server's port, must succeed; the second,
                // against the closed port, must fail.
                foreach (int intPort in new[] { server.Port, intFreePort })
                {
                    List<string> lstSteps = null;
                    // Made fresh for each pass so PfSuccess and the step list belong to one check.
                    var frm = new frmTryConnection(ui.Form);
                    // The readiness test keeps this step at the head of the queue until cmdClose
                    // is enabled, which marks the end of the check; only then are the steps copied
                    // and the window closed.
                    ui.Then<frmTryConnection>(f => Ui.Field<Button>(f, "cmdClose").Enabled, f =>
                    {
                        lstSteps = Ui.Field<ListBox>(f, "lstSteps").Items.Cast<string>().ToList();
                        Ui.Click(f, "cmdClose");
                    });
                    // Returns after the queued step has closed the window, so lstSteps is filled
                    // by the time it is checked.
                    frm.MCheckStmpConnection("gateway.test", server.Host, intPort, C_SmtpClient.SSLOption.NoSSL, false, "", "", oCfg.POptions, false, "");
                    Assert.Equal(intPort == server.Port, frm.PfSuccess);
                    Assert.Contains(Res(intPort == server.Port ? "TRYCONN_ConnOK" : "TRYCONN_ConnNOK"), lstSteps);
                }
            }
        }

        [Fact]
        public void OutgoingRelayChangeAndSecondRelayAreSaved()
        {
            CPmgConfig oCfg = Read();
            oCfg.PLicensePmg.P_AllowOutgoing = true;
            using (var ui = new Ui(oCfg))
            {
                ui.Click("cmdOutgoing");
                // The main relay's server and port are typed on the page itself; further relays go
                // through frmSmtpRelays.
                Ui.Field<CheckBox>(ui.Page, "chkTakeCareOf").Checked = true;
                Ui.Field<TextBox>(ui.Page, "txtSendTo").Text = "relay.example.com";
                Ui.Field<TextBox>(ui.Page, "txtSendToPort").Text = "587";
                ui.Then<frmSmtpRelays>(f =>
                {
                    // The new entry is stored with cmdUpdate before the window is closed.
                    Ui.Click(f, "cmdAdd");
                    Ui.Field<TextBox>(f, "txtDomain").Text = "sales.example.com";
                    Ui.Field<TextBox>(f, "txtServer").Text = "relay2.example.com";
                    Ui.Field<TextBox>(f, "txtPort").Text = "25";
                    Ui.Click(f, "cmdUpdate");
                    Ui.Click(f, "cmdClose");
                });
                Ui.Click(ui.Page, "cmdMoreRelays");
                ui.Click("cmdSave");
                Assert.Empty(ui.Boxes);
            }
            COutgoing oOutgoing = Read().POutgoing;
            // The extra relay list holds only the added relay; the main relay is kept apart in
            // P_strSendTo and P_intSendToPort.
            Assert.Equal("relay2.example.com", Assert.Single(oOutgoing.P_SmtpRelays.PList).P_Server);
            Assert.Equal("relay.example.com", oOutgoing.P_strSendTo);
            Assert.Equal(587, oOutgoing.P_intSendToPort);
        }

        [Fact]
        public void OutgoingPageStaysOffWithoutLicence()
        {
            using (var ui = new Ui(Read()))
            {
                ui.Click("cmdOutgoing");
                // No licence option is set here, so both the switch and the whole tab must be
                // disabled.
                Assert.False(Ui.Field<CheckBox>(ui.Page, "chkTakeCareOf").Enabled);
                Assert.False(Ui.Field<TabControl>(ui.Page, "tabOutgoing").Enabled);
            }
        }

        [Fact]
        public void LicenceKeyPastedOnTheAboutPageIsRefused()
        {
            using (var ui = new Ui(Read()))
            {
                ui.Click("cmdAbout");
                string strOptions = null;
                ui.Then<frmNewLicenseKey>(f =>
                {
                    Ui.Field<RadioButton>(f, "radioFromTextbox").Checked = true;
                    // Pasted text is read from the text box because the radio button selects that
                    // source.
                    Ui.Field<TextBox>(f, "txtLicKey").Text = "LICSTR=PMG-1234-5678-ABCD";
                    Ui.Click(f, "cmdFromRead");
                    // The options label is copied inside the step, while the dialog is still open.
                    strOptions = Ui.Field<Label>(f, "lbLicenseOptions").Text;
                    Ui.Click(f, "cmdActivate");
                });
                // Opens the licence key dialog modally; its step was queued above.
                Ui.Click(ui.Page, "cmdNewLicenseKey");
                // Reading the key granted no options, and after cmdActivate the About page still
                // shows the not-activated state, no options and no licensee.
                Assert.Equal(string.Format(Res("LIC_Options"), "none"), strOptions);
                Assert.StartsWith(Res("GEN_NotActivatedByLicenseKey"), Ui.Field<Label>(ui.Page, "lbLicenseState").Text);
                Assert.Equal(string.Format(Res("LIC_Options"), "none"), Ui.Field<Label>(ui.Page, "lbOptions").Text);
                Assert.Equal("", Ui.Field<Label>(ui.Page, "lbLicensee").Text);
            }
        }
    }

    /// <summary>
    /// The main window shown on the test's thread. The modal dialogs it opens are driven from a
    /// timer of that thread: each dialog waits for the next action queued for its type, message
    /// boxes are answered OK and their texts kept.
    /// </summary>
    internal sealed class Ui : IDisposable
    {
        /// <summary>
        /// One queued step: the dialog type it waits for, a readiness test polled on each tick, and
        /// the work to do on that dialog.
        /// </summary>
        private sealed class CAction
        {
            public Type PType;
            public Func<Form, bool> PReady;
            public Action<Form> PAct;
        }

        /// <summary>
        /// The main window under test; tests reach its controls by field name through Field.
        /// </summary>
        public readonly frmConfigMain Form;
        /// <summary>
        /// Texts of every message box answered so far, in the order they appeared.
        /// </summary>
        public readonly List<string> Boxes = new List<string>();
        /// <summary>
        /// A first-in, first-out queue; Tick only looks at the head, so steps must be queued in the
        /// order their dialogs open.
        /// </summary>
        private readonly List<CAction> mActions = new List<CAction>();
        /// <summary>
        /// Forms already answered or handed to a step; without it a dialog still open on the next
        /// tick would be handled a second time.
        /// </summary>
        private readonly HashSet<Form> mDone = new HashSet<Form>();
        /// <summary>
        /// A WinForms timer ticks on the UI thread, also inside modal loops, so it can drive
        /// dialogs while a click is blocked in ShowDialog.
        /// </summary>
        private readonly Timer mTimer = new Timer { Interval = 50 };

        public Ui(CPmgConfig oCfg)
        {
            // Started before the window exists, so any message box raised while it is built or
            // first shown is answered too.
            mTimer.Tick += Tick;
            mTimer.Start();
            Form = new frmConfigMain(oCfg, false) { StartPosition = FormStartPosition.Manual };
            Form.Show();
            // Lets the window finish showing before the test starts clicking.
            Pump();
        }

        /// <summary>
        /// The page that the last main-window button placed in the right panel of splitMain; only
        /// the panel's first control is taken.
        /// </summary>
        public Control Page { get { return Field<SplitContainer>(Form, "splitMain").Panel2.Controls[0]; } }

        /// <summary>
        /// Without a readiness test the step runs as soon as a visible form of type T appears.
        /// </summary>
        public void Then<T>(Action<T> act) where T : Form { Then<T>(f => true, act); }

        public void Then<T>(Func<T, bool> ready, Action<T> act) where T : Form
        {
            // Matched later by exact runtime type, so a form derived from T does not match.
            mActions.Add(new CAction { PType = typeof(T), PReady = f => ready((T)f), PAct = f => act((T)f) });
        }

        /// <summary>The next file dialog (Mono's own form) opens strFile.</summary>
        public void ThenOpen(string strFile)
        {
            // The file dialog's form is a non-public nested type of CommonDialog, so it is found
            // by reflection; the step reaches the owning dialog through the form's owner field,
            // types the path and presses its open button.
            mActions.Add(new CAction
            {
                PType = typeof(CommonDialog).GetNestedType("DialogForm", BindingFlags.NonPublic),
                PReady = f => true,
                PAct = f =>
                {
                    object oDialog = Field<CommonDialog>(f, "owner");
                    Field<ComboBox>(oDialog, "fileNameComboBox").Text = strFile;
                    Field<Button>(oDialog, "openSaveButton").PerformClick();
                }
            });
        }

        private void Tick(object sender, EventArgs e)
        {
            // The snapshot keeps the loop stable while forms open or close; hidden forms are
            // skipped and wait for a later tick.
            foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Visible && !mDone.Contains(f)).ToList())
            {
                // Message boxes are recognised by type name and answered whatever the queue holds.
                if (f.GetType().Name == "MessageBoxForm")
                {
                    mDone.Add(f);
                    // The shown text is read from a private field of the message box form.
                    Boxes.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f));
                    // Setting DialogResult on a modal form closes it, which returns control to the
                    // MessageBox call in the code under test.
                    f.DialogResult = DialogResult.OK;
                }
                else if (mActions.Count > 0 && mActions[0].PType == f.GetType() && mActions[0].PReady(f))
                {
                    CAction a = mActions[0];
                    // Removed before the step runs, so any steps it queues land behind the
                    // remaining ones.
                    mActions.RemoveAt(0);
                    mDone.Add(f);
                    // Run after this tick: the action may open further dialogs.
                    f.BeginInvoke((MethodInvoker)delegate { a.PAct(f); });
                }
            }
        }

        public static T Field<T>(object o, string strName)
        {
            // Walks up the base types because GetField with NonPublic does not return private
            // fields declared on a base class; the match nearest the runtime type wins.
            for (Type t = o.GetType(); t != null; t = t.BaseType)
            {
                FieldInfo fi = t.GetField(strName, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
                if (fi != null) return (T)fi.GetValue(o);
            }
            // The missing name is the exception message, so a renamed control shows which lookup
            // failed.
            throw new ArgumentException(strName);
        }

        public void Click(string strButton) { Click(Form, strButton); }

        public static void Click(object oOwner, string strButton)
        {
            // PerformClick runs the handler at once; if that opens a modal dialog, this returns
            // only after the dialog closes.
            Field<Button>(oOwner, strButton).PerformClick();
            Pump();
        }

        public static void Pump()
        {
            // Spins the message loop for 300 ms, which spans several 50 ms ticks and lets queued
            // callbacks run.
            DateTime datEnd = DateTime.Now.AddMilliseconds(300);
            while (DateTime.Now < datEnd)
                Application.DoEvents();
        }

        public void Dispose()
        {
            // Closing and pumping first lets the close events run before the window and timer are
            // disposed.
            Form.Close();
            Pump();
            Form.Dispose();
            mTimer.Dispose();
            // Fails the test if a queued step never met its dialog, for example because a click
            // opened nothing or dialogs opened in another order.
            Assert.Empty(mActions);
        }
    }
}
