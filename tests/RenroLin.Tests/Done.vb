Imports System.Threading
Imports Xunit

''' <summary>Waits for the Done event of an asynchronous call and keeps its result, as the service's callers do.</summary>
Friend Class Done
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
