' Prints CAD drawings by running an external helper executable as a separate process. The
' executable's path comes from the loading settings. PrintFile checks the inputs, builds a quoted
' command line, waits for the process up to the configured timeout, and copies the helper's log
' into the main log. FillHelperInfo tells the caller which procedure and source file types this
' helper handles.
Imports FCUtils

Public Class CInventorViewHelper
	Implements IDisposable

	Private m_sLogFilePath As String = Nothing
	Private m_nTimeoutInMilliseconds As Integer = 0
	Private m_sHelperFolder As String = Nothing

	Public Sub New(ByVal gs As ITaskProc.CGlobalSettings, ByVal sHelperFolder As String)
		m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
		m_sLogFilePath = gs.m_sLogFilePath
		m_sHelperFolder = sHelperFolder
	End Sub

	''' <summary>
	''' Holds no unmanaged resources; each print runs in a separate process.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub

	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CInventorViewHelper.PrintFile() entry")
		' Returns ApplicationIsNotInstalled when this setting is empty or points to a file that
		' does not exist.
		Dim sIVPath As String = CStr(ls.GetValue("CAD.IVHelperPath"))
		If String.IsNullOrEmpty(sIVPath) Then
			Return Utils.RC.ApplicationIsNotInstalled
		End If
		If (Not CFileTools.IsFileExists(sIVPath)) Then
			Return Utils.RC.ApplicationIsNotInstalled
		End If
		CLogging.SpannedMsgToLog(m_sLogFilePath, "sIVHelperPath = '" + sIVPath + "'")

		If (dataExchange.PrintSettings.nCopies < 1) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
			Return Utils.RC.InvalidParameter
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
			Return Utils.RC.InvalidParameter
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
			Return Utils.RC.PrintError
		End If

		Dim sLogPath As String = CLogging.GetOldStyleLogPath(m_sHelperFolder)

		' Arguments in order: verb, file, printer, copies, grayscale flag, page range and helper
		' log path. For example, 2 copies in Grayscale give "... 2 1 ...", and any other color
		' mode gives 0.
		Dim sArgs As String = "print " + ControlChars.Quote + dataExchange.sFile + ControlChars.Quote + " " + ControlChars.Quote + dataExchange.PrintSettings.sPrinterName + ControlChars.Quote + " " + dataExchange.PrintSettings.nCopies.ToString + " " + If(dataExchange.PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, 1, 0).ToString + " " + ControlChars.Quote + dataExchange.PrintSettings.sPageRange + ControlChars.Quote + " " + ControlChars.Quote + sLogPath + ControlChars.Quote
		Dim nPrintResultCode As Integer = CCommon.CallExecutable(sIVPath, sArgs, True, m_nTimeoutInMilliseconds)
		' The third argument is whether the helper failed, based on a nonzero exit code.
		CLogging.CopyOldLog2New(sLogPath, m_sLogFilePath, nPrintResultCode <> 0)

		If nPrintResultCode = 0 Then
			' Success is judged by the exit code alone, and the requested copy count is reported
			' as the printed pages.
			dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies
			Return Utils.RC.Ok
		Else
			' Lets the caller fall back to another print helper.
			dataExchange.bCanTryAnotherHelper = True
			CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " + nPrintResultCode.ToString)
			Return Utils.RC.PrintError
		End If
	End Function

	''' <summary>
	''' Only the Print procedure is supported, for IDW and DWG sources. No destination list is set.
	''' </summary>
	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.Print
				dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.AutodeskInventorView}

				If dataExchange.checkInstalledApps Then
					Dim ai As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.AutodeskInventorView)
					If IsNothing(ai) OrElse ai.status <> Utils.AppStatus.CanUsed Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
				End If

				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Idw, ITaskProc.EFileType.Dwg}

				Return Utils.RC.Ok
		End Select
		Return Utils.RC.UnsupportedFeature
	End Function

End Class
