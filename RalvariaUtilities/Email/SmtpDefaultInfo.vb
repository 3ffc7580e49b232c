Imports MailBee
Imports MailBee.SmtpMail

Namespace Email
    Public Module SmtpDefaultInfo
        ''' <summary>
        ''' Builds the SMTP server from the saved SMTP settings into server. sDomain is the account's
        ''' domain, empty for none.
        ''' </summary>
        Public Sub SmtpBuildDefaultServer(ByRef server As SmtpServer, sServer As String, iPort As Integer, sAccountName As String, sPassword As String,
                                          authMethods As AuthenticationMethods, authOptions As AuthenticationOptions,
                                          sslMode As Security.SslStartupMode, sslProtocol As Security.SecurityProtocol, sDomain As String)
            server = New SmtpServer With {
                .Name = sServer, .Port = iPort, .AccountName = sAccountName, .Password = sPassword, .AccountDomain = sDomain,
                .AuthMethods = authMethods, .AuthOptions = authOptions, .SslMode = sslMode, .SslProtocol = sslProtocol}
        End Sub
    End Module
End Namespace
