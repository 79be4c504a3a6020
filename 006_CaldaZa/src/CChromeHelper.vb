' Converts an HTML file to PDF by running Chrome headless with --print-to-pdf, and reports to the
' host which conversions it offers. FillHelperInfo declares the Html to Pdf pairing and can check
' that Chrome is installed. ConvertFile then finds the Chrome executable, builds the output path,
' launches Chrome, waits for the PDF to appear and records it in dataExchange.saOutFilesList. One
' timeout, taken from the global settings, limits both the Chrome process and the wait for its
' output file.
#Region "Imports"

Imports FCUtils
Imports System
Imports System.Collections.Generic
Imports System.Security.Permissions
Imports System.Net.Mail
Imports System.Threading.Thread
Imports System.Drawing
Imports Utils

Imports ITaskProc

#End Region ' Imports

Public Class CChromeHelper
    Implements IDisposable

    Private m_LoadingSettings As CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_nTimeoutInMilliseconds As Integer = 0

    ''' <summary>
    ''' Only the log path and timeout are kept from the global settings; the timeout is reused both
    ''' for the Chrome process and for waiting on its output.
    ''' </summary>
    Public Sub New(ByVal gs As CGlobalSettings)
        m_sLogFilePath = gs.m_sLogFilePath
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
    End Sub

    ''' <summary>
    ''' Asks GetAppPath for chrome.exe twice, once with the flag True and once with False, and
    ''' prefers the True result. If both return Nothing, ConvertFile answers
    ''' ApplicationIsNotInstalled.
    ''' </summary>
    Private Function GetChromeExePath() As String
        Dim nFileNameWithoutExeIsPresent As Boolean = True
        Dim nFileNameWithhExeIsPresent As Boolean = False
        Dim sChromeExePath0 As String = CCommon.GetAppPath("chrome.exe", nFileNameWithoutExeIsPresent)
        Dim sChromeExePath1 As String = CCommon.GetAppPath("chrome.exe", nFileNameWithhExeIsPresent)
        If Not IsNothing(sChromeExePath0) Then
            Return sChromeExePath0
        Else
            Return sChromeExePath1
        End If
    End Function

    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CChromeHelper.ConvertFile() entry")
        m_LoadingSettings = ls
        ' The type test is exact (Is), so a class derived from CPDFSaveSettings is also rejected
        ' as FileFormatNotSupported.
        If Not (                                                    _
          dataExchange.SaveSettings.GetType() Is GetType(CPDFSaveSettings)) Then
            Return Utils.RC.FileFormatNotSupported
        End If

        Dim sChromeExePath As String = GetChromeExePath()
        If True = IsNothing(sChromeExePath) Then
            Return Utils.RC.ApplicationIsNotInstalled
        End If
        CLogging.SpannedMsgToLog(m_sLogFilePath, _
          "sChromeExePath = '" & sChromeExePath & "'")
        Dim sCommandLine As String = "--headless --disable-gpu" & _
          " --run-all-compositor-stages-before-draw --silent-launch --noerrdialogs" & _
          " --no-default-browser-check --no-managed-user-acknowledgment-check"

        Dim sDstFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sDstFileExt) Then
            Return Utils.RC.FileFormatNotSupported
        End If

        Dim pathinfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, _
          sDstFileExt, 0, _
          dataExchange.SaveSettings.sOutFolder)
        Dim sOutFilePath As String = Nothing
        ' If GenerateFilePath returns False, the conversion stops here: the path is recorded with
        ' zero length and Ok is returned, without launching Chrome.
        If Not CCommon.GenerateFilePath(pathinfo, m_sLogFilePath, dataExchange.mw, _
          sOutFilePath, CFileTools.m_nMaxPathLen) Then

            dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath, 0, DateTime.MinValue, _
              dataExchange.mw.Clone(), 0, DateTime.MinValue))
            Return Utils.RC.Ok
        End If

        Dim sFileURI As New System.Uri(dataExchange.sFile)
        ' Both the output path and the URI are put in double quotes, so spaces in them do not
        ' split the arguments.
        sCommandLine &= " --print-to-pdf=""" & sOutFilePath & """ """ & _
          sFileURI.ToString() & """"
        Dim nExitCode As Integer = CCommon.CallExecutable(sChromeExePath, _
          sCommandLine, True, m_nTimeoutInMilliseconds)
        ' A nonzero exit code is written to the log and reported as PluginTerminatedUnexpectedly;
        ' no output file is recorded.
        If 0 <> nExitCode Then
            CLogging.SpannedMsgToLog(m_sLogFilePath, _
              "CallExecutable() exit code value is: " & nExitCode.ToString())
            Return Utils.RC.PluginTerminatedUnexpectedly
        End If

        ' A zero exit code is not taken as proof of success. The file must also appear within the
        ' timeout, and it is then recorded with its real length.
        If CCommon.WaitForOutputFileCreation(sOutFilePath, m_nTimeoutInMilliseconds) Then
            dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath, _
              CFileTools.GetFileLength(sOutFilePath), DateTime.MinValue, _
              dataExchange.mw.Clone(), 0, DateTime.MinValue))
            Return Utils.RC.Ok
        End If
        Return Utils.RC.PluginTerminatedUnexpectedly
    End Function

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, _
      ByVal dataExchange As CHelperInfo, ByVal ls As CLoadingSettings) As RC
        ' EProcID.ConvertFile is the only procedure supported. Any other procedure returns
        ' UnsupportedFeature, and the lists are left unset.
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of EAppID)() From { _
                  EAppID.Chrome}
                ' The install check runs only when the caller asks for it; a Chrome entry that is
                ' missing or not CanUsed fails with ApplicationIsNotInstalled.
                If dataExchange.checkInstalledApps Then
                    Dim appInfoItem As Utils.AppsInfo.AppItemInfo = _
                      appInfo.GetAppInfo(Utils.AppId.Chrome)
                    If IsNothing(appInfoItem) OrElse _
                      appInfoItem.status <> Utils.AppStatus.CanUsed Then
                        Return Utils.RC.ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of EFileType)() From { _
                  EFileType.Html}
                dataExchange.dstFilesList = New List(Of EFileType)() From { _
                  EFileType.Pdf}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' The instance holds only settings values and strings, so Dispose has nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region
End Class
