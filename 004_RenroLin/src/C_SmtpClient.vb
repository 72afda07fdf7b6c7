Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.IO
Imports RenroLin.C_TalneFen
Imports Rebex.Net
Imports Rebex.Mail
Imports Rebex.Mime
Imports System.ComponentModel

''' <summary>
''' ComClass exposes the public members and events of this class to COM clients under the three
''' identifiers declared below. String arrays that cross into COM are marshalled as SafeArray in
''' M_ResolveDomain, M_Send and M_SendDirect.
''' </summary>
<ComClass(C_SmtpClient.ClassId, C_SmtpClient.InterfaceId, C_SmtpClient.EventsId)> _
Public Class C_SmtpClient

    ''' <summary>
    ''' These are the class, interface and events identifiers used for COM registration. Changing
    ''' any of them makes previously registered clients bind to a different type.
    ''' </summary>
    Public Const ClassId As String = "0134b256-cba7-4493-b451-f32f8f695115"
    Public Const InterfaceId As String = "734e1e3c-de09-4157-b510-9603299e1af8"
    Public Const EventsId As String = "40b070dc-475a-4270-b5a2-7ae21087692f"

    ''' <summary>
    ''' M_SendDirect sets this to True and M_Connect sets it to False. PESMTP_DSN reads it to choose
    ''' between the DSN flag reported by the direct-send worker and the extensions of the connected
    ''' relay server.
    ''' </summary>
    Private mfInSendDirectMode As Boolean = False
    ''' <summary>
    ''' M_Connect stores the server name and port here, and BeginConnect reads them from these
    ''' fields. P_strServer exposes the name.
    ''' </summary>
    Private mstrServer As String
    Private mintPort As Integer
    ''' <summary>
    ''' This is the client for the relay session run by M_Connect, M_Send and M_Disconnect.
    ''' WithEvents wires its CommandSent, ResponseRead, TransferProgress, StateChanged and
    ''' RejectedRecipient handlers. AsyncDisconnectDone, M_CloseImmediate and a failed M_Disconnect
    ''' dispose it, and M_Connect builds a new one when it finds it disposed.
    ''' </summary>
    Private WithEvents moSmtpCli As Smtp

    Private Class CSmtpParms_obsolete
        Public PSender As String
        Public PRcptTo As String
        Public PResult As Boolean = True
        Public PTotalSent As Integer = 0
        Public PWelcome As String
        Public PLogonMsg As String
        Public PstrSslCertCheckResult As String = String.Empty
        Public PstrLogin As String = String.Empty
        Public PstrPwd As String = String.Empty
        Public PenumSmtpAuth As SmtpAuthentication
    End Class

    ''' <summary>
    ''' Holds one envelope recipient together with its outcome. PfOK starts True and is set False by
    ''' rejection or failure handlers. PstrResult holds either the server reply or a constructed
    ''' "code text" line, which feeds PfHas4xxResult and ParrRcptToResults.
    ''' </summary>
    Private Class CEnvelopeRcptTo
        Public Property PstrAddrSmtp As String = String.Empty
        Public Property PstrResult As String = String.Empty
        Public Property PfOK As Boolean = True

        Friend ReadOnly Property PstrAddrSmtpNoBrackets As String
            Get
                If (String.IsNullOrEmpty(PstrAddrSmtp)) Then Return String.Empty
                Return PstrAddrSmtp.Trim("<"c, ">"c)
            End Get
        End Property

        Friend ReadOnly Property PstrDomainOnly As String
            Get
                Dim strSmtpAddr As String = PstrAddrSmtpNoBrackets
                If String.IsNullOrEmpty(strSmtpAddr) Then Return String.Empty
                Dim arrSmtpAddr As String() = strSmtpAddr.Split(New Char() {"@"c}, StringSplitOptions.RemoveEmptyEntries)
                If arrSmtpAddr.Length <= 1 Then Return String.Empty
                Return arrSmtpAddr(arrSmtpAddr.Length - 1)
            End Get
        End Property

        ''' <summary>
        ''' True only when the first three characters parse as a number from 400 to 499; for example
        ''' "451 try later" gives 451. Text shorter than three characters, or text not starting with
        ''' digits, gives False. The "499 pending" marker and the 49x codes built by the direct
        ''' sender also count as 4xx here.
        ''' </summary>
        Friend ReadOnly Property PfHas4xxResult As Boolean
            Get
                If (String.IsNullOrEmpty(PstrResult) OrElse PstrResult.Length < 3) Then Return False
                Dim lngReplycode As Integer = 0
                If Not Integer.TryParse(PstrResult.Substring(0, 3), lngReplycode) Then Return False
                Return (lngReplycode >= 400 And lngReplycode <= 499)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Carries the connection settings, the per-message settings and the recipient list. M_Connect
    ''' or M_SendDirect creates it and fills the connection fields. M_InitMsg then loads one message
    ''' and resets only the per-message state, so timeout, HELO, trace and SSL settings carry over
    ''' to every later message on the same connection.
    ''' </summary>
    Private Class CMsgSendParms
        Public Property PMailFrom As String
        Public Property PlistEnvelopeRcptTos As List(Of CEnvelopeRcptTo)
        Public Property PMsg As MailMessage
        ''' <summary>
        ''' Normal command timeout in seconds; M_InitSmtpCli multiplies it by 1000. M_Send raises
        ''' the client timeout for the transfer, and RebexSendMsgDone puts it back to this value.
        ''' </summary>
        Public Property PintTimeoutNormal_secs As Integer = 120
        Public Property PsmtpCliDSNOrigMsgMethod As DeliveryStatusNotificationOriginalMessageMethod
        Public Property PSmtpCliDSN As DeliveryStatusNotificationConditions
        Public Property PfEnableChunking As Boolean = True
        Public Property PstrHeloDomain As String = String.Empty
        Public Property PenumTraceOption As TraceOption = TraceOption.None
        Public Property PstrTraceFile As String = String.Empty
        Public Property PintSendTimeout_secs As Integer = 300
        ''' <summary>
        ''' Holds an SSL mode, optionally combined with the SSLCheckCertificate flag (256).
        ''' ConnectToSmtpServer masks the flag off before comparing the mode with SSLExplicit.
        ''' </summary>
        Public Property PenuSSLOption As SSLOption = SSLOption.NoSSL

        ''' <summary>
        ''' This must run before the envelope is parsed. ParseAndCleanRcptTos adds to the list
        ''' created here, and ParseAndCleanEnvelopeFrom writes EnvelopeId on the message loaded
        ''' here. A load error propagates to M_Send or M_SendDirect, which report it as "Error
        ''' reading file".
        ''' </summary>
        Public Sub M_InitMsg(ByVal strMsgFile As String)
            PMsg = New MailMessage
            PMsg.Options = PMsg.Options Or MimeOptions.DoNotPreloadAttachments  'allow the object to work async with BrileTra
            PMsg.Load(strMsgFile)
            PMailFrom = String.Empty
            ' A new list is created for each message, so recipients from an earlier message never
            ' mix with this one.
            PlistEnvelopeRcptTos = New List(Of CEnvelopeRcptTo)
            PsmtpCliDSNOrigMsgMethod = DeliveryStatusNotificationOriginalMessageMethod.None
            PSmtpCliDSN = DeliveryStatusNotificationConditions.None
        End Sub

        ''' <summary>
        ''' Applies the connection-level settings. For example, 120 seconds becomes a 120000 ms
        ''' timeout, and the HELO domain is applied only when non-empty. A trace writer is attached
        ''' according to PenumTraceOption. oLogWriterEvent is ByRef so that M_Connect's WithEvents
        ''' field receives the event writer and its ETrace is forwarded.
        ''' </summary>
        Friend Sub M_InitSmtpCli(ByVal oSmtpCli As Smtp, ByRef oLogWriterEvent As CLannetraLogwriterEvent)
            oSmtpCli.Timeout = PintTimeoutNormal_secs * 1000
            If Not String.IsNullOrEmpty(PstrHeloDomain) Then
                oSmtpCli.ClientDomain = PstrHeloDomain
            End If
            ' Assigns a fixed extension mask and then clears the Chunking bit from it.
            oSmtpCli.EnabledExtensions = CType(2031631L, SmtpExtensions)
            oSmtpCli.EnabledExtensions = oSmtpCli.EnabledExtensions And (Not SmtpExtensions.Chunking)

            Select Case Me.PenumTraceOption
                Case TraceOption.None
                    'no log writer needed
                Case TraceOption.ToFileHexencode
                    ' The file-based trace writers are attached only when a trace file name is
                    ' set. With an empty name the option results in no trace at all.
                    If Not String.IsNullOrEmpty(Me.PstrTraceFile) Then
                        oSmtpCli.LogWriter = New Rebex.FileLogWriter(Me.PstrTraceFile, Rebex.LogLevel.Debug)
                    End If
                Case TraceOption.ToFileCleartext
                    If Not String.IsNullOrEmpty(Me.PstrTraceFile) Then
                        oSmtpCli.LogWriter = New CLannetraLogwriterClear(Me.PstrTraceFile, False)
                    End If
                Case TraceOption.ToEvent
                    ' A new event writer is created on every call, and the caller's variable is
                    ' replaced through the ByRef parameter.
                    oLogWriterEvent = New CLannetraLogwriterEvent
                    oSmtpCli.LogWriter = oLogWriterEvent
            End Select
        End Sub

        ''' <summary>
        ''' Applies the per-message settings: the DSN RET method and the NOTIFY conditions parsed
        ''' from the envelope, and clearing Chunking when PfEnableChunking is False. M_Send calls
        ''' this after parsing so the parsed values are already set. SendMessageAndDisconnect calls
        ''' it before each domain's send.
        ''' </summary>
        Friend Sub M_InitSmtpCli4Msg(ByVal oSmtpCli As Smtp)
            oSmtpCli.DeliveryStatusNotificationOriginalMessageMethod = Me.PsmtpCliDSNOrigMsgMethod
            oSmtpCli.DeliveryStatusNotificationConditions = Me.PSmtpCliDSN

            If (Not Me.PfEnableChunking) Then
                oSmtpCli.EnabledExtensions = oSmtpCli.EnabledExtensions And (Not SmtpExtensions.Chunking)
            End If
        End Sub

        ''' <summary>
        ''' Joins the stored addresses with commas, keeping their angle brackets. The result is the
        ''' recipient argument for Send and BeginSend.
        ''' </summary>
        Public ReadOnly Property PstrEnvelopeRctpTos() As String
            Get
                Return C_SmtpClient.MakeCommaSeparatedListOfRecipients(PlistEnvelopeRcptTos)
            End Get
        End Property

        Private Function RemoveBrackets(ByVal strSmtpAddr As String) As String
            If String.IsNullOrEmpty(strSmtpAddr) Then Return strSmtpAddr
            Return strSmtpAddr.Trim("<"c, ">"c)
        End Function

        ''' <summary>
        ''' Compares case-insensitively against each stored address with its brackets removed and
        ''' updates only the first match. Returns False when no recipient matches. Multiline server
        ''' replies are folded into one line by CleanMultilineErrMsg. The relay RejectedRecipient
        ''' handler uses this to mark single addresses.
        ''' </summary>
        Public Function SetRcptToResult(ByVal strSmtpAddr As String, _
                                        ByVal strSmtpResponse As String, _
                                        ByVal fOK As Boolean) As Boolean
            For Each oRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                If Not (0 = String.Compare(strSmtpAddr, RemoveBrackets(oRcptTo.PstrAddrSmtp), True)) Then Continue For
                oRcptTo.PfOK = fOK
                oRcptTo.PstrResult = C_SmtpClient.CleanMultilineErrMsg(strSmtpResponse)
                Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Gives every recipient the same verdict and text, without multiline cleanup. It is used
        ''' when a whole relay send failed, for example with a "499 …" text from M_Send or a derived
        ''' code from RebexSendMsgDone.
        ''' </summary>
        Friend Sub SetRcptToResult(ByVal strSmtpResponse As String, ByVal fOK As Boolean)
            For Each oRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                oRcptTo.PfOK = fOK
                oRcptTo.PstrResult = strSmtpResponse
            Next
        End Sub

        ''' <summary>
        ''' Stops at the first recipient still marked OK. An empty list gives False, which
        ''' RebexSendMsgDone reports as "No valid Recipients".
        ''' </summary>
        Public ReadOnly Property PHasValidRecipients() As Boolean
            Get
                For Each oRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If oRcptTo.PfOK Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True if any recipient is marked failed; an empty list gives False.
        ''' </summary>
        Public ReadOnly Property PHasInvalidRecipients() As Boolean
            Get
                For Each oRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If Not oRcptTo.PfOK Then Return True
                Next
                Return False
            End Get
        End Property

        Public ReadOnly Property ParrRcptToResults() As String()
            Get
                ' Returns one entry per recipient, in list order: empty for OK, a placeholder when
                ' a failure has no text, otherwise the stored reply. For example, OK, failed with
                ' "550 no such user" and failed with "" give {"", "550 no such user", "(has not
                ' been tried, …)"}. An empty list gives an empty array, because the upper bound is
                ' -1.
                Dim arrResults(Me.PlistEnvelopeRcptTos.Count - 1) As String
                Dim lngIndex As Integer = 0
                For Each oRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If oRcptTo.PfOK Then
                        arrResults(lngIndex) = String.Empty
                    ElseIf String.IsNullOrEmpty(oRcptTo.PstrResult) Then
                        arrResults(lngIndex) = "(has not been tried, or server response not available)"
                    Else
                        arrResults(lngIndex) = oRcptTo.PstrResult
                    End If
                    lngIndex += 1
                Next
                Return arrResults
            End Get
        End Property

        Public ReadOnly Property PstrValidRecips() As String
            Get
                ' Joins the OK addresses, without brackets, using ", " (for example "a@x, b@y").
                ' The final separator is cut off afterwards, and with no OK recipient the result
                ' is an empty string.
                Dim strValidRecipients As String = String.Empty
                For Each oRcptTo As CEnvelopeRcptTo In Me.PlistEnvelopeRcptTos
                    If oRcptTo.PfOK Then strValidRecipients += RemoveBrackets(oRcptTo.PstrAddrSmtp) + ", "
                Next
                If (Not String.IsNullOrEmpty(strValidRecipients)) Then strValidRecipients = strValidRecipients.Substring(0, strValidRecipients.Length - ", ".Length)
                Return strValidRecipients
            End Get
        End Property

        ''' <summary>
        ''' Only a cleartext trace writer carries an error text. Any other writer, or no writer at
        ''' all, gives an empty string.
        ''' </summary>
        Public Function GetTraceFileWriteErr(ByVal oSmtpCli As Smtp) As String
            If TypeOf (oSmtpCli.LogWriter) Is CLannetraLogwriterClear Then
                Return DirectCast(oSmtpCli.LogWriter, CLannetraLogwriterClear).P_strErrMsg
            End If
            Return String.Empty
        End Function
    End Class

    ''' <summary>
    ''' Groups the recipients of one domain with what SendToDomain learned about that domain. This
    ''' covers the host last used (with a "(TLS)" or TLS-error suffix), whether DSN is supported,
    ''' and the TLS cipher text.
    ''' </summary>
    Private Class CDomain
        Public PstrDomainName As String             'domain name
        Public PstrSmtpServer As String = String.Empty          'server for this domain
        Public PlistRecipients As New List(Of CEnvelopeRcptTo)
        Public PfServerSupportsDSN As Boolean = False
        Public PstrSSLConnectionInfo As String
        ''' <summary>
        ''' Search key for FindRecipient. List.Find passes only the element to its predicate, so the
        ''' key is stored here immediately before each Find.
        ''' </summary>
        Private mstrSearchEnvToClean As String 'working field

        Friend ReadOnly Property PstrEnvelopetoRcptTos() As String
            Get
                Return C_SmtpClient.MakeCommaSeparatedListOfRecipients(PlistRecipients)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same bracket-free, case-insensitive matching as the message-level overload, but
        ''' only over this domain's recipients. The direct-send RejectedRecipient handler reaches it
        ''' through moDomain.
        ''' </summary>
        Friend Function SetRcptToResult(ByVal strSmtpAddr As String, ByVal strSmtpResponse As String, ByVal fOK As Boolean) As Boolean
            Me.mstrSearchEnvToClean = strSmtpAddr
            Dim oRcptTo As CEnvelopeRcptTo = Me.PlistRecipients.Find(AddressOf FindRecipient)
            If oRcptTo Is Nothing Then Return False
            oRcptTo.PfOK = fOK
            oRcptTo.PstrResult = C_SmtpClient.CleanMultilineErrMsg(strSmtpResponse)
            Return True
        End Function

        ''' <summary>
        ''' With fOnlyIfEmpty False every recipient is overwritten; with True only recipients whose
        ''' result is still empty are set. ConnectToSmtpServer first clears all results, then
        ''' rejections fill individual entries. A later send failure then uses True, so those
        ''' individual rejection texts survive.
        ''' </summary>
        Friend Sub SetRcptToResult(ByVal strSmtpResponse As String, ByVal fOK As Boolean, ByVal fOnlyIfEmpty As Boolean)
            For Each oRcptTo As CEnvelopeRcptTo In Me.PlistRecipients
                If Not fOnlyIfEmpty OrElse String.IsNullOrEmpty(oRcptTo.PstrResult) Then
                    oRcptTo.PfOK = fOK
                    oRcptTo.PstrResult = strSmtpResponse
                End If
            Next
        End Sub

        Private Function FindRecipient(ByVal oEnvTo As CEnvelopeRcptTo) As Boolean
            Return 0 = String.Compare(Me.mstrSearchEnvToClean, oEnvTo.PstrAddrSmtpNoBrackets, True)
        End Function

        ''' <summary>
        ''' True if any failed recipient has a 4xx reply, such as "499 pending", "451 …" or "497
        ''' [DNS] …". OK recipients, and failed recipients with 5xx replies, do not count.
        ''' </summary>
        Friend ReadOnly Property P_f4xxResultExist() As Boolean
            Get
                For Each oRcptTo As CEnvelopeRcptTo In Me.PlistRecipients
                    If oRcptTo.PfOK Then Continue For
                    If oRcptTo.PfHas4xxResult Then Return True
                Next
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds the per-domain groups for direct sending. Each group holds the same recipient objects
    ''' as CMsgSendParms' list, not copies, so results written through CDomain also appear in the
    ''' message-level results.
    ''' </summary>
    Private Class CDomainList
        Private mlistDomains As New List(Of CDomain)
        Private mstrDomainFind As String 'working field

        Public Sub New(ByVal listRcptTos As List(Of CEnvelopeRcptTo))
            For Each oEnvTo As CEnvelopeRcptTo In listRcptTos
                Dim strDomain As String = oEnvTo.PstrDomainOnly
                If String.IsNullOrEmpty(strDomain) Then Continue For
                Dim oDomain As CDomain = Me.AlreadyInList(strDomain)
                If oDomain Is Nothing Then
                    AddToList(oEnvTo)
                Else
                    oDomain.PlistRecipients.Add(oEnvTo)
                End If
            Next
        End Sub

        Public ReadOnly Property PlistDomains As List(Of CDomain)
            Get
                Return Me.mlistDomains
            End Get
        End Property

        Private Function AlreadyInList(ByVal strDomain As String) As CDomain
            ' An empty domain returns Nothing without searching. Otherwise the key is stored for
            ' FindDomain, because List.Find takes a one-argument predicate.
            If String.IsNullOrEmpty(strDomain) Then Return Nothing
            Me.mstrDomainFind = strDomain
            Return mlistDomains.Find(AddressOf FindDomain)
        End Function

        Private Function FindDomain(ByVal oDomain As CDomain) As Boolean
            Return 0 = String.Compare(oDomain.PstrDomainName, Me.mstrDomainFind, True)
        End Function

        Private Sub AddToList(ByVal oRcptTo As CEnvelopeRcptTo)
            Dim oDomain As New CDomain
            oDomain.PstrDomainName = oRcptTo.PstrDomainOnly
            oDomain.PlistRecipients.Add(oRcptTo)
            mlistDomains.Add(oDomain)
        End Sub

        ''' <summary>
        ''' Marks every grouped recipient as failed with "499 pending" before the worker starts. A
        ''' domain the worker never reaches, for example after cancellation, keeps this 4xx text, so
        ''' the final result becomes False.
        ''' </summary>
        Public Sub M_SetAllResultsToPending()
            For Each oDomain As CDomain In Me.PlistDomains
                oDomain.SetRcptToResult("499 pending", False, False)    'because of oDomain.SetRcptToResult(.. , True)
            Next
        End Sub

        ''' <summary>
        ''' Read once, in bGround_RunWorkerCompleted, to produce the overall success flag.
        ''' </summary>
        Friend ReadOnly Property P_f4xxResultExist() As Boolean
            Get
                For Each oDomain As CDomain In Me.PlistDomains
                    If oDomain.P_f4xxResultExist Then Return True
                Next
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs a direct send on a BackgroundWorker. DoWork walks the domains one by one, and
    ''' SendToDomain resolves each domain's mail hosts and tries them in order on one shared Smtp
    ''' client. Per-domain outcomes and byte counts go through ReportProgress and come back as
    ''' events from the ProgressChanged handler. RunWorkerCompleted raises ESendDirDone once per
    ''' run.
    ''' </summary>
    Private Class CSendToDomains

        Public Event ESendDirDone(ByVal fOK As Boolean, ByVal strErrMsg As String)
        ''' <summary>
        ''' fDSN is declared ByRef but receives a value decoded from CProgress.PlngData, so nothing
        ''' is passed back through it.
        ''' </summary>
        Public Event ESendDirDomainDone(ByVal strDomain As String, ByVal strSmtpServer4Domain As String, ByRef fDSN As Boolean, ByVal fSuccess As Boolean)
        Public Event EProgress(ByVal lngBytesSent As Integer)
        Public Event ESendDirDebugMsg(ByVal strDebugText As String, ByVal fAlways As Boolean)

        Private WithEvents bGround As New BackgroundWorker
        ''' <summary>
        ''' A single client is reused for every domain and every host. SendToDomain reapplies the
        ''' connection settings for each domain, and M_SendToDomainsStop disposes the client.
        ''' </summary>
        Private WithEvents moSmtpCliSendDirect As New Smtp
        ''' <summary>
        ''' The domain being sent to, set at the start of SendToDomain so the RejectedRecipient
        ''' handler knows whose recipients to update.
        ''' </summary>
        Private moDomain As CDomain
        ''' <summary>
        ''' The last command sent and the last relevant reply of the current session. Both are
        ''' cleared at each connect attempt, and they feed the texts built by ConstructSmtpErr.
        ''' </summary>
        Private mstrCommandSent As String = String.Empty, mstrServerResponse As String = String.Empty
        ''' <summary>
        ''' Ensures RunWorkerCompleted raises ESendDirDone at most once per run. M_SendToDomains
        ''' resets it.
        ''' </summary>
        Private mfHadCompletedEvent As Boolean = False

        ''' <summary>
        ''' Payload passed through ReportProgress. For DomainDone, PstrMsg is the domain, PstrMsg2
        ''' the host, PlngData 1 or 0 for DSN support, and PfData the success flag. For Progress,
        ''' PlngData is the byte count.
        ''' </summary>
        Private Class CProgress
            Public Enum Operation
                DomainDone
                Progress
            End Enum
            Public PenumOp As Operation
            Public PstrMsg As String = String.Empty
            Public PstrMsg2 As String = String.Empty
            Public PlngData As Long = 0
            Public PfData As Boolean = False
        End Class

        ''' <summary>
        ''' The DoWork argument. It is handed back unchanged as e.Result, so RunWorkerCompleted can
        ''' read the final results of the domains.
        ''' </summary>
        Private Class CMsgSendParmsAndDomains
            Public PoDomains As CDomainList
            Public PoMsgSendParms As CMsgSendParms
        End Class

        Public Function M_SendToDomains(ByVal oMsgSendparms As CMsgSendParms, _
                                        ByVal oDomains As CDomainList) As Boolean
            ' Returns False without starting anything while a previous run is active. True only
            ' means the worker started; the outcome arrives later with ESendDirDone.
            If bGround.IsBusy Then Return False
            mfHadCompletedEvent = False
            bGround.WorkerSupportsCancellation = True
            bGround.WorkerReportsProgress = True
            bGround.RunWorkerAsync(New CMsgSendParmsAndDomains With {.PoDomains = oDomains, .PoMsgSendParms = oMsgSendparms})
            Return True
        End Function

        Public Sub M_SendToDomainsStop()
            'stop the background worker process: 
            If (bGround.CancellationPending) Then Return    'cancellation already initiated
            ' CancelAsync only sets CancellationPending, which DoWork checks after each domain
            ' finishes. The client in use by the worker is disposed as well.
            ' SendMessageAndDisconnect maps OperationAborted and ConnectionClosed errors to a
            ' cancellation text.
            bGround.CancelAsync()
            moSmtpCliSendDirect.Dispose()
        End Sub

        Public ReadOnly Property PTraceFileWriteErr() As String
            Get
                ' Reports the cleartext trace writer error of the direct-send client; any other
                ' writer gives an empty string.
                If moSmtpCliSendDirect IsNot Nothing AndAlso TypeOf (moSmtpCliSendDirect.LogWriter) Is CLannetraLogwriterClear Then
                    Return DirectCast(moSmtpCliSendDirect.LogWriter, CLannetraLogwriterClear).P_strErrMsg
                End If
                Return String.Empty
            End Get
        End Property

        '-------------------------------------------------------
        'bground process started, send to all domains:
        Private Sub bGround_DoWork(ByVal sender As Object, ByVal e As ComponentModel.DoWorkEventArgs) Handles bGround.DoWork
            ' The per-domain outcome goes through ReportProgress, so ESendDirDomainDone is raised
            ' by the ProgressChanged handler. ESendDirDebugMsg, by contrast, is raised directly on
            ' the worker thread. Any exception ends the loop and leaves e.Result unset, and
            ' RunWorkerCompleted reports that as a generic error.
            Try
                Dim oInParms As CMsgSendParmsAndDomains = DirectCast(e.Argument, CMsgSendParmsAndDomains)
                For Each oDomain As CDomain In oInParms.PoDomains.PlistDomains
                    'send to domain..:
                    Dim strErrMsg As String = String.Empty
                    ' Failures are recorded on the domain's recipients, not thrown. fOK is True
                    ' only when a host took the message without an exception.
                    Dim fOK As Boolean = SendToDomain(oInParms.PoMsgSendParms, oDomain, strErrMsg)

                    'report the out-come:
                    bGround.ReportProgress(0, New CProgress With {.PenumOp = CProgress.Operation.DomainDone, _
                                                                  .PstrMsg = oDomain.PstrDomainName, _
                                                                  .PstrMsg2 = oDomain.PstrSmtpServer, _
                                                                  .PlngData = IIf(oDomain.PfServerSupportsDSN, 1, 0), _
                                                                  .PfData = fOK})
                    If Not String.IsNullOrEmpty(oDomain.PstrSSLConnectionInfo) Then
                        RaiseEvent ESendDirDebugMsg(String.Format("SSL cipher: {0}", oDomain.PstrSSLConnectionInfo), False)
                    End If

                    'exit the loop, if cancellation pending:
                    If bGround.CancellationPending Then Exit For
                    'else, continue to next domain
                Next
                ' e.Result is also set after an early exit on cancellation. DoWork never sets
                ' e.Cancel, so a cancelled run still completes with a result, and the domains left
                ' at "499 pending" make that result False.
                e.Result = oInParms
            Catch ex As Exception
                Try
                    RaiseEvent ESendDirDebugMsg(String.Format("Backgroundworker Dowork, unexpected event: {0}", ex.Message), True)
                Catch
                End Try
            End Try
        End Sub

        Private Sub bGround_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bGround.ProgressChanged
            ' Turns each CProgress back into an event: a PlngData of 1 becomes the DSN flag, and
            ' byte counts above Integer.MaxValue are clamped because EProgress takes an Integer.
            ' Exceptions, including those thrown by event handlers, are turned into debug messages
            ' naming the operation when known.
            Dim oProgress As CProgress = Nothing
            Try
                If (e.UserState Is Nothing) Then Exit Sub
                oProgress = DirectCast(e.UserState, CProgress)
                Select Case oProgress.PenumOp
                    Case CProgress.Operation.DomainDone
                        'CProgress.Operation.DomainDone: oProgress pfData = success/failure; plngData = DSN supported yes/no
                        RaiseEvent ESendDirDomainDone(oProgress.PstrMsg, oProgress.PstrMsg2, oProgress.PlngData = 1, oProgress.PfData)
                    Case CProgress.Operation.Progress
                        If oProgress.PlngData <= Integer.MaxValue Then
                            RaiseEvent EProgress(CInt(oProgress.PlngData))
                        Else
                            RaiseEvent EProgress(Integer.MaxValue)
                        End If
                End Select
            Catch exx As Exception
                Try
                    If oProgress Is Nothing Then
                        RaiseEvent ESendDirDebugMsg(String.Format("Backgroundworker ProgressChanged, unexpected event: {0}", exx.Message), True)
                    Else
                        RaiseEvent ESendDirDebugMsg(String.Format("Backgroundworker ProgressChanged ({0}), unexpected event: {1}", oProgress.PenumOp, exx.Message), True)
                    End If
                Catch
                End Try
            End Try
        End Sub

        Private Sub bGround_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bGround.RunWorkerCompleted
            ' Cancelled and Error are checked before Result, because reading Result of a cancelled
            ' or failed run throws. Success means no recipient was left with a 4xx failure.
            ' Recipients failed with 5xx codes, such as "599 … No MX records", do not make it
            ' False.
            If Me.mfHadCompletedEvent Then Exit Sub
            Me.mfHadCompletedEvent = True
            If e.Cancelled Then
                RaiseEvent ESendDirDone(False, "Send operation has been cancelled by smtp client (bground task)")
            ElseIf e.Error IsNot Nothing Then
                RaiseEvent ESendDirDone(False, String.Format("Error occurred during send operation: {0}", e.Error.Message))
            ElseIf e.Result Is Nothing Then
                RaiseEvent ESendDirDone(False, "Error occurred during send operation (bground task)")
            Else
                Dim oInParms As CMsgSendParmsAndDomains = DirectCast(e.Result, CMsgSendParmsAndDomains)
                RaiseEvent ESendDirDone(Not oInParms.PoDomains.P_f4xxResultExist, String.Empty)
            End If

        End Sub

        Private Function PrepErrMsg(ByVal strDefaultErrMsg As String) As String
            ' Turns CRLF pairs into spaces and shortens long texts: a 200-character message
            ' becomes its first 149 characters plus "...". A null or empty input gives an empty
            ' string.
            If String.IsNullOrEmpty(strDefaultErrMsg) Then Return String.Empty
            strDefaultErrMsg = C_SmtpClient.ReplCrLf(strDefaultErrMsg)
            If strDefaultErrMsg.Length > 150 Then strDefaultErrMsg = strDefaultErrMsg.Substring(0, 149) + "..."
            Return strDefaultErrMsg
        End Function

        Private Function ConstructSmtpErr(ByVal strDefaultReplyCode As String, _
                                          ByVal strDefaultErrMsg As String, _
                                          ByVal strDefaultExType As String) As String
            Dim strSmtpReplyCode As String = String.Empty
            ' Builds the stored recipient result. When no reply has been read yet, the result is
            ' "code text / type,0"; for example ("496","x","nc") gives "496 x / nc,0". When the
            ' last reply starts with 4 or 5, that reply itself is returned. Otherwise the default
            ' code and text are used without the ",0" suffix.
            If (String.IsNullOrEmpty(Me.mstrServerResponse)) Then Return String.Format("{0} {1} / {2},0", strDefaultReplyCode, Me.PrepErrMsg(strDefaultErrMsg), strDefaultExType)
            If Me.mstrServerResponse(0) = "4"c OrElse Me.mstrServerResponse(0) = "5"c Then Return Me.PrepErrMsg(Me.mstrServerResponse)
            Return String.Format("{0} {1} / {2}", strDefaultReplyCode, Me.PrepErrMsg(strDefaultErrMsg), strDefaultExType)
        End Function

        'send to one domain: return fOK yes/no; note: if failed, strErrMsg is returned
        Private Function SendToDomain(ByVal oMsgSendparms As CMsgSendParms, _
                                       ByVal oDomain As CDomain, ByRef strErrMsg As String) As Boolean
            ' Always leaves every recipient of the domain with a result, and returns whether the
            ' send succeeded. Once a host accepts the connection, the loop stops after that single
            ' send attempt whether it worked or not. This is because SendMessageAndDisconnect sets
            ' fQuitPending on every failure.
            Me.moDomain = oDomain
            Dim fConnectOK As Boolean = False, fMsgOK As Boolean = False, fQuitPending As Boolean = False
            ' Reset first, so a domain that never connects reports no DSN support.
            oDomain.PfServerSupportsDSN = False

            'get the server, and try to connect:
            oMsgSendparms.M_InitSmtpCli(Me.moSmtpCliSendDirect, Nothing)
            ' strHandShakeErr receives the resolver's error text. A False result with an empty
            ' text means the domain has no mail host at all.
            Dim arrSmtpServers As String() = New String() {}, strHandShakeErr As String = String.Empty
            bGround.ReportProgress(0, New CProgress With {.PenumOp = CProgress.Operation.Progress, .PlngData = 0})
            If C_SmtpClient.ResolveDomain(oDomain.PstrDomainName, arrSmtpServers, False, strHandShakeErr) Then
                For lngObj As Integer = 0 To arrSmtpServers.Length - 1
                    bGround.ReportProgress(0, New CProgress With {.PenumOp = CProgress.Operation.Progress, .PlngData = 0})
                    fConnectOK = ConnectToSmtpServer(oMsgSendparms, oDomain, arrSmtpServers(lngObj), strErrMsg)
                    If Not fConnectOK Then Continue For 'try next MX server
                    'try to send:
                    fMsgOK = SendMessageAndDisconnect(oMsgSendparms, oDomain, strErrMsg, fQuitPending)
                    If fMsgOK = True Or fQuitPending = True Then Exit For
                Next
                ' fConnectOK reflects only the last host tried, and mstrServerResponse is cleared
                ' at each attempt, so it holds only what that last host replied. With a reply, the
                ' result is built with code 496 and the last host's name. Without a reply, a fixed
                ' "499" text is used.
                If Not fConnectOK Then
                    If String.IsNullOrEmpty(Me.mstrServerResponse) Then
                        oDomain.SetRcptToResult("499 No connection could be established to any of the MX servers", False, False)
                    Else
                        oDomain.SetRcptToResult(Me.ConstructSmtpErr("496", _
                            String.Format("{0} / reply from: {1}", Me.mstrServerResponse, arrSmtpServers(arrSmtpServers.Length - 1)), "nc"), _
                            False, False)
                    End If
                End If
            Else
                ' An empty error text means neither an MX nor an address record was found, which
                ' is stored as a permanent 599. Any other DNS error is stored as 497, so it counts
                ' as a 4xx result in P_f4xxResultExist.
                If String.IsNullOrEmpty(strHandShakeErr) Then
                    oDomain.SetRcptToResult("599 [DNS] Unknown domain. No MX records for domain name", False, False)
                Else
                    oDomain.SetRcptToResult(String.Format("497 [DNS] {0}", strHandShakeErr), False, False)
                End If
            End If
            Return fMsgOK
        End Function

        'return fOK yes/no; note: if failed, strErrMsg is also returned
        Private Function ConnectToSmtpServer(ByVal oMsgSendparms As CMsgSendParms, _
                                              ByVal oDomain As CDomain, _
                                              ByVal strSmtpServer As String, _
                                              ByRef strErrMsg As String) As Boolean
            ' Always connects on port 25. When allowed, it then upgrades the session with
            ' STARTTLS; if STARTTLS fails, it reconnects in plain text and records the error in
            ' PstrSmtpServer instead of failing. Any other exception, for example from Connect,
            ' makes the outer catch return False, and SendToDomain then tries the next host.
            Try
                Me.mstrCommandSent = String.Empty
                Me.mstrServerResponse = String.Empty
                oDomain.PstrSmtpServer = strSmtpServer
                bGround.ReportProgress(0, New CProgress With {.PenumOp = CProgress.Operation.Progress, .PlngData = 0})
                oDomain.PstrSSLConnectionInfo = String.Empty
                'connect to smtp server:
                Me.moSmtpCliSendDirect.Connect(strSmtpServer, 25)
                Try
                    ' STARTTLS is tried only if the server advertises it and the SSL mode, with
                    ' the SSLCheckCertificate bit masked off, equals SSLExplicit. Values 2 and 258
                    ' qualify; 0 and 1 do not, so SSLImplicit gives a plain-text session on this
                    ' path.
                    If (SmtpExtensions.Tls And Me.moSmtpCliSendDirect.SupportedExtensions) = SmtpExtensions.Tls _
                        And (oMsgSendparms.PenuSSLOption And (Not SSLOption.SSLCheckCertificate)) = SSLOption.SSLExplicit Then

                        'try STARTTLS
                        Dim oSmtpParams As New CSmtpParms
                        Dim enumRebexSslMode As SslMode = SslMode.None
                        ' Settings are applied with the SSLExplicit mode and with False for both
                        ' allow-all flags, whatever the outer class's PSslAllowAll properties say.
                        SmtpSettingsFromSslOption(SSLOption.SSLExplicit, oSmtpParams, enumRebexSslMode, strErrMsg, Me.moSmtpCliSendDirect.Settings, False, False)
                        Me.moSmtpCliSendDirect.Secure()
                        oDomain.PstrSmtpServer = String.Format("{0} (TLS)", strSmtpServer)
                        Try
                            If (Me.moSmtpCliSendDirect.TlsSocket IsNot Nothing AndAlso Me.moSmtpCliSendDirect.TlsSocket.Cipher IsNot Nothing) Then
                                oDomain.PstrSSLConnectionInfo = Me.moSmtpCliSendDirect.TlsSocket.Cipher.ToString
                            End If
                        Catch ex_sslinfo As Exception
                            oDomain.PstrSSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex_sslinfo.Message)
                        End Try
                    End If
                Catch ex_secure As Exception
                    'starttls has resulted in error: reconnect:
                    Me.moSmtpCliSendDirect.Disconnect()
                    Me.moSmtpCliSendDirect.Connect(strSmtpServer, 25)
                    oDomain.PstrSmtpServer = String.Format("{0} (TLS error: {1})", strSmtpServer, ex_secure.Message)
                End Try


                ' After a working connection, every result of the domain is cleared to OK with
                ' empty text, replacing "499 pending" and errors from earlier hosts. This is what
                ' lets the later only-if-empty update keep individual rejections.
                oDomain.SetRcptToResult(String.Empty, True, False)
                oDomain.PfServerSupportsDSN = C_SmtpClient.SmtpServerSupportsDSN(Me.moSmtpCliSendDirect)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        'return fOK yes/no; note: if failed, strErrMsg is returned; fquitpending = quit requested
        Private Function SendMessageAndDisconnect(ByVal oMsgSendparms As CMsgSendParms, _
                                                  ByVal oDomain As CDomain, _
                                                  ByRef strErrMsg As String, _
                                                  ByRef fExit As Boolean) As Boolean
            ' Sends to all of the domain's recipients in one transaction, then always tries to
            ' disconnect and ignores disconnect errors. On failure the error code follows the
            ' exception: a timeout gives 499, an abort or closed connection gives 499, a dropped
            ' connection gives 494, and no server reply gives 498 with the dialog. Otherwise the
            ' server's own code and text are used.
            fExit = False
            Dim fOK As Boolean = False
            Try
                'send the message:
                oMsgSendparms.M_InitSmtpCli4Msg(Me.moSmtpCliSendDirect)
                ' While this call runs, the RejectedRecipient handler records each rejected
                ' address on moDomain.
                Me.moSmtpCliSendDirect.Send(oMsgSendparms.PMsg, oMsgSendparms.PMailFrom, oDomain.PstrEnvelopetoRcptTos)
                fOK = True
            Catch exSend As Exception
                If (TypeOf (exSend) Is SmtpException) Then
                    Dim oEx As SmtpException = DirectCast(exSend, SmtpException)
                    If oEx.Status = SmtpExceptionStatus.Timeout Then
                        strErrMsg = "499 SMTP timeout error"
                    ElseIf (oEx.Status = SmtpExceptionStatus.OperationAborted Or oEx.Status = SmtpExceptionStatus.ConnectionClosed) Then
                        strErrMsg = "499 send operation has been cancelled by smtp client"
                    ElseIf (Me.moSmtpCliSendDirect.State = SmtpState.Disconnected) Then
                        strErrMsg = "494 Connection was closed by the remote end"
                    ElseIf (oEx.Response Is Nothing) Then
                        strErrMsg = Me.ConstructSmtpErr("498", String.Format("{0} / current smtp dialog: {1} / {2}", oEx.Message, Me.mstrCommandSent, Me.mstrServerResponse), "Rbx")
                    Else
                        ' The server's code and description are only the defaults here; a 4xx or
                        ' 5xx reply captured by ResponseRead takes precedence inside
                        ' ConstructSmtpErr.
                        strErrMsg = Me.ConstructSmtpErr(oEx.Response.Code.ToString.Trim, oEx.Response.Description, "Rbx")
                    End If
                Else
                    Dim strErr As String = exSend.Message
                    If (exSend.InnerException IsNot Nothing) Then
                        strErr += " / " + exSend.InnerException.Message
                    End If
                    strErrMsg = Me.ConstructSmtpErr("495", strErr, "Gen")
                End If
                ' Only recipients without a result are set, so individual rejections already
                ' recorded keep their own server text.
                oDomain.SetRcptToResult(strErrMsg, False, True)
                ' Tells SendToDomain to stop trying further hosts, even though this send failed.
                fExit = True 'quit loop
            End Try

            Try
                'disconnect:
                Me.moSmtpCliSendDirect.Disconnect()
            Catch
            End Try
            Return fOK
        End Function

        '-----------------
        Private Sub moSmtpCliSendDirect_CommandSent(ByVal sender As Object, ByVal e As SmtpCommandSentEventArgs) Handles moSmtpCliSendDirect.CommandSent
            ' Only the most recent command is kept; it appears in the 498 error text.
            Me.mstrCommandSent = e.Command
        End Sub

        Private Sub moSmtpCliSendDirect_RejectedRecipient(ByVal sender As Object, ByVal e As Rebex.Net.SmtpRejectedRecipientEventArgs) Handles moSmtpCliSendDirect.RejectedRecipient
            ' Ignore is set, and the raw reply is stored on the matching recipient of the current
            ' domain, folded into one line.
            e.Ignore = True
            Me.moDomain.SetRcptToResult(e.Recipient, e.Response.Raw, False)
        End Sub

        Private Sub moSmtpCliSendDirect_ResponseRead(ByVal sender As Object, ByVal e As SmtpResponseReadEventArgs) Handles moSmtpCliSendDirect.ResponseRead
            If (String.IsNullOrEmpty(e.Response)) Then Exit Sub
            ' A 250 reply never overwrites a stored 4xx or 5xx reply, so a later OK line cannot
            ' hide the failure that ConstructSmtpErr should report. Any other reply, such as 354
            ' or 221, does replace it.
            If (e.Response.StartsWith("250")) Then
                '250counts with priority: rescue error codes 4xx, 5xx !:
                If Me.mstrServerResponse.StartsWith("4") Then Exit Sub
                If Me.mstrServerResponse.StartsWith("5") Then Exit Sub
            End If
            Me.mstrServerResponse = e.Response
        End Sub

        Private Sub moSmtpCliSendDirect_TransferProgress(ByVal sender As Object, ByVal e As SmtpTransferProgressEventArgs) Handles moSmtpCliSendDirect.TransferProgress
            ' Exceptions from ReportProgress are ignored so that progress reporting never
            ' interrupts the transfer.
            Try
                bGround.ReportProgress(0, New CProgress With {.PenumOp = CProgress.Operation.Progress, .PlngData = e.BytesTransferred})
            Catch
            End Try
        End Sub

    End Class

    'events----------------------------------------------------
    Public Event EConnectDone(ByVal fConnected As Boolean, ByVal strLoginMethod As String, ByVal strMsg As String)
    Public Event ESendMsgDone(ByVal fOK As Boolean, ByVal strErrMsg As String)
    Public Event ERewriteMailHeaders(ByRef strEnvelopeFrom As String, ByRef fEnvelopeFromModified As Boolean, _
                                ByRef strFromHeaderAddr As String, ByRef strFromHeaderDisplayName As String, ByRef fFromHeaderModified As Boolean, _
                                ByRef strReplaceInHdrs As String, ByRef strNewValInHdrs As String)
    Public Event EDataReceived(ByVal strData As String)
    Public Event EDataSent(ByVal strData As String)
    Public Event EDisconnectDone(ByVal fOK As Boolean, ByVal strServerResponse As String)
    Public Event ESendDirectDomainDone(ByVal strDomain As String, ByVal strSmtpServer4Domain As String, ByVal fSuccess As Boolean)
    Public Event ETrace(ByVal strData As String)
    Public Event EProgress(ByVal lngBytesSent As Integer)
    Public Event EDebugMsg(ByVal strDebugText As String, ByVal fAlways As Boolean, ByVal fSetErrFlag As Boolean)
    '-----------------------------------------------------------

    Private moMsgSendParms As CMsgSendParms
    ''' <summary>
    ''' Receives the event trace writer from M_InitSmtpCli when PTraceOption is ToEvent. Its ETrace
    ''' is re-raised as ETrace.
    ''' </summary>
    Private WithEvents moLogWriterEvent As CLannetraLogwriterEvent
    ''' <summary>
    ''' The last relevant relay reply, kept by moSmtpCli_ResponseRead under the same rule that
    ''' 4xx/5xx beats 250. It feeds error texts, P_strServerResponse and the result code chosen in
    ''' RebexSendMsgDone.
    ''' </summary>
    Private mstrServerResponse As String = String.Empty
    ''' <summary>
    ''' Set while M_Disconnect is in progress, so StateChanged does not report the disconnect as
    ''' unexpected.
    ''' </summary>
    Private mfSmtpDisconnectInProgress As Boolean = False
    Private mstrTraceFile As String = String.Empty
    Private menumTraceoption As TraceOption = TraceOption.None
    Private mfEnableChunking As Boolean = True
    ''' <summary>
    ''' The asynchronous completion handlers check this flag to drop their results, or to
    ''' disconnect, instead of raising the usual events.
    ''' </summary>
    Private mfAbortInProgress As Boolean = False
    ''' <summary>
    ''' Set from M_Connect until AsyncConnectDone runs. While it is set, 250 lines are collected
    ''' into mstrEsmtpResponse and disconnects are not reported as unexpected.
    ''' </summary>
    Private mfConnectInProgress As Boolean = False
    ''' <summary>
    ''' Set around the asynchronous login, so CommandSent can read the AUTH mechanism from the
    ''' command.
    ''' </summary>
    Private mfAuthenticationInProgress As Boolean = False
    ''' <summary>
    ''' -1 means no AUTH command has been seen, and -2 means an unrecognised mechanism.
    ''' LoginMethodUsed maps these to "" and "unknown".
    ''' </summary>
    Private mSmtpAuthMethodUsed As SmtpAuthentication = -1
    ''' <summary>
    ''' Collects the 250 lines received while connecting, each followed by CRLF. M_Connect clears
    ''' it.
    ''' </summary>
    Private mstrEsmtpResponse As String = String.Empty
    ''' <summary>
    ''' Created anew by each M_SendDirect. While it is set, M_CloseImmediate and PTraceFileWriteErr
    ''' act on it instead of moSmtpCli.
    ''' </summary>
    Private WithEvents moSendToDomains As CSendToDomains
    ''' <summary>
    ''' The DSN flag from the most recent ESendDirDomainDone, so after several domains it reflects
    ''' the last domain finished.
    ''' </summary>
    Private mfSendDirectsupportsDSN As Boolean = False

    'methods------------------------------------------------
    Public ReadOnly Property PESMTP_DSN() As Boolean
        Get
            ' In direct mode, the answer comes from the worker's last domain. Otherwise it comes
            ' from the relay server's advertised extensions, and a missing client gives False.
            If (Me.mfInSendDirectMode) Then Return Me.mfSendDirectsupportsDSN

            Return C_SmtpClient.SmtpServerSupportsDSN(Me.moSmtpCli)
        End Get
    End Property

    Public ReadOnly Property P_strServerResponse() As String
        Get
            Return Me.mstrServerResponse
        End Get
    End Property

    Public ReadOnly Property PintMaxMessageSize() As Integer
        Get
            ' Returns 0 when the server did not advertise SIZE; otherwise returns the advertised
            ' limit.
            If 0 = (SmtpExtensions.Size And Me.moSmtpCli.SupportedExtensions) Then Return 0
            Return Me.moSmtpCli.MaxMailSize 'max size supported
        End Get
    End Property

    Public ReadOnly Property P_strEsmtpResponse() As String
        Get
            Return Me.mstrEsmtpResponse
        End Get
    End Property

    Public ReadOnly Property P_AuthMethodUsed() As LannetraSmtpAuthentication
        Get
            ' Returns the stored number as the COM-facing enum: -1 until an AUTH command is seen,
            ' and -2 for an unrecognised mechanism.
            Return Me.mSmtpAuthMethodUsed
        End Get
    End Property

    Private ReadOnly Property PfCheckMakeUniqueTag() As Boolean
        Get
            ' Tag handling is active whenever PstrMakeUniqueTag is non-empty.
            Return Not String.IsNullOrEmpty(Me.mstrMakeUniqueTag)
        End Get
    End Property

    Private mstrMakeUniqueTag As String = String.Empty
    ''' <summary>
    ''' The tag text searched for in addresses, for example "+". CheckAndRemoveMakeUniqueTag removes
    ''' the tag and its value up to the "@".
    ''' </summary>
    Public Property PstrMakeUniqueTag() As String
        Get
            Return Me.mstrMakeUniqueTag
        End Get
        Set(ByVal Value As String)
            Me.mstrMakeUniqueTag = Value
        End Set
    End Property

    Private mfMakeUniqueTagCheckInSenderDomainOnly As Boolean = True
    ''' <summary>
    ''' When True, a tag is removed only if the address's domain matches the domain of the From
    ''' header address, as checked by IsSameDomain.
    ''' </summary>
    Public Property PfMakeUniqueTagCheckInSenderDomainOnly() As Boolean
        Get
            Return Me.mfMakeUniqueTagCheckInSenderDomainOnly
        End Get
        Set(ByVal Value As Boolean)
            Me.mfMakeUniqueTagCheckInSenderDomainOnly = Value
        End Set
    End Property

    Private mfRewriteFromDisplayname As Boolean = False
    ''' <summary>
    ''' This only decides, together with the tag, whether MessageHeaderTasks runs and raises
    ''' ERewriteMailHeaders. The new display name comes from that event's handler.
    ''' </summary>
    Public Property PfRewriteFromDisplayname() As Boolean
        Get
            Return Me.mfRewriteFromDisplayname
        End Get
        Set(ByVal Value As Boolean)
            Me.mfRewriteFromDisplayname = Value
        End Set
    End Property


    Public ReadOnly Property PHasInvalidRecips() As Boolean
        Get
            ' These four results describe the last message and read moMsgSendParms, which
            ' M_Connect or M_SendDirect creates.
            Return Me.moMsgSendParms.PHasInvalidRecipients
        End Get
    End Property

    Public ReadOnly Property PHasValidRecips() As Boolean
        Get
            Return Me.moMsgSendParms.PHasValidRecipients
        End Get
    End Property

    Public ReadOnly Property ParrRctpToResults() As String()
        Get
            Return Me.moMsgSendParms.ParrRcptToResults
        End Get
    End Property

    Public ReadOnly Property PstrValidRecipients() As String
        Get
            Return Me.moMsgSendParms.PstrValidRecips
        End Get
    End Property

    ''' <summary>
    ''' Copied into the message settings on each M_Send and M_SendDirect, so a change takes effect
    ''' with the next send.
    ''' </summary>
    Public Property PfEnableChunking() As Boolean
        Get
            Return Me.mfEnableChunking
        End Get
        Set(ByVal Value As Boolean)
            Me.mfEnableChunking = Value
        End Set
    End Property

    Private mfSslAllowAllSuites As Boolean
    ''' <summary>
    ''' Only M_Connect passes this to SmtpSettingsFromSslOption; direct sends pass False.
    ''' </summary>
    Public Property PSslAllowAllSuites() As Boolean
        Get
            Return mfSslAllowAllSuites
        End Get
        Set(ByVal Value As Boolean)
            mfSslAllowAllSuites = Value
        End Set
    End Property

    Private mfSslAllowAllVersions As Boolean
    Public Property PSslAllowAllVersions() As Boolean
        Get
            Return mfSslAllowAllVersions
        End Get
        Set(ByVal Value As Boolean)
            mfSslAllowAllVersions = Value
        End Set
    End Property

    Private mstrSmtpSSLConnectionInfo As String = String.Empty
    Public ReadOnly Property PSmtpSSLConnectionInfo() As String
        Get
            ' Filled in AsyncConnectDone with the relay connection's cipher text, or with a "Could
            ' not get SSL connection info" message; cleared by M_Connect.
            Return mstrSmtpSSLConnectionInfo
        End Get
    End Property

    Public Property PTraceOption() As TraceOption
        Get
            ' Read by M_Connect and M_SendDirect. M_SendDirect changes ToEvent to None on this
            ' object, and that change persists for later calls.
            Return Me.menumTraceoption
        End Get
        Set(ByVal Value As TraceOption)
            Me.menumTraceoption = Value
        End Set
    End Property

    Public Property PTraceFile() As String
        Get
            Return Me.mstrTraceFile
        End Get
        Set(ByVal Value As String)
            Me.mstrTraceFile = Value
        End Set
    End Property

    Public ReadOnly Property PTraceFileWriteErr() As String
        Get
            ' Once M_SendDirect has run, this reports the direct-send client's writer error.
            ' Otherwise it reports the relay client's cleartext writer error, or an empty string.
            If Not Me.moSendToDomains Is Nothing Then Return Me.moSendToDomains.PTraceFileWriteErr

            If Not ((Me.moSmtpCli Is Nothing) OrElse (Not TypeOf (Me.moSmtpCli.LogWriter) Is CLannetraLogwriterClear)) Then
                Return DirectCast(Me.moSmtpCli.LogWriter, CLannetraLogwriterClear).P_strErrMsg
            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property P_strServer() As String
        Get
            Return Me.mstrServer
        End Get
    End Property

    Public ReadOnly Property P_SmtpState() As enumSmtpState
        Get
            Dim enumMysmtpState As enumSmtpState = Nothing
            ' Collapses Rebex states into three values. Disconnected, Disposed and Connecting map
            ' to ESMTP_Disconnected; Sending and Transferring map to ESMTP_DataTransfert;
            ' Processing, Reading and Ready map to ESMTP_Connected. Any other state returns 0,
            ' which is also ESMTP_Disconnected.
            Select Case moSmtpCli.State
                Case SmtpState.Disconnected, SmtpState.Disposed
                    Return enumSmtpState.ESMTP_Disconnected
                Case SmtpState.Connecting
                    Return enumSmtpState.ESMTP_Disconnected
                Case SmtpState.Sending, SmtpState.Transferring
                    Return enumSmtpState.ESMTP_DataTransfert
                Case SmtpState.Processing
                    Return enumSmtpState.ESMTP_Connected
                Case SmtpState.Reading
                    Return enumSmtpState.ESMTP_Connected
                Case SmtpState.Ready
                    Return enumSmtpState.ESMTP_Connected
            End Select
            Return enumMysmtpState
        End Get
    End Property

    Public ReadOnly Property P_IsConnected() As Boolean
        Get
            Try
                ' Any exception from CheckConnectionState counts as not connected.
                moSmtpCli.CheckConnectionState()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
