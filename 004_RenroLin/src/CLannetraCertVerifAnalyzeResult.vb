Imports Rebex.Net
Imports Rebex.Security.Certificates

''' <summary>
''' Turns a failed check of the server's SSL certificate into a text for the log.
''' </summary>
Friend NotInheritable Class CLannetraCertVerifAnalyzeResult

    ''' <summary>
    ''' Returns what is wrong with the certificate; enumAcceptance gets the answer the check itself
    ''' would give (the callers record the text and accept the certificate all the same).
    ''' </summary>
    Public Shared Function Analyze(ByVal oResult As ValidationResult, ByRef enumAcceptance As TlsCertificateAcceptance, ByVal socket As TlsSocket) As String
        Dim listProblems As New List(Of String)
        If (oResult.Status And ValidationStatus.CertificateNotAvailable) <> 0 Then listProblems.Add("the server sent no certificate")
        If (oResult.Status And ValidationStatus.NameMismatch) <> 0 Then listProblems.Add("the certificate's name does not match the server name")
        If (oResult.Status And ValidationStatus.ChainErrors) <> 0 Then listProblems.Add("the certificate chain is not trusted (unknown issuer, expired or revoked)")
        If oResult.Valid Then
            enumAcceptance = TlsCertificateAcceptance.Accept
            Return String.Empty
        End If
        enumAcceptance = TlsCertificateAcceptance.Reject
        Return "SSL certificate not valid: " & String.Join("; ", listProblems)
    End Function
End Class
