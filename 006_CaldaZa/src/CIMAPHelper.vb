' Serves the task layer's IMAP requests through a Rebex IMAP client: checking a connection and
' counting matching messages, listing folders with their counts, listing messages that match
' search criteria, saving messages as Outlook .msg files, and applying flag, delete and move
' actions. Every operation except FillHelperInfo first calls Connect, which sets the library
' license once per instance and builds a server description from the request. It then works on the
' returned client and disconnects and disposes that client in a Finally block. Results go back
' through the ByRef data-exchange object, while the return value is a Utils.RC status. Only
' GetMessages reports progress, through the callback taken from the global settings.
Imports System.Runtime.InteropServices
Imports Rebex.Net

Class CIMAPHelper
    Inherits CHelperCallbackBase

    ''' <summary>
    ''' Log path used by every logging call and handed to CIMAP.ConnectToIMAP; it stays Nothing when
    ''' the constructor gets no global settings.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Guards SetLicense so the key is assigned only on the first connection made by this instance.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Assigns the Rebex license key before any client is created; the flag is set unconditionally
    ''' afterwards, so later calls change nothing.
    ''' </summary>
    Private Sub SetLicense()

        If Not m_bInitialized Then
            Rebex.Licensing.Key = CStr(CRebexHelper.m_sLicenseKey)
        End If

        m_bInitialized = True

    End Sub

    ''' <summary>
    ''' Each operation disposes its own client in its Finally block, so no client field exists for
    ''' this override to release.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub

    ''' <summary>
    ''' A Nothing argument is accepted: both the log path and the inherited callback then become
    ''' Nothing.
    ''' </summary>
    Public Sub New(gs As ITaskProc.CGlobalSettings)

        m_sLogFilePath = If(gs IsNot Nothing, gs.m_sLogFilePath, Nothing)
        m_Callback = If(gs Is Nothing, Nothing, gs.Callback)

    End Sub

    ''' <summary>
    ''' Copies the connection fields of any request type into a CIMAPServer and delegates the
    ''' connection to CIMAP.ConnectToIMAP, passing the request's errorDetails along. On Ok the
    ''' caller owns imapClient and must disconnect and dispose it; a Nothing client is logged and
    ''' reported as GetEMailFailed.
    ''' </summary>
    Public Function Connect(dataExchange As ITaskProc.IMAP_DataExchange, ByRef imapClient As Rebex.Net.Imap) As Utils.RC

        SetLicense()

        Dim imapServer As New CIMAPServer() With {
                .sImapSrv = dataExchange.sImapSrv,
                .sUserName = dataExchange.sUserName,
                .sPassword = dataExchange.sPassword,
                .ssl = dataExchange.ssl,
                .port = dataExchange.nServerPort,
                .authentication = dataExchange.authentication,
                .m_sAccessToken = dataExchange.sAccessToken}

        imapClient = CIMAP.ConnectToIMAP(imapServer, m_sLogFilePath, dataExchange.errorDetails)
        If IsNothing(imapClient) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "Unable to create IMAP client")
            Return Utils.RC.GetEMailFailed
        End If
        Return Utils.RC.Ok

    End Function

    ''' <summary>
    ''' Connects, selects the start folder and stores in messageCount how many messages fall inside
    ''' a window around the configured age, optionally only unread ones.
    ''' </summary>
    Public Function CheckConnection(ByRef dataExchange As ITaskProc.IMAP_CheckConnection_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CIMAPHelper.CheckConnection() entry")

        Dim imapClient As Rebex.Net.Imap = Nothing
        Dim res As Utils.RC = Utils.RC.GetEMailFailed
        Try

            res = Connect(dataExchange, imapClient)
            If res <> Utils.RC.Ok Then
                Return res
            End If

            imapClient.SelectFolder(dataExchange.sImapStartFolder)
            ' arrivedSince is read as ticks, and the window is widened by a day at each end. For
            ' example, with arrivedSince equal to seven days at noon on day D, the range runs from
            ' noon on D-8 to noon on D+1.
            Dim searchParameters As New Generic.List(Of ImapSearchParameter) From {ImapSearchParameter.Arrived(Date.Now - TimeSpan.FromTicks(dataExchange.ims.arrivedSince) - TimeSpan.FromDays(1), Date.Now.AddDays(1))}
            If dataExchange.ims.getOnlyUnreadMessages Then
                searchParameters.Add(ImapSearchParameter.Unread)
            End If
            Dim searchData As New CMessagesSearchData With {
                .parameters = searchParameters.ToArray()
            }
            ' When no collection comes back, messageCount keeps whatever value it had before and
            ' the result is still Ok.
            Dim msgCollection As ImapMessageCollection = CIMAP.GetListOfMessages(imapClient, searchData, dataExchange.sImapStartFolder)
            If Not IsNothing(msgCollection) Then
                dataExchange.messageCount = msgCollection.Count
            End If
            res = Utils.RC.Ok

        Catch ex As Exception
            dataExchange.errorDetails = ex.Message
            CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
            If ex.Message.IndexOf("folder not found", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
                Return Utils.RC.GetEMailFailed
            Else
                Return Utils.RC.GetEMailFailed
            End If
        Finally
            If imapClient IsNot Nothing Then
                imapClient.Disconnect()
                imapClient.Dispose()
            End If
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Fills foldersList with each folder under the start folder and its unseen, recent and total
    ''' message counts.
    ''' </summary>
    Public Function GetFoldersList(ByRef dataExchange As ITaskProc.IMAP_FoldersList_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CIMAPHelper.GetFoldersList() entry")

        ' The list is cleared before connecting, so a failed call leaves it empty or holding only
        ' the folders read before the error.
        dataExchange.foldersList.Clear()

        Dim imapClient As Rebex.Net.Imap = Nothing
        Try

            Dim iRes = Connect(dataExchange, imapClient)
            If iRes <> Utils.RC.Ok Then
                Return iRes
            End If

            ' folderListMode and bRecursive are passed straight to the library, and they decide
            ' which folders are returned.
            Dim flBase = imapClient.GetFolderList(dataExchange.sImapStartFolder, dataExchange.folderListMode, dataExchange.bRecursive)
            For Each fl In flBase
                ' A folder whose info request fails is written only to the console and left out of
                ' the list, while the remaining folders are still processed.
                Try
                    Dim fi = imapClient.GetFolderInfo(fl.Name)
                    dataExchange.foldersList.Add(New ITaskProc.CIMAPFolder() With {
                        .sName = fl.Name, .nNotSeenMessages = fi.NotSeenMessageCount, .nRecentMessages = fi.RecentMessageCount, .nTotalMessages = fi.TotalMessageCount
                    })
                Catch ex As Exception
                    Console.WriteLine(fl.Name & " request error: " & ex.Message)
                End Try
            Next

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
            If ex.Message.IndexOf("folder not found", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
                Return Utils.RC.GetEMailFailed
            Else
                Return Utils.RC.GetEMailFailed
            End If
        Finally
            If imapClient IsNot Nothing Then
                imapClient.Disconnect()
                imapClient.Dispose()
            End If
        End Try

        Return Utils.RC.Ok

    End Function
    ''' <summary>
    ''' Builds an IMAP search from the request's filters and copies a summary of each matching
    ''' message into messagesList.
    ''' </summary>
    Public Function GetMessagesList(ByRef dataExchange As ITaskProc.IMAP_MessagesList_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CIMAPHelper.GetMessagesList() entry")
        dataExchange.messagesList.Clear()

        Dim imapClient As Rebex.Net.Imap = Nothing
        Dim res As Utils.RC = Utils.RC.GetEMailFailed
        Try

            res = Connect(dataExchange, imapClient)
            If res <> Utils.RC.Ok Then
                Return res
            End If

            ' Reset after a successful connect so that any exception from here on returns
            ' GetEMailFailed through the Catch block.
            res = Utils.RC.GetEMailFailed
            Dim searchParameters As New Generic.List(Of ImapSearchParameter) From {ImapSearchParameter.Arrived(dataExchange.arrivedSince, dataExchange.arrivedBefore)}
            If dataExchange.bOnlyUnreadMessages Then
                searchParameters.Add(ImapSearchParameter.Unread)
            End If
            If Not String.IsNullOrEmpty(dataExchange.sFromContains) Then
                searchParameters.Add(ImapSearchParameter.From(dataExchange.sFromContains))
            End If
            If Not String.IsNullOrEmpty(dataExchange.sSubjectContains) Then
                searchParameters.Add(ImapSearchParameter.Subject(dataExchange.sSubjectContains))
            End If
            ' Each string becomes a Body condition. For example, {"a","b"} gives And(Body a, Body
            ' b) under eAnd and Or(Body a, Body b) under eOr; any other mode value adds no body
            ' condition at all.
            If Not IsNothing(dataExchange.saBodyContains) Then
                Dim bodyParameters As New Generic.List(Of ImapSearchParameter)
                For Each str As String In dataExchange.saBodyContains.saStrings
                    bodyParameters.Add(ImapSearchParameter.Body(str))
                Next
                Select Case dataExchange.saBodyContains.nConcatenationMode
                    Case ITaskProc.EConcatenationMode.eAnd
                        searchParameters.Add(ImapSearchParameter.And(bodyParameters.ToArray()))
                    Case ITaskProc.EConcatenationMode.eOr
                        searchParameters.Add(ImapSearchParameter.Or(bodyParameters.ToArray()))
                End Select
            End If
            ' The same grouping is negated: Not(And) excludes only messages that contain every
            ' string, whereas Not(Or) excludes messages that contain any one of them.
            If Not IsNothing(dataExchange.saBodyNotContains) Then
                Dim bodyParameters As New Generic.List(Of ImapSearchParameter)
                For Each str As String In dataExchange.saBodyNotContains.saStrings
                    bodyParameters.Add(ImapSearchParameter.Body(str))
                Next
                Select Case dataExchange.saBodyNotContains.nConcatenationMode
                    Case ITaskProc.EConcatenationMode.eAnd
                        searchParameters.Add(ImapSearchParameter.Not(ImapSearchParameter.And(bodyParameters.ToArray())))
                    Case ITaskProc.EConcatenationMode.eOr
                        searchParameters.Add(ImapSearchParameter.Not(ImapSearchParameter.Or(bodyParameters.ToArray())))
                End Select
            End If

            Dim searchData As New CMessagesSearchData With {
                .parameters = searchParameters.ToArray()
            }
            res = Utils.RC.GetEMailFailed
            Dim msgCollection As ImapMessageCollection = CIMAP.GetListOfMessages(imapClient, searchData, dataExchange.sImapStartFolder)
            If Not IsNothing(msgCollection) Then
                ' Missing Date or ReceivedDate values become DateTime.MinValue; present values are
                ' converted to local time.
                For Each message In msgCollection
                    dataExchange.messagesList.Add(New ITaskProc.CMessageData With {
                        .sUniqueID = message.UniqueId,
                        .sSubject = message.Subject,
                        .bHasAttachment = message.HasAttachment,
                        .bIsRecent = message.IsRecent,
                        .bIsSeen = message.IsSeen,
                        .nLength = message.Length,
                        .msgDate = If(message.Date Is Nothing, DateTime.MinValue, message.Date.LocalTime),
                        .msgReceivedDate = If(message.ReceivedDate Is Nothing, DateTime.MinValue, message.ReceivedDate.LocalTime),
                        .sFrom = message.From.ToString()
                    })
                Next
            End If

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
            ' messagesList may already hold the entries added before the exception.
            Return res
        Finally
            If imapClient IsNot Nothing Then
                imapClient.Disconnect()
                imapClient.Dispose()
            End If
        End Try

        Return Utils.RC.Ok

    End Function

    ''' <summary>
    ''' Downloads each requested message ID and saves it as an Outlook .msg file in sOutFolder,
    ''' named after the cleaned subject. It records every saved file in saOutFilesList and reports
    ''' one progress step per ID.
    ''' </summary>
    Public Function GetMessages(ByRef dataExchange As ITaskProc.IMAP_Messages_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CIMAPHelper.GetMessages() entry")
        dataExchange.saOutFilesList.Clear()

        ' Fresh callback data is created for each call, with a single GetDocInfo grain, and the
        ' holder releases it when the Using block ends.
        m_cbData = New ITaskProc.CDataCallback
        m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.GetDocInfo, .duration = 1})
        Using New CDocumentCallbackHolder(m_Callback, m_cbData)

            ' The total step count is the number of IDs; if the callback declines, Cancel is
            ' returned before any connection is made.
            If Not StartGrainCallback(m_Callback, m_cbData, dataExchange.saMessageUniqueIDs.Count) Then
                Return Utils.RC.Cancel
            End If

            Dim imapClient As Rebex.Net.Imap = Nothing
            Try

                Dim iRes = Connect(dataExchange, imapClient)
                If iRes <> Utils.RC.Ok Then
                    Return iRes
                End If

                If Not CIMAP.SelectIMAPFolder(imapClient, dataExchange.sImapStartFolder) Then
                    imapClient.Disconnect()
                    Return Utils.RC.GetEMailFailed
                End If

                For Each msgID In dataExchange.saMessageUniqueIDs
                    ' Cancelling mid-loop returns Cancel, but files saved so far stay on disk and
                    ' stay listed in saOutFilesList.
                    If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                        Return Utils.RC.Cancel
                    End If
                    Try

                        Dim msg As Rebex.Mail.MailMessage = imapClient.GetMailMessage(msgID)
                        If IsNothing(msg) Then
                            ' A message the server does not return is skipped without any log
                            ' entry.
                            Continue For
                        End If

                        Dim msgSubj As String = CFileTools.ClearFileName(msg.Subject)
                        ' Carries the overwrite mode, the base name, the .msg extension and the
                        ' output folder into path generation.
                        Dim pgi = New CPathGeneratorInfo(dataExchange.nOverwriteExistingFile, msgSubj, ".msg", 0, dataExchange.sOutFolder, 0, "")

                        ' mw is updated for every message and cloned into each record, so each
                        ' record keeps the state from its own save.
                        dataExchange.mw.srcFilepath = msgSubj
                        Dim sMsgFilePath As String = Nothing
                        ' When no path can be generated, a record with zero length and MinValue
                        ' dates is added and the method returns Ok at once, so any remaining IDs
                        ' are not downloaded.
                        If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sMsgFilePath, CFileTools.m_nMaxPathLen) Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CMessageFileData(sMsgFilePath, 0, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue, Nothing))
                            Return Utils.RC.Ok
                        End If
                        msg.Save(sMsgFilePath, Rebex.Mail.MailFormat.OutlookMsg)

                        ' The record holds the path, the size on disk, the local save time, the mw
                        ' clone, the received date (or MinValue) and the message ID.
                        dataExchange.saOutFilesList.Add(New ITaskProc.CMessageFileData(sMsgFilePath, CFileTools.GetFileLength(sMsgFilePath), Now.ToLocalTime, dataExchange.mw.Clone(), 0,
                            If(msg.ReceivedDate Is Nothing, DateTime.MinValue, msg.ReceivedDate.LocalTime), msgID))

                        ' Clears the Seen flag after the download when the caller wants the
                        ' message left unread on the server.
                        If dataExchange.bKeepMessageUnread Then
                            imapClient.SetMessageFlags(msgID, ImapFlagAction.Remove, ImapMessageFlags.Seen)
                        End If
                    Catch ex As Exception
                        ' A failure on one message is logged and the loop moves on to the next ID.
                        CLogging.SpannedMsgToLog(m_sLogFilePath, "Unable to load message with ID =" & msgID & ". Exception: " & ex.Message)
                    End Try
                Next
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return Utils.RC.GetEMailFailed
            Finally
                If imapClient IsNot Nothing Then
                    imapClient.Disconnect()
                    imapClient.Dispose()
                End If
            End Try

        End Using

        Return Utils.RC.Ok

    End Function

    ''' <summary>
    ''' Applies each message's actions in their listed order. res becomes Ok after every message
    ''' that completes, and the first failure sets EMailActionFailed and stops the loop. With three
    ''' messages where the second fails, only the first is fully processed. An empty action list
    ''' leaves UndefinedError even after a good connect.
    ''' </summary>
    Public Function DoIMAPMessageActions(ByRef dataExchange As ITaskProc.IMAP_MessagesActions_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CIMAPHelper.DoIMAPMessageActions() entry")

        Dim res As Utils.RC = Utils.RC.UndefinedError
        Dim imapClient As Rebex.Net.Imap = Nothing
        Try

            res = Connect(dataExchange, imapClient)
            If res <> Utils.RC.Ok Then
                Return res
            End If

            If Not CIMAP.SelectIMAPFolder(imapClient, dataExchange.sImapStartFolder) Then
                imapClient.Disconnect()
                Return Utils.RC.GetEMailFailed
            End If

            For Each msgAct In dataExchange.msgsActions
                Try
                    For Each action In msgAct.acts
                        ' Key selects the action; for a move, Value holds the name of the target
                        ' server folder.
                        Select Case action.Key
                            Case ITaskProc.EMessageAction.eMarkAsRead
                                imapClient.SetMessageFlags(msgAct.sUniqueID, ImapFlagAction.Add, ImapMessageFlags.Seen)
                            Case ITaskProc.EMessageAction.eMarkAsUnread
                                imapClient.SetMessageFlags(msgAct.sUniqueID, ImapFlagAction.Remove, ImapMessageFlags.Seen)
                            Case ITaskProc.EMessageAction.eRemove
                                imapClient.DeleteMessage(msgAct.sUniqueID)
                            Case ITaskProc.EMessageAction.eMoveToServersFolder
                                ' A move is a copy followed by a delete: if the copy throws, the
                                ' delete is skipped and the message stays where it is.
                                imapClient.CopyMessage(msgAct.sUniqueID, action.Value)
                                imapClient.DeleteMessage(msgAct.sUniqueID)
                        End Select
                    Next
                Catch ex As Exception
                    CLogging.SpannedMsgToLog(m_sLogFilePath, "Unable to process message with ID = " & msgAct.sUniqueID & ". Exception: " & ex.Message)
                    res = Utils.RC.EMailActionFailed
                    Exit For
                End Try
                res = Utils.RC.Ok
            Next

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
            ' A connection, selection or purge-unrelated failure outside the per-message handler
            ' turns the whole result into GetEMailFailed.
            res = Utils.RC.GetEMailFailed
        Finally
            If imapClient IsNot Nothing Then
                ' Deletions made above, including the delete half of a move, take effect only when
                ' Purge expunges them. Purge runs whenever a folder is still selected, even after an
                ' error, so deletes done before a failure are still applied; a folder that could not
                ' be selected, or a client already disconnected, has nothing to purge.
                If imapClient.CurrentFolder IsNot Nothing Then imapClient.Purge()
                imapClient.Disconnect()
                imapClient.Dispose()
            End If
        End Try

        Return res

    End Function
    ''' <summary>
    ''' Reports Ok without writing anything into dataExchange or using the other arguments.
    ''' </summary>
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.Ok
    End Function

End Class
