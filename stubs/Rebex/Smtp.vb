' Stand-in for Rebex.Net.Smtp, with the members that the engine's SMTP helper (CSharpCompressAndSMTPHelpers.vb)
' calls. The SMTP session is MailKit's SmtpClient; the message is a Rebex.Mail.MailMessage.
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports Rebex.Mail

Namespace Rebex.Net

    Public Enum SmtpAuthentication
        OAuth20 = 10
    End Enum

    Public Class Smtp
        Implements IDisposable

        Private ReadOnly m_client As New SmtpClient()

        Public Sub Connect(serverName As String, serverPort As Integer, security As SslMode)
            m_client.Connect(serverName, serverPort, MailSecurity.ToSocketOptions(security))
        End Sub

        ''' <summary>A refused login throws MailKit's AuthenticationException; a server that offers no
        ''' AUTH throws NotSupportedException.</summary>
        Public Sub Login(userName As String, password As String)
            m_client.Authenticate(userName, password)
        End Sub

        Public Sub Login(userName As String, accessToken As String, method As SmtpAuthentication)
            m_client.Authenticate(New SaslMechanismOAuth2(userName, accessToken))
        End Sub

        ''' <summary>Sends to the To, CC and Bcc addresses, from the first From address.</summary>
        Public Sub Send(message As MailMessage)
            m_client.Send(message.ToMimeMessage())
        End Sub

        Public Sub Disconnect()
            If m_client.IsConnected Then m_client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_client.Dispose()
        End Sub

    End Class

End Namespace
