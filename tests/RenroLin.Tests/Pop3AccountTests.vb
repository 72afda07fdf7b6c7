Imports TestServers
Imports Xunit

''' <summary>
''' The POP3 download as the service's download task drives it: connect, fetch each message, delete it,
''' disconnect (QUIT commits the deletions).
''' </summary>
Public Class Pop3AccountTests

    ''' <summary>
    ''' Builds a minimal message with a header block, a blank line and the body ending in CrLf. The
    ''' Message-ID's local part is the subject with its spaces removed, so "First message" gives
    ''' "Firstmessage".
    ''' </summary>
    Private Shared Function RawMessage(ByVal strSubject As String, ByVal strBody As String) As String
        Return "From: Sender <sender@example.org>" & vbCrLf &
               "To: user@example.org" & vbCrLf &
               "Subject: " & strSubject & vbCrLf &
               "Message-ID: <" & strSubject.Replace(" ", "") & "@example.org>" & vbCrLf &
               "Date: Mon, 14 Dec 2026 10:00:00 +0000" & vbCrLf & vbCrLf &
               strBody & vbCrLf
    End Function

    <Fact>
    Public Sub DownloadsTwoMessagesAndDeletesThem()
        Using oServer As New Pop3TestServer("user@example.org", "secret")
            oServer.AddMessage(RawMessage("First message", "Body one"))
            ' The body line starting with a dot checks that the dot-stuffing of the POP3 transfer
            ' is undone on download.
            oServer.AddMessage(RawMessage("Second message", "Body two" & vbCrLf & ".line starting with a dot"))
            Dim oPop3 As New RenroLin.C_Pop3AccountRebex()
            Dim oDone As New Done
            ' Every completion event signals the same Done object, and the calls are asynchronous.
            ' Each step must therefore wait for its event before the next call reads fOK or starts
            ' a new operation.
            AddHandler oPop3.EPop3ConnectDone, Sub(f, s) oDone.Raise(f, s)
            AddHandler oPop3.EGetMsgDone, Sub(f, s, t) oDone.Raise(f, s)
            AddHandler oPop3.EDeleteMsgDone, Sub(f, s, t) oDone.Raise(f, s)
            AddHandler oPop3.EPop3DisconnectDone, Sub(f, s) oDone.Raise(f, s)
            oPop3.PPop3TimeoutSecs = 10

            Dim strErr As String = String.Empty
            ' M_Pop3Connect returning True only means the call was started; the login result
            ' arrives through EPop3ConnectDone. The third argument is 0 here, and the login-delay
            ' test shows that this value is weighed against the server's LOGIN-DELAY.
            Assert.True(oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 0, "user@example.org", "secret", RenroLin.C_SmtpClient.SSLOption.None, strErr), strErr)
            oDone.WaitFor("connect")
            Assert.True(oDone.fOK, oDone.strMsg)
            ' The message count is known only after the connect event, which is why it is read
            ' after the wait.
            Assert.Equal(2, oPop3.PPop3MsgCount)
            Assert.True(oPop3.PSupportsUIDL)

            Dim astrSubjects As New List(Of String)
            For i As Integer = 1 To oPop3.PPop3MsgCount
                ' Message numbers run from 1 to PPop3MsgCount. The two text arguments end up in
                ' the Received header that the download adds.
                Assert.True(oPop3.M_GetMsg(i, String.Empty, "1.0 TEST", "Tue, 15 Dec 2026 12:00:00 +0000", strErr), strErr)
                oDone.WaitFor("get message " & i)
                Assert.True(oDone.fOK, oDone.strMsg)
                astrSubjects.Add(oPop3.PIncSubject(False))
                ' The download inserts its own Received header naming the POP3 protocol.
                Assert.Contains("with POP3 protocol", oPop3.PIncMsgHeaderValue(False, "Received"))
                ' Index 0 with the Address field gives the bare address, without the display name
                ' and angle brackets of the From header.
                Assert.Equal("sender@example.org", oPop3.PIncFrom(False, 0, RenroLin.C_Pop3AccountRebex.MailAddressField.Address))

                Assert.True(oPop3.M_DeleteMsg(i, strErr), strErr)
                oDone.WaitFor("delete " & i)
                Assert.True(oDone.fOK, oDone.strMsg)
            Next
            Assert.Equal({"First message", "Second message"}, astrSubjects.ToArray())
            ' DELE only marks messages, so both are still in the mailbox until QUIT.
            Assert.Equal(2, oServer.Mailbox.Count)    'deletions only count once committed

            Assert.True(oPop3.M_Pop3Disconnect(strErr), strErr)
            oDone.WaitFor("disconnect")
            Assert.True(oDone.fOK, oDone.strMsg)
            ' The disconnect sends QUIT, which commits the two deletions and empties the mailbox.
            Assert.Empty(oServer.Mailbox)
        End Using
    End Sub

    <Fact>
    Public Sub DeliversDownloadedMessageToInternalServer()
        ' The server is built with Nothing as password, and the connect below with "any" relies on
        ' it accepting any password.
        Using oServer As New Pop3TestServer("user@example.org", Nothing), oSmtpServer As New SmtpTestServer()
            oServer.AddMessage(RawMessage("Routed message", "Body to deliver"))
            Dim oPop3 As New RenroLin.C_Pop3AccountRebex()
            Dim oDone As New Done
            ' Collects the per-message result of ESendMsgDone, so the test can check that each
            ' message of the batch succeeded.
            Dim listSent As New List(Of Boolean)
            AddHandler oPop3.EPop3ConnectDone, Sub(f, s) oDone.Raise(f, s)
            AddHandler oPop3.EGetMsgDone, Sub(f, s, t) oDone.Raise(f, s)
            AddHandler oPop3.ESendMsgDone, Sub(f, i, s) listSent.Add(f)
            ' The batch counts as good only when it succeeded and exactly one message was sent.
            AddHandler oPop3.ESendMsgsDone, Sub(f, n, s) oDone.Raise(f AndAlso n = 1, s)

            Dim strErr As String = String.Empty
            oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 0, "user@example.org", "any", RenroLin.C_SmtpClient.SSLOption.None, strErr)
            oDone.WaitFor("connect")
            Dim strSaved As String = IO.Path.GetTempFileName()
            ' With a file path given, the downloaded message is saved there, including the added
            ' Received header.
            Assert.True(oPop3.M_GetMsg(1, strSaved, "1.0 TEST", "Tue, 15 Dec 2026 12:00:00 +0000", strErr), strErr)
            oDone.WaitFor("get message")
            Dim strSavedText As String = IO.File.ReadAllText(strSaved)
            IO.File.Delete(strSaved)
            ' The Received header comes first and names the peer address and the account.
            Assert.StartsWith("Received: from 127.0.0.1/user@example.org by ", strSavedText)
            ' The Received header ends with the zone of the date passed to M_GetMsg, and the
            ' original From header follows it directly.
            Assert.Contains("+0000" & vbCrLf & "From: Sender <sender@example.org>" & vbCrLf, strSavedText)

            ' Clears any earlier outgoing messages, so the batch contains only the one built here.
            oPop3.M_MsgClear()
            Dim iMsg As Integer = oPop3.M_MsgAdd("<sender@example.org>", "a@internal.example,b@internal.example")
            oPop3.M_MsgAddOrigMsg(iMsg, False)
            oPop3.M_MsgAddHeader(iMsg, "X-Pmg-Routed-To", "a@internal.example, b@internal.example", False)
            ' Plain connection, no login and a 10-second timeout. The result again arrives through
            ' the events.
            Assert.True(oPop3.M_SendMsgColl(oSmtpServer.Host, oSmtpServer.Port, RenroLin.C_SmtpClient.SSLOption.NoSSL, String.Empty, String.Empty,
                                            RenroLin.C_SmtpClient.LannetraSmtpAuthentication.None, 10, strErr), strErr)
            oDone.WaitFor("send")
            Assert.True(oDone.fOK, oDone.strMsg)
            Assert.Equal({True}, listSent.ToArray())

            Dim oReceived As ReceivedMessage = Assert.Single(oSmtpServer.Received)
            Assert.Equal("sender@example.org", oReceived.MailFrom)
            Assert.Equal({"a@internal.example", "b@internal.example"}, oReceived.RcptTo.ToArray())
            Assert.StartsWith("Received: from 127.0.0.1/user@example.org by ", oReceived.Data)
            Assert.Contains("X-Pmg-Routed-To: a@internal.example, b@internal.example" & vbCrLf, oReceived.Data)
            ' The body reaches the internal server unchanged after the added headers.
            Assert.EndsWith(vbCrLf & vbCrLf & "Body to deliver" & vbCrLf, oReceived.Data)
        End Using
    End Sub

    <Fact>
    Public Sub LoginDelayOfTheServerIsRespected()
        Using oServer As New Pop3TestServer("user@example.org", "secret")
            ' The server advertises a login delay of 900 seconds.
            oServer.Capabilities.Add("LOGIN-DELAY 900")
            Dim oPop3 As New RenroLin.C_Pop3AccountRebex()
            Dim oDone As New Done
            AddHandler oPop3.EPop3ConnectDone, Sub(f, s) oDone.Raise(f, s)

            Dim strErr As String = String.Empty
            ' 60 is below the 900 of LOGIN-DELAY, so the connect event reports failure with a text
            ' starting with "LOGIN-DELAY:".
            oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 60, "user@example.org", "secret", RenroLin.C_SmtpClient.SSLOption.None, strErr)
            oDone.WaitFor("connect after 60 s")
            Assert.False(oDone.fOK)
            Assert.StartsWith("LOGIN-DELAY:", oDone.strMsg)

            ' 1000 is at least 900, so the same account now logs in.
            oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 1000, "user@example.org", "secret", RenroLin.C_SmtpClient.SSLOption.None, strErr)
            oDone.WaitFor("connect after 1000 s")
            Assert.True(oDone.fOK, oDone.strMsg)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Using oServer As New Pop3TestServer("user@example.org", "secret")
            oServer.AddMessage(RawMessage("Kept", "Body"))
            Dim oPop3 As New RenroLin.C_Pop3AccountRebex()
            Dim oDone As New Done
            AddHandler oPop3.EPop3ConnectDone, Sub(f, s) oDone.Raise(f, s)

            Dim strErr As String = String.Empty
            ' Even with a wrong password the call itself starts fine. The refusal comes only
            ' through the event, with no messages counted and the mailbox untouched.
            Assert.True(oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 0, "user@example.org", "wrong", RenroLin.C_SmtpClient.SSLOption.None, strErr), strErr)
            oDone.WaitFor("connect")
            Assert.False(oDone.fOK)
            Assert.Contains("invalid user or password", oDone.strMsg)
            Assert.Equal(0, oPop3.PPop3MsgCount)
            Assert.Equal(1, oServer.Mailbox.Count)
        End Using
    End Sub
End Class
