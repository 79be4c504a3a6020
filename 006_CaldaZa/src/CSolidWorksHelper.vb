' Drives a late-bound SolidWorks COM server to count the pages of CAD files, export them to PDF
' and print them. Each public entry point stores the loading settings and passes an inner worker
' to ProcessFile. ProcessFile makes sure a live server exists, opens the file, runs the worker and
' closes the document in a Finally block, even when the worker throws. The server object and the
' settings are instance state kept across calls, so one server is reused until Dispose, which can
' quit SolidWorks and then releases the COM reference.
Imports Utils

Partial Friend Class CSolidWorksHelper
    Implements IDisposable
    ''' <summary>
    ''' ProgID handed to CreateObject whenever ProcessFile finds no responsive server.
    ''' </summary>
    Public Const m_sCOMServerID As String = "SldWorks.Application"
    ''' <summary>
    ''' Late-bound server instance; ProcessFile creates it on first use or after Ping fails, and
    ''' Dispose releases it.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Replaced by every public entry point before processing; the inner workers and Dispose read
    ''' options from it.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing
#Region "IDisposable Implementation"
    ''' <summary>
    ''' Quits SolidWorks only when the SolidWorks.AppClose setting is on and a server exists; the
    ''' COM reference is released in either case.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Don't attempt to close Solidworks if the user asked us not to
        If (m_LoadingSettings?.GetValue("SolidWorks.AppClose")) AndAlso (Not IsNothing(m_COMSrv)) Then
            Try
                ' Documents are closed before ExitApp so the application can quit; any error here
                ' is ignored so the release below still runs.
                m_COMSrv.CloseAllDocuments(True)
                m_COMSrv.ExitApp()
            Catch ex As Exception
            End Try
        End If
        Try
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub
#End Region
    Public Sub New(ByVal sLogFilePath As String, pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub
    ''' <summary>
    ''' Treats the server as alive only if reading a property succeeds; a server that has crashed or
    ''' been closed throws on the call, so ProcessFile creates a new one.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then
            Return False
        End If
        Try
            Dim bRes = appServer.Visible
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Leaves appServer as Nothing on failure, so a later Ping also reports the server as missing.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID, "")
        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try

        Return Utils.RC.Ok
    End Function
    ''' <summary>
    ''' Success is judged only by whether a valid document object came back; the error and warning
    ''' counts from OpenDoc6 are not inspected.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef swDoc As Object) As Utils.RC
        swDoc = Nothing
        Dim nOpenFileErrors As Integer = 0
        Dim nOpenFileWarnings As Integer = 0
        ' The extension is upper-cased so matching ignores case, for example part.sldprt matches
        ' .SLDPRT.
        Dim sExt As String = CFileTools.GetFileExt(sFile).ToUpper
        Try
            Select Case sExt
                Case ".SLDDRW"
                    swDoc = m_COMSrv.OpenDoc6(sFile, swDocDRAWING, swOpenDocOptions_Silent, "", nOpenFileErrors, nOpenFileWarnings)
                Case ".SLDPRT"
                    swDoc = m_COMSrv.OpenDoc6(sFile, swDocPART, swOpenDocOptions_Silent, "", nOpenFileErrors, nOpenFileWarnings)
                Case ".SLDASM"
                    swDoc = m_COMSrv.OpenDoc6(sFile, swDocASSEMBLY, swOpenDocOptions_Silent, "", nOpenFileErrors, nOpenFileWarnings)
                ' Foreign formats are imported with LoadFile2, which returns a flag instead of a
                ' document, so the new active document is taken as the result.
                Case ".DXF", ".DWG", ".IGS", ".STP", ".STEP"
                    Dim bRes As Boolean = m_COMSrv.LoadFile2(sFile, "r")
                    If bRes Then
                        swDoc = m_COMSrv.ActiveDoc
                    End If
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.BadOpen
        End Try
        ' Also covers an extension that matches no case, because swDoc then stays Nothing.
        If Not CCOMHelper.ValidateObject(swDoc) Then
            Return Utils.RC.BadOpen
        End If

        Return Utils.RC.Ok
    End Function
    ''' <summary>
    ''' ByRef so the caller's variable is cleared once the COM object has been released.
    ''' </summary>
    Private Sub CloseDoc(ByRef swDoc As Object)
        If Not CCOMHelper.ValidateObject(swDoc) Then
            Return
        End If
        Try
            Dim sDocTitle As String = swDoc.GetTitle()
            CLogging.SpannedMsgToLog(m_sLogFilePath, "CSolidWorksHelper.CloseDoc() - attempt to close document with title: '" & sDocTitle & "'")
            ' Closes the document by its title.
            m_COMSrv.CloseDoc(sDocTitle)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
        ' Runs even if the close above failed, so the runtime wrapper is freed either way; the
        ' forced GC pass makes the release take effect at once.
        Try
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(swDoc)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            swDoc = Nothing
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 for an invalid document; otherwise the count of sheet names, for example 3 names
    ''' give 3.
    ''' </summary>
    Private Function GetSheetCount(ByVal swDoc As Object) As Integer
        If Not CCOMHelper.ValidateObject(swDoc) Then
            Return 0
        End If

        Return swDoc.GetSheetNames().Length
    End Function
    Private Function CalculateTotalPagesQuantity(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim retVal As Utils.RC = Utils.RC.GetPageInfoFailed
        Try
            ' The sheet count and the requested page range are combined by CCommon into nPages.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(GetSheetCount(swDoc), dataExchange.sPageRange, 1, False)
            retVal = Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            retVal = Utils.RC.GetPageInfoFailed
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Only PDF save settings are handled; any other settings type yields BadFilename.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        Dim retVal As Utils.RC = Utils.RC.GetPageInfoFailed
        Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)

        If IsNothing(sOutFileExt) Then
            Return Utils.RC.BadFilename
        End If
        ' Output path inputs: the overwrite policy, the source file, the target extension and the
        ' output folder.
        Dim pfd As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sError As String = Nothing
        If Not CCommon.GenerateFilePath(pfd, m_sLogFilePath, dataExchange.mw, sError, CFileTools.m_nMaxPathLen) Then
            ' When no path can be generated, the text left in sError is recorded as an output
            ' entry of size 0 and the call still returns Ok.
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sError, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Return Utils.RC.Ok
        End If

        Try
            If (dataExchange.SaveSettings.GetType() Is GetType(ITaskProc.CPDFSaveSettings)) Then
                Dim swModelDocExt As Object = swDoc.Extension
                Dim nErrors As Integer = 0
                Dim nWarnings As Integer = 0

                ' A part or an assembly has no sheets, so any error is ignored and swSheetNames
                ' stays Nothing.
                Dim swSheetNames As Object = Nothing
                Try
                    swSheetNames = swDoc.GetSheetNames()
                Catch ex As Exception
                End Try
                Dim nExportSheets As Integer = 1 ' Export all sheets = 1 / Export only current sheet = 2 / Export selected sheets = 3
                ' The *default* worksheet setting restricts the export to the active sheet; any
                ' other value keeps all sheets.
                If m_LoadingSettings.GetValue("CAD.WorksheetName") = "*default*" Then
                    nExportSheets = swExportData_ExportCurrentSheet
                End If
                Dim swExportPDFData = m_COMSrv.GetExportFileData(1) ' 1=swExportPDFData
                swExportPDFData.SetSheets(nExportSheets, swSheetNames)
                ' Colour output is the inverse of the grayscale flag; embedded fonts and high
                ' quality are always turned on.
                m_COMSrv.SetUserPreferenceToggle(swPDFExportInColor, Not dataExchange.SaveSettings.bGrayScale) ' Toggle PDF in color (true/false)
                m_COMSrv.SetUserPreferenceToggle(swPDFExportEmbedFonts, True)
                m_COMSrv.SetUserPreferenceToggle(swPDFExportHighQuality, True)
                ' sError holds the generated output path at this point.
                swModelDocExt.SaveAs(sError, swSaveAsCurrentVersion, swSaveAsOptions_Silent, swExportPDFData, nErrors, nWarnings)

                ' The export counts as successful only if the output file exists with a non-zero
                ' size; its size is stored with the entry.
                Dim lSize As Long = CFileTools.GetFileLength(sError)
                If lSize > 0 Then
                    retVal = Utils.RC.Ok
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sError, lSize, Nothing, dataExchange.mw.Clone(), 0, Nothing))
                Else
                    retVal = Utils.RC.FileConvertingFailed
                End If
            Else
                retVal = Utils.RC.BadFilename
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            retVal = Utils.RC.FileConvertingFailed
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Server creation or open failures set bCanTryAnotherHelper so the caller can fall back to
    ''' another helper; worker results are returned unchanged.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim retVal As Utils.RC = Utils.RC.GetPageInfoFailed

        If Not Ping(m_COMSrv) Then
            retVal = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If retVal <> Utils.RC.Ok Then
                dataExchange.bCanTryAnotherHelper = True
                Return retVal
            End If
        End If

        Dim swDoc As Object = Nothing
        retVal = OpenFile(dataExchange.sFile, swDoc)

        If retVal <> Utils.RC.Ok Then
            dataExchange.bCanTryAnotherHelper = True
            Return retVal
        End If

        Try
            retVal = fpf(swDoc, dataExchange)
        Finally
            ' Runs even if the worker throws, so no document is left open in the shared server.
            CloseDoc(swDoc)
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Prints the sheets of the print range (even/odd selection and order applied) on the requested
    ''' printer through PrintOut2; a part or an assembly, which has no sheets, prints as one page.
    ''' </summary>
    Private Function PrintFileInternal(ByRef swDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CSolidWorksHelper.PrintFileInternal() entry")
        dataExchange.nPrintedPages = 0
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        If (ps.nCopies < 1) OrElse String.IsNullOrEmpty(ps.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: copies = " & ps.nCopies & ", printer = '" & ps.sPrinterName & "'")
            Return Utils.RC.InvalidParameter
        End If
        If String.IsNullOrEmpty(ps.sPageRange) Then
            Return Utils.RC.EmptyRange
        End If
        ' Stays 1 if reading sheet names throws, as it does for documents without sheets.
        Dim nSheets As Integer = 1
        Try
            nSheets = GetSheetCount(swDoc)
        Catch ex As Exception
        End Try
        ' Sheet numbers come from the range, the print order, the even/odd selection and the
        ' SkipRepeatedPages setting; an empty result means nothing to print.
        Dim lstPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nSheets, ps.sPageRange, ps.nReverseOrder <> ITaskProc.EPrintOrder.Direct,
                                                                          ps.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
        If IsNothing(lstPages) OrElse Not lstPages.Any() Then
            Return Utils.RC.EmptyRange
        End If
        Try
            ' AsInPrinter leaves the SolidWorks drawing colour setting unchanged; a failure here
            ' is only a warning and printing continues.
            If ps.nColorMode <> ITaskProc.EPrinterColorMode.AsInPrinter Then
                m_COMSrv.SetUserPreferenceIntegerValue(swPageSetupPrinterDrawingColor,
                    If(ps.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, swPageSetup_BlackAndWhite, swPageSetup_AutomaticDrawingColor))
            End If
        Catch ex As Exception
            CLogging.WarningMsgToLog(m_sLogFilePath, "CSolidWorksHelper.PrintFileInternal() colour setup throws an exception: '" & ex.Message & "'")
        End Try
        ' Collation is on unless by-pages mode is requested; the printed count is pages times
        ' copies, for example 3 sheets and 2 copies give 6.
        Try
            ' PageArray, Copies, Collate, Printer, PrintFileName
            swDoc.PrintOut2(lstPages.ToArray(), ps.nCopies, ps.nCollate <> ITaskProc.ECollationMode.ByPages, ps.sPrinterName, "")
            dataExchange.nPrintedPages = lstPages.Count * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidWorksHelper.PrintFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ' A print failure also allows another helper to try the file.
            dataExchange.bCanTryAnotherHelper = True
            Return Utils.RC.PrintError
        End Try
        Return Utils.RC.Ok
    End Function
    ''' <summary>
    ''' This overload takes the settings; the private one with the same name is the worker passed to
    ''' ProcessFile.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function
    ''' <summary>
    ''' Announces SolidWorks as the required application, the accepted source types, PDF as the only
    ''' output and page count as the only info mode, for the three procedures handled here.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.SolidWorks}
                ' The installation check runs only on request; a missing entry or any status other
                ' than CanUsed rejects the helper.
                If dataExchange.checkInstalledApps Then
                    Dim aii As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.SolidWorks)
                    If IsNothing(aii) OrElse aii.status <> AppStatus.CanUsed Then
                        Return RC.ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Sldasm,
                    ITaskProc.EFileType.Sldprt,
                    ITaskProc.EFileType.Slddrw,
                    ITaskProc.EFileType.Dxf,
                    ITaskProc.EFileType.Dwg,
                    ITaskProc.EFileType.Stp
                }
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return RC.Ok
            ' Any other procedure is reported as unsupported without filling in anything.
            Case Else
                Return RC.UnsupportedFeature
        End Select
    End Function
End Class
