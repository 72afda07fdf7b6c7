/*
 * Runs the routing calculation on one message for a single account with three recipients and
 * checks which mailboxes it picks. The test sets up accounts and recipients in memory, writes a
 * raw message to disk, loads it into the POP3 account object, and calls CalcExchDestination with
 * its many ref outputs. The message addresses alice in To, bob and an unknown address in Cc, and
 * does not address carol.
 */
using System.Collections.Generic;
using System.IO;
using RenroLin;
using TalneFen;
using Xunit;

namespace TalneFen.Tests
{
    public class RoutingTests
    {
        [Fact]
        public void MessageForTwoRecipients_IsRoutedToTheirMailboxes_AndUnknownAddressIsReported()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                CConfig oConfig = folder.NewConfig();
                CPop3Accounts oAccounts = new CPop3Accounts(oConfig);
                CPop3Account oAccount = new CPop3Account { PPop3Server = "pop.isp.test", PPop3UserName = "catchall" };
                oAccounts.PList.Add(oAccount);
                CRecipients oRecipients = new CRecipients(oConfig, oAccounts);
                oRecipients.PList.Add(new CRecipient(oConfig) { PSmtpAddress = "alice@corp.local", PPop3Account = oAccount, PRoutingInfo = "alice@corp.test" });
                oRecipients.PList.Add(new CRecipient(oConfig) { PSmtpAddress = "bob@corp.local", PPop3Account = oAccount, PRoutingInfo = "bob" });
                oRecipients.PList.Add(new CRecipient(oConfig) { PSmtpAddress = "carol@corp.local", PPop3Account = oAccount, PRoutingInfo = "carol@corp.test" });
                // Called after all three recipients are in the list, which it is passed so it can
                // build the account's routing data from them.
                oAccount.M_MakeRoutingAtomList(oRecipients);

                string strMsgFile = Path.Combine(folder.PFolder, "msg.eml");
                // The header lines use CRLF and a blank line ends the header. The test needs no
                // body content beyond one line.
                File.WriteAllText(strMsgFile, "From: Sender <sender@else.test>\r\nTo: Alice <alice@corp.test>\r\nCc: bob@corp.test, nobody@corp.test\r\n"
                    + "Subject: Offer\r\nMessage-ID: <1@else.test>\r\n\r\nHello\r\n");
                C_Pop3AccountRebex oPop3 = new C_Pop3AccountRebex();
                // Loads the saved message file into the account object. The routing call and the
                // bounce lookup then read its headers from there.
                oPop3.M_IncReadMsg(false, strMsgFile);

                string strToHdr = null, strStrat = null, strDesc = null;
                List<string> lstUnknown = null, lstLeft = null, lstRouteTo = null;
                int intAllowance = 0, intCount = 0;
                bool fDontDelete = false, fTooMany = false, fNonRouted = false;
                // The ref variables all start as null, 0 or false, so each value asserted below
                // was set by the call itself.
                CRoutingLogic.CalcExchDestination(1, new COptions(oConfig), oRecipients, oAccount, oAccounts, oPop3, false, "Offer", 100,
                    ref strToHdr, ref strStrat, ref lstUnknown, ref lstLeft, ref intAllowance, ref fDontDelete, ref lstRouteTo,
                    "<1@else.test>", ref strDesc, ref fTooMany, ref intCount, ref fNonRouted, null, null);

                Assert.Equal(new[] { "alice@corp.local", "bob@corp.local" }, lstRouteTo);
                // An address in the message that no recipient's routing entry matches is expected
                // to be reported as unknown rather than silently dropped.
                Assert.Equal(new[] { "nobody@corp.test" }, lstUnknown);
                Assert.Null(lstLeft);
                Assert.Equal(1, intAllowance);
                Assert.False(fNonRouted);
                // The bounce destination is expected to be the bare address taken from the From
                // header, without the display name or angle brackets.
                Assert.Equal("sender@else.test", CRoutingLogic.BounceMsgGetDestination(oPop3, false));
            }
        }
    }
}
