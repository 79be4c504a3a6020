''' <summary>
''' How CPOP3.ConnectToPOP3 logs in; the values are those of CPOP3Server.authentication and of
''' ITaskProc.EImapAuthentication/ESmtpAuthentication (Login = 4, OAuth20 = 10).
''' </summary>
Public Enum MailAuthenticationEnum
    PASSWORD = 4
    GOOGLE_OAUTH = 10
End Enum
