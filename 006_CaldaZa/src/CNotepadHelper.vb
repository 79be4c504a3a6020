''' <summary>
''' Prints text files by running notepad.exe once per requested copy, using the timeout and log path
''' taken from the global settings at construction. FillHelperInfo advertises only the printing of
''' text files, and Dispose has nothing to release because no process or handle is kept.
''' </summary>
Public Class CNotepadHelper
	Implements IDisposable


#Region "Members"

	Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

	Private m_sLogFilePath As String = Nothing

	''' <summary>
	''' Set once from the global settings and passed to CallExecutable for every process started.
	''' </summary>
	Private m_nTimeoutInMilliseconds As Integer = 0

#End Region


#Region "IDisposable"

	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub

#End Region


#Region "Creators"

	Public Sub New(ByVal gs As ITaskProc.CGlobalSettings)

		m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
		m_sLogFilePath = gs.m_sLogFilePath
	End Sub

#End Region


#Region "Public functions"

	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, _
	 ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

		CLogging.SpannedMsgToLog(m_sLogFilePath, "CNotepadHelper.PrintFile() entry")

		m_LoadingSettings = ls

		Dim sApp As String = "notepad.exe"
		' The file name and the printer name are both quoted, so names with spaces stay single
		' arguments; for file report.txt and printer PrinterA the arguments become /PT
		' "report.txt" "PrinterA".
		Dim sArgs As String = "/PT """ & dataExchange.sFile & """ """ & dataExchange.PrintSettings.sPrinterName & """"

		' Starts one notepad process per copy and waits for its exit code. A non-zero exit code
		' is logged and fails the call.
		For i As Integer = 1 To dataExchange.PrintSettings.nCopies
			Dim ec As Integer = CCommon.CallExecutable(sApp, sArgs, True, m_nTimeoutInMilliseconds)
			If ec <> 0 Then
				CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & ec.ToString)
				Return Utils.RC.PrintError
			End If
		Next

		' The reported page count equals the number of copies, not the pages in the file. With
		' nCopies 0 the loop does not run, and the call returns Ok with 0.
		dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies

		Return Utils.RC.Ok
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal _
     dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.Print
				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)
				dataExchange.srcFilesList.Add(ITaskProc.EFileType.Text)
				Return Utils.RC.Ok

			Case Else
				Return Utils.RC.UnsupportedFeature
		End Select
	End Function

#End Region

End Class
