''' <summary>
''' State of one SMTP session: the envelope of the message(s) to send, the login, the server's last
''' response and the running result of a batch.
''' </summary>
Friend Class CSmtpParms
    Public PSender As String = String.Empty
    Public PRcptTo As String = String.Empty
    Public PSendReceivedMsg As Boolean = False     'True: send the received message, else the batch of outgoing messages
    Public PUseMailFrom As Boolean = True          'False: retry the current message with a null sender
    Public PCurrentMsgIndex As Integer = -1        'index of the batch message being sent (incremented before each)
    Public PResult As Boolean = True
    Public PTotalSent As Integer = 0
    Public PWelcome As String = String.Empty
    Public PServerResponse As String = String.Empty
    Public PstrSslCertCheckResult As String = String.Empty
    Public P_fDoLogin As Boolean = False
    Public PstrLogin As String = String.Empty
    Public PstrPwd As String = String.Empty
    Public PenumSmtpAuth As Rebex.Net.SmtpAuthentication = Rebex.Net.SmtpAuthentication.Auto

    Public Sub New()
    End Sub

    Public Sub New(ByVal strSender As String, ByVal strRcptTo As String, ByVal fSendReceivedMsg As Boolean)
        PSender = strSender
        PRcptTo = strRcptTo
        PSendReceivedMsg = fSendReceivedMsg
    End Sub

    ''' <summary>The envelope sender, or Nothing (null sender) when the message is retried without it.</summary>
    Public ReadOnly Property PSenderOrNull() As String
        Get
            If PUseMailFrom Then Return PSender
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Sets the login; False when a login is asked for without a user name.
    ''' </summary>
    Public Function M_SetAuthParms(ByVal enumAuth As C_SmtpClient.LannetraSmtpAuthentication, ByVal strLogin As String, ByVal strPwd As String) As Boolean
        If enumAuth = C_SmtpClient.LannetraSmtpAuthentication.None OrElse enumAuth = C_SmtpClient.LannetraSmtpAuthentication.Unknown Then
            P_fDoLogin = False
            Return True
        End If
        If String.IsNullOrEmpty(strLogin) Then Return False
        PstrLogin = strLogin
        PstrPwd = strPwd
        PenumSmtpAuth = CType(enumAuth, Rebex.Net.SmtpAuthentication)
        P_fDoLogin = True
        Return True
    End Function
End Class
