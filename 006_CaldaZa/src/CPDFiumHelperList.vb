' Prints a list of files as a single print job through the PDFium wrapper, one document at a time.
' PrintFiles expands the list by collation, registers progress grains, opens the first printable
' file with OpenNextFile and starts the job. The print system then alternates QueryPageSettings
' and PrintPage, and PrintPage calls OpenNextFile whenever a file runs out of pages, so one job
' runs across files until none is left. The open document, current page list and position, and the
' counters live in fields and in the CMyPrintHelper instance m_ph. After the job, the per-copy
' results are folded back into the caller's original items by file path.
Imports System.Drawing.Printing
Imports Patagames.Pdf.Net
Imports Patagames.Pdf.Enums
Imports System.Drawing
Imports Patagames.Pdf.Net.Wrappers
Imports Patagames.Pdf

''' <summary>
''' Concrete CPrintingBase whose task entry points all return UnsupportedFeature; here it serves
''' CPDFiumHelperList as a holder of print state and of the inherited page-list, collage and
''' page-setup routines.
''' </summary>
Class CMyPrintHelper
    Inherits CPrintingBase

#Region "Implement abstract functions"
    Public Overrides Sub Dispose()
    End Sub
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
#End Region
End Class

''' <summary>
''' Helper that printf list of files
''' </summary>
Friend Class CPDFiumHelperList
    Inherits CHelperCallbackBase

    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Print state shared by OpenNextFile, QueryPageSettings and PrintPage: its settings, page
    ''' list, list position and page counters are read and advanced across the whole job.
    ''' </summary>
    Private m_ph As New CMyPrintHelper()
    ''' <summary>
    ''' Files finished during the current job, including files ended by an inserted blank page;
    ''' reset by PrintFiles.
    ''' </summary>
    Public m_PRN_nProcessedFilesCounter As Integer = 0
    Private m_sSrcPwdValue As String = Nothing
    Private m_PRN_sActualFileName As String = Nothing
    ''' <summary>
    ''' Index into the expanded item list of the file being printed; OpenNextFile searches from here
    ''' and PrintPage advances it after each file.
    ''' </summary>
    Private m_PRN_sActualFilePositionInList As Integer = 0
    ''' <summary>
    ''' Document of the current file, replaced by the collage document when DocumentToCollage
    ''' returns one.
    ''' </summary>
    Private m_PRN_pdfiumDoc As Object = Nothing
    ''' <summary>
    ''' Page loaded by QueryPageSettings for the next PrintPage, which disposes it after drawing.
    ''' </summary>
    Private m_PRN_pdfiumPage As Object = Nothing
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_itemsList As List(Of ITaskProc.CListItemData) = Nothing
    Private m_saPasswords As HashSet(Of String) = Nothing
    Private m_mw As Object = Nothing
    ''' <summary>
    ''' Job-wide option: a file that ends on an odd processed-page count in duplex is padded with a
    ''' blank page.
    ''' </summary>
    Private m_bPrintExtraEmptyEvenPageInDuplex As Boolean = False
    ''' <summary>
    ''' Set by PrintPage when the next page must be the blank pad; QueryPageSettings then skips page
    ''' setup and PrintPage only moves on to the next file.
    ''' </summary>
    Private m_bPrintExtraEmptyPage As Boolean = False
    ''' <summary>
    ''' Created for each successfully opened file and disposed by CloseDoc when that file is closed.
    ''' </summary>
    Private m_cbHolder As CHelperCallbackBase.CDocumentCallbackHolder = Nothing

    ''' <summary>
    ''' Initializes the PDF library with the license key once per instance; PrintFiles calls it
    ''' before any document is opened, and Dispose releases the library.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            Patagames.Pdf.Net.PdfCommon.Initialize(CPDFiumHelper.m_sLicenseKey)
        End If
        m_bInitialized = True

    End Sub

    Public Sub New(sHelperFolder As String, gs As ITaskProc.CGlobalSettings, pa As CPrintersAbilities)
        m_sLogFilePath = gs.m_sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_Callback = gs.Callback
        m_ph.m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' The parameters share the field names, so the body uses the passed values. Besides closing
    ''' the document, it disposes the per-file callback holder, which is why OpenNextFile closes a
    ''' replaced source document through CPDFiumHelper.CloseDoc directly and keeps the holder of the
    ''' file still in use.
    ''' </summary>
    Private Sub CloseDoc(m_PRN_pdfiumDoc As PdfDocument, m_sLogFilePath As String)
        CPDFiumHelper.CloseDoc(m_PRN_pdfiumDoc, m_sLogFilePath)

        If Not IsNothing(m_cbHolder) Then
            m_cbHolder.Dispose()
            m_cbHolder = Nothing
        End If

    End Sub

    Public Overrides Sub Dispose()
        CloseDoc(m_PRN_pdfiumDoc, m_sLogFilePath)
        Patagames.Pdf.Net.PdfCommon.Release()
    End Sub

#Region "Callback functionality implementation"

    ''' <summary>
    ''' Set when OpenNextFile has just loaded a file, so the next QueryPageSettings applies that
    ''' file's paper size, copies, duplex and tray once and then clears it.
    ''' </summary>
    Dim m_bNextFileOpened As Boolean = False

    ''' <summary>
    ''' Progress callback passed to the PDF opener. Without a callback it lets processing go on;
    ''' otherwise it reports Alive only on every 300th step (current 0, 300, 600…) and returns the
    ''' handler's answer.
    ''' </summary>
    Public Function GenerateContentCallback(userData As IntPtr, current As Integer, total As Integer) As Boolean
        If IsNothing(m_Callback) Then
            Return True
        ElseIf CCommon.DivRemainder(current, 300) <> 0 Then
            Return True
        Else
            m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
            Return CallbackHandler(m_Callback, m_cbData)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Prints of the current page made so far under ByPages collation; PrintPage moves to the next
    ''' page once this reaches the item's nCopies.
    ''' </summary>
    Dim m_PRN_nProcessedPageCopiesCounter As Integer = 0

    ''' <summary>
    ''' Opens the first usable file at or after the current position and prepares its page list,
    ''' settings, optional collage and macros. A file that fails to open gets its printRetcode set
    ''' and is skipped, and a file whose range selects no page is skipped silently; either way a
    ''' zero-page grain is started. Returns Ok with the file ready, UserAbort if the callback
    ''' refuses, Error on an exception, or otherwise a non-Ok code (UndefinedError when no file
    ''' remains), which PrintPage reads as the end of the job.
    ''' </summary>
    Public Function OpenNextFile(itemsList As List(Of ITaskProc.CListItemData), saPasswords As HashSet(Of String), mw As Utils.MacrosWrapper) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelperList::OpenNextFile() entry")
        Dim retcode As Utils.RC = Utils.RC.UndefinedError
        m_ph.m_PRN_nActualPagesListPos = 0
        ' These three are saved before the loop because the per-item settings copied in below
        ' replace m_ph.m_PrintSettings; restoring them keeps the job-wide values from
        ' CommonPrintSettings for every file.
        Dim sPrinterName As String = m_ph.m_PrintSettings.sPrinterName
        Dim nCopies As Integer = m_ph.m_PrintSettings.nCopies
        Dim nCollate As ITaskProc.ECollationMode = m_ph.m_PrintSettings.nCollate
        Try
            For i As Integer = m_PRN_sActualFilePositionInList To itemsList.Count - 1
                ' Closes the previous file and its callback holder before each attempt; the item's
                ' count is reset so PrintPage's additions start from zero.
                CloseDoc(m_PRN_pdfiumDoc, m_sLogFilePath)
                m_itemsList(i).nPrintedPages = 0
                CLogging.TraceMsgToLog(m_sLogFilePath, "File: '" & m_itemsList(i).sFilePath & "'")
                retcode = CPDFiumHelper.OpenEncriptedPDF(m_itemsList(i).sFilePath, m_LoadingSettings, saPasswords, m_PRN_pdfiumDoc, mw, m_sSrcPwdValue, m_sLogFilePath, m_sHelperFolder, AddressOf GenerateContentCallback, m_Callback, m_cbData)
                If retcode = Utils.RC.Ok Then
                    m_cbHolder = New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)
                    m_ph.m_PRN_nTotalPageNum = CInt(m_PRN_pdfiumDoc.Pages.Count)
                    ' Builds the 1-based page numbers to print from the item's range,
                    ' reverse-order flag and selection mode, optionally skipping repeated pages;
                    ' Nothing is treated as an empty selection.
                    m_ph.m_PRNpagesList = CCommon.GetPagesListFromRanges(CInt(m_PRN_pdfiumDoc.Pages.Count), m_itemsList(i).PrintSettings.sPageRange, CBool(m_itemsList(i).PrintSettings.nReverseOrder), m_itemsList(i).PrintSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
                    If IsNothing(m_ph.m_PRNpagesList) Then
                        If Not StartGrainCallback(m_Callback, m_cbData, 0) Then
                            retcode = Utils.RC.UserAbort
                            Exit For
                        End If
                        Continue For
                    End If
                    ' The position is recorded only for a file that will actually print, so
                    ' PrintPage credits its results to this item.
                    m_PRN_sActualFilePositionInList = i
                    m_PRN_sActualFileName = m_itemsList(m_PRN_sActualFilePositionInList).sFilePath
                    mw.srcFilepath = m_PRN_sActualFileName
                    Dim fileMacros As Dictionary(Of String, String) = m_itemsList(i).fileMacros
                    ' A SrcFilepath macro supplied with the item overrides the real path for macro
                    ' expansion.
                    If fileMacros IsNot Nothing AndAlso fileMacros.ContainsKey("SrcFilepath") Then
                        mw.srcFilepath = fileMacros("SrcFilepath")
                    End If
                    m_ph.m_PrintSettings = New ITaskProc.CPrintSettings(m_itemsList(i).PrintSettings)
                    m_ph.m_PrintSettings.sPrinterName = sPrinterName
                    m_ph.m_PrintSettings.nCopies = nCopies
                    m_ph.m_PrintSettings.nCollate = nCollate
                    Dim collageDoc As PdfDocument = Nothing
                    ' If DocumentToCollage returns a document, it replaces the source document; on
                    ' failure any partial result is closed and the loop ends with that error.
                    retcode = m_ph.DocumentToCollage(m_PRN_pdfiumDoc, m_ph.m_PrintSettings, mw, m_sLogFilePath, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")), collageDoc)
                    If retcode <> Utils.RC.Ok Then
                        CPDFiumHelper.CloseDoc(collageDoc, m_sLogFilePath)
                        Exit For
                    End If
                    If Not IsNothing(collageDoc) Then
                        CPDFiumHelper.CloseDoc(m_PRN_pdfiumDoc, m_sLogFilePath)
                        m_PRN_pdfiumDoc = collageDoc
                    End If
                    mw.FillMacrosFromDict(m_itemsList(i).fileMacros)
                    ' Announces this file's page count to progress; a false return aborts the job.
                    If Not StartGrainCallback(m_Callback, m_cbData, m_ph.m_PRNpagesList.Count) Then
                        retcode = Utils.RC.UserAbort
                        Exit For
                    End If
                    m_bNextFileOpened = True
                    Return retcode
                End If
                If retcode <> Utils.RC.Ok Then
                    m_itemsList(i).printRetcode = retcode
                End If
                If Not StartGrainCallback(m_Callback, m_cbData, 0) Then
                    retcode = Utils.RC.UserAbort
                    Exit For
                End If
            Next
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelperList::OpenNextFile() failed! Exception message = " & ex.Message)
            Return Utils.RC.Error
        End Try
        ' The loop can end with Ok and no page list only when the last file tried had an empty
        ' range, so the caller gets EmptyRange instead of Ok.
        If retcode = Utils.RC.Ok AndAlso IsNothing(m_ph.m_PRNpagesList) Then
            retcode = Utils.RC.EmptyRange
        End If
        Return retcode
    End Function

    ''' <summary>
    ''' Prints a list: validates copies, expands items, sets up grains and state, opens the first
    ''' file and runs one print job whose page events pull in the remaining files. When OpenNextFile
    ''' fails before the job, its code is returned and nothing is printed.
    ''' </summary>
    Public Function PrintFiles(ByRef dataExchange As ITaskProc.PrintList_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelperList::PrintFiles() entry")
        Dim retcode As Utils.RC = Utils.RC.UndefinedError
        ' nCopies must be at least 1; it becomes the printer's Copies value and multiplies the
        ' reported page counts.
        If dataExchange.CommonPrintSettings.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.CommonPrintSettings.nCopies.ToString())
            Return Utils.RC.InvalidParameter
        End If

        m_LoadingSettings = ls
        SetLicense()
        m_cbData = New ITaskProc.CDataCallback()
        Dim originalItemsList As List(Of ITaskProc.CListItemData) = dataExchange.itemsList
        ' Under AsInPrinter or ByDocuments, an item with nCopies 3 becomes three one-copy items,
        ' so whole documents repeat in sequence. Under ByPages, the item stays single and
        ' PrintPage repeats each page. Items with any other collation mode are not added and so
        ' are not printed.
        Dim expandedItemsList As New List(Of ITaskProc.CListItemData)()
        For Each item As ITaskProc.CListItemData In dataExchange.itemsList
            Select Case item.PrintSettings.nCollate
                Case ITaskProc.ECollationMode.AsInPrinter, ITaskProc.ECollationMode.ByDocuments
                    For copyIndex As Integer = 1 To item.PrintSettings.nCopies
                        Dim itemCopy As New ITaskProc.CListItemData(item)
                        itemCopy.PrintSettings.nCopies = 1
                        expandedItemsList.Add(itemCopy)
                    Next
                Case ITaskProc.ECollationMode.ByPages
                    Dim pagesItem As New ITaskProc.CListItemData(item)
                    expandedItemsList.Add(pagesItem)
            End Select
        Next
        dataExchange.itemsList = expandedItemsList

        For Each grainItem As ITaskProc.CListItemData In dataExchange.itemsList
            ' A file that is not a PDF is first turned into one, which takes a grain of its own.
            If Utils.FileType.Pdf <> CPDFiumHelper.GetFileType(grainItem.sFilePath) Then
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
            End If
            ' A collage splits the item's print weight into a conversion half and a print half, so
            ' each item totals 1, plus 0.5 for a non-PDF source.
            If m_ph.IsPagesCollageConfigured(grainItem.PrintSettings) Then
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.Print, .duration = 0.5D})
            Else
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.Print, .duration = 1D})
            End If
        Next

        ' Common settings seed m_ph so that OpenNextFile captures the job-wide printer, copies and
        ' collation from them.
        m_ph.m_PrintSettings = New ITaskProc.CPrintSettings(dataExchange.CommonPrintSettings)
        m_PRN_nProcessedFilesCounter = 0
        m_ph.m_PRN_nProcessedPagesCounter = 0
        dataExchange.nPrintedPages = 0
        m_PRN_nProcessedPageCopiesCounter = 0
        m_PRN_sActualFilePositionInList = 0
        m_itemsList = dataExchange.itemsList
        m_saPasswords = dataExchange.saPasswords
        m_mw = dataExchange.mw
        m_bPrintExtraEmptyEvenPageInDuplex = dataExchange.bPrintExtraEmptyEvenPageInDuplex
        m_bPrintExtraEmptyPage = False
        retcode = OpenNextFile(m_itemsList, m_saPasswords, m_mw)
        If retcode <> Utils.RC.Ok Then
            Return retcode
        End If

        ' Tray and colour mode per page are filled once, from the first opened file's page total.
        m_ph.FillCustomTrayIDForPages(m_ph.m_PRN_nTotalPageNum, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
        m_ph.FillCustomColorModeForPages(m_ph.m_PRN_nTotalPageNum, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
        Dim queryPageSettingsHandler As New QueryPageSettingsEventHandler(AddressOf QueryPageSettings)
        Dim printPageHandler As New PrintPageEventHandler(AddressOf PrintPage)
        ' The handlers passed here run for each page, QueryPageSettings before PrintPage, and the
        ' job continues while PrintPage sets HasMorePages.
        retcode = m_ph.m_PrintersAbilities.Print(m_ph.m_PrintSettings, dataExchange.sPrintJobName, queryPageSettingsHandler, printPageHandler)
        CloseDoc(m_PRN_pdfiumDoc, m_sLogFilePath)

        Dim printedPagesByFile As New Dictionary(Of String, Integer)()
        Dim retcodesByFile As New Dictionary(Of String, Utils.RC)()
        ' Processed pages include inserted blank pages and are multiplied by the job's copies: 5
        ' processed pages with nCopies 2 give nPrintedPages 10. Expanded copies of one file are
        ' summed under its path, and nPrintedFiles counts the distinct paths that printed
        ' anything.
        If m_ph.m_PRN_nProcessedPagesCounter > 0 Then
            dataExchange.nPrintedPages = m_ph.m_PRN_nProcessedPagesCounter * m_ph.m_PrintSettings.nCopies
            For Each printedItem As ITaskProc.CListItemData In dataExchange.itemsList
                If printedItem.nPrintedPages > 0 Then
                    If printedPagesByFile.ContainsKey(printedItem.sFilePath) Then
                        printedPagesByFile(printedItem.sFilePath) += printedItem.nPrintedPages
                    Else
                        printedPagesByFile.Add(printedItem.sFilePath, printedItem.nPrintedPages)
                    End If
                End If
            Next
            dataExchange.nPrintedFiles = printedPagesByFile.Count
        End If

        ' Only the first expanded item for each path supplies that path's result code.
        For Each resultItem As ITaskProc.CListItemData In dataExchange.itemsList
            If Not retcodesByFile.ContainsKey(resultItem.sFilePath) Then
                retcodesByFile.Add(resultItem.sFilePath, resultItem.printRetcode)
            End If
        Next

        ' Results are keyed by path, so every original item sharing a path receives the same
        ' totals and code.
        dataExchange.itemsList = originalItemsList
        For Each srcItem As ITaskProc.CListItemData In dataExchange.itemsList
            If printedPagesByFile.ContainsKey(srcItem.sFilePath) Then
                srcItem.nPrintedPages = printedPagesByFile(srcItem.sFilePath)
            End If
            If retcodesByFile.ContainsKey(srcItem.sFilePath) Then
                srcItem.printRetcode = retcodesByFile(srcItem.sFilePath)
            End If
        Next
        Return retcode
    End Function

    ''' <summary>
    ''' Reports page progress and cancels the job if it is refused, applies device settings once per
    ''' newly opened file, then loads the page at the current list position and sets up its page
    ''' settings. For an inserted blank page, nothing is loaded and the settings stay as they were.
    ''' </summary>
    Protected Sub QueryPageSettings(sender As Object, ev As QueryPageSettingsEventArgs)
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelperList::QueryPageSettings() entry")
        If Not StartPageCallback(m_Callback, m_cbData, 1) Then
            ev.Cancel = True
            Return
        End If
        If Not m_bPrintExtraEmptyPage Then
            If m_bNextFileOpened Then
                m_bNextFileOpened = False
                ' Failures while applying these device settings are logged, and page setup
                ' continues.
                Try
                    ' Only -1 and non-negative IDs are looked up; any other negative value leaves
                    ' the paper size unchanged.
                    Select Case m_ph.m_PrintSettings.nPaperSizeID
                        Case -1, Is >= 0
                            Dim pageSize As PaperSize = m_ph.m_PrintersAbilities.GetPageSize(m_ph.m_PrintSettings.sPrinterName, CType(m_ph.m_PrintSettings.nPaperSizeID, ITaskProc.EPaperSizeId))
                            If Not IsNothing(pageSize) Then
                                ev.PageSettings.PaperSize = pageSize
                                CLogging.SpannedMsgToLog(m_sLogFilePath, "ev.PageSettings.PaperSize = " & pageSize.ToString())
                            End If
                    End Select
                    ev.PageSettings.PrinterSettings.Copies = CShort(m_ph.m_PrintSettings.nCopies)
                    CLogging.SpannedMsgToLog(m_sLogFilePath, "ev.PageSettings.PrinterSettings.Copies = " & m_ph.m_PrintSettings.nCopies.ToString())
                    CLogging.SpannedMsgToLog(m_sLogFilePath, "ev.PageSettings.PrinterSettings.Collate = " & ev.PageSettings.PrinterSettings.Collate.ToString())
                    Dim duplexMode As Duplex = m_ph.m_PrintersAbilities.GetDuplex(m_ph.m_PrintSettings.sPrinterName, m_ph.m_PrintSettings.nDuplexMode)
                    If Not IsNothing(duplexMode) Then
                        ev.PageSettings.PrinterSettings.Duplex = duplexMode
                        CLogging.SpannedMsgToLog(m_sLogFilePath, "ev.PageSettings.PrinterSettings.Duplex = " & duplexMode.ToString())
                    End If
                    Dim paperSrc As PaperSource = m_ph.m_PrintersAbilities.GetPaperSource(m_ph.m_PrintSettings.sPrinterName, CType(m_ph.m_PrintSettings.nSourceTrayID, ITaskProc.ESourceTrayId))
                    If Not IsNothing(paperSrc) Then
                        ev.PageSettings.PaperSource = paperSrc
                        CLogging.SpannedMsgToLog(m_sLogFilePath, "ev.PageSettings.PaperSource = " & paperSrc.ToString())
                    End If
                Catch ex As Exception
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelperList::QueryPageSettings() failed. Error message: " & ex.Message)
                End Try
            End If
            ' Page numbers in the list are 1-based, hence the -1 when indexing Pages; the source
            ' size is converted to points for page setup.
            m_ph.m_PRN_nActualPageNum = m_ph.m_PRNpagesList(m_ph.m_PRN_nActualPagesListPos)
            m_PRN_pdfiumPage = m_PRN_pdfiumDoc.Pages(m_ph.m_PRN_nActualPageNum - 1)
            m_ph.m_fSrcPageWidth = CCommon.PDF2Points(CPDFiumCommon.GetPageWidth(m_PRN_pdfiumPage))
            m_ph.m_fSrcPageHeight = CCommon.PDF2Points(CPDFiumCommon.GetPageHeight(m_PRN_pdfiumPage))
            m_ph.InitPageSettings(ev, m_ph.m_PRN_nActualPageNum, m_sLogFilePath)
        End If
    End Sub

    ''' <summary>
    ''' Draws the current page, advances the list position by collation, then continues with another
    ''' page of this file, a blank padding page in duplex, or the next file through OpenNextFile.
    ''' </summary>
    Protected Sub PrintPage(sender As Object, ev As PrintPageEventArgs)
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelperList::PrintPage() entry")
        ' Padding page: nothing is drawn, but it counts as a processed page so the parity stays
        ' right, and the file ends here.
        If m_bPrintExtraEmptyPage Then
            m_bPrintExtraEmptyPage = False
            m_PRN_nProcessedFilesCounter += 1
            m_PRN_sActualFilePositionInList += 1
            m_ph.m_PRN_nProcessedPagesCounter += 1
            ev.HasMorePages = OpenNextFile(m_itemsList, m_saPasswords, m_mw) = Utils.RC.Ok
            Return
        End If
        Try
            CPDFiumHelper.PrintPageCore(ev, m_ph.m_PrintSettings, m_PRN_pdfiumPage, m_ph.m_PRN_nActualPageNum, m_PRN_sActualFileName, m_mw, m_ph, m_ph.m_PrintersAbilities, m_sLogFilePath)
            m_ph.m_PRN_nProcessedPagesCounter += 1
            ' ByPages prints each page nCopies times before moving on, so nCopies 2 with pages 1,2
            ' gives 1,1,2,2. The other modes advance every time because their copies were expanded
            ' into separate items.
            Select Case m_itemsList(m_PRN_sActualFilePositionInList).PrintSettings.nCollate
                Case ITaskProc.ECollationMode.ByPages
                    m_PRN_nProcessedPageCopiesCounter += 1
                    If m_PRN_nProcessedPageCopiesCounter >= m_itemsList(m_PRN_sActualFilePositionInList).PrintSettings.nCopies Then
                        m_ph.m_PRN_nActualPagesListPos += 1
                        m_PRN_nProcessedPageCopiesCounter = 0
                    End If
                Case ITaskProc.ECollationMode.AsInPrinter, ITaskProc.ECollationMode.ByDocuments
                    m_ph.m_PRN_nActualPagesListPos += 1
            End Select
            m_PRN_pdfiumPage.Dispose()
            m_PRN_pdfiumPage = Nothing
            ' Each drawn page adds the job-wide copy count, matching the Copies value sent to the
            ' printer.
            m_itemsList(m_PRN_sActualFilePositionInList).nPrintedPages += m_ph.m_PrintSettings.nCopies
            m_itemsList(m_PRN_sActualFilePositionInList).printRetcode = Utils.RC.Ok
            CLogging.TraceMsgToLog(m_sLogFilePath, "CPDFiumHelperList::PrintPage() retcode = " & m_itemsList(m_PRN_sActualFilePositionInList).printRetcode.ToString())
            If m_ph.m_PRN_nActualPagesListPos < m_ph.m_PRNpagesList.Count Then
                ev.HasMorePages = True
                Return
            End If
            ' The processed-page counter spans the whole job, so after a 3-page file in duplex the
            ' count is 3 and a blank fourth page is queued, making the next file start on a front
            ' side. With the job option set this happens after every such file; otherwise it
            ' happens only when the next item asks to start on the front side.
            If CCommon.DivRemainder(m_ph.m_PRN_nProcessedPagesCounter, 2) <> 0 And Not (ev.PageSettings.PrinterSettings.Duplex = Duplex.Simplex) Then
                If m_bPrintExtraEmptyEvenPageInDuplex Then
                    m_bPrintExtraEmptyPage = True
                    ev.HasMorePages = True
                    Return
                End If
                If m_itemsList.Count > m_PRN_sActualFilePositionInList + 1 AndAlso m_itemsList(m_PRN_sActualFilePositionInList + 1).bStartPrintingOnFrontSide Then
                    m_bPrintExtraEmptyPage = True
                    ev.HasMorePages = True
                    Return
                End If
            End If
        Catch ex As Exception
            ' A drawing failure marks the item PrintError and drops the rest of that file;
            ' printing continues with the next file.
            m_itemsList(m_PRN_sActualFilePositionInList).printRetcode = Utils.RC.PrintError
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelperList::PrintPage() failed! Error message = " & ex.Message)
        End Try
        ' The file is finished: advance and open the next one. Any result other than Ok ends the
        ' job.
        m_PRN_nProcessedFilesCounter += 1
        m_PRN_sActualFilePositionInList += 1
        ev.HasMorePages = OpenNextFile(m_itemsList, m_saPasswords, m_mw) = Utils.RC.Ok
    End Sub

#Region "Implement abstract functions"
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Only the print procedures report accepted source types, PDF and the listed image
        ' formats; every other procedure is unsupported.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintAsCollage, ITaskProc.EProcID.PrintList
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Wmf}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function
#End Region

End Class
