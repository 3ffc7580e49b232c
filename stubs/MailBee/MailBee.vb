' Stand-in for the MailBee.NET SMTP library (not served by any registry): only the members that
' Ralvaria.Email and 007 call. Smtp.Send hands the message on to System.Net.Mail.
Namespace MailBee
    ''' <summary>Auto sends the account's credentials when an account name is set; None never does.</summary>
    Public Enum AuthenticationMethods
        Auto = 0
        None = 1
        SaslLogin = 2
        SaslPlain = 4
        SaslCramMD5 = 8
        SaslNtlm = 16
    End Enum

    Public Enum AuthenticationOptions
        None = 0
        PreferSimpleMethods = 1
    End Enum
End Namespace

Namespace MailBee.Security
    ''' <summary>Manual: plain connection. OnConnect (implicit TLS) is not something System.Net.Mail does.</summary>
    Public Enum SslStartupMode
        Manual = 0
        OnConnect = 1
        UseStartTls = 2
        UseStartTlsIfSupported = 3
    End Enum

    Public Enum SecurityProtocol
        Auto = 0
        Tls1 = 1
        Tls11 = 2
        Tls12 = 3
    End Enum
End Namespace

Namespace MailBee.SmtpMail
    Public Class SmtpServer
        Public Property Name As String = ""
        Public Property Port As Integer = 25
        Public Property AccountName As String = ""
        Public Property Password As String = ""
        Public Property AccountDomain As String = ""
        Public Property AuthMethods As AuthenticationMethods = AuthenticationMethods.Auto
        Public Property AuthOptions As AuthenticationOptions = AuthenticationOptions.None
        Public Property SslMode As Security.SslStartupMode = Security.SslStartupMode.Manual
        Public Property SslProtocol As Security.SecurityProtocol = Security.SecurityProtocol.Auto
    End Class

    Public Class Smtp
        Public ReadOnly SmtpServers As New List(Of SmtpServer)
        Public Property From As String = ""
        ''' <summary>One or more addresses separated by commas or semicolons.</summary>
        Public Property [To] As String = ""
        Public Property Subject As String = ""
        Public Property BodyHtmlText As String = ""

        ''' <summary>Sends through the first server; throws on failure.</summary>
        Public Function Send() As Boolean
            Dim srv As SmtpServer = SmtpServers(0)
            If srv.SslMode = Security.SslStartupMode.OnConnect Then Throw New NotSupportedException("SSL on connect is not supported; use STARTTLS.")
            Select Case srv.SslProtocol
                Case Security.SecurityProtocol.Tls1 : Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls
                Case Security.SecurityProtocol.Tls11 : Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11
                Case Security.SecurityProtocol.Tls12 : Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            End Select
            Using msg As New Net.Mail.MailMessage()
                msg.From = New Net.Mail.MailAddress(From)
                For Each sAddr In [To].Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    msg.To.Add(sAddr.Trim())
                Next
                msg.Subject = Subject
                msg.Body = BodyHtmlText
                msg.IsBodyHtml = True
                Using client As New Net.Mail.SmtpClient(srv.Name, srv.Port)
                    ' UseStartTlsIfSupported is handled like UseStartTls: with EnableSsl set,
                    ' SmtpClient fails when the server offers no STARTTLS, whereas MailBee.NET
                    ' then goes on unencrypted.
                    client.EnableSsl = (srv.SslMode <> Security.SslStartupMode.Manual)
                    ' Only None is told apart from the other methods here, and AuthOptions is not
                    ' read; System.Net.Mail picks the mechanism itself, while MailBee.NET keeps to
                    ' the methods set in AuthMethods.
                    If srv.AuthMethods <> AuthenticationMethods.None AndAlso srv.AccountName <> "" Then
                        client.Credentials = New Net.NetworkCredential(srv.AccountName, srv.Password, srv.AccountDomain)
                    End If
                    client.Send(msg)
                End Using
            End Using
            Return True
        End Function
    End Class
End Namespace
