' Wraps Rebex IMAP client setup. ConnectToIMAP opens and authenticates a connection,
' SelectIMAPFolder makes a folder current, GetListOfMessages searches it, and Reconnect rebuilds
' the client and reselects the configured folder.
Imports Rebex.Net

Public Class CIMAP

    Public Shared Function ConnectToIMAP(srv As CIMAPServer, sLogFilePath As String, ByRef errorDetails As String) As Imap

        Dim imapClient As Imap = New Imap()
        Try

            Dim port As Integer = srv.port
            ' A negative port picks the standard IMAP port: 993 for implicit SSL, 143 otherwise.
            If (port < 0) Then
                port = If(srv.ssl = SslMode.Implicit, 993, 143)
            End If

            imapClient.Connect(srv.sImapSrv, port, srv.ssl)

            ' Any other authentication value leaves the connection open without logging in.
            Select Case srv.authentication
                Case ImapAuthentication.Login
                    imapClient.Login(srv.sUserName, srv.sPassword)
                Case ImapAuthentication.XOAUTH2
                    imapClient.Login(srv.sUserName, srv.m_sAccessToken, ImapAuthentication.XOAUTH2)
            End Select

            Return imapClient

        Catch ex As Exception

            ' On failure the client is disconnected, with any error from that ignored, and then
            ' disposed. Nothing is returned, with the message left in errorDetails.
            errorDetails = ex.Message
            Try
                imapClient.Disconnect()
            Catch
            End Try
            imapClient.Dispose()

        End Try

        Return Nothing

    End Function

    Public Shared Function SelectIMAPFolder(imapClient As Imap, sImapFolder As String) As Boolean

        If IsNothing(imapClient) Or IsNothing(sImapFolder) Then
            Return False
        End If

        ' Folder names are compared case-insensitively, and if the folder is already current no
        ' select is sent.
        If Not IsNothing(imapClient.CurrentFolder) AndAlso String.Compare(sImapFolder, imapClient.CurrentFolder.Name, True) = 0 Then
            Return True
        End If

        imapClient.SelectFolder(sImapFolder)
        If IsNothing(imapClient.CurrentFolder) Then
            Return False
        End If

        Return String.Compare(sImapFolder, imapClient.CurrentFolder.Name, True) = 0

    End Function

    Public Shared Function GetListOfMessages(ByRef imapClient As Imap, msgSearch As CMessagesSearchData, sImapStartFolder As String) As ImapMessageCollection

        ' IMAP folder must be open; let's select it
        If Not SelectIMAPFolder(imapClient, sImapStartFolder) Then
            Return Nothing
        End If

        Try
            ' A search error returns Nothing, the same result as a failed folder selection.
            GetListOfMessages = imapClient.Search(msgSearch.parameters)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function Reconnect(ByRef imapClient As Imap, srv As CIMAPServer, sLogFilePath As String) As Boolean
        If Not IsNothing(imapClient) Then
            imapClient.Disconnect()
            imapClient.Dispose()
        End If
        ' If connecting fails, imapClient becomes Nothing and the folder selection then returns
        ' False.
        imapClient = ConnectToIMAP(srv, sLogFilePath, "")
        Return SelectIMAPFolder(imapClient, srv.sImapFolder)
    End Function

End Class
