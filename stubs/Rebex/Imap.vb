' Stand-in for Rebex.Net.Imap and the types around it, with the members that CIMAP, CIMAPHelper and
' MessagesSearchInfo call. The IMAP session is MailKit's ImapClient; search keys are MailKit's
' SearchQuery; messages come back as Rebex.Mail.MailMessage.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security
Imports Rebex.Mail
Imports Rebex.Mime.Headers

Namespace Rebex.Net

    ''' <summary>Numbered as the engine's EImapAuthentication, whose values CIMAPServer holds.</summary>
    Public Enum ImapAuthentication
        Login = 4
        XOAUTH2 = 10
    End Enum

    ''' <summary>Numbered as the engine's ImapFolderListMode.</summary>
    Public Enum ImapFolderListMode
        All = 0
        Subscribed = 1
    End Enum

    Public Enum ImapFlagAction
        Add = 0
        Remove = 1
    End Enum

    <Flags>
    Public Enum ImapMessageFlags
        Seen = 1
    End Enum

    ''' <summary>A folder by its full name, with its message counts where they were asked for.</summary>
    Public Class ImapFolder

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property TotalMessageCount As Integer
        Public Property RecentMessageCount As Integer
        Public Property NotSeenMessageCount As Integer

    End Class

    Public Class ImapFolderCollection
        Inherits Collection(Of ImapFolder)
    End Class

    ''' <summary>What a search found about a message (envelope, flags, size, arrival).</summary>
    Public Class ImapMessageInfo

        Friend Sub New(summary As IMessageSummary)
            UniqueId = summary.UniqueId.Id.ToString()
            Subject = summary.Envelope?.Subject
            If summary.Envelope?.Date IsNot Nothing Then [Date] = New MailDateTime(summary.Envelope.Date.Value)
            If summary.InternalDate IsNot Nothing Then ReceivedDate = New MailDateTime(summary.InternalDate.Value)
            From = New MailAddressCollection(If(summary.Envelope?.From, New MimeKit.InternetAddressList()))
            Length = If(summary.Size, 0UI)
            Dim flags As MessageFlags = If(summary.Flags, MessageFlags.None)
            IsSeen = flags.HasFlag(MessageFlags.Seen)
            IsRecent = flags.HasFlag(MessageFlags.Recent)
            HasAttachment = summary.Attachments.Any()
        End Sub

        Public ReadOnly Property UniqueId As String
        Public ReadOnly Property Subject As String
        Public ReadOnly Property [Date] As MailDateTime
        Public ReadOnly Property ReceivedDate As MailDateTime
        Public ReadOnly Property From As MailAddressCollection
        Public ReadOnly Property Length As Long
        Public ReadOnly Property IsSeen As Boolean
        Public ReadOnly Property IsRecent As Boolean
        Public ReadOnly Property HasAttachment As Boolean

    End Class

    Public Class ImapMessageCollection
        Inherits Collection(Of ImapMessageInfo)
    End Class

    ''' <summary>One search key; the keys given to Imap.Search must all match.</summary>
    Public Class ImapSearchParameter

        Friend ReadOnly Query As SearchQuery

        Private Sub New(query As SearchQuery)
            Me.Query = query
        End Sub

        Public Shared Function From(text As String) As ImapSearchParameter
            Return New ImapSearchParameter(SearchQuery.FromContains(text))
        End Function

        Public Shared Function Subject(text As String) As ImapSearchParameter
            Return New ImapSearchParameter(SearchQuery.SubjectContains(text))
        End Function

        Public Shared Function Body(text As String) As ImapSearchParameter
            Return New ImapSearchParameter(SearchQuery.BodyContains(text))
        End Function

        ''' <summary>Arrived on the day of since or later, and before the day of before (IMAP SINCE
        ''' and BEFORE, which compare dates without their time).</summary>
        Public Shared Function Arrived(since As DateTime, before As DateTime) As ImapSearchParameter
            Return New ImapSearchParameter(SearchQuery.DeliveredAfter(since.Date).And(SearchQuery.DeliveredBefore(before.Date)))
        End Function

        Public Shared ReadOnly Property Unread As ImapSearchParameter
            Get
                Return New ImapSearchParameter(SearchQuery.NotSeen)
            End Get
        End Property

        ''' <summary>All of the keys (no keys: every message).</summary>
        Public Shared Function [And](ParamArray parameters As ImapSearchParameter()) As ImapSearchParameter
            Return New ImapSearchParameter(Combine(parameters, False))
        End Function

        ''' <summary>Any of the keys (no keys: no message).</summary>
        Public Shared Function [Or](ParamArray parameters As ImapSearchParameter()) As ImapSearchParameter
            Return New ImapSearchParameter(Combine(parameters, True))
        End Function

        Public Shared Function [Not](parameter As ImapSearchParameter) As ImapSearchParameter
            Return New ImapSearchParameter(SearchQuery.Not(parameter.Query))
        End Function

        Friend Shared Function Combine(parameters As ImapSearchParameter(), any As Boolean) As SearchQuery
            If parameters Is Nothing OrElse parameters.Length = 0 Then
                Return If(any, SearchQuery.Not(SearchQuery.All), SearchQuery.All)
            End If
            Dim query As SearchQuery = parameters(0).Query
            For i As Integer = 1 To parameters.Length - 1
                query = If(any, query.Or(parameters(i).Query), query.And(parameters(i).Query))
            Next
            Return query
        End Function

    End Class

    Public Class Imap
        Implements IDisposable

        Private ReadOnly m_client As New ImapClient()
        Private m_folder As IMailFolder

        Public Sub Connect(serverName As String, serverPort As Integer, security As SslMode)
            m_client.Connect(serverName, serverPort, MailSecurity.ToSocketOptions(security))
        End Sub

        ''' <summary>A refused login throws MailKit's AuthenticationException.</summary>
        Public Sub Login(userName As String, password As String)
            m_client.Authenticate(userName, password)
        End Sub

        Public Sub Login(userName As String, password As String, method As ImapAuthentication)
            If method = ImapAuthentication.XOAUTH2 Then
                m_client.Authenticate(New SaslMechanismOAuth2(userName, password))
            Else
                m_client.Authenticate(userName, password)
            End If
        End Sub

        ''' <summary>The selected folder, or Nothing.</summary>
        Public ReadOnly Property CurrentFolder As ImapFolder
            Get
                Return If(m_folder Is Nothing, Nothing, New ImapFolder(m_folder.FullName))
            End Get
        End Property

        ''' <summary>Selects a folder by its full name for reading and writing; a folder that the server
        ''' does not have throws an exception whose message says "Folder not found".</summary>
        Public Sub SelectFolder(folderPath As String)
            Dim folder As IMailFolder = GetFolder(folderPath)
            Try
                folder.Open(FolderAccess.ReadWrite)
            Catch ex As ImapCommandException When ex.Response = ImapCommandResponse.No
                Throw New InvalidOperationException("Folder not found: '" & folderPath & "'. " & ex.ResponseText, ex)
            End Try
            m_folder = folder
        End Sub

        ''' <summary>The folders inside a folder (the top level for an empty name), and the folders
        ''' inside those where recursive is set.</summary>
        Public Function GetFolderList(folderPath As String, mode As ImapFolderListMode, recursive As Boolean) As ImapFolderCollection
            Dim parent As IMailFolder = If(String.IsNullOrEmpty(folderPath), m_client.GetFolder(m_client.PersonalNamespaces(0)), GetFolder(folderPath))
            Dim result As New ImapFolderCollection()
            AddSubfolders(parent, mode = ImapFolderListMode.Subscribed, recursive, result)
            Return result
        End Function

        Private Shared Sub AddSubfolders(parent As IMailFolder, subscribedOnly As Boolean, recursive As Boolean, result As ImapFolderCollection)
            For Each folder As IMailFolder In parent.GetSubfolders(subscribedOnly)
                result.Add(New ImapFolder(folder.FullName))
                If recursive Then AddSubfolders(folder, subscribedOnly, True, result)
            Next
        End Sub

        ''' <summary>The folder's message counts, from the server's STATUS.</summary>
        Public Function GetFolderInfo(folderPath As String) As ImapFolder
            Dim folder As IMailFolder = GetFolder(folderPath)
            folder.Status(StatusItems.Count Or StatusItems.Recent Or StatusItems.Unread)
            Return New ImapFolder(folder.FullName) With {
                .TotalMessageCount = folder.Count, .RecentMessageCount = folder.Recent, .NotSeenMessageCount = folder.Unread}
        End Function

        ''' <summary>The messages of the selected folder that match every key.</summary>
        Public Function Search(ParamArray parameters As ImapSearchParameter()) As ImapMessageCollection
            Dim folder As IMailFolder = SelectedFolder
            Dim uids As IList(Of UniqueId) = folder.Search(ImapSearchParameter.Combine(parameters, False))
            Dim result As New ImapMessageCollection()
            If uids.Count = 0 Then Return result
            Dim items As MessageSummaryItems = MessageSummaryItems.UniqueId Or MessageSummaryItems.Envelope Or MessageSummaryItems.Flags Or
                MessageSummaryItems.Size Or MessageSummaryItems.InternalDate Or MessageSummaryItems.BodyStructure
            For Each summary As IMessageSummary In folder.Fetch(uids, items).OrderBy(Function(s) s.UniqueId.Id)
                result.Add(New ImapMessageInfo(summary))
            Next
            Return result
        End Function

        ''' <summary>Downloads a message of the selected folder by its unique ID; as with a plain IMAP
        ''' fetch of the message, the server marks it seen.</summary>
        Public Function GetMailMessage(uniqueId As String) As MailMessage
            Dim folder As IMailFolder = SelectedFolder
            Dim uid As UniqueId = MailKit.UniqueId.Parse(uniqueId)
            Dim message As MailMessage = New MailMessage(folder.GetMessage(uid))
            folder.AddFlags(uid, MessageFlags.Seen, True)
            Return message
        End Function

        Public Sub SetMessageFlags(uniqueId As String, action As ImapFlagAction, flags As ImapMessageFlags)
            Dim folder As IMailFolder = SelectedFolder
            Dim uid As UniqueId = MailKit.UniqueId.Parse(uniqueId)
            Dim kitFlags As MessageFlags = ToMessageFlags(flags)
            If action = ImapFlagAction.Add Then
                folder.AddFlags(uid, kitFlags, True)
            Else
                folder.RemoveFlags(uid, kitFlags, True)
            End If
        End Sub

        ''' <summary>Marks the message deleted; Purge removes it.</summary>
        Public Sub DeleteMessage(uniqueId As String)
            SelectedFolder.AddFlags(MailKit.UniqueId.Parse(uniqueId), MessageFlags.Deleted, True)
        End Sub

        Public Sub CopyMessage(uniqueId As String, targetFolderPath As String)
            SelectedFolder.CopyTo(MailKit.UniqueId.Parse(uniqueId), GetFolder(targetFolderPath))
        End Sub

        ''' <summary>Removes the messages marked deleted from the selected folder; as the server refuses
        ''' EXPUNGE outside a selected folder, with none selected (or after Disconnect) it throws.</summary>
        Public Sub Purge()
            SelectedFolder.Expunge()
        End Sub

        Public Sub Disconnect()
            m_folder = Nothing
            If m_client.IsConnected Then m_client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_client.Dispose()
        End Sub

        Private ReadOnly Property SelectedFolder As IMailFolder
            Get
                If m_folder Is Nothing Then Throw New InvalidOperationException("No folder is selected.")
                Return m_folder
            End Get
        End Property

        Private Function GetFolder(folderPath As String) As IMailFolder
            If String.Equals(folderPath, "INBOX", StringComparison.OrdinalIgnoreCase) Then Return m_client.Inbox
            Try
                Return m_client.GetFolder(folderPath)
            Catch ex As FolderNotFoundException
                Throw New InvalidOperationException("Folder not found: '" & folderPath & "'.", ex)
            End Try
        End Function

        Private Shared Function ToMessageFlags(flags As ImapMessageFlags) As MessageFlags
            Return If(flags.HasFlag(ImapMessageFlags.Seen), MessageFlags.Seen, MessageFlags.None)
        End Function

    End Class

End Namespace
