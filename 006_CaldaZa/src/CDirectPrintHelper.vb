Imports FCUtils

''' <summary>
''' Sends print-ready files to a printer without converting them. It reports the Print procedure
''' only.
''' </summary>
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

		' A zero-length file is reported as skipped rather than as a failure, and nothing is
		' sent to the printer.
		If CFileTools.GetFileLength(dataExchange.sFile) <= 0 Then
			Return Utils.RC.NoErr_NothingToDo
		End If

		Dim sError As String = ""
		' The file bytes go to the printer unchanged, so the printer itself must understand
		' the format.
		If Not PrintRawData(dataExchange.PrintSettings.sPrinterName, dataExchange.sFile, dataExchange.PrintSettings.nCopies, sError) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFile() failed: " & sError)
			Return Utils.RC.PrintError
		Else
			Return Utils.RC.Ok
		End If
	End Function

	''' <summary>
	''' Sends the file's bytes to the printer's spooler as a RAW job, once per copy. False with the
	''' reason in sError when the printer can't be opened or the job can't be written.
	''' </summary>
	Private Shared Function PrintRawData(ByVal sPrinterName As String, ByVal sFile As String, ByVal nCopies As Integer, ByRef sError As String) As Boolean
		Dim hPrinter As IntPtr = IntPtr.Zero
		Try
			Dim data As Byte() = IO.File.ReadAllBytes(sFile)
			If Not CWINAPI.OpenPrinter(sPrinterName, hPrinter, IntPtr.Zero) Then
				sError = "OpenPrinter('" & sPrinterName & "') failed, GetLastError() = " & CWINAPI.GetLastError().ToString()
				Return False
			End If
			For nCopy As Integer = 1 To nCopies
				Dim di As New CWINAPI.DOC_INFO_1 With {.pDocName = CFileTools.GetFileNameExt(sFile), .pDatatype = "RAW"}
				If CWINAPI.StartDocPrinter(hPrinter, 1, di) = 0 Then
					sError = "StartDocPrinter() failed, GetLastError() = " & CWINAPI.GetLastError().ToString()
					Return False
				End If
				Dim nWritten As Integer = 0
				Dim bWritten As Boolean = CWINAPI.StartPagePrinter(hPrinter) AndAlso CWINAPI.WritePrinter(hPrinter, data, data.Length, nWritten)
				CWINAPI.EndPagePrinter(hPrinter)
				CWINAPI.EndDocPrinter(hPrinter)
				If Not bWritten OrElse nWritten <> data.Length Then
					sError = "WritePrinter() wrote " & nWritten.ToString() & " of " & data.Length.ToString() & " bytes, GetLastError() = " & CWINAPI.GetLastError().ToString()
					Return False
				End If
			Next
			Return True
		Catch ex As Exception
			sError = ex.Message
			Return False
		Finally
			If IntPtr.Zero <> hPrinter Then
				CWINAPI.ClosePrinter(hPrinter)
			End If
		End Try
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo,
							 ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.Print
				' Only formats a printer can consume directly are listed, because no
				' conversion takes place.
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
