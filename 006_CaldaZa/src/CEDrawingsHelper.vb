' Prints CAD and eDrawings-family files by launching an external helper executable whose path
' comes from the loading settings. PrintFile checks the helper path and the print settings, maps
' orientation and scaling to the helper's numeric codes, builds a quoted command line and runs it
' with the configured timeout. It then merges the helper's own log into the main log.
' FillHelperInfo declares the eDrawings dependency and the accepted source types for the Print and
' PrintInGrayscale procedures.
Imports FCUtils

Public Class CEDrawingsHelper
	Implements IDisposable

#Region "Variables"

	Private m_sLogFilePath As String = Nothing
	''' <summary>
	''' Copied from the global settings at construction and passed to CallExecutable as the time
	''' limit for each run.
	''' </summary>
	Private m_nTimeoutInMilliseconds As Integer = 0
	''' <summary>
	''' Folder where the helper writes its old-style log, which is read back after each run.
	''' </summary>
	Private m_sHelperFolder As String = Nothing

#End Region

#Region "Constructors"

	Public Sub New(ByVal gs As ITaskProc.CGlobalSettings, ByVal sHelperFolder As String)
		m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
		m_sLogFilePath = gs.m_sLogFilePath
		m_sHelperFolder = sHelperFolder
	End Sub

#End Region

#Region "Destructors"

	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub

#End Region

#Region "Public interface"

	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CEDrawingsHelper.PrintFile() entry")

		Dim sEDrawingsHelperPath As String = ls.GetValue("CAD.eDrawingsHelperPath")

		' An unset path and a path that does not exist on disk both report
		' ApplicationIsNotInstalled, and both are checked before any print setting.
		If String.IsNullOrEmpty(sEDrawingsHelperPath) Then
			Return Utils.RC.ApplicationIsNotInstalled
		End If

		If Not CFileTools.IsFileExists(sEDrawingsHelperPath) Then
			Return Utils.RC.ApplicationIsNotInstalled
		End If
		CLogging.SpannedMsgToLog(m_sLogFilePath, "sEDrawingsHelperPath = '" & sEDrawingsHelperPath & "'")

		If dataExchange.PrintSettings.nCopies < 1 Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
			Return Utils.RC.InvalidParameter
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
			Return Utils.RC.InvalidParameter
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
			Return Utils.RC.EmptyRange
		End If

		' Portrait becomes 1 and Landscape becomes 2, while any other orientation stays -1 on the
		' helper's command line.
		Dim nPageOrientation As Integer = -1
		Select Case dataExchange.PrintSettings.nPageOrientation
			Case ITaskProc.EPageOrientation.Portrait
				nPageOrientation = 1

			Case ITaskProc.EPageOrientation.Landscape
				nPageOrientation = 2
		End Select

		' Fit becomes 1 and AsIs becomes 2, while any other scale mode stays 0.
		Dim nScaleMode As Integer = 0
		Select Case dataExchange.PrintSettings.nScaleMode
			Case ITaskProc.EScaleMode.Fit
				nScaleMode = 1

			Case ITaskProc.EScaleMode.AsIs
				nScaleMode = 2
		End Select

		Dim sLogPath As String = CLogging.GetOldStyleLogPath(m_sHelperFolder)

		' The argument order is fixed: print, file, printer, copies, grayscale flag (1 or 0), page
		' range, log path, orientation, scale. For example, a.dwg on printer P, 2 copies in color,
		' range 1-3, landscape and fit gives: print "a.dwg" "P" 2 0 "1-3" "<log>" 2 1.
		Dim sArgs As String = "print """ & dataExchange.sFile & """ """ & dataExchange.PrintSettings.sPrinterName & """ " & dataExchange.PrintSettings.nCopies.ToString() & " " & (If(dataExchange.PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, 1, 0)).ToString() & " """ & dataExchange.PrintSettings.sPageRange & """ """ & sLogPath & """ " & nPageOrientation.ToString() & " " & nScaleMode.ToString()
		Dim nRes As Integer = CCommon.CallExecutable(sEDrawingsHelperPath, sArgs, True, m_nTimeoutInMilliseconds)

		' The helper's log is copied before the exit code is acted on, so its output is kept for
		' both good and failed runs. The third argument tells CopyOldLog2New whether the run
		' failed.
		CLogging.CopyOldLog2New(sLogPath, m_sLogFilePath, nRes <> 0)

		' Any nonzero exit code counts as a print failure.
		If nRes <> 0 Then
			CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & nRes.ToString())
			Return Utils.RC.PrintError
		End If

		' nPrintedPages receives the copy count, not a page count reported by the helper.
		dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies
		Return Utils.RC.Ok
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo,
							 ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintInGrayscale
				' The dependency list is filled before the installation check, so the caller sees
				' it even when ApplicationIsNotInstalled is returned.
				dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)() From {ITaskProc.EAppID.EDrawings}
				' The check runs only when the caller asks for it, and a missing entry or any
				' status other than CanUsed fails it.
				If dataExchange.checkInstalledApps Then
					Dim appInfo1 As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.EDrawings)
					If IsNothing(appInfo1) OrElse appInfo1.status <> Utils.AppStatus.CanUsed Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
				End If

				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)() From {
					ITaskProc.EFileType.Dwg,
					ITaskProc.EFileType.Dxf,
					ITaskProc.EFileType.Slddrw,
					ITaskProc.EFileType.Sldasm,
					ITaskProc.EFileType.Sldprt,
					ITaskProc.EFileType.Eprt,
					ITaskProc.EFileType.Eprtx,
					ITaskProc.EFileType.Easm,
					ITaskProc.EFileType.Easmx,
					ITaskProc.EFileType.Edrw,
					ITaskProc.EFileType.Edrwx,
					ITaskProc.EFileType.Prtdot,
					ITaskProc.EFileType.Asmdot,
					ITaskProc.EFileType.Drwdot,
					ITaskProc.EFileType.threeDxml,
					ITaskProc.EFileType.Stl,
					ITaskProc.EFileType.Cals,
					ITaskProc.EFileType.Prt,
					ITaskProc.EFileType.Xpr,
					ITaskProc.EFileType.Asm,
					ITaskProc.EFileType.Xas,
					ITaskProc.EFileType.Stp
				}

				Return Utils.RC.Ok

			Case Else
				Return Utils.RC.UnsupportedFeature
		End Select
	End Function
#End Region

End Class
