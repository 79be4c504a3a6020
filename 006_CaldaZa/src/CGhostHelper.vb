Imports ITaskProc
Imports Utils

''' <summary>
''' Converts PostScript, EPS and PDF files with Ghostscript to PDF, TIFF, JPEG and PNG. The
''' console program is the one the loading setting PCL.GhostPCLPath names (the engine's host sets
''' it to the installed Ghostscript).
''' </summary>
Public Class CGhostHelper
    Implements IDisposable

    Public Sub New(gs As CGlobalSettings)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = gs.m_sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Function FillHelperInfo(appInfo As AppsInfo, dataExchange As CHelperInfo, ls As CLoadingSettings) As RC
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.GhostScript}
                If (dataExchange.checkInstalledApps = True) Then
                    Dim ai As AppsInfo.AppItemInfo = appInfo.GetAppInfo(AppId.GhostScript)
                    If (IsNothing(ai) OrElse ai.status <> AppStatus.CanUsed) Then
                        Return RC.ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Ps, EFileType.Pdf}
                dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.Pdf, EFileType.Tiff, EFileType.Jpeg, EFileType.Png}
                Return RC.Ok
            Case Else
                Return RC.NotImplemented
        End Select
    End Function

    ''' <summary>
    ''' PDF and TIFF (unless split) give one file; JPEG, PNG and split TIFF one file per page, named
    ''' with the page numbers.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CGhostHelper.ConvertFile() entry")

        ' The executable path comes from the loading settings. An empty path, or one that points
        ' to no file, reports ApplicationIsNotInstalled before any temporary folder is created.
        Dim sGhostPath As String = CType(ls.GetValue(CLoadingSettings.PCL_GhostPCLPath), String)
        If String.IsNullOrEmpty(sGhostPath) OrElse Not CFileTools.IsFileExists(sGhostPath) Then
            Return RC.ApplicationIsNotInstalled
        End If
        Dim sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sExt) Then
            Return RC.UnsupportedFileType
        End If

        Dim ss As CMultipageSaveSettings = CType(dataExchange.SaveSettings, CMultipageSaveSettings)
        ' Only raster settings carry a resolution. PDF output is rendered with -r300.
        Dim nResolution As Integer = If(TypeOf ss Is CRasterSaveSettings, CType(ss, CRasterSaveSettings).nResolution, 300)
        Dim bPerPage As Boolean = True
        Dim sDevice As String
        Select Case ss.GetType()
            Case GetType(CPDFSaveSettings)
                sDevice = "pdfwrite"
                bPerPage = False
            Case GetType(CTIFFSaveSettings)
                sDevice = "tiff24nc"
                ' TIFF output is one file unless the mode is Split. In that case the page pattern
                ' below makes Ghostscript write one file per page.
                bPerPage = (ss.nMultipageMode = EMultipageMode.Split)
            Case GetType(CJPEGSaveSettings)
                ' The quality switch travels inside the device string. A quality of 85 expands to
                ' "-sDEVICE=jpeg -dJPEGQ=85".
                sDevice = "jpeg -dJPEGQ=" & CType(ss, CJPEGSaveSettings).js.JpegQuality
            Case GetType(CPNGSaveSettings)
                sDevice = "png16m"
            Case Else
                Return RC.UnsupportedFileType
        End Select

        ' Each call gets its own folder, so parallel conversions never pick up each other's
        ' outputs. The folder is deleted in Finally.
        Dim sTempFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "GS_" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sTempFolder)
        Try
            ' With per-page output, Ghostscript numbers the files page00001, page00002, and so on.
            ' The zero padding makes the ordinal sort below match page order.
            Dim sPattern As String = IO.Path.Combine(sTempFolder, If(bPerPage, "page%05d", "out") & sExt)
            Dim sArgs As String = String.Format("-q -dNOPAUSE -dBATCH -dSAFER -sDEVICE={0} -r{1} -sOutputFile=""{2}""", sDevice, nResolution, sPattern)
            ' The range is passed to -sPageList with its spaces removed. An empty range or "all"
            ' leaves the switch out, so every page is rendered.
            If Not String.IsNullOrEmpty(ss.sPageRange) AndAlso Not ss.sPageRange.Equals("all", StringComparison.OrdinalIgnoreCase) Then
                sArgs &= " -sPageList=" & ss.sPageRange.Replace(" ", "")
            End If
            sArgs &= " """ & dataExchange.sFile & """"

            Dim sError As String = Nothing
            ' A timeout returns -1, so it is logged and reported like any other nonzero exit code.
            Dim nExitCode As Integer = RunGhostscript(sGhostPath, sArgs, sTempFolder, sError)
            If (nExitCode <> 0) Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, "Ghostscript exit code " & nExitCode.ToString & ": " & sError)
                Return RC.ExeLaunchError
            End If

            Dim results As String() = IO.Directory.GetFiles(sTempFolder, "*" & sExt)
            Array.Sort(results, StringComparer.Ordinal)
            If results.Length = 0 Then
                Return RC.FileConvertingFailed
            End If
            For i As Integer = 0 To results.Length - 1
                ' Per-page names use the position in the sorted results, not the source page
                ' number. Rendering pages 3-5 produces outputs numbered 1, 2 and 3 out of 3.
                Dim pgi As New CPathGeneratorInfo(ss.nOverwriteExistingFile, dataExchange.sFile, sExt, If(bPerPage, i + 1, 0), ss.sOutFolder, If(bPerPage, results.Length, 0), "")
                Dim sDestFilePath As String = Nothing
                ' When the path cannot be generated, that result is recorded with zero length and
                ' left in the temporary folder, where Finally deletes it. The remaining results
                ' are still moved.
                If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sDestFilePath, 2048) Then
                    dataExchange.saOutFilesList.Add(New CFileData(sDestFilePath, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    Continue For
                End If
                ' File.Move does not overwrite, so an existing destination is removed first.
                If CFileTools.IsFileExists(sDestFilePath) Then
                    CFileTools.RemoveFile(sDestFilePath)
                End If
                IO.File.Move(results(i), sDestFilePath)
                dataExchange.saOutFilesList.Add(New CFileData(sDestFilePath, CFileTools.GetFileLength(sDestFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Next
            Return RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGhostHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return RC.FileConvertingFailed
        Finally
            Try
                ' Deletion failures are swallowed so they cannot replace the return code already
                ' chosen.
                IO.Directory.Delete(sTempFolder, True)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs Ghostscript with its temporary files in sTempFolder and waits for it within the
    ''' timeout; a run that outlasts it is ended and reported as -1.
    ''' </summary>
    Private Function RunGhostscript(sGhostPath As String, sArgs As String, sTempFolder As String, ByRef sError As String) As Integer
        Using p As New Process()
            p.StartInfo.FileName = sGhostPath
            p.StartInfo.Arguments = sArgs
            p.StartInfo.UseShellExecute = False
            p.StartInfo.CreateNoWindow = True
            ' Standard output is not redirected; only the error text is captured for the log.
            p.StartInfo.RedirectStandardError = True
            ' Pointing TEMP and TMPDIR at the per-call folder means Ghostscript's intermediate
            ' files are removed together with that folder.
            p.StartInfo.EnvironmentVariables("TEMP") = sTempFolder
            p.StartInfo.EnvironmentVariables("TMPDIR") = sTempFolder
            p.Start()
            ' Standard error is read asynchronously before the wait starts. Without this, a
            ' process that fills the error pipe would block and never exit.
            Dim errTask = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(m_nTimeoutInMilliseconds) Then
                ' After a kill, sError stays Nothing and the exit code is never read.
                p.Kill()
                Return -1
            End If
            ' The process has exited, so the read task completes and Result returns the full error
            ' text.
            sError = errTask.Result
            Return p.ExitCode
        End Using
    End Function

#Region "Members"
    Dim m_sLogFilePath As String = Nothing
    Dim m_nTimeoutInMilliseconds As Integer = 0
#End Region

End Class
