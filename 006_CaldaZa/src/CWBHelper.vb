Imports System.Drawing.Printing
Imports Utils

Imports ITaskProc

Public Class CWBHelper
	Implements IDisposable

	' Member variables
	' 
	Private m_LoadingSettings As CLoadingSettings = Nothing
	Private m_sLogFilePath As String = Nothing
	Private m_nTimeoutInMilliseconds As Integer = 0

	' Helper application folder
	Private m_sHelperFolder As String = Nothing

	''' <summary>
	''' Holds nothing that needs releasing, so Dispose does no work.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub

	Public Sub New(ByVal gs As CGlobalSettings, ByVal sHelperFolder As String)
		m_sLogFilePath = gs.m_sLogFilePath
		m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
		m_sHelperFolder = sHelperFolder
	End Sub

	' Retunes 0 if completed successful
	' 
	' Printing operations are implemented in helper,
	'	because .NET DotNet Printing lib has known memory leaks
	' 
	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, _
							  ByVal ls As CLoadingSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CWBHelper.PrintFile() entry")

		m_LoadingSettings = ls

		' A missing setting and a missing file both report the application as not installed.
		Dim sWBHelperPath As String = m_LoadingSettings.GetValue("HTML.WBHelperPath")
		If (String.IsNullOrEmpty(sWBHelperPath)) Then
			Return Utils.RC.ApplicationIsNotInstalled
		End If
		If Not CFileTools.IsFileExists(sWBHelperPath) Then
			Return Utils.RC.ApplicationIsNotInstalled
		End If
		CLogging.SpannedMsgToLog(m_sLogFilePath, "sWBHelperPath = '" + sWBHelperPath + "'")

		' Invalid copies or printer give PrintError, while an empty page range gives
		' NoPagesInRange.
		If (dataExchange.PrintSettings.nCopies < 1) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, _
				"PrintFile() failed: m_nCopiesToPrint = " + _
				CStr(dataExchange.PrintSettings.nCopies))
			Return RC.PrintError
		End If

		If (String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName)) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
			Return Utils.RC.PrintError
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
			Return Utils.RC.NoPagesInRange
		End If

		Dim sOldLogFilePath As String = CLogging.GetOldStyleLogPath(m_sHelperFolder)
		' Produces, for example, print "a.html" "Printer" 2 "log.txt"; file, printer and log path
		' are quoted so that spaces survive, and copies is not.
		Dim sCmdLine As String = _
		 "print """ + dataExchange.sFile + """ """ + dataExchange.PrintSettings.sPrinterName + """ " + _
			dataExchange.PrintSettings.nCopies.ToString() + " """ + m_sLogFilePath + """"
		Dim retCode As Integer = CCommon.CallExecutable(sWBHelperPath, sCmdLine, True, _
														m_nTimeoutInMilliseconds)
		' The old-style log path under m_sHelperFolder is taken before the run and merged into
		' m_sLogFilePath afterwards, with the flag set when the exit code is nonzero.
		CLogging.CopyOldLog2New(sOldLogFilePath, m_sLogFilePath, (retCode <> 0))

		If (retCode = 0) Then
			' Conversion was successful
			dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies
			Return Utils.RC.Ok
		Else
			CLogging.SpannedMsgToLog(m_sLogFilePath, _
				"CallExecutable() exit code value is: " + retCode.ToString())
			Return Utils.RC.FileSavingFailed
		End If
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, _
								   ByVal dataExchange As CHelperInfo, _
								   ByVal ls As CLoadingSettings) As Utils.RC
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.Print
				dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)(New ITaskProc.EAppID() {ITaskProc.EAppID.IExplorer})
				' Internet Explorer must be present and usable only when checkInstalledApps is
				' set; Html is advertised as the source either way.
				If dataExchange.checkInstalledApps Then
					Dim ieInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.IExplorer)
					If IsNothing(ieInfo) Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
					If Not (ieInfo.status = Utils.AppStatus.CanUsed) Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
				End If
				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Html})
				Return RC.Ok

			Case Else
				Return RC.UnsupportedFeature
		End Select
	End Function

End Class
