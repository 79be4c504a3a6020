' Drives an invisible Visio instance through late-bound COM to count pages, export drawings to PDF
' or XPS, and print them. Each public operation stores its loading settings on the instance and
' hands a worker method to ProcessFile. ProcessFile reuses the running server if Ping still
' answers, otherwise creates and configures a new one. It then opens the file read-only and
' hidden, runs the worker, and closes the document in a Finally block. The server persists between
' calls and is quit only in Dispose, which first restores the event and screen-updating values
' captured at creation.
Imports System.IO
Imports System.Drawing.Printing
Imports ITaskProc
Imports Utils
#If _VisioAPI Then

Partial Class CVisioHelper
	Implements IDisposable

	' Constants
	' 
	Private Const m_sCOMServerID As String = "Visio.InvisibleApp"

	' Visio automation constants
	Private Const visOpenRO As Integer = &H2
	Private Const visOpenDontList As Integer = &H8
	Private Const visOpenHidden As Integer = &H40
	Private Const visOpenMacrosDisabled As Integer = &H80
	''' <summary>
	''' Passed as the first argument of ExportAsFixedFormat in ConvertFileInternal to choose the
	''' output format.
	''' </summary>
	Private Const visFixedFormatPDF As Integer = 1
	Private Const visFixedFormatXPS As Integer = 2
	Private Const visDocExIntentPrint As Integer = 1
	Private Const visPrintAll As Integer = 0

	' Member variables
	' 
	Private m_COMSrv As Object = Nothing
	''' <summary>
	''' Filled by CreateCOMServer before both properties are set to 0, and written back by Dispose
	''' before Quit; if reading them threw, they keep their previous value, initially 0.
	''' </summary>
	Private m_nOldEventsEnabled As Integer
	Private m_nOldScreenUpdating As Integer
	Private m_sLogFilePath As String = Nothing
	''' <summary>
	''' Assigned by each public entry point before ProcessFile runs; PrintFileInternal reads
	''' SkipRepeatedPages from it, so it must be set before that worker is called.
	''' </summary>
	Private m_LoadingSettings As CLoadingSettings = Nothing

	Public m_PrintersAbilities As CPrintersAbilities = Nothing

	Public Sub Dispose() Implements IDisposable.Dispose
		If Not IsNothing(m_COMSrv) Then
			Try
				m_COMSrv.EventsEnabled = m_nOldEventsEnabled
				m_COMSrv.ScreenUpdating = m_nOldScreenUpdating
				m_COMSrv.Quit()
			Catch excp As Exception
			End Try
			' Sits in its own Try so the runtime reference to the server is still released when
			' restoring settings or Quit threw.
			Try
				CCOMHelper.ReleaseCOMServer(m_COMSrv)
			Catch excp As Exception
			End Try
		End If
	End Sub

	Public Sub New(ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
		m_sLogFilePath = sLogFilePath
		Me.m_PrintersAbilities = pa
	End Sub

	Private Function Ping(ByVal appServer As Object) As Boolean
		If IsNothing(appServer) Then
			Return False
		End If

		Try
			' Reading Version serves only as a liveness probe: a server that has quit or crashed
			' throws here, and ProcessFile then creates a new one.
			If (appServer.Version Is Nothing) Then
			End If
		Catch excp As Exception
			Return False
		End Try

		Return True
	End Function

	Public Function UnblockVisioFilesProcessing(ByVal appVer As Version) As Boolean
		Const AllowOpenFile As Integer = 0

		' The key path uses only Major and Minor of appVer, so build and revision are ignored;
		' OpenSubKey does not create the key, and a missing key returns False.
		Dim regKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey( _
			"Software\Microsoft\Office\" + appVer.Major.ToString() + "." + appVer.Minor.ToString() + "\Visio\Security", True)
		If IsNothing(regKey) Then
			Return False
		End If
		' CreateSubKey opens FileBlock or creates it if absent, and ReadWriteSubTree permits the
		' SetValue calls below.
		Dim regKey2 As Microsoft.Win32.RegistryKey = regKey.CreateSubKey("FileBlock", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
		If IsNothing(regKey2) Then
			regKey.Close()
			Return False
		End If
		' Writing AllowOpenFile (0) for each of these older format groups is what lets Visio open
		' such files instead of blocking them.
		regKey2.SetValue("Visio2003Files", AllowOpenFile)
		regKey2.SetValue("Visio2000Files", AllowOpenFile)
		regKey2.SetValue("Visio50AndEarlierFiles", AllowOpenFile)
		regKey2.Close()
		regKey.Close()

		Return True
	End Function

	Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As RC
		appServer = Nothing

		Try
			' Only a failure to create the server is fatal; each configuration step below has its
			' own Try, so one unsupported property neither skips the others nor changes the Ok
			' result.
			appServer = CreateObject(sCOMServerID)
		Catch excp As Exception
			Return RC.COMExcept
		End Try

		Try
			m_nOldEventsEnabled = appServer.EventsEnabled
			appServer.EventsEnabled = 0
			m_nOldScreenUpdating = appServer.ScreenUpdating
			appServer.ScreenUpdating = 0
		Catch excp As Exception
		End Try

		Try
			appServer.Settings.ShowFileOpenWarnings = False
			appServer.Settings.ShowFileSaveWarnings = False
			appServer.Settings.ShowChooseDrawingTypePane = False
		Catch excp As Exception
		End Try

		Try
			appServer.Visible = False
		Catch excp As Exception
		End Try

		Try
			appServer.AlertResponse = 7
		Catch excp As Exception
		End Try

		Try
			' Any failure parsing the server's Version or writing the registry is ignored, leaving
			' file blocking as it was.
			UnblockVisioFilesProcessing(New Version(appServer.Version))
		Catch excp As Exception
		End Try

		Return RC.Ok
	End Function

	Public Function OpenFile(ByVal sFile As String, ByRef visioDoc As Object) As RC
		visioDoc = Nothing

		Try
			' The open flags are distinct bits, so adding them equals combining them: 2 + 8 + 64 +
			' 128 = 202.
			visioDoc = _
				m_COMSrv.Documents.OpenEx(sFile, _
									visOpenRO + _
									visOpenDontList + _
									visOpenHidden + _
									visOpenMacrosDisabled)
		Catch excp As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, _
				"CVisioHelper.OpenFile('" + sFile + "') throws an exception: '" + excp.Message + "'")
			Return RC.BadOpen
		End Try

		' A returned object that fails ValidateObject is treated the same as an open that threw.
		If Not CCOMHelper.ValidateObject(visioDoc) Then
			Return RC.BadOpen
		End If

		Return RC.Ok
	End Function

	''' <summary>
	''' Saved = True lets Close run without an unsaved-changes prompt. The final release and
	''' forced collection drop every runtime reference to the document. visioDoc is cleared only
	''' when the release succeeds.
	''' </summary>
	Private Sub CloseDoc(ByRef visioDoc As Object)
		If CCOMHelper.ValidateObject(visioDoc) Then
			Try
				visioDoc.Saved = True
				visioDoc.Close()
			Catch excp As Exception
				CLogging.ErrorMsgToLog(m_sLogFilePath, _
					"CVisioHelper.CloseDoc() throws an exception: '" + excp.Message + "'")
			End Try
			Try
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(visioDoc)
				GC.Collect()
				GC.WaitForPendingFinalizers()
				visioDoc = Nothing
			Catch excp As Exception
				CLogging.ErrorMsgToLog(m_sLogFilePath, _
					"CVisioHelper.CloseDoc() throws an exception: '" + excp.Message + "'")
			End Try
		End If
	End Sub

	Private Function ProcessFile(ByRef dataExchange As CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As RC
		Dim nRetVal As RC = RC.Error

		' The server is created lazily and kept across files; Ping detects one that has died since
		' the previous call.
		If Not Ping(m_COMSrv) Then
			nRetVal = CreateCOMServer(m_sCOMServerID, m_COMSrv)
			If (nRetVal <> RC.Ok) Then
				' Server and open failures set bCanTryAnotherHelper so the caller may pass the
				' file to another helper; failures inside the worker leave that flag to the
				' worker.
				dataExchange.bCanTryAnotherHelper = True
				Return nRetVal
			End If
		End If

		Dim visioDoc As Object = Nothing
		nRetVal = OpenFile(dataExchange.sFile, visioDoc)

		If (nRetVal <> RC.Ok) Then
			dataExchange.bCanTryAnotherHelper = True
			Return nRetVal
		End If

		Try
			' The Finally closes the document even when the worker throws; the exception still
			' reaches the caller after CloseDoc.
			nRetVal = fpf(visioDoc, dataExchange)
		Finally
			CloseDoc(visioDoc)
		End Try

		Return nRetVal
	End Function

	Private Function CalculateTotalPagesQuantity(ByRef visioDoc As Object, ByRef dataExchange As GetInfo_DataExchange) As RC
		Dim nRetVal As RC = RC.Error
		Try
			' The document's page count and the requested range go to CCommon, which yields the
			' number of pages the range covers; any COM or range exception is logged and gives
			' RC.Error.
			dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(visioDoc.Pages.Count, _
				dataExchange.sPageRange, 1, False)

			nRetVal = RC.Ok
		Catch excp As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CVisioHelper.CalculateTotalPagesQuantity('" + dataExchange.sFile + "') throws an exception: '" + excp.Message + "'")
			nRetVal = RC.Error
		End Try

		Return nRetVal
	End Function

	Private Function ConvertFileInternal(ByRef visioDoc As Object, ByRef dataExchange As Convert_DataExchange) As RC
		Dim nRetVal As RC = RC.Error
		Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
		' A Nothing extension means the save settings give no output format this code knows, so
		' nothing is written.
		If IsNothing(sOutFileExt) Then
			Return RC.InvalidParameter
		End If

		Dim pgi As CPathGeneratorInfo = New CPathGeneratorInfo( _
			dataExchange.SaveSettings.nOverwriteExistingFile, _
			dataExchange.sFile, _
			sOutFileExt, 0, _
			dataExchange.SaveSettings.sOutFolder)
		Dim sOutFilePath As String = Nothing
		' When GenerateFilePath refuses, sOutFilePath is still recorded with zero length and the
		' result is Ok, so the file counts as handled rather than failed.
		If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFilePath) Then
			' Overwriting file pattern is selected and existing file is found (!)
			' Do not process this file
			dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath, _
													0L, _
													DateTime.MinValue, _
													dataExchange.mw.Clone(), _
													0, _
													DateTime.MinValue))
			Return RC.Ok
		End If

		Try
			Dim saveFormat As Object

			' Compares the exact runtime type, so a subclass of either settings type falls to Case
			' Else.
			Select Case dataExchange.SaveSettings.GetType()
				Case GetType(ITaskProc.CPDFSaveSettings)
					' True requests PDF/A through the last ExportAsFixedFormat argument; the XPS
					' branch always passes False there.
					saveFormat = (dataExchange.SaveSettings.nPDFType = ITaskProc.PDFType.pdfa)
					visioDoc.ExportAsFixedFormat(visFixedFormatPDF, sOutFilePath, _
												visDocExIntentPrint, visPrintAll, _
												System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
												False, True, True, True, saveFormat)
					nRetVal = RC.Ok
				Case GetType(ITaskProc.CXPSSaveSettings)
					visioDoc.ExportAsFixedFormat(visFixedFormatXPS, sOutFilePath, _
												visDocExIntentPrint, visPrintAll, _
												System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
												False, True, True, True, False)
					nRetVal = RC.Ok
				Case Else
					nRetVal = RC.InvalidParameter
			End Select
		Catch excp As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, _
									"CVisioHelper.ConvertFile('" + _
										dataExchange.sFile + _
									"') throws an exception: '" + _
									excp.Message + "'")
			' Export exceptions map to FileSavingFailed and, unlike printing, do not set
			' bCanTryAnotherHelper.
			nRetVal = RC.FileSavingFailed
		End Try

		If (nRetVal = RC.Ok) Then
			' The length is read from disk after the export, so the entry reflects the file
			' actually written.
			dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath, _
													CFileTools.GetFileLength(sOutFilePath), _
													DateTime.MinValue, _
													dataExchange.mw.Clone(), _
													0, _
													DateTime.MinValue))
		End If

		Return nRetVal
	End Function

	''' <summary>
	''' Loading settings are kept on the instance, so concurrent calls on one helper overwrite
	''' each other's settings.
	''' </summary>
	''' <summary>
	''' Prints the drawing pages of the print range (even/odd selection and order applied) on the
	''' requested printer, one PrintOut per run of consecutive pages; grayscale prints colours as black.
	''' </summary>
	Private Function PrintFileInternal(ByRef visioDoc As Object, ByRef dataExchange As Print_DataExchange) As RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CVisioHelper.PrintFileInternal() entry")
		' Reset first so every early return reports zero printed pages.
		dataExchange.nPrintedPages = 0
		Dim ps As CPrintSettings = dataExchange.PrintSettings
		If (ps.nCopies < 1) OrElse String.IsNullOrEmpty(ps.sPrinterName) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: copies = " & ps.nCopies & ", printer = '" & ps.sPrinterName & "'")
			Return RC.InvalidParameter
		End If
		If String.IsNullOrEmpty(ps.sPageRange) Then
			Return RC.EmptyRange
		End If
		Try
			' The list applies reverse order, the page-range selection and the SkipRepeatedPages
			' loading setting, which is why m_LoadingSettings must already be set.
			Dim lstPages As List(Of Integer) = CCommon.GetPagesListFromRanges(visioDoc.Pages.Count, ps.sPageRange, ps.nReverseOrder <> EPrintOrder.Direct, _
																			  ps.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
			If IsNothing(lstPages) OrElse Not lstPages.Any() Then
				Return RC.EmptyRange
			End If
			' Each CRange supplies FromPage and ToPage for one PrintOut call; Collate is on unless
			' the collation mode is ByPages.
			For Each run As CRange In CCOMHelper.GetPageRuns(lstPages)
				visioDoc.PrintOut(PrintRange:=visPrintFromTo, FromPage:=run.m_nFirst, ToPage:=run.m_nLast, _
								  ScaleCurrentViewToPaper:=(ps.nScaleMode <> EScaleMode.AsIs), PrinterName:=ps.sPrinterName, _
								  Copies:=ps.nCopies, Collate:=(ps.nCollate <> ECollationMode.ByPages), _
								  ColorAsBlack:=(ps.nColorMode = EPrinterColorMode.Grayscale))
			Next
			' Counts listed pages times copies, e.g. 4 pages with 3 copies gives 12, whether or
			' not they were split across several runs.
			dataExchange.nPrintedPages = lstPages.Count * ps.nCopies
		Catch excp As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, _
									"CVisioHelper.PrintFile('" + dataExchange.sFile + "') throws an exception: '" + excp.Message + "'")
			' Print failures mark the file as eligible for another helper, unlike conversion
			' failures.
			dataExchange.bCanTryAnotherHelper = True
			Return RC.PrintError
		End Try
		Return RC.Ok
	End Function

	Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As RC
		m_LoadingSettings = ls
		' Each public entry point stores ls on the instance and then passes its worker to
		' ProcessFile, which opens and closes the document around it.
		Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf CalculateTotalPagesQuantity))
	End Function

	Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf ConvertFileInternal))
	End Function

	Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf PrintFileInternal))
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, _
								   ByVal dataExchange As CHelperInfo, _
								   ByVal ls As CLoadingSettings) As RC
		' ConvertFile, GetDocInfo, Print and PrintInGrayscale share one capability description;
		' any other procedure is reported as unsupported.
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.GetDocInfo, _
					ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintInGrayscale
				dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)(New ITaskProc.EAppID() {ITaskProc.EAppID.Visio})
				If dataExchange.checkInstalledApps Then
					' With the installed-app check, formats follow the detected Visio: Vsd always,
					' VsdX from 15.0, and PDF/XPS output only above 12.0 or at 12.0 with service
					' pack 2 or later; at 12.0 with service pack 1, dstFilesList is left
					' unassigned.
					Dim VisioInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Visio)
					If IsNothing(VisioInfo) Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
					If Not (VisioInfo.status = Utils.AppStatus.CanUsed) Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
					dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Vsd})
					If VisioInfo.version >= New Version(15, 0) Then
						dataExchange.srcFilesList.Add(ITaskProc.EFileType.VsdX)
					End If
					If VisioInfo.version > New Version(12, 0) Or _
					   (VisioInfo.version = New Version(12, 0) AndAlso VisioInfo.servicePack >= 2) Then
						dataExchange.dstFilesList = _
							New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps})
					End If
				Else
					' Without the check, the full source and destination lists are advertised.
					dataExchange.srcFilesList = _
						New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Vsd, ITaskProc.EFileType.VsdX})
					dataExchange.dstFilesList = _
						New List(Of ITaskProc.EFileType)(New ITaskProc.EFileType() {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps})
				End If

				dataExchange.getInfoMode = _
							New List(Of ITaskProc.EGetInfoMode)(New ITaskProc.EGetInfoMode() {ITaskProc.EGetInfoMode.GetPages})
				Return RC.Ok

			Case Else
				Return RC.UnsupportedFeature
		End Select
	End Function

End Class
#End If
