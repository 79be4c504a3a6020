' Sends a print-ready file straight to a named printer as raw data, without rendering it first.
' PrintFile checks copies, printer name, page range and file size in that order, and returns the
' first failing code before it calls PrinterWrapper.PrintRawData. FillHelperInfo lists the source
' types this path accepts for the Print procedure.
Imports FCUtils

Public Class CDirectPrintHelper
	Implements IDisposable

#Region "Variables"

	Private m_sLogFilePath As String = Nothing

#End Region

#Region "Destructors"

	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub

#End Region

#Region "Public interface"
	Public Sub New(ByVal sLogFilePath As String)
		m_sLogFilePath = sLogFilePath
	End Sub
	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CDirectPrintHelper.PrintFile() entry")
		' Zero or negative copy counts are logged and rejected.
		If dataExchange.PrintSettings.nCopies < 1 Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
			Return Utils.RC.InvalidParameter
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: Invalid printer name")
			Return Utils.RC.InvalidParameter
		End If

		' An empty page range returns EmptyRange without logging, and the range is only checked
		' for presence here.
		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
			Return Utils.RC.EmptyRange
		End If

		' A file length of zero or less yields NoErr_NothingToDo, so no job is sent and the call
		' still counts as success.
		If CFileTools.GetFileLength(dataExchange.sFile) <= 0 Then
			Return Utils.RC.NoErr_NothingToDo
		End If

		Dim sError As String = ""
		' PrintRawData fills sError on failure, and that text goes into the log before PrintError
		' is returned.
		If Not Utils.PrinterWrapper.PrintRawData(dataExchange.PrintSettings.sPrinterName, dataExchange.sFile, dataExchange.PrintSettings.nCopies, sError) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: " & sError)
			Return Utils.RC.PrintError
		Else
			Return Utils.RC.Ok
		End If
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo,
							 ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		' Only Print is supported, and any other procedure ID returns UnsupportedFeature without
		' touching srcFilesList.
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.Print
				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
					ITaskProc.EFileType.Ps,
					ITaskProc.EFileType.Pdf,
					ITaskProc.EFileType.Zpl,
					ITaskProc.EFileType.Pcl,
					ITaskProc.EFileType.Text,
					ITaskProc.EFileType.Prn
				}
				Return Utils.RC.Ok

			Case Else
				Return Utils.RC.UnsupportedFeature
		End Select
	End Function


#End Region


End Class
