' Routes POP3, FTP, SFTP, SMTP, HTTP-upload and PDF-signing requests to a helper object chosen by
' the request's helperID, and reports the outcome as a Utils.RC code. Each public entry point
' first logs its entry, then calls the ValidateSettings overload that matches its exchange type,
' and stops on any code other than Ok. After that, GetHelper picks the helper; when it returns
' Nothing, the result is FileFormatNotSupported. Results travel back in the exchange object, which
' is passed ByRef down to the helper. Every entry point except the POP3 mailbox-settings check
' calls ClearHelperFolder on its normal exit path. The print-info query differs: it counts pages
' itself inside a CSrcFileKeeper scope and restores the caller's file path on each return.
Imports FCUtils
Imports ITaskProc


Partial Public Class CDIHelper
  Implements IDisposable

#Region "POP3. CheckMailBoxSettings settings"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Checking POP3 mailbox settings
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function CheckPOP3MailBoxSettings(ByRef dataExchange As POP3_CheckMailBoxSettings_DataExchange,
                                    ByVal ls As CLoadingSettings) As Utils.RC
    ' Entry is logged before validation, so even a request with a null exchange object leaves a
    ' span message behind.
    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.CheckPOP3MailBoxSettings() entry")

    ' Overload resolution picks the POP3_CheckMailBoxSettings_DataExchange version, which rejects
    ' only Nothing, with InvalidDataExchangePtr.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' If GetHelper returns Nothing for this helperID, the null-conditional call yields no value
    ' and If falls back to FileFormatNotSupported, so an unknown helper becomes a return code, not
    ' an exception.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    CheckMailBoxSettings(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' This path returns without ClearHelperFolder, so whatever the helper leaves in the helper
    ' folder stays there until a later call clears it.
    Return nRet
  End Function
#End Region


