Imports System.IO
Imports System.Threading
Imports TestServers
Imports Xunit

''' <summary>
''' The SMTP delivery of a queued message as the service's dequeue task drives it (through CRebexSync):
''' connect, send the queue file to its envelope, disconnect.
''' </summary>
Public Class SmtpClientTests

    Private Const MSG As String =
        "From: Sender <sender@example.org>" & vbCrLf &
        "To: a@example.org, b@example.org" & vbCrLf &
        "Subject: Queued message" & vbCrLf &
        "Message-ID: <queued1@example.org>" & vbCrLf &
        "Date: Mon, 14 Dec 2026 10:00:00 +0000" & vbCrLf &
        "MIME-Version: 1.0" & vbCrLf &
        "Content-Type: text/plain; charset=us-ascii" & vbCrLf & vbCrLf &
        "Line one" & vbCrLf &
        ".line with a leading dot" & vbCrLf &
        "Last line" & vbCrLf

    <Fact>
    Public Sub SendsOneMessageToTwoRecipients()
        Using oServer As New SmtpTestServer()
            Dim oSmtp As New RenroLin.C_SmtpClient()
            Dim oSignal As New AutoResetEvent(False)
            Dim fOK As Boolean, strMsg As String = Nothing
            AddHandler oSmtp.EConnectDone, Sub(f, m, s)
                                               fOK = f : strMsg = s : oSignal.Set()
                                           End Sub
            AddHandler oSmtp.ESendMsgDone, Sub(f, s)
                                               fOK = f : strMsg = s : oSignal.Set()
                                           End Sub
            AddHandler oSmtp.EDisconnectDone, Sub(f, s)
                                                  fOK = f : strMsg = s : oSignal.Set()
                                              End Sub

            Dim strErr As String = String.Empty
            Assert.True(oSmtp.M_Connect("gateway.example.org", oServer.Host, oServer.Port, RenroLin.C_SmtpClient.SSLOption.NoSSL,
                                        String.Empty, String.Empty, RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None, 10, strErr), strErr)
            Assert.True(oSignal.WaitOne(20000), "no connect event")
            Assert.True(fOK, strMsg)

            Dim strFile As String = Path.GetTempFileName()
            Try
                File.WriteAllText(strFile, MSG)
                Dim arrTo As String() = {"<a@example.org>", "<b@example.org> NOTIFY=FAILURE"}
                Dim shDsn As Short = 0
                Assert.True(oSmtp.M_Send(strFile, "<sender@example.org> RET=HDRS", arrTo, 30, shDsn, strErr), strErr)
                Assert.True(oSignal.WaitOne(20000), "no send event")
                Assert.True(fOK, strMsg)
            Finally
                File.Delete(strFile)
            End Try
            Assert.True(oSmtp.PHasValidRecips)
            Assert.False(oSmtp.PHasInvalidRecips)
            Assert.Equal("a@example.org, b@example.org", oSmtp.PstrValidRecipients)

            Assert.True(oSmtp.M_Disconnect(strErr), strErr)
            Assert.True(oSignal.WaitOne(20000), "no disconnect event")

            Dim oReceived As ReceivedMessage = Assert.Single(oServer.Received)
            Assert.Equal("sender@example.org", oReceived.MailFrom)
            Assert.Equal({"a@example.org", "b@example.org"}, oReceived.RcptTo.ToArray())
            Assert.Equal(MSG, oReceived.Data)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedRecipientIsReportedAndTheOtherGetsTheMessage()
        Using oServer As New SmtpTestServer()
            oServer.RefusedRecipients.Add("a@example.org")
            Dim oSmtp As New RenroLin.C_SmtpClient()
            Dim oSignal As New AutoResetEvent(False)
            Dim fOK As Boolean, strMsg As String = Nothing
            AddHandler oSmtp.EConnectDone, Sub(f, m, s) oSignal.Set()
            AddHandler oSmtp.ESendMsgDone, Sub(f, s)
                                               fOK = f : strMsg = s : oSignal.Set()
                                           End Sub
            Dim strErr As String = String.Empty
            oSmtp.M_Connect("gateway.example.org", oServer.Host, oServer.Port, RenroLin.C_SmtpClient.SSLOption.NoSSL,
                            String.Empty, String.Empty, RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None, 10, strErr)
            Assert.True(oSignal.WaitOne(20000), "no connect event")

            Dim strFile As String = Path.GetTempFileName()
            Try
                File.WriteAllText(strFile, MSG)
                Dim shDsn As Short = 0
                Dim arrTo As String() = {"<a@example.org>", "<b@example.org>"}
                Assert.True(oSmtp.M_Send(strFile, "<sender@example.org>", arrTo, 30, shDsn, strErr), strErr)
                Assert.True(oSignal.WaitOne(20000), "no send event")
                Assert.True(fOK, strMsg)
                Assert.True(oSmtp.PHasInvalidRecips)
                Assert.Equal({"550 5.1.1 <a@example.org>: recipient refused", String.Empty}, oSmtp.ParrRctpToResults)
                Assert.Equal("b@example.org", oSmtp.PstrValidRecipients)

                'all refused: nothing is sent, and each recipient keeps the server's answer
                arrTo = {"<a@example.org>"}
                Assert.True(oSmtp.M_Send(strFile, "<sender@example.org>", arrTo, 30, shDsn, strErr), strErr)
                Assert.True(oSignal.WaitOne(20000), "no send event")
                Assert.False(fOK)
                Assert.Equal({"550 5.1.1 <a@example.org>: recipient refused"}, oSmtp.ParrRctpToResults)
            Finally
                File.Delete(strFile)
            End Try
            Assert.Equal({"b@example.org"}, Assert.Single(oServer.Received).RcptTo.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ServerThatDoesNotAnswerFailsTheConnect()
        Using oServer As New SilentServer()
            Dim oSmtp As New RenroLin.C_SmtpClient()
            Dim oSignal As New AutoResetEvent(False)
            Dim fOK As Boolean = True, strMsg As String = Nothing
            AddHandler oSmtp.EConnectDone, Sub(f, m, s)
                                               fOK = f : strMsg = s : oSignal.Set()
                                           End Sub

            Dim strErr As String = String.Empty
            Assert.True(oSmtp.M_Connect("gateway.example.org", oServer.Host, oServer.Port, RenroLin.C_SmtpClient.SSLOption.NoSSL,
                                        String.Empty, String.Empty, RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None, 2, strErr), strErr)
            Assert.True(oSignal.WaitOne(20000), "no connect event")
            Assert.False(fOK)
            Assert.Contains("(Connect, Rbx)", strMsg)
        End Using
    End Sub
End Class
