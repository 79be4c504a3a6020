' Stand-in for Rebex.Net.Pop3 and Pop3MessageInfo, with the members that CPOP3 and CPOP3Helper call.
' The POP3 session is MailKit's Pop3Client. Messages are numbered from 1 here, as the engine counts
' them (MailKit counts from 0).
Imports System.Linq
Imports MailKit.Net.Pop3
Imports MailKit.Security
Imports MimeKit
Imports Rebex.Mail
Imports Rebex.Mime.Headers

Namespace Rebex.Net

    Public Enum Pop3Authentication
        OAuth20 = 10
    End Enum

    ''' <summary>What the headers and the size of a message tell without downloading it.</summary>
    Public Class Pop3MessageInfo

        Friend Sub New(headers As HeaderList, size As Long, uniqueId As String)
            Me.UniqueId = uniqueId
            Length = size
            Subject = headers(HeaderId.Subject)
            [Date] = MailDateTime.Parse(headers(HeaderId.Date))
            ReceivedDate = MailDateTime.FromReceived(headers)
            Dim list As InternetAddressList = Nothing
            If Not InternetAddressList.TryParse(If(headers(HeaderId.From), ""), list) Then list = New InternetAddressList()
            From = New MailAddressCollection(list)
        End Sub

        Public ReadOnly Property UniqueId As String
        Public ReadOnly Property Subject As String
        Public ReadOnly Property [Date] As MailDateTime
        Public ReadOnly Property ReceivedDate As MailDateTime
        Public ReadOnly Property From As MailAddressCollection
        Public ReadOnly Property Length As Long

    End Class

    Public Class Pop3
        Implements IDisposable

        Private ReadOnly m_client As New Pop3Client()
        Private m_uids As IList(Of String)

        ''' <summary>On the standard port: 995 with TLS, 110 without.</summary>
        Public Sub Connect(serverName As String, useSsl As Boolean)
            Connect(serverName, If(useSsl, 995, 110), useSsl)
        End Sub

        ''' <summary>useSsl: TLS from the first byte.</summary>
        Public Sub Connect(serverName As String, serverPort As Integer, useSsl As Boolean)
            m_client.Connect(serverName, serverPort, If(useSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
        End Sub

        ''' <summary>A refused login throws MailKit's AuthenticationException.</summary>
        Public Sub Login(userName As String, password As String)
            m_client.Authenticate(userName, password)
        End Sub

        Public Sub Login(userName As String, accessToken As String, method As Pop3Authentication)
            m_client.Authenticate(New SaslMechanismOAuth2(userName, accessToken))
        End Sub

        Public Function GetMessageCount() As Integer
            Return m_client.GetMessageCount()
        End Function

        Public Function GetMessageInfo(sequenceNumber As Integer) As Pop3MessageInfo
            Dim index As Integer = sequenceNumber - 1
            Return New Pop3MessageInfo(m_client.GetMessageHeaders(index), m_client.GetMessageSize(index), m_client.GetMessageUid(index))
        End Function

        ''' <summary>The number of the message with this unique ID (UIDL); an unknown ID throws.</summary>
        Public Function GetMessageSequenceNumber(uniqueId As String) As Integer
            ' The IDs as the session found them: the numbers hold for the whole session, and a
            ' server leaves the messages marked deleted out of a later UIDL.
            If m_uids Is Nothing Then m_uids = m_client.GetMessageUids()
            Dim index As Integer = m_uids.IndexOf(uniqueId)
            If index < 0 Then Throw New InvalidOperationException("No message has the unique ID '" & uniqueId & "'.")
            Return index + 1
        End Function

        Public Function GetMailMessage(sequenceNumber As Integer) As MailMessage
            Return New MailMessage(m_client.GetMessage(sequenceNumber - 1))
        End Function

        ''' <summary>Marks the message deleted; the server removes it when the session ends (Disconnect).</summary>
        Public Sub Delete(sequenceNumber As Integer)
            m_client.DeleteMessage(sequenceNumber - 1)
        End Sub

        Public Sub Disconnect()
            If m_client.IsConnected Then m_client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_client.Dispose()
        End Sub

    End Class

End Namespace
