' Drives Excel through late-bound COM to count pages, convert, print and read file lists out of
' worksheet tables. Each public entry point stores the loading settings and passes a worker method
' to ProcessFile. ProcessFile makes sure a default printer exists, reuses or creates the one Excel
' instance kept in m_COMSrv, opens the document (trying each password), runs the worker and closes
' the document in every case. The workers choose sheets from the XLS.WorksheetNames setting:
' "*all*", "*default*" (the active sheet) or explicit sheet names. Creating the server switches
' the thread culture to en-US, and Dispose restores it, quits Excel and releases the COM
' references.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Imports Microsoft.Win32

Imports ITaskProc
Imports Utils
Imports CaldaZa.CCOMHelper

Partial Class CExcelHelper
  Implements IDisposable

  ''' <summary>
  ''' ProgID handed to CreateObject whenever ProcessFile finds no live server through Ping.
  ''' </summary>
  Private Const m_sCOMServerID As String = "Excel.Application"

  ''' <summary>
  ''' The single Excel instance, created lazily by ProcessFile and reused by every later call until
  ''' Dispose releases it.
  ''' </summary>
  Private m_COMSrv As Object = Nothing
  Private m_sLogFilePath As String = Nothing
  ''' <summary>
  ''' Read by ActivateDocument, which turns it into a count of roughly one-second retries.
  ''' </summary>
  Private m_nTimeoutInMilliseconds As Integer = 0
  ''' <summary>
  ''' Culture the thread had before the first CreateCOMServer call. It is captured only once, so
  ''' recreating the server never overwrites it with en-US.
  ''' </summary>
  Private m_oldCI As System.Globalization.CultureInfo = Nothing
  ''' <summary>
  ''' Replaced by every public entry point before ProcessFile runs. HideMainWindow, the page-setup
  ''' code and the sheet-selection logic all read it, so it must be set before a server is created.
  ''' </summary>
  Private m_LoadingSettings As CLoadingSettings = Nothing
  ''' <summary>
  ''' Used only by DoExport, to merge the per-sheet PDFs into one file.
  ''' </summary>
  Private m_PDFHelper As CHelperBase = Nothing
  Private m_PrintersAbilities As CPrintersAbilities = Nothing

  ''' <summary>
  ''' Teardown order matters: the culture is restored first, then the workbooks are closed and
  ''' released before Quit, and the server reference goes last. Each stage has its own Try, so a
  ''' failure in one stage still lets the later ones run.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      If Not IsNothing(m_oldCI) Then
        Threading.Thread.CurrentThread.CurrentCulture = m_oldCI
      End If
    Catch ex As Exception
    End Try
    If Not IsNothing(m_COMSrv) Then
      Try
        ' The Workbooks collection is itself a COM object, so it gets an explicit final release.
        Dim workBooks As Object = m_COMSrv.Workbooks
        If ValidateObject(workBooks) Then
          workBooks.Close()
          Marshal.FinalReleaseComObject(workBooks)
          ' The collect and finalizer wait let runtime wrappers that are no longer referenced drop
          ' their COM references before Quit is sent.
          GC.Collect()
          GC.WaitForPendingFinalizers()
        End If
        m_COMSrv.Quit()
      Catch ex As Exception
      End Try
      Try
        ' Runs even when Quit threw, so the reference held in m_COMSrv is still handed to
        ' ReleaseCOMServer.
        ReleaseCOMServer(m_COMSrv)
      Catch ex As Exception
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Only copies settings and collaborators. No Excel instance exists until the first ProcessFile
  ''' call.
  ''' </summary>
  Sub New(ByVal gs As CGlobalSettings, ByVal pdfHelper As CHelperBase, ByVal pa As CPrintersAbilities)
    m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
    m_sLogFilePath = gs.m_sLogFilePath
    m_PDFHelper = pdfHelper
    m_PrintersAbilities = pa
  End Sub

  ''' <summary>
  ''' Liveness probe: a late-bound read of the Visible property. Any exception, for example from a
  ''' server process that has gone away, counts as lost.
  ''' </summary>
  Private Function Ping(ByVal appServer As Object) As Boolean
    If IsNothing(appServer) Then
      Return False
    End If
    Try
      appServer.Visible()
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  Private Sub HideMainWindow(ByVal appServer As Object)
    Try
      ' Reads m_LoadingSettings, so this works only after a public entry point has assigned it.
      ' Otherwise the exception is swallowed and the window state is left as Excel created it.
      If m_LoadingSettings.GetValue("XLS.HideMainWnd") Then
        appServer.Visible = False
      Else
        CWINAPI.ShowWindow(New IntPtr(CInt(appServer.Hwnd)), 6)
        appServer.Visible = True
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Keeps the major number from the Version string. For example, "14.0": IndexOfAny finds the dot
  ''' at position 2, Substring(0, 2) gives "14", and the result is 14. A string with no comma or dot
  ''' makes Substring throw; the Try in CreateCOMServer then skips the version-dependent settings.
  ''' </summary>
  Private Function GetAppVersionInternal(ByVal appServer As Object) As Integer
    If IsNothing(appServer) Then
      Return -1
    End If
    Dim pos As Object = appServer.Version.IndexOfAny(New Char() {","c, "."c})
    Dim strAppVersion As Object = appServer.Version.Substring(0, pos)
    Return Convert.ToInt32(strAppVersion)
  End Function

  ''' <summary>
  ''' Writes 0 into the FileBlock values of the current user's Office security key for this Excel
  ''' version. For Version "14.0" the key is Software\Microsoft\Office\14.0\Excel\Security. It
  ''' returns False without writing anything if the Security key does not already exist, but it
  ''' creates FileBlock when that subkey is missing.
  ''' </summary>
  Public Function UnblockExcelFilesProcessing(ByVal appVer As Version) As Boolean
    ' http://support.microsoft.com/kb/924177/ru
    ' 0 = Allow the file to open
    ' 1 = Do not open
    ' 2 = Open in Protected View
    Dim regKeySec As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & appVer.Major.ToString & "." & appVer.Minor.ToString & "\Excel\Security", True)
    If IsNothing(regKeySec) Then
      Return False
    End If
    ' Both keys are closed on every path that opened them, including this failure path.
    Dim regKeySecFB As RegistryKey = regKeySec.CreateSubKey("FileBlock", RegistryKeyPermissionCheck.ReadWriteSubTree)
    If IsNothing(regKeySecFB) Then
      regKeySec.Close()
      Return False
    End If
    regKeySecFB.SetValue("XL2Macros", 0)
    regKeySecFB.SetValue("XL2Worksheets", 0)
    regKeySecFB.SetValue("XL3Macros", 0)
    regKeySecFB.SetValue("XL3Worksheets", 0)
    regKeySecFB.SetValue("XL4Macros", 0)
    regKeySecFB.SetValue("XL4Workbooks", 0)
    regKeySecFB.SetValue("XL4Worksheets", 0)
    regKeySecFB.Close()
    regKeySec.Close()
    Return True
  End Function

  ''' <summary>
  ''' Sets DisableMergeInstance to 1 in the version's Excel\Options key. Unlike the FileBlock case,
  ''' nothing is created, so a missing Options key simply returns False.
  ''' </summary>
  Public Function UnlockMultipleInstancesUsage(ByVal appVer As Version) As Boolean
    ' http://msdn.microsoft.com/en-us/library/windows/desktop/ms681381(v=vs.85).aspx
    ' Command line for Excel.exe
    ' [path]excel [[/e | /t]] /m{Macro} "file" /p\"path\" [/x] [/r] [/n]
    'http://stackoverflow.com/questions/4823427/building-the-command-string-for-outlook-via-automation
    'http://support.microsoft.com/kb/832424/ru
    'http://stackoverflow.com/questions/100349/are-there-any-drawbacks-to-enabling-multiple-instances-of-excel-outlook
    Dim regKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & appVer.Major.ToString & "." & appVer.Minor.ToString & "\Excel\Options", True)
    If IsNothing(regKey) Then
      Return False
    End If
    regKey.SetValue("DisableMergeInstance", 1, RegistryValueKind.DWord)
    regKey.Close()
    Return True
  End Function

  ''' <summary>
  ''' On success appServer holds a configured instance. On failure it stays Nothing and
  ''' RC.COMServerCreationFailed comes back, which ProcessFile turns into bCanTryAnotherHelper.
  ''' </summary>
  Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As RC
    appServer = Nothing
    Try
      If IsNothing(m_oldCI) Then m_oldCI = Threading.Thread.CurrentThread.CurrentCulture
      ' The culture switch happens before any late-bound call. It stays in effect for the thread,
      ' and only Dispose restores m_oldCI.
      Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
    Catch ex As Exception
    End Try
    Try
      appServer = CreateObject(sCOMServerID)
    Catch ex As Exception
      Return RC.COMServerCreationFailed
    End Try

    ' The window is hidden or shown before the other properties are set. This relies on
    ' m_LoadingSettings already being assigned.
    HideMainWindow(appServer)
    ' All of these setters share one Try, so if one of them throws, the ones after it are skipped
    ' without notice.
    Try
      appServer.UserControl = True
      appServer.Interactive = False
      appServer.AskToUpdateLinks = False
      appServer.DisplayAlerts = False
      appServer.EnableLargeOperationAlert = False
      appServer.AlertBeforeOverwriting = False
      appServer.FeatureInstall = msoFeatureInstallNone
    Catch ex As Exception
    End Try

    Try
      Dim nAppVer As Integer = GetAppVersionInternal(appServer)
      ' These two properties are set only when the major version is 14 or higher. A version read
      ' failure skips them through the surrounding Try.
      If nAppVer >= 14 Then
        appServer.AutomationSecurity = msoAutomationSecurityForceDisable
        appServer.FileValidation = msoFileValidationSkip
      End If
    Catch ex As Exception
    End Try

    ' Both registry helpers are best effort: their Boolean results and any exceptions are ignored,
    ' and creation still returns RC.Ok.
    Try
      UnblockExcelFilesProcessing(New Version(appServer.Version))
    Catch ex As Exception
    End Try
    Try
      UnlockMultipleInstancesUsage(New Version(appServer.Version))
    Catch ex As Exception
    End Try

    Return RC.Ok
  End Function

  ''' <summary>
  ''' Single activation attempt. Exceptions become False and are written only to the console, not to
  ''' the log file.
  ''' </summary>
  Private Function TryActivate(ByVal excelDoc As Object) As Boolean
    Try
      excelDoc.Activate()
    Catch ex As Exception
      Console.WriteLine("TryActivate() failed. Exception message: " & ex.Message)
      Return False
    End Try
    Console.WriteLine("TryActivate() succeed")
    Return True
  End Function

  ''' <summary>
  ''' Polls Activate about once a second. With 5000 ms the budget is 5: after the sixth failed
  ''' attempt nTimeout reaches 6, which is greater than 5, and PluginTimeout is returned. A timeout
  ''' of 0 allows exactly one attempt.
  ''' </summary>
  Private Function ActivateDocument(ByVal excelDoc As Object) As RC
    Dim nTimeout As Integer = 0
    ' Math.Round uses banker's rounding, so 2500 ms gives 2.5, which rounds to 2, while 3500 ms
    ' rounds to 4.
    Dim nTotalTimeoutInSeconds As Integer = CInt(Math.Round(m_nTimeoutInMilliseconds / 1000))
    Do While True
      If TryActivate(excelDoc) Then
        Exit Do
      End If
      nTimeout += 1
      If nTimeout > nTotalTimeoutInSeconds Then
        Return RC.PluginTimeout
      End If
      ' The server is checked between attempts, so a crashed Excel is reported as COMServerLost
      ' instead of using up the whole timeout.
      If Not Ping(m_COMSrv) Then
        Return RC.COMServerLost
      End If
      Threading.Thread.Sleep(1000)
    Loop
    Return RC.Ok
  End Function

  ''' <summary>
  ''' Opens the file read-only, without updating links, with IgnoreReadOnlyRecommended True and
  ''' AddToMru False. The password argument is the fifth positional parameter of Workbooks.Open.
  ''' </summary>
  Private Function OpenEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String)) As Object
    Debug.Print("OpenEncriptedFile() entry")
    ' A Nothing or empty password set means one plain open with no password. Its exceptions go
    ' straight to OpenFile.
    If IsNothing(saPassword) OrElse (Not saPassword.Any()) Then
      Return m_COMSrv.Workbooks.Open(sFile, False, True, , , , True, , , , , , False)
    Else
      Dim ce As COMException = Nothing
      ' A HashSet has no defined order, so the order in which passwords are tried is not fixed.
      For Each sPassword As String In saPassword
        Try
          Return m_COMSrv.Workbooks.Open(sFile, False, True, , sPassword, , True, , , , , , False)
        Catch exCOM As COMException
          ce = exCOM
          ' In practice every COMException moves on to the next password. A non-COM exception
          ' leaves the loop and the method at once.
          If &H800A03EC = ce.ErrorCode Then
            Continue For
          End If
        End Try
      Next
      ' Reached only after every password has failed. The last COMException is rethrown so that
      ' OpenFile can map its error code.
      Throw ce
    End If
  End Function

  ''' <summary>
  ''' On RC.Ok, excelDoc is an opened and activated workbook that the caller must close. On a
  ''' timeout the document is closed here, because ProcessFile does not close anything after a
  ''' failed open.
  ''' </summary>
  Private Function OpenFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef excelDoc As Object) As RC
    Debug.Print("OpenFile() entry")
    Try
      Dim sFileExt As String = CFileTools.GetFileExt(sFile).ToLower()
      ' CSV files go through OpenText, which does not return the workbook. The code then takes
      ' Workbooks.Item(1), which assumes the CSV is the first open workbook in this instance.
      If sFileExt = ".csv" Then
        m_COMSrv.Workbooks.OpenText(sFile, , , , , , , , , , , , , , , , , True)
        If m_COMSrv.Workbooks.Count > 0 Then
          excelDoc = m_COMSrv.Workbooks.Item(1)
        End If
      Else
        excelDoc = OpenEncriptedFile(sFile, saPassword)
      End If
      ' Covers the CSV path where no workbook appeared, and any open that returned nothing usable.
      If Not ValidateObject(excelDoc) Then
        Return RC.BadOpen
      End If
      Dim aRet As RC = ActivateDocument(excelDoc)
      ' Only a timeout closes the document here. After COMServerLost it is left as is, since the
      ' server behind it is already unreachable.
      If RC.PluginTimeout = aRet Then
        Try
          CloseDoc(excelDoc)
        Catch ex As Exception
        End Try
      End If
      Return aRet
    Catch exCOM As COMException
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.OpenFile('" & sFile & "') throws an exception: '" & exCOM.Message & "'")
      ' The same code that sends OpenEncriptedFile on to the next password is reported here as
      ' NeedsPassword. Any other COM error is BadOpen, and non-COM exceptions reach ProcessFile's
      ' caller.
      If &H800A03EC = exCOM.ErrorCode Then
        Return RC.NeedsPassword
      End If
      Return RC.BadOpen
    End Try
  End Function

  ''' <summary>
  ''' ByRef, so the caller's variable is cleared after a successful release. If the release throws,
  ''' the reference is left set.
  ''' </summary>
  Private Sub CloseDoc(ByRef excelDoc As Object)
    If Not ValidateObject(excelDoc) Then
      Return
    End If
    Try
      ' Marking the workbook saved and passing False to Close discards changes without a prompt.
      ' The export and page-setup code does modify sheets, and these changes must not reach the
      ' source file.
      excelDoc.Saved = True
      excelDoc.Close(False)
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
    End Try
    Try
      ' The two Try blocks are separate, so a failed Close still gets the reference released and
      ' the collection forced.
      Marshal.FinalReleaseComObject(excelDoc)
      GC.Collect()
      GC.WaitForPendingFinalizers()
      excelDoc = Nothing
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
    End Try
  End Sub

  ''' <summary>
  ''' Shared pipeline for all four public operations: printer check, server check, open, worker,
  ''' close. Failures before the worker runs set bCanTryAnotherHelper. An exception thrown by the
  ''' worker still closes the document and then propagates.
  ''' </summary>
  Private Function ProcessFile(ByRef dataExchange As CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.ProcessFile() entry")
    Dim nRet As RC = RC.InternalError
    ' File-list extraction needs no printer, so only the other request types make sure a default
    ' printer exists. The later page setup and page counting in this class use the default
    ' printer's name.
    If Not dataExchange.GetType() Is GetType(GetList_DataExchange) Then
      Dim sDefaultPrinterName As String = m_PrintersAbilities.GetDefaultPrinterName(dataExchange.bStartNewPrintSession)
      CLogging.SpannedMsgToLog(m_sLogFilePath, "GetDefaultPrinterName() = " & sDefaultPrinterName)
      ' Without a default printer, the first installed printer that ValidatePrinter accepts
      ' becomes the default. An empty printer list aborts with RC.Error. If no printer validates,
      ' processing continues without one.
      If sDefaultPrinterName Is Nothing OrElse sDefaultPrinterName.Length = 0 Then
        Dim prnList As List(Of String) = m_PrintersAbilities.GetInstalledPrinters(False)
        CLogging.SpannedMsgToLog(m_sLogFilePath, "prnList.Count() = " & prnList?.Count.ToString())
        If Not prnList.Any() Then
          Return RC.Error
        End If
        For Each item In prnList
          CLogging.SpannedMsgToLog(m_sLogFilePath, "item = " & item)
          If m_PrintersAbilities.ValidatePrinter(item) Then
            CLogging.SpannedMsgToLog(m_sLogFilePath, "attempt to call SetDefaultPrinter('" & item & "')")
            m_PrintersAbilities.SetDefaultPrinter(item)
            Exit For
          End If
        Next
      End If
    End If
    ' The server is created only when Ping fails, so an existing instance is reused for the next
    ' file.
    If Not Ping(m_COMSrv) Then
      nRet = CreateCOMServer(m_sCOMServerID, m_COMSrv)
      If RC.Ok <> nRet Then
        dataExchange.bCanTryAnotherHelper = True
        Return nRet
      End If
    End If
    Dim excelDoc As Object = Nothing
    nRet = OpenFile(dataExchange.sFile, dataExchange.saPassword, excelDoc)
    If RC.Ok <> nRet Then
      dataExchange.bCanTryAnotherHelper = True
      Return nRet
    End If

    ' Finally makes sure the workbook is closed even if the worker throws. Only the close's own
    ' exceptions are swallowed.
    Try
      nRet = fpf.Invoke(excelDoc, dataExchange)
    Finally
      Try
        CloseDoc(excelDoc)
      Catch ex As Exception
      End Try
    End Try
    Return nRet
  End Function

  ''' <summary>
  ''' Worker for CalculateTotalPagesQuantity. "*all*" is checked before "*default*", so a list
  ''' containing both counts every sheet. Any exception is logged and becomes RC.InternalError.
  ''' </summary>
  Private Function CalculateTotalPagesQuantity(ByRef excelDoc As Object, ByRef dataExchange As GetInfo_DataExchange) As RC
    Try
      Dim lstWorksheetNames As List(Of String) = m_LoadingSettings.GetValue("XLS.WorksheetNames")
      Dim nTotalWorkSheets As Integer = excelDoc.Worksheets.Count
      ' The "*all*" branch adds the count of every worksheet, hidden ones included, to whatever
      ' nPages already holds.
      If FindStringInList(lstWorksheetNames, "*all*") Then
        For index As Integer = 1 To nTotalWorkSheets
          dataExchange.nPages += CCommon.CalculateTotalPagesQuantity(excelDoc.Worksheets(index).PageSetup.Pages.Count, dataExchange.sPageRange, 1, False)
        Next
        Return RC.Ok
      ElseIf FindStringInList(lstWorksheetNames, "*default*") Then
        ' Unlike the other branches, this one assigns nPages instead of adding to it.
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(excelDoc.ActiveSheet.PageSetup.Pages.Count, dataExchange.sPageRange, 1, False)
        Return RC.Ok
      Else
        ' Explicit names are matched case-insensitively. A name that matches no sheet adds
        ' nothing, and the result is still RC.Ok.
        For index As Integer = 1 To nTotalWorkSheets
          If FindStringInList(lstWorksheetNames, excelDoc.Worksheets(index).name) Then
            dataExchange.nPages += CCommon.CalculateTotalPagesQuantity(excelDoc.Worksheets(index).PageSetup.Pages.Count, dataExchange.sPageRange, 1, False)
          End If
        Next
      End If
      Return RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
    End Try
    Return RC.InternalError
  End Function

  ''' <summary>
  ''' Case-insensitive by default. For example, a list {"Sales", "*ALL*"} matches "*all*".
  ''' String.Compare with a Boolean uses the current culture, which is en-US once the server exists.
  ''' </summary>
  Public Shared Function FindStringInList(ByVal lst As List(Of String),
  ByVal str As String, Optional ByVal bIgnoreCase As Boolean = True) As Boolean
    ' Or evaluates both checks, which is harmless here because IsNothing has no side effects. A
    ' Nothing list or string gives False.
    If IsNothing(lst) Or IsNothing(str) Then
      Return False
    End If
    If Not lst.Any() Then
      Return False
    End If
    For Each psz As String In lst
      If String.Compare(psz, str, bIgnoreCase) = 0 Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Exports ws, which may also be the whole workbook (DoExport passes excelDoc), as PDF or XPS.
  ''' The pair 0 and -1 stands for "no page limits". Only the first range in the adopted page range
  ''' is used, so a range such as "1-2,5" exports a single span.
  ''' </summary>
  Private Sub MyExportAsFixedFormat(ByVal ws As Object, ByVal outFileType As Integer, ByVal sOutFile As String, ByVal nQual As Integer, ByVal sPageRange As String)
    Dim nPageFrom As Integer = 0
    Dim nPageTo As Integer = -1
    ' The comparison ignores case, so "ALL" or "All" also skips range handling entirely.
    If String.Compare(sPageRange, "all", True) <> 0 Then
      Dim nMaxPages As Integer = 9999
      Try
        ' If the page count cannot be read, for example when a workbook is passed, the upper bound
        ' stays 9999.
        nMaxPages = ws.PageSetup.Pages.Count
      Catch ex As Exception
      End Try
      ' Clamps the requested range to nMaxPages and applies the SkipRepeatedPages setting. If the
      ' collection ends up empty, the 0 and -1 defaults keep the export whole.
      Dim sRange As String = CCommon.GetAdoptedPageRange(sPageRange, nMaxPages, 1, m_LoadingSettings.GetValue("SkipRepeatedPages"))
      Dim rangesCollection As New CRangesCollection()
      rangesCollection.Add(sRange)
      If rangesCollection.GetItemsQuantity() > 0 Then
        ' If the first range comes out as 2 and 3, the export below passes From 2 and To 3.
        Dim range As CRange = rangesCollection.GeItem(0)
        nPageFrom = range.m_nFirst
        nPageTo = range.m_nLast
      End If
    End If
    ' The whole-document call leaves From and To out instead of passing 0 and -1.
    If 0 <= nPageFrom And -1 = nPageTo Then
      ' The positional arguments are Type, Filename, Quality, IncludeDocProperties True,
      ' IgnorePrintAreas False, From, To and OpenAfterPublish False.
      ws.ExportAsFixedFormat(outFileType, sOutFile, nQual, True, False, , , False)
      Return
    End If
    ws.ExportAsFixedFormat(outFileType, sOutFile, nQual, True, False, nPageFrom, nPageTo, False)
  End Sub

  ''' <summary>
  ''' A sheet with no previous sheet (the first one) is copied to the end of the workbook, exported
  ''' from the copy, and the copy is deleted. Any other sheet is exported directly. Export failures
  ''' become RC.FileConvertingFailed.
  ''' </summary>
  Private Function DoExportWorkSheet(ByVal excelDoc As Object, _
                                     ByVal ws As Object, _
                                     ByVal outFileType As Integer, _
                                     ByVal sOutFile As String, _
                                     ByVal nQual As Integer, _
                                     ByVal sPageRange As String) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.DoExportWorkSheet() entry")
    If IsNothing(excelDoc) Or IsNothing(ws) Or String.IsNullOrEmpty(sOutFile) Then
      Return RC.InvalidParameter
    End If
    If IsNothing(ws.Previous) Then
      Dim lTotaltWorkSheets As Object = excelDoc.Worksheets.Count
      Try
        ' The copy is placed after the current last sheet, so with 3 worksheets it becomes
        ' Worksheets(4), which the next line reads.
        ws.Copy(, excelDoc.Worksheets(lTotaltWorkSheets))
        Dim ws2Export As Object = excelDoc.Worksheets(lTotaltWorkSheets + 1)
        MyExportAsFixedFormat(ws2Export, outFileType, sOutFile, nQual, sPageRange)
        ' The temporary copy is deleted so it does not remain in the open workbook for later
        ' sheets or later workers. Close(False) in CloseDoc keeps it out of the file on disk in
        ' any case.
        ws2Export.Delete()
        Return RC.Ok
      Catch ex As Exception
        CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.DoExportWorkSheet() throws an exception: '" & ex.Message & "'")
      End Try
      ' If the copy path fails, the sheet is exported directly. Export errors are logged and
      ' returned as a conversion error.
      Try
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.DoExportWorkSheet() - attempt to export without copying worksheet")
        MyExportAsFixedFormat(ws, outFileType, sOutFile, nQual, sPageRange)
      Catch ex As Exception
        CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.DoExportWorkSheet() throws an exception: '" & ex.Message & "'")
        Return RC.FileConvertingFailed
      End Try
    Else
      Try
        MyExportAsFixedFormat(ws, outFileType, sOutFile, nQual, sPageRange)
      Catch ex As Exception
        CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.DoExportWorkSheet() throws an exception: '" & ex.Message & "'")
        Return RC.FileConvertingFailed
      End Try
    End If
    Return RC.Ok
  End Function

  ''' <summary>
  ''' Writes PDF or XPS files and appends one CFileData per output to saOutFilesList. When
  ''' GenerateFilePath signals a skip, a zero-length entry is recorded instead. The mode comes from
  ''' XLS.WorksheetNames, checked in this order: "*default*", explicit names, "*all*" per sheet,
  ''' then "*all*" as one workbook.
  ''' </summary>
  Private Function DoExport(ByVal excelDoc As Object, ByRef dataExchange As Convert_DataExchange, ByVal outFileType As Integer, ByVal sOutFileExt As String) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport() entry")
    Dim nRet As RC = RC.InternalError
    Dim sOutFile As String = Nothing
    Dim lstWorksheetNames As List(Of String) = m_LoadingSettings.GetValue("XLS.WorksheetNames")
    Dim bSplitWorksheets As Boolean = m_LoadingSettings.GetValue("XLS.SplitWorksheets")
    Dim sPrinterName As String = m_PrintersAbilities.GetDefaultPrinterName(False)
    ' The settings values are converted with CInt before they are used as the scale-mode enum and
    ' the zoom percent.
    Dim nExportScaleMode As EScaleMode = CInt(m_LoadingSettings.GetValue("XLS.ExportScaleMode"))
    Dim nExportZoomPercent As Integer = CInt(m_LoadingSettings.GetValue("XLS.ExportZoomPercent"))
    ' -2 falls outside ChangeWSPageSetup's -1 and >= 0 cases, so exports keep each sheet's own
    ' paper size.
    Dim nPaperSizeID As Integer = -2 'default
    ' With AsInDocument the orientation is left alone. With Color, BlackAndWhite is set to False.
    Dim pageOrientation As EPageOrientation = EPageOrientation.AsInDocument
    Dim prnColorMode As EPrinterColorMode = EPrinterColorMode.Color
    Dim nQual As Integer = 0
    ' This branch exports only the active sheet and returns, unless an exception is thrown. In
    ' that case the exception is logged and control falls through to the name-based branches
    ' below.
    If FindStringInList(lstWorksheetNames, "*default*") Then
      CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport() attempts to process worksheet '" + excelDoc.ActiveSheet.Name + "'")
      ' When GenerateFilePath returns False, the export is skipped and a zero-length entry still
      ' records the planned path, and the result counts as success.
      If Not CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                                             dataExchange.sFile,
                                                             sOutFileExt,
                                                             0,
                                                             dataExchange.SaveSettings.sOutFolder,
                                                             0,
                                                             excelDoc.ActiveSheet.Name),
                                      m_sLogFilePath,
                                      dataExchange.mw,
                                      sOutFile, CFileTools.m_nMaxPathLen) Then
        dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
        Return RC.Ok
      End If
      Try
        ChangeWSPageSetup(excelDoc.ActiveSheet,
                          sPrinterName,
                          nPaperSizeID,
                          pageOrientation,
                          nExportScaleMode,
                          nExportZoomPercent,
                          prnColorMode)
        nRet = DoExportWorkSheet(excelDoc, _
                                 excelDoc.ActiveSheet, _
                                 outFileType, _
                                 sOutFile, _
                                 nQual, _
                                 dataExchange.SaveSettings.sPageRange)
        If RC.Ok = nRet Then
          dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
        End If
        Return nRet
      Catch ex As Exception
        CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      End Try
    End If
    ' Explicit names: each matching sheet gets its own file named after the sheet. nRet keeps the
    ' result of the last matching sheet and stays RC.InternalError when no sheet matches.
    If Not FindStringInList(lstWorksheetNames, "*all*") Then ' not all worksheets
      For Each ws In excelDoc.Worksheets
        If FindStringInList(lstWorksheetNames, ws.Name) Then
          CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport() attempts to process worksheet '" + ws.Name + "'")
          If Not CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, _
                                                                 dataExchange.sFile, _
                                                                 sOutFileExt,
                                                                 0,
                                                                 dataExchange.SaveSettings.sOutFolder,
                                                                 0,
                                                                 ws.Name),
                                          m_sLogFilePath, _
                                          dataExchange.mw, _
                                          sOutFile, CFileTools.m_nMaxPathLen) Then
            dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            ' A skipped sheet counts as success for nRet, just as a completed export does.
            nRet = RC.Ok
            Continue For
          End If
          Try
            ChangeWSPageSetup(ws,
                              sPrinterName,
                              nPaperSizeID,
                              pageOrientation,
                              nExportScaleMode,
                              nExportZoomPercent,
                              prnColorMode)
            nRet = DoExportWorkSheet(excelDoc, _
                                     ws, _
                                     outFileType, _
                                     sOutFile, _
                                     nQual, _
                                     dataExchange.SaveSettings.sPageRange)
            If RC.Ok = nRet Then
              dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
            End If
          Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
          End Try
        End If
      Next
      ' With splitting off and more than one entry, zero-length skipped ones included, the
      ' per-sheet files are merged. For example, matching sheets "Sales" and "Costs" give two
      ' files that become one.
      If Not bSplitWorksheets And (dataExchange.saOutFilesList.Count > 1) Then
        ' The merge writes a single file named after the source file ({srcfilename}.{dstfileext})
        ' in the same output folder. It always creates a new file instead of overwriting.
        Dim pdfcd As New Combine_DataExchange() With {
              .helperID = EHelperID.PatagamesPdfium,
              .sFile = dataExchange.sFile,
              .mw = dataExchange.mw.Clone(),
              .SaveSettings = New CPDFSaveSettings() With {
                .sPageRange = "all",
                .sOutFolder = dataExchange.SaveSettings.sOutFolder,
                .nOverwriteExistingFile = ExistingFileActions.CreateNewFile}
            }
        pdfcd.mw.outFileNameTemplate = "{srcfilename}.{dstfileext}"
        Dim lstFiles As New List(Of String)
        For Each fd As CFileData In dataExchange.saOutFilesList
          lstFiles.Add(fd.m_sFileName)
        Next
        pdfcd.saFilesList = lstFiles.ToArray()
        ' Only a successful merge deletes the per-sheet files and replaces the output list with
        ' the merged result. A failed merge leaves the separate files and returns the merge's
        ' code.
        nRet = m_PDFHelper.CombineFilesList(pdfcd, m_LoadingSettings)
        If RC.Ok = nRet Then
          For Each sFile In lstFiles
            CFileTools.RemoveFile(sFile)
          Next
          dataExchange.saOutFilesList.Clear()
          dataExchange.saOutFilesList = pdfcd.saOutFilesList
        End If
      End If
      Return nRet
    End If
    ' "*all*" with splitting on gives one file per visible sheet. The return value again comes
    ' from the last sheet processed, or stays RC.InternalError if every sheet is hidden.
    If bSplitWorksheets Then
      For Each ws In excelDoc.Worksheets
        If -1 = ws.Visible Then ' is not hidden
          CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport() attempts to process worksheet '" + ws.Name + "'")
          If Not CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, _
                                                                 dataExchange.sFile, _
                                                                 sOutFileExt,
                                                                 0,
                                                                 dataExchange.SaveSettings.sOutFolder,
                                                                 0,
                                                                 ws.Name),
                                          m_sLogFilePath, _
                                          dataExchange.mw, _
                                          sOutFile, CFileTools.m_nMaxPathLen) Then
            dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            nRet = RC.Ok
            Continue For
          End If
          Try
            ChangeWSPageSetup(ws,
                              sPrinterName,
                              nPaperSizeID,
                              pageOrientation,
                              nExportScaleMode,
                              nExportZoomPercent,
                              prnColorMode)
            nRet = DoExportWorkSheet(excelDoc, _
                                     ws, _
                                     outFileType, _
                                     sOutFile, _
                                     nQual, _
                                     dataExchange.SaveSettings.sPageRange)
            If RC.Ok = nRet Then
              dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
            End If
          Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
          End Try
        End If
      Next
      Return nRet
    End If
    ' "*all*" without splitting exports the whole workbook as one file. This branch has no local
    ' Try, so export exceptions reach ConvertFileInternal and become RC.FileConvertingFailed.
    If CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, _
                                                       dataExchange.sFile, _
                                                       sOutFileExt,
                                                       0,
                                                       dataExchange.SaveSettings.sOutFolder,
                                                       0,
                                                       ""), _
                                m_sLogFilePath, _
                                dataExchange.mw, _
                                sOutFile, CFileTools.m_nMaxPathLen) Then
      ' The page setup is applied to every visible sheet before the workbook is exported.
      ChangeWBPageSetup(excelDoc,
                        sPrinterName,
                        nPaperSizeID,
                        pageOrientation,
                        nExportScaleMode,
                        nExportZoomPercent,
                        prnColorMode)
      MyExportAsFixedFormat(excelDoc, outFileType, sOutFile, nQual, dataExchange.SaveSettings.sPageRange)
      dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
    Else
      dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
    End If
    Return RC.Ok
  End Function

  ''' <summary>
  ''' Writes the whole workbook in another format through SaveAs. If GenerateFilePath declines the
  ''' path, a zero-length entry is recorded and nothing is saved. SaveAs exceptions reach
  ''' ConvertFileInternal's handler.
  ''' </summary>
  Private Function DoSaveAs(ByVal excelDoc As Object, ByRef dataExchange As Convert_DataExchange, ByVal outFileType As Integer, ByVal sOutFileExt As String) As RC
    Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, 0,
                                      dataExchange.SaveSettings.sOutFolder, 0, "")
    Dim sOutFile As String = Nothing
    If CCommon.GenerateFilePath(pgi,
                                m_sLogFilePath, _
                                dataExchange.mw, _
                                sOutFile, CFileTools.m_nMaxPathLen) Then
      excelDoc.SaveAs(sOutFile, outFileType)
      dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
    Else
      dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
    End If
    Return RC.Ok
  End Function

  ''' <summary>
  ''' Worker for ConvertFile. The output format is chosen from the exact runtime type of
  ''' SaveSettings, so a derived settings type matches no case and gives RC.InternalError.
  ''' </summary>
  Private Function ConvertFileInternal(ByRef excelDoc As Object, ByRef dataExchange As Convert_DataExchange) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.ConvertFileInternal() entry")
    Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
    ' Without an extension no output path can be generated, so the method stops before touching
    ' the workbook.
    If IsNothing(sOutFileExt) Then
      Return RC.InternalError
    End If
    Try
      Select Case dataExchange.SaveSettings.GetType()
        Case GetType(CPDFSaveSettings)
          ' PDF and XPS go through ExportAsFixedFormat; XLSX and text outputs go through SaveAs
          ' instead.
          Return DoExport(excelDoc, dataExchange, xlTypePDF, sOutFileExt)
        Case GetType(CXPSSaveSettings)
          Return DoExport(excelDoc, dataExchange, xlTypeXPS, sOutFileExt)
        Case GetType(CXLSXSaveSettings)
          ' The Excel file-format value for the .xlsx workbook format, passed to SaveAs.
          Const xlOpenXMLWorkbook As Integer = 51
          Return DoSaveAs(excelDoc, dataExchange, xlOpenXMLWorkbook, sOutFileExt)
        Case GetType(CTEXTSaveSettings)
          Return DoSaveAs(excelDoc, dataExchange, xlUnicodeText, sOutFileExt)
        Case Else
      End Select
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return RC.FileConvertingFailed
    End Try
    ' Reached only for a settings type with no matching case.
    Return RC.InternalError
  End Function

  ''' <summary>
  ''' Applies ChangeWSPageSetup to every visible sheet. The Boolean result reports only whether an
  ''' exception escaped, and the callers in this class ignore it.
  ''' </summary>
  Private Function ChangeWBPageSetup(ByVal excelDoc As Object, _
                                     ByVal sPrinterName As String, _
                                     ByVal nPaperSizeID As Integer, _
                                     ByVal nPageOrientation As EPageOrientation, _
                                     ByVal nScaleMode As EScaleMode, _
                                     ByVal nZoomPercent As Integer, _
                                     ByVal nColorMode As EPrinterColorMode) As Boolean
    Try
      ' With PrintCommunication off, Excel batches the page-setup changes of all sheets instead of
      ' contacting the printer for each property. It is switched back on after the loop.
      excelDoc.Application.PrintCommunication = False
      For Each excelWorkSheet In excelDoc.Worksheets
        If -1 <> excelWorkSheet.Visible Then ' is hidden
          Continue For
        End If
        ChangeWSPageSetup(excelWorkSheet, _
                          sPrinterName, _
                          nPaperSizeID, _
                          nPageOrientation, _
                          nScaleMode, _
                          nZoomPercent, _
                          nColorMode)
      Next
      excelDoc.Application.PrintCommunication = True
    Catch ex As Exception
      CLogging.WarningMsgToLog(m_sLogFilePath, "CExcelHelper.ChangeWBPageSetup() throws an exception: '" & ex.Message & "'")
      Return False
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Applies paper, orientation, color, headings, comments and scaling to one sheet. The first two
  ''' groups each sit in their own Try, so a failing property in one group does not block the other,
  ''' and the method returns True either way.
  ''' </summary>
  Private Function ChangeWSPageSetup(ByVal ws As Object, _
                                     ByVal sPrinterName As String, _
                                     ByVal nPaperSizeID As Integer, _
                                     ByVal nPageOrientation As EPageOrientation, _
                                     ByVal nScaleMode As EScaleMode, _
                                     ByVal nZoomPercent As Integer, _
                                     ByVal nColorMode As EPrinterColorMode) As Boolean
    Debug.Print("ChangeWSPageSetup() entry")
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.ChangeWSPageSetup() entry")
    Try
      Dim pageSetup As Object = ws.PageSetup
      ' -1 and non-negative IDs are resolved through the printer's paper list, and the paper's
      ' RawKind becomes Excel's PaperSize. Any other value, such as DoExport's -2, keeps the
      ' sheet's paper size. An ID the printer cannot resolve also leaves it unchanged.
      Select Case nPaperSizeID
        Case -1, Is >= 0
          Dim ps As PaperSize = m_PrintersAbilities.GetPageSize(sPrinterName, CType(nPaperSizeID, EPaperSizeId))
          If Not IsNothing(ps) Then
            CLogging.SpannedMsgToLog(m_sLogFilePath, "New PageSize = " & ps.ToString())
            pageSetup.PaperSize = ps.RawKind
          End If
        Case Else
      End Select
      Select Case nPageOrientation
        Case EPageOrientation.Landscape
          pageSetup.Orientation = xlLandscape
        Case EPageOrientation.Portrait
          pageSetup.Orientation = xlPortrait
        Case EPageOrientation.AsInDocument
      End Select
      Select Case nColorMode
        Case EPrinterColorMode.Grayscale
          pageSetup.BlackAndWhite = True
        Case EPrinterColorMode.Color
          pageSetup.BlackAndWhite = False
        Case EPrinterColorMode.AsInPrinter
      End Select
      ' PrintHeadings is always overwritten from the settings. PrintComments is changed only when
      ' the setting differs from xlAsInDocument.
      Dim printHeadings As Object = m_LoadingSettings.GetValue("XLS.PrintHeadings")
      pageSetup.PrintHeadings = printHeadings
      Dim printComments As Object = m_LoadingSettings.GetValue("XLS.PrintComments")
      If Constants.XlPrintLocation.xlAsInDocument <> printComments Then
        pageSetup.PrintComments = printComments
      End If
      pageSetup = Nothing
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.ChangeWSPageSetup() throws an exception (1): '" & ex.Message & "'")
    End Try
    Try
      Dim pageSetup As Object = ws.PageSetup
      Select Case nScaleMode
        ' Shrink, Fit and Fill are all treated the same: Zoom is cleared and the sheet is fitted
        ' to one page wide and one page tall. Zoom must be False for the FitToPages values to
        ' apply.
        Case EScaleMode.Shrink, EScaleMode.Fit, EScaleMode.Fill
          pageSetup.Zoom = False
          pageSetup.FitToPagesWide = True
          pageSetup.FitToPagesTall = True
        ' The fit values are cleared before Zoom is set, so the fixed percentage takes effect.
        ' Other scale modes leave scaling untouched.
        Case EScaleMode.ZoomLevel
          pageSetup.FitToPagesWide = False
          pageSetup.FitToPagesTall = False
          pageSetup.Zoom = nZoomPercent
        Case Else
      End Select
      pageSetup = Nothing
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.ChangeWSPageSetup() throws an exception (2): '" & ex.Message & "'")
    End Try
    Try
      Dim pageSetup As Object = ws.PageSetup
      pageSetup = Nothing
    Catch ex As Exception
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Prints the pages of the print range (its even/odd selection and order applied) of a workbook or
  ''' a worksheet on the requested printer, one PrintOut per run of consecutive pages.
  ''' </summary>
  Private Function PrintOutPages(ByVal target As Object, ByVal nTotalPages As Integer, ByRef dataExchange As Print_DataExchange) As RC
    Dim ps As CPrintSettings = dataExchange.PrintSettings
    ' Expands sPageRange against nTotalPages into concrete page numbers, applying the even/odd
    ' selection, reverse order and SkipRepeatedPages. An empty or Nothing result means nothing in
    ' the range can be printed.
    Dim lstPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, ps.sPageRange, ps.nReverseOrder <> EPrintOrder.Direct, ps.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
    If IsNothing(lstPages) OrElse Not lstPages.Any() Then
      Return RC.EmptyRange
    End If
    Try
      ' A print error in a later run leaves the earlier runs already printed, but none of them are
      ' added to nPrintedPages.
      For Each run As CRange In GetPageRuns(lstPages)
        ' From, To, Copies, Preview, ActivePrinter, PrintToFile, Collate; AsInPrinter leaves Collate out.
        If ECollationMode.AsInPrinter = ps.nCollate Then
          target.PrintOut(run.m_nFirst, run.m_nLast, ps.nCopies, False, ps.sPrinterName, False)
        Else
          target.PrintOut(run.m_nFirst, run.m_nLast, ps.nCopies, False, ps.sPrinterName, False, ECollationMode.ByDocuments = ps.nCollate)
        End If
      Next
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.PrintOutPages('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      dataExchange.bCanTryAnotherHelper = True
      Return RC.PrintError
    End Try
    ' Counts copies too. For example, 4 pages times 2 copies adds 8 to nPrintedPages, which
    ' accumulates across sheets in one request.
    dataExchange.nPrintedPages += lstPages.Count * ps.nCopies
    Return RC.Ok
  End Function

  Private Function PrintWorkSheet(ByVal ws As Object, ByRef dataExchange As Print_DataExchange) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.PrintWorkSheet() entry")
    Dim ps As CPrintSettings = dataExchange.PrintSettings
    ' The page setup comes first: the page count depends on paper, orientation and scaling.
    ChangeWSPageSetup(ws, ps.sPrinterName, ps.nPaperSizeID, ps.nPageOrientation, ps.nScaleMode, ps.nZoomPercent, ps.nColorMode)
    Dim nTotalPages As Integer = 0
    Try
      ' A page count that cannot be read stops this sheet with RC.GetPageInfoFailed before
      ' anything is printed.
      nTotalPages = ws.PageSetup.Pages.Count
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.PrintWorkSheet('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return RC.GetPageInfoFailed
    End Try
    ' Page numbers in the range refer to this sheet's own pages.
    Return PrintOutPages(ws, nTotalPages, dataExchange)
  End Function

  Private Function PrintWorkBook(ByVal excelDoc As Object, ByRef dataExchange As Print_DataExchange) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.PrintWorkBook() entry")
    Dim ps As CPrintSettings = dataExchange.PrintSettings
    ChangeWBPageSetup(excelDoc, ps.sPrinterName, ps.nPaperSizeID, ps.nPageOrientation, ps.nScaleMode, ps.nZoomPercent, ps.nColorMode)
    ' The workbook's pages are those of its visible sheets, in sheet order.
    Dim nTotalPages As Integer = 0
    Try
      For Each ws In excelDoc.Worksheets
        If -1 = ws.Visible Then
          nTotalPages += ws.PageSetup.Pages.Count
        End If
      Next
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CExcelHelper.PrintWorkBook('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return RC.GetPageInfoFailed
    End Try
    ' PrintOut is called on the workbook with the total of all visible sheets, so page numbers in
    ' sPageRange run across the sheets.
    Return PrintOutPages(excelDoc, nTotalPages, dataExchange)
  End Function

  ''' <summary>
  ''' Worker for PrintFile. It validates the copies, the printer name and the page range, then
  ''' chooses per-sheet or whole-workbook printing. "*all*" takes precedence over "*default*", which
  ''' takes precedence over explicit names.
  ''' </summary>
  Private Function PrintFileInternal(ByRef excelDoc As Object, ByRef dataExchange As Print_DataExchange) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.PrintFileInternal() entry")
    ' Zero or negative copies are rejected before any page setup changes the workbook.
    If dataExchange.PrintSettings.nCopies < 1 Then
      CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
      Return RC.InvalidParameter
    End If
    If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
      CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: Invalid printer name")
      Return RC.InvalidParameter
    End If
    If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
      Return RC.EmptyRange
    End If
    Dim lstWorksheetNames As List(Of String) = m_LoadingSettings.GetValue("XLS.WorksheetNames")
    Dim nRet As RC = RC.Error
    ' With "*all*" and splitting on, each visible sheet is printed on its own with its own page
    ' range. The loop stops at the first failure. If every sheet is hidden, RC.Error is returned.
    If FindStringInList(lstWorksheetNames, "*all*") Then
      If m_LoadingSettings.GetValue("XLS.SplitWorksheets") Then ' print each work sheet individually
        For Each ws In excelDoc.Worksheets
          If -1 = ws.Visible Then ' is not hidden
            nRet = PrintWorkSheet(ws, dataExchange)
            If RC.Ok <> nRet Then
              Exit For
            End If
          End If
        Next
        Return nRet
      End If
      Return PrintWorkBook(excelDoc, dataExchange)
    End If
    ' Only the active sheet is printed, whatever else the list contains.
    If FindStringInList(lstWorksheetNames, "*default*") Then
      Return PrintWorkSheet(excelDoc.ActiveSheet, dataExchange)
    End If
    ' Explicit names stop at the first sheet that fails. If no sheet name matches, the initial
    ' RC.Error is returned.
    For Each ws In excelDoc.Worksheets
      If FindStringInList(lstWorksheetNames, ws.Name) Then
        nRet = PrintWorkSheet(ws, dataExchange)
        If RC.Ok <> nRet Then
          Return nRet
        End If
      End If
    Next
    Return nRet
  End Function

  ''' <summary>
  ''' Returns the key under which a header column is stored, or Nothing to ignore the column. For
  ''' example, with headers {"#File*", "Printer"}: "#FileName" matches the wildcard and gives
  ''' "#filename", and "PRINTER" equals "Printer" and gives "printer".
  ''' </summary>
  Public Shared Function ValidateTitle(ByVal sTitle As String, ByVal headers As HashSet(Of String)) As String
    If String.IsNullOrEmpty(sTitle) Then
      Return Nothing
    End If
    ' With no header filter the title is returned unchanged, without lowercasing.
    If IsNothing(headers) OrElse (Not headers.Any()) Then ' No conditions -> Any file is Ok
      Return sTitle
    End If
    For Each item In headers
      ' A wildcard match lowercases the title itself, while an exact match returns the configured
      ' header lowercased. In both cases the key casing does not depend on the cell.
      If item.Contains("*") AndAlso Logging.FileHelpers.IsWildcardMatch(sTitle, item, False) Then
        Return sTitle.ToLowerInvariant()
      End If
      If String.Equals(sTitle, item, StringComparison.InvariantCultureIgnoreCase) Then
        Return item.ToLowerInvariant()
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Reads the sheet as a table: row 1 holds the headers, and each later row becomes a dictionary
  ''' of header key to cell text. Rows are appended to filesList, which the caller shares across
  ''' sheets. The result is RC.Ok only if at least one row produced a value.
  ''' </summary>
  Private Function WorkSheet2TheList(ByVal ws As Object,
                                   ByVal dataExchange As GetList_DataExchange,
                                   ByRef filesList As List(Of Dictionary(Of String, String))) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.WorkSheet2TheList() entry")
    ' UsedRange.Count is a cell count, so a used range of one cell or none holds no
    ' header-plus-data table.
    If ws.UsedRange.Count < 2 Then ' There is not any data in cells or only one row\col contains some data
      Return RC.FileListIsEmpty
    End If
    Dim bRes As Boolean = False
    ' The loops below use these counts as positions starting at A1 in Cells.
    Dim nEndColumn As Object = ws.UsedRange.Columns.Count
    Dim nEndRow As Object = ws.UsedRange.Rows.Count
    Dim tplsList As New List(Of Tuple(Of String, Integer))
    Dim sHeader As String
    Try
      ' A failure while reading any header cell discards the whole sheet as empty.
      For iCol = 1 To nEndColumn
        sHeader = ValidateTitle(ws.Cells(1, iCol).Value2, dataExchange.headers)
        If Not String.IsNullOrEmpty(sHeader) Then
          tplsList.Add(New Tuple(Of String, Integer)(sHeader, iCol))
        End If
      Next
    Catch ex As Exception
      Return RC.FileListIsEmpty
    End Try
    If Not tplsList.Any() Then
      Return RC.FileListIsEmpty
    End If
    ' For example, with headers "File" and "Copies" (no filter) and row 2 holding "a.pdf" and an
    ' empty cell, the row gives {"File": "a.pdf"}. A row with every column empty is dropped.
    For iRow = 2 To nEndRow
      Dim dict As New Dictionary(Of String, String)
      For Each tpls As Tuple(Of String, Integer) In tplsList
        Dim sHeaderField As String = tpls.Item1
        Dim iColIndex As Integer = tpls.Item2
        If IsNothing(sHeaderField) Then
          Continue For
        End If
        Try
          ' The null-conditional reads make an empty or missing cell yield Nothing, and the next
          ' line skips it.
          Dim cell As String = ws.Cells(iRow, iColIndex)?.Value2?.ToString()
          If String.IsNullOrEmpty(cell) Then
            Continue For
          End If
          ' If two columns map to the same key, Add throws on the second one. The Catch swallows
          ' it, so the first column's value is kept.
          dict.Add(sHeaderField, cell)
        Catch ex As Exception
        End Try
      Next
      If dict.Any() Then
        filesList.Add(dict)
        bRes = True
      End If
    Next
    Return If(bRes, RC.Ok, RC.FileListIsEmpty)
  End Function

  ''' <summary>
  ''' Writes the rows as INI sections: [FileList] Items holds the row count, and each row becomes
  ''' its own section. For example, two rows give Items=2 and sections I1 and I2. An empty list
  ''' still writes Items=0. A failed save is reported as RC.InvalidParameter.
  ''' </summary>
  Public Shared Function FilesList2INI(ByVal filesList As List(Of Dictionary(Of String, String)), ByVal sINIFilePath As String) As RC
    If IsNothing(filesList) Or String.IsNullOrEmpty(sINIFilePath) Then
      Return RC.InvalidParameter
    End If
    Dim iniFile As New IniFile()
    iniFile.SetInt("FileList", "Items", filesList.Count, 0, Nothing)
    Dim nCounter As Integer = 0
    For Each dict As Dictionary(Of String, String) In filesList
      nCounter += 1
      ' Section numbers start at 1, in the order the rows were collected.
      Dim sINIKey As String = "I" + nCounter.ToString()
      For Each pair As KeyValuePair(Of String, String) In dict
        Dim sKey As String = pair.Key
        If sKey.Length > 0 Then
          ' GetChar is 1-based, so this removes a single leading "#" from the key. "#path" becomes
          ' "path".
          If GetChar(sKey, 1) = "#"c Then
            sKey = sKey.Substring(1)
          End If
        End If
        iniFile.SetString(sINIKey, sKey, pair.Value, 0)
      Next
    Next
    Return If(iniFile.SaveToFile(sINIFilePath), RC.Ok, RC.InvalidParameter)
  End Function

  ''' <summary>
  ''' Worker for GetFilesList. It gathers rows from the selected sheets into one list and writes
  ''' them to dataExchange.sINIFilePath only when the collection succeeded.
  ''' </summary>
  Private Function GetFilesListInternal(ByRef excelDoc As Object, ByRef dataExchange As GetList_DataExchange) As RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CExcelHelper.GetFilesListInternal() entry")
    Dim filesList As New List(Of Dictionary(Of String, String))
    Dim lstWorksheetNames As List(Of String) = m_LoadingSettings.GetValue("XLS.WorksheetNames")
    Dim nRet As RC = RC.Error
    ' With "*all*" the per-sheet results are ignored, and success means that any sheet contributed
    ' a row.
    If FindStringInList(lstWorksheetNames, "*all*") Then
      For Each ws In excelDoc.Worksheets
        WorkSheet2TheList(ws, dataExchange, filesList)
      Next
      ' The explicit-name branch works differently: nRet comes only from the last matching sheet,
      ' while filesList collects rows from every match. A last sheet without rows therefore gives
      ' FileListIsEmpty even if earlier sheets added rows. No match leaves RC.Error.
      nRet = If(filesList.Any(), RC.Ok, RC.FileListIsEmpty)
    ElseIf FindStringInList(lstWorksheetNames, "*default*") Then
      nRet = WorkSheet2TheList(excelDoc.ActiveSheet, dataExchange, filesList)
    Else
      For Each ws In excelDoc.Worksheets
        If FindStringInList(lstWorksheetNames, ws.Name) Then
          nRet = WorkSheet2TheList(ws, dataExchange, filesList)
        End If
      Next
    End If
    ' Nothing is written to the INI file unless collection succeeded.
    If RC.Ok <> nRet Then
      Return nRet
    End If
    Return FilesList2INI(filesList, dataExchange.sINIFilePath)
  End Function

  ''' <summary>
  ''' The settings must be assigned before ProcessFile, because server creation and the worker both
  ''' read m_LoadingSettings. AddressOf picks the private overload that takes the workbook object.
  ''' The other three public entry points below follow the same pattern with their own workers.
  ''' </summary>
  Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As RC
    m_LoadingSettings = ls
    Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
  End Function

  Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
    m_LoadingSettings = ls
    Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
  End Function

  Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As RC
    m_LoadingSettings = ls
    Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
  End Function

  Public Function GetFilesList(ByRef dataExchange As GetList_DataExchange, ByVal ls As CLoadingSettings) As RC
    m_LoadingSettings = ls
    Return ProcessFile(dataExchange, AddressOf GetFilesListInternal)
  End Function

  ''' <summary>
  ''' Tells the caller which procedures this helper handles and which source and target file types
  ''' it supports. Any procedure not listed gives RC.NotImplemented.
  ''' </summary>
  Public Function FillHelperInfo(ByVal appInfo As AppsInfo,
                               ByVal dataExchange As CHelperInfo,
                               ByVal ls As CLoadingSettings) As RC
    Select Case dataExchange.procedureID
      Case EProcID.GetDocInfo, EProcID.ConvertFile, _
           EProcID.Print, EProcID.PrintSelectSrcTrayByPaperSize, EProcID.PrintInGrayscale, _
           EProcID.PrintPaperSizeID, EProcID.PrintZoomLevel, EProcID.PrintInColor, _
           EProcID.GetFilesList, EProcID.FilesList2INI
        dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.Excel}
        ' When installed applications are checked, Excel must be reported as usable. Otherwise
        ' RC.ApplicationIsNotInstalled is returned before any lists are filled.
        If dataExchange.checkInstalledApps Then
          Dim appInfoItem As AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Excel)
          If IsNothing(appInfoItem) OrElse (appInfoItem.status <> AppStatus.CanUsed) Then
            Return RC.ApplicationIsNotInstalled
          End If
          ' Older installations get only these source types, and no destination list is assigned
          ' here.
          dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Xls, EFileType.Csv, EFileType.Ods}
          ' For example, version 12.0 with service pack 1 stays at Xls, Csv and Ods. Version 14.0
          ' adds XlsX as a source and gets all four output types.
          If New Version(12, 0) < appInfoItem.version Or (New Version(12, 0) = appInfoItem.version AndAlso appInfoItem.servicePack >= 2) Then '"2007 Microsoft Office Service Pack 2 (SP2)"
            dataExchange.srcFilesList.Add(EFileType.XlsX)
            dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.XlsX, EFileType.Text, EFileType.Pdf, EFileType.Xps}
          End If
        Else ' do not check actual installed applications
          ' Without the installation check, the full source and destination sets are claimed
          ' whatever is installed.
          dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.XlsX, EFileType.Xls, EFileType.Csv, EFileType.Ods}
          dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.XlsX, EFileType.Pdf, EFileType.Xps, EFileType.Text}
        End If
        ' Page counting is the only information mode offered, for every accepted procedure.
        dataExchange.getInfoMode = New List(Of EGetInfoMode) From {EGetInfoMode.GetPages}
        Return RC.Ok
      Case Else
    End Select
    Return RC.NotImplemented
  End Function
End Class
