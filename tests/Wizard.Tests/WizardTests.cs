/*
 * Drives the configuration program's set-up wizard end to end on a temporary configuration folder
 * and checks what it shows and writes. Each test queues steps on a WizardDriver and then invokes
 * the program's non-public ShowWizard by reflection. Two Windows Forms timers tick on the thread
 * that runs the wizard: one runs the next queued step on the visible host, and the other records
 * and answers message boxes. After the wizard returns, tests compare the pages visited, the box
 * texts and the hosts shown, and read the ini file back to check what was saved.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ConfigProg;
using ConfigProg.Wizard;
using TalneFen;
using Xunit;
using SmtpServerType = TalneFen.CInternalMailServer.SmtpServerType;

namespace Wizard.Tests
{
    /// <summary>
    /// The set-up wizard as the config program runs it (ConfigProgram.ShowWizard) on an empty
    /// configuration folder, driven page by page from a timer of its own thread.
    /// </summary>
    public class WizardTests : IDisposable
    {
        /// <summary>
        /// A new Guid per instance keeps each test in its own folder, since xUnit builds a fresh
        /// class instance for every test.
        /// </summary>
        private readonly string mFolder = Path.Combine(Path.GetTempPath(), "wizard-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Captured so Dispose can restore it, because the language test leaves the thread's UI
        /// culture set to German.
        /// </summary>
        private readonly System.Globalization.CultureInfo mCulture = Thread.CurrentThread.CurrentUICulture;
        private string IniFile { get { return Path.Combine(mFolder, "PMailGat.ini"); } }

        public WizardTests()
        {
            Directory.CreateDirectory(mFolder);
            // Every test starts from an ini that sets only the English UI language; one test
            // overwrites it with an empty Options section.
            File.WriteAllText(IniFile, "[Options]\r\nUI Language=En\r\n");
        }

        public void Dispose()
        {
            Thread.CurrentThread.CurrentUICulture = mCulture;
            // An IOException while deleting is ignored, so cleanup never fails a test.
            try { Directory.Delete(mFolder, true); } catch (IOException) { }
        }

        private CPmgConfig Read()
        {
            bool fOk; string strSource; List<string> listErr;
            // The second argument is the folder of the config program's assembly; the assertion
            // message lists any reported errors, one per line.
            var oCfg = new CPmgConfig(IniFile, Path.GetDirectoryName(typeof(WizardHost).Assembly.Location), true, out fOk, out strSource, out listErr);
            Assert.True(fOk, listErr == null ? "" : string.Join("\n", listErr));
            return oCfg;
        }

        private static void ShowWizard(CPmgConfig oCfg)
        {
            // ShowWizard is static and non-public, so it is found by name and called with true and
            // the configuration; it returns only once the wizard's last host has closed.
            typeof(WizardHost).Assembly.GetType("ConfigProg.ConfigProgram")
                .GetMethod("ShowWizard", BindingFlags.Static | BindingFlags.NonPublic)
                .Invoke(null, new object[] { true, oCfg });
        }

        private static void ChooseServer(WizardDriver d, SmtpServerType enuType, string strHost)
        {
            var cmb = d.Field<ComboBox>(d.Page, "cmbServerType");
            // SelectedItem has to be an element of the bound DataSource list, so the entry is
            // looked up there by PType; First throws if that type is not offered.
            cmb.SelectedItem = ((List<CInternalMailServer.CMailServerType>)cmb.DataSource).First(t => t.PType == enuType);
            d.Field<RadioButton>(d.Page, "radioNotLocal").Checked = true;
            d.Field<TextBox>(d.Page, "txtSendIncomingTo").Text = strHost;
        }

        [Fact]
        public void FinishWritesMailServerPop3AccountRecipientAndOutgoingMail()
        {
            CPmgConfig oCfg = Read();
            // Set on the in-memory licence before the wizard runs; the expected page sequence
            // below includes the outgoing page.
            oCfg.PLicensePmg.P_AllowOutgoing = true;
            var d = new WizardDriver();
            // Each step runs on one timer tick, so these seven steps match the seven pages
            // expected in PagesSeen.
            d.Steps.Add(w => d.Click("cmdNext"));
            d.Steps.Add(w => { ChooseServer(d, SmtpServerType.Exchange2013, "mx.example.com"); d.Click("cmdNext"); });
            d.Steps.Add(w =>
            {
                d.Field<CheckBox>(d.Page, "chkTakeCareOf").Checked = true;
                d.Field<TextBox>(d.Page, "txtListenOnPort").Text = "2525";
                d.Field<RadioButton>(d.Page, "radioSendToRelay").Checked = true;
                d.Field<TextBox>(d.Page, "txtSendTo").Text = "smtp.example.com";
                d.Field<TextBox>(d.Page, "txtSendToPort").Text = "587";
                d.Click("cmdNext");
            });
            d.Steps.Add(w => d.Click("cmdNext"));
            d.Steps.Add(w =>
            {
                d.Field<TextBox>(d.Page, "txtPop3Server").Text = "pop.example.com";
                d.Field<TextBox>(d.Page, "txtUsername").Text = "anna";
                // The password box lives inside a nested user control, so Field is applied twice.
                d.Field<TextBox>(d.Field<Control>(d.Page, "uctlPop3Password"), "txtPassword").Text = "secret";
                d.Click("cmdNext");
            });
            d.Steps.Add(w => { d.Field<TextBox>(d.Page, "txtSmtpAddress").Text = "anna@example.com"; d.Click("cmdNext"); });
            d.Steps.Add(w => d.Click("cmdFinish"));
            d.Run(() => ShowWizard(oCfg));

            // The whole path has to pass without any message box.
            Assert.Empty(d.Boxes);
            Assert.Equal(new[] { typeof(uctl01Welcome), typeof(uctl02MailServer), typeof(uctl03Outgoing), typeof(uctl04MailSrvExchange20XX),
                                 typeof(uctl05Pop3Account), typeof(uctl06Recipient), typeof(uctl07Finished) }, d.PagesSeen);
            CPmgConfig oRead = Read();
            Assert.Equal(SmtpServerType.Exchange2013, oRead.PInternalMailServer.P_ServerType);
            Assert.Equal("mx.example.com", oRead.PInternalMailServer.P_strSendIncomingTo);
            CPop3Account oAccount = Assert.Single(oRead.PPop3Accounts.PList);
            // No step enters a POP3 port, so 110 is the port the account carries when none is
            // entered.
            Assert.Equal(new object[] { "pop.example.com", 110, "anna", "secret" },
                         new object[] { oAccount.PPop3Server, oAccount.PintPop3Port, oAccount.PPop3UserName, oAccount.PPop3Password });
            CRecipient oRecipient = Assert.Single(oRead.PRecipients.PList);
            Assert.Equal("anna@example.com", oRecipient.PSmtpAddress);
            Assert.Equal("*", oRecipient.PRoutingInfo);
            // The recipient read back must point at the very account object in the account list.
            Assert.Same(oAccount, oRecipient.PPop3Account);
            Assert.Equal(new object[] { 2525, "smtp.example.com", 587 },
                         new object[] { oRead.POutgoing.P_intListenOnPort, oRead.POutgoing.P_strSendTo, oRead.POutgoing.P_intSendToPort });
            // The outgoing check box is verified in the raw ini text.
            Assert.Contains("Take care of outgoing mail=1", File.ReadAllText(IniFile));
        }

        [Fact]
        public void NextIsRefusedWithoutServerNameAndPagesFollowTheServerType()
        {
            var d = new WizardDriver();
            d.Steps.Add(w => d.Click("cmdNext"));
            // An empty server name is refused with a box, so the mail server page is recorded a
            // second time on the next tick.
            d.Steps.Add(w => { ChooseServer(d, SmtpServerType.imap, ""); d.Click("cmdNext"); });
            d.Steps.Add(w => { ChooseServer(d, SmtpServerType.imap, "mail.example.com"); d.Click("cmdNext"); });
            // The generic page for imap leads back to the mail server page, where choosing
            // Exchange2019 then leads to the Exchange page instead.
            d.Steps.Add(w => d.Click("cmdBack"));
            d.Steps.Add(w => { ChooseServer(d, SmtpServerType.Exchange2019, "mail.example.com"); d.Click("cmdNext"); });
            // Answer is set before the click because the box timer answers with whatever Answer
            // holds when it ticks; Yes confirms closing the wizard.
            d.Steps.Add(w => { d.Answer = DialogResult.Yes; d.Click("cmdCancel"); });
            d.Run(() => ShowWizard(Read()));

            Assert.Equal(new[] { Res("YMS_NeedServerName"), Res("WIZ_CloseWindow") }, d.Boxes);
            Assert.Equal(new[] { typeof(uctl01Welcome), typeof(uctl02MailServer), typeof(uctl02MailServer), typeof(uctl04MailServerGeneric),
                                 typeof(uctl02MailServer), typeof(uctl04MailSrvExchange20XX) }, d.PagesSeen);
            // Cancelling must not have saved the server host to the ini.
            Assert.DoesNotContain("Send incoming to", File.ReadAllText(IniFile));
        }

        [Fact]
        public void ChoosingAnotherLanguageRestartsTheWizardInIt()
        {
            CPmgConfig oCfg = Read();
            var d = new WizardDriver();
            d.Steps.Add(w =>
            {
                var cmb = d.Field<ComboBox>(d.Page, "cmbDisplayLanguage");
                cmb.SelectedItem = cmb.Items.Cast<uctlConfig.CTemplateSwitchLanguage>().First(l => l.PLangID == CConfig.LangID.German);
            });
            object oLangShown = null;
            d.Steps.Add(w =>
            {
                oLangShown = ((uctlConfig.CTemplateSwitchLanguage)d.Field<ComboBox>(d.Page, "cmbDisplayLanguage").SelectedItem).PLangID;
                d.Answer = DialogResult.Yes;
                d.Click("cmdCancel");
            });
            d.Run(() => ShowWizard(oCfg));

            Assert.Equal(2, d.Hosts.Count);
            Assert.Equal(CConfig.LangID.German, oLangShown);
            Assert.Equal(CConfig.LangID.German, oCfg.POptions.P_UI_Language);
            // The language change sets the thread's UI culture, which Dispose restores.
            Assert.Equal("de", Thread.CurrentThread.CurrentUICulture.Name);
        }

        [Fact]
        public void UnsetLanguageShowsAsEnglishOnTheWelcomePage()
        {
            File.WriteAllText(IniFile, "[Options]\r\n");
            CPmgConfig oCfg = Read();
            var d = new WizardDriver();
            object oLangShown = null;
            d.Steps.Add(w =>
            {
                // The null-conditional makes an empty selection yield null, so the assertion
                // reports it instead of throwing.
                oLangShown = ((uctlConfig.CTemplateSwitchLanguage)d.Field<ComboBox>(d.Page, "cmbDisplayLanguage").SelectedItem)?.PLangID;
                d.Answer = DialogResult.Yes;
                d.Click("cmdCancel");
            });
            d.Run(() => ShowWizard(oCfg));

            Assert.Single(d.Hosts);
            Assert.Equal(CConfig.LangID.English, oLangShown);
        }

        private static string Res(string strName)
        {
            // GetString uses the thread's current UI culture, so the expected box texts match the
            // language the wizard shows.
            return new System.Resources.ResourceManager("ConfigProg.Properties.Resources", typeof(WizardHost).Assembly).GetString(strName);
        }
    }

    /// <summary>
    /// Runs one step on each wizard host shown, from a timer of the wizard's own thread, and answers
    /// the message boxes shown meanwhile (keeping their texts).
    /// </summary>
    internal sealed class WizardDriver
    {
        /// <summary>
        /// Consumed from the front, one per tick; leftover steps fail Run.
        /// </summary>
        public readonly List<Action<WizardHost>> Steps = new List<Action<WizardHost>>();
        /// <summary>
        /// The page type is recorded on every tick that runs a step, including repeats when a page
        /// refuses Next.
        /// </summary>
        public readonly List<Type> PagesSeen = new List<Type>();
        public readonly List<string> Boxes = new List<string>();
        /// <summary>
        /// Each distinct host that ran a step, in order.
        /// </summary>
        public readonly List<WizardHost> Hosts = new List<WizardHost>();
        public DialogResult Answer = DialogResult.OK;
        /// <summary>
        /// Content of the host's current page when the tick fired, for steps to reach its fields.
        /// </summary>
        public Control Page;
        private WizardHost mHost;
        /// <summary>
        /// True while a step runs, so no further step starts on the same host meanwhile.
        /// </summary>
        private bool mfBusy;

        public T Field<T>(object o, string strName)
        {
            // Looks the field up on the object's runtime type, public or not; an unknown name
            // makes GetField return null, and the call then throws.
            return (T)o.GetType().GetField(strName, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(o);
        }

        public void Click(string strButton)
        {
            Field<Button>(mHost, strButton).PerformClick();
        }

        /// <summary>Runs the wizard (which returns when its last host has closed) under the timer.</summary>
        public void Run(Action actWizard)
        {
            // After sixty seconds the host is aborted, so a stuck wizard cannot block the test
            // run.
            DateTime datEnd = DateTime.Now.AddSeconds(60);
            // a timer does not tick again while its own Tick runs: the boxes that a step shows get another
            using (var timerBoxes = new System.Windows.Forms.Timer { Interval = 50 })
            using (var timer = new System.Windows.Forms.Timer { Interval = 50 })
            {
                timerBoxes.Tick += (s, e) =>
                {
                    // Copied with ToList first, because answering a box closes it and changes
                    // OpenForms while it is being walked.
                    foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                    {
                        Boxes.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f));
                        // Setting DialogResult ends the box's modal loop with that answer.
                        f.DialogResult = Answer;
                    }
                };
                timer.Tick += (s, e) =>
                {
                    WizardHost host = Application.OpenForms.OfType<WizardHost>().FirstOrDefault(h => h.Visible);
                    // a host that closes itself (language change) is left alone
                    if (mfBusy || host == null || Field<System.Windows.Forms.Timer>(host, "timerClose").Enabled)
                        return;
                    // With no steps left, or past the deadline, the host is closed with Abort,
                    // which lets the wizard return.
                    if (DateTime.Now > datEnd || Steps.Count == 0)
                    {
                        host.DialogResult = DialogResult.Abort;
                        host.Close();
                        return;
                    }
                    if (!Hosts.Contains(host))
                        Hosts.Add(host);
                    mHost = host;
                    Page = Field<IWizardPage>(host, "moCurrentPage").Content;
                    PagesSeen.Add(Page.GetType());
                    // The step is removed before it runs, so each step runs at most once even if
                    // it throws.
                    Action<WizardHost> act = Steps[0];
                    Steps.RemoveAt(0);
                    mfBusy = true;
                    try { act(host); } finally { mfBusy = false; }
                };
                timerBoxes.Start();
                timer.Start();
                // Blocks in the wizard's modal loops on this thread; both timers tick only during
                // this call and are disposed after it.
                actWizard();
            }
            // A wizard that returned before every queued step ran fails here.
            Assert.Empty(Steps);
        }
    }
}
