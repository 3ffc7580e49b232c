' Holds one message's sender, recipient, subject and HTML body from construction. SendMail then
' runs Send on a new thread and blocks until it ends, so Succeeded and ErrorString are final once
' SendMail returns.
Imports System.Threading
Imports MailBee.SmtpMail

Namespace Email
    ''' <summary>
    ''' Sends one HTML message through an SMTP server on its own thread. SendMail waits for that
    ''' thread, then Succeeded and ErrorString tell the outcome.
    ''' </summary>
    Public Class cSendMailThreaded
        Private ReadOnly m_server As SmtpServer
        Private ReadOnly m_sFrom As String
        Private ReadOnly m_sTo As String
        Private ReadOnly m_sSubject As String
        Private ReadOnly m_sBody As String

        Public Property Succeeded As Boolean = False
        Public Property ErrorString As String = ""

        Public Sub New(server As SmtpServer, sFrom As String, sTo As String, sSubject As String, sHtmlBody As String)
            m_server = server
            m_sFrom = sFrom
            m_sTo = sTo
            m_sSubject = sSubject
            m_sBody = sHtmlBody
        End Sub

        Public Sub SendMail()
            ' A background thread won't keep the process alive, and Join makes the call
            ' synchronous for the caller.
            Dim t As New Thread(AddressOf Send) With {.IsBackground = True}
            t.Start()
            t.Join()
        End Sub

        Private Sub Send()
            Try
                Dim mailer As New Smtp With {.From = m_sFrom, .To = m_sTo, .Subject = m_sSubject, .BodyHtmlText = m_sBody}
                mailer.SmtpServers.Add(m_server)
                ' When Send returns False without throwing, ErrorString stays empty.
                Succeeded = mailer.Send()
            Catch ex As Exception
                Succeeded = False
                ' Appends the inner exception's message when there is one.
                ErrorString = "Failed to send email to " & m_sTo & ": " & ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message)
            End Try
        End Sub
    End Class
End Namespace
