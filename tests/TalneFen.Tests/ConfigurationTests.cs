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
            return string.Join("; ", o.GetType().GetProperties()
                .Where(p => p.CanRead && p.GetIndexParameters().Length == 0
                    && (p.PropertyType.IsPrimitive || p.PropertyType.IsEnum || p.PropertyType == typeof(string) || p.PropertyType == typeof(bool?)))
                .OrderBy(p => p.Name).Select(p => p.Name + "=" + p.GetValue(o)));
        }

        [Fact]
        public void AccountsRecipientsRuleAndRelay_SavedAndReadBack_AreEqual()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                CConfig oConfig = folder.NewConfig();
                string strErr = string.Empty;
                CPop3Accounts oAccounts = new CPop3Accounts(oConfig);
                Assert.Equal(CConfig.FILEACCESSRESULT.Success, oAccounts.MFromFile(true, ref strErr));
                CRecipients oRecipients = new CRecipients(oConfig, oAccounts);
                Assert.Equal(CConfig.FILEACCESSRESULT.Success, oRecipients.MFromFile(true, ref strErr));
                Assert.True(oAccounts.PListEmpty && oRecipients.PListEmpty);

                CPop3Account oSales = new CPop3Account { PPop3Server = "pop.isp.test", PintPop3Port = 995, PPop3UserName = "sales", PPop3Password = "s3cret",
                    PSslOption = C_SmtpClient.SSLOption.SSLImplicit, PstrComment = "Sales box", PintDaysBeforeDeleteMsg = 3, PVcheck = true, PfTooBigSendBounceMsg = true };
                CPop3Account oInfo = new CPop3Account { PPop3Server = "pop.isp.test", PPop3UserName = "info", PPop3Password = "pw", PfDisable = true, PSubFolder = "in" };
                oAccounts.PList.AddRange(new[] { oSales, oInfo });
                oRecipients.PList.Add(new CRecipient(oConfig) { PSmtpAddress = "alice@corp.local", PPop3Account = oSales, PRoutingInfo = "alice;alice@isp.test", PDontDelete = true });
                oRecipients.PList.Add(new CRecipient(oConfig) { PSmtpAddress = "bob@corp.local", PPop3Account = oInfo, PRoutingInfo = "*", PSendLogMessage = true });
                oRecipients.PList.Add(new CRecipient(oConfig) { PSmtpAddress = "carol@corp.local", PPop3Account = oSales, PRoutingInfo = "carol", PMaxMessageSize = -1, PSendUnroutable = true });

                CRules oRules = new CRules(oConfig, true, oAccounts, oRecipients);
                oRules.M_FromXML(ref strErr, false);
                oRules.PList.Add(new CRule { PstrDisplayname = "No programs", PWhere = CRule.Where.AttachmentName, PstrKeywords = ".exe;.scr",
                    PPop3Account = oSales, PDest1 = oRecipients.PList[2], PWhatToSendDest1 = CRule.WhatToSend.Notify, PfDontDownload = true, PstrBounceMsg = "Refused." });
                COutgoing oOutgoing = folder.NewOutgoing(oConfig, oRecipients);
                oOutgoing.P_SmtpRelays.PList.Add(new CSmtpRelay { P_Domain = "corp.test", P_Server = "smtp.isp.test", P_Port = 587,
                    P_enumSslOption = C_SmtpClient.SSLOption.SSLExplicit, P_DoLogin = CSmtpRelay.DoLogin.True, P_Login = "relayuser", P_Pwd = "relaypw" });

                Assert.True(oAccounts.M_Pop3AccountsToFile(oRecipients), oAccounts.PSaveCSVErrMsg);
                Assert.True(oRecipients.MToFile(), oRecipients.PSaveCSVErrMsg);
                Assert.True(oRules.MToXml(), oRules.PSaveErrMsg);
                Assert.True(oOutgoing.M_ToFile(), oOutgoing.PSaveErrMsg);

                CConfig oConfig2 = folder.NewConfig();
                CPop3Accounts oAccounts2 = new CPop3Accounts(oConfig2);
                Assert.Equal(CConfig.FILEACCESSRESULT.OK, oAccounts2.MFromFile(true, ref strErr));
                CRecipients oRecipients2 = new CRecipients(oConfig2, oAccounts2);
                Assert.Equal(CConfig.FILEACCESSRESULT.OK, oRecipients2.MFromFile(true, ref strErr));
                CRules oRules2 = new CRules(oConfig2, true, oAccounts2, oRecipients2);
                oRules2.M_FromXML(ref strErr, false);
                Assert.Equal(string.Empty, strErr);
                COutgoing oOutgoing2 = folder.NewOutgoing(oConfig2, oRecipients2);

                Assert.Equal(oAccounts.PList.Select(Plain), oAccounts2.PList.Select(Plain));
                Assert.Equal(oRecipients.PList.Select(Plain), oRecipients2.PList.Select(Plain));
                Assert.Same(oAccounts2.PList[0], oRecipients2.PList[2].PPop3Account);
                Assert.Equal(oRules.PList.Select(Plain), oRules2.PList.Select(Plain));
                Assert.Same(oAccounts2.PList[0], oRules2.PList[0].PPop3Account);
                Assert.Same(oRecipients2.PList[2], oRules2.PList[0].PDest1);
                Assert.Equal(oOutgoing.P_SmtpRelays.PList.Select(Plain), oOutgoing2.P_SmtpRelays.PList.Select(Plain));
                Assert.Equal("smtp.isp.test", oOutgoing2.P_SmtpRelays.M_GetRelay("<someone@Corp.test>").P_Server);
            }
        }

        [Fact]
        public void RecipientLineWithMissingField_IsSkippedAndReported()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                File.WriteAllText(Path.Combine(folder.PFolder, CRecipients.CSVFILE_Recipients),
                    "alice@corp.local\t\t*\r\nbob@corp.local\tinfo@pop.isp.test\r\ncarol@corp.local\t\tcarol\t1\r\n");
                CConfig oConfig = folder.NewConfig();
                CRecipients oRecipients = new CRecipients(oConfig, new CPop3Accounts(oConfig));
                string strErr = string.Empty;

                Assert.Equal(CConfig.FILEACCESSRESULT.OK, oRecipients.MFromFile(true, ref strErr));

                Assert.Equal("Line 2 has too few fields and is skipped: bob@corp.local | info@pop.isp.test" + Environment.NewLine, strErr);
                Assert.Equal(new[] { "alice@corp.local", "carol@corp.local" }, oRecipients.PList.Select(r => r.PSmtpAddress));
                Assert.True(oConfig.PfNotAllRecipients);
            }
        }
    }
}
