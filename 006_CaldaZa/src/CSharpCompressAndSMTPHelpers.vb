' Provides two helper connectors built on the task-processing callback base: one lists and
' extracts archive entries with SharpCompress, the other sends mail or tests an SMTP server with
' Rebex. For archives, each public entry point stores the loading settings and hands a per-entry
' worker to ProcessFile. ProcessFile opens the file, chooses a reader by extension and password,
' runs the worker over the entries, then disposes the reader and archive. The SMTP helper sets the
' Rebex license once per instance and reports progress and cancellation through the inherited
' callback data it creates at the start of each send.
Imports SharpCompress

''' <summary>
''' Helper connector support Archives
''' </summary>
Friend Class CSharpCompressHelper
  Inherits CHelperCallbackBase

  Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
  Private m_sLogFilePath As String = Nothing

  ''' <summary>
  ''' This operation and the convert, print, combine and sign operations below are not handled by
  ''' this connector; each one returns NotImplemented at once without touching its arguments.
  ''' </summary>
  Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.NotImplemented
  End Function

  Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.NotImplemented
  End Function

  Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.NotImplemented
  End Function

  Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.NotImplemented
  End Function

  Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.NotImplemented
  End Function

  Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.NotImplemented
  End Function

  ''' <summary>
  ''' Global settings are dereferenced directly, so a Nothing gs throws here, unlike the SMTP
  ''' helper's constructor.
  ''' </summary>
  Public Sub New(ByVal gs As ITaskProc.CGlobalSettings)
    Me.m_sLogFilePath = gs.m_sLogFilePath
    Me.m_Callback = gs.Callback
  End Sub

  Public Overrides Sub Dispose()

  End Sub

  ''' <summary>
  ''' On success, zReader is a forward-only entry reader ready for MoveToNextEntry; zArchive is set
  ''' only for 7z and must stay open until the reader is done, so the caller disposes both
  ''' afterwards.
  ''' </summary>
  Private Function OpenArcReader(fStrm As System.IO.FileStream, sPassword As String, ByRef zArchive As Object, ByRef zReader As Object) As Utils.RC
    Dim result As Utils.RC = Utils.RC.ArchiveFileError

    ' The extension comes from the stream's file name and is lowercased, so "A.ZIP" and "a.zip"
    ' take the same path.
    Dim sExt As String = CFileTools.GetFileExt(fStrm.Name).ToLower()
    zReader = Nothing
    zArchive = Nothing


    Dim opts As New Readers.ReaderOptions
    With opts
      .Password = sPassword
    End With

    ' For zip only, entry names are decoded with the fixed code page 866 instead of the encoding
    ' stored in the archive; other formats keep the library's default decoding.
    If ".zip" = sExt Then
      opts.ArchiveEncoding = New Common.ArchiveEncoding With {
          .Forced = System.Text.Encoding.GetEncoding(866)
          }
    End If

    Try
      ' 7z is opened through the archive API and read through its ExtractAllEntries reader; every
      ' other extension goes to ReaderFactory, which detects the format from the stream content
      ' itself.
      If sExt = ".7z" Then
        zArchive = Archives.ArchiveFactory.Open(fStrm, opts)
        zReader = zArchive.ExtractAllEntries()

        result = Utils.RC.Ok
      Else
        zReader = Readers.ReaderFactory.Open(fStrm, opts)

        result = Utils.RC.Ok
      End If
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper.OpenArcReader('" & fStrm.Name & "') throws an exception: '" & ex.Message & "'")
      result = Utils.RC.ArchiveFileError
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Fills saEmbeddedFilesList with the name and size of every non-directory entry, in archive
  ''' order; each entry gets its own clone of dataExchange.mw.
  ''' </summary>
  Private Function GetEmbeddedFilesListInternal(ByRef zReader As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
    Dim result As Utils.RC
    ' The list is cleared first, so repeated calls do not accumulate entries; if reading fails
    ' partway, the entries added before the failure stay in the list.
    dataExchange.saEmbeddedFilesList.Clear()


    Try
      ' Move to first entry in the archive. Next returns false when there are no more entries.
      While zReader.MoveToNextEntry
        If Not zReader.Entry.IsDirectory Then
          ' Access the entry
          dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(zReader.Entry.Key, zReader.Entry.Size, Nothing, dataExchange.mw.Clone(), 0, Nothing))
        End If
      End While

      result = Utils.RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper.GetEmbeddedFilesListInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return Utils.RC.ArchiveFileError
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Writes each file entry that passes the masks into sOutFolder and appends it to
  ''' saExtractedFilesList; that list is not cleared, so results add to whatever it already holds.
  ''' </summary>
  Private Function ExtractEmbeddedFilesInternal(ByRef zReader As Object, ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
    Try
      ' Move to first entry in the archive. Next returns false when there are no more entries.
      While zReader.MoveToNextEntry
        If Not zReader.Entry.IsDirectory Then
          ' Access the entry
          If CCommon.CheckFileByMasks(zReader.Entry.Key, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
            Dim sNewShortFileName As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, zReader.Entry.Key)

            Dim sNewFilePath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sNewShortFileName)
            ' A name that already exists gets a unique variant, bounded by the maximum path
            ' length, so earlier extractions are not overwritten.
            Dim sNewFullFileName As String = CFileTools.CreateUnicueFileName(sNewFilePath, False, CFileTools.m_nMaxPathLen)

            ' Entry keys can contain ".." or rooted paths; an entry that resolves outside the
            ' output folder is logged and skipped, and extraction continues with the next entry.
            If Not IsPathInsideFolder(dataExchange.sOutFolder, sNewFullFileName) Then
              CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper.ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') skips entry '" & zReader.Entry.Key & "' resolving outside the output folder")
              Continue While
            End If

            ' Save the entry
            Using objOutputStream As System.IO.FileStream = System.IO.File.Create(sNewFullFileName)
              zReader.WriteEntryTo(objOutputStream)
              dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sNewFullFileName, zReader.Entry.Size, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            End Using
          End If
        End If
      End While
    Catch ex As Exception
      Dim rcOut As Utils.RC = Utils.RC.ArchiveFileError
      ' Only an exact CryptographicException maps to IncorrectPassword; any other exception,
      ' including a subclass, gives ArchiveFileError, and files written before the failure remain
      ' on disk.
      If ex.GetType() = GetType(Common.CryptographicException) Then
        rcOut = Utils.RC.IncorrectPassword
      End If
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper.ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return rcOut
    End Try

    Return Utils.RC.Ok
  End Function

  ''' <summary>
  ''' Both paths are made absolute before comparing. With sFolder "C:\out" the base becomes
  ''' "C:\out\", so "C:\out\..\x.txt", which resolves to "C:\x.txt", fails. The added separator also
  ''' stops "C:\outside\a" from matching "C:\out". An empty folder means the current directory.
  ''' </summary>
  Private Shared Function IsPathInsideFolder(sFolder As String, sPath As String) As Boolean
    Dim sBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
    If Not sBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
      sBase &= System.IO.Path.DirectorySeparatorChar
    End If
    Dim sFull As String = System.IO.Path.GetFullPath(sPath)
    Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
  End Function

  ''' <summary>
  ''' Shared driver for listing and extraction: fpf receives the opened reader and the same
  ''' dataExchange. Any exception not handled inside is logged, and the last result value is
  ''' returned, ArchiveFileError if nothing was assigned yet.
  ''' </summary>
  Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
    Dim result As Utils.RC = Utils.RC.ArchiveFileError

    Try

      ' Progress data is rebuilt on each call with a single ExtractEmbeddedFiles grain of duration
      ' 1.
      Me.m_cbData = New ITaskProc.CDataCallback
      Me.m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ExtractEmbeddedFiles, .duration = 1})


      Using fStrm As System.IO.FileStream = System.IO.File.OpenRead(dataExchange.sFile)

        Dim zArchive As Object = Nothing
        Dim zReader As Object = Nothing

        ' With no passwords the archive is opened with an empty one. Otherwise passwords are tried
        ' in order, and the loop moves on only when the result is IncorrectPassword; since
        ' OpenArcReader returns only Ok or ArchiveFileError, the first password decides the
        ' result.
        If Not dataExchange.saPassword.Any Then
          result = OpenArcReader(fStrm, "", zArchive, zReader)
        Else
          For Each sPassword As String In dataExchange.saPassword
            result = OpenArcReader(fStrm, sPassword, zArchive, zReader)

            If Utils.RC.IncorrectPassword <> result Then
              Exit For
            End If
          Next
        End If

        If Utils.RC.Ok <> result Then
          Return result
        End If

        ' The archive and reader are released only after the worker has consumed every entry,
        ' because for 7z the reader depends on the open archive.
        result = fpf(zReader, dataExchange)

        If Not IsNothing(zArchive) Then
          zArchive.Dispose()
        End If

        zReader.Dispose()
      End Using
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CSharpCompressHelper.ProcessFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
    End Try

    Return result
  End Function

  ''' <summary>
  ''' The loading settings are kept in a field before processing; listing and extraction differ only
  ''' in the worker passed to ProcessFile.
  ''' </summary>
  Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    m_LoadingSettings = ls

    Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
  End Function

  Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    m_LoadingSettings = ls

    Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
  End Function

  Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
    ' Only the ExtractEmbeddedFiles procedure is advertised, with five archive source types; any
    ' other procedure ID returns NotImplemented and leaves srcFilesList untouched.
    Select Case dataExchange.procedureID
      Case ITaskProc.EProcID.ExtractEmbeddedFiles
        dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.SevenZip,
                                                                          ITaskProc.EFileType.Rar,
                                                                          ITaskProc.EFileType.Zip,
                                                                          ITaskProc.EFileType.Tar,
                                                                          ITaskProc.EFileType.GZip
                                                                          }

      Case Else
        Return Utils.RC.NotImplemented
    End Select

    Return Utils.RC.Ok
  End Function

