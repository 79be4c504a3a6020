' Wraps external applications for printing and converting documents behind helper classes.
' CDesignReviewHelper prints by launching a configured executable with a built command line, then
' copies that program's log into the main log. CCorelDrawHelper drives CorelDRAW through
' late-bound COM: one server is kept in m_COMSrv across calls, and each call opens the document,
' runs an operation-specific function on it and closes it in a Finally. CSrcFileKeeper may point a
' caller's source path at a temporary copy, which it deletes on Dispose, so it must outlive all
' processing of that file. The two application helpers' FillHelperInfo methods report their
' supported procedures, file types and required external applications.
Option Explicit On

Imports Utils
Imports ITaskProc

''' <summary>
''' Exposes My.Computer through a shared method so it can be reached as _My.Computer().
''' </summary>
Public Class _My
    Public Shared Function Computer() As Microsoft.VisualBasic.Devices.Computer
        Return My.Computer
    End Function
End Class

#Region "Классы"
#Region "CDesignReviewHelper"
''' <summary>
''' Prints DWF/DWFx files by running an external helper executable whose path comes from the loading
''' settings. Dispose is empty because the class keeps no handles between calls.
''' </summary>
Public Class CDesignReviewHelper
    Implements IDisposable

    Private m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' Integer Nothing is 0 here, and the constructor overwrites it with the global timeout.
    ''' </summary>
    Private m_nTimeoutInMilliseconds As Integer = Nothing
    Private m_sHelperFolder As String = Nothing

#Region "Constructor, destructor"
    ''' <summary>
    ''' The helper folder is where the child process writes its old-style log before PrintFile
    ''' copies it into m_sLogFilePath.
    ''' </summary>
    Public Sub New(ByVal gs As CGlobalSettings, sHelperFolder As String)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds

        m_sLogFilePath = gs.m_sLogFilePath

        m_sHelperFolder = sHelperFolder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub
#End Region

    ''' <summary>
    ''' The checks run in this order, and the first failure returns: the helper path is configured
    ''' and exists (ApplicationIsNotInstalled), copies are at least 1 and the printer name is set
    ''' (InvalidParameter), and the page range is non-empty (InvalidPageRange). Only then is the
    ''' executable started.
    ''' </summary>
    Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CDesignReviewHelper.PrintFile() entry")

        Dim sDRHelperPath As String = CStr(ls.GetValue("CAD.DRHelperPath"))

        If String.IsNullOrEmpty(sDRHelperPath) Then
            Return RC.ApplicationIsNotInstalled
        End If

        If CFileTools.IsFileExists(sDRHelperPath) = False Then
            Return RC.ApplicationIsNotInstalled
        End If

        CLogging.SpannedMsgToLog(m_sLogFilePath, "sDRHelperPath = '" & sDRHelperPath & "'")

        If dataExchange.PrintSettings.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
            Return RC.InvalidParameter
        End If

        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
            Return RC.InvalidParameter
        End If

        If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
            Return RC.InvalidPageRange
        End If

        Const sPrintKeyName As String = "print"

        Dim sOldStyleOutLogPath As String = CLogging.GetOldStyleLogPath(m_sHelperFolder)

        ' The arguments are joined with COMMAND_LINE_SEPARATOR, and the file, printer and log path
        ' are wrapped in double quotes (Chr(34)) so embedded spaces survive. For 2 copies the line
        ' is: print, "file", "printer", 2, "log path".
        Dim sCmdLineOptions As String = sPrintKeyName & COMMAND_LINE_SEPARATOR & Chr(34) & dataExchange.sFile & Chr(34) & COMMAND_LINE_SEPARATOR _
        & Chr(34) & dataExchange.PrintSettings.sPrinterName & Chr(34) & COMMAND_LINE_SEPARATOR _
        & dataExchange.PrintSettings.nCopies.ToString & COMMAND_LINE_SEPARATOR _
        & Chr(34) & sOldStyleOutLogPath & Chr(34)

        ' An exit code of 0 is the only value treated as success.
        Dim retVal As Int32 = CCommon.CallExecutable(sDRHelperPath, sCmdLineOptions, True, m_nTimeoutInMilliseconds)

        ' The third argument is True exactly when the executable returned a nonzero code.
        CLogging.CopyOldLog2New(sOldStyleOutLogPath, m_sLogFilePath, retVal <> 0)

        If retVal = 0 Then
            ' Records the number of copies, not the document's pages. For example, 3 copies of any
            ' file give nPrintedPages = 3.
            dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies

            Return RC.Ok
        End If

        ' Only a nonzero exit code sets this flag. Validation failures above return without
        ' setting it.
        dataExchange.bCanTryAnotherHelper = True

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & retVal.ToString)

        Return RC.PrintError
    End Function

    'Helper info filling
    Public Function FillHelperInfo(appInfo As AppsInfo, dataExchange As CHelperInfo, ByVal ls As CLoadingSettings) As Utils.RC
        ' Print is the only procedure supported; any other returns UnsupportedFeature.
        ' externalAppsIDs is filled before the install check, so it is set even when
        ' ApplicationIsNotInstalled is returned. The install check runs only when
        ' checkInstalledApps is set and needs DesignReview to have status CanUsed.
        Select Case dataExchange.procedureID

            Case EProcID.Print
                dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.DesignReview}

                If dataExchange.checkInstalledApps Then
                    Dim appInfoItem As AppsInfo.AppItemInfo = appInfo.GetAppInfo(AppId.DesignReview)

                    If IsNothing(appInfoItem) OrElse
                appInfoItem.status <> AppStatus.CanUsed Then
                        Return RC.ApplicationIsNotInstalled
                    End If
                End If

                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Dwf,
                                                                         EFileType.Dwfx}

            Case Else
                Return RC.UnsupportedFeature
        End Select

        Return RC.Ok
    End Function

