' Checks each request object and then hands it to a per-format helper, for OCR, printing,
' combining and collaging files, listing files, batch printing, and IMAP and POP3 mail tasks.
' Every public entry point follows the same sequence: log the entry, call the ValidateSettings
' overload for its request type, and return that code at once unless it is Ok. Otherwise it calls
' GetHelper with the request's helperID and runs the matching helper method. OCR and single-file
' printing also wrap the helper call in a CSrcFileKeeper and afterwards put the caller's original
' path back into sFile. Every operation except the POP3 one clears the helper folder after the
' helper returns.
Imports System.Security
Imports System.Collections.Generic

Imports GalleNor
Imports CaldaZa.FileUtils
Imports ITaskProc

Partial Public Class CDIHelper
    Implements IDisposable

#Region "internal data"
#End Region

#Region "OCR"
    ''' <summary>
    ''' Runs three checks in order: the request is not Nothing, the source file exists, and the
    ''' output folder exists or can be created. The null check comes first so that reading sFile or
    ''' SaveSettings below cannot throw.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As OCR_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings(OCR_DataExchange) entry")

        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        If Not CFileTools.IsFileExists(dataExchange.sFile) Then
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Unable to find file: '" & dataExchange.sFile & "'")
            Return Utils.RC.FileNotFound
        End If

        ' When the output folder is absent, it is created here so the helper can write results
        ' into it. An exception from CreateFolder is logged and turned into
        ' CantCreateOutputFolder, so it never reaches the caller.
        If Not CFileTools.IsFileExists(dataExchange.SaveSettings.sOutFolder) Then
            Try
                CFileTools.CreateFolder(dataExchange.SaveSettings.sOutFolder)
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings() throws an exception: '" & ex.Message & "'")
                Return Utils.RC.CantCreateOutputFolder
            End Try
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' dataExchange is passed ByRef and the helper receives that same reference. Any results the
    ''' helper writes into it are therefore visible to the caller, apart from sFile, which is
    ''' restored below.
    ''' </summary>
    Public Function OCRFile(ByRef dataExchange As OCR_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.OCRFile() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        Dim sSrcFile As String = dataExchange.sFile
        ' The keeper gets the source path, the log path, the helper folder and the use-copy flag.
        ' It is disposed at End Using, after ClearHelperFolder has run, so that cleanup happens
        ' while the keeper is still alive.
        Using oSrcFileKeeper As New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, GetHelperFolder(), m_gs?.m_bUseCopyOfTheSourceFile)
            ' If GetHelper returns Nothing, the ?. call yields Nothing and the two-argument If
            ' replaces it with FileFormatNotSupported. A helper's own return code passes through
            ' unchanged.
            rc = If(GetHelper(dataExchange.helperID)?.OCRFile(dataExchange, ls), Utils.RC.FileFormatNotSupported)
            ClearHelperFolder()
        End Using

        ' Whatever sFile holds once the helper and keeper are done, the caller gets back the path
        ' it passed in.
        dataExchange.sFile = sSrcFile
        Return rc
    End Function
#End Region

#Region "Print"
    ''' <summary>
    ''' Accepts either an existing local file or a string that CCommon.IsURL recognises and that can
    ''' be parsed by the Uri constructor. Anything else is logged and ends as FileNotFound.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings(Print_DataExchange) entry")

        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If
        ' PrintSettings is required because PrintFile reads sPrinterName from it when starting a
        ' new session.
        If IsNothing(dataExchange.PrintSettings) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If
        If CFileTools.IsFileExists(dataExchange.sFile) Then
            Return Utils.RC.Ok
        End If

        ' Uri throws UriFormatException on a malformed string, and that exception is caught here.
        ' For example, a string that IsURL accepts but Uri cannot parse falls through to
        ' FileNotFound, just like a missing local path.
        Try
            If CCommon.IsURL(dataExchange.sFile) Then
                Dim u As New Uri(dataExchange.sFile)
                CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "URL detected")
                Return Utils.RC.Ok
            End If
        Catch ex As Exception
        End Try

        CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Unable to find file: '" & dataExchange.sFile & "'")
        Return Utils.RC.FileNotFound
    End Function

    Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.PrintFile() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        Dim sSrcFile As String = dataExchange.sFile
        Using oSrcFileKeeper As New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, GetHelperFolder(), m_gs?.m_bUseCopyOfTheSourceFile)
            CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "dataExchange.bStartNewPrintSession = " & dataExchange.bStartNewPrintSession.ToString())
            ' When a new session is requested, the session already held for the named printer is
            ' released before printing. If GetPrintersAbilities returns Nothing, this release step
            ' is skipped and printing still goes ahead.
            If dataExchange.bStartNewPrintSession Then
                GetPrintersAbilities()?.ReleaseSession(dataExchange.PrintSettings.sPrinterName)
            End If

            rc = If(GetHelper(dataExchange.helperID)?.PrintFile(dataExchange, ls), Utils.RC.FileFormatNotSupported)
            ClearHelperFolder()
        End Using

        dataExchange.sFile = sSrcFile
        Return rc
    End Function
#End Region

