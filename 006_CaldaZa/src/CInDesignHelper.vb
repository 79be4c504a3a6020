' Drives a desktop publishing application over COM to export documents to PDF, and adds printer
' helpers. ProcessFile reuses the COM server while Ping succeeds, and otherwise creates it, waits
' for it and minimizes its window. It then opens the document while a background thread dismisses
' blocking popups, runs the per-document step, and always closes the document afterwards. The
' timeout loops poll once per second, up to the configured timeout in whole seconds. m_COMSrv is
' shared by these calls and is released by Dispose. The printer classes read and set the system
' default printer through two different .NET printing APIs.
Imports System.Text.RegularExpressions
Imports FCUtils

Public Class CInDesignHelper
	Implements IDisposable

	Private Const m_sCOMServerID As String = "InDesign.Application"

	Private m_sLogFilePath As String = Nothing

	Private m_COMSrv = Nothing
	Private m_nTimeoutInMilliseconds As Integer = 0
	''' <summary>
	''' Shared with the popup watcher thread. ProcessFile clears it before starting that thread and
	''' sets it after OpenFile returns, which ends the watcher's loop.
	''' </summary>
	Private m_bStopWatchingMessages = False

	''' <summary>
	''' Each teardown step has its own empty catch, so a failed Quit does not stop the COM release.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If Not IsNothing(m_COMSrv) Then
			Try
				m_COMSrv.CancelAllTasks()
				m_COMSrv.Quit(Constants.idSaveOptions.idNo)
			Catch ex As Exception
			End Try
			Try
				CCOMHelper.ReleaseCOMServer(m_COMSrv)
			Catch ex As Exception
			End Try
		End If
	End Sub

	Public Sub New(ByVal gs As ITaskProc.CGlobalSettings)
		m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
		m_sLogFilePath = gs.m_sLogFilePath
	End Sub

	''' <summary>
	''' Polls Ping once per second. For example, a 30000 ms timeout gives nTimeout 30: the 31st
	''' failed ping returns PluginTimeout after about 30 s. With a timeout under 500 ms, CInt gives
	''' 0 and the first failed ping times out.
	''' </summary>
	Private Function ActivateCOMServer(ByVal appServer As Object) As Utils.RC
		Dim nStep As Integer = 0
		Dim nTimeout As Integer = CInt(m_nTimeoutInMilliseconds / 1000)
		If IsNothing(appServer) Then
			Return Utils.RC.Ok
		Else
			' m_COMSrv is checked rather than appServer. On the ProcessFile path, appServer is
			' passed by reference from m_COMSrv, so this sees the newly created object.
			While Not Ping(m_COMSrv)
				nStep = nStep + 1
				If nStep > nTimeout Then
					Return Utils.RC.PluginTimeout
				End If
				System.Threading.Thread.Sleep(1000)
			End While
			Return Utils.RC.Ok
		End If

	End Function

	Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
		Dim rc As Utils.RC
		appServer = Nothing
		Try
			appServer = CreateObject(sCOMServerID)
		Catch ex As Exception
			Return Utils.RC.COMServerCreationFailed
		End Try
		rc = ActivateCOMServer(appServer)
		Return rc
	End Function

	''' <summary>
	''' Takes the first process whose window title contains the product name, ignoring case, and
	''' resolves its handle by class name and that exact title. It returns IntPtr.Zero if there is
	''' no match, or if FindWindow finds none.
	''' </summary>
	Private Function FindMainWnd() As IntPtr
		For Each proc As Process In Process.GetProcesses()
			Dim windowTitle As String = proc.MainWindowTitle
			If Not String.IsNullOrEmpty(windowTitle) Then
				If Regex.Match(windowTitle, "Adobe InDesign", RegexOptions.IgnoreCase).Success Then
					Return CWINAPI.FindWindow("indesign", windowTitle)
				End If
			End If
		Next
		Return IntPtr.Zero
	End Function

	''' <summary>
	''' Counts as alive only if a COM property read succeeds and a main window can also be found. A
	''' server that answers COM calls but has no visible main window is treated as not ready.
	''' </summary>
	Private Function Ping(ByVal appServer As Object) As Boolean
		If IsNothing(appServer) Then
			Return False
		End If
		' Get any property just to ping server.
		Try
			Dim version As Object = appServer.Version
		Catch ex As Exception
			Return False
		End Try

		Return (IntPtr.Zero <> FindMainWnd())
	End Function

	Public Sub ClickButtonAndClose(ByVal hWnd As IntPtr)
		CWINAPI.SendMessage(hWnd, &HF5, IntPtr.Zero, 0) ' BM_CLICK
	End Sub

	Public Sub ClosePopupDialog(ByVal hWnd As IntPtr)
		CWINAPI.SendMessage(hWnd, CWINAPI.WM_CLOSE, IntPtr.Zero, 0)
	End Sub

	''' <summary>
	''' Runs on the watcher thread until m_bStopWatchingMessages is set, scanning about every 100
	''' ms. It matches top-level windows by exact title, clicks a child "OK" button if one exists,
	''' and otherwise sends WM_CLOSE.
	''' </summary>
	Public Sub CheckOpenBlockDialog()
		While Not m_bStopWatchingMessages
			Dim popups() = {"Adobe InDesign", "Missing Plug-ins", "Cannot Open File", "Missing Fonts", "Embedded Profile Mismatch"}
			For Each sPopup As String In popups
				Dim mb As IntPtr = CWINAPI.FindWindow(Nothing, sPopup)
				If IntPtr.Zero <> mb Then
					Dim hOK As IntPtr = CWINAPI.FindWindowEx(mb, IntPtr.Zero, Nothing, "OK")
					If IntPtr.Zero <> hOK Then
						ClickButtonAndClose(hOK)

					Else
						ClosePopupDialog(mb)
					End If
				End If
			Next
			System.Threading.Thread.Sleep(100)
		End While
	End Sub

	Public Sub MinimizeWindow(ByVal hWnd As IntPtr)
		CWINAPI.ShowWindow(hWnd, CWINAPI.SW_MINIMIZE)
	End Sub

	Public Sub MinimizeMainWindow()
		Dim hWnd As IntPtr = FindMainWnd()
		If IntPtr.Zero <> hWnd Then
			MinimizeWindow(hWnd)
		End If
	End Sub

	''' <summary>
	''' Any exception while reading the document's Id means it is not ready yet.
	''' </summary>
	Public Function IsDocLoaded(ByVal inDesignDoc As Object) As Boolean
		Try
			Dim id As Object = inDesignDoc.Id
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Uses the same one-second polling and timeout arithmetic as ActivateCOMServer. It also
	''' returns COMServerLost as soon as the server stops answering, so the full timeout is not
	''' spent waiting.
	''' </summary>
	Public Function ActivateDocument(ByVal inDesignDoc As Object) As Utils.RC
		Dim nStep As Integer = 0
		Dim nTimeout As Integer = CInt(m_nTimeoutInMilliseconds / 1000)
		While Not IsDocLoaded(inDesignDoc)
			nStep = nStep + 1
			If nStep > nTimeout Then
				Return Utils.RC.PluginTimeout
			End If
			If Not Ping(m_COMSrv) Then
				Return Utils.RC.COMServerLost
			End If
			System.Threading.Thread.Sleep(1000)
		End While
		Return Utils.RC.Ok
	End Function

	''' <summary>
	''' The exact-type check means only a CPDFSaveSettings instance is exported. Any other settings
	''' type, including a subclass, returns UnsupportedFileType.
	''' </summary>
	Private Function ConvertFileInternal(ByRef inDesignDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CInDesignHelper.ConvertFileInternal() entry")
		Dim rc As Utils.RC = Utils.RC.UndefinedError 'Default.
		Dim sDestFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
		If IsNothing(sDestFileExt) Then
			Return Utils.RC.UnsupportedFileType
		End If
		Dim genInfo = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sDestFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
		Dim sNewFilePath As String = Nothing

		' When path generation returns False, the output is recorded with zero length and Ok is
		' returned, and no export happens.
		If Not CCommon.GenerateFilePath(genInfo, m_sLogFilePath, dataExchange.mw, sNewFilePath, CFileTools.m_nMaxPathLen) Then
			dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sNewFilePath, 0, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
			Return Utils.RC.Ok
		End If
		Try
			If dataExchange.SaveSettings.GetType Is GetType(ITaskProc.CPDFSaveSettings) Then
				inDesignDoc.Export(Constants.idExportFormat.idPDFType, sNewFilePath, False)
				' The recorded size is read from disk after the export call returns.
				dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sNewFilePath, CFileTools.GetFileLength(sNewFilePath), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
				rc = Utils.RC.Ok
			Else
				Return Utils.RC.UnsupportedFileType
			End If
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CInDesignHelper.ConvertFileInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
			rc = Utils.RC.FileConvertingFailed
		End Try
		Return rc
	End Function

	Private Function OpenFile(ByVal sFile As String, ByRef inDesignDoc As Object) As Utils.RC
		inDesignDoc = Nothing
		Try
			' Opens the file without showing a window and as the original rather than a copy. The
			' result must pass ValidateObject and then ActivateDocument before the caller uses it.
			inDesignDoc = m_COMSrv.Open(sFile, False, Constants.idOpenOptions.idOpenOriginal)
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CInDesignHelper.OpenFile('" + sFile + "') throws an exception: '" + ex.Message + "'")
			Return Utils.RC.BadOpen
		End Try
		If Not CCOMHelper.ValidateObject(inDesignDoc) Then
			Return Utils.RC.BadOpen
		End If
		Return ActivateDocument(inDesignDoc)
	End Function

	''' <summary>
	''' FinalReleaseComObject drops the runtime's references to the document. The forced
	''' collection and finalizer wait then free any leftover wrappers. Errors are logged; if the
	''' release throws, the reference stays set.
	''' </summary>
	Private Sub CloseDoc(ByRef inDesignDoc As Object)
		If CCOMHelper.ValidateObject(inDesignDoc) Then
			Try
				inDesignDoc.Close(Constants.idSaveOptions.idNo)
			Catch ex As Exception
				CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.CloseDoc() throws an exception: '" + ex.Message + "'")
			End Try
			Try
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(inDesignDoc)
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
				inDesignDoc = Nothing
			Catch ex As Exception
				CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.CloseDoc() throws an exception: '" + ex.Message + "'")
			End Try
		End If
	End Sub

	''' <summary>
	''' fpf receives the opened document only when OpenFile returns Ok. The Finally block closes and
	''' releases the document even if fpf throws.
	''' </summary>
	Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
		Dim rc As Utils.RC = Utils.RC.BadOpen
		If Not Ping(m_COMSrv) Then
			rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
			If rc <> Utils.RC.Ok Then
				Return rc
			End If
			MinimizeMainWindow()
		End If
		' Reset before each file, because the previous file's run left it set to True.
		m_bStopWatchingMessages = False
		Dim checkOpenBlockDialogThread = New Threading.Thread(AddressOf CheckOpenBlockDialog)
		checkOpenBlockDialogThread.Start()
		Dim inDesignDoc As Object = Nothing
		rc = OpenFile(dataExchange.sFile, inDesignDoc)
		' Set as soon as opening finishes, whether it succeeded or failed, so the watcher does not
		' keep closing dialogs while fpf runs.
		m_bStopWatchingMessages = True
		If rc <> Utils.RC.Ok Then
			Return rc
		End If
		Try
			rc = fpf(inDesignDoc, dataExchange)
		Finally
			CloseDoc(inDesignDoc)
		End Try
		Return rc
	End Function


	''' <summary>
	''' Routes through ProcessFile, with ConvertFileInternal as the per-document step.
	''' </summary>
	Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
	End Function

	''' <summary>
	''' Only the ConvertFile procedure is supported: INDD in, PDF out. If the caller asks for an
	''' installed-app check, the application must report the CanUsed status.
	''' </summary>
	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.ConvertFile
				dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.InDesign}

				If dataExchange.checkInstalledApps Then
					Dim ai As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.InDesign)
					If IsNothing(ai) OrElse ai.status <> Utils.AppStatus.CanUsed Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
				End If

				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.iNdd}
				dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}

				Return Utils.RC.Ok
		End Select
		Return Utils.RC.UnsupportedFeature
	End Function

End Class

Friend MustInherit Class CIntalledPrinters
	Private Declare Function winspool_SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal pszPrinter As String) As Boolean
	Public MustOverride Function GetDefaultPrinterName(ByVal bStartNewSession As Boolean) As String
	Public MustOverride Function GetInstalledPrinters(ByVal bStartNewSession As Boolean) As List(Of String)

	''' <summary>
	''' Returns True at once when the cached default already matches, ignoring case. Otherwise it
	''' tries WScript.Network and then the ANSI winspool call. Success requires the winspool call to
	''' return True and a fresh re-read of the default to match the requested name.
	''' </summary>
	Public Function SetDefaultPrinter(ByVal sPrinter As String) As Boolean
		If String.IsNullOrEmpty(sPrinter) Then
			Return False
		End If

		Dim sSysDefPrinter As String = Nothing
		Try
			sSysDefPrinter = GetDefaultPrinterName(False)
		Catch ex As Exception
		End Try
		If String.Compare(sSysDefPrinter, sPrinter, True) = 0 Then
			Return True
		End If
		Try
			Dim oNet = CreateObject("WScript.Network")
			If Not IsNothing(oNet) Then
				oNet.SetDefaultPrinter(sPrinter)
			End If
		Catch ex As Exception
		End Try

		Dim bRes As Boolean = False
		Try
			bRes = winspool_SetDefaultPrinter(sPrinter)
		Catch ex As Exception
		End Try
		If Not bRes Then
			Return False
		End If
		Try
			sSysDefPrinter = GetDefaultPrinterName(True)
		Catch ex As Exception
		End Try
		Return String.Compare(sSysDefPrinter, sPrinter, True) = 0
	End Function

