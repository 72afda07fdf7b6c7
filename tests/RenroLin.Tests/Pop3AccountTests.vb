Imports System.Threading
Imports TestServers
Imports Xunit

''' <summary>
''' The POP3 download as the service's download task drives it: connect, fetch each message, delete it,
''' disconnect (QUIT commits the deletions).
''' </summary>
Public Class Pop3AccountTests

    Private Shared Function RawMessage(ByVal strSubject As String, ByVal strBody As String) As String
        Return "From: Sender <sender@example.org>" & vbCrLf &
               "To: user@example.org" & vbCrLf &
               "Subject: " & strSubject & vbCrLf &
               "Message-ID: <" & strSubject.Replace(" ", "") & "@example.org>" & vbCrLf &
               "Date: Mon, 14 Dec 2026 10:00:00 +0000" & vbCrLf & vbCrLf &
               strBody & vbCrLf
    End Function

    ''' <summary>Waits for the next Done event of a call and gives its result.</summary>
    Private Class Done
        Private ReadOnly moSignal As New AutoResetEvent(False)
        Public fOK As Boolean
        Public strMsg As String

        Public Sub Raise(ByVal fResult As Boolean, ByVal strText As String)
            fOK = fResult
            strMsg = strText
            moSignal.Set()
        End Sub

        Public Sub WaitFor(ByVal strWhat As String)
            Assert.True(moSignal.WaitOne(20000), "no event after " & strWhat)
        End Sub
    End Class

    <Fact>
    Public Sub DownloadsTwoMessagesAndDeletesThem()
        Using oServer As New Pop3TestServer("user@example.org", "secret")
            oServer.AddMessage(RawMessage("First message", "Body one"))
            oServer.AddMessage(RawMessage("Second message", "Body two" & vbCrLf & ".line starting with a dot"))
            Dim oPop3 As New RenroLin.C_Pop3AccountRebex()
            Dim oDone As New Done
            AddHandler oPop3.EPop3ConnectDone, Sub(f, s) oDone.Raise(f, s)
            AddHandler oPop3.EGetMsgDone, Sub(f, s, t) oDone.Raise(f, s)
            AddHandler oPop3.EDeleteMsgDone, Sub(f, s, t) oDone.Raise(f, s)
            AddHandler oPop3.EPop3DisconnectDone, Sub(f, s) oDone.Raise(f, s)
            oPop3.PPop3TimeoutSecs = 10

            Dim strErr As String = String.Empty
            Assert.True(oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 0, "user@example.org", "secret", RenroLin.C_SmtpClient.SSLOption.None, strErr), strErr)
            oDone.WaitFor("connect")
            Assert.True(oDone.fOK, oDone.strMsg)
            Assert.Equal(2, oPop3.PPop3MsgCount)
            Assert.True(oPop3.PSupportsUIDL)

            Dim astrSubjects As New List(Of String)
            For i As Integer = 1 To oPop3.PPop3MsgCount
                Assert.True(oPop3.M_GetMsg(i, String.Empty, "1.0 TEST", "Tue, 15 Dec 2026 12:00:00 +0000", strErr), strErr)
                oDone.WaitFor("get message " & i)
                Assert.True(oDone.fOK, oDone.strMsg)
                astrSubjects.Add(oPop3.PIncSubject(False))
                Assert.Contains("with POP3 protocol", oPop3.PIncMsgHeaderValue(False, "Received"))
                Assert.Equal("sender@example.org", oPop3.PIncFrom(False, 0, RenroLin.C_Pop3AccountRebex.MailAddressField.Address))

                Assert.True(oPop3.M_DeleteMsg(i, strErr), strErr)
                oDone.WaitFor("delete " & i)
                Assert.True(oDone.fOK, oDone.strMsg)
            Next
            Assert.Equal({"First message", "Second message"}, astrSubjects.ToArray())
            Assert.Equal(2, oServer.Mailbox.Count)    'deletions only count once committed

            Assert.True(oPop3.M_Pop3Disconnect(strErr), strErr)
            oDone.WaitFor("disconnect")
            Assert.True(oDone.fOK, oDone.strMsg)
            Assert.Empty(oServer.Mailbox)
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
            Assert.True(oPop3.M_Pop3Connect(oServer.Host, oServer.Port, 0, "user@example.org", "wrong", RenroLin.C_SmtpClient.SSLOption.None, strErr), strErr)
            oDone.WaitFor("connect")
            Assert.False(oDone.fOK)
            Assert.Contains("invalid user or password", oDone.strMsg)
            Assert.Equal(0, oPop3.PPop3MsgCount)
            Assert.Equal(1, oServer.Mailbox.Count)
        End Using
    End Sub
End Class