#Region "Combine files"
    ''' <summary>
    ''' The file list must be non-null and contain at least one entry. An empty list returns
    ''' FileListIsEmpty and never reaches a helper. The entries themselves are not checked here.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As Combine_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If
        If IsNothing(dataExchange.saFilesList) OrElse Not dataExchange.saFilesList.Any() Then
            Return Utils.RC.FileListIsEmpty
        End If

        Return Utils.RC.Ok
    End Function

    Public Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.CombineFilesList() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        ' Unlike OCR and single-file printing, combining uses no CSrcFileKeeper and does not
        ' restore sFile. The helper works directly on the request as given.
        rc = If(GetHelper(dataExchange.helperID)?.CombineFilesList(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Collage files"
    ''' <summary>
    ''' Uses the same rules as combining: a request that is not Nothing and a non-empty saFilesList.
    ''' The existence of each listed file is left to the helper.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As Collage_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If
        If IsNothing(dataExchange.saFilesList) OrElse Not dataExchange.saFilesList.Any() Then
            Return Utils.RC.FileListIsEmpty
        End If

        Return Utils.RC.Ok
    End Function

    Public Function CollageFilesList(ByRef dataExchange As Collage_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.CollageFilesList() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.CollageFilesList(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Get files list"
    ''' <summary>
    ''' Only the request and the existence of sFile are checked. A missing file is logged with its
    ''' path before FileNotFound is returned.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As GetList_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings(GetList_DataExchange) entry")

        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        If Not CFileTools.IsFileExists(dataExchange.sFile) Then
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Unable to find file: '" & dataExchange.sFile & "'")
            Return Utils.RC.FileNotFound
        End If

        Return Utils.RC.Ok
    End Function

    Public Function GetFilesList(ByRef dataExchange As GetList_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFilesList() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.GetFilesList(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Print files"
    ''' <summary>
    ''' The request, CommonPrintSettings and itemsList must each be non-null, and any one missing
    ''' returns InvalidDataExchangePtr. An itemsList with zero entries still passes and is handed to
    ''' the helper.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As PrintList_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If
        If IsNothing(dataExchange.CommonPrintSettings) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If
        If IsNothing(dataExchange.itemsList) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        Return Utils.RC.Ok
    End Function

    Public Function PrintFiles(ByRef dataExchange As PrintList_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.PrintFiles() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        ' Releases the printer session by the shared printer name from CommonPrintSettings, not by
        ' any per-item setting. A Nothing from GetPrintersAbilities skips the release.
        If dataExchange.bStartNewPrintSession Then
            GetPrintersAbilities()?.ReleaseSession(dataExchange.CommonPrintSettings.sPrinterName)
        End If

        rc = If(GetHelper(dataExchange.helperID)?.PrintFiles(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Get IMAP Folders list"
    ''' <summary>
    ''' Only a request of Nothing is rejected here. Connection details go to the helper unchecked.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As IMAP_FoldersList_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Validates the request and then dispatches to the helper's CheckConnection. A missing helper
    ''' gives FileFormatNotSupported, as in every other operation here.
    ''' </summary>
    Public Function CheckIMAPConnection(ByRef dataExchange As IMAP_CheckConnection_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.CheckIMAPConnection() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.CheckConnection(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function

    Public Function GetIMAPFoldersList(ByRef dataExchange As IMAP_FoldersList_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetIMAPFoldersList() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.GetFoldersList(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Get IMAP messages list"
    Private Function ValidateSettings(ByVal dataExchange As IMAP_MessagesList_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Follows the same validate, dispatch and clear sequence as the folder listing, calling the
    ''' helper's GetMessagesList.
    ''' </summary>
    Public Function GetIMAPMessagesList(ByRef dataExchange As IMAP_MessagesList_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetIMAPMessagesList() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.GetMessagesList(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Get IMAP messages"
    Private Function ValidateSettings(ByVal dataExchange As IMAP_Messages_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Follows the same validate, dispatch and clear sequence, calling the helper's GetMessages
    ''' with the request and loading settings.
    ''' </summary>
    Public Function GetIMAPMessages(ByRef dataExchange As IMAP_Messages_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetIMAPMessages() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.GetMessages(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "IMAP Message action"
    Private Function ValidateSettings(ByVal dataExchange As IMAP_MessagesActions_DataExchange) As Utils.RC
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidDataExchangePtr
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Follows the same validate, dispatch and clear sequence, forwarding the request to the helper
    ''' method of the same name.
    ''' </summary>
    Public Function DoIMAPMessageActions(ByRef dataExchange As IMAP_MessagesActions_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.DoIMAPMessageActions() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.DoIMAPMessageActions(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        ClearHelperFolder()
        Return rc
    End Function
#End Region

#Region "Get POP3 message info list"
    ''' <summary>
    ''' Validates and dispatches like the IMAP operations. Unlike every other operation in this
    ''' class, it does not call ClearHelperFolder after the helper returns.
    ''' </summary>
    Public Function GetPOP3MessageInfoList(ByRef dataExchange As POP3_MessageInfoList_DataExchange,
                                           ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetPOP3MessageInfoList() entry")
        Dim rc As Utils.RC = ValidateSettings(dataExchange)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        rc = If(GetHelper(dataExchange.helperID)?.GetMessageInfoList(dataExchange, ls), Utils.RC.FileFormatNotSupported)
        Return rc
    End Function
#End Region

End Class
