using System;
using System.Collections.Generic;
using System.Linq;
using TalneFen;
using Xunit;

namespace TalneFen.Tests
{
    public class OutQueueTests
    {
        [Fact]
        public void QueueIndexOfThreeMessages_WrittenAndReadBack()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                CConfig oConfig = folder.NewConfig();
                COutgoing oOutgoing = folder.NewOutgoing(oConfig, null);
                oOutgoing.MCheckDir();
                string strErr;
                COblavikSmtpMsgs oQueue = new COblavikSmtpMsgs(oOutgoing, new CMsgsToDeleteFreeze(oOutgoing), out strErr);
                DateTime datQueued = new DateTime(2026, 3, 5, 14, 7, 9);
                for (int i = 1; i <= 3; i++)
                {
                    COblavikSmtpMsg oMsg = new COblavikSmtpMsg(oOutgoing) { P_FileKey = "PmgABCDEFG" + i + ".tmp", P_MailFrom = "<user" + i + "@corp.local>",
                        P_MessageSubject = "Subject " + i, P_Size = 1000 * i, P_DateQueued = datQueued.AddMinutes(i), P_PriorityHeaderValue = i.ToString() };
                    oMsg.M_RcptToAdd("<a" + i + "@else.test>");
                    oMsg.M_RcptToAdd("<b" + i + "@else.test>");
                    oQueue.MAdd(oMsg);
                }
                oQueue.P_List[1].P_FreezeUntil = datQueued.AddDays(1);
                oQueue.P_List[2].P_SendNotificationSet("3,500000");
                oQueue.P_List[0].P_RcptToResultAdd("250 2.1.5 OK");
                oQueue.P_List[0].P_RcptToResultAdd("451 4.3.0 try again later");
                List<string> lstErr = new List<string>();
                int intCount = 0;

                Assert.True(oQueue.MToXml(oOutgoing.P_OutQFileXML, ref lstErr, ref intCount));
                Assert.Equal(3, intCount);

                COblavikSmtpMsgs oQueue2 = new COblavikSmtpMsgs(oOutgoing, new CMsgsToDeleteFreeze(oOutgoing), out strErr);
                Assert.Equal(string.Empty, strErr);
                Assert.Equal(oQueue.P_List.Select(m => m.P_FileKey + m.P_MailFrom + m.P_MessageSubject + m.P_Size + m.P_DateQueued + m.P_PriorityHeaderValue + m.P_RcptToToString),
                             oQueue2.P_List.Select(m => m.P_FileKey + m.P_MailFrom + m.P_MessageSubject + m.P_Size + m.P_DateQueued + m.P_PriorityHeaderValue + m.P_RcptToToString));
                Assert.Equal(datQueued.AddDays(1), oQueue2.FindItem("pmgabcdefg2.tmp").P_FreezeUntil);
                Assert.Equal(COblavikSmtpMsg.Notification.Error, oQueue2.P_List[2].P_SendNotification);
                Assert.Equal(500000, oQueue2.P_List[2].P_SendNotificationSizeLimit);
                Assert.Equal("451 4.3.0 try again later", oQueue2.P_List[0].MSmtpResults_GetFirstTempError(true));
                // The notifications take subject and sender from the message file itself.
                System.IO.File.WriteAllText(oQueue2.P_List[0].P_FileName, "From: =?utf-8?Q?J=C3=BCrg?= <jurg@corp.local>\r\nSubject: =?utf-8?Q?Gr=C3=BC=C3=9Fe?= aus Bern\r\n\r\nBody\r\n");
                Assert.Equal("Grüße aus Bern", oQueue2.P_List[0].P_CompleteSubject);
                Assert.Equal("jurg@corp.local", oQueue2.P_List[0].P_FromInMsg);
                Assert.Equal("Subject 2", oQueue2.P_List[1].P_CompleteSubject);
            }
        }

        [Fact]
        public void DeleteAndFreezeRequests_WrittenAndReadBack()
        {
            using (ConfigFolder folder = new ConfigFolder())
            {
                CConfig oConfig = folder.NewConfig();
                COutgoing oOutgoing = folder.NewOutgoing(oConfig, null);
                CMsgsToDeleteFreeze oRequests = new CMsgsToDeleteFreeze(oOutgoing);
                DateTime datUntil = new DateTime(2026, 12, 24, 18, 30, 0);
                oRequests.AddToList(new CMsgToDelete { P_FileKey = "PmgDELETE01.tmp", P_Admin = "admin" });
                oRequests.AddToList(new CMsgToFreeze("PmgFREEZE01.tmp", datUntil));
                string strErr;
                oRequests.M_ToXML(out strErr);
                Assert.Equal(string.Empty, strErr);

                CMsgsToDeleteFreeze oRequests2 = new CMsgsToDeleteFreeze(oOutgoing);

                Assert.Equal("PmgDELETE01.tmp/admin", string.Join(",", oRequests2.PMsgsToDelete.Select(d => d.P_FileKey + "/" + d.P_Admin)));
                Assert.Equal("PmgFREEZE01.tmp/" + datUntil, string.Join(",", oRequests2.PMsgsToFreeze.Select(f => f.P_FileKey + "/" + f.P_FreezeUntil)));
            }
        }
    }
}
