Imports System.IO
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

    ''' <summary>
    ''' xUnit creates a new test class instance for each test, so each test gets its own client and
    ''' Done.
    ''' </summary>
    Private ReadOnly moSmtp As New RenroLin.C_SmtpClient()
    Private ReadOnly moDone As New Done

    Public Sub New()
        ' Connect, send and disconnect all signal one Done. The middle argument of EConnectDone is
        ' not used.
        AddHandler moSmtp.EConnectDone, Sub(f, m, s) moDone.Raise(f, s)
        AddHandler moSmtp.ESendMsgDone, Sub(f, s) moDone.Raise(f, s)
        AddHandler moSmtp.EDisconnectDone, Sub(f, s) moDone.Raise(f, s)
    End Sub

    ''' <summary>
    ''' Connect does not check the result, because a test can expect the connect to fail. Callers
    ''' read moDone.fOK themselves.
    ''' </summary>
    Private Sub Connect(ByVal oServer As LineServer, ByVal intTimeoutSecs As Integer)
        Dim strErr As String = String.Empty
        Assert.True(moSmtp.M_Connect("gateway.example.org", oServer.Host, oServer.Port, RenroLin.C_SmtpClient.SSLOption.NoSSL,
                                     String.Empty, String.Empty, RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None, intTimeoutSecs, strErr), strErr)
        moDone.WaitFor("connect")
    End Sub

    ''' <summary>Sends MSG from a queue file to the envelope and waits for the result.</summary>
    Private Sub Send(ByVal strEnvelopeFrom As String, ByVal arrTo As String())
        ' The message is sent from a real queue file, which Finally removes even when an assertion
        ' fails.
        Dim strFile As String = Path.GetTempFileName()
        Try
            File.WriteAllText(strFile, MSG)
            Dim shDsn As Short = 0
            Dim strErr As String = String.Empty
            Assert.True(moSmtp.M_Send(strFile, strEnvelopeFrom, arrTo, 30, shDsn, strErr), strErr)
            moDone.WaitFor("send")
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub SendsOneMessageToTwoRecipients()
        Using oServer As New SmtpTestServer()
            Connect(oServer, 10)
            Assert.True(moDone.fOK, moDone.strMsg)
            Send("<sender@example.org> RET=HDRS", {"<a@example.org>", "<b@example.org> NOTIFY=FAILURE"})
            Assert.True(moDone.fOK, moDone.strMsg)
            Assert.True(moSmtp.PHasValidRecips)
            Assert.False(moSmtp.PHasInvalidRecips)
            ' The accepted recipients are listed as bare addresses joined by ", ".
            Assert.Equal("a@example.org, b@example.org", moSmtp.PstrValidRecipients)

            Dim strErr As String = String.Empty
            Assert.True(moSmtp.M_Disconnect(strErr), strErr)
            moDone.WaitFor("disconnect")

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
            Connect(oServer, 10)
            Send("<sender@example.org>", {"<a@example.org>", "<b@example.org>"})
            Assert.True(moDone.fOK, moDone.strMsg)
            Assert.True(moSmtp.PHasInvalidRecips)
            ' There is one entry per recipient, in envelope order: the server's reply for a
            ' refused one and an empty string for an accepted one.
            Assert.Equal({"550 5.1.1 <a@example.org>: recipient refused", String.Empty}, moSmtp.ParrRctpToResults)
            Assert.Equal("b@example.org", moSmtp.PstrValidRecipients)

            'all refused: nothing is sent, and each recipient keeps the server's answer
            Send("<sender@example.org>", {"<a@example.org>"})
            ' When every recipient is refused, the send reports failure and no data is sent. The
            ' server still holds only the message from the first send, addressed to the accepted
            ' recipient.
            Assert.False(moDone.fOK)
            Assert.Equal({"550 5.1.1 <a@example.org>: recipient refused"}, moSmtp.ParrRctpToResults)
            Assert.Equal({"b@example.org"}, Assert.Single(oServer.Received).RcptTo.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ServerThatDoesNotAnswerFailsTheConnect()
        ' The silent server never sends a greeting, so the 2-second timeout ends the connect, and
        ' the error text names the connect step.
        Using oServer As New SilentServer()
            Connect(oServer, 2)
            Assert.False(moDone.fOK)
            Assert.Contains("(Connect, Rbx)", moDone.strMsg)
        End Using
    End Sub
End Class