End Class
#End Region

#Region "CCorelDrawHelper"
''' <summary>
''' Converts SVG/SVGZ/CDR/CGM files to PDF and counts their pages through a CorelDRAW COM server.
''' ProcessFile creates the server on first use or after it stops responding, and it is reused until
''' Dispose.
''' </summary>
Friend Class CCorelDrawHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgIDs are tried in this order, and ProcessFile keeps the first one that starts
    ''' successfully.
    ''' </summary>
    Private m_sCOMServersIDList() As String = {"CorelDRAW.Application",
                                               "CorelDRAWSE.Application"}
    Private m_COMSrv As Object = Nothing

    Private m_sLogFilePath As String = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing
    ''' <summary>
    ''' Set by both public entry points before ProcessFile runs.
    ''' </summary>
    Private m_LoadingSettings As CLoadingSettings = Nothing

#Region "Constructor, destructor"
    Public Sub New(ByVal sLogFilePath As String, pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Quit and release are wrapped separately, so the COM reference is still released when Quit
    ''' throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If IsNothing(m_COMSrv) = False Then
            Try
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Checks that the server is alive by reading its Visible property. Any exception, for example
    ''' after the server process has exited, yields False, and ProcessFile then creates a new
    ''' server.
    ''' </summary>
    Private Function Ping(appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False

        Try
            Dim bIsApplicationVisible As Object = appServer.Visible
        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' appServer is cleared first so it is Nothing if CreateObject fails. If CreateObject succeeds
    ''' but setting properties throws, appServer stays assigned while InternalError is returned.
    ''' </summary>
    Private Function CreateCOMServer(sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing

        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return RC.COMServerCreationFailed
        End Try

        Try
            appServer.Visible = False
            appServer.StartupMode = corelStartupDoNothing
        Catch ex As Exception
            Return RC.InternalError
        End Try

        Return RC.Ok
    End Function

    ''' <summary>
    ''' An exception from OpenDocument is logged and mapped to BadOpen. An object that fails
    ''' CCOMHelper.ValidateObject also gives BadOpen, so on success corelDoc is usable.
    ''' </summary>
    Private Function OpenFile(sFile As String, ByRef corelDoc As Object) As Utils.RC
        corelDoc = Nothing

        Try
            corelDoc = m_COMSrv.OpenDocument(sFile, 1)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")

            Return RC.BadOpen
        End Try

        If CCOMHelper.ValidateObject(corelDoc) = False Then Return RC.BadOpen

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Close errors are ignored so the release still runs. The reference is set to Nothing only if
    ''' the release block completes without throwing.
    ''' </summary>
    Private Sub CloseDoc(ByRef corelDoc As Object)
        ' 19.03.2013
        If CCOMHelper.ValidateObject(corelDoc) = False Then Return

        Try
            corelDoc.Close()
        Catch ex As Exception
        End Try
        Try
            ' FinalReleaseComObject drops every runtime-callable-wrapper reference at once. The
            ' forced collection and finalizer wait then let the COM side free the document before
            ' the next call.
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(corelDoc)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            corelDoc = Nothing

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 both for a null document (Nothing converts to 0 for Int32) and when reading
    ''' Pages.Count throws. The exception is logged first.
    ''' </summary>
    Private Function GetPagesCount(corelDoc As Object) As Int32
        If IsNothing(corelDoc) Then Return Nothing

        Try
            Return corelDoc.Pages.Count

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper.GetPagesCount() throws an exception: '" & ex.Message & "'")
        End Try

        Return 0
    End Function

    'Calculate total pages quantity
    Private Function CalculateTotalPagesQuantity(ByRef corelDoc As Object, ByRef dataExchange As GetInfo_DataExchange) As Utils.RC
        ' A failed page count reaches CCommon as 0. This wrapper always returns RC.Ok and does not
        ' check the computed count.
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(GetPagesCount(corelDoc), dataExchange.sPageRange, 1, False) ' nSheetsQuantity the same as total pages quantity for Corel document

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Only CPDFSaveSettings is handled. A missing target extension or any other settings type
    ''' gives InvalidConversion, and exceptions, including one from PublishToPDF, give
    ''' FileConvertingFailed.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef corelDoc As Object, ByRef dataExchange As Convert_DataExchange) As Utils.RC
        Dim sTargetFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sTargetFileExt) Then
            Return RC.InvalidConversion
        End If

        Try
            If dataExchange.SaveSettings.GetType Is GetType(CPDFSaveSettings) Then
                Dim pg As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ExistingFileActions),
                                                 dataExchange.sFile,
                                                 sTargetFileExt,
                                                 Nothing,
                                                 dataExchange.SaveSettings.sOutFolder,
                                                 Nothing,
                                                 "")

                Dim sNewOutFile As String = Nothing

                ' Builds the output path from the overwrite mode, source file, extension and
                ' output folder, limited to CFileTools.m_nMaxPathLen. When this fails, no publish
                ' happens, but an entry with a Nothing length is still added and RC.Ok is
                ' returned.
                If CCommon.GenerateFilePath(pg, m_sLogFilePath, dataExchange.mw, sNewOutFile, CFileTools.m_nMaxPathLen) Then

                    ' Путь Corel'у передаём целиком
                    corelDoc.PublishToPDF(sNewOutFile)

                    ' The length is read after PublishToPDF returns, so it reflects the written
                    ' file.
                    dataExchange.saOutFilesList.Add(New CFileData(sNewOutFile,
                                                                                CFileTools.GetFileLength(sNewOutFile),
                                                                                Nothing, dataExchange.mw.Clone, 0, Nothing))
                Else
                    dataExchange.saOutFilesList.Add(New CFileData(sNewOutFile, Nothing, Nothing, dataExchange.mw.Clone, 0, Nothing))
                End If

                Return RC.Ok
            End If

            Return RC.InvalidConversion

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")

            Return RC.FileConvertingFailed
        End Try
    End Function

    ''' <summary>
    ''' Runs fpf on an opened document. Server creation and document opening happen here, so the
    ''' operation functions only handle the document itself.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CCorelDrawHelper.ProcessFile() entry")

        Dim rc As Utils.RC

        If Not Ping(m_COMSrv) Then
            For Each sIdx As String In m_sCOMServersIDList
                rc = CreateCOMServer(sIdx, m_COMSrv)

                If rc = RC.Ok Then
                    CLogging.SpannedMsgToLog(m_sLogFilePath, "COMServersID = " & sIdx)
                    Exit For
                End If
            Next

            ' If no ProgID succeeds, the code from the last attempt is returned.
            If rc <> RC.Ok Then
                Return rc
            End If
        End If

        Dim corelDoc As Object = Nothing

        ' When opening fails there is nothing to close, so it returns before the Try.
        rc = OpenFile(dataExchange.sFile, corelDoc) : If rc <> RC.Ok Then Return rc

        ' The Finally closes and releases the document even when fpf throws. The exception itself
        ' still propagates to the caller.
        Try
            rc = fpf(corelDoc, dataExchange)
        Finally
            CloseDoc(corelDoc)
        End Try

        Return rc
    End Function

    'Calculate total pages quantity
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As Utils.RC
        ' AddressOf resolves to the private overload whose signature matches
        ' CCOMHelper.FileProcessingFunc.
        m_LoadingSettings = ls

        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ls As CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls

        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' ConvertFile and GetDocInfo are supported; other procedures return UnsupportedFeature. As in
    ''' the DesignReview helper, externalAppsIDs is set before the optional CanUsed check on
    ''' CorelDRAW.
    ''' </summary>
    Public Function FillHelperInfo(appInfo As AppsInfo, dataExchange As CHelperInfo, ls As CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID

            Case EProcID.ConvertFile, EProcID.GetDocInfo
                dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.CorelDRAW}

                If dataExchange.checkInstalledApps Then
                    Dim appInfoItem As AppsInfo.AppItemInfo = appInfo.GetAppInfo(AppId.CorelDRAW)

                    If IsNothing(appInfoItem) OrElse
                appInfoItem.status <> AppStatus.CanUsed Then
                        Return RC.ApplicationIsNotInstalled
                    End If
                End If

                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Svg,
                                                                         EFileType.Svgz,
                                                                         EFileType.Cdr,
                                                                         EFileType.Cgm}

                dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.Pdf}

                dataExchange.getInfoMode = New List(Of EGetInfoMode) From {EGetInfoMode.GetPages}

            Case Else
                Return RC.UnsupportedFeature
        End Select

        Return RC.Ok
    End Function

