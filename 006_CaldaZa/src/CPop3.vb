' Lists, downloads and deletes mail on a POP3 server through the Rebex client, and reports
' progress and cancellation through callback state inherited from CHelperCallbackBase.
' CPOP3.ConnectToPOP3 opens and logs in a session. CPOP3Helper.Connect builds the server
' description from an exchange object, sets the Rebex license and calls it. Each public operation
' builds a fresh CDataCallback with one grain, announces its item count, signals one step per item
' and disconnects when done. Failures are logged and their messages copied to the exchange
' object's errorDetails.
Imports Rebex.Net
Imports Utils
Imports ITaskProc

Public Class CPOP3
    ''' <summary>
    ''' Function connects to POP3 server
    ''' </summary>
    Public Shared Function ConnectToPOP3(srv As CPOP3Server, sLogFilePath As String, ByRef errorDetails As String) As Rebex.Net.Pop3
        errorDetails = Nothing
        Dim pop3Client As New Rebex.Net.Pop3
        Try
            Dim nPort As Integer = srv.port
            ' A negative port selects the Connect overload without a port number; zero or above is
            ' passed explicitly.
            If nPort < 0 Then
                pop3Client.Connect(srv.sHostName, CBool(srv.ssl))
            Else
                pop3Client.Connect(srv.sHostName, nPort, CBool(srv.ssl))
            End If
            ' Only PASSWORD and GOOGLE_OAUTH log in; any other value returns a client that is
            ' connected but not logged in.
            Select Case srv.authentication
                Case CInt(MailAuthenticationEnum.PASSWORD)
                    pop3Client.Login(srv.sUserName, srv.sPassword)
                Case CInt(MailAuthenticationEnum.GOOGLE_OAUTH)
                    pop3Client.Login(srv.sUserName, srv.m_sAccessToken, Pop3Authentication.OAuth20)
            End Select
            Return pop3Client
        Catch ex As Exception
            CLogging.ErrorMsgToLog(sLogFilePath, "CPOP3::ConnectToPOP3() faited! Exception message: " & ex.Message)
            errorDetails = ex.Message
            ' Disconnect can fail on a broken connection, so its exception is ignored and Dispose
            ' still runs.
            Try
                pop3Client.Disconnect()
            Catch exp As System.Exception
            End Try
            pop3Client.Dispose()
        End Try
        Return Nothing
    End Function

End Class

Friend Class CPOP3Helper
    Inherits CHelperCallbackBase

    Dim m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' A Nothing settings object leaves both the log path and the callback as Nothing.
    ''' </summary>
    Public Sub New(gs As CGlobalSettings)
        m_sLogFilePath = If(gs Is Nothing, Nothing, gs.m_sLogFilePath)
        m_Callback = If(gs Is Nothing, Nothing, gs.Callback)
    End Sub

    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' The flag limits the license key assignment to the first Connect of this instance.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            Rebex.Licensing.Key = CStr(CRebexHelper.m_sLicenseKey)
        End If
        m_bInitialized = True
    End Sub

    Public Overrides Sub Dispose()
    End Sub

    ''' <summary>
    ''' Returns BadData when no session could be opened; ConnectToPOP3 writes any error text
    ''' straight into dataExchange.errorDetails. On Ok the caller owns pop3Client and must
    ''' disconnect it.
    ''' </summary>
    Public Function Connect(dataExchange As POP3_DataExchange, ByRef pop3Client As Rebex.Net.Pop3) As RC
        SetLicense()

        Dim pop3Server As New CPOP3Server With {
            .sHostName = dataExchange.sHostName,
            .sUserName = dataExchange.sUserName,
            .sPassword = dataExchange.sPassword,
            .ssl = dataExchange.ssl,
            .authentication = CInt(dataExchange.authentication),
            .m_sAccessToken = dataExchange.sAccessToken,
            .port = dataExchange.nServerPort
        }
        pop3Client = CPOP3.ConnectToPOP3(pop3Server, m_sLogFilePath, dataExchange.errorDetails)
        If IsNothing(pop3Client) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "Unable to create POP3 client")
            Return RC.BadData
        End If

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Fills messageInfoList with summaries of the mailbox messages that pass the optional date,
    ''' subject and sender filters. Returns Cancel if the callback stops the run, GetEMailFailed on
    ''' an exception and Ok otherwise.
    ''' </summary>
    Public Function GetMessageInfoList(ByRef dataExchange As POP3_MessageInfoList_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPOP3Helper.GetMessageInfoList() entry")
        dataExchange.messageInfoList.Clear()

        ' One grain of duration 1; its item count is supplied once the server's message count is
        ' known.
        m_cbData = New CDataCallback()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetFilesList, .duration = 1})

        Dim pop3Client As Rebex.Net.Pop3 = Nothing
        Try
            Dim result = Connect(dataExchange, pop3Client)
            If result <> RC.Ok Then
                Return result
            End If

            ' An empty mailbox returns Ok before any progress is announced; the Finally below
            ' still disconnects.
            Dim n As Integer = pop3Client.GetMessageCount()
            If n = 0 Then
                Return RC.Ok
            End If
            Using cb As New CDocumentCallbackHolder(m_Callback, m_cbData)

                If Not StartGrainCallback(m_Callback, m_cbData, n) Then
                    Return RC.Cancel
                End If

                ' POP3 sequence numbers start at 1, so the loop runs from 1 through n.
                For nMsg = 1 To n
                    If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                        Return RC.Cancel
                    End If

                    Dim info As Pop3MessageInfo = pop3Client.GetMessageInfo(nMsg)
                    ' A missing date becomes DateTime's default, the minimum value, which falls
                    ' below any arrivedSince bound.
                    Dim msgDate As DateTime = If(IsNothing(info.[Date]), Nothing, info.[Date].LocalTime)
                    Dim f = dataExchange.filters
                    If Not f Is Nothing Then
                        ' The date range applies only when both bounds are set; a single bound
                        ' drops nothing. Example: with bounds of day 3 and day 7, a day-5 message
                        ' is kept and a day-8 message is skipped, and both ends are inclusive.
                        If f.arrivedSince.HasValue AndAlso f.arrivedBefore.HasValue AndAlso
                           (msgDate < f.arrivedSince OrElse
                            msgDate > f.arrivedBefore) Then
                            Continue For
                        End If
                        If Not f.subject.IsNullOrEmpty AndAlso Not CCommon.IContains(info.Subject, f.subject) Then
                            Continue For
                        End If
                        ' Messages with no From addresses pass this filter. Otherwise a match in
                        ' the display name or the address of any sender keeps the message.
                        If Not f.from.IsNullOrEmpty AndAlso Not info.From Is Nothing AndAlso info.From.Count > 0 Then
                            Dim bFound As Boolean = False
                            For Each addr As Rebex.Mime.Headers.MailAddress In info.From
                                If CCommon.IContains(addr.DisplayName, f.from) OrElse
                                   CCommon.IContains(addr.Address, f.from) Then
                                    bFound = True
                                    Exit For
                                End If
                            Next
                            If bFound = False Then
                                Continue For
                            End If
                        End If
                    End If

                    ' sFrom is the whole From list as text, and the received date follows the same
                    ' default-value rule as msgDate.
                    dataExchange.messageInfoList.Add(New CMessageData With {
                        .sUniqueID = info.UniqueId,
                        .sSubject = info.Subject,
                        .nLength = info.Length,
                        .msgDate = msgDate,
                        .msgReceivedDate = If(IsNothing(info.ReceivedDate), Nothing, info.ReceivedDate.LocalTime),
                        .sFrom = If(IsNothing(info.From), Nothing, info.From.ToString())
                    })
                Next
            End Using
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
            dataExchange.errorDetails = ex.Message
            Return RC.GetEMailFailed
        Finally
            ' Finally also runs on the Return statements inside the Try, so every path that opened
            ' a session disconnects it.
            If Not pop3Client Is Nothing Then
                pop3Client.Disconnect()
            End If
        End Try

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Connects, stores the mailbox's message count and disconnects. The count stays 0 when
    ''' connecting fails, and the error from Connect is returned unchanged.
    ''' </summary>
    Public Function CheckMailBoxSettings(ByRef dataExchange As POP3_CheckMailBoxSettings_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPOP3Helper.CheckMailBoxSettings() entry")
        dataExchange.totalMessageCount = 0

        Dim pop3Client As Rebex.Net.Pop3 = Nothing
        Try
            Dim result = Connect(dataExchange, pop3Client)
            If result <> RC.Ok Then
                Return result
            End If

            dataExchange.totalMessageCount = pop3Client.GetMessageCount()
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
            dataExchange.errorDetails = ex.Message
            Return RC.GetEMailFailed
        Finally
            If Not pop3Client Is Nothing Then
                pop3Client.Disconnect()
            End If
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Downloads each message named by a unique ID and applies the optional attachment and word
    ''' filters. Messages that pass are saved as files named after their cleaned subject in
    ''' sOutFolder.
    ''' </summary>
    Public Function GetMessages(ByRef dataExchange As POP3_Messages_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPOP3Helper.GetMessages() entry")
        dataExchange.saOutFilesList.Clear()

        m_cbData = New CDataCallback()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetDocInfo, .duration = 1})

        Using cb As New CDocumentCallbackHolder(m_Callback, m_cbData)

            ' The item count comes from the ID list, so progress is announced before connecting,
            ' unlike GetMessageInfoList.
            If Not StartGrainCallback(m_Callback, m_cbData, dataExchange.saMessageUniqueIDs.Count) Then
                Return RC.Cancel
            End If

            Dim pop3Client As Rebex.Net.Pop3 = Nothing
            Try
                Dim result = Connect(dataExchange, pop3Client)
                If result <> RC.Ok Then
                    Return result
                End If

                For Each uniq As String In dataExchange.saMessageUniqueIDs
                    If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                        Return RC.Cancel
                    End If

                    ' An exception for one ID is caught by the inner Catch and logged, and the
                    ' loop continues with the next ID.
                    Try
                        Dim nSequence As Integer? = pop3Client.GetMessageSequenceNumber(uniq)
                        Dim msgData As Rebex.Mail.MailMessage = pop3Client.GetMailMessage(CInt(nSequence))
                        If IsNothing(msgData) Then
                            Continue For
                        End If

                        Dim f = dataExchange.filters
                        If Not f Is Nothing Then
                            ' hasAttachment keeps only messages with at least one attachment.
                            If f.hasAttachment AndAlso
                            (IsNothing(msgData.Attachments) OrElse
                             msgData.Attachments.Count = 0) Then
                                Continue For
                            End If
                            ' A word list that holds exactly one empty string counts as no filter.
                            ' Otherwise the body text must contain at least one listed word: with
                            ' "invoice" and "receipt", a body mentioning "receipt" is kept.
                            If Not f.hasTheWords Is Nothing AndAlso
                            Not (f.hasTheWords.Count = 1 AndAlso f.hasTheWords.Item(0) = "") Then
                                Dim bFound = False
                                For Each w As String In f.hasTheWords
                                    If CCommon.IContains(msgData.BodyText, w) Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next
                                If bFound = False Then
                                    Continue For
                                End If
                            End If
                            ' Same empty-list rule as above; here a body containing any one of the
                            ' listed words drops the message.
                            If Not f.doesntHaveWords Is Nothing AndAlso
                            Not (f.doesntHaveWords.Count = 1 AndAlso f.doesntHaveWords.Item(0) = "") Then
                                Dim bFound = False
                                For Each w As String In f.doesntHaveWords
                                    If CCommon.IContains(msgData.BodyText, w) Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next
                                If bFound = True Then
                                    Continue For
                                End If
                            End If
                        End If
                        ' The cleaned subject is used both as the file name stem and as the source
                        ' path passed to path generation.
                        Dim sNewSubject As String = CFileTools.ClearFileName(msgData.Subject)
                        Dim pgiEmail As New CPathGeneratorInfo(dataExchange.nOverwriteExistingFile, sNewSubject,
                                                               ".msg", 0, dataExchange.sOutFolder, 0, "")
                        dataExchange.mw.srcFilepath = sNewSubject
                        Dim sEmailFilePath As String = Nothing
                        ' When no path is produced, a zero-length entry is recorded and the method
                        ' returns Ok at once, leaving the remaining IDs unprocessed.
                        If Not CCommon.GenerateFilePath(pgiEmail, m_sLogFilePath, dataExchange.mw, sEmailFilePath) Then
                            dataExchange.saOutFilesList.Add(New CMessageFileData(sEmailFilePath, 0, Nothing,
                                                                                 dataExchange.mw.Clone, 0, Nothing, Nothing))
                            Return RC.Ok
                        End If
                        ' Written in MIME format under the .msg extension. The recorded entry
                        ' carries the file length, the current local time, the received date and
                        ' the unique ID.
                        msgData.Save(sEmailFilePath, Rebex.Mail.MailFormat.Mime)
                        dataExchange.saOutFilesList.Add(New CMessageFileData(sEmailFilePath,
                                                                             CFileTools.GetFileLength(sEmailFilePath),
                                                                             Now.ToLocalTime, dataExchange.mw.Clone, 0,
                                                                             If(IsNothing(msgData.ReceivedDate), Nothing, msgData.ReceivedDate.LocalTime), uniq))
                    Catch ex As Exception
                        CLogging.SpannedMsgToLog(m_sLogFilePath, "Unable to load message with SequenceNumber =" & uniq & ". Exception: " & ex.Message)
                    End Try
                Next
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                dataExchange.errorDetails = ex.Message
                Return Utils.RC.GetEMailFailed
            Finally
                If Not pop3Client Is Nothing Then
                    pop3Client.Disconnect()
                End If
            End Try
        End Using

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Marks each listed message for deletion, and result keeps the outcome of the last ID
    ''' attempted. If ID A fails and then B succeeds, Ok is returned; in the reverse order,
    ''' EMailActionFailed. An empty list with a good connection returns Ok.
    ''' </summary>
    Public Function DeletePOP3Messages(ByRef dataExchange As POP3_MessagesDelete_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPOP3Helper.DeletePOP3Messages() entry")

        m_cbData = New CDataCallback()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetDocInfo, .duration = 1})

        Dim result As RC = RC.Cancel

        Using cb As New CDocumentCallbackHolder(m_Callback, m_cbData)
            If Not StartGrainCallback(m_Callback, m_cbData, dataExchange.saMessageUniqueIDs.Count) Then
                Return RC.Cancel
            End If

            Try
                Dim pop3Client As Rebex.Net.Pop3 = Nothing
                result = Connect(dataExchange, pop3Client)
                If result <> RC.Ok Then
                    Return result
                End If

                For Each uniq As String In dataExchange.saMessageUniqueIDs
                    If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                        pop3Client.Disconnect()
                        Return RC.Cancel
                    End If
                    Try
                        Dim nSequence As Integer? = pop3Client.GetMessageSequenceNumber(uniq)
                        Dim msgData As Rebex.Mail.MailMessage = pop3Client.GetMailMessage(CInt(nSequence))
                        ' A message that comes back as Nothing is skipped without changing result.
                        If IsNothing(msgData) Then
                            Continue For
                        End If
                        ' POP3 servers only mark messages here; the deletions take effect when the
                        ' session is closed by the Disconnect after the loop or on a cancel.
                        pop3Client.Delete(CInt(nSequence))
                        result = RC.Ok
                    Catch ex As Exception
                        CLogging.SpannedMsgToLog(m_sLogFilePath, "Unable to delete message with SequenceNumber =" & uniq & ". Exception: " & ex.Message)
                        result = RC.EMailActionFailed
                    End Try
                Next
                pop3Client.Disconnect()
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                dataExchange.errorDetails = ex.Message
                result = RC.GetEMailFailed
            End Try
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Reports success without filling any helper information.
    ''' </summary>
    Public Overrides Function FillHelperInfo(appInfo As AppsInfo, dataExchange As CHelperInfo, ls As CLoadingSettings) As RC
        Return RC.Ok
    End Function

End Class
