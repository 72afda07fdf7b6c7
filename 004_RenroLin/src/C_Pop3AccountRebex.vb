Imports Rebex.Net
Imports Rebex.Mail
Imports Rebex.Mime
Imports Rebex.Mime.Headers

''' <summary>
''' Wraps a POP3 client and an SMTP client behind COM-visible methods and events, so a COM caller
''' can read mail, inspect it and send mail. POP3 work is started by the M_* methods and finished in
''' Async*Done callbacks, which report through events. Connecting is one chain: M_Pop3Connect starts
''' it, AsyncConnectDone may check LOGIN-DELAY, then AsyncLoginDone and AsyncGetMsgListDone follow,
''' and EPop3ConnectDone ends it. Only after that does M_GetMsg accept message numbers. Downloaded
''' or loaded mail goes into moMailMsg (full message) or momailMsgHeaders (headers only), and the
''' PInc* properties read from one of them according to their fFromHdr flag. Outgoing mail either
''' sends moMailMsg or walks the mcollMsgs queue built with the M_Msg* methods, carrying a
''' CSmtpParms object as async state through connect, login, each send and disconnect.
''' </summary>
<ComClass(C_Pop3AccountRebex.ClassId, C_Pop3AccountRebex.InterfaceId, C_Pop3AccountRebex.EventsId)> _
Public Class C_Pop3AccountRebex
    'in addition to the class id that is used in CreateObject,
    'interface and event guids are created; they are needed by any
    'application that wants to handle the events through COM
    Public Const ClassId As String = "917eadee-2af9-4d32-b5d3-702718973f25"
    Public Const InterfaceId As String = "2c0b5bc3-187d-4bca-88db-3b266b52d4e4"
    Public Const EventsId As String = "a8146b7e-231d-4081-ba07-b6d169d276e8"

    ''' <summary>
    ''' Enumeration of different states for the Pop3 connection
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum Pop3State
        ''' <summary>
        ''' The values run 0 to 6, from Disconnected through Connecting, Ready, Sending, Reading and
        ''' Downloading to No_ErrorRetry. The aliases below share those numbers, so
        ''' WaitingForMessage equals Ready (2) and IncomingMsg equals Downloading (5); a caller
        ''' comparing numbers cannot tell an alias from its target.
        ''' </summary>
        Disconnected = 0
        Connecting
        Ready
        Sending
        Reading
        Downloading
        ''' <summary>
        ''' This value is used only with EUnexpectedError, as a notice that a MIME load or an SMTP
        ''' send is about to be retried with relaxed settings. The operation itself still reports
        ''' its own outcome afterwards.
        ''' </summary>
        No_ErrorRetry
        'the names the callers use for these states
        WaitingForConnection = Disconnected
        WaitingForMessage = Ready
        QueryingList = Reading
        IncomingMsg = Downloading
    End Enum

    ''' <summary>
    ''' Enum for defining the tracing of the protocol
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum TraceOption
        ''' <summary>
        ''' Chosen separately for POP3 in M_Pop3Connect and for SMTP in SendMsg. Both file options
        ''' need a non-empty trace file name, or no writer is installed. With None, POP3 may still
        ''' get the CAPA parser when a login delay is passed in.
        ''' </summary>
        None = 0       'No trace at all (default)
        ToEvent        'The trace goes to an event (ETrace(data))
        ToFileHexencode     'The trace goes into a file that is hexencoded so that sensitive information cannot be seen
        ToFileCleartext     'The trace goes into a file, without any encoding
        ''' <summary>
        ''' Because these are aliases, Off is 0 and FileAndMemory and fileTracing are both 3. The
        ''' Select Case blocks therefore treat them exactly like None and ToFileCleartext.
        ''' </summary>
        Off = None
        FileAndMemory = ToFileCleartext
        fileTracing = ToFileCleartext
    End Enum

    ''' <summary>
    ''' Read by GetAddressField. Anywhere and Complete both return the address object's ToString. A
    ''' Nothing address gives an empty string for every field.
    ''' </summary>
    Public Enum MailAddressField
        Address = 0 'Just the email address with @ and domain; example: userA@domain_1.com
        Displayname 'Possible full name of the user; e.g. "First Name" <userA@domain_1.com>
        Host        'The host part from the email address; e.g. from : userA@domain_1.com -> domain_1.com 
        User        'The user part of the email address; e.g. from : userA@domain_1.com -> userA 
        Complete    'The full address that results from: Displayname + User + Host ("First Name" <userA@domain_1.com>)
        Anywhere = Complete
    End Enum

    ''' <summary>
    ''' Read by AttachmentData and ResourceData. ContentType and ContentSubType split MediaType at
    ''' "/", so "application/pdf" gives "application" and "pdf". For linked resources, Displayname
    ''' and Filename both come from GetFilename4Resource.
    ''' </summary>
    Public Enum MailAttachmenField
        Displayname = 0 'Display name of the attachment (excl. path, incl extension)
        Filename        'File name of the attachment (excl path, incl extension ("filename.dat")
        MediaType       'Concatenated value of <ContentType&ContentSubType> 
        ContentType     'Supposed to give the MediaType of the attachment (application)
        ContentSubType  'Supposed to give the MediaSubtype of the attachment (pdf/x-xls/plain)
    End Enum

