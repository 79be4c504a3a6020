' Converts PCL input to PDF or TIFF by running an external GhostPCL executable. FillHelperInfo
' advertises the supported procedure, the required external app and the source and destination
' types, and can first check that the app is usable. ConvertFile reads the executable path and PCL
' options from the loading settings, builds a command line, picks a destination path, runs the
' process and records the produced file in the exchange object. The timeout and log path captured
' in the constructor are shared by the process call and the wait for output.
Imports ITaskProc
Imports Utils

''' <summary>
''' Class to handle conversion from pcl to pdf/tiff formats
''' </summary>
Public Class CGhostPCLHelper
    Implements IDisposable

    ''' <summary>
    ''' Later calls read these copied fields, not gs, so changes to the settings afterwards are not
    ''' seen.
    ''' </summary>
    Public Sub New(gs As CGlobalSettings)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = gs.m_sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

    ''' <summary>
    ''' FillHelperInfo
    ''' </summary>
    Public Function FillHelperInfo(appInfo As AppsInfo,
                                   dataExchange As CHelperInfo,
                                   ls As CLoadingSettings) As RC
        ' Only ConvertFile is supported; any other procedure returns NotImplemented before any
        ' list is filled.
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.GhostPCL}
                If (dataExchange.checkInstalledApps = True) Then
                    Dim ai As AppsInfo.AppItemInfo = appInfo.GetAppInfo(AppId.GhostPCL)
                    ' A missing app entry, or any status other than CanUsed, counts as not
                    ' installed.
                    If (IsNothing(ai) OrElse ai.status <> AppStatus.CanUsed) Then
                        Return RC.ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Pcl}
                dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.Pdf, EFileType.Tiff}
            Case Else
                Return RC.NotImplemented
        End Select

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Convert file using GhostPCL
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange,
                               ByVal ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CGhostPCLHelper.ConvertFile() entry")

        Dim sGhostPCLPath As String = CType(ls.GetValue("PCL.GhostPCLPath"), String)
        ' An empty setting and a path to a nonexistent file both stop the call before anything is
        ' logged or built.
        If (String.IsNullOrEmpty(sGhostPCLPath) = True) Then Return RC.ApplicationIsNotInstalled
        Dim bFileExists As Boolean = CFileTools.IsFileExists(sGhostPCLPath)
        If (bFileExists = False) Then Return RC.ApplicationIsNotInstalled

        CLogging.SpannedMsgToLog(m_sLogFilePath, "sGhostPCLPath = '" & sGhostPCLPath & "'")
        ' These switches make the run non-interactive, so the process exits once conversion is
        ' done.
        Dim sAddParams As String = "-dNOPAUSE -dBATCH"
        Dim objLinesPerPage = ls.GetValue("PCL.LinesPerPage")
        ' The value is an untyped Object compared by late binding; for example, 60 appends -J"@PJL
        ' SET FORMLINES=60".
        If (objLinesPerPage > 0) Then
            sAddParams &= " -J""@PJL SET FORMLINES=" & objLinesPerPage.ToString & """"
        End If

        Dim bDetectPLTFileDimension As Boolean = CType(ls.GetValue("PCL.DetectPLTFileDimension"), Boolean)
        If (bDetectPLTFileDimension = True) Then
            Dim paperWidth As Integer = 0,
                paperLength As Integer = 0
            Dim errorDescription As String = Nothing

            ' Paper size is added only for a .plt extension in any letter case and only when the
            ' dimensions are read; otherwise errorDescription is ignored and no size is passed.
            If (IO.Path.GetExtension(dataExchange.sFile).TrimStart("."c).ToLowerInvariant() = "plt" AndAlso
                FileFormatExtensions.TryGetPLTFileDimensionInDecipoints(dataExchange.sFile, paperWidth, paperLength, errorDescription) = True) Then
                sAddParams &= String.Format(" -J""@PJL Set PAPERWIDTH={0}"" -J""@PJL Set PAPERLENGTH={1}""", paperWidth, paperLength)
            End If
        End If

        Dim sSrcExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If (IsNothing(sSrcExt) = True) Then Return RC.UnsupportedFileType

        'create destination file
        Dim generatorInfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sSrcExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sDestFilePath As String = Nothing
        ' On False, no conversion runs: the returned path is recorded with length 0 and Ok is
        ' returned.
        If (CCommon.GenerateFilePath(generatorInfo, m_sLogFilePath, dataExchange.mw, sDestFilePath, AppId.GhostPCL) = False) Then
            dataExchange.saOutFilesList.Add(New CFileData(sDestFilePath, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Return RC.Ok
        End If

        ' The exact runtime type is compared, so a subclass of either settings type falls to
        ' UnsupportedFileType.
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(CPDFSaveSettings)
                sAddParams &= " -sDEVICE=pdfwrite"
            Case GetType(CTIFFSaveSettings)
                sAddParams &= " -sDEVICE=tifflzw"
            Case Else
                Return RC.UnsupportedFileType
        End Select

        ' Both paths are quoted so spaces survive, and the input file comes last, after every
        ' option.
        sAddParams &= " -sOutputFile=""" & sDestFilePath & """ """ & dataExchange.sFile & """"
        Dim nExitCode As Integer = CCommon.CallExecutable(sGhostPCLPath, sAddParams, True, m_nTimeoutInMilliseconds)
        If (nExitCode <> 0) Then
            CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & nExitCode.ToString)
            Return RC.ExeLaunchError
        End If

        ' A zero exit code is not enough; the output file must also appear within the same
        ' timeout, or ExeLaunchError is returned.
        Dim bFlag As Boolean = CCommon.WaitForOutputFileCreation(sDestFilePath, m_nTimeoutInMilliseconds)
        If (bFlag = True) Then
            dataExchange.saOutFilesList.Add(New CFileData(sDestFilePath, CFileTools.GetFileLength(sDestFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Return RC.Ok
        End If
        Return RC.ExeLaunchError
    End Function

#Region "Members"
    Dim m_sLogFilePath As String = Nothing
    Dim m_nTimeoutInMilliseconds As Integer = 0
#End Region

End Class