End Class

Friend Class CIntalledPrinters_PD
	Inherits CIntalledPrinters

	Private m_sDefaultPrinter As String = Nothing
	Private m_installedPrinters As New List(Of String)

	''' <summary>
	''' Caches the name and re-reads it when the cache is empty or a new session is requested. An
	''' invalid or failing query leaves Nothing.
	''' </summary>
	Public Overrides Function GetDefaultPrinterName(ByVal bStartNewSession As Boolean) As String
		If String.IsNullOrEmpty(m_sDefaultPrinter) Or bStartNewSession Then
			m_sDefaultPrinter = Nothing
			Try
				Using pd As New System.Drawing.Printing.PrintDocument
					If pd.PrinterSettings.IsValid Then
						m_sDefaultPrinter = pd.PrinterSettings.PrinterName
					End If
				End Using
			Catch ex As Exception
			End Try
		End If
		Return m_sDefaultPrinter
	End Function

	''' <summary>
	''' The list is filled only while it is empty, so later calls return the cached names until
	''' bStartNewSession clears it.
	''' </summary>
	Public Overrides Function GetInstalledPrinters(ByVal bStartNewSession As Boolean) As List(Of String)
		If bStartNewSession Then
			m_installedPrinters.Clear()
		End If
		Try
			If IsNothing(System.Drawing.Printing.PrinterSettings.InstalledPrinters) Then
				Return m_installedPrinters
			End If
		Catch ex As Exception
		End Try
		Try
			If m_installedPrinters.Count < 1 Then
				For Each sPrinter As Object In System.Drawing.Printing.PrinterSettings.InstalledPrinters
					m_installedPrinters.Add(CStr(sPrinter))
				Next
			End If
		Catch ex As Exception

		End Try
		Return m_installedPrinters
	End Function