#Region "domain lookup"
    ''' <summary>
    ''' First asks for MX hosts, using the system's DNS servers with a 10-second timeout. If none
    ''' are found, an address lookup of the domain itself is tried, and the domain name becomes the
    ''' single host. Returns True when at least one host was found. A HostNotFound socket error
    ''' leaves strErrMsg empty; other errors put a "[sockEx]", "[Ex (dns)]", "[DnsEx]" or "[Ex]"
    ''' text there.
    ''' </summary>
    Private Shared Function ResolveDomain(ByVal strDomain As String, _
                                          ByRef arrSmtpServers As String(), _
                                          ByVal fDiagnosticErrMsg As Boolean, _
                                          ByRef strErrMsg As String) As Boolean
        strErrMsg = String.Empty
        Try
            'try mx record:
            Dim arrDNSServers() As String = Rebex.Net.DnsClient.GetDnsList()
            Dim oResolverMX As New Rebex.Net.MXResolver(arrDNSServers)
            oResolverMX.Timeout = 10000
            arrSmtpServers = oResolverMX.Resolve(strDomain)
            If arrSmtpServers.Length = 0 Then
                Try
                    'domain could not be resolved via mx record - try the common name:
                    Dim ipHostEntry As System.Net.IPHostEntry
                    ipHostEntry = System.Net.Dns.GetHostEntry(strDomain)
                    If Not IsNothing(ipHostEntry) AndAlso Not IsNothing(ipHostEntry.AddressList) AndAlso ipHostEntry.AddressList.Length > 0 Then
                        arrSmtpServers = New String() {strDomain}
                    End If
                Catch ex_withoutmx As System.Net.Sockets.SocketException
                    'ignore host not found (arrSmtpServers.length remains 0)
                    Select Case ex_withoutmx.SocketErrorCode
                        Case System.Net.Sockets.SocketError.HostNotFound
                        Case Else
                            strErrMsg = String.Format("[sockEx] {0}", ex_withoutmx.Message)
                    End Select
                Catch ex_withoutmx As Exception
                    strErrMsg = String.Format("[Ex (dns)] {0}", ex_withoutmx.Message)
                End Try
            End If
            'mx record or common name: mx servers entries found?
            Return (arrSmtpServers.Length > 0)
        Catch ex As Rebex.Net.DnsException
            strErrMsg = String.Format("[DnsEx] {0} (dnsEx.status = {1})", ex.Message, ex.Status.ToString)
            ' A resolver failure, including a timeout, returns False with a text, and SendToDomain
            ' stores that text as a 497 result.
            Return False 'Dns error - treat timeouts the same as "no mx record"
        Catch ex As Exception
            strErrMsg = String.Format("[Ex] {0}", ex.Message)
            Return False
        End Try

    End Function

    Public Function M_ResolveDomain(ByVal strDomain As String, _
                                    <MarshalAs(UnmanagedType.SafeArray)> ByRef arrSmtpServers As String(), _
                                    ByRef strErrMsg As String) As Boolean
        ' An empty domain returns False with an empty error text, without a lookup, and
        ' arrSmtpServers is left as passed in.
        If String.IsNullOrEmpty(strDomain) Then
            strErrMsg = String.Empty
            Return False
        End If
        Return ResolveDomain(strDomain, arrSmtpServers, True, strErrMsg)
    End Function
#End Region

    'convert a list of CEnvelopeRcptTo into a comma separated string of the SMTP e-mail addresses
    Private Shared Function MakeCommaSeparatedListOfRecipients(ByVal listEnvelopeRctpTos As List(Of CEnvelopeRcptTo)) As String
        ' Appends each stored address followed by a comma, then trims commas at both ends.
        ' {"<a@x>", "<b@y>"} gives "<a@x>,<b@y>", and an empty list gives "".
        Dim strCommaListOfRecipients As String = String.Empty
        For Each oEnvRctpTo As CEnvelopeRcptTo In listEnvelopeRctpTos
            strCommaListOfRecipients += oEnvRctpTo.PstrAddrSmtp + ","
        Next
        Return strCommaListOfRecipients.Trim(","c)
    End Function

    Private Shared Function Token(ByRef pstrLine As String, ByVal pstrSearch As String, ByVal intComparemethod As CompareMethod) As String
        Dim lngPos As Integer
        Dim lngLenSearch As Integer
        lngLenSearch = Len(pstrSearch)
        lngPos = InStr(1, pstrLine, pstrSearch, intComparemethod)
        If lngPos > 0 Then
            Token = Left$(pstrLine, lngPos - 1)
            pstrLine = Mid$(pstrLine, lngPos + lngLenSearch)
        Else
            Token = pstrLine
            pstrLine = String.Empty
        End If
    End Function

    Private Shared Function Token(ByRef pstrLine As String, ByVal pstrSearch As String) As String
        Return Token(pstrLine, pstrSearch, CompareMethod.Binary)
    End Function


    Private Shared Function ReplCrLf(ByVal strIn As String) As String
        If String.IsNullOrEmpty(strIn) Then Return strIn
        ' Only CRLF pairs are replaced, so a lone LF stays in the text.
        Return strIn.Replace(vbCrLf, " ")   'consider multiline response
    End Function

    Private Shared Function CleanMultilineErrMsg(ByVal strErrMsg As String) As String
        'turn smtp multiline respones into 1 line for display:
        If String.IsNullOrEmpty(strErrMsg) OrElse strErrMsg.Length <= 4 Then Return ReplCrLf(strErrMsg)
        If (strErrMsg(0) = "4"c Or strErrMsg(0) = "5"c) And strErrMsg(3) = "-"c Then
            Dim strOurLineEnd As String = vbCrLf + strErrMsg.Substring(0, 3) + " "
            Return strErrMsg.Replace(strOurLineEnd, String.Empty)
        Else
            Return ReplCrLf(strErrMsg)
        End If
    End Function

    Friend Shared Function SmtpExceptionErrMsg(ByVal ex As Exception, _
                                               ByVal strFunction As String, _
                                               ByVal strServerResponse As String, _
                                               ByRef fTimeout As Boolean) As String
        ' Formats an error as "message (function, Rbx)" for Rebex SMTP exceptions and "message
        ' (function, Gen)" for others. A timeout appends the server reply as "message / reply
        ' (function, Rbx)" and sets fTimeout. An AsyncError uses the inner exception's message,
        ' prefixed with "AsyncError:", when one exists.
        fTimeout = False
        If TypeOf (ex) Is Rebex.Net.SmtpException Then
            Dim oEx As Rebex.Net.SmtpException = DirectCast(ex, Rebex.Net.SmtpException)
            If (oEx.Status = SmtpExceptionStatus.Timeout) Then
                SmtpExceptionErrMsg = String.Format("{0} / {1} ({2}, Rbx)", ex.Message, strServerResponse, strFunction)
                fTimeout = True
            ElseIf (oEx.Status = SmtpExceptionStatus.AsyncError) Then
                'take the user friendly message of the innerexception:
                If (oEx.InnerException Is Nothing) Then
                    SmtpExceptionErrMsg = String.Format("{0} ({1}, Rbx)", C_SmtpClient.ReplCrLf(ex.Message), strFunction)
                Else
                    SmtpExceptionErrMsg = String.Format("AsyncError: {0} ({1}, Rbx)", C_SmtpClient.ReplCrLf(ex.InnerException.Message), strFunction)
                End If
            Else
                SmtpExceptionErrMsg = String.Format("{0} ({1}, Rbx)", C_SmtpClient.ReplCrLf(ex.Message), strFunction)
            End If
        Else
            SmtpExceptionErrMsg = String.Format("{0} ({1}, Gen)", C_SmtpClient.ReplCrLf(ex.Message), strFunction)
        End If
    End Function

    Private Function EsmtpRemoveAnyParms(ByVal strMailFrom As String) As String
        ' Keeps the address up to and including the first ">". "<a@b> RET=HDRS" gives "<a@b>".
        ' Without a ">", Token returns the whole text, which does not start with "<" and is
        ' returned unchanged.
        Dim strAddr As String = Token(strMailFrom, ">")
        If 0 = StrComp(Left(Trim(strAddr), 1), "<", CompareMethod.Binary) Then strAddr += ">"
        Return strAddr
    End Function

    Private Function EsmtpGetParmValue(ByVal strLine As String, ByVal strKW As String) As String
        ' Needs a space before the keyword, and matches the keyword case-insensitively. For "<a@b>
        ' RET=HDRS ENVID=x1" and "RET", the line after the keyword is "HDRS ENVID=x1", and the
        ' value up to the next space is "HDRS". When the keyword is missing, Token empties the
        ' line and the result is an empty string.
        Dim strBeforeKW As String = Token(strLine, " " + strKW + "=", CompareMethod.Text)
        If Len(strLine) > 0 Then Return Token(strLine, " ")
        Return String.Empty
    End Function

    Private Function EsmtpRemoveParm(ByVal strLine As String, ByVal strKW As String) As String
        ' Removes one keyword and its value and keeps the rest. For "<a> RET=HDRS ENVID=x" and
        ' "RET", the head is "<a>", Token drops "HDRS", and the result is "<a> ENVID=x".
        Dim strResult As String = Token(strLine, " " + strKW + "=", CompareMethod.Text)
        If Len(strLine) > 0 Then
            Token(strLine, " ")
            If Len(strLine) > 0 Then strResult = strResult + " " + strLine
        End If
        Return strResult
    End Function

    Private Sub moSmtpCli_CommandSent(ByVal sender As Object, ByVal e As Rebex.Net.SmtpCommandSentEventArgs) Handles moSmtpCli.CommandSent
        ' Every command is forwarded as EDataSent. During login the command is also inspected for
        ' the AUTH mechanism.
        RaiseEvent EDataSent(e.Command)
        If (Me.mfAuthenticationInProgress) Then
            Me.GetAuthenticationMethod(e.Command)
        End If
    End Sub

    Private Sub moSmtpCli_ResponseRead(ByVal sender As Object, ByVal e As Rebex.Net.SmtpResponseReadEventArgs) Handles moSmtpCli.ResponseRead
        RaiseEvent EDataReceived(e.Response)
        If (String.IsNullOrEmpty(e.Response)) Then Exit Sub
        ' While connecting, every 250 reply is appended to mstrEsmtpResponse, building up the EHLO
        ' answer for P_strEsmtpResponse.
        If (Me.mfConnectInProgress AndAlso e.Response.StartsWith("250")) Then Me.mstrEsmtpResponse += e.Response + vbCrLf
        If (e.Response.StartsWith("250")) Then
            '250counts with priority: rescue error codes 4xx, 5xx !:
            If Me.mstrServerResponse.StartsWith("4") Then Exit Sub
            If Me.mstrServerResponse.StartsWith("5") Then Exit Sub
        End If
        Me.mstrServerResponse = e.Response
    End Sub

    Private Function GetServerResponseCode() As Integer
        ' Parses the first three characters of the stored reply: "552 too big" gives 552. An
        ' empty, short or non-numeric reply gives 0.
        Dim intSmtpCode As Integer = 0
        If (Not String.IsNullOrEmpty(Me.mstrServerResponse)) AndAlso (Me.mstrServerResponse.Length >= 3) Then
            Dim strCode As String = Me.mstrServerResponse.Substring(0, 3)
            If Not Integer.TryParse(strCode, intSmtpCode) Then intSmtpCode = 0
        End If
        Return intSmtpCode
    End Function

    Private Sub moSmtpCli_TransferProgress(ByVal sender As Object, ByVal e As Rebex.Net.SmtpTransferProgressEventArgs) Handles moSmtpCli.TransferProgress
        ' EProgress takes an Integer, so larger byte counts are clamped to Integer.MaxValue.
        If e.BytesTransferred <= Integer.MaxValue Then
            RaiseEvent EProgress(CInt(e.BytesTransferred))
        Else
            RaiseEvent EProgress(Integer.MaxValue)
        End If
    End Sub

    Private Sub moSmtpCli_StateChanged(ByVal sender As Object, ByVal e As Rebex.Net.SmtpStateChangedEventArgs) Handles moSmtpCli.StateChanged
        ' Reports a drop to Disconnected as unexpected, with the error flag set, unless the
        ' previous state was Disconnected or Connecting or a connect or disconnect is in progress.
        ' The last server reply is included with its CRLF pairs removed, or "(not available)" when
        ' there is none.
        Select Case e.NewState
            Case SmtpState.Disconnected
                Select Case e.OldState
                    Case SmtpState.Disconnected, SmtpState.Connecting
                    Case Else
                        If Not (Me.mfSmtpDisconnectInProgress) And Not (Me.mfConnectInProgress) Then
                            Dim strErr As String = "(not available)"
                            If Not (String.IsNullOrEmpty(Me.mstrServerResponse)) Then strErr = Replace(Me.mstrServerResponse, vbCrLf, String.Empty, 1, -1, CompareMethod.Binary)
                            RaiseEvent EDebugMsg(String.Format("Unexpected disconnection. Last server reply: {0}", strErr), True, True)
                        End If
                End Select
        End Select

    End Sub

    Private Shared Function SmtpServerSupportsDSN(ByVal oSmtpCli As Smtp) As Boolean
        If oSmtpCli Is Nothing Then Return False
        ' True exactly when the DSN bit is among the advertised extensions.
        Return Not ((SmtpExtensions.Dsn And oSmtpCli.SupportedExtensions) <> SmtpExtensions.Dsn)
    End Function

    'make-unique tags:
    Private Function CheckForIllegalCharsInTag(ByVal strTagVal As String) As Boolean
        'tag must not contain scripting code (there is no reason for any "special" char types to be contained in a make unique tag):
        '"A-Z", "a-z", "0-9", "#", "-", "_", "."
        Dim lngCharVal As Integer
        ' Accepts only ASCII digits (48–57), upper- and lower-case letters (65–90, 97–122) and the
        ' characters ".", "-", "_" and "#" (46, 45, 95, 35). An empty value passes, because the
        ' loop body never runs.
        For i As Integer = 1 To Len(strTagVal)
            lngCharVal = Asc(Mid$(strTagVal, i, 1))
            Select Case lngCharVal
                Case 48 To 57
                Case 65 To 90
                Case 97 To 122
                Case 46, 45, 95, 35
                Case Else : Return False    'illegal char in tag value
            End Select
        Next
        Return True
    End Function

    Private Function IsSameDomain(ByVal lngAtPos As Integer, _
                                  ByVal strAddr As String, _
                                  ByVal strAddrForDomain As String) As Boolean
        Dim strDomain As String = strAddrForDomain
        Token(strDomain, "@")
        If lngAtPos + Len(strDomain) > Len(strAddr) Then Return False
        Dim strTest As String = Mid$(strAddr, lngAtPos + 1, Len(strDomain))
        Return (0 = StrComp(strDomain, strTest, vbTextCompare))
    End Function

    Private Function CheckAndRemoveMakeUniqueTag(ByVal strTag As String, _
                                                 ByVal fInSenderDomainOnly As Boolean, _
                                                 ByRef strAddr As String, _
                                                 ByVal strAddrForDomain As String) As Boolean
        Dim lngPosTagStart As Integer, lngPosStartOfDomain As Integer, fOK As Boolean, strTagVal As String
        If Len(strTag) = 0 Then Return False
        '(1) TAG MUST EXIST
        lngPosTagStart = InStr(1, strAddr, strTag)
        If lngPosTagStart <= 0 Then Return False
        '(2) TAG MUST BE FOLLOWED BY AN "@" sign (and start pos of dommain name must be > start pos of tag
        lngPosStartOfDomain = InStr(lngPosTagStart, strAddr, "@")
        ' The "@" search starts at the tag's own position, so a tag that itself begins with "@"
        ' finds that same position and is rejected. A value longer than 10 characters between the
        ' tag and the "@" is also rejected on the next line.
        If lngPosStartOfDomain <= 0 Or lngPosStartOfDomain <= lngPosTagStart Then Return False
        'the tag value must be <= 10 chars
        If ((lngPosStartOfDomain - lngPosTagStart - Len(strTag)) > 10) Then Return False
        '(3) TAG MUST NOT CONTAIN EXECUTABLE CODE ("<" and ">" signs)
        strTagVal = Mid$(strAddr, lngPosTagStart + Len(strTag), lngPosStartOfDomain - lngPosTagStart - Len(strTag))
        fOK = True
        If fOK Then fOK = CheckForIllegalCharsInTag(strTagVal)
        If fOK And fInSenderDomainOnly Then fOK = IsSameDomain(lngPosStartOfDomain, strAddr, strAddrForDomain)
        'all tests passed - remove tag:
        If fOK Then strAddr = Left$(strAddr, lngPosTagStart - 1) & Right$(strAddr, Len(strAddr) - lngPosStartOfDomain + 1)
        Return fOK
    End Function

    Public Sub New()
        Me.Create_object()
    End Sub

    Private Sub Create_object()
        moSmtpCli = New Smtp
        ' Lets the client send an empty MAIL FROM sender.
        moSmtpCli.Settings.AllowNullSender = True
        Me.mfSmtpDisconnectInProgress = False
    End Sub

    Private Sub GetAuthenticationMethod(ByVal strCommandSent As String)
        If strCommandSent.StartsWith("AUTH ") Then
            ' Reads the mechanism name after "AUTH ", up to the next space or the end of the
            ' command. "AUTH PLAIN xyz" finds a space at 10 and gives "PLAIN"; "AUTH LOGIN" has no
            ' further space and also gives "LOGIN". Commands not starting with "AUTH " leave the
            ' stored value as it is.
            Dim intIndex As Integer = strCommandSent.IndexOf(" "c, 5)
            If (intIndex < 0) Then intIndex = strCommandSent.Length
            Dim strMechanism As String = strCommandSent.Substring(5, intIndex - 5)
            Select Case strMechanism
                Case "CRAM-MD5" : Me.mSmtpAuthMethodUsed = SmtpAuthentication.CramMD5
                Case "DIGEST-MD5" : Me.mSmtpAuthMethodUsed = SmtpAuthentication.DigestMD5
                Case "PLAIN" : Me.mSmtpAuthMethodUsed = SmtpAuthentication.Plain
                Case "LOGIN" : Me.mSmtpAuthMethodUsed = SmtpAuthentication.Login
                Case "NTLM" : Me.mSmtpAuthMethodUsed = SmtpAuthentication.Ntlm
                Case "GSSAPI" : Me.mSmtpAuthMethodUsed = SmtpAuthentication.GssApi
                Case Else : Me.mSmtpAuthMethodUsed = -2
            End Select
        End If
    End Sub

#Region "connect/login"
    ''' <summary>
    ''' Starts an asynchronous connect and returns True once it has begun; the outcome arrives
    ''' through EConnectDone from AsyncConnectDone or LoginDone. It returns False immediately when a
    ''' login is required but no user name is given, or when BeginConnect throws. Each call replaces
    ''' moMsgSendParms with fresh connection settings, so M_Send results always refer to the latest
    ''' connection.
    ''' </summary>
    Public Function M_Connect(ByVal strHeloDomain As String, _
                              ByVal strServer As String, _
                              ByVal intPort As Integer, _
                              ByVal enuSSLOption As SSLOption, _
                              ByVal strLogin As String, _
                              ByVal strPwd As String, _
                              ByVal enumAuth As LannetraSmtpAuthentication, _
                              ByVal intTimeout_secs As Integer, _
                              ByRef strErrMsg As String) As Boolean

        'login/pwd: a login is required unless enumAuth = LannetraSmtpAuthentication.None
        Me.mfInSendDirectMode = False
        Dim oSmtpParms As New CSmtpParms(String.Empty, String.Empty, False)
        ' A client disposed by an earlier disconnect or close is replaced here, so the object can
        ' connect again.
        If (Me.moSmtpCli Is Nothing) OrElse (Me.moSmtpCli.State = SmtpState.Disposed) Then
            Me.moSmtpCli = Nothing
            Create_object()
        End If
        Me.moMsgSendParms = Nothing
        moMsgSendParms = New CMsgSendParms
        moMsgSendParms.PintTimeoutNormal_secs = intTimeout_secs
        moMsgSendParms.PstrHeloDomain = strHeloDomain
        moMsgSendParms.PenumTraceOption = menumTraceoption
        moMsgSendParms.PstrTraceFile = mstrTraceFile
        moMsgSendParms.PenuSSLOption = enuSSLOption
        Me.mfAbortInProgress = False
        Me.moMsgSendParms.M_InitSmtpCli(Me.moSmtpCli, Me.moLogWriterEvent)
        Me.mstrServer = strServer
        Me.mintPort = intPort

        ' With authentication None, the login stays empty and AsyncConnectDone skips the login
        ' step. Any other value requires a user name and is passed to BeginLogin.
        If (enumAuth = LannetraSmtpAuthentication.None) Then
            oSmtpParms.PstrLogin = String.Empty
            oSmtpParms.PstrPwd = String.Empty
            oSmtpParms.PenumSmtpAuth = SmtpAuthentication.Auto
        Else
            If String.IsNullOrEmpty(strLogin) Then
                strErrMsg = "Connect/Sync: Username required for login"
                Return False
            End If
            oSmtpParms.PstrLogin = strLogin
            oSmtpParms.PstrPwd = strPwd
            oSmtpParms.PenumSmtpAuth = enumAuth
        End If
        Me.mfConnectInProgress = True
        Me.mfAuthenticationInProgress = False
        Me.mstrEsmtpResponse = String.Empty
        Me.mstrSmtpSSLConnectionInfo = String.Empty

        Dim enumRebexSslMode As SslMode = SslMode.None
        ' Turns the SSL option and the allow-all properties into client settings and the SslMode
        ' that BeginConnect uses.
        C_TalneFen.SmtpSettingsFromSslOption(enuSSLOption, oSmtpParms, enumRebexSslMode, strErrMsg, Me.moSmtpCli.Settings, PSslAllowAllSuites, PSslAllowAllVersions)

        Try
            Dim ar As System.IAsyncResult = Rebex.Legacy.SmtpExtensions.BeginConnect(Me.moSmtpCli, Me.mstrServer, Me.mintPort, enumRebexSslMode, New AsyncCallback(AddressOf AsyncConnectDone), oSmtpParms)
            Return True
        Catch ex As Exception
            Me.mfConnectInProgress = False
            strErrMsg = C_SmtpClient.SmtpExceptionErrMsg(ex, "Connect/Sync", Me.mstrServerResponse, Nothing)
            Return False
        End Try
    End Function

    Private Sub AsyncConnectDone(ByVal asyncResult As System.IAsyncResult)
        ' The cipher is read before EndConnect, so mstrSmtpSSLConnectionInfo is filled even when
        ' the connect then fails. After a failed connect, EConnectDone(False) is raised unless an
        ' abort is in progress. Otherwise the login is started, or LoginDone is called directly
        ' when no login is set.
        Dim oSmtpParms As CSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Me.mfConnectInProgress = False
        Try
            If (Me.moSmtpCli.TlsSocket IsNot Nothing AndAlso Me.moSmtpCli.TlsSocket.Cipher IsNot Nothing) Then
                mstrSmtpSSLConnectionInfo = Me.moSmtpCli.TlsSocket.Cipher.ToString
            End If
        Catch ex As Exception
            mstrSmtpSSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
        End Try
        Try
            oSmtpParms.PWelcome = Rebex.Legacy.SmtpExtensions.EndConnect(Me.moSmtpCli, asyncResult)
            If Not String.IsNullOrEmpty(oSmtpParms.PstrSslCertCheckResult) Then RaiseEvent EDebugMsg(oSmtpParms.PstrSslCertCheckResult, True, False)
        Catch ex_endconn As Exception
            If Me.mfAbortInProgress Then Exit Sub
            RaiseEvent EConnectDone(False, String.Empty, _
                C_SmtpClient.SmtpExceptionErrMsg(ex_endconn, "Connect", Me.mstrServerResponse, Nothing))
            Exit Sub
        End Try
        'login: 
        Try
            ' With no login, LoginDone is called at once, and it raises EConnectDone(True) with
            ' the last reply.
            If (String.IsNullOrEmpty(oSmtpParms.PstrLogin)) Then LoginDone(oSmtpParms, Nothing) : Exit Sub
            Me.mfAuthenticationInProgress = True
            Dim ar As System.IAsyncResult = Rebex.Legacy.SmtpExtensions.BeginLogin(Me.moSmtpCli, oSmtpParms.PstrLogin, oSmtpParms.PstrPwd, oSmtpParms.PenumSmtpAuth, New AsyncCallback(AddressOf AsyncLogindone), oSmtpParms)
        Catch ex_login As Exception
            Me.mfAuthenticationInProgress = False
            If Me.mfAbortInProgress Then Exit Sub
            RaiseEvent EConnectDone(False, String.Empty, _
                C_SmtpClient.SmtpExceptionErrMsg(ex_login, "Login/Sync", Me.mstrServerResponse, Nothing))
        End Try
    End Sub

    Private Function LoginMethodUsed() As String
        ' Maps the stored method to text: -2 gives "unknown", -1 gives an empty string, and other
        ' values give the enum name.
        Select Case CInt(mSmtpAuthMethodUsed)
            Case -2 : Return "unknown"
            Case -1 : Return String.Empty
            Case Else : Return Me.mSmtpAuthMethodUsed.ToString
        End Select
    End Function


    Private Sub LoginDone(ByVal oSmtpParms As CSmtpParms, ByVal ex As Exception)
        ' Raises EConnectDone with success when no exception is passed and failure otherwise, both
        ' times including the method text. Nothing is raised while an abort is in progress.
        If Me.mfAbortInProgress Then Exit Sub
        'no ex = login successfull
        Dim strErrMsg As String = Nothing
        If ex Is Nothing Then
            RaiseEvent EConnectDone(True, Me.LoginMethodUsed, Me.mstrServerResponse)
        Else
            RaiseEvent EConnectDone(False, Me.LoginMethodUsed, C_SmtpClient.SmtpExceptionErrMsg(ex, "Connect/LoginDone", Me.mstrServerResponse, Nothing))
        End If
    End Sub

    Private Sub AsyncLogindone(ByVal asyncResult As System.IAsyncResult)
        ' The authentication flag is cleared before EndLogin, so no further commands are inspected
        ' for AUTH.
        Me.mfAuthenticationInProgress = False
        Dim oSmtpParms As CSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Try
            Rebex.Legacy.SmtpExtensions.EndLogin(Me.moSmtpCli, asyncResult)
            LoginDone(oSmtpParms, Nothing)
        Catch ex As Exception
            LoginDone(oSmtpParms, ex)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Returns True once the asynchronous disconnect has started; AsyncDisconnectDone then always
    ''' raises EDisconnectDone. If BeginDisconnect throws, the client is disposed at once, False is
    ''' returned, and no event follows.
    ''' </summary>
    Public Function M_Disconnect(ByRef strErrMsg As String) As Boolean
        'start disconnect async:
        Dim oSmtpParms As New CSmtpParms
        Me.mfSmtpDisconnectInProgress = True
        Me.mfAbortInProgress = False
        Try
            Dim ar As System.IAsyncResult = Rebex.Legacy.SmtpExtensions.BeginDisconnect(Me.moSmtpCli, New AsyncCallback(AddressOf AsyncDisconnectDone), Nothing)
            strErrMsg = String.Empty
            Return True
        Catch ex_disconnect As Exception
            strErrMsg = C_SmtpClient.SmtpExceptionErrMsg(ex_disconnect, "Disconnect", Me.mstrServerResponse, Nothing)
            Try
                Me.moSmtpCli.Dispose()
            Catch
            End Try
            Return False
        End Try
    End Function

    '(disconnect completed: event will be raised in any case)
    Private Sub AsyncDisconnectDone(ByVal asyncResult As System.IAsyncResult)
        ' M_Disconnect passes no state, so oSmtpParms is Nothing here. On success, the text passed
        ' to EDisconnectDone is the string returned by EndDisconnect.
        Dim oSmtpParms As CSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Dim strErrMsg As String
        Dim fOk As Boolean = False
        Try
            strErrMsg = Rebex.Legacy.SmtpExtensions.EndDisconnect(Me.moSmtpCli, asyncResult)
            fOk = True
        Catch ex As Exception
            'async error (exception): report failure:
            strErrMsg = C_SmtpClient.SmtpExceptionErrMsg(ex, "Disconnect", Me.mstrServerResponse, Nothing)
        End Try
        'disposed before the event: a connect that the event lets go on makes a new object
        Me.mfSmtpDisconnectInProgress = False
        Try : Me.moSmtpCli.Dispose() : Catch : End Try
        Try
            RaiseEvent EDisconnectDone(fOk, strErrMsg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When a direct-send worker object exists, only that worker is stopped. Otherwise the relay
    ''' client is disposed; if it was sending, the stored reply becomes a 499 cancellation text
    ''' first. RebexSendMsgDone then finds the client disposed and reports 498 results.
    ''' </summary>
    Public Sub M_CloseImmediate()
        If Not Me.moSendToDomains Is Nothing Then
            Me.moSendToDomains.M_SendToDomainsStop()
            Exit Sub
        End If

        If (Me.moSmtpCli.State = SmtpState.Sending) Then Me.mstrServerResponse = "499 send mail operation has been cancelled by smtp client"
        Me.moSmtpCli.Dispose()  'kill available
    End Sub

    Private Sub ParseAndCleanEnvelopeFrom(ByVal strEnvelopeFrom As String, ByVal oMsgSendParms As CMsgSendParms)
        ' Only a RET value present in the sender text changes the DSN method: HDRS gives
        ' HeadersOnly, FULL gives FullMessage, and anything else gives None. For example "<a@b>
        ' RET=FULL ENVID=q1" gives FullMessage, envelope ID "q1" and sender "<a@b>".
        Dim strEnvFrom As String = Me.EsmtpGetParmValue(strEnvelopeFrom, "RET")
        If Not (String.IsNullOrEmpty(strEnvFrom)) Then
            If 0 = String.Compare(strEnvFrom, "HDRS", True) Then
                oMsgSendParms.PsmtpCliDSNOrigMsgMethod = DeliveryStatusNotificationOriginalMessageMethod.HeadersOnly
            ElseIf 0 = String.Compare(strEnvFrom, "FULL", True) Then
                oMsgSendParms.PsmtpCliDSNOrigMsgMethod = DeliveryStatusNotificationOriginalMessageMethod.FullMessage
            Else
                oMsgSendParms.PsmtpCliDSNOrigMsgMethod = DeliveryStatusNotificationOriginalMessageMethod.None
            End If
        End If
        Try : oMsgSendParms.PMsg.EnvelopeId = Me.EsmtpGetParmValue(strEnvelopeFrom, "ENVID") : Catch : End Try
        oMsgSendParms.PMailFrom = Me.EsmtpRemoveAnyParms(strEnvelopeFrom)
    End Sub

    'return object CEnvelopeRcptTo with .pstraddrsmtp cleaned up
    'also notify is set to true if setting is supported AND required
    'set the smtpclientdsn object (should be empty, i.e. = none):
    Private Function ParseAndCleanRcptTo(ByRef oSmtpCliDSN As DeliveryStatusNotificationConditions, ByVal strRcptToRaw As String, _
                                         ByVal oSmtpCliDsnDefault As DeliveryStatusNotificationConditions) _
                                         As CEnvelopeRcptTo
        Dim oRcptTo As New CEnvelopeRcptTo
        Dim fNeverNotify As Boolean = False
        ' NOTIFY values are ORed into the message-wide DSN conditions shared by all recipients.
        ' For example, default Failure with "<a@x> NOTIFY=SUCCESS,DELAY" followed by "<b@y>" gives
        ' Success|Delay for the message, because the second recipient only receives the default
        ' while the conditions are still None.
        Dim strNotifyKeywork As String = Me.EsmtpGetParmValue(strRcptToRaw, "NOTIFY")
        If Not String.IsNullOrEmpty(strNotifyKeywork) Then
            Dim arrNotify As String() = strNotifyKeywork.Split(","c)
            For Each strItemNotify As String In arrNotify
                If 0 = String.Compare(strItemNotify, "success", True) Then
                    oSmtpCliDSN = oSmtpCliDSN Or DeliveryStatusNotificationConditions.Success
                ElseIf 0 = String.Compare(strItemNotify, "failure", True) Then
                    oSmtpCliDSN = oSmtpCliDSN Or DeliveryStatusNotificationConditions.Failure
                ElseIf 0 = String.Compare(strItemNotify, "delay", True) Then
                    oSmtpCliDSN = oSmtpCliDSN Or DeliveryStatusNotificationConditions.Delay
                ElseIf 0 = String.Compare(strItemNotify, "all", True) Then
                    oSmtpCliDSN = oSmtpCliDSN Or DeliveryStatusNotificationConditions.All
                ElseIf 0 = String.Compare(strItemNotify, "never", True) Then
                    fNeverNotify = True
                End If
            Next
        End If
        ' The default applies only when no condition has been collected yet and this recipient did
        ' not say NEVER.
        If Not fNeverNotify And oSmtpCliDSN = DeliveryStatusNotificationConditions.None Then
            'use mail list setting as default ("notify="  word is missing in the envelope to address)
            oSmtpCliDSN = oSmtpCliDsnDefault
        End If
        oRcptTo.PstrAddrSmtp = Me.EsmtpRemoveAnyParms(strRcptToRaw)
        Return oRcptTo
    End Function

    Private Sub ParseAndCleanRcptTos(ByVal strRcptTos As String(), ByVal oMsgSendParms As CMsgSendParms, _
                                     ByVal enumSmtpCliDsnDefault As DeliveryStatusNotificationConditions)
        ' Starts from None, so ParseAndCleanRcptTo accumulates conditions for this message only.
        ' Any parsing error is rethrown with this method's name in the message.
        oMsgSendParms.PSmtpCliDSN = DeliveryStatusNotificationConditions.None
        Try
            Dim oEnvTo As CEnvelopeRcptTo
            For Each strRctpTo As String In strRcptTos
                oEnvTo = Me.ParseAndCleanRcptTo(oMsgSendParms.PSmtpCliDSN, strRctpTo, enumSmtpCliDsnDefault)
                oMsgSendParms.PlistEnvelopeRcptTos.Add(oEnvTo)
            Next
        Catch ex As Exception
            Throw New Exception(String.Format("ParseAndCleanRcptTos: {0}", ex.Message))
        End Try
    End Sub

    Private Sub RebexCollection2StringArr(ByVal rebexAddrColl As Rebex.Mime.Headers.MailAddressCollection, _
                                          ByRef arrstrAddr As String(), _
                                          ByRef arrfModified As Boolean())
        ' An empty collection leaves both arrays as passed in. Otherwise both arrays are sized to
        ' the collection, and every entry starts as unmodified.
        If (rebexAddrColl.Count = 0) Then Exit Sub
        Array.Resize(arrstrAddr, rebexAddrColl.Count)
        Array.Resize(arrfModified, rebexAddrColl.Count)
        For lngindex As Integer = 0 To rebexAddrColl.Count - 1
            arrstrAddr(lngindex) = rebexAddrColl.Item(lngindex).Address
            arrfModified(lngindex) = False
        Next
    End Sub

    Private Sub StringArr2RebexColl(ByVal arrstrAddr As String(), ByVal arrfModified As Boolean(), _
                                    ByVal oMsg As MailMessage, ByVal fToCcBar As Boolean)
        Dim strDisplayName As String
        ' Only entries flagged as modified are rebuilt, keeping each address's display name;
        ' fToCcBar True writes to To and False writes to CC. Both arrays must be in the same order
        ' as that collection.
        For lngindex As Integer = 0 To arrfModified.Length - 1
            If Not arrfModified(lngindex) Then Continue For
            If fToCcBar Then
                strDisplayName = oMsg.To(lngindex).DisplayName
                oMsg.To(lngindex) = New Rebex.Mime.Headers.MailAddress(arrstrAddr(lngindex), strDisplayName)
            Else
                strDisplayName = oMsg.CC(lngindex).DisplayName
                oMsg.CC(lngindex) = New Rebex.Mime.Headers.MailAddress(arrstrAddr(lngindex), strDisplayName)
            End If
        Next
    End Sub

    Private Sub MakeUniqueTagRemoveInRebexAddrColl(ByVal addrColl As Rebex.Mime.Headers.MailAddressCollection, _
                                                   ByVal strAddrForDomain As String)
        ' Processes each To or Cc address independently, so an error on one address is reported
        ' and the rest are still processed. A replaced address keeps its display name.
        If (addrColl Is Nothing) Then Exit Sub
        If (addrColl.Count = 0) Then Exit Sub
        Dim strOldAddr As String, strNewAddr As String
        For lngindex As Integer = 0 To addrColl.Count - 1
            Try
                strOldAddr = addrColl.Item(lngindex).Address
                strNewAddr = strOldAddr
                If Me.CheckAndRemoveMakeUniqueTag(Me.PstrMakeUniqueTag, Me.PfMakeUniqueTagCheckInSenderDomainOnly, strNewAddr, strAddrForDomain) Then
                    addrColl.Item(lngindex) = New Rebex.Mime.Headers.MailAddress(strNewAddr, addrColl.Item(lngindex).DisplayName)
                    RaiseEvent EDebugMsg(String.Format("Replaced in To/Cc: header: {0} -> {1}", strOldAddr, strNewAddr), False, False)
                End If
            Catch ex As Exception
                RaiseEvent EDebugMsg(String.Format("Error removing Make-unique tag in To/Cc: header: address {0}, error: {1}", addrColl.Item(lngindex).Address, ex.Message), False, False)
            End Try
        Next
    End Sub

    Private Function ReplaceInMailAddr(ByVal oAddr As Rebex.Mime.Headers.MailAddress, ByVal strReplace As String, ByVal strNewVal As String, _
                                       ByRef fReplaced As Boolean) As Rebex.Mime.Headers.MailAddress
        ' fReplaced is True when the text occurs, case-insensitively, in either the address or the
        ' display name. Replace with CompareMethod.Text changes every occurrence in both parts.
        ' Any exception returns the original object.
        Try
            'If the "source" string is not found the value of the object is unchanged
            fReplaced = oAddr.Address.IndexOf(strReplace, StringComparison.InvariantCultureIgnoreCase) >= 0 Or
                        oAddr.DisplayName.IndexOf(strReplace, StringComparison.InvariantCultureIgnoreCase) >= 0
            Return New Rebex.Mime.Headers.MailAddress(Replace(oAddr.Address, strReplace, strNewVal, 1, -1, CompareMethod.Text), _
                                                      Replace(oAddr.DisplayName, strReplace, strNewVal, 1, -1, CompareMethod.Text))
        Catch ex As Exception
            Return oAddr    'replace didn't work - return unchanged object
        End Try
    End Function

    Private Function ReplaceInMailHdr(ByVal oMsg As MailMessage, ByVal strHdrName As String, ByVal strReplace As String, ByVal strNewVal As String) As Boolean
        Dim oHdr As Rebex.Mime.MimeHeader
        Try
            ' A matching header is removed and a new header with the replaced value is added under
            ' the same name. Returns True only when a replacement happened, and errors are
            ' reported as debug messages with the error flag set.
            oHdr = oMsg.Headers(strHdrName) '(empty if no such header)
            If (oHdr IsNot Nothing) AndAlso (oHdr.Raw.IndexOf(strReplace, StringComparison.InvariantCultureIgnoreCase) >= 0) Then
                Dim strstrValue As String = oHdr.Raw
                strstrValue = Replace(strstrValue, strReplace, strNewVal, 1, -1, CompareMethod.Text)
                oMsg.Headers.Remove(oHdr)
                oMsg.Headers.Add(New Rebex.Mime.MimeHeader(strHdrName, strstrValue))
                RaiseEvent EDebugMsg(String.Format("Replaced in {0}: header: {1} -> {2}", strHdrName, strReplace, strNewVal), False, False)
                Return True
            End If
            Return False
        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", strHdrName + ": header / return", ex.Message), True, True)
            Return False
        End Try
    End Function

    'make-unique tags are removed and active contents removed:
    Private Sub MessageHeaderTasks(ByVal oMsg As MailMessage)
        ' Runs only when a make-unique tag is set or display-name rewriting is on. The envelope
        ' sender is offered to the event handler only when a tag is set; otherwise the handler
        ' gets an empty string. Each step has its own error handling, so one failing header does
        ' not stop the others.
        If Not Me.PfCheckMakeUniqueTag And Not Me.PfRewriteFromDisplayname Then Exit Sub
        Dim fEnvelopeMailFromModified As Boolean, fFromHeaderAddrModified As Boolean, strFromHeaderAddr As String
        Dim strEnvelopeMailFrom As String = String.Empty
        fEnvelopeMailFromModified = False
        Try
            'Make-unique tag - MailFrom (in the envelope)
            If (Me.PfCheckMakeUniqueTag) Then strEnvelopeMailFrom = Me.moMsgSendParms.PMailFrom
        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "envelope MAIL FROM", ex.Message), True, True)
        End Try

        'mail from header value
        strFromHeaderAddr = String.Empty
        Dim strFromHeaderDisplayName As String = String.Empty
        fFromHeaderAddrModified = False
        Try
            If oMsg.From.Count > 0 Then
                strFromHeaderAddr = oMsg.From.Item(0).Address
                strFromHeaderDisplayName = oMsg.From.Item(0).DisplayName
            End If
        Catch exFrom As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "From: header", exFrom.Message), True, True)
        End Try

        Dim strHdrstobereplaced As String = String.Empty, strNewHdrVals As String = String.Empty
        Try
            ' The handler may change the sender, the From address and the display name through
            ' ByRef parameters, and set the matching Modified flags. It can also return a text to
            ' replace in the return headers. Changes are applied only when their flag is True.
            RaiseEvent ERewriteMailHeaders(strEnvelopeMailFrom, fEnvelopeMailFromModified, strFromHeaderAddr, strFromHeaderDisplayName, fFromHeaderAddrModified, _
                strHdrstobereplaced, strNewHdrVals)
            'sender address (recipient of return mail (errors))
            Try : If fEnvelopeMailFromModified Then Me.moMsgSendParms.PMailFrom = strEnvelopeMailFrom
            Catch ex As Exception : RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "envelope MAIL FROM / return", ex.Message), True, True) : End Try
            Try : If fFromHeaderAddrModified Then oMsg.From.Item(0) = New Rebex.Mime.Headers.MailAddress(strFromHeaderAddr, strFromHeaderDisplayName)
            Catch ex As Exception : RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "From: header / return", ex.Message), True, True) : End Try

            ' The possibly rewritten From address is the domain reference for tag removal. Only
            ' the first Reply-To address is checked, while all To and Cc addresses are checked.
            If Me.PfCheckMakeUniqueTag Then
                'Make-unique tags - Sender, Reply-To, To, CC, "From" (in the message Header - if different from MailFrom)
                Dim strOldAddr As String, strNewAddr As String
                'Make-unique tag 2 - sender add
                Try
                    If Not oMsg.Sender Is Nothing Then
                        strOldAddr = oMsg.Sender.Address
                        strNewAddr = strOldAddr
                        If Me.CheckAndRemoveMakeUniqueTag(Me.PstrMakeUniqueTag, Me.PfMakeUniqueTagCheckInSenderDomainOnly, strNewAddr, strFromHeaderAddr) Then
                            oMsg.Sender = New Rebex.Mime.Headers.MailAddress(strNewAddr, oMsg.Sender.DisplayName)
                            RaiseEvent EDebugMsg(String.Format("Replaced in Sender: header: {0} -> {1}", strOldAddr, strNewAddr), False, False)
                        End If
                    End If
                Catch ex As Exception
                    RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "Sender header", ex.Message), True, True)
                End Try
                'reply-to
                Try
                    If Not oMsg.ReplyTo Is Nothing AndAlso oMsg.ReplyTo.Count > 0 AndAlso Not oMsg.ReplyTo(0) Is Nothing Then
                        strOldAddr = oMsg.ReplyTo(0).Address
                        strNewAddr = strOldAddr
                        If Me.CheckAndRemoveMakeUniqueTag(Me.PstrMakeUniqueTag, Me.PfMakeUniqueTagCheckInSenderDomainOnly, strNewAddr, strFromHeaderAddr) Then
                            oMsg.ReplyTo(0) = New Rebex.Mime.Headers.MailAddress(strNewAddr, oMsg.ReplyTo(0).DisplayName)
                            RaiseEvent EDebugMsg(String.Format("Replaced in Reply-To: header: {0} -> {1}", strOldAddr, strNewAddr), False, False)
                        End If
                    End If
                Catch ex As Exception
                    RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "Reply-To: header", ex.Message), True, True)
                End Try
                'to, cc: only To/Cc:, cc addresses of the sender domain:
                Me.MakeUniqueTagRemoveInRebexAddrColl(oMsg.To, strFromHeaderAddr) 'To:
                Me.MakeUniqueTagRemoveInRebexAddrColl(oMsg.CC, strFromHeaderAddr) 'Cc:
            End If

            'rewrite mailfrom with noreply accounts:
            If Not String.IsNullOrEmpty(strHdrstobereplaced) Then
                ' The returned text replaces, case-insensitively, the given value in these three
                ' headers, but only where it occurs.
                Me.ReplaceInMailHdr(oMsg, "Return-Path", strHdrstobereplaced, strNewHdrVals)
                Me.ReplaceInMailHdr(oMsg, "Return-Receipt-To", strHdrstobereplaced, strNewHdrVals)
                Me.ReplaceInMailHdr(oMsg, "Disposition-Notification-To", strHdrstobereplaced, strNewHdrVals)
            End If

        Catch ex As Exception
            RaiseEvent EDebugMsg(String.Format("Error preparing message header tasks ({0}): {1}", "ERewriteMailHeaders event", ex.Message), True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the message in a fixed order: load the file, parse the sender, parse the recipients
    ''' and DSN settings, apply chunking and per-message client settings, run the header tasks, then
    ''' start BeginSend. It returns True once the send has started, and ESendMsgDone reports the
    ''' outcome. It needs a prior M_Connect for moMsgSendParms and the connection.
    ''' </summary>
    Public Function M_Send(ByVal strMsgFile As String, _
                           ByVal strEnvelopeFrom As String, _
                           <MarshalAs(UnmanagedType.SafeArray)> ByRef arrEnvelopeTo As String(), _
                           ByVal intSendTimeout_secs As Integer, _
                           ByRef enumDSN As Short, _
                           ByRef strErrMsg As String) As Boolean

        ' The transfer timeout is at least five minutes: 120 gives 300000 ms and 600 gives 600000
        ' ms.
        If (intSendTimeout_secs >= 300) Then
            Me.moSmtpCli.Timeout = intSendTimeout_secs * 1000
        Else
            Me.moSmtpCli.Timeout = 5 * 60 * 1000
        End If
        Me.mfAbortInProgress = False
        Try
            Me.moMsgSendParms.M_InitMsg(strMsgFile)
        Catch ex As Exception
            strErrMsg = String.Format("Error reading file: {0}, error: {1}", strMsgFile, ex.Message)
            Return False
        End Try

        'parse and clean up the envelope from:
        Try
            Me.ParseAndCleanEnvelopeFrom(strEnvelopeFrom, Me.moMsgSendParms)
        Catch ex As Exception
            strErrMsg = String.Format("EnvelopeFrom, Prep. error ({0})", ex.Message)
            Return False
        End Try

        'parse and clean up the envelope recipient addresses:
        Try
            ' enumDSN goes in as the default NOTIFY conditions, and comes back as the conditions
            ' actually collected from the recipients.
            Me.ParseAndCleanRcptTos(arrEnvelopeTo, Me.moMsgSendParms, enumDSN)
            enumDSN = CShort(Me.moMsgSendParms.PSmtpCliDSN)
        Catch ex As Exception
            strErrMsg = String.Format("ParseAndCleanRcptTos error ({0})", ex.Message)
            Return False
        End Try

        'disable chunking, if necessary:
        Me.moMsgSendParms.PfEnableChunking = Me.PfEnableChunking
        Me.moMsgSendParms.M_InitSmtpCli4Msg(Me.moSmtpCli)

        'message header tasks
        Try
            Me.MessageHeaderTasks(Me.moMsgSendParms.PMsg)
        Catch ex As Exception
            strErrMsg = String.Format("MessageHeaderTasks error ({0})", ex.Message)
            Return False
        End Try

        'start send msg process:
        Try
            Dim ar As System.IAsyncResult = _
                Rebex.Legacy.SmtpExtensions.BeginSend(Me.moSmtpCli, Me.moMsgSendParms.PMsg, Me.moMsgSendParms.PMailFrom, Me.moMsgSendParms.PstrEnvelopeRctpTos, _
                New AsyncCallback(AddressOf RebexSendMsgDone), Nothing)
            Return True
        Catch ex As Exception
            strErrMsg = C_SmtpClient.SmtpExceptionErrMsg(ex, "Send/sync", Me.mstrServerResponse, Nothing)
            Me.mstrServerResponse = "499 " + strErrMsg
            ' A synchronous start failure marks every recipient "499 …" and returns False; no
            ' ESendMsgDone is raised in this case.
            moMsgSendParms.SetRcptToResult(String.Format("499 {0}", strErrMsg), False)
            Return False
        End Try

    End Function

    Private Sub RebexSendMsgDone(ByVal IAresult As System.IAsyncResult)
        ' Restores the normal command timeout first, so later commands are not given the longer
        ' transfer timeout.
        Me.moSmtpCli.Timeout = Me.moMsgSendParms.PintTimeoutNormal_secs * 1000  'set smtp obj. timeout back to normal

        Try
            ' A client disposed by M_CloseImmediate marks every recipient 498 and reports a
            ' cancellation. Otherwise, success means at least one recipient was not rejected.
            If (Me.moSmtpCli.State = SmtpState.Disposed) Then
                Me.moMsgSendParms.SetRcptToResult(String.Format("{0} {1}", 498, "smtp connection timeout (smtp object disposed)"), False)
                RaiseEvent ESendMsgDone(False, "Rbx/End send: send operation cancelled by smtp client (smtp object disposed)")
            Else
                Rebex.Legacy.SmtpExtensions.EndSend(Me.moSmtpCli, IAresult)
                ' During an abort, the send result is replaced by a disconnect, and the outcome
                ' then arrives through EDisconnectDone.
                If (Me.mfAbortInProgress) Then
                    Me.M_Disconnect(String.Empty)
                Else
                    If moMsgSendParms.PHasValidRecipients Then
                        RaiseEvent ESendMsgDone(True, String.Empty)
                    Else
                        RaiseEvent ESendMsgDone(False, "Rbx/End send: No valid Recipients")
                    End If
                End If
            End If
        Catch ex As Exception
            'if the abort requested was issued by Me.Disconnect()
            'therefore: the "original" exception is not important now: 
            If (Me.mfAbortInProgress) Then
                Me.M_Disconnect(String.Empty)
            Else
                Dim fTimeout As Boolean = False
                Dim strErrMsg As String = C_SmtpClient.SmtpExceptionErrMsg(ex, "End send", Me.mstrServerResponse, fTimeout)
                If (fTimeout) Then
                    Me.mstrServerResponse = "498 smtp connection timeout"
                ElseIf (Me.moSmtpCli.State = SmtpState.Disconnected) Then
                    Me.mstrServerResponse = String.Format("494 {0}", strErrMsg)
                End If
                ' The code comes from the stored reply, after any timeout (498) or disconnect
                ' (494) substitution. For example, "552 too big" gives "552 <message>", while an
                ' empty reply gives 0, which is out of range and becomes 497.
                Dim intSmtpCode As Integer = Me.GetServerResponseCode
                If (intSmtpCode < 400 Or intSmtpCode > 599) Then intSmtpCode = 497
                Me.moMsgSendParms.SetRcptToResult(String.Format("{0} {1}", intSmtpCode, strErrMsg), False)
                RaiseEvent ESendMsgDone(False, strErrMsg)
            End If
        End Try
    End Sub

    'raised if one or more addresses of a recpient list (to, cc) have been rejected:
    Private Sub moSmtpCli_RejectedRecipient(ByVal sender As Object, ByVal e As Rebex.Net.SmtpRejectedRecipientEventArgs) Handles moSmtpCli.RejectedRecipient
        ' Ignore is set, and only the rejected address is marked failed with the raw server reply.
        e.Ignore = True
        Me.moMsgSendParms.SetRcptToResult(e.Recipient, e.Response.Raw, False)
    End Sub

    ''' <summary>
    ''' Starts a send straight to each recipient domain's mail hosts on the background worker, using
    ''' a new worker and new settings on every call. It returns True once the worker has started.
    ''' Per-domain results arrive as ESendDirectDomainDone, and the final result as ESendMsgDone.
    ''' </summary>
    Public Function M_SendDirect(ByVal strHeloDomain As String, ByVal strMsgFile As String, _
                        ByVal strEnvelopeFrom As String, _
                        <MarshalAs(UnmanagedType.SafeArray)> ByRef arrEnvelopeTo As String(),
                        ByVal enuSSLOption As SSLOption, _
                        ByVal intSendTimeout_secs As Integer, _
                        ByRef enumDSN As Short, _
                        ByRef strErrMsg As String) As Boolean

        Me.mfInSendDirectMode = True
        Me.moSendToDomains = New CSendToDomains
        Me.moMsgSendParms = New CMsgSendParms
        Me.mfAbortInProgress = False

        ' Here the send timeout becomes the normal command timeout that M_InitSmtpCli applies for
        ' each domain.
        Me.moMsgSendParms.PintTimeoutNormal_secs = intSendTimeout_secs
        Me.moMsgSendParms.PenuSSLOption = enuSSLOption
        Me.moMsgSendParms.PstrHeloDomain = strHeloDomain
        Me.moMsgSendParms.PfEnableChunking = Me.PfEnableChunking
        'ignore the return of the dsn save message option: not supported by a direct send
        If (Me.menumTraceoption = TraceOption.ToEvent) Then
            RaiseEvent EDebugMsg("Send direct, Trace to Event: unsupported option. Option set to: Trace None", True, True)
            Me.menumTraceoption = TraceOption.None
        End If
        Me.moMsgSendParms.PenumTraceOption = menumTraceoption
        Me.moMsgSendParms.PstrTraceFile = mstrTraceFile

        Try
            Me.moMsgSendParms.M_InitMsg(strMsgFile)
        Catch ex As Exception
            strErrMsg = String.Format("Error reading file: {0}, error: {1}", strMsgFile, ex.Message)
            Return False
        End Try

        'parse and clean up the envelope from:
        Try
            Me.ParseAndCleanEnvelopeFrom(strEnvelopeFrom, Me.moMsgSendParms)
        Catch ex As Exception
            strErrMsg = String.Format("EnvelopeFrom, Prep. error ({0})", ex.Message)
            Return False
        End Try

        'parse and clean up the envelope recipient addresses:
        Try
            Me.ParseAndCleanRcptTos(arrEnvelopeTo, Me.moMsgSendParms, enumDSN)
            enumDSN = CShort(Me.moMsgSendParms.PSmtpCliDSN)
        Catch ex As Exception
            strErrMsg = String.Format("ParseAndCleanRcptTos error ({0})", ex.Message)
            Return False
        End Try

        'message header tasks
        Try
            Me.MessageHeaderTasks(Me.moMsgSendParms.PMsg)
        Catch ex As Exception
            strErrMsg = String.Format("MessageHeaderTasks error ({0})", ex.Message)
            Return False
        End Try

        'get the domains list and set all results to pending
        Dim oDomains As New CDomainList(Me.moMsgSendParms.PlistEnvelopeRcptTos)
        ' Marks every grouped recipient pending, so any domain the worker never reaches ends up
        ' with a 4xx result.
        oDomains.M_SetAllResultsToPending()

        ' False here means an earlier run of this worker object is still busy.
        If Me.moSendToDomains.M_SendToDomains(Me.moMsgSendParms, oDomains) Then Return True
        strErrMsg = "Background worker process busy"
        Return False

    End Function

#Region "SendToDom"
    Private Sub moSendToDomains_EProgress(ByVal lngBytesSent As Integer) Handles moSendToDomains.EProgress
        Try
            ' Forwarded events swallow handler exceptions, so a failing handler cannot break the
            ' worker's event flow.
            RaiseEvent EProgress(lngBytesSent)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub moSendToDomains_ESendDirDebugMsg(ByVal strDebugText As String, ByVal fAlways As Boolean) Handles moSendToDomains.ESendDirDebugMsg
        Try
            ' fAlways is passed as both the "always" flag and the error flag.
            RaiseEvent EDebugMsg(strDebugText, fAlways, fAlways)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub moSendToDomain_ESendDirDomainDone(ByVal strDomain As String, _
                                                  ByVal strSmtpServer4Domain As String, _
                                                  ByRef fSupportsDSN As Boolean, _
                                                  ByVal fSuccess As Boolean) Handles moSendToDomains.ESendDirDomainDone
        Try
            ' Remembers the domain's DSN support for PESMTP_DSN before forwarding the domain
            ' result.
            mfSendDirectsupportsDSN = fSupportsDSN
            RaiseEvent ESendDirectDomainDone(strDomain, strSmtpServer4Domain, fSuccess)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub moSendToDomain_ESendDirDone(ByVal fOK As Boolean, ByVal strErrMsg As String) Handles moSendToDomains.ESendDirDone
        Try
            ' The direct-send result is reported through the same ESendMsgDone event that relay
            ' sends use.
            RaiseEvent ESendMsgDone(fOK, strErrMsg)
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Private Sub moLogWriterEvent_ETrace(ByVal strData As String) Handles moLogWriterEvent.ETrace
        ' Forwards trace lines from the event writer attached in M_Connect.
        RaiseEvent ETrace(strData)
    End Sub

    ''' <summary>
    ''' A certificate verifier bound to one CSmtpParms. For a chain that does not validate, the
    ''' analysis text is stored in PstrSslCertCheckResult of that object, and AsyncConnectDone
    ''' raises any non-empty text as a debug message.
    ''' </summary>
    Friend Class CCertVerifier
        Implements Rebex.Net.ICertificateVerifier

        Private moSmtpParms As CSmtpParms
        Public Sub New(ByVal oSmtpParms As CSmtpParms)
            moSmtpParms = oSmtpParms
        End Sub

        Public Overloads Function Verify(ByVal socket As Rebex.Net.TlsSocket, ByVal commonName As String, ByVal certChain As Rebex.Security.Certificates.CertificateChain) As Rebex.Net.TlsCertificateAcceptance Implements Rebex.Net.ICertificateVerifier.Verify
            ' If the certificate is valid, accept it.
            Dim result As Rebex.Security.Certificates.ValidationResult = certChain.Validate(commonName, Rebex.Security.Certificates.ValidationOptions.None)
            If result.Valid Then Return Rebex.Net.TlsCertificateAcceptance.Ok
            Dim enumAcc As Rebex.Net.TlsCertificateAcceptance = Nothing
            moSmtpParms.PstrSslCertCheckResult = CLannetraCertVerifAnalyzeResult.Analyze(result, enumAcc, socket)
            Return Rebex.Net.TlsCertificateAcceptance.Ok
        End Function
    End Class

    ''' <summary>
    ''' The COM-facing authentication choice. None (-1) makes M_Connect skip the login, and Unknown
    ''' (-2) and None also match the markers kept in mSmtpAuthMethodUsed.
    ''' </summary>
    Public Enum LannetraSmtpAuthentication As Integer
        Unknown = -2
        None = -1
        Auto = 0
        Plain = 1
        DigestMD5 = 2
        CramMD5 = 3
        Login = 4
        Ntlm = 7
        GssApi = 9
    End Enum

    ''' <summary>
    ''' The low values select the SSL mode, and SSLCheckCertificate (256) is a flag combined with a
    ''' mode. The alias names map onto the same three modes and the flag, so equal values compare
    ''' equal whichever name a caller uses.
    ''' </summary>
    Public Enum SSLOption As Integer
        NoSSL = 0
        SSLImplicit = 1
        SSLExplicit = 2
        SSLCheckCertificate = 256
        'the names the callers use for these options
        None = NoSSL
        peSslNoUse = NoSSL
        SSL_Option_None = NoSSL
        AlwaysSSL = SSLImplicit
        SSL_Option_Implicit = SSLImplicit
        StartTls = SSLExplicit
        SSL_Option_ExplicitIfServerAvailable = SSLExplicit
        ExplicitSslAllCerts = SSLExplicit
        Auto = SSLExplicit
        SSL_AcceptOnlyValidCertificates = SSLCheckCertificate
    End Enum

    ''' <summary>
    ''' Selects how M_InitSmtpCli attaches a trace writer. File is an alias for ToFileCleartext, and
    ''' ToEvent is not available for direct sends.
    ''' </summary>
    Public Enum TraceOption As Integer
        None = 0
        ToEvent = 1
        ToFileHexencode = 2
        ToFileCleartext = 3
        File = ToFileCleartext
    End Enum

    ''' <summary>
    ''' P_SmtpState returns only ESMTP_Disconnected, ESMTP_Connected and ESMTP_DataTransfert from
    ''' this set.
    ''' </summary>
    Public Enum enumSmtpState As Integer
        ESMTP_Disconnected = 0
        ESMTP_Login = 1
        ESMTP_Login_CramMd5 = 2
        ESMTP_Connected = 3
        ESMTP_StartMessage = 4
        ESMTP_MailFromOK = 5
        ESMTP_RcptToOK = 6
        ESMTP_DataTransfert = 7
        ESMTP_TransfertComplete = 8
        ESMTP_ErrorDisconnect = 9
        ESMTP_Rset_ErrMailFrom = 10
        ESMTP_Rset_ErrNoValidRecips = 11
        ESMTP_UnexpectedDisconnection = 12
    End Enum

End Class
