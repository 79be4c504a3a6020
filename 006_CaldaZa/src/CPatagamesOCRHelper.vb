' Runs OCR on raster images and PDF files and writes the result as a searchable PDF or as UTF-8
' text. OCRFile stores the loading settings, and ProcessFile sets the licence once and calls
' OCRFileInternal. OCRFileInternal prepares two OCR engines and the progress grains, then sends
' the file to OCRImageToFile or OCRPDFToFile depending on its extension. For PDFs, pages that
' contain graphics are rendered and recognised into a temporary PDF. The recognised text objects
' are then scaled and copied back onto the original pages, and the finished document is saved
' through the shared PDFium helper. Dispose releases both engines and PDFium, and restores the
' working directory that the constructor changed.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text
Imports Patagames.Pdf.Net
Imports Patagames.Pdf
Imports Patagames.Pdf.Enums
Imports Patagames.Ocr
Imports Patagames.Ocr.Enums
Imports System.IO

''' <summary>
''' OCR helper behind the common helper base; only OCRFile and FillHelperInfo do real work.
''' </summary>
Friend Class CPatagamesOCRHelper
    Inherits CHelperCallbackBase
    ''' <summary>
    ''' Set by OCRFile before each run; read for the "SkipRepeatedPages" value whenever a page list
    ''' is built.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    ''' <summary>
    ''' Main recognition engine, typed As Object so its calls are late bound; created and
    ''' initialised with the requested languages on first use, and reinitialised only when that
    ''' language set changes.
    ''' </summary>
    Private m_OcrAPI As Object = Nothing
    ''' <summary>
    ''' Separate engine initialised with the Osd language, used only by DetectPageSegmentationMode
    ''' to read page orientation.
    ''' </summary>
    Private m_OcrAPITextDirection As Object = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_PDFiumHelper As CPDFiumHelper = Nothing
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Language array last passed to m_OcrAPI.Init, compared with the next request to avoid
    ''' needless reinitialisation.
    ''' </summary>
    Private oldLangs As Object = Nothing
    Private m_sOldActualFolderPath As String = Nothing
    ''' <summary>
    ''' Shared by all instances and assigned to OcrApi.LicenseKey in SetLicense.
    ''' </summary>
    Public Shared m_sLicenseKey As Object = "YOUR-OCR-LICENSE-KEY"
    ''' <summary>
    ''' Written by OpenFile with the password that opened the last document, and reset to Nothing at
    ''' the start of every OpenFile call.
    ''' </summary>
    Private m_sSrcPwdValue As String = Nothing

    ''' <summary>
    ''' This and each following override through SignFile return InvalidOperation, because this
    ''' helper handles only OCR.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.InvalidOperation
    End Function

    ''' <summary>
    ''' Saves the current working directory and switches it to the folder of the executing assembly.
    ''' While the helper lives, relative paths such as "tessdata" resolve from there; Dispose
    ''' switches back.
    ''' </summary>
    Public Sub New(ByVal sHelperFolder As String, ByVal pdfiumHelper As CPDFiumHelper, ByVal gs As ITaskProc.CGlobalSettings)
        m_sLogFilePath = gs.m_sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PDFiumHelper = pdfiumHelper
        m_Callback = gs.Callback
        m_sOldActualFolderPath = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location))
    End Sub

    ''' <summary>
    ''' Initialises PDFium and sets the OCR licence key only on the first call, so ProcessFile can
    ''' call it before every file.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            PdfCommon.Initialize(CPDFiumHelper.m_sLicenseKey, Nothing, Nothing)
            OcrApi.LicenseKey = m_sLicenseKey
        End If
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Disposal errors from either engine are swallowed so that PDFium is still released and the
    ''' working directory is still restored.
    ''' </summary>
    Public Overrides Sub Dispose()
        'Dispose OcrApi interface
        If Not IsNothing(m_OcrAPI) Then
            Try
                m_OcrAPI.Dispose()
                m_OcrAPI = Nothing
            Catch ex As Exception
            End Try
        End If
        If Not IsNothing(m_OcrAPITextDirection) Then
            Try
                m_OcrAPITextDirection.Dispose()
                m_OcrAPITextDirection = Nothing
            Catch ex As Exception
            End Try
        End If
        'Uninitialize pdfium (Release PDFium)
        PdfCommon.Release()
        Directory.SetCurrentDirectory(m_sOldActualFolderPath)
    End Sub

    ''' <summary>
    ''' Runs the OSD engine on the image and picks the layout mode for the main engine. An upright
    ''' page (PageUp) gets SingleBlock, any other orientation gets AutoOsd, and any exception falls
    ''' back to SingleBlock.
    ''' </summary>
    Private Sub DetectPageSegmentationMode(ByVal img As System.Drawing.Image)
        Try
            m_OcrAPITextDirection.SetImage(img)
            'Peform Render operation (call Tesseract OCR)
            m_OcrAPITextDirection.Recognize()
            'Analyse layout
            If m_OcrAPITextDirection.AnalyseLayout.Orientations = Patagames.Ocr.Enums.Orientation.PageUp Then
                m_OcrAPI.PageSegmentationMode = PageSegMode.SingleBlock
            Else
                m_OcrAPI.PageSegmentationMode = PageSegMode.AutoOsd
            End If
        Catch ex As Exception
            m_OcrAPI.PageSegmentationMode = PageSegMode.SingleBlock
        End Try
    End Sub

    ''' <summary>
    ''' OCRs each selected frame of a raster image. In PDF mode it writes into a temporary renderer
    ''' file and moves that to the output path; in text mode it writes one line of recognised text
    ''' per page.
    ''' </summary>
    Private Function OCRImageToFile(ByVal dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC
        Dim rc As Utils.RC = Utils.RC.ReadError
        Dim sSaveExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sSaveExt) Then
            Return Utils.RC.FileFormatNotSupported
        End If
        ' The frame dimension is chosen from the source extension so that multi-frame formats such
        ' as TIFF or GIF report and select their pages.
        Dim frameDimensionID As FrameDimension = CGDIImageHelper.GetFrameDimensionID(CFileTools.GetFileExt(dataExchange.sFile))
        Dim fgi As New CPathGeneratorInfo(CType(CInt(dataExchange.SaveSettings.nOverwriteExistingFile), ITaskProc.ExistingFileActions), dataExchange.sFile, sSaveExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sUniquePathHash As String = Nothing
        ' When GenerateFilePath returns False, the file is recorded with length 0 and the method
        ' returns Ok, so the file counts as skipped rather than failed.
        Dim res As Boolean = CCommon.GenerateFilePath(fgi, m_sLogFilePath, dataExchange.mw, sUniquePathHash, CFileTools.m_nMaxPathLen)
        If Not res Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sUniquePathHash, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))
            Return Utils.RC.Ok
        End If
        Try
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CPDFSaveSettings)
                    ' The PDF is first produced under a new temporary name in the helper folder,
                    ' so a partly written result never sits at the final path.
                    Dim fgi1 As New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile, "ocr temp file", sSaveExt, 0, m_sHelperFolder, 0, "")
                    Dim sUniquePath1 As String = Nothing
                    Dim res1 As Boolean = CCommon.GenerateFilePath(fgi1, m_sLogFilePath, dataExchange.mw, sUniquePath1, CFileTools.m_nMaxPathLen)
                    If Not res1 Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sUniquePathHash, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))
                        Return Utils.RC.Ok
                    End If
                    Using renderer As OcrPdfRenderer = OcrPdfRenderer.Create(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(sUniquePath1)), "tessdata")
                        Using bmp As Bitmap = CType(Image.FromFile(dataExchange.sFile), Bitmap)
                            ' Page numbers from GetPagesListFromRanges are treated as 1-based
                            ' here, since frame iPage - 1 is selected below; a Nothing list ends
                            ' the run with InvalidParameter.
                            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(bmp.GetFrameCount(frameDimensionID), dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, m_LoadingSettings.GetValue("SkipRepeatedPages"))
                            If IsNothing(pages) Then
                                Return Utils.RC.InvalidParameter
                            End If
                            ' Opens a progress grain sized to the page count; a False result from
                            ' this call or from the per-page call means the user cancelled.
                            If Not StartGrainCallback(m_Callback, m_cbData, pages.Count) Then
                                Return Utils.RC.Cancel
                            End If
                            renderer.BeginDocument("document title")
                            For Each iPage As Integer In pages
                                If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                                    Return Utils.RC.Cancel
                                End If
                                bmp.SelectActiveFrame(frameDimensionID, iPage - 1)

                                ' 24- and 32-bit RGB frames go straight to OcrPix. Any other pixel
                                ' format is first converted to 24bpp RGB, and a conversion code
                                ' other than Ok is returned unchanged.
                                Select Case bmp.PixelFormat
                                    Case PixelFormat.Format24bppRgb, PixelFormat.Format32bppRgb
                                        'Create OcrPix from bitmap
                                        Using img As OcrPix = OcrPix.FromBitmap(bmp)
                                            'Perform Render operation (calls Tesseract to recognize)
                                            m_OcrAPI.ProcessPage(img, Nothing, 0, renderer)
                                        End Using
                                    Case Else
                                        Using bmp1 As Bitmap = GPInterfaceNET.GPInterface.ConvertColorspaceViaGP(bmp, rc, PixelFormat.Format24bppRgb, Nothing, Nothing, Nothing)
                                            If rc <> Utils.RC.Ok Then
                                                Return rc
                                            End If
                                            Using img As OcrPix = OcrPix.FromBitmap(bmp1)
                                                'Perform Render operation (calls Tesseract to recognize)
                                                m_OcrAPI.ProcessPage(img, Nothing, 0, renderer)
                                            End Using
                                        End Using
                                End Select
                            Next
                            ' Closes the renderer's document before the Using blocks end and
                            ' before the file is moved.
                            renderer.EndDocument()
                        End Using
                    End Using
                    ' Moves the finished temporary PDF to the generated output path; if the move
                    ' fails the result is WriteError and no output is listed.
                    If Not CFileTools.MoveFile(sUniquePath1, sUniquePathHash) Then
                        Return Utils.RC.WriteError
                    Else
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sUniquePathHash, CFileTools.GetFileLength(sUniquePathHash), DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))
                        rc = Utils.RC.Ok
                    End If

                ' Text mode reads the frame directly, with no pixel-format conversion, and sets
                ' the segmentation mode for each page before recognising it.
                Case GetType(ITaskProc.CTEXTSaveSettings)
                    Using sw As New StreamWriter(sUniquePathHash, False, Encoding.UTF8)
                        Using bmp As System.Drawing.Image = Image.FromFile(dataExchange.sFile)
                            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(bmp.GetFrameCount(frameDimensionID), dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, m_LoadingSettings.GetValue("SkipRepeatedPages"))
                            If IsNothing(pages) Then
                                Return Utils.RC.InvalidParameter
                            End If
                            If Not StartGrainCallback(m_Callback, m_cbData, pages.Count) Then
                                Return Utils.RC.Cancel
                            End If
                            For Each iPage As Integer In pages
                                If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                                    Return Utils.RC.Cancel
                                End If
                                bmp.SelectActiveFrame(frameDimensionID, iPage - 1)
                                DetectPageSegmentationMode(bmp)
                                Dim text As Object = m_OcrAPI.GetTextFromImage(bmp)
                                sw.WriteLine(text)
                            Next
                        End Using
                    End Using
                    ' The file length is read only after the writer and image are disposed, so the
                    ' size reflects the complete file.
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sUniquePathHash, CFileTools.GetFileLength(sUniquePathHash), DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))
                    rc = Utils.RC.Ok
                Case Else
                    rc = Utils.RC.InternalError
            End Select

        Catch ex As Exception
            ' Any exception is logged, turned into WriteError, and the output path is deleted on a
            ' best-effort basis.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper.OCRImageToFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            rc = Utils.RC.WriteError
            Try
                CFileTools.RemoveFile(sUniquePathHash)
            Catch ex1 As Exception
            End Try
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Progress callback for FPDFPage_GenerateContentEx. With no callback it just continues.
    ''' Otherwise it reports an Alive stage only when CCommon.DivRemainder(current, 300) is 0; with
    ''' a plain remainder, current 600 reports and 601 does not. The handler's result goes back to
    ''' PDFium.
    ''' </summary>
    Private Function GenerateContentCallback(ByVal userData As IntPtr, ByVal current As Integer, ByVal total As Integer) As Boolean
        If IsNothing(m_Callback) Then
            Return True
        End If
        If CCommon.DivRemainder(current, 300) <> 0 Then
            Return True
        End If
        m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
        Return CallbackHandler(m_Callback, m_cbData)
    End Function

    ''' <summary>
    ''' Loads a PDF with no password when the set is Nothing or empty; otherwise tries each password
    ''' in turn. The first success is stored in m_sSrcPwdValue. A wrong-password exception moves on
    ''' to the next candidate, and any other exception stops the loop; the last exception caught is
    ''' rethrown.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, Optional ByVal saPassword As HashSet(Of String) = Nothing) As PdfDocument
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper.OpenFile() entry")
        m_sSrcPwdValue = Nothing
        If IsNothing(saPassword) OrElse Not saPassword.Any() Then
            Return PdfDocument.Load(sFile, New PdfForms, Nothing)
        End If
        Dim ex1 As Exception = Nothing
        For Each sPassword As String In saPassword
            Try
                Dim res As PdfDocument = PdfDocument.Load(sFile, New PdfForms, sPassword)
                m_sSrcPwdValue = sPassword
                Return res
            Catch ex As Exception
                ex1 = ex
                If ex.GetType IsNot GetType(Patagames.Pdf.Net.Exceptions.InvalidPasswordException) Then
                    Exit For
                End If
            End Try
        Next
        Throw ex1
    End Function

    ''' <summary>
    ''' Finds pages that hold non-text objects, renders them without their existing text, and OCRs
    ''' them into a temporary PDF. It then copies only the recognised text objects from that PDF
    ''' onto the matching pages of a freshly loaded source, and saves the result through
    ''' m_PDFiumHelper.ConvertFileShared.
    ''' </summary>
    Private Function OCRPDFToFile(ByVal dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper.OCRPDFToFile() entry")
        Dim sSaveExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sSaveExt) Then
            Return Utils.RC.FileFormatNotSupported
        End If
        Dim sFileTemp As String = Nothing
        ' Unique temporary PDF in the helper folder. The renderer receives the helper-folder path
        ' combined with this file's name, and the later OpenFile reads sFileTemp itself; the
        ' Finally block deletes it on every exit.
        sFileTemp = FSExtensions.GetUniqueFileName(m_sHelperFolder, "ocr temp file", "pdf")
        Dim sFileTempNamePart As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(sFileTemp))
        Dim fgi As New CPathGeneratorInfo(CType(CInt(dataExchange.SaveSettings.nOverwriteExistingFile), ITaskProc.ExistingFileActions), dataExchange.sFile, sSaveExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sUniquePathHash As String = Nothing
        Dim res As Boolean = CCommon.GenerateFilePath(fgi, m_sLogFilePath, dataExchange.mw, sUniquePathHash, CFileTools.m_nMaxPathLen)
        If Not res Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sUniquePathHash, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))
            Return Utils.RC.Ok
        End If
        Dim sTempSrcPwdValue As String = Nothing
        Try
            Dim lAddedPages As New List(Of Integer)
            Dim lForRemovePages As New List(Of Integer)
            ' The first load is used only for page selection and rendering; edits made to it are
            ' never saved, and the source is loaded again further down.
            Using pdfDocOuputSrc As PdfDocument = OpenFile(dataExchange.sFile, dataExchange.saPassword)
                ' The password must be captured now, because the later OpenFile call on the
                ' temporary file resets m_sSrcPwdValue to Nothing.
                sTempSrcPwdValue = m_sSrcPwdValue
                Dim saCroppedPages As List(Of Integer) = CCommon.GetPagesListFromRanges(pdfDocOuputSrc.Pages.Count, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, m_LoadingSettings.GetValue("SkipRepeatedPages"))
                If IsNothing(saCroppedPages) Then
                    Return Utils.RC.InvalidParameter
                End If
                If Not StartGrainCallback(m_Callback, m_cbData, saCroppedPages.Count) Then
                    Return Utils.RC.Cancel
                End If
                For Each iPage As Integer In saCroppedPages
                    If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                        Return Utils.RC.Cancel
                    End If
                    Using page As PdfPage = pdfDocOuputSrc.Pages(iPage - 1)
                        ' A page is queued (as a 0-based index) at its first non-text object;
                        ' pages holding only text objects, or no objects at all, are not OCRed.
                        For Each pPageObject As PdfPageObject In page.PageObjects
                            If pPageObject.ObjectType <> PageObjectTypes.FPDF_PAGEOBJ_TEXT Then
                                lForRemovePages.Add(iPage - 1)
                                Exit For
                            End If
                        Next
                    End Using
                Next
                If Not StartGrainCallback(m_Callback, m_cbData, lForRemovePages.Count) Then
                    Return Utils.RC.Cancel
                End If

                Using renderer As OcrPdfRenderer = OcrPdfRenderer.Create(sFileTempNamePart, "tessdata")
                    renderer.BeginDocument("document title")
                    'Render all pages to the Bitmap object and perform OCR.
                    For Each iPage As Integer In lForRemovePages
                        If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                            Return Utils.RC.Cancel
                        End If
                        Using page As PdfPage = pdfDocOuputSrc.Pages(iPage)
                            ' Text objects are removed from the end backward so that indices still
                            ' to be visited stay valid. The bitmap given to OCR then shows only
                            ' the non-text content, and the page's original text layer is kept
                            ' from the second load.
                            For i As Integer = page.PageObjects.Count - 1 To 0 Step -1
                                If page.PageObjects(i).ObjectType = PageObjectTypes.FPDF_PAGEOBJ_TEXT Then
                                    page.PageObjects.RemoveAt(i)
                                End If
                            Next
                            ' Writes the edited object list back into the page content before
                            ' rendering, reporting progress through GenerateContentCallback.
                            Pdfium.FPDFPage_GenerateContentEx(page.Handle, IntPtr.Zero, AddressOf GenerateContentCallback, IntPtr.Zero)
                            Dim width As Integer = CCommon.PDF2Pixels(page.Width, dataExchange.nOCRResolution)
                            Dim height As Integer = CCommon.PDF2Pixels(page.Height, dataExchange.nOCRResolution)
                            'Create empty bitmap
                            Using renderBmp As New PdfBitmap(width, height, True, False)
                                'At first clear background of the bitmap with "white" color
                                renderBmp.FillRect(0, 0, width, height, FS_COLOR.White)
                                'Render all page content to the bitmap
                                page.Render(renderBmp, 0, 0, width, height, PageRotate.Normal, RenderFlags.FPDF_LCD_TEXT)
                                ' Chooses the segmentation mode from the rendered bitmap before
                                ' recognising it.
                                DetectPageSegmentationMode(renderBmp.Image)
                                'Create OcrPix from bitmap
                                Using img As OcrPix = OcrPix.FromBitmap(CType(renderBmp.Image, Bitmap))
                                    'Perform Render operation (calls Tesseract to recognize)
                                    Try
                                        ' A recognition failure is logged and ends the run with
                                        ' WriteError. Returning from here still disposes the
                                        ' renderer and runs the Finally block that deletes the
                                        ' temporary file.
                                        m_OcrAPI.ProcessPage(img, Nothing, 0, renderer)
                                    Catch ex As Exception
                                        CLogging.ErrorMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper.OCRPDFToFile('" & dataExchange.sFile & "') throws an exception in m_OcrAPI.ProcessPage() call: '" & ex.Message & "'")
                                        Return Utils.RC.WriteError
                                    End Try
                                End Using
                            End Using
                            ' Records the source index only after its page was recognised, so
                            ' lAddedPages(i) matches page i of the temporary PDF.
                            lAddedPages.Add(iPage)
                        End Using
                    Next
                    renderer.EndDocument()
                End Using
            End Using
            'copy text objects to the output file
            Using pdfDocOuputSrc As PdfDocument = OpenFile(dataExchange.sFile, dataExchange.saPassword)
                ' Original page count; OCR pages imported next start at this index.
                Dim n As Integer = pdfDocOuputSrc.Pages.Count
                Using pdfDocumentOCR As PdfDocument = OpenFile(sFileTemp, Nothing)
                    If Not StartGrainCallback(m_Callback, m_cbData, pdfDocumentOCR.Pages.Count) Then
                        Return Utils.RC.Cancel
                    End If
                    For Each page As PdfPage In pdfDocumentOCR.Pages
                        If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                            Return Utils.RC.Cancel
                        End If
                        ' On each OCR page, every object that is not text (such as the page image)
                        ' is deleted, leaving only the recognised text.
                        For i As Integer = page.PageObjects.Count - 1 To 0 Step -1
                            If page.PageObjects(i).ObjectType <> PageObjectTypes.FPDF_PAGEOBJ_TEXT Then
                                page.PageObjects.RemoveAt(i)
                            End If
                        Next
                        Pdfium.FPDFPage_GenerateContentEx(page.Handle, IntPtr.Zero, AddressOf GenerateContentCallback, IntPtr.Zero)
                        page.Dispose()
                    Next

                    CPDFiumCommon.RemoveUnusedObjects(pdfDocumentOCR, 0)

                    If pdfDocumentOCR.Pages.Count > 0 Then
                        ' Appends all OCR pages after the original ones. For example, with 10
                        ' source pages and 3 OCRed pages, they land at indices 10 to 12, and index
                        ' 10 pairs with lAddedPages(0).
                        pdfDocOuputSrc.Pages.ImportPages(pdfDocumentOCR, "1-" & pdfDocumentOCR.Pages.Count.ToString, pdfDocOuputSrc.Pages.Count)
                    End If
                End Using

                If Not StartGrainCallback(m_Callback, m_cbData, lAddedPages.Count) Then
                    Return Utils.RC.Cancel
                End If
                For i As Integer = 0 To lAddedPages.Count - 1
                    If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                        Return Utils.RC.Cancel
                    End If
                    Dim srcPage As PdfPage = pdfDocOuputSrc.Pages(lAddedPages(i))
                    Dim dstPage As PdfPage = pdfDocOuputSrc.Pages(n + i)
                    Dim rm As FS_MATRIX = Nothing
                    Dim scaleFactor As Single
                    ' For a rotated source page, builds a rotation by the page angle about the
                    ' origin and a shift by the page size, so the copied text lands in the page's
                    ' unrotated space. For example, a Rotation value of 1 gives 90 degrees and a
                    ' shift of srcPage.Height along x.
                    If srcPage.Rotation <> PageRotate.Normal Then
                        Dim iAngle As Single = CInt(srcPage.Rotation) * 90
                        Dim rad As Decimal = CCommon.Gradus2Radian(iAngle)
                        rm = New FS_MATRIX
                        rm.SetIdentity()
                        rm.Rotate(rad, 0, 0, False)
                        Select Case iAngle
                            Case 0
                                rm.Translate(0, 0, False)
                            Case 90
                                rm.Translate(srcPage.Height, 0, False)
                            Case 180
                                rm.Translate(srcPage.Width, srcPage.Height, False)
                            Case 270
                                rm.Translate(0, srcPage.Width, False)
                        End Select
                    End If
                    ' Ratio between the OCR page and the source page widths. For example, an OCR
                    ' page 1275 wide over a source page 612 wide gives about 2.08, so a 24-point
                    ' font shrinks to about 11.5 and locations shrink by the same factor.
                    scaleFactor = dstPage.Width / srcPage.Width
                    For Each PageObject As PdfPageObject In dstPage.PageObjects
                        If PageObject.ObjectType = PageObjectTypes.FPDF_PAGEOBJ_TEXT Then
                            ' Each text object is cloned, because the OCR page it comes from is
                            ' deleted below.
                            Dim po As PdfTextObject = CType(PageObject.Clone(), PdfTextObject)
                            po.FontSize /= scaleFactor
                            po.Location = New FS_POINTF(po.Location.X / scaleFactor, po.Location.Y / scaleFactor)
                            If Not IsNothing(rm) Then
                                po.Transform(rm)
                            End If
                            srcPage.PageObjects.Add(po)
                        End If
                    Next
                    ' Writes the added text objects into the source page's content, then releases
                    ' both page wrappers.
                    Pdfium.FPDFPage_GenerateContentEx(srcPage.Handle, IntPtr.Zero, AddressOf GenerateContentCallback, IntPtr.Zero)
                    srcPage.Dispose()
                    dstPage.Dispose()
                Next
                ' Deletes the appended OCR pages from the last one back to index n, so earlier
                ' indices do not shift while deleting.
                For index As Integer = n + lAddedPages.Count - 1 To n Step -1
                    pdfDocOuputSrc.Pages.DeleteAt(index)
                Next

                'Copy new pages to output
                Dim newDataExchange As New ITaskProc.Convert_DataExchange(dataExchange)
                ' The assembled document keeps every source page, with OCR text only on the
                ' selected ones, so all its pages are passed on to the save step.
                newDataExchange.SaveSettings.sPageRange = "all"
                If newDataExchange.SaveSettings.GetType = GetType(ITaskProc.CPDFSaveSettings) Then
                    ' A destination password equal to "{*SrcPwd}" (compared case-insensitively) is
                    ' replaced by the password that opened the source, or by Nothing if no
                    ' password was used.
                    If String.Compare(newDataExchange.SaveSettings.sDstPassword, "{*SrcPwd}", True) = 0 Then
                        newDataExchange.SaveSettings.sDstPassword = sTempSrcPwdValue
                    End If
                End If
                ' m_cbData, which still holds the two ConvertFile grains, goes to the save step.
                ' Only on Ok does its output list replace the caller's list.
                Dim rc As Utils.RC = m_PDFiumHelper.ConvertFileShared(pdfDocOuputSrc, newDataExchange, m_cbData)
                If rc = Utils.RC.Ok Then
                    dataExchange.saOutFilesList.Clear()
                    For Each lInfo As ITaskProc.CFileData In newDataExchange.saOutFilesList
                        dataExchange.saOutFilesList.Add(lInfo)
                    Next
                End If
                Return rc
            End Using
        Catch ex As Exception
            ' A wrong-password exception maps to IncorrectPassword; any other exception, including
            ' ones raised after loading, maps to FileLoadingFailed.
            Dim rc As Utils.RC = Utils.RC.FileLoadingFailed
            If ex.GetType Is GetType(Patagames.Pdf.Net.Exceptions.InvalidPasswordException) Then
                rc = Utils.RC.IncorrectPassword
            End If
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper.OCRPDFToFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return rc
        Finally
            Try
                CFileTools.RemoveFile(sFileTemp)
            Catch ex2 As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Both Nothing counts as equal, and exactly one Nothing as unequal. Otherwise the lengths must
    ''' match and each element of arr1 must be found in arr2, ignoring order; for example {A, B} and
    ''' {B, A} both find 2 matches and compare equal.
    ''' </summary>
    Private Function AreEqual(ByVal arr1 As ITaskProc.OCRLanguage(), ByVal arr2 As ITaskProc.OCRLanguage()) As Boolean
        If IsNothing(arr1) And IsNothing(arr2) Then
            Return True
        ElseIf IsNothing(arr1) Or IsNothing(arr2) Then
            Return False
        End If
        If arr1.Count <> arr2.Count Then
            Return False
        End If
        Dim iCountFounded As Integer = 0
        For Each val1 As ITaskProc.OCRLanguage In arr1
            For Each val2 As ITaskProc.OCRLanguage In arr2
                If val1 = val2 Then
                    iCountFounded += 1
                    Exit For
                End If
            Next
        Next
        Return arr1.Count = iCountFounded
    End Function

    ''' <summary>
    ''' Accepts only PDF or text save settings. It makes sure both engines exist with the right
    ''' languages, builds the progress grains for the input type, and dispatches by the lower-cased
    ''' extension, so ".PDF" and ".pdf" take the same path.
    ''' </summary>
    Private Function OCRFileInternal(ByRef dummy As Object, ByRef dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC
        If dataExchange.SaveSettings.GetType IsNot GetType(ITaskProc.CPDFSaveSettings) AndAlso dataExchange.SaveSettings.GetType IsNot GetType(ITaskProc.CTEXTSaveSettings) Then
            Return Utils.RC.FileFormatNotSupported
        End If
        Dim aLangs As ITaskProc.OCRLanguage() = dataExchange.OCRLanguages.ToArray
        If IsNothing(m_OcrAPI) Then
            m_OcrAPI = OcrApi.Create()
            'Init function must be called before all OCR operations
            m_OcrAPI.Init(aLangs)

            oldLangs = aLangs
        Else
            ' Reinitialises the main engine only when the requested language set differs from the
            ' previous one; Release is called before Init.
            If Not AreEqual(CType(oldLangs, ITaskProc.OCRLanguage()), aLangs) Then
                m_OcrAPI.Release()
                m_OcrAPI.Init(aLangs)
                oldLangs = aLangs
            End If
        End If
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPatagamesOCRHelper.OCRFileInternal() list of initialized languages: " + m_OcrAPI.InitLanguages)
        ' The orientation engine is created once and keeps the Osd language and AutoOsd mode for
        ' the life of the helper.
        If IsNothing(m_OcrAPITextDirection) Then
            m_OcrAPITextDirection = OcrApi.Create()
            'Init function must be called before all OCR operations
            m_OcrAPITextDirection.Init(Patagames.Ocr.Enums.Languages.Osd)
            m_OcrAPITextDirection.PageSegmentationMode = PageSegMode.AutoOsd
        End If

        Dim res As Utils.RC = Utils.RC.ReadError

        ' Progress data is rebuilt for every file. Images get one OCR grain of weight 1.
        m_cbData = New ITaskProc.CDataCallback
        Select Case CFileTools.GetFileExt(dataExchange.sFile).ToLower
            Case ".png", ".bmp", ".jpg", ".jpeg", ".jpe", ".tif", ".tiff", ".gif"
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.OCR, .duration = 1})
                res = OCRImageToFile(dataExchange)
            Case ".pdf"
                ' The four OCR grains match the four StartGrainCallback calls in OCRPDFToFile; the
                ' two ConvertFile grains travel with m_cbData into ConvertFileShared.
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.OCR, .duration = CDec(0.1)})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.OCR, .duration = CDec(0.1)})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.OCR, .duration = CDec(0.1)})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.OCR, .duration = CDec(0.1)})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = CDec(0.1)})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = CDec(0.1)})
                res = OCRPDFToFile(dataExchange)
            Case Else
                Return Utils.RC.FileFormatNotSupported
        End Select
        Return res
    End Function

    ''' <summary>
    ''' Sets the licence, then runs the processing function inside a CDocumentCallbackHolder that is
    ''' disposed when the function returns; the first argument is always Nothing.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        SetLicense()
        Using m_cdch As New CDocumentCallbackHolder(m_Callback, m_cbData)
            Return fpf.Invoke(Nothing, dataExchange)
        End Using
    End Function

    ''' <summary>
    ''' The loading settings are stored before processing, because the page-list code reads them
    ''' from m_LoadingSettings.
    ''' </summary>
    Public Function OCRFile(ByRef dataExchange As ITaskProc.OCR_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf OCRFileInternal)
    End Function

    ''' <summary>
    ''' For the OCR procedure, lists PDF and raster images as accepted sources and PDF or text as
    ''' outputs; any other procedure gets InvalidOperation.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.OCR
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Text}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.InvalidOperation
        End Select
    End Function

End Class