End Class

Friend Class CIntalledPrinters_RF
	Inherits CIntalledPrinters

	Private m_sDefaultPrinter As String = Nothing
	Private m_installedPrinters As New List(Of String)

	''' <summary>
	''' On an exception, Nothing is returned but any previously cached name stays in the field.
	''' </summary>
	Public Overrides Function GetDefaultPrinterName(ByVal bStartNewSession As Boolean) As String
		If String.IsNullOrEmpty(m_sDefaultPrinter) Or bStartNewSession Then
			Try
				Using printServer = New System.Printing.LocalPrintServer()
					m_sDefaultPrinter = System.Printing.LocalPrintServer.GetDefaultPrintQueue.FullName
				End Using
			Catch ex As Exception
				Return Nothing
			End Try
		End If
		Return m_sDefaultPrinter
	End Function

	Public Overrides Function GetInstalledPrinters(ByVal bStartNewSession As Boolean) As List(Of String)
		If bStartNewSession Then
			m_installedPrinters.Clear()
		End If
		If m_installedPrinters.Count < 1 Then
			Try
				Using printServer As New System.Printing.PrintServer
					' Includes both local queues and connected network queues, listed by their
					' full names.
					Dim printQueues As System.Printing.PrintQueueCollection = printServer.GetPrintQueues(New System.Printing.EnumeratedPrintQueueTypes() {System.Printing.EnumeratedPrintQueueTypes.Local, System.Printing.EnumeratedPrintQueueTypes.Connections})
					For Each printer As System.Printing.PrintQueue In printQueues
						m_installedPrinters.Add(printer.FullName)
					Next
				End Using
			Catch ex As Exception
			End Try
		End If
		Return m_installedPrinters
	End Function
End Class
