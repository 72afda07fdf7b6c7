''' <summary>
''' Log writer that hands each protocol trace line on as the event ETrace.
''' </summary>
Friend Class CLannetraLogwriterEvent
    Implements Rebex.ILogWriter

    ''' <summary>
    ''' Raised once for each trace line, with no file or formatting in between, so whoever handles
    ''' it decides where the text goes.
    ''' </summary>
    Public Event ETrace(ByVal strData As String)

    ''' <summary>
    ''' Starts at Verbose. Callers can change it through the ILogWriter interface.
    ''' </summary>
    Public Property Level() As Rebex.LogLevel = Rebex.LogLevel.Verbose Implements Rebex.ILogWriter.Level

    Public Sub Write(ByVal level As Rebex.LogLevel, ByVal objectType As System.Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String) Implements Rebex.ILogWriter.Write
        ' Plain messages get a trailing CrLf here, so a handler that concatenates the event texts
        ' keeps one message per line.
        RaiseEvent ETrace(message & vbCrLf)
    End Sub

    Public Sub Write(ByVal level As Rebex.LogLevel, ByVal objectType As System.Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String, ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) Implements Rebex.ILogWriter.Write
        ' The data bytes are decoded as ASCII, so any byte above 127 comes out as '?'. The text is
        ' prefixed with the message, which for a data line tells the direction.
        RaiseEvent ETrace(String.Format("{0}: {1}", message, System.Text.Encoding.ASCII.GetString(buffer, offset, length)))
    End Sub
End Class

''' <summary>
''' Log writer that appends the protocol trace in clear text to a file; the last write error is kept
''' in P_strErrMsg. fPop3 names the protocol (POP3, else SMTP) on each line.
''' </summary>
Friend Class CLannetraLogwriterClear
    Implements Rebex.ILogWriter

    ''' <summary>
    ''' Path of the trace file. Each write opens and appends to it, so no handle is held between
    ''' lines.
    ''' </summary>
    Private ReadOnly mstrFile As String
    Private ReadOnly mstrProtocol As String
    Private ReadOnly moLock As New Object
    ''' <summary>
    ''' Holds only the outcome of the latest append: a later successful write clears an earlier
    ''' error.
    ''' </summary>
    Private mstrErrMsg As String = String.Empty

    Public Sub New(ByVal strFile As String, ByVal fPop3 As Boolean)
        mstrFile = strFile
        mstrProtocol = If(fPop3, "POP3", "SMTP")
    End Sub

    Public ReadOnly Property P_strErrMsg() As String
        Get
            Return mstrErrMsg
        End Get
    End Property

    Public Property Level() As Rebex.LogLevel = Rebex.LogLevel.Verbose Implements Rebex.ILogWriter.Level

    Public Sub Write(ByVal level As Rebex.LogLevel, ByVal objectType As System.Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String) Implements Rebex.ILogWriter.Write
        ' A plain message gets the time, the protocol and " -- ", for example "[14:05:09] SMTP --
        ' Connecting...".
        Append(String.Format("[{0:HH:mm:ss}] {1} -- {2}" & vbCrLf, DateTime.Now, mstrProtocol, message))
    End Sub

    Public Sub Write(ByVal level As Rebex.LogLevel, ByVal objectType As System.Type, ByVal objectId As Integer, ByVal area As String, ByVal message As String, ByVal buffer() As Byte, ByVal offset As Integer, ByVal length As Integer) Implements Rebex.ILogWriter.Write
        Dim strData As String = System.Text.Encoding.ASCII.GetString(buffer, offset, length)
        ' Data chunks do not always end in a line break, so one is added to keep every trace entry
        ' on its own line.
        If Not strData.EndsWith(vbCrLf) Then strData &= vbCrLf
        ' "Sent" becomes ">>" and any other message becomes "<<", so a line such as "[14:05:09]
        ' POP3 << +OK" shows the direction of the data.
        Append(String.Format("[{0:HH:mm:ss}] {1} {2} {3}", DateTime.Now, mstrProtocol, If(message = "Sent", ">>", "<<"), strData))
    End Sub

    Private Sub Append(ByVal strText As String)
        ' Rebex may call Write from more than one thread. The lock keeps appends from interleaving
        ' and keeps mstrErrMsg consistent with the write that set it.
        SyncLock moLock
            Try
                System.IO.File.AppendAllText(mstrFile, strText)
                mstrErrMsg = String.Empty
            Catch ex As Exception
                mstrErrMsg = ex.Message
            End Try
        End SyncLock
    End Sub
End Class