End Class

''' <summary>
''' Helper connector support transfer SMTP messages
''' </summary>
Friend Class CSMTPHelper
  Inherits CHelperCallbackBase

  Private m_sLogFilePath As String = Nothing
  ''' <summary>
  ''' Tracks whether the Rebex license key has been applied by this instance, so SetLicense assigns
  ''' it at most once.
  ''' </summary>
  Private m_bInitialized As Boolean = False


  Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
    Return Utils.RC.Ok
  End Function

  Private Sub SetLicense()
    If Not Me.m_bInitialized Then
      Rebex.Licensing.Key = CRebexHelper.m_sLicenseKey
    End If

    Me.m_bInitialized = True
  End Sub

  Public Overrides Sub Dispose()

  End Sub

  ''' <summary>
  ''' Unlike the archive helper, a Nothing gs is accepted and leaves the log path and callback as
  ''' Nothing.
  ''' </summary>
  Public Sub New(gs As ITaskProc.CGlobalSettings)
    Me.m_sLogFilePath = If(gs Is Nothing, Nothing, gs.m_sLogFilePath)
    Me.m_Callback = If(gs Is Nothing, Nothing, gs.Callback)
  End Sub


  ''' <summary>
  ''' Sends every message in messagesList over one connection, in list order. Cancellation returns
  ''' Cancel; a failure returns ConnectFailed or SendEMailFailed, with the error text copied to
  ''' loginErrorDetails.
  ''' </summary>
  Public Function SendSMTPMessages(ByRef dataExchange As ITaskProc.SMTP_SendMessages_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CSMTPHelper.SendSMTPMessages() entry")

    ' A missing or empty list returns before the license is set or any connection is made.
    If IsNothing(dataExchange.messagesList) OrElse 0 = dataExchange.messagesList.Count Then
      Return Utils.RC.FileListIsEmpty
    End If

    SetLicense()

    Me.m_cbData = New ITaskProc.CDataCallback
    Me.m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.GetDocInfo, .duration = 1})

    ' The callback holder is scoped to the whole send, so it is released on every return path
    ' inside it.
    Using New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)


      ' The grain is started with the message count, and each message then advances it by one page
      ' before it is composed.
      If Not CHelperCallbackBase.StartGrainCallback(Me.m_Callback, Me.m_cbData, dataExchange.messagesList.Count) Then
        Return Utils.RC.Cancel
      End If

      Dim nMsgSent As Integer = 0
      Dim nServerPort As Integer = dataExchange.nServerPort
      ' Only a negative port falls back to 587; zero is passed to Connect unchanged.
      If nServerPort < 0 Then
        nServerPort = 587
      End If

      Try
        Using smtp = New Rebex.Net.Smtp()
          ' connect and login to server
          smtp.Connect(dataExchange.sServerName, nServerPort, dataExchange.ssl)
          ' Login uses a password and OAuth20 uses the access token; any other authentication
          ' value sends without logging in.
          Select Case dataExchange.authentication
            Case = ITaskProc.ESmtpAuthentication.Login
              smtp.Login(dataExchange.sUserName, dataExchange.sPassword)
            Case = ITaskProc.ESmtpAuthentication.OAuth20
              smtp.Login(dataExchange.sUserName, dataExchange.sAccessToken, Rebex.Net.SmtpAuthentication.OAuth20)
          End Select

          ' for each message
          For Each msg As ITaskProc.CMSGItemData In dataExchange.messagesList
            If Not CHelperCallbackBase.StartPageCallback(Me.m_Callback, Me.m_cbData, 1) Then
              Return Utils.RC.Cancel
            End If

            ' compose a message
            Dim nextMailMessage As New Rebex.Mail.MailMessage()
            nextMailMessage.Subject = msg.sSubject
            If Not IsNothing(dataExchange.from) Then
              nextMailMessage.From = New Rebex.Mime.Headers.MailAddressCollection From {New Rebex.Mime.Headers.MailAddress(dataExchange.from.sEmail, dataExchange.from.sPersonName)}
            End If
            If Not IsNothing(msg.targets) Then
              nextMailMessage.To = New Rebex.Mime.Headers.MailAddressCollection
              For Each targ As ITaskProc.CMailMSGAddress In msg.targets
                nextMailMessage.To.Add(New Rebex.Mime.Headers.MailAddress(targ.sEmail, targ.sPersonName))
              Next
            End If
            If Not IsNothing(msg.cc) Then
              nextMailMessage.CC = New Rebex.Mime.Headers.MailAddressCollection
              For Each targ As ITaskProc.CMailMSGAddress In msg.cc
                nextMailMessage.CC.Add(New Rebex.Mime.Headers.MailAddress(targ.sEmail, targ.sPersonName))
              Next
            End If
            If Not IsNothing(msg.bcc) Then
              nextMailMessage.Bcc = New Rebex.Mime.Headers.MailAddressCollection
              For Each targ As ITaskProc.CMailMSGAddress In msg.bcc
                nextMailMessage.Bcc.Add(New Rebex.Mime.Headers.MailAddress(targ.sEmail, targ.sPersonName))
              Next
            End If

            ' An inline text body takes precedence over a body file; when both are empty, the
            ' message goes out with no body.
            If Not String.IsNullOrEmpty(msg.sMessageTXTBody) Then
              nextMailMessage.BodyText = msg.sMessageTXTBody
            ElseIf Not String.IsNullOrEmpty(msg.sMessageFilePath) Then
              Dim sExt As String = CFileTools.GetFileExt(msg.sMessageFilePath)
              Select Case sExt?.ToLower()
                Case = ".txt"
                  ' For .txt files the TEXT.CodePage loading setting is the fallback code page for
                  ' encoding detection; an empty file leaves the body unset.
                  Dim nDefaultCodePage As Integer = CType(ls.GetValue("TEXT.CodePage"), Integer)
                  Dim enc As System.Text.Encoding = CTEXTHelper.GetPlainTextFileEncoding(msg.sMessageFilePath, nDefaultCodePage)
                  Dim sText As String = System.IO.File.ReadAllText(msg.sMessageFilePath, enc)
                  If 0 < sText.Length Then
                    nextMailMessage.BodyText = sText
                  End If
                Case = ".htm", = ".html"
                  ' When no HTML encoding is detected, ReadAllText falls back to its own default
                  ' detection.
                  Dim encHTML As System.Text.Encoding = CEOPdfHelper.GetHTMLFileEncoding(msg.sMessageFilePath)
                  Dim sHTML As String = Nothing
                  If IsNothing(encHTML) Then
                    sHTML = System.IO.File.ReadAllText(msg.sMessageFilePath)
                  Else
                    sHTML = System.IO.File.ReadAllText(msg.sMessageFilePath, encHTML)
                  End If
                  If 0 < sHTML.Length Then
                    nextMailMessage.BodyHtml = sHTML
                  End If
                ' A body file with any other extension stops the whole run; messages already sent
                ' in this call stay sent.
                Case Else
                  Return Utils.RC.FileFormatNotSupported
              End Select
            End If


            ' attachments
            If Not IsNothing(msg.saAttachments) Then
              For Each sPath As String In msg.saAttachments
                nextMailMessage.Attachments.Add(New Rebex.Mail.Attachment(sPath))
              Next
            End If

            ' The counter is bumped before Send, so a failure in the first Send already yields
            ' SendEMailFailed. ConnectFailed means the failure came earlier: during connect, login
            ' or composing the first message.
            nMsgSent += 1
            smtp.Send(nextMailMessage)
          Next


          smtp.Disconnect()
        End Using

      Catch ex As Exception
        dataExchange.loginErrorDetails = ex.Message
        CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
        If 0 = nMsgSent Then
          Return Utils.RC.ConnectFailed
        End If

        Return Utils.RC.SendEMailFailed
      End Try
    End Using

    Return Utils.RC.Ok
  End Function

  ''' <summary>
  ''' Connects, optionally logs in, and disconnects without sending, returning ConnectFailed with
  ''' loginErrorDetails filled on any exception.
  ''' </summary>
  Public Function CheckSMTPConnection(ByRef dataExchange As ITaskProc.SMTP_SendMessages_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CSMTPHelper.CheckSMTPConnection() entry")

    SetLicense()

    Dim nServerPort As Integer = dataExchange.nServerPort
    If nServerPort < 0 Then
      nServerPort = 587
    End If

    Try
      Using smtp = New Rebex.Net.Smtp()
        ' connect to server
        smtp.Connect(dataExchange.sServerName, nServerPort, dataExchange.ssl)
        ' Authentication values are checked in a different way than in SendSMTPMessages: OAuth20
        ' uses the token, None skips login, and every other value uses the password.
        If ITaskProc.ESmtpAuthentication.OAuth20 = dataExchange.authentication Then
          smtp.Login(dataExchange.sUserName, dataExchange.sAccessToken, Rebex.Net.SmtpAuthentication.OAuth20)
        ElseIf ITaskProc.ESmtpAuthentication.None <> dataExchange.authentication Then  ' login
          smtp.Login(dataExchange.sUserName, dataExchange.sPassword)
        End If
        smtp.Disconnect()
      End Using
    Catch ex As Exception
      dataExchange.loginErrorDetails = ex.Message
      CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
      Return Utils.RC.ConnectFailed
    End Try

    Return Utils.RC.Ok
  End Function

End Class