End Class
#End Region

#Region "CSrcFileKeeper"
''' <summary>
''' May redirect the caller's source path to a temporary copy and deletes that copy on Dispose.
''' Wrapping it in Using keeps the copy alive until the file has been fully processed.
''' </summary>
Friend Class CSrcFileKeeper
    Implements IDisposable

    ''' <summary>
    ''' Holds a path only when a copy was made, so Dispose never removes the caller's original file.
    ''' </summary>
    Private sTempSrcFile As String = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_sHelperFolder As String = Nothing

#Region "Constructor, destructor"
    ''' <summary>
    ''' sSrcFilePath is ByRef: when a copy is made, the caller's variable is switched to the copy's
    ''' path.
    ''' </summary>
    Public Sub New(ByRef sSrcFilePath As String, sLogFilePath As String, sHelperFolder As String, bUseCopyOfTheSourceFile As Boolean)
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder

        Dim sNewFilePath As String = sSrcFilePath

        Dim rc As Utils.RC = PrepareSourceFile(sNewFilePath, bUseCopyOfTheSourceFile)
        If rc <> RC.Ok Then
            ' The failure is raised as an exception carrying the result code in Data("rc"), so
            ' callers can recover the specific RC value.
            Dim exPrepare As New Exception("CSrcFileKeeper.PrepareSourceFile() failed! Error code: " & rc.ToString & "; sNewFilePath = " & sNewFilePath & "; m_sLogFilePath = " & m_sLogFilePath)
            exPrepare.Data("rc") = rc
            Throw exPrepare
        End If

        ' The path differs only when PrepareSourceFile made a copy. URLs and files used in place
        ' leave it unchanged.
        If sNewFilePath <> sSrcFilePath Then
            sTempSrcFile = sNewFilePath
            sSrcFilePath = sNewFilePath
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If String.IsNullOrEmpty(sTempSrcFile) = False Then
            ' Delete temporary copy of the source file (after all commands executed)

            CFileTools.RemoveFile(sTempSrcFile)
        End If
    End Sub
#End Region

    '25.09.2012
    Private Function PrepareSourceFile(ByRef sFile As String, bUseCopyOfTheSourceFile As Boolean) As Utils.RC
        ' URLs are passed through without checks. A local file must exist and is copied when a
        ' copy is requested or it cannot be opened for reading. The copy goes into the helper
        ' folder under the source's name and extension, made unique by CreateUnicueFileName; for
        ' example, D:\in\a.cdr becomes <helper folder>\a.cdr or a unique variant of it.
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CSrcFileKeeper.PrepareSourceFile() entry")

        If CCommon.IsURL(sFile) Then
            Return RC.Ok
        End If

        If CFileTools.IsFileExists(sFile) = False Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "Unable to find file: '" & sFile & "'")
            Return RC.FileNotFound
        End If

        Dim bCanOpenRead As Boolean = CFileTools.CanOpenFile(sFile, CFileTools.eAccess.eRead)

        CLogging.SpannedMsgToLog(m_sLogFilePath, "bUseCopyOfTheSourceFile = " & bUseCopyOfTheSourceFile.ToString)
        CLogging.SpannedMsgToLog(m_sLogFilePath, "bCanOpenRead = " & bCanOpenRead.ToString)

        If bUseCopyOfTheSourceFile Or Not bCanOpenRead Then
            CLogging.WarningMsgToLog(m_sLogFilePath, "CSrcFileKeeper.PrepareSourceFile('" & sFile & "') - should copy source file to temp folder")

            Dim sNewFilePath As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileNameExt(sFile))
            sNewFilePath = CFileTools.CreateUnicueFileName(sNewFilePath, False, CFileTools.m_nMaxPathLen)

            Try
                If CFileTools.CopyFile(sFile, sNewFilePath) = False Then
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CSrcFileKeeper.PrepareSourceFile() is unable to copy file '" & sFile & "' to '" & sNewFilePath & "'")
                    Return RC.CopyFileFailed
                End If

            Catch ex As Exception
                ' An exception that carries its own code in Data("rc") returns that code,
                ' converted with CUInt. Any other exception becomes CopyFileFailed.
                If ex.Data.Contains("rc") Then
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CSrcFileKeeper.PrepareSourceFile(): " & ex.Message)
                    Return CUInt(ex.Data("rc"))
                End If

                CLogging.ErrorMsgToLog(m_sLogFilePath, "CSrcFileKeeper.PrepareSourceFile() is unable to copy file '" & sFile & "' to '" & sNewFilePath & "'. Exception message = '" & ex.Message & "'")

                Return RC.CopyFileFailed
            End Try

            ' sFile is updated only after a successful copy, so on any failure the caller's path
            ' is left unchanged.
            sFile = sNewFilePath
            CLogging.SpannedMsgToLog(m_sLogFilePath, "New source file path: " & sFile)
        End If

        Return RC.Ok
    End Function

End Class
#End Region
#End Region

#Region "Модули"
#End Region
