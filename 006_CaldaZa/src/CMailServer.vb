' Holds mail connection settings as public string fields, left Nothing until set: SMTP server,
' account login, person name, IMAP server and folder.
Imports VB = Microsoft.VisualBasic
Imports System
Imports ABCpdf
Imports FCUtils

Imports Independentsoft.Pst
Imports SharpCompress
Imports Patagames.Pdf

Public Class CMailServer
Public SMTP As String = Nothing   'External SMTP server.
Public sAccountName As String = Nothing
Public sPassword As String = Nothing
Public sPersonName As String = Nothing
Public sImapSrv As String = Nothing
Public sImapFolder As String = Nothing
''' <summary>
''' IMAP and SMTP each have their own Rebex SslMode field, so the two connections can use different
''' security.
''' </summary>
Public IMAPsecurity As Rebex.Net.SslMode
Public SMTPsecurity As Rebex.Net.SslMode
End Class
