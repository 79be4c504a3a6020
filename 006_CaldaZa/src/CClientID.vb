''' <summary>
''' Holds plain settings for mail access. CClientID carries the application registration values, a
''' mailbox address and the token scope. The three server classes carry the host, account, TLS mode,
''' port, authentication code and access token for SMTP, POP3 and IMAP. None of them has any
''' behaviour: callers fill the public fields and read them back.
''' </summary>
Public Class CClientID
    Public ClientId As String = "change to your AppId"
    Public ClientSecretValue As String = "change to your secret value"
    Public TenantId As String = "change to your TenantId"
    Public emailAddress As String = "someone@example.org"
    ''' <summary>
    ''' The ".default" suffix asks the Microsoft identity platform for every permission already
    ''' granted to the app on the Exchange Online resource.
    ''' </summary>
    Public ReadOnly Scopes As String() = {"https://outlook.office365.com/.default"}
End Class

Public Class CSMTPServer
    Public serverName As String = Nothing
    Public sUserName As String = Nothing
    Public sPassword As String = Nothing
    Public sPersonName As String = Nothing

    ''' <summary>
    ''' With Rebex SslMode.None the connection carries no TLS until a caller sets another mode.
    ''' </summary>
    Public ssl As Rebex.Net.SslMode = Rebex.Net.SslMode.None
    Public port As Integer = -1
    Public authentication As Integer = 4

    Public m_sAccessToken As String = Nothing

    Public Sub New()
    End Sub
End Class

Public Class CPOP3Server
    Public sUserName As String = Nothing
    Public sPassword As String = Nothing
    Public sHostName As String = Nothing

    Public ssl As Rebex.Net.SslMode = Rebex.Net.SslMode.None
    Public port As Integer = -1
    Public authentication As Integer = 4

    Public m_sAccessToken As String = Nothing

    Public Sub New()
    End Sub
End Class

Public Class CIMAPServer
    Public sUserName As String = Nothing
    Public sPassword As String = Nothing
    Public sImapSrv As String = Nothing
    Public sImapFolder As String = Nothing

    Public ssl As Rebex.Net.SslMode = Rebex.Net.SslMode.None
    Public port As Integer = -1
    Public authentication As Integer = 4

    Public m_sAccessToken As String = Nothing

    Public Sub New()
    End Sub
End Class