#Region "C_Pop3AccountRebex events"

    ''' <summary>
    ''' Raised only from the async connect callbacks, once per chain that got started. When
    ''' M_Pop3Connect fails synchronously, the failure comes back only in its return value and
    ''' strErrMsg, and this event is not raised. On success the text carries any certificate-check
    ''' remark.
    ''' </summary>
    Public Event EPop3ConnectDone(ByVal fConnected As Boolean, ByVal strErrMsg As String)
    ''' <summary>
    ''' The third argument is True when the error was classified as a timeout or as a lost network
    ''' session.
    ''' </summary>
    Public Event EDeleteMsgDone(ByVal fOK As Boolean, ByVal strServerResp As String, ByVal fTimeout As Boolean)
    ''' <summary>
    ''' As with deletion, the third argument combines the timeout and disconnect classifications
    ''' from Pop3ExceptionErrMsg.
    ''' </summary>
    Public Event EGetMsgHeadersDone(ByVal fOK As Boolean, ByVal strErrMsg As String, ByVal fTimeOut As Boolean)
    ''' <summary>
    ''' Here the third argument is the timeout classification alone, as computed in AsyncGetMsgDone;
    ''' a lost session does not set it.
    ''' </summary>
    Public Event EGetMsgDone(ByVal fOK As Boolean, ByVal strErrMsg As String, ByVal fTimeOut As Boolean)
    ''' <summary>
    ''' Byte counts come from the library as Long and are narrowed with CInt, so they must stay
    ''' within Integer range.
    ''' </summary>
    Public Event EPop3Progress(ByVal lngBytesTransferred As Integer, ByVal lngSinceLast As Integer)
    Public Event EPop3DataReceived(ByVal strData As String)
    Public Event EPop3DataSent(ByVal strData As String)
    Public Event ETrace(ByVal strData As String)
    Public Event EPop3ResetDone()

    '*************
    'Used to catch error that does not have an active socket to report
    'Ex: active socket lost.
    '*************
    Public Event EUnexpectedError(ByVal enumState As Pop3State, ByVal strErrMsg As String)

    ''' <summary>
    ''' Raised by AsyncDisconnectDone once BeginDisconnect has been started. A synchronous failure
    ''' in M_Pop3Disconnect goes back through strErrMsg instead.
    ''' </summary>
    Public Event EPop3DisconnectDone(ByVal fOK As Boolean, ByVal strServerResp As String)
    ''' <summary>
    ''' Raised only from moPop3_StateChanged, and always with Pop3State.Ready as the argument,
    ''' whatever library state preceded the drop.
    ''' </summary>
    Public Event EPop3Disconnected(ByVal oldState As Pop3State)

    '*************
    'Events related to the sending of msgs thru SMTP server
    '*************
    Public Event ESendMsgDone(ByVal fOK As Boolean, ByVal intNb As Integer, ByVal strServerResponse As String)
    ''' <summary>
    ''' Raised once at the end of an SMTP run, whether it ended at disconnect, at a login failure or
    ''' at a connect failure. ESendMsgDone reports the individual messages with their queue index.
    ''' </summary>
    Public Event ESendMsgsDone(ByVal fOK As Boolean, ByVal intTotalSent As Integer, ByVal strErrMsg As String)

    '*************
    'Events related to the message (MIME data)
    '*************
    Public Event EMsgUnparsebleHeader(ByVal fHdr As Boolean, ByVal strName As String, ByVal strRaw As String, ByVal strError As String, ByVal strStatus As String)

    ''' <summary>
    ''' Reports every recipient the server refused. The raw reply text is passed along.
    ''' </summary>
    Public Event ESmtpRejectedRecipient(ByVal strRecip As String, ByVal strResp As String)
    ''' <summary>
    ''' A handler can set fTryWithEmpty to True. AsyncBeginSendDone then resends the same message
    ''' with the sender switched off, instead of failing it.
    ''' </summary>
    Public Event ESMTPRejectedMailFrom(ByVal strRecip As String, ByVal strResp As String, ByRef fTryWithEmpty As Boolean)
    Public Event ESmtpDataReceived(ByVal strData As String)
    Public Event ESmtpCommandSent(ByVal strData As String)
    Public Event ESmtpProgress(ByVal lngBytesTransferred As Integer, ByVal lngSinceLast As Integer)

#End Region

    ''' <summary>
    ''' Replaced by a fresh instance after every disconnect (see AsyncDisconnectDone). Settings made
    ''' on it for one session, such as the certificate verifier or log writer, do not carry over;
    ''' only Timeout is copied across.
    ''' </summary>
    Private WithEvents moPop3 As Rebex.Net.Pop3
    ''' <summary>
    ''' A new instance is created by every SendMsg call. Assigning it through WithEvents moves the
    ''' SMTP event handlers to the newest instance.
    ''' </summary>
    Private WithEvents moSmtp As Rebex.Net.Smtp

    'Content of the complete mail message fetched via POP3 or via constructor model for sending
    Private WithEvents moMailMsg As Rebex.Mail.MailMessage
    ''' <summary>
    ''' Filled by header downloads, M_ConstructMessage(True) and M_IncReadMsg(True). Because it is
    ''' declared WithEvents, its UnparsableHeader handler is attached only from the moment an object
    ''' is assigned to this field.
    ''' </summary>
    Private WithEvents momailMsgHeaders As Rebex.Mail.MailMessage

    ''' <summary>
    ''' Zero-based list from the last successful LIST/UIDL. Public accessors take one-based message
    ''' numbers and subtract one.
    ''' </summary>
    Private moMsgList As Pop3MessageCollection


    ''' <summary>
    ''' The same instance is handed to CCertVerif. The verifier writes its certificate analysis
    ''' here, and the login and list callbacks append it to their messages.
    ''' </summary>
    Private moPop3ServerParms As New CLannetraPop3ServerParms

    Private mstrBuf As String = String.Empty
    ''' <summary>
    ''' Overwritten both by every POP3 command sent and by every response read, so it holds
    ''' whichever came last. Pop3ExceptionErrMsg quotes it in error texts.
    ''' </summary>
    Private mstrResponse As String = String.Empty


    Private mstrUser As String
    Private mstrPwd As String
    Private mstrHost As String
    ''' <summary>
    ''' Set by M_GetMsg and read later by AsyncGetMsgDone. Only the most recently started download's
    ''' file name is kept.
    ''' </summary>
    Private mstrSaveMsgToFile As String = String.Empty
    ''' <summary>
    ''' Upper bound for M_GetMsg. It stays 0 until a message list has been fetched.
    ''' </summary>
    Private mintMessageCount As Integer = 0
    ''' <summary>
    ''' The two progress flags let moPop3_StateChanged tell an expected disconnect, during connect
    ''' or disconnect, from one the server caused.
    ''' </summary>
    Private mfPop3ConnectionInProgress As Boolean = False
    Private mfPop3DisconnectInProgress As Boolean = False

    ''' <summary>
    ''' Raw header text of the last successful header download. Nothing else resets it, so
    ''' PIncMsgHeaderText(True) returns it whenever it is non-empty, even if momailMsgHeaders was
    ''' replaced afterwards.
    ''' </summary>
    Private mstrMsgHeaderText As String = String.Empty

    ''' <summary>
    ''' Compared by CheckIfErrorInMailFrom to decide whether a failed send was rejected at the MAIL
    ''' FROM step.
    ''' </summary>
    Private mstrLastSmtpCommand As String = String.Empty

    ''' <summary>
    ''' Reset to True by every M_Pop3Connect. Set to False after the server answers the UIDL-based
    ''' listing with a protocol error.
    ''' </summary>
    Private mfTryUIDL As Boolean = True

    Private mstrPop3TraceFile As String = String.Empty
    Private mstrSmtpTraceFile As String = String.Empty

    Private menumPop3Traceoption As TraceOption = TraceOption.None
    Private menumSmtpTraceoption As TraceOption = TraceOption.None


    Private mfAllowOtherEvents As Boolean = True

    ''' <summary>
    ''' Shared by POP3 and SMTP tracing: SendMsg reuses an existing instance. WithEvents lets its
    ''' ETrace be forwarded as this class's ETrace.
    ''' </summary>
    Private WithEvents moLogWriterEvent As CLannetraLogwriterEvent

    ''' <summary>
    ''' Outgoing queue. It stays Nothing until M_MsgClear, M_MsgAdd or M_ResetIncomingMsg creates
    ''' it, and the M_Msg* accessors index it from zero.
    ''' </summary>
    Private mcollMsgs As List(Of CMsg2Send)

    ''' <summary>
    ''' These two flags are read only when a connection is set up: in the SSL branch of
    ''' M_Pop3Connect, and passed on to the SMTP settings helper.
    ''' </summary>
    Private mfSslAllowAllSuites As Boolean
    Private mfSslAllowAllVersions As Boolean
    ''' <summary>
    ''' The cipher description of the last TLS session, or an error text. It is reset to empty at
    ''' the start of each connect.
    ''' </summary>
    Private mstrPop3SSLConnectionInfo As String = String.Empty
    Private mstrSmtpSSLConnectionInfo As String = String.Empty


    Public Property PPop3TraceOption() As TraceOption
        Get
            PPop3TraceOption = menumPop3Traceoption
        End Get
        Set(value As TraceOption)
            menumPop3Traceoption = value
        End Set
    End Property

    Public Property PSmtpTraceOption() As TraceOption
        Get
            PSmtpTraceOption = menumSmtpTraceoption
        End Get
        Set(value As TraceOption)
            menumSmtpTraceoption = value
        End Set
    End Property

    Public Property PSmtpTraceFile() As String
        Get
            PSmtpTraceFile = mstrSmtpTraceFile
        End Get
        Set(value As String)
            mstrSmtpTraceFile = value
        End Set
    End Property

    Public Property PPop3TraceFile() As String
        Get
            PPop3TraceFile = mstrPop3TraceFile
        End Get
        Set(value As String)
            mstrPop3TraceFile = value
        End Set
    End Property

    Public Property PPop3User() As String
        Get
            PPop3User = mstrUser
        End Get
        Set(value As String)
            mstrUser = value
        End Set
    End Property
    Public Property PPop3Pwd() As String
        Get
            PPop3Pwd = mstrPwd
        End Get
        Set(value As String)
            mstrPwd = value
        End Set
    End Property

    Public Property PPop3Host() As String
        Get
            PPop3Host = mstrHost
        End Get
        Set(value As String)
            mstrHost = value
        End Set
    End Property

    ''' <summary>
    ''' The library timeout is in milliseconds and is converted with integer division, so 45500 ms
    ''' reads as 45. The 60 fallback is reported only when no client exists.
    ''' </summary>
    Public Property PPop3TimeoutSecs() As Integer
        Get
            If moPop3 IsNot Nothing Then
                PPop3TimeoutSecs = moPop3.Timeout \ 1000
            Else
                PPop3TimeoutSecs = 60 'default
            End If
        End Get
        Set(value As Integer)
            ' Any failure is swallowed, including an overflow when value * 1000 exceeds Integer
            ' range (above 2147483 seconds), so the old timeout stays in place.
            If moPop3 IsNot Nothing Then
                Try
                    moPop3.Timeout = value * 1000
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when UIDL listing was still in use and the mailbox had at least one message with a
    ''' non-empty unique id. An empty mailbox reads False even on a server that supports UIDL.
    ''' </summary>
    Public ReadOnly Property PSupportsUIDL() As Boolean
        Get
            PSupportsUIDL = mfTryUIDL AndAlso moMsgList IsNot Nothing AndAlso moMsgList.Count > 0 _
                        AndAlso PPop3MsgGuid(1).Length > 0
        End Get
    End Property

    Public ReadOnly Property PPop3ServerResponse() As String
        Get
            PPop3ServerResponse = mstrResponse
        End Get
    End Property

    Public ReadOnly Property PPop3MsgCount() As Integer
        Get
            PPop3MsgCount = mintMessageCount
        End Get
    End Property

    ''' <summary>
    ''' The Select Case leaves the function at its default of 0, which is Disconnected, for any
    ''' library state it does not list. Any exception while querying, including a missing client,
    ''' also yields Disconnected.
    ''' </summary>
    Public ReadOnly Property PPop3State() As Pop3State
        Get
            Try
                ' The socket-level check comes first. A library state such as Ready is ignored
                ' when the connection itself is gone.
                Dim state As Pop3ConnectionState = moPop3.GetConnectionState()
                If state.Connection Then
                    Select Case moPop3.State
                        Case Rebex.Net.Pop3State.Connecting
                            PPop3State = Pop3State.Connecting
                        ' Disconnecting is reported as Disconnected already, so callers never see
                        ' an intermediate closing state.
                        Case Rebex.Net.Pop3State.Disconnected, Rebex.Net.Pop3State.Disconnecting
                            PPop3State = Pop3State.Disconnected
                        Case Rebex.Net.Pop3State.Reading
                            PPop3State = Pop3State.Reading
                        Case Rebex.Net.Pop3State.DataReceiving
                            PPop3State = Pop3State.Downloading
                        Case Rebex.Net.Pop3State.Ready
                            PPop3State = Pop3State.Ready
                        Case Rebex.Net.Pop3State.Sending
                            PPop3State = Pop3State.Sending
                    End Select
                Else
                    PPop3State = Pop3State.Disconnected
                End If
            Catch ex As Exception
                PPop3State = Pop3State.Disconnected
            End Try
        End Get
    End Property

    Public Property PSslAllowAllSuites() As Boolean
        Get
            PSslAllowAllSuites = mfSslAllowAllSuites
        End Get
        Set(value As Boolean)
            mfSslAllowAllSuites = value
        End Set
    End Property

    Public Property PSslAllowAllVersions() As Boolean
        Get
            PSslAllowAllVersions = mfSslAllowAllVersions
        End Get
        Set(value As Boolean)
            mfSslAllowAllVersions = value
        End Set
    End Property

    Public ReadOnly Property PPop3SSLConnectionInfo() As String
        Get
            PPop3SSLConnectionInfo = mstrPop3SSLConnectionInfo
        End Get
    End Property

    Public ReadOnly Property PSmtpSSLConnectionInfo() As String
        Get
            PSmtpSSLConnectionInfo = mstrSmtpSSLConnectionInfo
        End Get
    End Property

    Public ReadOnly Property PSmtpVersion() As String
        Get
            PSmtpVersion = Rebex.Net.Smtp.Version.ToString()
        End Get
    End Property

    Public ReadOnly Property PPop3Version() As String
        Get
            PPop3Version = Rebex.Net.Pop3.Version.ToString()
        End Get
    End Property

    Public ReadOnly Property PDllVersion() As String
        Get
            PDllVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' The index is one-based. Any failure, whether no list, index 0 or index above the count, is
    ''' turned into the same ApplicationException.
    ''' </summary>
    Public ReadOnly Property PPop3MsgGuid(ByVal idx As Integer) As String
        Get
            Try
                PPop3MsgGuid = moMsgList(idx - 1).UniqueId
            Catch ex As Exception
                Throw New ApplicationException("message index out of bounds")
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The index is one-based. It returns -2 when no list has been fetched and -1 when idx is above
    ''' the count; for example, with 3 messages idx 4 gives -1. The Long length is narrowed with
    ''' CInt.
    ''' </summary>
    Public ReadOnly Property PPop3MsgSize(ByVal idx As Integer) As Integer
        Get
            If moMsgList IsNot Nothing Then
                If idx <= moMsgList.Count Then
                    PPop3MsgSize = CInt(moMsgList.Item(idx - 1).Length)
                Else
                    PPop3MsgSize = -1
                End If
            Else
                PPop3MsgSize = -2
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter strips control characters through CleanSubject, while the setter stores the value
    ''' as given. When the chosen message is not loaded, the getter returns an empty string and the
    ''' setter does nothing.
    ''' </summary>
    Public Property PIncSubject(ByVal fFromHdrs As Boolean) As String
        Get
            If fFromHdrs Then
                If momailMsgHeaders Is Nothing Then
                    PIncSubject = String.Empty
                Else
                    PIncSubject = CleanSubject(MessageSubjectSafe(momailMsgHeaders))
                End If
            Else
                If moMailMsg Is Nothing Then
                    PIncSubject = String.Empty
                Else
                    PIncSubject = CleanSubject(MessageSubjectSafe(moMailMsg))
                End If
            End If
        End Get
        Set(ByVal value As String)
            If fFromHdrs Then
                If momailMsgHeaders IsNot Nothing Then
                    momailMsgHeaders.Subject = value
                End If
            Else
                If moMailMsg IsNot Nothing Then
                    moMailMsg.Subject = value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing, not an empty array, when no header matches. Names are compared
    ''' case-insensitively, and values come back in header order, so a message with two Received
    ''' headers gives a two-element array of their raw texts.
    ''' </summary>
    Public ReadOnly Property PIncMsgHdrX(ByVal fFromHdr As Boolean, ByVal strHdrName As String) As String()
        Get
            'collect the raw values of all headers with the given name
            Dim oMailMsg As Rebex.Mail.MailMessage
            Dim mime As MimeHeader
            Dim astrHdrs() As String = Nothing
            oMailMsg = WhichMessage(fFromHdr)
            For Each mime In oMailMsg.Headers
                If 0 = String.Compare(mime.Name, strHdrName, True) Then
                    If IsNothing(astrHdrs) Then
                        ReDim astrHdrs(0)
                    Else
                        ' The new upper bound equals the old length, so each match grows the array
                        ' by one, for example from bounds 0..0 to 0..1. The last slot is then
                        ' filled.
                        ReDim Preserve astrHdrs(astrHdrs.Length)
                    End If
                    astrHdrs(astrHdrs.Length - 1) = mime.Raw
                End If
            Next
            PIncMsgHdrX = astrHdrs
        End Get
    End Property

    Public ReadOnly Property PIncMessageID(ByVal fFromHdr As Boolean) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            Dim strMsgID As String
            Dim strDateOrReceived As String

            Try
                'Should be valid string in the form of:
                ' "<MsgId@domain.com>"
                oMailMsg = WhichMessage(fFromHdr)
                strMsgID = String.Empty
                If Not oMailMsg.MessageId Is Nothing Then
                    strMsgID = oMailMsg.MessageId.ToString
                End If
                ' Any non-empty Message-ID is returned exactly as the library formats it, without
                ' cleanup.
                If String.IsNullOrEmpty(strMsgID) Then
                    'No id found so we build one ourself...
                    'First search for the date
                    strDateOrReceived = String.Empty
                    If oMailMsg.Date IsNot Nothing Then
                        strDateOrReceived = oMailMsg.Date.ToString
                    End If
                    If String.IsNullOrEmpty(strDateOrReceived) Then
                        'Getting the date failed and thus we do not have complete header information
                        'so we take at least the Received part as a marker for the date and time
                        If oMailMsg.Headers.Item("Received") IsNot Nothing Then
                            strDateOrReceived = oMailMsg.Headers.Item("Received").Raw
                        End If
                        If String.IsNullOrEmpty(strDateOrReceived) Then
                            'If we do also not have "Received" we search for the subject
                            If (Not String.IsNullOrEmpty(MessageSubjectSafe(oMailMsg))) Then
                                strDateOrReceived = MessageSubjectSafe(oMailMsg)
                                If Not String.IsNullOrEmpty(strDateOrReceived) Then
                                    ' A subject longer than 30 characters is cut to its first 29,
                                    ' while one of exactly 30 is kept whole. For example, 31
                                    ' characters become 29.
                                    If strDateOrReceived.Length > 30 Then
                                        strDateOrReceived = strDateOrReceived.Substring(0, 29)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Applies to whichever source was found. A subject "Re: [x] test" becomes
                    ' "Rextest", since spaces, colons and brackets are all removed.
                    If Not String.IsNullOrEmpty(strDateOrReceived) Then
                        strDateOrReceived = strDateOrReceived.Trim
                        strDateOrReceived = strDateOrReceived.Replace(" ", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace(";", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace(",", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("<", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace(">", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("(", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace(")", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("[", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("]", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("""", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("'", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace("/", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace(":", String.Empty)
                        strDateOrReceived = strDateOrReceived.Replace(Chr(9), String.Empty)
                    End If
                    strMsgID = String.Format("<{0}__{1}>", PIncFrom(fFromHdr, 0, MailAddressField.Address), strDateOrReceived)
                End If
                PIncMessageID = strMsgID
            Catch ex As Exception
                'Make it very simple and safe:
                PIncMessageID = String.Format("<Exception_MsgID_{0}>", Replace(ex.Message, " ", "_"))
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The index is zero-based and checked against the From count, so an index at or past the end
    ''' gives an empty string. Both operands of And are evaluated.
    ''' </summary>
    Public ReadOnly Property PIncFrom(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg.From.Count > 0 And index < oMailMsg.From.Count Then
                PIncFrom = GetAddressField(oMailMsg.From(index), enumField)
            Else
                PIncFrom = String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property PIncFromCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg.From IsNot Nothing Then
                PIncFromCount = oMailMsg.From.Count
            Else
                PIncFromCount = 0
            End If

        End Get
    End Property

    ''' <summary>
    ''' The index is zero-based and must be below PIncToCount. Unlike PIncFrom, there is no range
    ''' check here; the same holds for the ReplyTo and Cc getters.
    ''' </summary>
    Public ReadOnly Property PIncTo(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            PIncTo = GetAddressField(oMailMsg.To(index), enumField)
        End Get
    End Property


    Public ReadOnly Property PIncToCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg.To IsNot Nothing Then
                PIncToCount = oMailMsg.To.Count
            Else
                PIncToCount = 0
            End If
        End Get
    End Property

    Public ReadOnly Property PIncReplyTo(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            PIncReplyTo = GetAddressField(oMailMsg.ReplyTo(index), enumField)
        End Get
    End Property

    Public ReadOnly Property PIncReplyToCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg.ReplyTo IsNot Nothing Then
                PIncReplyToCount = oMailMsg.ReplyTo.Count
            Else
                PIncReplyToCount = 0
            End If
        End Get
    End Property

    Public ReadOnly Property PIncCc(ByVal fFromHdr As Boolean, ByVal index As Integer, ByVal enumField As MailAddressField) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            PIncCc = GetAddressField(oMailMsg.CC(index), enumField)
        End Get
    End Property

    Public ReadOnly Property PIncCcCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg.CC IsNot Nothing Then
                PIncCcCount = oMailMsg.CC.Count
            Else
                PIncCcCount = 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Looks up one header by name and returns its raw value trimmed, or an empty string when it is
    ''' absent. M_GetAddressingHeaders relies on that empty result to fall through its priority
    ''' order.
    ''' </summary>
    Public ReadOnly Property PIncMsgHeaderValue(ByVal fFromHdr As Boolean, ByVal strIndex As String) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg.Headers.Item(strIndex) Is Nothing Then
                PIncMsgHeaderValue = String.Empty
            Else
                PIncMsgHeaderValue = CleanAddressHeader(oMailMsg.Headers.Item(strIndex).Raw)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The index is zero-based and not range-checked. Pair it with PIncMsgHeaderCount.
    ''' </summary>
    Public ReadOnly Property PIncMsgHeaderValueByIdx(ByVal fFromHdr As Boolean, ByVal intIndex As Integer) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            PIncMsgHeaderValueByIdx = CleanAddressHeader(oMailMsg.Headers.Item(intIndex).Raw)
        End Get
    End Property

    ''' <summary>
    ''' Produces one "Name: value" line per header, ending in CRLF, with tabs inside values turned
    ''' into spaces; for example, "Subject" with raw "Hi&lt;TAB&gt;there" becomes "Subject: Hi
    ''' there". For headers only, the text cached from the download takes precedence over
    ''' rebuilding.
    ''' </summary>
    Public ReadOnly Property PIncMsgHeaderText(ByVal fFromHdr As Boolean) As String
        Get
            If fFromHdr Then
                ' The cached text is the exact downloaded bytes decoded as ASCII, so it keeps the
                ' server's original line folding.
                If String.IsNullOrEmpty(mstrMsgHeaderText) Then
                    If momailMsgHeaders Is Nothing Then
                        PIncMsgHeaderText = String.Empty
                    Else
                        PIncMsgHeaderText = String.Empty
                        For Each mimeHdr As MimeHeader In momailMsgHeaders.Headers
                            PIncMsgHeaderText &= mimeHdr.Name & ": " & mimeHdr.Raw.Replace(Chr(9), " "c) & vbCrLf
                        Next
                    End If
                Else
                    PIncMsgHeaderText = mstrMsgHeaderText
                End If
            Else
                If moMailMsg Is Nothing Then
                    PIncMsgHeaderText = String.Empty
                Else
                    PIncMsgHeaderText = String.Empty
                    For Each mimeHdr As MimeHeader In moMailMsg.Headers
                        PIncMsgHeaderText &= mimeHdr.Name & ": " & mimeHdr.Raw.Replace(Chr(9), " "c) & vbCrLf
                    Next
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PIncMsgHeaderName(ByVal fFromHdr As Boolean, ByVal intIndex As Integer) As String
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            PIncMsgHeaderName = CleanAddressHeader(oMailMsg.Headers.Item(intIndex).Name)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when the chosen message is not loaded or when its header collection throws, so
    ''' callers can loop from 0 to count - 1 without a separate check.
    ''' </summary>
    Public ReadOnly Property PIncMsgHeaderCount(ByVal fFromHdr As Boolean) As Integer
        Get
            Dim oMailMsg As Rebex.Mail.MailMessage
            oMailMsg = WhichMessage(fFromHdr)
            If oMailMsg IsNot Nothing Then
                Try
                    PIncMsgHeaderCount = oMailMsg.Headers.Count
                Catch ex As Exception
                    PIncMsgHeaderCount = 0
                End Try
            Else
                PIncMsgHeaderCount = 0
            End If
        End Get
    End Property

    Public Property PIncHtmlText() As String
        Get
            If moMailMsg.HasBodyHtml Then
                PIncHtmlText = moMailMsg.BodyHtml
            Else
                PIncHtmlText = String.Empty
            End If
        End Get
        Set(value As String)
            moMailMsg.BodyHtml = value
        End Set
    End Property

    Public Property PIncBodyText() As String
        Get
            If moMailMsg.HasBodyText Then
                PIncBodyText = moMailMsg.BodyText
            Else
                PIncBodyText = String.Empty
            End If
        End Get
        Set(value As String)
            moMailMsg.BodyText = value
        End Set
    End Property

    Public ReadOnly Property PIncIsSigned() As Boolean
        Get
            PIncIsSigned = moMailMsg.IsSigned
        End Get
    End Property

    Public ReadOnly Property PIncIsEncrypted() As Boolean
        Get
            PIncIsEncrypted = moMailMsg.IsEncrypted
        End Get
    End Property

    Public ReadOnly Property PIncAttachmentCount() As Integer
        Get
            PIncAttachmentCount = moMailMsg.Attachments.Count
        End Get
    End Property

    ''' <summary>
    ''' idxAtt is zero-based into the full message's attachments. The result is non-zero only when
    ''' that attachment is an embedded message; a bad index or any other error also gives 0.
    ''' </summary>
    Public ReadOnly Property PIncAttachmentCount4Msg(ByVal idxAtt As Integer) As Integer
        Get
            'Needed b/c INSIDE OF MAIN MESSAGE there is a MIME part that is a Message (message/rfc822) instead of a html, file, etc...
            Dim oAttColl As AttachmentCollection
            Try
                ' ContentMessage is set only for attachments that are themselves mail messages;
                ' ordinary file parts leave it Nothing.
                If moMailMsg.Attachments(idxAtt).ContentMessage Is Nothing Then
                    PIncAttachmentCount4Msg = 0
                    Exit Property
                End If
                oAttColl = moMailMsg.Attachments(idxAtt).ContentMessage.Attachments
                If oAttColl Is Nothing Then
                    PIncAttachmentCount4Msg = 0
                    Exit Property
                Else
                    PIncAttachmentCount4Msg = oAttColl.Count
                End If
            Catch ex As Exception
                PIncAttachmentCount4Msg = 0
            End Try
        End Get
    End Property

    Public ReadOnly Property PIncResourceCount4Msg(ByVal idxAtt As Integer) As Integer
        Get
            'Needed b/c INSIDE OF MAIN MESSAGE there is a MIME part that is a Message (message/rfc822) instead of a html, file, etc...
            Dim oResCol As LinkedResourceCollection
            Try
                If moMailMsg.Attachments(idxAtt).ContentMessage Is Nothing Then
                    PIncResourceCount4Msg = 0
                    Exit Property
                End If

                oResCol = moMailMsg.Attachments(idxAtt).ContentMessage.Resources
                If oResCol Is Nothing Then
                    PIncResourceCount4Msg = 0
                    Exit Property
                Else
                    PIncResourceCount4Msg = oResCol.Count
                End If
            Catch ex As Exception
                PIncResourceCount4Msg = 0
            End Try
        End Get
    End Property

    Public ReadOnly Property PIncResourceCount() As Integer
        Get
            PIncResourceCount = moMailMsg.Resources.Count
        End Get
    End Property

    ''' <summary>
    ''' The index is zero-based. An invalid index or field value raises an exception, since only
    ''' AttachmentData's Case Else guards the field.
    ''' </summary>
    Public ReadOnly Property PIncAttachmentData(ByVal idx As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            Dim oAttachment As Rebex.Mail.Attachment
            oAttachment = moMailMsg.Attachments(idx)
            PIncAttachmentData = AttachmentData(oAttachment, enumAttField)
        End Get
    End Property

    ''' <summary>
    ''' idxMain must point at an attachment whose ContentMessage is set. Use PIncAttachmentCount4Msg
    ''' first to learn how many inner attachments there are.
    ''' </summary>
    Public ReadOnly Property PIncAttachmentData4Msg(ByVal idxMain As Integer, ByVal idxAtt As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            'Needed b/c INSIDE OF MAIN MESSAGE there is a MIME part that is a Message (message/rfc822) instead of a html, file, etc...
            Dim oAttachment As Rebex.Mail.Attachment
            oAttachment = moMailMsg.Attachments(idxMain).ContentMessage.Attachments(idxAtt)
            PIncAttachmentData4Msg = AttachmentData(oAttachment, enumAttField)
        End Get
    End Property

    Public ReadOnly Property PIncResourceData(ByVal idx As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            Dim oResource As Rebex.Mail.LinkedResource
            oResource = moMailMsg.Resources(idx)
            PIncResourceData = ResourceData(oResource, enumAttField)
        End Get
    End Property

    Public ReadOnly Property PIncResourceData4Msg(ByVal idxMain As Integer, ByVal idxRes As Integer, ByVal enumAttField As MailAttachmenField) As String
        Get
            'Needed b/c INSIDE OF MAIN MESSAGE there is a MIME part that is a Message (message/rfc822) instead of a html, file, etc...
            Dim oAttachment As Rebex.Mail.LinkedResource
            oAttachment = moMailMsg.Attachments(idxMain).ContentMessage.Resources(idxRes)
            PIncResourceData4Msg = ResourceData(oAttachment, enumAttField)
        End Get
    End Property

    ''' <summary>
    ''' Only the POP3 client is created here. The SMTP client is created later, by each send.
    ''' </summary>
    Public Sub New()

        CreatePop3()

        PSslAllowAllSuites = False 'means use default list to make  SSL connection
    End Sub

    ''' <summary>
    ''' Used both at construction and after every disconnect. The three settings make the library
    ''' tolerate malformed line endings, headers and signatures instead of failing the whole
    ''' download.
    ''' </summary>
    Private Sub CreatePop3()
        moPop3 = New Pop3
        moPop3.Settings.IgnoreInvalidEndings = True 'WARNING/ DO NOT omit. default = Not true !!!
        moPop3.Settings.IgnoreUnparsableHeaders = True 'do not throw exceptions if message has invalid headers
        moPop3.Settings.IgnoreUnparsableSignatures = True 'do not throw exceptions if message has invalid signature
    End Sub

#Region "Common Pop3 & Smtp"

    ''' <summary>
    ''' Purpose:   take exception from POP3 operation and produce a string
    '''            to be used as an error message
    ''' Notes:     examine exception status -- if error is
    '''            "timeout", then return the last response from the server plus the exception error message
    '''            -- else return the exception message, plus an indication of which function
    '''            generated the error, plus the exception status
    ''' </summary>
    ''' <param name="ex">The exception to translate and reformat</param>
    ''' <param name="strFunction">name of hosting function</param>
    ''' <param name="fTimeOut">true exception deemed to be a timeout</param>
    ''' <param name="fDisconnected">Typically when a connection timeout occurs we should also detect that 
    ''' the line is not up anymore.</param>
    ''' <returns>reformatted error message</returns>
    ''' <remarks></remarks>

    Private Function Pop3ExceptionErrMsg(ByVal ex As Exception, ByVal strFunction As String, ByRef fTimeOut As Boolean, ByRef fDisconnected As Boolean) As String
        ' Both flags are cleared first, so the caller sees only this exception's classification.
        ' The AsyncError branch recurses on the inner exception, which may then set either flag.
        fTimeOut = False
        fDisconnected = False

        ' The order of the TypeOf tests decides the classification: the POP3-specific branch is
        ' tried before the general network-session branch.
        If TypeOf ex Is Rebex.Net.Pop3Exception Then
            Dim oPop3Ex As Rebex.Net.Pop3Exception
            oPop3Ex = CType(ex, Rebex.Net.Pop3Exception)
            Select Case oPop3Ex.Status
                Case Pop3ExceptionStatus.Timeout
                    ' Because the field also holds sent commands, a timeout right after PASS would
                    ' quote the password. Such text is replaced with a masked placeholder, giving
                    ' for example "<timeout message> / PASS ********** (Login, Rbx)".
                    Dim strLastResponse As String = mstrResponse
                    If Not String.IsNullOrEmpty(strLastResponse) Then
                        If strLastResponse.StartsWith("pass", StringComparison.OrdinalIgnoreCase) Then
                            strLastResponse = "PASS **********"
                        End If
                    End If
                    Pop3ExceptionErrMsg = String.Format("{0} / {1} ({2}, Rbx)", _
                                                        ex.Message, _
                                                        strLastResponse, _
                                                        strFunction)
                    fTimeOut = True
                Case Rebex.Net.Pop3ExceptionStatus.AsyncError
                    'since the inner exception is available it is examined
                    'to set the return value
                    If oPop3Ex.InnerException Is Nothing Then
                        Pop3ExceptionErrMsg = String.Format("{0} / {1} (Rbx/{2})", ex.Message, strFunction, oPop3Ex.Status)
                    Else
                        ' The caller's function name gets "/AsyncError" appended, so nested
                        ' failures read like "Login/AsyncError".
                        Pop3ExceptionErrMsg = Pop3ExceptionErrMsg(oPop3Ex.InnerException, strFunction & "/AsyncError", fTimeOut, fDisconnected)
                    End If
                ' When the exception text is longer than 5 characters and is already the tail of
                ' the last response, it is not repeated. For example, response "-ERR mailbox
                ' locked" with message "mailbox locked" gives "mailbox locked (Login,
                ' Rbx/ProtocolError)".
                Case Rebex.Net.Pop3ExceptionStatus.ConnectionClosed, Rebex.Net.Pop3ExceptionStatus.ProtocolError
                    'in some cases the server response SHOULD be in the exception already, check
                    If ex.Message.Length > 5 And Me.mstrResponse.EndsWith(ex.Message, StringComparison.InvariantCultureIgnoreCase) Then
                        Pop3ExceptionErrMsg = String.Format("{0} ({1}, Rbx/{2})", ex.Message, strFunction, oPop3Ex.Status)
                    Else
                        Pop3ExceptionErrMsg = String.Format("{0}, Server response: {1} ({2}, Rbx/{3})", _
                                                           ex.Message, Me.mstrResponse, strFunction, oPop3Ex.Status)
                    End If
                Case Rebex.Net.Pop3ExceptionStatus.ServerProtocolViolation, Rebex.Net.Pop3ExceptionStatus.UnclassifiableError
                    Pop3ExceptionErrMsg = String.Format("{0} ({1}, Rbx/{2})", ex.Message, strFunction, oPop3Ex.Status)
                Case Else
                    Pop3ExceptionErrMsg = String.Format("{0} ({1}, Rbx/{2})", ex.Message, strFunction, oPop3Ex.Status)
            End Select
        ElseIf TypeOf ex Is Rebex.Net.NetworkSessionException Then
            Dim oNetEx As Rebex.Net.NetworkSessionException
            oNetEx = CType(ex, Rebex.Net.NetworkSessionException)
            Pop3ExceptionErrMsg = String.Format("{0} ({1}, NwSess)", ex.Message, strFunction)
            ' Only this branch marks the session as lost. Callers combine the flag with the
            ' timeout flag for EDeleteMsgDone and EGetMsgHeadersDone.
            fDisconnected = True
        Else
            Pop3ExceptionErrMsg = String.Format("{0} ({1}, Gen)", ex.Message, strFunction)
        End If

    End Function

    ''' <summary>
    ''' Purpose:   given an exception generated by the SMTP send process create
    '''            a "standardized" descriptive error message
    ''' </summary>
    ''' <param name="ex">The exception.</param>
    ''' <param name="strFunction">Name of generating function.</param>
    ''' <param name="oSmtpStatus">key SMTP parms object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SmtpExceptionErrMsg(ByVal ex As Exception, ByVal strFunction As String, _
        ByVal oSmtpStatus As CSmtpParms) As String


        ' Produces a one-line error text whose suffix marks its origin: "Rbx" for library
        ' exceptions and "Gen" for anything else.
        If TypeOf ex Is Rebex.Net.SmtpException Then
            Dim oSmtpEx As Rebex.Net.SmtpException = DirectCast(ex, Rebex.Net.SmtpException)
            ' For a timeout, the last stored server response is appended after the exception
            ' message.
            If oSmtpEx.Status = SmtpExceptionStatus.Timeout Then
                SmtpExceptionErrMsg = String.Format("{0} / {1} ({2}, Rbx)", _
                                                   ex.Message, _
                                                   oSmtpStatus.PServerResponse, _
                                                   strFunction)
            ElseIf oSmtpEx.Status = SmtpExceptionStatus.AsyncError Then
                If oSmtpEx.InnerException Is Nothing Then
                    SmtpExceptionErrMsg = String.Format("{0} ({1}, Rbx)", ex.Message, strFunction)
                Else
                    ' Besides returning the inner exception's message, this case overwrites
                    ' PServerResponse on the parms object. The final ESendMsgsDone therefore
                    ' carries this text.
                    SmtpExceptionErrMsg = String.Format("AsyncError: {0} ({1}, Rbx)", ex.InnerException.Message, strFunction)
                    oSmtpStatus.PServerResponse = SmtpExceptionErrMsg
                End If

            Else
                ' Other SMTP failures prefer the raw server reply over the exception message, so
                ' the status code the server sent is kept.
                SmtpExceptionErrMsg = String.Format("{0} ({1}, Rbx)", SmtpErrExceptionMsgRaw(oSmtpEx), strFunction)
            End If
        Else
            SmtpExceptionErrMsg = String.Format("{0} ({1}, Gen)", ex.Message, strFunction)
        End If
    End Function
    ''' <summary>
    ''' Returns the server's raw reply line when the exception carries one, for example a "550 ..."
    ''' line. Otherwise it returns the exception message.
    ''' </summary>
    Private Function SmtpErrExceptionMsgRaw(ByVal ex As Exception) As String
        If TypeOf ex Is Rebex.Net.SmtpException Then
            Dim oSmtpEx As Rebex.Net.SmtpException = DirectCast(ex, Rebex.Net.SmtpException)
            ' OrElse keeps Response.Raw from being read when Response is Nothing.
            If IsNothing(oSmtpEx.Response) OrElse String.IsNullOrEmpty(oSmtpEx.Response.Raw) Then
                SmtpErrExceptionMsgRaw = oSmtpEx.Message
            Else
                SmtpErrExceptionMsgRaw = oSmtpEx.Response.Raw
            End If
        Else
            SmtpErrExceptionMsgRaw = ex.Message
        End If
    End Function
#End Region

#Region "Pop3"
    '*******************

    ''' <summary>
    ''' Purpose: handle the event POP3_CommandSend and transfer data to Access
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub POP3_CommandSend(ByVal sender As Object, ByVal e As Rebex.Net.Pop3CommandSentEventArgs) Handles moPop3.CommandSent
        'raised every time pop3 command is sent to the server (offers logging of entire dialog). 
        mstrResponse = e.Command
        ' mstrResponse above is updated before the event. Any exception thrown by a COM handler is
        ' swallowed, so it cannot abort the library's command processing.
        Try
            RaiseEvent EPop3DataSent(e.Command)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Purpose: handle the event POP3_ResponseRead and transfer data to Access
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub POP3_ResponseRead(ByVal sender As Object, ByVal e As Rebex.Net.Pop3ResponseReadEventArgs) Handles moPop3.ResponseRead


        ' Stored before raising, so an error formatted while a handler runs already sees this
        ' response.
        mstrResponse = e.Response
        Try
            'response Read is raised after each command receives a response (offers logging of entire dialog).
            RaiseEvent EPop3DataReceived(e.Response)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Trims surrounding whitespace and turns Nothing or empty into an empty string, so callers
    ''' always get a string.
    ''' </summary>
    Private Function CleanAddressHeader(ByVal strDirtyHeader As String) As String
        If String.IsNullOrEmpty(strDirtyHeader) Then
            CleanAddressHeader = String.Empty
        Else
            CleanAddressHeader = strDirtyHeader.Trim
        End If
    End Function

    Private Function MailAddr2String(ByVal mailAddr As Rebex.Mime.Headers.MailAddress) As String
        MailAddr2String = mailAddr.ToString
    End Function

    ''' <summary>
    ''' Purpose: handle the event moPop3.StateChanged and transfer data to Access
    '''          raises EPop3Disconnected when the connection is lost unexpectedly
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub moPop3_StateChanged(ByVal sender As Object, ByVal e As Rebex.Net.Pop3StateChangedEventArgs) Handles moPop3.StateChanged
        ' Only a transition into Disconnected from a connected state is reported, and only while
        ' neither a connect nor a disconnect chain is running. During connect or disconnect, the
        ' callbacks of those chains report instead.
        Select Case e.NewState
            Case Rebex.Net.Pop3State.Disconnected
                Select Case e.OldState
                    Case Rebex.Net.Pop3State.Disconnected, Rebex.Net.Pop3State.Connecting
                        'do nothing, we were really already disconnected
                    Case Else
                        ' Both flags are evaluated with the non-short-circuit And. The outcome is
                        ' the same, since both are plain Boolean fields.
                        If Not mfPop3DisconnectInProgress And Not mfPop3ConnectionInProgress Then
                            'probably the server cut the connection
                            ' Best behavior is to raise an event to Access
                            RaiseEvent EPop3Disconnected(Pop3State.Ready)
                        End If

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Forwards library progress unchanged apart from the CInt narrowing.
    ''' </summary>
    Private Sub Pop3_TransferProgress(ByVal sender As Object, ByVal e As Rebex.Net.Pop3TransferProgressEventArgs) Handles moPop3.TransferProgress
        RaiseEvent EPop3Progress(CInt(e.BytesTransferred), CInt(e.BytesSinceLastEvent))
    End Sub

    ''' <summary>
    ''' Parses MIME text into either momailMsgHeaders or moMailMsg. The first load failure relaxes
    ''' the options through MailMsgLoadErrEvent and loads once more from the start. A second failure
    ''' is rethrown as an ApplicationException, so the function returns True or throws and never
    ''' returns False.
    ''' </summary>
    Public Function M_ConstructMessage(ByVal fUseHdr As Boolean, ByVal strMsgSource As String) As Boolean
        'create the MailMessage object from the MIME data in a string
        '  for broad utility, without file transfers, we use a string into a memory stream
        '  for the message source

        Dim iostrm As IO.MemoryStream
        Dim strmReadr As IO.StreamWriter
        Dim oMsgUtil As Rebex.Mail.MailMessage

        ' The text is encoded as ASCII, so any character outside 0-127 reaches the parser as "?".
        ' Input is expected to be MIME that is already 7-bit encoded.
        iostrm = New IO.MemoryStream
        strmReadr = New IO.StreamWriter(iostrm, System.Text.Encoding.ASCII)
        strmReadr.Write(strMsgSource)
        strmReadr.Flush()
        iostrm.Position = 0

        oMsgUtil = New Rebex.Mail.MailMessage

        Try

            ' The new message keeps the library's default options, unlike downloads, which go
            ' through SetOptions4MailMsg.
            Try
                oMsgUtil.Load(iostrm)
            Catch exMime As Exception
                MailMsgLoadErrEvent(oMsgUtil, exMime.Message)
                ' The stream is rewound because the failed load consumed part of it.
                iostrm.Position = 0
                'WARNING: if select same line as above we may throw forever ...
                oMsgUtil.Load(iostrm)
            End Try
            M_ConstructMessage = True
        Catch ex As Exception
            Throw New ApplicationException("Construct message: " & ex.Message)
        Finally
            ' Runs even when loading threw, so the chosen field then holds the partly loaded
            ' message. Since the field is assigned after Load, its UnparsableHeader handler does
            ' not fire for this parse.
            If fUseHdr Then
                momailMsgHeaders = Nothing
                momailMsgHeaders = oMsgUtil
            Else
                moMailMsg = Nothing
                moMailMsg = oMsgUtil
            End If

            strmReadr.Close()
            strmReadr = Nothing
            iostrm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a one-attachment message from plain strings and writes it straight to a file. It does
    ''' not touch moMailMsg or momailMsgHeaders.
    ''' </summary>
    Public Sub M_ConstructVCheckMsg(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, _
                                  ByVal strMsgBody As String, ByVal strAttachmentName As String, _
                                  ByVal strAttachmentContent As String, ByVal strSaveToTempFile As String)
        Dim oMailMsg As Rebex.Mail.MailMessage
        oMailMsg = New Rebex.Mail.MailMessage

        ' Build errors become an ApplicationException and save errors an IOException, so a caller
        ' can tell whether the data or the file target failed.
        Try
            oMailMsg.From.Add(strFrom)
            oMailMsg.To = strTo
            oMailMsg.Subject = strSubject
            oMailMsg.BodyText = strMsgBody
            'Add the attachment
            Dim attachment As Rebex.Mail.Attachment
            Dim encoding As System.Text.Encoding = System.Text.Encoding.ASCII
            attachment = New Rebex.Mail.Attachment(encoding.GetBytes(strAttachmentContent), strAttachmentName)
            attachment.FileName = strAttachmentName
            oMailMsg.Attachments.Add(attachment)
        Catch ex As Exception
            Throw New ApplicationException("Error making VCheck message: " & ex.Message)
        End Try

        ' Saved in MIME format to the path given, with no change to any field of this class.
        Try
            oMailMsg.Save(strSaveToTempFile, MailFormat.Mime)
        Catch ex As Exception
            Throw New IO.IOException(ex.Message)
        End Try

    End Sub

    Public Function M_ConstructContentcheckMsg(ByVal strFrom As String, ByVal strHeaderName As String, _
                                ByVal strHeaderValue As String, ByVal strSubject As String, _
                                ByVal strHtml As String, ByVal strAtts As String) As Boolean
        Dim oMailMsg As Rebex.Mail.MailMessage
        oMailMsg = New Rebex.Mail.MailMessage
        Dim strFileNames As String()
        Dim i As Integer
        Dim attachment As Rebex.Mail.Attachment

        If Not String.IsNullOrEmpty(strFrom) Then
            Try
                oMailMsg.From.Add(strFrom)
            Catch ex As Exception
                Throw New ApplicationException("[1]From address seems to have incorrect syntax. " & ex.Message)
            End Try
        End If

        ' A custom header is added only when both name and value are non-empty. Half a pair is
        ' silently dropped.
        If Not String.IsNullOrEmpty(strHeaderName) And Not String.IsNullOrEmpty(strHeaderValue) Then
            oMailMsg.Headers.Add(strHeaderName, strHeaderValue)
        End If

        If Not String.IsNullOrEmpty(strSubject) Then
            oMailMsg.Subject = strSubject
        End If

        If Not String.IsNullOrEmpty(strHtml) Then
            oMailMsg.BodyHtml = strHtml
        End If

        If Not String.IsNullOrEmpty(strAtts) Then
            ' Split keeps empty entries, so "a.pdf;b.exe" gives two attachments while "a.pdf;"
            ' gives a second one with an empty name.
            strFileNames = strAtts.Split(";"c)
            For i = LBound(strFileNames) To UBound(strFileNames)
                attachment = New Rebex.Mail.Attachment()
                ' Every attachment gets the same fixed placeholder content as
                ' application/octet-stream. Only the file name differs.
                attachment.SetContent("n'importe quoi", "application/octet-stream")
                attachment.FileName = strFileNames(i)
                oMailMsg.Attachments.Add(attachment)
                attachment = Nothing
            Next
        End If

        'Assign the msg for global use
        moMailMsg = oMailMsg
        M_ConstructContentcheckMsg = True

    End Function

    Private Function MailMsg2Mime(ByVal mailMsg As Rebex.Mail.MailMessage) As Rebex.Mime.MimeMessage
        Dim ioStrm As IO.MemoryStream

        ioStrm = New IO.MemoryStream
        mailMsg.Save(ioStrm)
        ioStrm.Flush()
        ioStrm.Position = 0

        MailMsg2Mime = New Rebex.Mime.MimeMessage()

        SetOptions4MimeMsg(MailMsg2Mime)

        MailMsg2Mime.Load(ioStrm)

    End Function

    ''' <summary>
    ''' Splits a media type at "/" and returns the part at idx, or an empty string when that part
    ''' does not exist. For example, "text/html" gives "text" for 0, "html" for 1 and "" for 2.
    ''' </summary>
    Private Function ParseMediaType(ByVal strMediaType As String, ByVal idx As Integer) As String
        If String.IsNullOrEmpty(strMediaType) Then
            ParseMediaType = String.Empty
            Exit Function
        Else
            'Expecting: text/html; charset=iso-8859-1
            Dim strSplitted As String() = strMediaType.Split("/"c)
            If idx < strSplitted.Length Then
                ParseMediaType = strSplitted(idx)
            Else
                ParseMediaType = String.Empty
            End If
        End If
    End Function

    ''' <summary>
    ''' An unknown field value throws instead of returning an empty string, unlike GetAddressField.
    ''' </summary>
    Private Function AttachmentData(ByVal att As Rebex.Mail.Attachment, ByVal enumAttField As MailAttachmenField) As String
        Select Case enumAttField
            Case MailAttachmenField.Displayname
                AttachmentData = att.DisplayName
            Case MailAttachmenField.Filename
                AttachmentData = att.FileName
            Case MailAttachmenField.MediaType
                AttachmentData = att.ContentType.MediaType
            Case MailAttachmenField.ContentType
                AttachmentData = ParseMediaType(att.ContentType.MediaType, 0)
            Case MailAttachmenField.ContentSubType
                AttachmentData = ParseMediaType(att.ContentType.MediaType, 1)
            Case Else
                Throw New ApplicationException("AttachmentData: invalid Field value")
        End Select
    End Function

    ''' <summary>
    ''' The file name comes from the Content-Disposition filename first, then from the Content-Type
    ''' "name" parameter. Errors while reading the disposition are ignored, so the fallback is still
    ''' tried.
    ''' </summary>
    Private Function GetFilename4Resource(ByVal resou As Rebex.Mail.LinkedResource) As String
        'Get the name of the file of the resource , either from ContentDisposition or ContentType 
        Dim strName As String
        strName = String.Empty
        Try
            If resou.ContentDisposition IsNot Nothing Then
                strName = resou.ContentDisposition.FileName
            End If
        Catch e As Exception
            'do nothing;
        End Try
        If String.IsNullOrEmpty(strName) Then
            If resou.ContentType IsNot Nothing Then
                strName = resou.ContentType.Parameters("name")
            End If
        End If

        Return strName

    End Function

    ''' <summary>
    ''' For resources, both Displayname and Filename resolve through GetFilename4Resource, since the
    ''' same name lookup serves both.
    ''' </summary>
    Private Function ResourceData(ByVal resou As Rebex.Mail.LinkedResource, ByVal enumAttField As MailAttachmenField) As String
        Select Case enumAttField
            Case MailAttachmenField.Displayname
                ResourceData = GetFilename4Resource(resou)
            Case MailAttachmenField.Filename
                ResourceData = GetFilename4Resource(resou)
            Case MailAttachmenField.MediaType
                ResourceData = resou.ContentType.MediaType
            Case MailAttachmenField.ContentType
                ResourceData = ParseMediaType(resou.ContentType.MediaType, 0)
            Case MailAttachmenField.ContentSubType
                ResourceData = ParseMediaType(resou.ContentType.MediaType, 1)
            Case Else
                Throw New ApplicationException("ResourceData: invalid Field value")
        End Select
    End Function

    ''' <summary>
    ''' The stored command lets AsyncBeginSendDone tell whether a protocol error came right after
    ''' MAIL FROM.
    ''' </summary>
    Private Sub SMTP_CommandSent(ByVal sender As Object, ByVal e As Rebex.Net.SmtpCommandSentEventArgs) Handles moSmtp.CommandSent
        mstrLastSmtpCommand = e.Command
        RaiseEvent ESmtpCommandSent(e.Command)
    End Sub

    Private Sub SMTP_ResponseRead(ByVal sender As Object, ByVal e As Rebex.Net.SmtpResponseReadEventArgs) Handles moSmtp.ResponseRead

        RaiseEvent ESmtpDataReceived(e.Response)
    End Sub

    Private Sub SMTP_Progress(ByVal sender As Object, ByVal e As Rebex.Net.SmtpTransferProgressEventArgs) Handles moSmtp.TransferProgress

        RaiseEvent ESmtpProgress(CInt(e.BytesTransferred), CInt(e.BytesSinceLastEvent))
    End Sub


    ''' <summary>
    ''' COM handlers receive only the recipient and raw reply. Ignore is left False, so this class
    ''' does not mark the rejection as ignored.
    ''' </summary>
    Private Sub moSmtp_RejectedRecipient(sender As Object, e As Rebex.Net.SmtpRejectedRecipientEventArgs) Handles moSmtp.RejectedRecipient

        RaiseEvent ESmtpRejectedRecipient(e.Recipient, e.Response.Raw)
        'reset value to its default
        e.Ignore = False
    End Sub
    ''' <summary>
    ''' Removes characters 0 through 31, except that a tab becomes a space.
    ''' "Hello&lt;CR&gt;&lt;LF&gt;" becomes "Hello", and "A&lt;TAB&gt;B" becomes "A B".
    ''' </summary>
    Private Function CleanSubject(ByVal rawSubject As String) As String
        If String.IsNullOrEmpty(rawSubject) Then
            CleanSubject = String.Empty
            Exit Function
        End If

        ' A StringBuilder is used so the 32 Replace passes change one buffer instead of creating a
        ' new string each time.
        Dim temp As New System.Text.StringBuilder(rawSubject)
        Dim n As Integer
        'some subject lines end with this 13,10 (CR-LF)
        For n = 0 To 31 ' treat all special characters up to and including 31 in ASCII table (space=32)
            ' The tab must be handled before removal, since otherwise the general branch would
            ' delete it and join the words on either side.
            If n = 9 Then 'tab(9) represent by white space (32)
                temp.Replace(Chr(n), Chr(32))
            Else
                'all chars below space removed
                temp.Replace(Chr(n).ToString(), String.Empty)
            End If
        Next
        CleanSubject = temp.ToString()
    End Function

    'get the Message Subject safely because reading it may fail for some encodings like UTF-8, etc ...
    Private Function MessageSubjectSafe(ByVal mailMsg As MailMessage) As String
        ' When decoding the Subject property throws, the raw undecoded header text for "subject"
        ' is returned instead.
        Try
            MessageSubjectSafe = mailMsg.Subject
        Catch ex As Exception
            MessageSubjectSafe = mailMsg.Headers.Item("subject").Raw
        End Try
    End Function
    ''' <summary>
    ''' Only the full-message handler marks the bad header as ignored. The fHdr argument tells the
    ''' caller which of the two message fields raised it.
    ''' </summary>
    Private Sub moMailMsg_UnparsableHeader(sender As Object, e As MimeUnparsableHeaderEventArgs) Handles moMailMsg.UnparsableHeader
        e.Ignore = True
        RaiseEvent EMsgUnparsebleHeader(False, e.Name, e.Raw, e.Error.Message, e.Status.ToString)
    End Sub
    ''' <summary>
    ''' This handler passes True as fHdr and leaves e.Ignore as the library set it.
    ''' </summary>
    Private Sub momailMsgHeaders_UnparsableHeader(sender As Object, e As MimeUnparsableHeaderEventArgs) Handles momailMsgHeaders.UnparsableHeader
        RaiseEvent EMsgUnparsebleHeader(True, e.Name, e.Raw, e.Error.Message, e.Status.ToString)
    End Sub
    Private Sub moLogWriterEvent_ETrace(ByVal strData As String) Handles moLogWriterEvent.ETrace
        'forward the trace event
        RaiseEvent ETrace(strData)
    End Sub
    ''' <summary>
    ''' Starts the async connect chain and returns True once it is started; the outcome comes later
    ''' through EPop3ConnectDone. Host, user and password are stored because AsyncConnectDone needs
    ''' them for BeginLogin. Message list, count, UIDL flag and certificate result are reset, so
    ''' nothing from a previous session leaks in.
    ''' </summary>
    Public Function M_Pop3Connect(ByVal strHost As String, _
        ByVal intPort As Integer, _
        ByVal intDelaySinceLastLogin As Integer, _
        ByVal strUser As String, ByVal strPwd As String, _
        ByVal enuSSLOption As C_SmtpClient.SSLOption, _
        ByRef strErrMsg As String) As Boolean

        Dim m_async As IAsyncResult

        'save parms that are required both for connect and for login
        'reset key state vars
        mstrHost = strHost
        ' The password stays in memory for the life of the object and can be read back through
        ' PPop3Pwd.
        mstrUser = strUser
        mstrPwd = strPwd
        mstrResponse = String.Empty
        moMsgList = Nothing
        mintMessageCount = 0
        mfPop3ConnectionInProgress = False
        ' Each new session tries UIDL again, even if a previous server refused it.
        Me.mfTryUIDL = True

        ' Cleared here so a certificate remark from an earlier session is not appended to this
        ' session's errors.
        moPop3ServerParms.PstrSslCertCheckResult = String.Empty
        mstrPop3SSLConnectionInfo = String.Empty

        ' Only one log writer can be installed. The LOGIN-DELAY check therefore happens only when
        ' tracing is None, because only that case installs the CAPA parser.
        Select Case menumPop3Traceoption
            Case TraceOption.None
                ' A caller that passes 0 or less asks for no delay check, and any writer left on
                ' the client is removed.
                If intDelaySinceLastLogin > 0 Then
                    'parse the CAPA response to check the LOGIN-DELAY
                    moPop3.LogWriter = New CLannetraParseCapa
                Else
                    moPop3.LogWriter = Nothing
                End If

            ' The library's own file writer at verbose level. How it formats the file is up to the
            ' library.
            Case TraceOption.ToFileHexencode
                If Not String.IsNullOrEmpty(mstrPop3TraceFile) Then
                    moPop3.LogWriter = New Rebex.FileLogWriter(mstrPop3TraceFile, Rebex.LogLevel.Verbose)
                End If

            Case TraceOption.ToFileCleartext
                If Not String.IsNullOrEmpty(mstrPop3TraceFile) Then
                    moPop3.LogWriter = New CLannetraLogwriterClear(mstrPop3TraceFile, True)
                End If

            ' A new event writer is created for every connect. Through WithEvents its ETrace is
            ' forwarded as this class's ETrace.
            Case TraceOption.ToEvent
                moLogWriterEvent = New CLannetraLogwriterEvent
                moPop3.LogWriter = moLogWriterEvent

        End Select

        Try
            Dim intPortTranslated As Integer
            Dim enumRdlSSLmode As Rebex.Net.SslMode
            enumRdlSSLmode = SslMode.None
            Dim oTlsParms As TlsParameters
            oTlsParms = New TlsParameters

            ' A port of -1 means the default port for the chosen mode; any other value is used as
            ' given.
            intPortTranslated = intPort
            ' Masking off SSLCheckCertificate leaves only the mode. For example, AlwaysSSL
            ' combined with SSLCheckCertificate is treated as AlwaysSSL here.
            Select Case enuSSLOption And Not C_SmtpClient.SSLOption.SSLCheckCertificate
                Case C_SmtpClient.SSLOption.NoSSL
                    ' 110 is the standard POP3 port.
                    If intPort = -1 Then intPortTranslated = 110

                Case Else
                    ' When the caller did not request a certificate check, CCertVerif is
                    ' installed. It records problems in moPop3ServerParms instead of failing the
                    ' handshake.
                    If (enuSSLOption And C_SmtpClient.SSLOption.SSLCheckCertificate) <> C_SmtpClient.SSLOption.SSLCheckCertificate Then
                        moPop3.Settings.SslServerCertificateVerifier = New CCertVerif(moPop3ServerParms)
                    End If

                    ' When the flag is off, the setting is left alone and the library's default
                    ' suite list applies. The value is written exactly as the existing comment
                    ' shows it.
                    If Me.PSslAllowAllSuites Then
                        moPop3.Settings.SslAllowedSuites = CLng("549755813887") 'Hex = &H7FFFFFFFFF
                    End If
                    If Me.PSslAllowAllVersions Then
                        moPop3.Settings.SslAllowedVersions = CInt("65535") 'Hex = 0xFFFF
                    End If


                    ' The same mask is applied again to choose between STARTTLS, implicit TLS and
                    ' an unsupported option.
                    Select Case enuSSLOption And Not C_SmtpClient.SSLOption.SSLCheckCertificate

                        Case C_SmtpClient.SSLOption.StartTls 'STARTTLS
                            enumRdlSSLmode = SslMode.Explicit
                            ' STARTTLS begins in plain text on the normal POP3 port and upgrades
                            ' afterwards.
                            If intPort = -1 Then intPortTranslated = 110

                        Case C_SmtpClient.SSLOption.AlwaysSSL 'True SSL
                            enumRdlSSLmode = SslMode.Implicit
                            ' 995 is the standard port for POP3 over implicit TLS.
                            If intPort = -1 Then intPortTranslated = 995

                        ' An unsupported option returns False without starting a connection or
                        ' raising an event. The verifier and suite settings made above stay on the
                        ' client.
                        Case Else
                            strErrMsg = String.Format("SSL option ({0} not supported)", enuSSLOption)
                            M_Pop3Connect = False
                            Exit Function

                    End Select
            End Select


            'connect to the pop3 server
            m_async = Rebex.Legacy.Pop3Extensions.BeginConnect(moPop3, strHost, intPortTranslated, enumRdlSSLmode, AddressOf AsyncConnectDone, intDelaySinceLastLogin)
            ' Set once BeginConnect has returned. From then on, moPop3_StateChanged treats drops
            ' as part of the connect chain, and every end of the chain clears the flag.
            mfPop3ConnectionInProgress = True
            M_Pop3Connect = True
        Catch ex As Exception
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            fTimeOut = False
            fDisconnected = False
            ' Only the text is used for a synchronous failure; the timeout and disconnect flags
            ' are computed and discarded.
            strErrMsg = Pop3ExceptionErrMsg(ex, "Connect/Sync", fTimeOut, fDisconnected)
            M_Pop3Connect = False
        End Try

    End Function

    ''' <summary>
    ''' Second step of the connect chain. It finishes the connect, records TLS details, checks
    ''' LOGIN-DELAY when the CAPA parser was installed, and then starts login or reports failure.
    ''' </summary>
    Private Sub AsyncConnectDone(ByVal asyncResult As IAsyncResult)
        Dim strResp As String
        Dim fCanDoApopLogin As Boolean = True
        Dim strNotOk As String = String.Empty
        Try
            ' The greeting returned here is not used further. Any failure goes to the outer Catch
            ' and ends the chain with EPop3ConnectDone(False).
            strResp = Rebex.Legacy.Pop3Extensions.EndConnect(moPop3, asyncResult)
            'save SSL connect info
            Try
                ' Both TlsSocket and Cipher are checked, because a plain connection has neither.
                If moPop3.TlsSocket IsNot Nothing AndAlso moPop3.TlsSocket.Cipher IsNot Nothing Then
                    mstrPop3SSLConnectionInfo = moPop3.TlsSocket.Cipher.ToString()
                End If
            Catch ex As Exception
                mstrPop3SSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
            End Try

            ' This is the Integer passed as state to BeginConnect in M_Pop3Connect: seconds since
            ' the last login, as the caller computed them.
            Dim intDelaySinceLastLogin As Integer = CInt(asyncResult.AsyncState)

            ' The delay check runs only when the parser is the current writer, which happens only
            ' when tracing was None and a positive delay was passed.
            If moPop3.LogWriter IsNot Nothing AndAlso TypeOf moPop3.LogWriter Is CLannetraParseCapa Then
                Dim oParseCapa As CLannetraParseCapa
                oParseCapa = CType(moPop3.LogWriter, CLannetraParseCapa)
                Dim strDelay As String
                Dim intDelay As Integer
                strDelay = String.Empty
                If oParseCapa.P_GetValue(CLannetraParseCapa.CAPAPARM_LoginDelay, strDelay) Then
                    If Integer.TryParse(strDelay, intDelay) Then
                        ' A server-advertised delay above 3600 seconds is ignored. For example,
                        ' with LOGIN-DELAY 900 and 300 seconds elapsed, login is refused locally,
                        ' while LOGIN-DELAY 7200 lets login go ahead.
                        If intDelay <= 3600 AndAlso intDelaySinceLastLogin < intDelay Then
                            strNotOk = String.Format("LOGIN-DELAY: login delay not yet elapsed (LOGIN-DELAY={0})", strDelay)
                            fCanDoApopLogin = False
                        End If
                    End If
                End If
                ' The parser is removed after one use, so it stops collecting the rest of the
                ' session's traffic.
                moPop3.LogWriter = Nothing
            End If

            If fCanDoApopLogin Then

                ' Authentication method selection is left to the library (Auto). The chain
                ' continues in AsyncLoginDone.
                Rebex.Legacy.Pop3Extensions.BeginLogin(moPop3, mstrUser, mstrPwd, Pop3Authentication.Auto, AddressOf AsyncLoginDone, Nothing)

            Else
                ' The connection is left open when login is refused because of the delay. It is up
                ' to the caller whether to disconnect.
                mfPop3ConnectionInProgress = False
                RaiseEvent EPop3ConnectDone(False, strNotOk)
            End If
        Catch ex As Exception
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            mfPop3ConnectionInProgress = False
            fDisconnected = False
            fTimeOut = False
            RaiseEvent EPop3ConnectDone(False, Pop3ExceptionErrMsg(ex, "Connect", fTimeOut, fDisconnected))
        End Try
    End Sub

    ''' <summary>
    ''' Third step of the connect chain. It requests the message list with unique ids while UIDL is
    ''' still allowed, otherwise with only sequence numbers and lengths. It is called again from
    ''' AsyncGetMsgListDone for the one retry without UIDL.
    ''' </summary>
    Private Sub GetMsgList()
        Dim enumLvl As Pop3ListFields
        ' The field is read at the time of the call, so the retry picks up the False just set by
        ' the caller.
        If Me.mfTryUIDL Then
            enumLvl = Pop3ListFields.SequenceNumber Or Pop3ListFields.UniqueId Or Pop3ListFields.Length
        Else
            enumLvl = Pop3ListFields.SequenceNumber Or Pop3ListFields.Length
        End If
        Rebex.Legacy.Pop3Extensions.BeginGetMessageList(moPop3, enumLvl, AddressOf AsyncGetMsgListDone, Nothing)
    End Sub

    ''' <summary>
    ''' Ends login. An authenticated session moves on to the message list; a rejected one ends the
    ''' chain with "Authentication failed", followed by the certificate remark when there is one.
    ''' </summary>
    Private Sub AsyncLoginDone(ByVal asyncResult As IAsyncResult)
        Dim strDetailedError As String
        Try
            Rebex.Legacy.Pop3Extensions.EndLogin(moPop3, asyncResult)
            ' EndLogin may return without throwing even when authentication did not succeed, so
            ' IsAuthenticated is checked explicitly.
            If moPop3.IsAuthenticated Then

                'Go to GetMsgList only if Login OK
                GetMsgList()
            Else
                ' Clearing the flag before raising means a drop caused by a handler disconnecting
                ' is not also reported as EPop3Disconnected.
                mfPop3ConnectionInProgress = False
                strDetailedError = "Authentication failed"
                If Not String.IsNullOrEmpty(moPop3ServerParms.PstrSslCertCheckResult) Then
                    strDetailedError &= " / Certif. validation: " & moPop3ServerParms.PstrSslCertCheckResult
                End If
                RaiseEvent EPop3ConnectDone(False, strDetailedError)
            End If
        Catch ex As Exception
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            mfPop3ConnectionInProgress = False
            fDisconnected = False
            fTimeOut = False
            strDetailedError = Pop3ExceptionErrMsg(ex, "Login", fTimeOut, fDisconnected)
            If Not String.IsNullOrEmpty(moPop3ServerParms.PstrSslCertCheckResult) Then
                strDetailedError &= " / Certif. validation: " & moPop3ServerParms.PstrSslCertCheckResult
            End If
            RaiseEvent EPop3ConnectDone(False, strDetailedError)
        End Try
    End Sub

    ''' <summary>
    ''' Last step of the connect chain. It stores the list and count, then raises EPop3ConnectDone.
    ''' On success the message text is the certificate remark, which may be non-empty even though
    ''' the connection succeeded.
    ''' </summary>
    Private Sub AsyncGetMsgListDone(ByVal asyncResult As IAsyncResult)
        Dim strDetailedError As String
        Try
            moMsgList = Rebex.Legacy.Pop3Extensions.EndGetMessageList(moPop3, asyncResult)
            ' This count bounds M_GetMsg, so downloads become possible only from this point.
            mintMessageCount = moMsgList.Count
            'check for success or failure of the previous steps
            strDetailedError = String.Empty
            If moPop3.IsAuthenticated Then
                strDetailedError = moPop3ServerParms.PstrSslCertCheckResult
            Else
                strDetailedError = "Login failed (in AsyncGetMsgList)"
            End If

            ' This Try stops an exception from a COM handler of EPop3ConnectDone from reaching the
            ' outer Catch. There it would be mistaken for a listing failure and could trigger the
            ' UIDL retry.
            Try
                mfPop3ConnectionInProgress = False
                RaiseEvent EPop3ConnectDone(moPop3.IsAuthenticated, strDetailedError)
                Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try

        Catch ex As Exception
            ' if attempted UIDL FullList failed due to lack of support, retry with MinimalList
            If mfTryUIDL Then
                ' Only a protocol error on the first, UIDL-based attempt leads to a retry. Any
                ' other error, or a failure of the retry, falls through to the generic report
                ' below.
                If TypeOf ex Is Rebex.Net.Pop3Exception _
                AndAlso CType(ex, Rebex.Net.Pop3Exception).Status = Pop3ExceptionStatus.ProtocolError Then
                    'disable future attempts at FullList
                    mfTryUIDL = False
                    ' The retry's result comes back into this same callback. With mfTryUIDL now
                    ' False, a second failure skips this branch, so the retry happens at most once
                    ' per connect.
                    Try
                        'retry
                        GetMsgList()
                    Catch ex2 As Exception
                        Dim fTimeOut As Boolean
                        Dim fDisconnected As Boolean
                        mfPop3ConnectionInProgress = False
                        fDisconnected = False
                        fTimeOut = False
                        strDetailedError = Pop3ExceptionErrMsg(ex2, "GetMsgList.NoUIDL", fTimeOut, fDisconnected)
                        If Not String.IsNullOrEmpty(moPop3ServerParms.PstrSslCertCheckResult) Then
                            strDetailedError &= " / Certif. validation: " & moPop3ServerParms.PstrSslCertCheckResult
                        End If
                        RaiseEvent EPop3ConnectDone(False, strDetailedError)
                    End Try
                    Exit Sub
                End If
            End If

            ' The connect chain ends here, so the flag is cleared before the failure is reported.
            mfPop3ConnectionInProgress = False
            Dim fTimeOut2 As Boolean
            Dim fDisconnected2 As Boolean
            fDisconnected2 = False
            fTimeOut2 = False
            ' This label is used for every list failure that reaches here, including a failed
            ' retry without UIDL.
            strDetailedError = Pop3ExceptionErrMsg(ex, "GetMsgList.UIDL", fTimeOut2, fDisconnected2)
            If Not String.IsNullOrEmpty(moPop3ServerParms.PstrSslCertCheckResult) Then
                strDetailedError &= " / Certif. validation: " & moPop3ServerParms.PstrSslCertCheckResult
            End If
            RaiseEvent EPop3ConnectDone(False, strDetailedError)
        End Try
    End Sub

    ''' <summary>
    ''' Starts an async disconnect. The outcome comes through EPop3DisconnectDone, and the client is
    ''' then rebuilt in AsyncDisconnectDone.
    ''' </summary>
    Public Function M_Pop3Disconnect(ByRef strErrMsg As String) As Boolean
        Dim m_async As IAsyncResult
        ' Set before the call, so the state change to Disconnected is not reported as an
        ' unexpected drop.
        mfPop3DisconnectInProgress = True
        Try
            m_async = Rebex.Legacy.Pop3Extensions.BeginDisconnect(moPop3, False, AddressOf AsyncDisconnectDone, Nothing)
            M_Pop3Disconnect = True
        Catch ex As Exception
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            fTimeOut = False
            fDisconnected = False
            strErrMsg = Pop3ExceptionErrMsg(ex, "Disconnect", fTimeOut, fDisconnected)
            M_Pop3Disconnect = False
        End Try
    End Function

    ''' <summary>
    ''' Reports the disconnect and then replaces the POP3 client with a fresh one. The replacement
    ''' discards per-session settings such as the log writer, certificate verifier and allowed
    ''' suites; only Timeout is kept.
    ''' </summary>
    Private Sub AsyncDisconnectDone(ByVal asyncResult As IAsyncResult)
        Dim strResp As String
        Try
            ' The server's reply to the disconnect is passed on to the event unchanged.
            strResp = Rebex.Legacy.Pop3Extensions.EndDisconnect(moPop3, asyncResult)
            RaiseEvent EPop3DisconnectDone(True, strResp)
        Catch ex As Exception
            Try
                Dim fTimeOut As Boolean
                Dim fDisconnected As Boolean
                fDisconnected = False
                fTimeOut = False
                RaiseEvent EPop3DisconnectDone(False, Pop3ExceptionErrMsg(ex, "Disconnect", fTimeOut, fDisconnected))
            Catch ex2 As Exception
            End Try
        End Try
        ' Cleared after the event, so handlers run while state changes are still treated as
        ' expected.
        mfPop3DisconnectInProgress = False
        'We dispose of the Pop3 class, very useful if we changed some connect parms.
        Dim intPop3Timeout As Integer = moPop3.Timeout
        Try
            ' Dispose errors are ignored so the replacement client is always created.
            moPop3.Dispose()
        Catch ex As Exception
        End Try
        ' Message list and count are not cleared here. M_Pop3Connect resets them at the start of
        ' the next session.
        CreatePop3()
        moPop3.Timeout = intPop3Timeout

    End Sub

    ''' <summary>
    ''' Drops both incoming messages and also empties the outgoing queue through M_MsgClear.
    ''' mstrMsgHeaderText is left as it was.
    ''' </summary>
    Public Sub M_ResetIncomingMsg()
        momailMsgHeaders = Nothing
        moMailMsg = Nothing
        M_MsgClear()
    End Sub

    ''' <summary>
    ''' May return Nothing when the chosen message was never loaded. Callers that dereference the
    ''' result directly need that message loaded first.
    ''' </summary>
    Private Function WhichMessage(ByVal fFromHdr As Boolean) As Rebex.Mail.MailMessage
        If fFromHdr Then
            WhichMessage = momailMsgHeaders
        Else
            WhichMessage = moMailMsg
        End If
    End Function

    ''' <summary>
    ''' msgNumber is a one-based POP3 sequence number. Under POP3 the server marks the message and
    ''' removes it only when the session ends with QUIT. The result comes through EDeleteMsgDone.
    ''' </summary>
    Public Function M_DeleteMsg(ByVal intSeqNumber As Integer, ByRef strErrMsg As String) As Boolean
        Dim asyncResult As IAsyncResult
        mstrResponse = String.Empty
        strErrMsg = String.Empty
        Try
            asyncResult = Rebex.Legacy.Pop3Extensions.BeginDelete(moPop3, intSeqNumber, AddressOf AsyncDeleteMsgDone, Nothing)
            M_DeleteMsg = True
        Catch ex As Exception
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            fTimeOut = False
            fDisconnected = False
            strErrMsg = Pop3ExceptionErrMsg(ex, "DeleteMsg", fTimeOut, fDisconnected)
            M_DeleteMsg = False
        End Try
    End Function

    ''' <summary>
    ''' Blocking variant. It returns the plain exception message without the classification and
    ''' suffixes of Pop3ExceptionErrMsg.
    ''' </summary>
    Public Function M_DeleteMsgSync(ByVal intSeqNumber As Integer, ByRef strErrMsg As String) As Boolean
        Try
            moPop3.Delete(intSeqNumber)
            Return True
        Catch ex As Exception
            strErrMsg = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Success is reported with an empty text. Exceptions from the failure event's handlers are
    ''' swallowed.
    ''' </summary>
    Private Sub AsyncDeleteMsgDone(ByVal asyncResult As IAsyncResult)
        Try
            Rebex.Legacy.Pop3Extensions.EndDelete(moPop3, asyncResult)
            RaiseEvent EDeleteMsgDone(True, String.Empty, False)
        Catch ex As Exception
            Dim strDetailedError As String
            Dim fTimeOut As Boolean
            Try
                Dim fDisconnected As Boolean
                fDisconnected = False
                fTimeOut = False
                strDetailedError = Pop3ExceptionErrMsg(ex, "DeleteMsg", fTimeOut, fDisconnected)
                ' Timeout and lost session are merged into one flag for the caller.
                RaiseEvent EDeleteMsgDone(False, strDetailedError, fTimeOut Or fDisconnected)
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

    'get msg headers portion only
    Public Function M_GetMsgHeaders(ByVal intMsg As Integer, ByRef strErrMsg As String) As Boolean

        ' Starts an async download of one message's headers, and returns True once started. The
        ' result is loaded in AsyncGetMsgHeadersDone and announced through EGetMsgHeadersDone.
        Dim oMemStream As IO.MemoryStream
        Dim asyncResult As IAsyncResult

        ' Both message fields are cleared before the download starts, so no property shows data
        ' from an earlier message while this one is in flight.
        oMemStream = New IO.MemoryStream
        strErrMsg = String.Empty
        momailMsgHeaders = Nothing
        moMailMsg = Nothing
        Try
            ' The same MemoryStream is given both as target and as async state, so the callback
            ' can get the downloaded bytes back.
            asyncResult = Rebex.Legacy.Pop3Extensions.BeginGetMessageHeaders(moPop3, intMsg, oMemStream, AddressOf AsyncGetMsgHeadersDone, oMemStream)
            M_GetMsgHeaders = True
        Catch ex As Exception
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            fTimeOut = False
            fDisconnected = False
            strErrMsg = Pop3ExceptionErrMsg(ex, "GetMsgHdrs/Sync", fTimeOut, fDisconnected)
            M_GetMsgHeaders = False
        End Try


    End Function

    ''' <summary>
    ''' Turns the downloaded header bytes into both the raw text cache and a parsed MailMessage. A
    ''' zero-byte result is reported as a failure without touching either.
    ''' </summary>
    Private Sub AsyncGetMsgHeadersDone(ByVal asyncResult As IAsyncResult)
        Dim lngSize As Long
        Dim strDetailedError As String
        Try
            lngSize = Rebex.Legacy.Pop3Extensions.EndGetMessageHeaders(moPop3, asyncResult)
            ' A positive size is the only success signal, so an empty reply reads as failure.
            If lngSize > 0 Then
                'Get the memory stream from the state object
                Dim oMemStream As System.IO.MemoryStream
                oMemStream = CType(asyncResult.AsyncState, System.IO.MemoryStream)
                If oMemStream Is Nothing Then
                    RaiseEvent EGetMsgHeadersDone(False, "Failed to retrieve the message headers (no stream)", False)
                Else

                    ' Rewound because the download leaves the position at the end. The same rewind
                    ' is repeated before Load, since reading the text moves it to the end again.
                    oMemStream.Position = 0

                    Dim strmReader As IO.StreamReader
                    ' Bytes above 127 decode as "?" with ASCII, so the cached text may differ from
                    ' the parsed header values.
                    strmReader = New IO.StreamReader(oMemStream, System.Text.Encoding.ASCII)
                    mstrMsgHeaderText = strmReader.ReadToEnd

                    'load message headers from the memory stream
                    momailMsgHeaders = New Rebex.Mail.MailMessage()
                    ' Header-only options add two flags to the base set.
                    SetOptions4MailMsg(momailMsgHeaders, True)

                    'because we wrote it, we DO want exceptions here to detect this broken data source
                    oMemStream.Position = 0
                    ' The field is assigned before Load, so momailMsgHeaders_UnparsableHeader is
                    ' already attached while parsing.
                    momailMsgHeaders.Load(oMemStream)

                    RaiseEvent EGetMsgHeadersDone(True, String.Empty, False)
                End If
                Exit Sub
            Else
                RaiseEvent EGetMsgHeadersDone(False, "Failed to retrieve the message headers (0 bytes)", False)
                Exit Sub
            End If
        Catch ex As Exception
            momailMsgHeaders = Nothing
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            fTimeOut = False
            fDisconnected = False
            strDetailedError = Pop3ExceptionErrMsg(ex, "GetMsgHdrs", fTimeOut, fDisconnected)
            RaiseEvent EGetMsgHeadersDone(False, strDetailedError, fTimeOut Or fDisconnected)
        End Try
    End Sub


    ''' <summary>
    ''' Blocking counterpart of M_GetMsgHeaders that fills the same fields. It returns the outcome
    ''' directly, with fTimeout set from Pop3ExceptionErrMsg, and raises no completion event.
    ''' </summary>
    Public Function M_GetMsgheadersSync(ByVal intMsg As Integer, ByRef strErrMsg As String, ByRef fTimeout As Boolean) As Boolean
        Try
            fTimeout = False
            strErrMsg = String.Empty
            Dim oMemStream As IO.MemoryStream
            oMemStream = New IO.MemoryStream
            momailMsgHeaders = Nothing
            moMailMsg = Nothing
            Dim lngSize As Long

            ' Returns the number of bytes written into the stream. Zero is treated as failure
            ' below.
            lngSize = moPop3.GetMessageHeaders(intMsg, oMemStream)
            If lngSize > 0 Then
                If oMemStream Is Nothing Then
                    strErrMsg = "Failed to retrieve the message headers (no stream)"
                    Return False
                Else

                    oMemStream.Position = 0

                    Dim strmReader As IO.StreamReader
                    strmReader = New IO.StreamReader(oMemStream, System.Text.Encoding.ASCII)
                    mstrMsgHeaderText = strmReader.ReadToEnd

                    'load message headers from the memory stream
                    momailMsgHeaders = New Rebex.Mail.MailMessage()
                    Me.SetOptions4MailMsg(momailMsgHeaders, True)

                    'because we wrote it, we DO want exceptions here to detect this broken data source
                    oMemStream.Position = 0
                    momailMsgHeaders.Load(oMemStream)

                    Return True
                End If
            Else
                strErrMsg = "Failed to retrieve the message headers (0 bytes)"
                Return False
            End If
        Catch ex As Exception
            momailMsgHeaders = Nothing
            Dim fDisconnected As Boolean = False
            strErrMsg = Pop3ExceptionErrMsg(ex, "GetMsgHdrs/Sync", fTimeout, fDisconnected)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Starts an async download of a whole message, optionally preceded by a Received trace line
    ''' and optionally saved to a file. The result comes through EGetMsgDone. It returns True only
    ''' when the download was started.
    ''' </summary>
    Public Function M_GetMsg(ByVal intMsg As Integer, ByVal strSaveMsgToFile As String, _
    ByVal strLannetraVersionPlusKey As String, ByVal strDateForHeader As String, _
    ByRef strErrMsg As String) As Boolean

        Dim oMemStream As IO.MemoryStream
        Dim m_async As IAsyncResult
        Dim strmWriter As IO.StreamWriter

        strErrMsg = String.Empty
        ' Only numbers from 1 to the count of the last message list are accepted. Before a
        ' successful connect the count is 0, so every number is refused.
        If intMsg >= 1 And intMsg <= Me.mintMessageCount Then
            Try
                oMemStream = New IO.MemoryStream
                Me.mstrSaveMsgToFile = strSaveMsgToFile
                ' The trace line is written only when both the version text and the date are
                ' non-empty.
                If Not String.IsNullOrEmpty(strLannetraVersionPlusKey) _
                And Not String.IsNullOrEmpty(strDateForHeader) Then
                    strmWriter = New IO.StreamWriter(oMemStream, System.Text.Encoding.ASCII)
                    strmWriter.NewLine = vbCrLf 'a mail header line ends in CRLF on every platform
                    ' The line names host, user, this computer's name and the two given texts. The
                    ' stream position stays after it, so the downloaded message is appended behind
                    ' it.
                    strmWriter.WriteLine("Received: from {0}/{1} by {2} with POP3 protocol (BELBEDOR MailGate {3}); {4}", _
                                         mstrHost, mstrUser, System.Windows.Forms.SystemInformation.ComputerName, strLannetraVersionPlusKey, _
                                         strDateForHeader)
                    strmWriter.Flush()
                    ' The writer is dropped without Close, because closing a StreamWriter also
                    ' closes the MemoryStream that the download still needs.
                    strmWriter = Nothing
                End If

                'Empty the property that will be filled by Rebex Load
                moMailMsg = Nothing
                'the stream receives the whole message
                m_async = Rebex.Legacy.Pop3Extensions.BeginGetMessage(moPop3, intMsg, oMemStream, AddressOf AsyncGetMsgDone, oMemStream)
                ' Clearing moMailMsg above means readers see no message until AsyncGetMsgDone
                ' loads the new one.
                M_GetMsg = True
            Catch ex As Exception
                Dim fDisconnected, fTimeOut As Boolean
                fDisconnected = False
                fTimeOut = False
                strErrMsg = Pop3ExceptionErrMsg(ex, "GetMsg", fTimeOut, fDisconnected)
                M_GetMsg = False
            End Try
        Else
            ' The function's default False is returned in this case.
            strErrMsg = ("GetMsg, message number out of bounds")
            Exit Function
        End If

    End Function

    Private Sub SetOptions4MimeMsg(ByVal oMimeMsg As Rebex.Mime.MimeMessage)
        '74 = 2 + 8 + 64
        oMimeMsg.Options = CType(74L, Rebex.Mime.MimeOptions)
    End Sub

    ''' <summary>
    ''' Sets the option set used for every downloaded or file-loaded message; header-only loads get
    ''' two more flags. The numeric flag values belong to the library's MimeOptions and are used as
    ''' written.
    ''' </summary>
    Private Sub SetOptions4MailMsg(ByVal oMailMsg As Rebex.Mail.MailMessage, ByVal fMsgHeaders As Boolean)
        oMailMsg.Options = CType(167780456L, Rebex.Mime.MimeOptions)

        If fMsgHeaders Then
            oMailMsg.Options = oMailMsg.Options Or CType(256L, Rebex.Mime.MimeOptions) Or CType(2L, Rebex.Mime.MimeOptions)
        End If
    End Sub

    ''' <summary>
    ''' Finishes a full download in two stages. A failure to end the transfer reports the timeout
    ''' flag; any later failure, in saving to file or in loading, reports without it. Each failure
    ''' clears moMailMsg and raises EUnexpectedError before EGetMsgDone.
    ''' </summary>
    Private Sub AsyncGetMsgDone(ByVal asyncResult As IAsyncResult)
        'receive a msg in MIME format, optionally save it to a file and load it

        Dim intSize As Long = 0
        Dim strDetailedError As String
        Dim ioMemStream As IO.MemoryStream
        Dim ioFileStream As IO.FileStream

        Try
            ' Kept in its own Try so transfer errors can be classified by Pop3ExceptionErrMsg,
            ' while local errors below are reported with their plain message.
            intSize = Rebex.Legacy.Pop3Extensions.EndGetMessage(moPop3, asyncResult)
        Catch ex As Exception
            moMailMsg = Nothing
            RaiseEvent EUnexpectedError(Pop3State.Downloading, _
            String.Concat("GetMsgDone1: ", ex.Message))
            Dim fTimeOut As Boolean
            Dim fDisconnected As Boolean
            fDisconnected = False
            fTimeOut = False
            strDetailedError = Pop3ExceptionErrMsg(ex, "GetMsgDone", fTimeOut, fDisconnected)
            ' Only the timeout flag is passed on. A lost session is not signalled to this event's
            ' handlers.
            RaiseEvent EGetMsgDone(False, strDetailedError, fTimeOut)
            Exit Sub
        End Try
        Try
            ' A zero-byte download is reported as a failure without loading anything.
            If intSize > 0 Then
                ioMemStream = CType(asyncResult.AsyncState, IO.MemoryStream)
                If ioMemStream Is Nothing Then
                    Throw New Exception("didn't get stream back")
                End If
                'save a copy of the message to a file if designated
                If Not String.IsNullOrEmpty(Me.mstrSaveMsgToFile) Then
                    Try
                        ' FileMode.Create overwrites any existing file of that name.
                        ioFileStream = New IO.FileStream(Me.mstrSaveMsgToFile, IO.FileMode.Create)
                        Try
                            ' WriteTo copies the whole buffer whatever the current position, so
                            ' the file also contains the optional Received line.
                            ioMemStream.WriteTo(ioFileStream)
                        Catch ex As Exception
                            RaiseEvent EUnexpectedError(Pop3State.Downloading, _
                            String.Concat("Save message to file error: ", ex.Message))
                            Throw ex
                        Finally
                            ioFileStream.Close()
                        End Try
                    Catch ex As Exception
                        ' A failed write passes through both Catch blocks and then the outer one.
                        ' The caller therefore sees three EUnexpectedError events, then
                        ' EGetMsgDone(False).
                        RaiseEvent EUnexpectedError(Pop3State.Downloading, _
                        String.Concat("Save message to file error/2: ", ex.Message))
                        Throw ex
                    End Try
                End If 'end save to file option

                ' Rewound because the download left the position at the end.
                ioMemStream.Position = 0

                ' A new object is assigned before Load, so its UnparsableHeader handler already
                ' marks bad headers as ignored during the parse.
                moMailMsg = New Rebex.Mail.MailMessage
                SetOptions4MailMsg(moMailMsg, False)
                ' This extra flag is added only for full messages, not for header-only loads.
                moMailMsg.Options = moMailMsg.Options Or CType(65536L, Rebex.Mime.MimeOptions)


                Try
                    ' The first attempt uses the options set above.
                    moMailMsg.Load(ioMemStream)
                Catch ex As Exception
                    ' One retry after relaxing the options. A second failure goes to the outer
                    ' Catch, which clears moMailMsg and reports failure.
                    MailMsgLoadErrEvent(moMailMsg, ex.Message)
                    ioMemStream.Position = 0
                    'WARNING: if select same line as above we may throw forever ...
                    moMailMsg.Load(ioMemStream)
                Finally
                    ' The stream is closed after both attempts, whether or not the load succeeded.
                    ioMemStream.Close()
                End Try

                RaiseEvent EGetMsgDone(True, String.Empty, False)
            Else
                RaiseEvent EGetMsgDone(False, "Failed to retrieve message (0 bytes)", False)
            End If
        Catch ex As Exception
            moMailMsg = Nothing
            RaiseEvent EUnexpectedError(Pop3State.Downloading, _
            String.Concat("GetMsgDone2: ", ex.Message))
            RaiseEvent EGetMsgDone(False, ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current full message. moMailMsg must be loaded.
    ''' </summary>
    Public Sub M_IncSaveMsg(ByVal strFileName As String)
        moMailMsg.Save(strFileName)
    End Sub

    ''' <summary>
    ''' Appends a header to the current full message, for example before M_IncSaveMsg or before
    ''' sending it.
    ''' </summary>
    Public Sub M_IncAddHeader(ByVal strHdrName As String, ByVal strHdrVal As String)
        moMailMsg.Headers.Add(strHdrName, strHdrVal)
    End Sub

    ''' <summary>
    ''' Adds extra parsing flags with Or on top of whatever options the message already had, and
    ''' raises a No_ErrorRetry notice. Every caller then loads exactly once more.
    ''' </summary>
    Private Sub MailMsgLoadErrEvent(ByVal mailMsg As Rebex.Mail.MailMessage, ByVal strExeptionMessage As String)
        'relax the MIME parsing options before the message is loaded again
        mailMsg.Options = mailMsg.Options Or CType(2L, Rebex.Mime.MimeOptions) _
                                          Or CType(4096L, Rebex.Mime.MimeOptions) _
                                          Or CType(2048L, Rebex.Mime.MimeOptions) _
                                          Or CType(1024L, Rebex.Mime.MimeOptions) _
                                          Or CType(8L, Rebex.Mime.MimeOptions)

        ' The message text carries the original parser error inside parentheses.
        RaiseEvent EUnexpectedError(Pop3State.No_ErrorRetry, _
                                 String.Format("Problem with MIME structure. MIME parsing will now be disabled ({0}).", strExeptionMessage))
    End Sub
    ''' <summary>
    ''' Loads a message file into either field. It uses the full-message options even when the
    ''' target is the header field, and retries once after relaxing them.
    ''' </summary>
    Public Sub M_IncReadMsg(ByVal fIntoHdrs As Boolean, ByVal strFile As String)
        Dim oMailMsg As Rebex.Mail.MailMessage

        If fIntoHdrs Then
            momailMsgHeaders = Nothing
            momailMsgHeaders = New Rebex.Mail.MailMessage
            oMailMsg = momailMsgHeaders
        Else
            moMailMsg = Nothing
            moMailMsg = New Rebex.Mail.MailMessage
            oMailMsg = moMailMsg
        End If
        ' Options are set after the field assignment, so the UnparsableHeader handler for that
        ' field is attached for this load.
        SetOptions4MailMsg(oMailMsg, False)
        Try
            oMailMsg.Load(strFile)
        Catch ex As Exception
            MailMsgLoadErrEvent(oMailMsg, ex.Message)
            oMailMsg.Load(strFile)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses one pair of To/Cc values by priority: Resent headers first, then To and Cc, then
    ''' Apparently-To. For example, To a@x and b@y with no Cc gives "To" and "a@x, b@y" for To, and
    ''' empty prefix and value for Cc.
    ''' </summary>
    Public Sub M_GetAddressingHeaders(ByVal fFromHdr As Boolean, ByVal fUseResentToHeader As Boolean, _
    ByRef strToPrefix As String, ByRef strTo As String, _
    ByRef strCcPrefix As String, ByRef strCc As String)
        'gather from Incoming message the available Address Headers
        '   Addr headers: Resent-to, Resent-cc, To, CC and Apparently-To

        'We check by order of priority on each header
        '   -Resent-to & Resent-cc: used when we "redirect" a message to an other peer that is not supposed to get
        '                           this message. So it will be the only addresses to be used.
        '   -To & CC: used as simple (with) Reply and Send to
        '   -When Nothing of the above then we use the Apparently-To...

        Dim oMailMsg As Rebex.Mail.MailMessage
        Dim strApparentlyTo As String
        Dim strResentTo As String
        Dim strResentCc As String
        Dim addr As Rebex.Mime.Headers.MailAddress

        oMailMsg = WhichMessage(fFromHdr)
        strToPrefix = String.Empty
        strCcPrefix = String.Empty
        strTo = String.Empty
        strCc = String.Empty

        ' Resent headers are considered only when the caller asks for them, so with False a
        ' redirected message is treated like a normal one.
        If fUseResentToHeader Then
            strResentTo = PIncMsgHeaderValue(fFromHdr, "Resent-to")
            strResentCc = PIncMsgHeaderValue(fFromHdr, "Resent-cc")
        Else
            strResentTo = String.Empty
            strResentCc = String.Empty
        End If

        'First we check if the incoming msg is a "redirect"
        If strResentTo.Length + strResentCc.Length > 0 Then
            ' Both prefixes are set as soon as either Resent header has content, so one of the
            ' values may be empty.
            strToPrefix = "Resent-to"
            strCcPrefix = "Resent-cc"
            strTo = strResentTo
            strCc = strResentCc
        Else
            'Only accept simple msg to & cc if they are not empty
            For Each addr In oMailMsg.To
                ' Each address is followed by ", ". The trailing separator is cut off below.
                strTo = String.Concat(strTo, addr.ToString, ", ")
            Next
            For Each addr In oMailMsg.CC
                strCc = String.Concat(strCc, addr.ToString, ", ")
            Next
            '"Trim" the comma added above => remove the additional comma
            If strTo.Length >= Len(", ") Then
                ' The last two characters are removed, so "a@x, b@y, " becomes "a@x, b@y".
                strTo = strTo.Remove(strTo.Length - 2, ", ".Length)
                strToPrefix = "To"
            End If


            If strCc.Length >= Len(", ") Then
                strCc = strCc.Remove(strCc.Length - 2, ", ".Length)
                strCcPrefix = "Cc"
            End If

            'Else it's empty msg -> So we look if there is an "Apparently-To" :
            If strTo.Length + strCc.Length = 0 Then
                ' When To, Cc and Apparently-To are all empty, the prefix is still "To" with an
                ' empty value.
                strApparentlyTo = PIncMsgHeaderValue(fFromHdr, "Apparently-To")
                If String.IsNullOrEmpty(strApparentlyTo) Then
                    strToPrefix = "To"
                Else
                    strToPrefix = "Apparently-To"
                    strTo = strApparentlyTo
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Maps one MailAddressField to the matching part of the address. Nothing or an unknown field
    ''' gives an empty string.
    ''' </summary>
    Private Function GetAddressField(ByVal mailAddr As Rebex.Mime.Headers.MailAddress, ByVal enumField As MailAddressField) As String
        If mailAddr Is Nothing Then
            GetAddressField = String.Empty
            Exit Function
        End If

        Select Case enumField
            Case MailAddressField.Address
                GetAddressField = mailAddr.Address
            Case MailAddressField.Displayname
                GetAddressField = mailAddr.DisplayName
            Case MailAddressField.Host
                GetAddressField = mailAddr.Host
            Case MailAddressField.User
                GetAddressField = mailAddr.User
            Case MailAddressField.Complete
                GetAddressField = mailAddr.ToString
            Case Else
                GetAddressField = String.Empty
        End Select

    End Function

    ''' <summary>
    ''' The index is zero-based. An index at or above the count is silently ignored instead of
    ''' raising.
    ''' </summary>
    Public Sub MIncMsgHeaderDeleteByIdx(ByVal fFromHdr As Boolean, ByVal intIndex As Integer)
        Dim oMailMsg As Rebex.Mail.MailMessage
        oMailMsg = WhichMessage(fFromHdr)
        ' Removing shifts every later header down by one, so callers deleting several by index
        ' should go from the highest index down.
        If intIndex < oMailMsg.Headers.Count Then
            oMailMsg.Headers.RemoveAt(intIndex)
        End If
    End Sub

#End Region

#Region "Smtp"
    ''' <summary>
    ''' Sends moMailMsg to one sender and recipient pair, and returns True once the SMTP connect has
    ''' started. The outcome arrives through ESendMsgDone and ESendMsgsDone.
    ''' </summary>
    Public Function M_SendMsg(ByVal strServer As String, ByVal intPort As Integer, ByVal enuSSLOption As C_SmtpClient.SSLOption, ByVal strLogin As String, ByVal strPassword As String, _
        ByVal enumAuth As C_SmtpClient.LannetraSmtpAuthentication, ByVal strSender As String, ByVal strRcptTo As String, _
            ByVal intTimeoutSecs As Integer, _
        ByRef strErrMsg As String) As Boolean
        Dim oSmtpParms As CSmtpParms
        Dim smtpSecurity As Rebex.Net.SslMode
        Dim oSmtpSettings As SmtpSettings

        ' This single-message send passes the sender and recipient and True; M_SendMsgColl passes
        ' empty strings and False.
        oSmtpParms = New CSmtpParms(strSender, strRcptTo, True)
        smtpSecurity = SslMode.None
        oSmtpSettings = New SmtpSettings()

        ' The helper fills the security mode and settings, and reports a problem by writing
        ' strErrMsg. The emptiness check below reads that.
        C_TalneFen.SmtpSettingsFromSslOption(enuSSLOption, oSmtpParms, smtpSecurity, strErrMsg, oSmtpSettings, PSslAllowAllSuites, PSslAllowAllVersions)

        ' A non-empty strErrMsg at this point ends the call before any network activity.
        If Not String.IsNullOrEmpty(strErrMsg) Then
            M_SendMsg = False
            Exit Function
        End If

        ' Incomplete credentials are caught before connecting, with a fixed message.
        If oSmtpParms.M_SetAuthParms(enumAuth, strLogin, strPassword) Then
            M_SendMsg = SendMsg(strServer, intPort, intTimeoutSecs, oSmtpParms, smtpSecurity, oSmtpSettings)
        Else
            strErrMsg = "Incomplete login parameters"
            M_SendMsg = False
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Sends every queued message in mcollMsgs over one SMTP session, each with its own sender and
    ''' recipients. It returns True once the connect has started.
    ''' </summary>
    Public Function M_SendMsgColl(ByVal strServer As String, ByVal intPort As Integer, ByVal enuSSLOption As C_SmtpClient.SSLOption, ByVal strLogin As String, ByVal strPassword As String, _
        ByVal enumAuth As C_SmtpClient.LannetraSmtpAuthentication, _
        ByVal intTimeoutSecs As Integer, _
        ByRef strErrMsg As String) As Boolean

        Dim oSmtpParms As CSmtpParms
        Dim smtpSecurity As Rebex.Net.SslMode
        Dim oSmtpSettings As SmtpSettings

        ' Sender and recipient come from each queued message in SendNextMsg, so they are left
        ' empty here.
        oSmtpParms = New CSmtpParms(String.Empty, String.Empty, False)
        smtpSecurity = SslMode.None
        oSmtpSettings = New SmtpSettings()

        C_TalneFen.SmtpSettingsFromSslOption(enuSSLOption, oSmtpParms, smtpSecurity, strErrMsg, oSmtpSettings, PSslAllowAllSuites, PSslAllowAllVersions)

        If Not String.IsNullOrEmpty(strErrMsg) Then
            M_SendMsgColl = False
            Exit Function
        End If

        If oSmtpParms.M_SetAuthParms(enumAuth, strLogin, strPassword) Then
            M_SendMsgColl = SendMsg(strServer, intPort, intTimeoutSecs, oSmtpParms, smtpSecurity, oSmtpSettings)
            ' Copies whatever PServerResponse holds after SendMsg. On a synchronous connect
            ' failure, that is the formatted error.
            strErrMsg = oSmtpParms.PServerResponse

        Else
            M_SendMsgColl = False
            strErrMsg = "Incomplete login parameters"
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Creates a new SMTP client for this run, applies tracing, timeout and extension settings, and
    ''' starts an async connect. The CSmtpParms object travels as async state through every later
    ''' step.
    ''' </summary>
    Private Function SendMsg(ByVal strServer As String, ByVal intPort As Integer, ByVal intTimeoutsecs As Integer, _
                             ByVal oSmtpParms As CSmtpParms, ByVal smtpSecurity As Rebex.Net.SslMode, ByVal oSmtpSettings As Rebex.Net.SmtpSettings) As Boolean

        Try

            ' A new client each run means the transfer-encoding fallback set during one run never
            ' carries into the next.
            moSmtp = New Rebex.Net.Smtp
            moSmtp.Settings = oSmtpSettings
            ' Unlike POP3, the None case installs no writer at all.
            Select Case menumSmtpTraceoption
                Case TraceOption.None
                Case TraceOption.ToFileHexencode
                    If Not String.IsNullOrEmpty(mstrSmtpTraceFile) Then
                        moSmtp.LogWriter = New Rebex.FileLogWriter(mstrSmtpTraceFile, Rebex.LogLevel.Verbose)
                    End If
                Case TraceOption.ToFileCleartext
                    If Not String.IsNullOrEmpty(mstrSmtpTraceFile) Then
                        moSmtp.LogWriter = New CLannetraLogwriterClear(mstrSmtpTraceFile, False)
                    End If
                Case TraceOption.ToEvent
                    If moLogWriterEvent Is Nothing Then
                        moLogWriterEvent = New CLannetraLogwriterEvent
                    End If
                    moSmtp.LogWriter = moLogWriterEvent
            End Select

            Me.mstrSmtpSSLConnectionInfo = String.Empty

            ' AllowNullSender lets a message go out with no sender, which the MAIL FROM retry path
            ' depends on.
            moSmtp.Settings.AllowNullSender = True
            moSmtp.Settings.SendWithNoBuffer = True
            ' Seconds are converted to milliseconds, so 30 becomes 30000.
            moSmtp.Timeout = intTimeoutsecs * 1000 'default = 60secs
            ' Two library extension flags are switched off for this session. Their numeric values
            ' are used as written.
            moSmtp.EnabledExtensions = moSmtp.EnabledExtensions And Not CType(1L, SmtpExtensions)
            moSmtp.EnabledExtensions = moSmtp.EnabledExtensions And Not CType(2L, SmtpExtensions)
            ' Continues in AsyncSmtpBeginConnectDone, which reads the same CSmtpParms back from
            ' the async state.
            Rebex.Legacy.SmtpExtensions.BeginConnect(moSmtp, strServer, intPort, smtpSecurity, AddressOf AsyncSmtpBeginConnectDone, oSmtpParms)
            SendMsg = True
        Catch ex As Exception
            oSmtpParms.PServerResponse = SmtpExceptionErrMsg(ex, "Connect/Sync", oSmtpParms)
            SendMsg = False
        End Try

    End Function

    ''' <summary>
    ''' Ends the connect, stores the greeting as the current server response, traces any certificate
    ''' remark, records TLS details, then logs in or goes straight to sending.
    ''' </summary>
    Private Sub AsyncSmtpBeginConnectDone(ByVal asyncResult As IAsyncResult)
        Dim oSmtpParms As CSmtpParms

        oSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Try
            ' The greeting becomes PServerResponse, so a run that ends without errors reports it
            ' in ESendMsgsDone.
            oSmtpParms.PWelcome = Rebex.Legacy.SmtpExtensions.EndConnect(moSmtp, asyncResult)
            oSmtpParms.PServerResponse = oSmtpParms.PWelcome
            ' The certificate remark goes only to ETrace and is not added to any error text.
            If Not String.IsNullOrEmpty(oSmtpParms.PstrSslCertCheckResult) Then
                RaiseEvent ETrace(String.Format("*** {0}" & vbCrLf, oSmtpParms.PstrSslCertCheckResult))
            End If
            'save SSL connect info
            Try
                If moSmtp.TlsSocket IsNot Nothing AndAlso moSmtp.TlsSocket.Cipher IsNot Nothing Then
                    Me.mstrSmtpSSLConnectionInfo = moSmtp.TlsSocket.Cipher.ToString()
                End If
            Catch ex As Exception
                Me.mstrSmtpSSLConnectionInfo = String.Format("Could not get SSL connection info: {0}", ex.Message)
            End Try

            Try
                ' When no login is required, SmtpLoginDone is called directly with no exception,
                ' taking the same path as after a successful login.
                If oSmtpParms.P_fDoLogin Then
                    Dim m_async As IAsyncResult = Rebex.Legacy.SmtpExtensions.BeginLogin(moSmtp, oSmtpParms.PstrLogin, oSmtpParms.PstrPwd, oSmtpParms.PenumSmtpAuth, AddressOf AsyncSmtpLogindone, oSmtpParms)
                Else
                    SmtpLoginDone(oSmtpParms, Nothing)
                End If

            Catch ex As Exception
                Dim strResp As String
                Dim ntemp As Integer
                strResp = SmtpExceptionErrMsg(ex, "Login/Sync", oSmtpParms)

                ' A synchronous login failure marks every queued message as failed, one
                ' ESendMsgDone per index. This loop runs even on the single-message path whenever
                ' the queue has entries.
                If Me.mcollMsgs IsNot Nothing Then
                    For ntemp = 0 To Me.mcollMsgs.Count - 1
                        With Me.mcollMsgs.Item(ntemp)
                            RaiseEvent ESendMsgDone(False, ntemp, strResp) 'Msg Send success or not 
                        End With
                    Next
                End If

                ' No disconnect is started on this path, so ESendMsgsDone is raised here directly
                ' with 0 messages sent.
                RaiseEvent ESendMsgsDone(False, 0, strResp)
            End Try
        Catch ex As Exception
            'the batch send call truly failed
            Dim fTimeout As Boolean
            ' The shared formatter of C_SmtpClient is used here. Its timeout flag is computed and
            ' discarded.
            RaiseEvent ESendMsgsDone(False, 0, C_SmtpClient.SmtpExceptionErrMsg(ex, "Connect to internal SMTP server", String.Empty, fTimeout))
        End Try
    End Sub

    ''' <summary>
    ''' Ends login and hands the result, with an exception or Nothing, to SmtpLoginDone, so both
    ''' login routes continue in one place.
    ''' </summary>
    Private Sub AsyncSmtpLogindone(ByVal asyncResult As IAsyncResult)
        Dim oSmtpParms As CSmtpParms

        oSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Try
            Rebex.Legacy.SmtpExtensions.EndLogin(moSmtp, asyncResult)
            SmtpLoginDone(oSmtpParms, Nothing)
        Catch ex As Exception
            SmtpLoginDone(oSmtpParms, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Splits the run after login: PSendReceivedMsg selects sending moMailMsg, otherwise the queue
    ''' is walked. A login error fails every queued message and the whole run.
    ''' </summary>
    Private Sub SmtpLoginDone(ByVal oSmtpParms As CSmtpParms, ByVal ex As Exception)
        Dim strResp As String = Nothing

        ' A Nothing exception means login succeeded or was not needed.
        If ex Is Nothing Then
            If oSmtpParms.PSendReceivedMsg Then
                SendReceivedMsg(oSmtpParms)
            Else
                SendNextMsg(oSmtpParms, False)
            End If
        Else
            strResp = SmtpExceptionErrMsg(ex, "Connect/LoginDone", oSmtpParms)
            Dim ntemp As Integer
            If Me.mcollMsgs IsNot Nothing Then
                For ntemp = 0 To Me.mcollMsgs.Count - 1
                    With Me.mcollMsgs.Item(ntemp)
                        RaiseEvent ESendMsgDone(False, ntemp, strResp) 'Msg Send success or not 
                    End With
                Next
            End If
            RaiseEvent ESendMsgsDone(False, 0, strResp)
        End If
    End Sub

    ''' <summary>
    ''' Sends the current full message to the recipient held in the parms. A synchronous failure
    ''' reports index -1 and then disconnects, and ESendMsgsDone comes from the disconnect callback.
    ''' </summary>
    Private Sub SendReceivedMsg(ByVal oSmtpParms As CSmtpParms)
        Try
            ' The sender is PSenderOrNull, so after a MAIL FROM retry the same call goes out
            ' without a sender.
            Dim m_async As IAsyncResult = Rebex.Legacy.SmtpExtensions.BeginSend(moSmtp, moMailMsg, oSmtpParms.PSenderOrNull, _
                               oSmtpParms.PRcptTo, AddressOf AsyncBeginSendDone, oSmtpParms)
        Catch ex As Exception
            ' -1 marks a message that is not in the queue.
            RaiseEvent ESendMsgDone(False, -1, SmtpExceptionErrMsg(ex, "SendMsg/Sync", oSmtpParms)) 'Msg Send success Or Not 
            oSmtpParms.PResult = False
            oSmtpParms.PServerResponse = ex.Message
            'parent state variables will be set and back is returned to client
            Try
                ' Only if starting the disconnect also fails is ESendMsgsDone raised here
                ' directly.
                Rebex.Legacy.SmtpExtensions.BeginDisconnect(moSmtp, AddressOf AsyncSmtpBeginDisconnectDone, oSmtpParms)
            Catch ex2 As Exception
                RaiseEvent ESendMsgsDone(False, 0, SmtpExceptionErrMsg(ex2, "Disconnect Send/Sync", oSmtpParms))
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sends the queued message at PCurrentMsgIndex, or disconnects once the index reaches the
    ''' queue count. With fRetry False it first moves to the next message and turns the sender back
    ''' on; with True it resends the same one as the parms now stand.
    ''' </summary>
    Private Sub SendNextMsg(ByVal oSmtpParms As CSmtpParms, ByVal fRetry As Boolean)

        ' Each new message starts with the sender enabled, so the no-sender fallback applies only
        ' to the message that triggered it.
        If Not fRetry Then
            'if last message send errored out due to bad sender, retry it without sender then
            'continue, and next time leave the sender out...
            oSmtpParms.PCurrentMsgIndex += 1
            oSmtpParms.PUseMailFrom = True
        End If

        ' Equality with Count is the end test. The run ends when the index steps one past the last
        ' queued message.
        If oSmtpParms.PCurrentMsgIndex = Me.mcollMsgs.Count Then
            SmtpDisconnect(oSmtpParms)
        Else
            Dim oMsg2Send As CMsg2Send
            oMsg2Send = Me.mcollMsgs(oSmtpParms.PCurrentMsgIndex)
            ' The message's own sender is loaded into the parms before PSenderOrNull is read.
            oSmtpParms.PSender = oMsg2Send.PMailFrom
            ' The queued entry is overwritten with the sender actually used, so M_MsgGetMailFrom
            ' afterwards shows what was sent.
            oMsg2Send.PMailFrom = oSmtpParms.PSenderOrNull
            Dim m_async2 As IAsyncResult
            Try
                ' Completion comes back to AsyncBeginSendDone, which decides whether to retry,
                ' move on or stop.
                m_async2 = Rebex.Legacy.SmtpExtensions.BeginSend(moSmtp, oMsg2Send.PMailMsg, oSmtpParms.PSenderOrNull, _
                                  oMsg2Send.PSendTo, AddressOf AsyncBeginSendDone, oSmtpParms)
            Catch ex As Exception
                RaiseEvent ESendMsgDone(False, oSmtpParms.PCurrentMsgIndex, SmtpExceptionErrMsg(ex, "SendNext/Sync", oSmtpParms))
                Try
                    Rebex.Legacy.SmtpExtensions.BeginDisconnect(moSmtp, AddressOf AsyncSmtpBeginDisconnectDone, oSmtpParms)
                Catch ex2 As Exception
                    RaiseEvent ESendMsgsDone(False, 0, SmtpExceptionErrMsg(ex2, "Disconnect SendNext/Sync", oSmtpParms))
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Treats a protocol error as a sender rejection only when the last command sent began with
    ''' "mail from:". For example, MAIL FROM:&lt;x@y&gt; answered with a 550 reply returns True.
    ''' </summary>
    Private Function CheckIfErrorInMailFrom(ByVal ex As Exception) As Boolean
        If TypeOf ex Is Rebex.Net.SmtpException Then
            Dim oSmtpEx As Rebex.Net.SmtpException = DirectCast(ex, Rebex.Net.SmtpException)
            If oSmtpEx.Status = SmtpExceptionStatus.ProtocolError _
            AndAlso Me.mstrLastSmtpCommand.StartsWith("mail from:", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Handles the end of one send. Success counts the message. A failure may arm a retry, either
    ''' without sender or without the transfer-encoding check; otherwise it marks the run failed.
    ''' Then it decides whether to resend, move on or disconnect.
    ''' </summary>
    Private Sub AsyncBeginSendDone(ByVal asyncResult As IAsyncResult)
        'is passed to BeginSend() as its callback
        Dim oSmtpParms As CSmtpParms

        oSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Dim fTryAgain As Boolean = False
        Try
            ' EndSend throws for a rejected message, so everything after it in this Try is the
            ' success path.
            Rebex.Legacy.SmtpExtensions.EndSend(moSmtp, asyncResult)
            oSmtpParms.PTotalSent += 1
            RaiseEvent ESendMsgDone(True, oSmtpParms.PCurrentMsgIndex, String.Empty)
        Catch ex As Exception
            ' The raw server reply is kept, so the final ESendMsgsDone shows the last rejection.
            oSmtpParms.PServerResponse = SmtpErrExceptionMsgRaw(ex)
            Dim strError As String

            strError = String.Empty
            ' Both retry triggers are checked independently, so one failure can arm both.
            If CheckIfErrorInMailFrom(ex) Then
                ' The handler is asked only while the sender is still enabled. A second MAIL FROM
                ' rejection during the no-sender retry therefore fails the message and ends the
                ' run.
                If oSmtpParms.PUseMailFrom Then
                    'In case the user wants to have the message sent with no sender then we comply with it and
                    'assume that the user knows what he is doing.
                    Dim fTryWithEmpty As Boolean = False
                    ' fTryWithEmpty starts False. Only a handler that sets it True changes the
                    ' outcome.
                    RaiseEvent ESMTPRejectedMailFrom(oSmtpParms.PSender, ex.Message, fTryWithEmpty)
                    If fTryWithEmpty Then
                        'we'll try again without sender and not terminate the batch job.
                        oSmtpParms.PUseMailFrom = False
                        fTryAgain = True
                    End If

                End If
            End If
            ' Detected by the text of the library's message. The retry happens at most once per
            ' run, because the flag set below makes the second half of the test False.
            If ex.Message.IndexOf("message part uses a content-transfer-encoding", StringComparison.InvariantCultureIgnoreCase) >= 0 And
                Not moSmtp.Settings.SkipContentTransferEncodingCheck Then
                'Problem with an encoding that the Smtp server does not accept.
                'Inform user
                'Then try one more time with SkipContentTransferEncodingCheck set to True
                fTryAgain = True
                RaiseEvent EUnexpectedError(Pop3State.No_ErrorRetry, String.Format("Problem with message content-transfer-encoding. Message will be handled with transfer-encoding-check disabled."))
                ' The flag stays set on this client for the rest of the run, so later queued
                ' messages are also sent without the check.
                moSmtp.Settings.SkipContentTransferEncodingCheck = True
            End If
            ' A failure with no retry marks the whole run failed and reports the message now.
            If Not fTryAgain Then
                oSmtpParms.PResult = False
                strError = SmtpExceptionErrMsg(ex, "Send", oSmtpParms)
                RaiseEvent ESendMsgDone(False, oSmtpParms.PCurrentMsgIndex, strError)
            End If

        End Try

        ' PResult False at this point stops the run: remaining queued messages are not attempted
        ' and the session is closed.
        If oSmtpParms.PResult Then
            If oSmtpParms.PSendReceivedMsg Then
                ' In single-message mode the only continuation is a resend or the disconnect.
                If fTryAgain Then
                    SendReceivedMsg(oSmtpParms)
                Else
                    SmtpDisconnect(oSmtpParms)
                End If
            Else
                SendNextMsg(oSmtpParms, fTryAgain)
            End If
        Else
            ' This path is reached after a failure without retry.
            SmtpDisconnect(oSmtpParms)
        End If
    End Sub

    ''' <summary>
    ''' Starts the final disconnect. If it cannot be started, ESendMsgsDone is raised here with the
    ''' formatted error and the current totals.
    ''' </summary>
    Private Sub SmtpDisconnect(ByVal oSmtpParms As CSmtpParms)
        Try
            Rebex.Legacy.SmtpExtensions.BeginDisconnect(moSmtp, AddressOf AsyncSmtpBeginDisconnectDone, oSmtpParms)
        Catch ex As Exception
            RaiseEvent ESendMsgsDone(oSmtpParms.PResult, oSmtpParms.PTotalSent, SmtpExceptionErrMsg(ex, "Disconnect/Sync", oSmtpParms))
        End Try
    End Sub

    ''' <summary>
    ''' Raises the run's single closing ESendMsgsDone with the overall result, the number of
    ''' messages sent and the last server response.
    ''' </summary>
    Private Sub AsyncSmtpBeginDisconnectDone(ByVal asyncResult As IAsyncResult)
        'called by Disconnect() async end function
        Dim oSmtpParms As CSmtpParms

        oSmtpParms = DirectCast(asyncResult.AsyncState, CSmtpParms)
        Try
            Dim resp As String
            resp = Rebex.Legacy.SmtpExtensions.EndDisconnect(moSmtp, asyncResult)
            ' The disconnect reply itself is not reported. PServerResponse still holds the
            ' greeting or the last error.
            RaiseEvent ESendMsgsDone(oSmtpParms.PResult, oSmtpParms.PTotalSent, oSmtpParms.PServerResponse)
        Catch ex As Exception
            RaiseEvent ESendMsgsDone(oSmtpParms.PResult, oSmtpParms.PTotalSent, SmtpExceptionErrMsg(ex, "Disconnect", oSmtpParms))
        End Try

    End Sub
#End Region

#Region "Pop3/Smtp Outgoing messages"


    ''' <summary>
    ''' Creates the queue if it does not exist, otherwise drops every entry. Indexes returned
    ''' earlier by M_MsgAdd are no longer valid afterwards.
    ''' </summary>
    Public Sub M_MsgClear()
        Dim oMsg As CMsg2Send
        'clear the entire collection of outgoing messages
        If mcollMsgs Is Nothing Then
            mcollMsgs = New List(Of CMsg2Send)
        Else
            If mcollMsgs.Count > 0 Then
                For Each oMsg In mcollMsgs
                    With oMsg
                        .PMailMsg = Nothing
                        .PSendTo = Nothing
                        .PMailFrom = Nothing
                    End With
                Next
            End If
            mcollMsgs.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Appends an entry with an empty MailMessage and returns its zero-based index, so the first
    ''' call on an empty queue returns 0. The index is what every other M_Msg* method takes.
    ''' </summary>
    Public Function M_MsgAdd(ByVal strMailFrom As String, ByVal strSendTo As String) As Integer
        If mcollMsgs Is Nothing Then
            mcollMsgs = New List(Of CMsg2Send)
        End If

        Dim omsg As CMsg2Send
        omsg = New CMsg2Send
        omsg.PMailMsg = New Rebex.Mail.MailMessage
        omsg.PMailFrom = strMailFrom 'strFrom
        omsg.PSendTo = strSendTo 'To
        mcollMsgs.Add(omsg)
        ' The index stays valid only until an earlier entry is removed or the queue is cleared.
        M_MsgAdd = mcollMsgs.Count - 1 'returns index of msg to modify in mail app
    End Function

    ''' <summary>
    ''' Removes the entry at idx. Every entry after it moves down one index.
    ''' </summary>
    Public Sub M_MsgRemove(ByVal idx As Integer)
        mcollMsgs.Item(idx).PMailMsg = Nothing
        mcollMsgs.Item(idx).PMailFrom = Nothing
        mcollMsgs.Item(idx).PSendTo = Nothing
        ' Remove looks the entry up by reference, so it removes exactly the object taken from idx.
        mcollMsgs.Remove(mcollMsgs.Item(idx))
    End Sub

    ''' <summary>
    ''' fAtBeginning puts the header first, for example a trace header that must come before the
    ''' existing ones; otherwise it is appended.
    ''' </summary>
    Public Sub M_MsgAddHeader(ByVal idx As Integer, ByVal strHdrName As String, ByVal strHdrVal As String, ByVal fAtBeginning As Boolean)
        Dim oMsg As CMsg2Send
        oMsg = mcollMsgs.Item(idx)
        If fAtBeginning Then
            oMsg.PMailMsg.Headers.Insert(0, strHdrName, strHdrVal)
        Else
            oMsg.PMailMsg.Headers.Add(strHdrName, strHdrVal)
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw value of the first header with that name, or an empty string when it is
    ''' missing. An invalid idx still throws, because the lookup happens before the Try.
    ''' </summary>
    Public Function M_MsgGetHeader(ByVal idx As Integer, ByVal strHdrName As String) As String
        Dim oMsg As CMsg2Send
        Dim strVal As String
        oMsg = mcollMsgs.Item(idx)
        Try
            ' When the header is absent, reading Raw fails and the Catch turns that into an empty
            ' string.
            strVal = oMsg.PMailMsg.Headers.Item(strHdrName).Raw
        Catch ex As Exception
            strVal = String.Empty
        End Try
        M_MsgGetHeader = strVal
    End Function

    Public Function M_MsgGetRcptTo(ByVal idx As Integer) As String
        M_MsgGetRcptTo = mcollMsgs.Item(idx).PSendTo
    End Function

    Public Function M_MsgGetMailFrom(ByVal idx As Integer) As String
        M_MsgGetMailFrom = mcollMsgs.Item(idx).PMailFrom
    End Function

    Public Function M_MsgGetSubject(ByVal idx As Integer) As String
        Dim omsg As CMsg2Send
        omsg = mcollMsgs.Item(idx)
        Return CleanSubject(MessageSubjectSafe(omsg.PMailMsg))
    End Function

    ''' <summary>
    ''' True when at least one header of that name was removed. Any exception, including a bad idx,
    ''' gives False.
    ''' </summary>
    Public Function M_MsgRemoveHeader(ByVal idx As Integer, ByVal strHdrName As String) As Boolean
        Try
            M_MsgRemoveHeader = mcollMsgs.Item(idx).PMailMsg.Headers.Remove(strHdrName) > 0
        Catch ex As Exception
            M_MsgRemoveHeader = False
        End Try
    End Function

    Public Sub M_MsgSetFrom(ByVal idx As Integer, ByVal strMailFrom As String)
        mcollMsgs.Item(idx).PMailMsg.From.Add(strMailFrom)
    End Sub

    Public Sub M_MsgSetTo(ByVal idx As Integer, ByVal strTo As String)
        mcollMsgs.Item(idx).PMailMsg.To.Add(strTo)
    End Sub

    ''' <summary>
    ''' Sets the queued message's To and CC from the chosen incoming message. That incoming message
    ''' must be loaded.
    ''' </summary>
    Public Sub M_MsgTransferAddrHdrs(ByVal idx As Integer, ByVal fFromHdr As Boolean)
        'copy the To & Cc addresses of the incoming message to the outgoing message
        If fFromHdr Then
            mcollMsgs.Item(idx).PMailMsg.To = momailMsgHeaders.To
            mcollMsgs.Item(idx).PMailMsg.CC = momailMsgHeaders.CC
        Else
            mcollMsgs.Item(idx).PMailMsg.To = moMailMsg.To
            mcollMsgs.Item(idx).PMailMsg.CC = moMailMsg.CC
        End If
    End Sub

    ''' <summary>
    ''' The subject is stored as given. Only if the library rejects it is it stored again with
    ''' control characters removed by CleanSubject.
    ''' </summary>
    Public Sub M_MsgSetSubject(ByVal idx As Integer, ByVal strSubject As String)
        Dim omsg As CMsg2Send
        omsg = mcollMsgs.Item(idx)
        With omsg
            ' With, Try and Catch all refer to the same queued entry, so the retry writes to the
            ' same message.
            Try
                .PMailMsg.Subject = strSubject
            Catch ex As Exception
                .PMailMsg.Subject = CleanSubject(strSubject)
            End Try
        End With
    End Sub

    Public Sub M_MsgSetBody(ByVal idx As Integer, ByVal strBody As String)
        mcollMsgs.Item(idx).PMailMsg.BodyText = strBody
    End Sub

    Public Sub M_MsgSetHtml(ByVal idx As Integer, ByVal strBody As String)
        mcollMsgs.Item(idx).PMailMsg.BodyHtml = strBody
    End Sub

    Public Sub M_MsgSaveMsg(ByVal idx As Integer, ByVal strFileName As String)
        mcollMsgs.Item(idx).PMailMsg.Save(strFileName)
    End Sub

    ''' <summary>
    ''' Returns fixed marker texts instead of throwing when there is no plain-text body or the entry
    ''' is invalid. Callers must not treat the result as real content without checking.
    ''' </summary>
    Public Function M_MsgGetBody(ByVal idx As Integer) As String
        Try
            If mcollMsgs.Item(idx).PMailMsg.HasBodyText Then
                M_MsgGetBody = mcollMsgs.Item(idx).PMailMsg.BodyText
            Else
                M_MsgGetBody = "** message body not found **"
            End If
        Catch ex As Exception
            M_MsgGetBody = String.Format("** message body not found: {0}**", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Attaches the current full message to the queued one as an embedded message. moMailMsg must
    ''' be loaded.
    ''' </summary>
    Public Sub M_MsgAddOrigMsgAsAttachment(ByVal idx As Integer)
        'add the last incoming email as an attachment of the current email
        Dim attachment As Rebex.Mail.Attachment

        ' The attachment is built from the message object, so it reflects moMailMsg as it is at
        ' this moment.
        attachment = New Rebex.Mail.Attachment(moMailMsg)
        mcollMsgs.Item(idx).PMailMsg.Attachments.Add(attachment)
    End Sub

    ''' <summary>
    ''' Makes the queued entry's message the current full message, either as a reloaded copy or as
    ''' the very same object. With the same object, later edits through the queue also change
    ''' moMailMsg.
    ''' </summary>
    Public Sub M_MsgAddOrigMsg(ByVal idx As Integer, ByVal fMakeClone As Boolean)
        'used when replying to email to add the original message
        Dim omsg As CMsg2Send
        Dim enumOpt As Rebex.Mime.MimeOptions
        omsg = mcollMsgs.Item(idx)
        omsg.PMailMsg = Nothing

        ' The copy is made by saving to memory and loading again, because that is how the extra
        ' option takes effect.
        If fMakeClone Then
            omsg.PMailMsg = New Rebex.Mail.MailMessage
            ' The copy keeps the original's options plus one more flag, so it parses at least as
            ' leniently.
            enumOpt = moMailMsg.Options Or CType(2L, Rebex.Mime.MimeOptions)
            omsg.PMailMsg.Options = enumOpt
            'To set the options, the clone is loaded from a saved copy
            Dim oioStrm As IO.MemoryStream
            oioStrm = New IO.MemoryStream
            ' The original is saved as it is now, including headers added with M_IncAddHeader.
            moMailMsg.Save(oioStrm)
            oioStrm.Position = 0
            Try
                omsg.PMailMsg.Load(oioStrm)
            Catch ex As Exception
                MailMsgLoadErrEvent(omsg.PMailMsg, ex.Message)
                oioStrm.Position = 0
                'WARNING: if select same line as above we may throw forever ...
                omsg.PMailMsg.Load(oioStrm)
            End Try
            oioStrm.Close()
        Else
            ' The queue entry and moMailMsg now refer to the same object.
            omsg.PMailMsg = moMailMsg
        End If
    End Sub

    Public ReadOnly Property PMsgsCount() As Integer
        Get
            If mcollMsgs Is Nothing Then
                Return 0
            End If
            Return Me.mcollMsgs.Count()
        End Get
    End Property

    ''' <summary>
    ''' Returns the write error recorded by the clear-text trace writer, or an empty string when
    ''' another writer or none is installed. After a disconnect the POP3 client is new, so earlier
    ''' errors are no longer visible.
    ''' </summary>
    Public ReadOnly Property PPop3TraceFileWriteErr() As String
        Get
            If moPop3 IsNot Nothing AndAlso TypeOf moPop3.LogWriter Is CLannetraLogwriterClear Then
                PPop3TraceFileWriteErr = CType(moPop3.LogWriter, CLannetraLogwriterClear).P_strErrMsg
            Else
                PPop3TraceFileWriteErr = String.Empty
            End If
        End Get
    End Property
    Public ReadOnly Property PSmtpTraceFileWriteErr() As String
        Get
            If moSmtp IsNot Nothing AndAlso TypeOf moSmtp.LogWriter Is CLannetraLogwriterClear Then
                PSmtpTraceFileWriteErr = CType(moSmtp.LogWriter, CLannetraLogwriterClear).P_strErrMsg
            Else
                PSmtpTraceFileWriteErr = String.Empty
            End If
        End Get
    End Property

#End Region

#Region "Classes Definitions"

    ''' <summary>
    ''' A holder passed by reference to CCertVerif, so the verifier can report its certificate
    ''' analysis back to the login and list callbacks.
    ''' </summary>
    Private Class CLannetraPop3ServerParms

        ''' <summary>
        ''' Reset at each connect. It stays empty when no problem was found or no verifier was
        ''' installed.
        ''' </summary>
        Public PstrSslCertCheckResult As String 'result of the SSL certificate check,
        ' this state variable is used to signal the error to the calling app.

        Public Sub New()
            PstrSslCertCheckResult = String.Empty
        End Sub
    End Class

    ''' <summary>
    ''' One outgoing queue entry: the message and the envelope sender and recipients used by
    ''' SendNextMsg.
    ''' </summary>
    Private Class CMsg2Send
        Public PMailMsg As Rebex.Mail.MailMessage
        Public PSendTo As String                'Used when sending the message with SendMsgColl
        Public PMailFrom As String              'Used when sending the message with SendMsgColl
    End Class
    ''' <summary>
    ''' Certificate verifier installed when the caller did not request strict checking. It validates
    ''' the chain against the server name, records the analysis of any invalid chain, and lets the
    ''' handshake go on in either case.
    ''' </summary>
    Private Class CCertVerif
        Implements ICertificateVerifier

        Private moPop3ServerParms As CLannetraPop3ServerParms

        Public Sub New(ByVal oPop3ServerParms As CLannetraPop3ServerParms)
            moPop3ServerParms = oPop3ServerParms
        End Sub
        ''' <summary>
        ''' The common name passed in is the one the library checks the chain against.
        ''' </summary>
        Public Function Verify(ByVal socket As TlsSocket, ByVal commonName As String, ByVal certificateChain As Rebex.Security.Certificates.CertificateChain) As TlsCertificateAcceptance Implements ICertificateVerifier.Verify
            Dim oResult As Rebex.Security.Certificates.ValidationResult
            ' ValidationOptions.None asks for the standard validation with no checks relaxed.
            oResult = certificateChain.Validate(commonName, Rebex.Security.Certificates.ValidationOptions.None)
            If oResult.Valid Then
                Return TlsCertificateAcceptance.Accept
            Else
                Dim oAcceptance As TlsCertificateAcceptance
                ' The acceptance value filled by Analyze is not used. Only the analysis text is
                ' kept, for the login and list error messages.
                moPop3ServerParms.PstrSslCertCheckResult = CLannetraCertVerifAnalyzeResult.Analyze(oResult, oAcceptance, socket)
            End If
            'the result is stored so that the caller can decide what to do
            Return TlsCertificateAcceptance.Accept
        End Function
    End Class

    ''' <summary>
    ''' Log writer that collects the server's CAPA reply during connect, so AsyncConnectDone can
    ''' read LOGIN-DELAY. It receives the library's log entries and keeps only data entries of the
    ''' "info" area.
    ''' </summary>
    Friend Class CLannetraParseCapa
        Implements Rebex.ILogWriter

        ''' <summary>
        ''' The capability name looked up with P_GetValue.
        ''' </summary>
        Public Const CAPAPARM_LoginDelay As String = "LOGIN-DELAY"

        ''' <summary>
        ''' Holds the text collected from the first "+OK" after the CAPA command up to the time this
        ''' writer is removed.
        ''' </summary>
        Private mstrResponse As String = String.Empty
        ''' <summary>
        ''' mfHadCapa becomes True after a CAPA line is seen, and mfHadOK after the first "+OK" that
        ''' follows it. Once set, neither is reset for this writer.
        ''' </summary>
        Private mfHadCapa As Boolean = False
        Private mfHadOK As Boolean = False

        ''' <summary>
        ''' Property get/set (not used)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Level() As Rebex.LogLevel Implements Rebex.ILogWriter.Level
            Get
            End Get
            Set(ByVal Value As Rebex.LogLevel)
            End Set
        End Property

        ''' <summary>
        ''' Write without data
        ''' </summary>
        ''' <param name="level"></param>
        ''' <param name="objectType"></param>
        ''' <param name="objectId"></param>
        ''' <param name="area"></param>
        ''' <param name="message"></param>
        ''' <remarks></remarks>
        Public Sub Write(ByVal level As Rebex.LogLevel, ByVal objectType As System.Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String) Implements Rebex.ILogWriter.Write
        End Sub

        ''' <summary>
        ''' Write with data
        ''' </summary>
        ''' <param name="level"></param>
        ''' <param name="objectType"></param>
        ''' <param name="objectId"></param>
        ''' <param name="area"></param>
        ''' <param name="message"></param>
        ''' <param name="buffer"></param>
        ''' <param name="offset"></param>
        ''' <param name="length"></param>
        ''' <remarks></remarks>
        Public Sub Write(ByVal level As Rebex.LogLevel, ByVal objectType As System.Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String, ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) Implements Rebex.ILogWriter.Write
            ' Each entry is decoded as ASCII text before the prefix checks.
            Dim mstrData As String
            ' The area name is compared case-insensitively.
            If 0 = String.Compare(area, "info", True) Then
                mstrData = System.Text.Encoding.ASCII.GetString(buffer, offset, length)
                If Not String.IsNullOrEmpty(mstrData) Then
                    If mfHadCapa Then
                        ' Once "+OK" has been seen, every later info entry is appended, not only
                        ' the CAPA lines. The collected text grows until AsyncConnectDone detaches
                        ' the writer.
                        mfHadOK = mfHadOK OrElse mstrData.StartsWith("+ok", StringComparison.InvariantCultureIgnoreCase)
                        If mfHadOK Then
                            'WARNING: this does not work: "mstrResponse &= System.Text.Encoding.Default.GetString(buffer, offset, length)"
                            mstrResponse &= System.Text.Encoding.ASCII.GetString(buffer, offset, length)
                        End If
                    End If
                    ' Updated after the append check, so the entry that carries the CAPA command
                    ' itself is never added to the response.
                    mfHadCapa = mfHadCapa OrElse mstrData.StartsWith("capa", StringComparison.InvariantCultureIgnoreCase)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Finds the first collected line that starts with the name and returns its last
        ''' space-separated token. For example, "+OK&lt;CRLF&gt;TOP&lt;CRLF&gt;LOGIN-DELAY
        ''' 120&lt;CRLF&gt;" gives "120". Without a match it returns False and leaves strValue
        ''' unchanged.
        ''' </summary>
        Public Function P_GetValue(ByVal strParmName As String, ByRef strValue As String) As Boolean
            Dim astrResponse() As String
            Dim strToken As String
            Dim astrSplit() As String
            Dim aTokenSep(0) As String

            'example: LOGIN-DELAY 120
            aTokenSep(0) = vbCrLf
            ' Splitting on CRLF with empty entries removed yields one capability per element.
            astrResponse = mstrResponse.Split(aTokenSep, StringSplitOptions.RemoveEmptyEntries)
            For Each strToken In astrResponse
                If strToken.StartsWith(strParmName, StringComparison.InvariantCultureIgnoreCase) Then
                    astrSplit = strToken.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
                    ' The last token is used, so in "LOGIN-DELAY 120" the value is the number
                    ' after the name.
                    strValue = astrSplit(astrSplit.Length - 1)
                    P_GetValue = True
                    Exit Function
                End If
            Next
            P_GetValue = False

        End Function
    End Class


#End Region

End Class
