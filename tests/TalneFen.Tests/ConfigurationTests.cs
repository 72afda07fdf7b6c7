/*
 * Checks that the configuration survives a round trip. Objects are filled in, saved with MSave
 * into a temporary folder, then loaded again through the same constructor the program uses. Plain
 * copies are compared as text. Cross-references between accounts, recipients and rules are
 * compared by identity. A second test writes a recipients CSV by hand and checks that a line with
 * too few fields is skipped and reported while the other lines still load.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RenroLin;
using TalneFen;
using Xunit;

namespace TalneFen.Tests
{
    public class ConfigurationTests
    {
        /// <summary>
        /// Public properties of plain types (text, numbers, flags, enums) with their values.
        /// </summary>
        static string Plain(object o)
        {
            // Builds a text such as "PintPop3Port=995; PPop3Server=pop.isp.test" from the
            // readable, non-indexed properties, sorted by name. bool? is listed explicitly because
            // a nullable type is neither primitive nor enum. Reference-typed properties like
            // PPop3Account are left out, so the tests check those separately with Assert.Same.
            return string.Join("; ", o.GetType().GetProperties()
                .Where(p => p.CanRead && p.GetIndexParameters().Length == 0
                    && (p.PropertyType.IsPrimitive || p.PropertyType.IsEnum || p.PropertyType == typeof(string) || p.PropertyType == typeof(bool?)))
                .OrderBy(p => p.Name).Select(p => p.Name + "=" + p.GetValue(o)));
        }

        static ConfigProg.CPmgConfig Load(ConfigFolder folder)
        {
            bool fSuccess;
            string strLogMsgIdSource;
            List<string> lstErr;
            // Every load goes through the full configuration constructor on the test's folder, so
            // a saved state is read back exactly as the program would read it.
            ConfigProg.CPmgConfig oPmgConfig = new ConfigProg.CPmgConfig(folder.PIniFile, folder.PFolder, false, out fSuccess, out strLogMsgIdSource, out lstErr);
            // When loading fails, the collected error lines become the assertion message, so the
            // test output shows why.
            Assert.True(fSuccess, lstErr == null ? null : string.Join("\n", lstErr));
            return oPmgConfig;
        }

        [Fact]
        public void AccountsRecipientsRuleAndRelay_SavedAndReadBack_AreEqual()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                // A new configuration folder loads with empty lists.
                ConfigProg.CPmgConfig oPmg = Load(folder);
                // Guards the later comparisons: the lists start empty, so everything compared
                // afterwards was added by this test.
                Assert.True(oPmg.PPop3Accounts.PListEmpty && oPmg.PRecipients.PListEmpty);

                CPop3Account oSales = new CPop3Account { PPop3Server = "pop.isp.test", PintPop3Port = 995, PPop3UserName = "sales", PPop3Password = "s3cret",
                    PSslOption = C_SmtpClient.SSLOption.SSLImplicit, PstrComment = "Sales box", PintDaysBeforeDeleteMsg = 3, PVcheck = true, PfTooBigSendBounceMsg = true };
                CPop3Account oInfo = new CPop3Account { PPop3Server = "pop.isp.test", PPop3UserName = "info", PPop3Password = "pw", PfDisable = true, PSubFolder = "in" };
                oPmg.PPop3Accounts.PList.AddRange(new[] { oSales, oInfo });
                List<CRecipient> lstRecips = oPmg.PRecipients.PList;
                lstRecips.Add(new CRecipient(oPmg.PConfig) { PSmtpAddress = "alice@corp.local", PPop3Account = oSales, PRoutingInfo = "alice;alice@isp.test", PDontDelete = true });
                lstRecips.Add(new CRecipient(oPmg.PConfig) { PSmtpAddress = "bob@corp.local", PPop3Account = oInfo, PRoutingInfo = "*", PSendLogMessage = true });
                lstRecips.Add(new CRecipient(oPmg.PConfig) { PSmtpAddress = "carol@corp.local", PPop3Account = oSales, PRoutingInfo = "carol", PMaxMessageSize = -1, PSendUnroutable = true });
                oPmg.PRules.PList.Add(new CRule { PstrDisplayname = "No programs", PWhere = CRule.Where.AttachmentName, PstrKeywords = ".exe;.scr",
                    PPop3Account = oSales, PDest1 = lstRecips[2], PWhatToSendDest1 = CRule.WhatToSend.Notify, PfDontDownload = true, PstrBounceMsg = "Refused." });
                oPmg.POutgoing.P_SmtpRelays.PList.Add(new CSmtpRelay { P_Domain = "corp.test", P_Server = "smtp.isp.test", P_Port = 587,
                    P_enumSslOption = C_SmtpClient.SSLOption.SSLExplicit, P_DoLogin = CSmtpRelay.DoLogin.True, P_Login = "relayuser", P_Pwd = "relaypw" });
                oPmg.PInternalMailServer.P_strSendIncomingTo = "127.0.0.1";
                oPmg.PInternalMailServer.P_ServerType = CInternalMailServer.SmtpServerType.Exchange2016;
                oPmg.PPop3Accounts.MSetLeaveUnroutableOnServerStatus(oPmg.PRecipients); // as done after each read
                string strErr;

                // Passing strErr as the assertion message makes a failed save show its error text.
                Assert.True(oPmg.MSave(out strErr), strErr);

                ConfigProg.CPmgConfig oPmg2 = Load(folder);
                // Lists are compared in order, so the reload must also keep the order in which
                // items were added.
                Assert.Equal(oPmg.PPop3Accounts.PList.Select(Plain), oPmg2.PPop3Accounts.PList.Select(Plain));
                Assert.Equal(oPmg.PRecipients.PList.Select(Plain), oPmg2.PRecipients.PList.Select(Plain));
                // Recipient 2 (carol) points to the sales account at index 0. Assert.Same requires
                // the reload to link it to the reloaded account object itself, not to an equal
                // copy.
                Assert.Same(oPmg2.PPop3Accounts.PList[0], oPmg2.PRecipients.PList[2].PPop3Account);
                Assert.Equal(oPmg.PRules.PList.Select(Plain), oPmg2.PRules.PList.Select(Plain));
                Assert.Same(oPmg2.PPop3Accounts.PList[0], oPmg2.PRules.PList[0].PPop3Account);
                Assert.Same(oPmg2.PRecipients.PList[2], oPmg2.PRules.PList[0].PDest1);
                Assert.Equal(oPmg.POutgoing.P_SmtpRelays.PList.Select(Plain), oPmg2.POutgoing.P_SmtpRelays.PList.Select(Plain));
                // The lookup is given an address in angle brackets and with a different case in
                // the domain ("Corp.test" against the saved "corp.test"), and the test expects it
                // to still find the relay.
                Assert.Equal("smtp.isp.test", oPmg2.POutgoing.P_SmtpRelays.M_GetRelay("<someone@Corp.test>").P_Server);
                Assert.Equal(Plain(oPmg.PInternalMailServer), Plain(oPmg2.PInternalMailServer));
                // Only bob was given PSendLogMessage = true, so he is the only address the test
                // expects in the session-log list.
                Assert.Equal(new[] { "bob@corp.local" }, oPmg2.PRecipients.MGetRecips4SessionLog());
            }
        }

        [Fact]
        public void RecipientLineWithMissingField_IsSkippedAndReported()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                // Tab-separated lines: alice has three fields, bob two, carol four. Only the
                // two-field line is expected to be rejected.
                File.WriteAllText(Path.Combine(folder.PFolder, CRecipients.CSVFILE_Recipients),
                    "alice@corp.local\t\t*\r\nbob@corp.local\tinfo@pop.isp.test\r\ncarol@corp.local\t\tcarol\t1\r\n");
                CConfig oConfig = folder.NewConfig();
                CRecipients oRecipients = new CRecipients(oConfig, new CPop3Accounts(oConfig));
                string strErr = string.Empty;

                // MFromFile is expected to report OK overall even though one line is bad. The
                // problem shows up only in strErr.
                Assert.Equal(CConfig.FILEACCESSRESULT.OK, oRecipients.MFromFile(true, ref strErr));

                // The message names the 1-based line number and joins that line's fields with " |
                // ".
                Assert.Equal("Line 2 has too few fields and is skipped: bob@corp.local | info@pop.isp.test" + Environment.NewLine, strErr);
                Assert.Equal(new[] { "alice@corp.local", "carol@corp.local" }, oRecipients.PList.Select(r => r.PSmtpAddress));
                // Skipping a line must also set this flag on the configuration, not just write the
                // message.
                Assert.True(oConfig.PfNotAllRecipients);
            }
        }
    }
}
