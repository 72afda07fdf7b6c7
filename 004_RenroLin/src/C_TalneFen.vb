Imports Rebex.Net

''' <summary>
''' SSL settings of an SMTP session, taken from the SSLOption of the configuration.
''' </summary>
Friend NotInheritable Class C_TalneFen

    ''' <summary>
    ''' Maps the SSL option to the Rebex SSL mode and prepares the settings: unless only valid
    ''' certificates are accepted, a verifier that records the certificate problem in oSmtpParms;
    ''' all cipher suites and TLS versions when asked. strErrMsg is set when the option is not supported.
    ''' </summary>
    Public Shared Sub SmtpSettingsFromSslOption(ByVal enuSSLOption As C_SmtpClient.SSLOption, ByVal oSmtpParms As CSmtpParms,
                                                ByRef enumSslMode As SslMode, ByRef strErrMsg As String, ByVal oSettings As SmtpSettings,
                                                ByVal fAllowAllSuites As Boolean, ByVal fAllowAllVersions As Boolean)
        strErrMsg = String.Empty
        enumSslMode = SslMode.None
        Select Case enuSSLOption And Not C_SmtpClient.SSLOption.SSLCheckCertificate
            Case C_SmtpClient.SSLOption.NoSSL
                Exit Sub
            Case C_SmtpClient.SSLOption.SSLExplicit 'STARTTLS
                enumSslMode = SslMode.Explicit
            Case C_SmtpClient.SSLOption.SSLImplicit 'SSL from the start
                enumSslMode = SslMode.Implicit
            Case Else
                strErrMsg = String.Format("SSL option ({0} not supported)", enuSSLOption)
                Exit Sub
        End Select

        If (enuSSLOption And C_SmtpClient.SSLOption.SSLCheckCertificate) <> C_SmtpClient.SSLOption.SSLCheckCertificate Then
            oSettings.SslServerCertificateVerifier = New C_SmtpClient.CCertVerifier(oSmtpParms)
        End If
        If fAllowAllSuites Then
            oSettings.SslAllowedSuites = CType(CLng("549755813887"), TlsCipherSuite) 'Hex = &H7FFFFFFFFF
        End If
        If fAllowAllVersions Then
            oSettings.SslAllowedVersions = CType(CInt("65535"), TlsVersion) 'Hex = 0xFFFF
        End If
    End Sub
End Class