#Region "POP3. Get Messages"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Getting POP3 messages
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function GetPOP3Messages(ByRef dataExchange As POP3_Messages_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetPOP3Messages() entry")

    ' Only a null exchange object is refused here; any message fields are left for the helper to
    ' judge.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The helper's results come back through dataExchange, which is passed ByRef from the caller
    ' through to the helper.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    GetMessages(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' The folder is cleared whatever code the helper returned, but not after a validation failure,
    ' because that returns above.
    ClearHelperFolder()
    Return nRet
  End Function
#End Region


#Region "POP3. Delete Messages"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Deleting POP3 messages
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function DeletePOP3Messages(ByRef dataExchange As POP3_MessagesDelete_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.DeletePOP3Messages() entry")

    ' A null delete request ends here with InvalidDataExchangePtr, before any helper is looked up.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The same helperID dispatch as the other entry points: no helper means
    ' FileFormatNotSupported.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    DeletePOP3Messages(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' Cleanup runs after the helper's result is captured in nRet, so clearing the folder cannot
    ' change the code returned.
    ClearHelperFolder()
    Return nRet
  End Function
#End Region


#Region "POP3. Validate settings"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As POP3_MessageInfoList_DataExchange) As Utils.RC

    ' This overload, like the other POP3 ones, accepts any non-null object without inspecting its
    ' fields.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As POP3_Messages_DataExchange) As Utils.RC

    ' The message-fetch request is accepted as soon as it exists; no field is checked.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As POP3_CheckMailBoxSettings_DataExchange) As Utils.RC

    ' Mailbox-settings requests are checked only for Nothing; the settings themselves are not
    ' inspected here.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As POP3_MessagesDelete_DataExchange) As Utils.RC

    ' Delete requests are accepted whenever the object exists, even if they name no messages.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region


#Region "Sign PDF File"

  ''' -----------------------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As PDFSign_DataExchange) As Utils.RC

    ' This is the only ValidateSettings overload that logs its own entry, so a signing request
    ' writes SignFile's span message and then this one.
    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings(PDFSign_DataExchange) entry")

    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    ' The file must exist before a helper is chosen. A missing file ends the request with
    ' FileNotFound, and the missing path is written to the error log.
    If (Not CFileTools.IsFileExists(dataExchange.sFile)) Then
      CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Unable to find file: '" & dataExchange.sFile & "'")
      Return Utils.RC.FileNotFound
    End If

    Return Utils.RC.Ok
  End Function


  ''' -----------------------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Sign File
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------------------
  Function SignFile(ByRef dataExchange As PDFSign_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.SignFile() entry")

    ' For signing, validation touches the file system, unlike the transport overloads that only
    ' test for Nothing.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The signing helper is chosen by helperID just like the transport helpers; no helper for that
    ' ID gives FileFormatNotSupported even though the file exists.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    SignFile(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' The folder is cleared only after a signing attempt; a FileNotFound from validation returns
    ' before reaching this line.
    ClearHelperFolder()
    Return nRet
  End Function
#End Region


#Region "Get info of the document to be printed"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Getting info of the document to be printed
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function GetDocToBePrintedInfo(ByRef dataExchange As GetToBePrintedInfo_DataExchange,
                                 ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetDocToBePrintedInfo() entry")

    ' Starts as UndefinedError, so a call whose nMode has neither GetPages nor GetColorPages set
    ' returns UndefinedError and fills no counts.
    Dim nRet As Utils.RC = Utils.RC.UndefinedError
    ' The caller's path is saved because dataExchange.sFile is handed to CSrcFileKeeper and read
    ' again for gi; each return below writes this value back, so the caller gets its own path
    ' whatever the field held in between.
    Dim sOrigFile As String = dataExchange.sFile

    ' The keeper receives the log path, GetHelperFolder() and m_gs.m_bUseCopyOfTheSourceFile, and
    ' the Using block disposes it on every exit, including the two early returns inside.
    Using New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, GetHelperFolder(), m_gs.m_bUseCopyOfTheSourceFile)

      ' The counting helpers take a GetInfo_DataExchange over the whole document; its counts are
      ' copied back after each step.
      Dim gi As New GetInfo_DataExchange With {.sFile = dataExchange.sFile, .sPageRange = "all"}

      ' nMode is a bit set tested with And, so one call can run both steps; for example, nMode =
      ' GetPages Or GetColorPages runs the total count first and then the colour count on the same
      ' gi.
      If (dataExchange.nMode And EGetInfoMode.GetPages) <> 0 Then
        nRet = ForecastTotalPagesQuantity(gi, ls)
        ' The count is copied before the result is checked, so a failed forecast still passes back
        ' whatever gi.nPages holds, alongside the error code.
        dataExchange.nPages = gi.nPages
        If nRet <> Utils.RC.Ok Then
          ' Failure returns restore the path but leave before ClearHelperFolder at the end.
          dataExchange.sFile = sOrigFile
          Return nRet
        End If
      End If

      If (dataExchange.nMode And EGetInfoMode.GetColorPages) <> 0 Then
        ' The same gi object is reused, so the colour step sees whatever the total-pages step left
        ' in it when both flags are set.
        nRet = ForecastColorPagesQuantity(gi, ls)
        ' nPages is read again from gi, so with both flags set the caller ends up with the value
        ' gi holds after this step, not the one from the total-pages step.
        dataExchange.nPages = gi.nPages
        ' The colour and gray counts are filled only in this branch; with GetPages alone they keep
        ' whatever values the caller passed in.
        dataExchange.nColorPages = gi.nColorPages
        dataExchange.nGrayPages = gi.nGrayPages
        ' As in the first step, the counts are copied out before the error check, so partial
        ' results reach the caller with the failure code.
        If nRet <> Utils.RC.Ok Then
          dataExchange.sFile = sOrigFile
          Return nRet
        End If
      End If
    End Using

    ' Reached only when no forecast failed or none ran; End Using has already disposed the keeper
    ' by this point.
    ClearHelperFolder()
    ' This restores the path on the normal exit, matching the two early returns above.
    dataExchange.sFile = sOrigFile
    ' Ok when every requested forecast succeeded, or UndefinedError when no mode flag was set.
    Return nRet
  End Function
#End Region


#Region "Getting DirectoryItemsList info"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Getting FTP DirectoryItemsList info
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function GetFTPItemsList(ByRef dataExchange As FTP_ItemsList_DataExchange,
                           ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFTPItemsList() entry")

    ' FTP list requests are refused only when the exchange object is Nothing.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The helper fills the list into dataExchange; an unknown helperID yields
    ' FileFormatNotSupported.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    GetFTPItemsList(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' Cleared after every helper call, whether or not the listing succeeded.
    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As FTP_ItemsList_DataExchange) As Utils.RC

    ' No field of the FTP list request is checked; an object with empty fields passes.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region

#Region "Getting DirectoryItems info"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Getting FTP DirectoryItems info
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function GetFTPItems(ByRef dataExchange As FTP_Items_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFTPItems() entry")

    ' A null FTP items request returns InvalidDataExchangePtr before any helper is looked up.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' Item details are retrieved by the helper and written back into the ByRef exchange object.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    GetFTPItems(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As FTP_Items_DataExchange) As Utils.RC

    ' Only existence is checked; the helper must cope with any field values.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region

#Region "Getting DirectoryItemsList info"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Getting SFTP DirectoryItemsList info
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function GetSFTPItemsList(ByRef dataExchange As SFTP_ItemsList_DataExchange,
                           ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetSFTPItemsList() entry")

    ' The SFTP list request gets its own ValidateSettings overload, chosen by the
    ' SFTP_ItemsList_DataExchange type.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The SFTP request is passed to the helper member named GetFTPItemsList; which overload runs
    ' depends on what the helper declares for SFTP_ItemsList_DataExchange.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    GetFTPItemsList(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As SFTP_ItemsList_DataExchange) As Utils.RC

    ' Like the FTP overloads, this accepts any non-null object.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region

#Region "Getting DirectoryItems info"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Getting SFTP DirectoryItems info
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function GetSFTPItems(ByRef dataExchange As SFTP_Items_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetSFTPItems() entry")

    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' As with the SFTP list, the SFTP items request is handed to the helper's GetFTPItems member,
    ' selected by the argument's type.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    GetFTPItems(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As SFTP_Items_DataExchange) As Utils.RC

    ' Only Nothing is rejected for SFTP item requests.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region


#Region "Uploading Items to FTP"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Upload Items to FTP
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function UploadFTPItems(ByRef dataExchange As FTP_UploadItems_DataExchange,
                          ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.UploadFTPItems() entry")

    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The helper performs the upload; results come back in dataExchange, and a missing helper
    ' gives FileFormatNotSupported.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    UploadFTPItems(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' The helper folder is cleared after the upload attempt, including when the helper reported a
    ' failure.
    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As FTP_UploadItems_DataExchange) As Utils.RC

    ' The upload list is not inspected here, so an FTP upload request with no items still passes
    ' validation.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region


#Region "Uploading Items to SFTP"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Upload Items to SFTP
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function UploadSFTPItems(ByRef dataExchange As SFTP_UploadItems_DataExchange,
                           ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.UploadSFTPItems() entry")

    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The SFTP upload goes to the helper's UploadSFTPItems member, unlike the SFTP listings, which
    ' use the FTP-named helper members.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    UploadSFTPItems(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As SFTP_UploadItems_DataExchange) As Utils.RC

    ' SFTP uploads are checked only for a null object, the same as the FTP upload overload.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region


#Region "SMTP. Send Messages"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Send SMTP messages
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function SendSMTPMessages(ByRef dataExchange As SMTP_SendMessages_DataExchange,
                            ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.SendSMTPMessages() entry")

    ' SendSMTPMessages and CheckSMTPConnection share this exchange type, so they go through the
    ' same validation overload.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' Sending is left entirely to the helper; this method adds only validation, helper lookup and
    ' folder cleanup.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    SendSMTPMessages(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ClearHelperFolder()
    Return nRet
  End Function
#End Region


#Region "SMTP. Check SMTP connection"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Check SMTP connection
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function CheckSMTPConnection(ByRef dataExchange As SMTP_SendMessages_DataExchange,
                               ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.CheckSMTPConnection() entry")

    ' The connection check uses the same SMTP_SendMessages_DataExchange as sending; only the
    ' helper member called differs.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' An unknown helperID yields FileFormatNotSupported here too, so a failed connection check and
    ' a missing helper are told apart only by the code returned.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    CheckSMTPConnection(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' The folder is cleared even though a connection check may never have written to it.
    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As SMTP_SendMessages_DataExchange) As Utils.RC

    ' This is the single SMTP overload, serving both the send and the connection-check entry
    ' points.
    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    Return Utils.RC.Ok
  End Function
#End Region


#Region "Uploading Items to HTTP"
  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Upload Items to HTTP
  ''' </summary>
  ''' -----------------------------------------------------------------------------------------------------------
  Function UploadHTTPItems(ByRef dataExchange As HTTP_Upload_DataExchange,
                           ByVal ls As CLoadingSettings) As Utils.RC

    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.UploadHTTPItems() entry")

    ' HTTP is the only transport whose validation looks inside the object, so bad input can stop
    ' here before a helper is chosen.
    Dim nRet As Utils.RC = ValidateSettings(dataExchange)
    If (nRet <> Utils.RC.Ok) Then Return nRet

    ' The upload is performed by the helper named in helperID; results return through the ByRef
    ' exchange object.
    nRet = If(GetHelper(dataExchange.helperID)?.
                    UploadHTTPItems(dataExchange, ls), Utils.RC.FileFormatNotSupported)

    ' Cleanup follows the helper call whatever code it returned; validation failures return
    ' earlier and skip it.
    ClearHelperFolder()
    Return nRet
  End Function


  ''' -----------------------------------------------------------------------------------------------------------
  ''' <summary>
  '''   Validate settings of data exchange object
  ''' </summary>
  ''' <param name="dataExchange">DataExchange object</param>
  ''' -----------------------------------------------------------------------------------------------------------
  Private Function ValidateSettings(ByVal dataExchange As HTTP_Upload_DataExchange) As Utils.RC

    If IsNothing(dataExchange) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    ' An empty or null sURL, or a null itemsList, returns the same InvalidDataExchangePtr as a
    ' null object. For example, sURL = "" with a filled itemsList is refused before any helper
    ' lookup.
    If String.IsNullOrEmpty(dataExchange.sURL) Or IsNothing(dataExchange.itemsList) Then
      Return Utils.RC.InvalidDataExchangePtr
    End If

    ' An itemsList that exists but holds no items is still accepted; only Nothing is refused.
    Return Utils.RC.Ok
  End Function
#End Region

End Class
