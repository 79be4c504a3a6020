Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows

Imports Patagames.Pdf
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net
Imports Patagames.Pdf.Net.BasicTypes

Imports TaskProcessor.Communicator
Imports TaskProcessor.Jobs
Imports TaskProcessor.Jobs.Include


''' <summary>
''' Wraps a PDF rendering library for the task processor. Each processing entry point stores its
''' loading settings and macro wrapper, then ProcessFile sets up progress grains, opens the source
''' and runs one Internal function on the open document. The source is either a PDF or an image
''' turned into a PDF in memory. Conversion applies the per-page edit actions before writing PDF,
''' raster images or text. Printing walks the pages through the QueryPageSettings and PrintPage
''' events, using the m_PRN_* state this class shares with its base class.
''' </summary>
Public Class CPDFiumHelper
    Inherits CPrintingBase


    ''' <summary>
    ''' Shared key handed to the library's Initialize by SetLicense. Because it is Shared, every
    ''' instance uses the same key, but each instance still initializes the library itself the first
    ''' time it processes something.
    ''' </summary>
    Public Shared m_sLicenseKey As String = "<PDFIUM-LICENSE-KEY>"

    ''' <summary>
    ''' Loading settings of the current call. Every processing entry point sets this before
    ''' ProcessFile runs, and most Internal functions call GetValue on it for keys such as
    ''' SkipRepeatedPages or PDF.DrawAnnotations. Code that reaches those functions by another route
    ''' must set it first.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    ''' <summary>
    ''' Folder for temporary work files. The append mode of SaveAsPDF moves an existing output file
    ''' here while it merges new pages into it. The folder is also passed to the image loaders.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Set once SetLicense has run and never cleared, not even by Dispose. It makes the library
    ''' initialization happen at most once per instance.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Keeps the GP callback delegate reachable while unmanaged code may call it. RenderPagesGP
    ''' creates it the first time it builds a stripe writer, and Dispose releases it.
    ''' </summary>
    Private m_gch As Utils.UnmanagedCallbackHolder(Of GPInterfaceNET.GPInterface.GPCallback) = Nothing

    ''' <summary>
    ''' Document the current print job renders. PrintFileInternal sets it to the collage document or
    ''' to the source, and QueryPageSettings reads pages from it.
    ''' </summary>
    Private m_PRN_pdfiumDoc As Object = Nothing
    ''' <summary>
    ''' Page being printed. QueryPageSettings loads it and PrintPage renders it and then disposes
    ''' it, so the two events must alternate page by page.
    ''' </summary>
    Private m_PRN_pdfiumPage As Object = Nothing

    ''' <summary>
    ''' Password that actually opened the most recently opened source, or Nothing if none was
    ''' needed. SaveAsPDF and CombineFilesList substitute it when the requested output password is
    ''' the literal {*SrcPwd}.
    ''' </summary>
    Private m_sSrcPwdValue As String = Nothing


    ''' <summary>
    ''' Macro wrapper of the current call. The entry points store it, and PrintPage hands it to
    ''' PrintPageCore so the in-print watermarks can expand their macros.
    ''' </summary>
    Private m_MacrosWrapper As Object = Nothing

    ''' <summary>
    ''' Called at the start of ProcessFile and CombineFilesList, so the library is initialized
    ''' lazily by the first real operation rather than by the constructor.
    ''' </summary>
    Private Sub SetLicense()
        If m_bInitialized = False Then
            Patagames.Pdf.Net.PdfCommon.Initialize(m_sLicenseKey, Nothing, Nothing)
        End If
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Copies the log path and progress callback out of the global settings and keeps the printer
    ''' abilities for later print jobs. The license is not set up here.
    ''' </summary>
    Public Sub New(ByVal sHelperFolder As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal pa As CPrintersAbilities)
        Call MyBase.New()

        m_sLogFilePath = gs.m_sLogFilePath

        m_sHelperFolder = sHelperFolder

        m_Callback = gs.Callback
        m_PrintersAbilities = pa

        Return
    End Sub

    ''' <summary>
    ''' Releases the library through the shared PdfCommon.Release, then frees the callback holder if
    ''' RenderPagesGP created one. The file streams that OpenFileViaStream stores in document tags
    ''' are not touched here.
    ''' </summary>
    Public Overrides Sub Dispose()
        Patagames.Pdf.Net.PdfCommon.Release()

        If Not IsNothing(m_gch) Then
            Call m_gch.Dispose()
        End If

        Return
    End Sub


    ''' <summary>
    ''' Builds an in-memory PDF from a raster image file, one page per frame. The GDI+ path is tried
    ''' only when the RasterImageHelperId setting selects it. A non-Ok result or an exception there
    ''' falls through to the GP loader, which is also the default path. The built document comes
    ''' back through pdfiumDoc and the status code as the result.
    ''' </summary>
    Public Shared Function ImageToPDF(ByVal srcFile As String, ByVal useEmbeddedColorManagement As Boolean, _
                                      ByVal loadingSettings As ITaskProc.CLoadingSettings, ByVal sSrcFileExt As String, ByRef pdfiumDoc As PdfDocument, _
                                      ByVal gccb As Pdfium.GenerateContentCallback, ByVal sLogFilePath As String, _
                                      ByVal tpcb As ITaskProc.TPCallback, ByVal tpcbData As ITaskProc.CDataCallback, _
                                      ByVal sHelperFolder As String, ByVal mw As Utils.MacrosWrapper) As Utils.RC
        Dim nRes As Utils.RC = Utils.RC.UndefinedError
        ' GetValue returns the stored setting, which is compared with the GDIPlus helper id. Any
        ' other value goes straight to the GP loader.
        If loadingSettings.GetValue("RasterImageHelperId") = Utils.RasterImageHelperId.GDIPlus Then
            Call CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumHelper.ImageToPDF() - GDI+")
            Try
                ' The Using block disposes the GDI+ bitmap even on the early Return. Only an Ok
                ' result leaves the function here; anything else continues to the GP attempt.
                Using gdiImg As Bitmap = Bitmap.FromFile(srcFile, useEmbeddedColorManagement)
                    nRes = ImageToPDF_GDIPlus(gdiImg, sSrcFileExt, pdfiumDoc, gccb, sLogFilePath, tpcb, tpcbData, sHelperFolder, mw)
                    If Utils.RC.Ok = nRes Then
                        ImageToPDF = nRes
                        Return ImageToPDF
                    End If
                End Using
            Catch ex As Exception

            End Try
        End If
        ' The GP fallback runs when GDI+ was not selected, returned a non-Ok code, or threw. If
        ' Create or LoadFromFile fails, that code is returned unchanged. Otherwise ImageToPDF_GP
        ' decides the result.
        Using gpImg As New GPInterfaceNET.GPImageWrapper
            Call CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumHelper.ImageToPDF() - GP")
            nRes = gpImg.Create()
            If Utils.RC.Ok = nRes Then
                nRes = gpImg.LoadFromFile(srcFile)
                If Utils.RC.Ok = nRes Then
                    ImageToPDF = ImageToPDF_GP(gpImg, sSrcFileExt, pdfiumDoc, gccb, sLogFilePath, tpcb, tpcbData)
                    Return ImageToPDF
                End If
            End If
        End Using
        ImageToPDF = nRes
        Return ImageToPDF
    End Function

    ''' <summary>
    ''' Converts every frame of a GP-loaded image into one PDF page whose size is the frame's
    ''' physical size. Progress is one grain with one step per frame. The image object on each page
    ''' is scaled so it covers the page exactly.
    ''' </summary>
    Public Shared Function ImageToPDF_GP(ByVal gpImg As GPInterfaceNET.GPImageWrapper, ByVal sSrcFileExt As String, ByRef pdfiumDoc As PdfDocument, ByVal gccb As Pdfium.GenerateContentCallback, ByVal sLogFilePath As String, ByVal tpcb As ITaskProc.TPCallback, ByVal tpcbData As ITaskProc.CDataCallback) As Utils.RC
        Call CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumHelper.ImageToPDF_GP() entry")

        pdfiumDoc = Nothing

        Try
            Dim info As GPInterfaceNET.GPInterface.Data_GetInfo = gpImg.Info
            ' The page count arrives as a pointer-sized value and is narrowed to Integer. A count
            ' of 0 skips the loop and yields an empty document with Ok.
            Dim nPagesQuantity As Integer = info.pages.ToInt32()

            ' StartGrainCallback returns False when the user cancels. In that case Cancel is
            ' returned before any document is created, and pdfiumDoc stays Nothing.
            If Not CHelperCallbackBase.StartGrainCallback(tpcb, tpcbData, nPagesQuantity) Then
                ImageToPDF_GP = Utils.RC.Cancel
                Return ImageToPDF_GP
            End If

            ' The new document is created only after the grain has started. From here on,
            ' pdfiumDoc refers to the partially built document.
            pdfiumDoc = PdfDocument.CreateNew(Nothing)

            Dim nActualPage As Integer
            For nActualPage = 1 To nPagesQuantity
                If Not CHelperCallbackBase.StartPageCallback(tpcb, tpcbData, 1) Then
                    ImageToPDF_GP = Utils.RC.Cancel
                    Return ImageToPDF_GP
                End If

                ' The loop counts frames from 1 while SeekToPage expects a zero-based index, hence
                ' the minus one.
                Dim nRes As Utils.RC = gpImg.SeekToPage(nActualPage - 1)
                If Utils.RC.Ok <> nRes Then
                    ImageToPDF_GP = nRes
                    Return ImageToPDF_GP
                End If


                ' CreateBitmap_GP reports its status through nRes, which is passed by reference.
                ' The status must be checked before the bitmap is used.
                Using pdfiumBmp As PdfBitmap = CPDFiumCommon.CreateBitmap_GP(gpImg, nRes)
                    If Utils.RC.Ok <> nRes Then
                        CLogging.ErrorMsgToLog(sLogFilePath, String.Format("CreateBitmap_GP() fail; {0}", nRes.GetDescription()))
                        ImageToPDF_GP = nRes
                        Return ImageToPDF_GP
                    End If

                    '://////////////////////////////////////////////
                    Using pdfiumPathObj As PdfImageObject = PdfImageObject.Create(pdfiumDoc)
                        pdfiumPathObj.SetBitmap(pdfiumBmp)
                        ' Converts the frame's pixel size to PDF units using the resolution the GP
                        ' loader reports for each axis. This lets images with different X and Y
                        ' resolutions keep their physical proportions.
                        Dim width As Decimal = CCommon.Pixels2PDF(gpImg.Width, gpImg.Info.xres)
                        Dim height As Decimal = CCommon.Pixels2PDF(gpImg.Height, gpImg.Info.yres)
                        ' A PDF image is drawn into the unit square. Resetting the matrix to
                        ' identity and then scaling by width and height makes the image fill the
                        ' page from its origin.
                        pdfiumPathObj.Matrix = New Patagames.Pdf.FS_MATRIX(1.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F)
                        pdfiumPathObj.Transform(width, 0.0F, 0.0F, height, 0.0F, 0.0F)

                        ' The page is appended with exactly the image's size and is then fetched
                        ' again by its last index to receive the image object.
                        pdfiumDoc.Pages.InsertPageAt(pdfiumDoc.Pages.Count, width, height)

                        Using pdfiumPage As PdfPage = pdfiumDoc.Pages(pdfiumDoc.Pages.Count - 1)
                            pdfiumPage.PageObjects.Add(pdfiumPathObj)

                            ' GenerateContentEx writes the added page object into the page's
                            ' content stream, passing the progress callback gccb. Its Boolean
                            ' result is not checked.
                            Dim bRet As Boolean = Pdfium.FPDFPage_GenerateContentEx(pdfiumPage.Handle, IntPtr.Zero, gccb, IntPtr.Zero)
                        End Using

                    End Using
                    '://///////////////////////////////////
                End Using
            Next

            ImageToPDF_GP = Utils.RC.Ok
        Catch ex As Exception
            ' Any exception closes the partial document, which sets pdfiumDoc back to Nothing, and
            ' reports ReadError.
            Call CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumHelper.ImageToPDF_GP() throws an exception: '" & ex.Message & "'")
            CloseDoc(pdfiumDoc, sLogFilePath)
            ImageToPDF_GP = Utils.RC.ReadError
        End Try

        Return ImageToPDF_GP
    End Function

    ''' <summary>
    ''' GDI+ counterpart of ImageToPDF_GP. It selects each frame of an already loaded Bitmap and
    ''' builds a page sized from the frame's pixel size and resolution. The image object is scaled
    ''' to cover the page.
    ''' </summary>
    Public Shared Function ImageToPDF_GDIPlus(ByVal gdiImg As Bitmap, ByVal sSrcFileExt As String, ByRef pdfiumDoc As PdfDocument, ByVal gccb As Pdfium.GenerateContentCallback, ByVal sLogFilePath As String, ByVal tpcb As ITaskProc.TPCallback, ByVal tpcbData As ITaskProc.CDataCallback, ByVal sHelperFolder As String, ByVal mw As Utils.MacrosWrapper) As Utils.RC
        Call CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumHelper.ImageToPDF_GDIPlus() entry")

        pdfiumDoc = Nothing

        Try
            '////////////////////////////////////////
            Dim pageDimension As FrameDimension = CGDIImageHelper.GetFrameDimensionID(sSrcFileExt)
            ' The frame count is taken along the frame dimension chosen for the source extension.
            ' For single-frame images this is 1.
            Dim nPagesQuantity As Integer = gdiImg.GetFrameCount(pageDimension)

            If Not CHelperCallbackBase.StartGrainCallback(tpcb, tpcbData, nPagesQuantity) Then
                ImageToPDF_GDIPlus = Utils.RC.Cancel
                Return ImageToPDF_GDIPlus
            End If

            pdfiumDoc = PdfDocument.CreateNew(Nothing)

            Dim nActualPage As Integer
            For nActualPage = 1 To nPagesQuantity Step 1
                If Not CHelperCallbackBase.StartPageCallback(tpcb, tpcbData, 1) Then
                    ImageToPDF_GDIPlus = Utils.RC.Cancel
                    Return ImageToPDF_GDIPlus
                End If

                ' SelectActiveFrame makes Width, Height and the resolutions below describe the
                ' chosen frame. The index is zero-based while the loop counts from 1.
                gdiImg.SelectActiveFrame(pageDimension, nActualPage - 1)

                ' The reported resolution goes through DPItoValidValue before the pixel size is
                ' turned into PDF units for the page and the image scale.
                Dim width As Decimal = CCommon.Pixels2PDF(gdiImg.Width, CCommon.DPItoValidValue(gdiImg.HorizontalResolution))
                Dim height As Decimal = CCommon.Pixels2PDF(gdiImg.Height, CCommon.DPItoValidValue(gdiImg.VerticalResolution))

                '://////////////////////////////////////////////
                Using pdfiumBmp As PdfBitmap = CPDFiumCommon.CreateBitmap(gdiImg)
                    ' The image object is scaled to the page size in the same way as in the GP
                    ' path: identity matrix first, then a scale by width and height.
                    Using pdfiumPathObj As PdfImageObject = PdfImageObject.Create(pdfiumDoc)
                        pdfiumPathObj.SetBitmap(pdfiumBmp)
                        pdfiumPathObj.Matrix = New Patagames.Pdf.FS_MATRIX(1.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F)
                        pdfiumPathObj.Transform(width, 0.0F, 0.0F, height, 0.0F, 0.0F)

                        pdfiumDoc.Pages.InsertPageAt(pdfiumDoc.Pages.Count, width, height)

                        Using pdfiumPage As PdfPage = pdfiumDoc.Pages(pdfiumDoc.Pages.Count - 1)
                            pdfiumPage.PageObjects.Add(pdfiumPathObj)
                            ' Regenerates the page content so the image object is written into the
                            ' page, reporting progress through gccb.
                            Dim bRet As Boolean = Pdfium.FPDFPage_GenerateContentEx(pdfiumPage.Handle, IntPtr.Zero, gccb, IntPtr.Zero)
                        End Using
                    End Using
                End Using
                '://///////////////////////////////////
            Next

            ImageToPDF_GDIPlus = Utils.RC.Ok
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumHelper.ImageToPDF_GDIPlus() throws an exception: '" & ex.Message & "'")
            CloseDoc(pdfiumDoc, sLogFilePath)
            ' Steps the grain counter back by one after a failure. ImageToPDF then falls through
            ' to the GP loader, which starts a grain of its own for the same image.
            tpcbData.nActualGrain -= 1
            ImageToPDF_GDIPlus = Utils.RC.ReadError
        End Try

        Return ImageToPDF_GDIPlus
    End Function

    ''' <summary>
    ''' Asks the base class's file-info object for the type twice, first with the flag True and then
    ''' with False, and returns the first answer that succeeds. If both fail, the result is Unknown.
    ''' </summary>
    Public Shared Function GetFileType(ByVal sFile As String) As Utils.FileType
        Dim nFileType As Utils.FileType = Utils.FileType.Unknown
        If Utils.RC.Ok = m_FileInfo.GetFileType(sFile, nFileType, True) Then
            GetFileType = nFileType
        ElseIf Utils.RC.Ok = m_FileInfo.GetFileType(sFile, nFileType, False) Then
            GetFileType = nFileType
        Else
            GetFileType = Utils.FileType.Unknown
        End If

        Return GetFileType
    End Function

    ''' <summary>
    ''' Opens a PDF from a FileStream that allows other readers and writers (FileShare.ReadWrite),
    ''' so a file still held open elsewhere can be read. On success the stream is stored in the
    ''' document's Tag, which keeps it referenced while the document uses it.
    ''' </summary>
    Public Shared Function OpenFileViaStream(ByVal sFile As String, ByVal sPassword As String, ByVal sLogFilePath As String, ByRef pdfiumDoc As PdfDocument) As Utils.RC
        pdfiumDoc = Nothing
        Dim fs As FileStream = Nothing
        Try
            fs = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' A new PdfForms object is attached at load time, so form fields are available later
            ' to RenderForms in RenderPagesGP.
            pdfiumDoc = PdfDocument.Load(fs, New Patagames.Pdf.Net.PdfForms, sPassword, False)
            pdfiumDoc.Tag = fs
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumHelper.OpenFileViaStream('" & sFile & "') throws an exception: '" & ex.Message & "'")

            ' On failure the stream, if it was opened at all, is disposed before the exception is
            ' mapped to a result code.
            If Not IsNothing(fs) Then
                fs.Dispose()
            End If

            ' The match is on the exact runtime type. A subclass such as FileNotFoundException
            ' therefore does not take the IOException branch and ends up as ReadError.
            Select Case ex.GetType()
                Case GetType(System.IO.IOException)
                    ' The low 16 bits of the HResult hold the Win32 error code, and 32 is the
                    ' sharing-violation code. In that case the process holding the lock is logged
                    ' and FileIsLocked is returned.
                    If (CType(ex, IOException).GetHResult() And &HFFFF) = 32 Then
                        Dim busy_msg As String = CFileTools.WhoIsLockingAsString(sFile)
                        If Not busy_msg.IsNullOrEmpty() Then
                            CLogging.ErrorMsgToLog(sLogFilePath, busy_msg)
                        End If
                        Return Utils.RC.FileIsLocked
                    Else
                        Return Utils.RC.FileIOError
                    End If
                Case GetType(Patagames.Pdf.Net.Exceptions.InvalidPasswordException)
                    Return Utils.RC.NeedsPassword
                Case GetType(Patagames.Pdf.Net.Exceptions.BadFormatException)
                    Return Utils.RC.CrcError
                Case Else
                    Return Utils.RC.ReadError
            End Select
        End Try

        ' A document that loaded but has no pages is treated as unreadable. Only a document with
        ' at least one page yields Ok.
        If IsNothing(pdfiumDoc) OrElse IsNothing(pdfiumDoc.Pages) Then
            OpenFileViaStream = Utils.RC.ReadError
        ElseIf pdfiumDoc.Pages.Count > 0 Then
            OpenFileViaStream = Utils.RC.Ok
        Else
            OpenFileViaStream = Utils.RC.ReadError
        End If
    End Function

    ''' <summary>
    ''' Opens any supported input as a PDF document by dispatching on the detected file type. PDFs
    ''' load directly. Raster images go either through JPEG re-encoding or through ImageToPDF. WMF
    ''' is rasterized first. Any other type returns FileFormatNotSupported at once.
    ''' </summary>
    Public Shared Function OpenFile(ByVal sFile As String, ByVal sPassword As String, ByVal loadingSettings As ITaskProc.CLoadingSettings, ByRef pdfiumDoc As PdfDocument, ByVal mw As Utils.MacrosWrapper, ByVal sLogFilePath As String, ByVal sHelperFolder As String, ByVal gccb As Pdfium.GenerateContentCallback, ByVal tpcb As ITaskProc.TPCallback, ByVal tpcbData As ITaskProc.CDataCallback) As Utils.RC
        Call CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumHelper.OpenFile() entry")

        pdfiumDoc = Nothing

        Dim nRes As Utils.RC = Utils.RC.ReadError
        Try
            ' The source path and detected type are logged before the dispatch, so the log shows
            ' which branch was taken.
            Call CLogging.SpannedMsgToLog(sLogFilePath, "sFile = '" & sFile & "'")
            Dim nFileType As Utils.FileType = GetFileType(sFile)
            Call CLogging.SpannedMsgToLog(sLogFilePath, "nFileType = " & nFileType.ToString())
            Select Case nFileType
                Case Utils.FileType.Pdf
                    nRes = OpenFileViaStream(sFile, sPassword, sLogFilePath, pdfiumDoc)
                Case Utils.FileType.Bmp, Utils.FileType.Tiff, Utils.FileType.Jpeg, Utils.FileType.Png, Utils.FileType.Gif, Utils.FileType.J2k
                    ' With PDF.LoadImageAsJPEG set, the image is embedded through
                    ' CPDFiumImageHelper at the configured JPEG quality and PDF version 1.3.
                    ' Otherwise ImageToPDF keeps the decoded frames as bitmaps.
                    If CBool(loadingSettings.GetValue("PDF.LoadImageAsJPEG")) Then
                        Dim quality As Integer = CInt(loadingSettings.GetValue("PDF.LoadImageAsJPEGQuality"))
                        nRes = CPDFiumImageHelper.Image2PDF(sFile, pdfiumDoc, ITaskProc.EPDFFileVersion.v13, sHelperFolder, sLogFilePath, mw, gccb, quality)
                    Else
                        ' The lower-cased extension is passed so the GDI+ path can choose the
                        ' matching frame dimension. True enables embedded color management.
                        nRes = ImageToPDF(sFile, True, loadingSettings, CFileTools.GetFileExt(sFile).ToLower, pdfiumDoc, gccb, sLogFilePath, tpcb, tpcbData, sHelperFolder, mw)
                    End If
                Case Utils.FileType.Wmf
                    ' A metafile is drawn into a full-size Bitmap through GetThumbnailImage. The
                    ' source resolution is then copied so the page keeps the metafile's physical
                    ' size. The result is handled as a single-frame ".bmp" image.
                    Using srcImg = Bitmap.FromFile(sFile)
                        Using dstImg = DirectCast(srcImg.GetThumbnailImage(srcImg.Width, srcImg.Height, Nothing, Nothing), Bitmap)
                            dstImg.SetResolution(srcImg.HorizontalResolution, srcImg.VerticalResolution)
                            nRes = ImageToPDF_GDIPlus(dstImg, ".bmp", pdfiumDoc, gccb, sLogFilePath, tpcb, tpcbData, sHelperFolder, mw)
                        End Using
                    End Using
                Case Else
                    Return Utils.RC.FileFormatNotSupported
            End Select
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            nRes = Utils.RC.ReadError
        End Try

        ' Final check. A non-Ok code passes through unchanged, while Ok still needs a document
        ' with at least one page. An exception thrown while inspecting the pages is swallowed and
        ' also reported as ReadError.
        Try
            If Utils.RC.Ok <> nRes Then
                Return nRes
            End If

            If IsNothing(pdfiumDoc) OrElse IsNothing(pdfiumDoc.Pages) Then
                Return Utils.RC.ReadError
            ElseIf pdfiumDoc.Pages.Count > 0 Then
                Return Utils.RC.Ok
            End If
        Catch ex As Exception
        End Try

        Return Utils.RC.ReadError
    End Function

    ''' <summary>
    ''' Disposes the document and sets the caller's variable to Nothing. A Nothing argument is
    ''' ignored. If Dispose throws, the error is logged and the variable keeps its value.
    ''' </summary>
    Public Shared Sub CloseDoc(ByRef pdfiumDoc As PdfDocument, ByVal sLogFilePath As String)
        If IsNothing(pdfiumDoc) Then
            Exit Sub
        End If

        Try
            pdfiumDoc.Dispose()
            pdfiumDoc = Nothing
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Counts the pages that dataExchange.sPageRange selects from the document's page count, using
    ''' 1 as the first page number. nPages is zeroed first, so a failure leaves 0 there alongside
    ''' ReadError.
    ''' </summary>
    Private Function CalculateTotalPagesQuantityInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim nRes As Utils.RC = Utils.RC.UndefinedError
        dataExchange.nPages = 0
        Try
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pdfiumDoc.Pages.Count, dataExchange.sPageRange, 1, False)
            nRes = Utils.RC.Ok
        Catch ex As Exception
            nRes = Utils.RC.ReadError
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return nRes
    End Function

    ''' <summary>
    ''' Renders the selected pages into TIFF, JPEG or PNG files. Each page is drawn in horizontal
    ''' stripes into one reusable bitmap and streamed to a GP StrippedImage writer, so a whole
    ''' high-resolution page never has to be held in memory. Multi-page TIFF appends every page to
    ''' one file; all other cases write one file per page.
    ''' </summary>
    Private Function RenderPagesGP(ByVal pdfiumDoc As PdfDocument, ByVal dataExchange As ITaskProc.Convert_DataExchange, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.RenderPagesGP() entry")

        Dim nRes As Utils.RC = Utils.RC.UndefinedError

        ' Base render flags: LCD text and forced halftone. Annotations, grayscale and the
        ' no-smoothing flags are added below depending on settings and output format.
        Dim rndFlags As RenderFlags = RenderFlags.FPDF_LCD_TEXT Or RenderFlags.FPDF_RENDER_FORCEHALFTONE
        ' Upper limit on the length of the paths that GenerateFilePath builds.
        Dim nMaxPath As Integer = 2048
        If CBool(m_LoadingSettings.GetValue("PDF.DrawAnnotations")) Then
            rndFlags = rndFlags Or RenderFlags.FPDF_ANNOT
        End If

        ' With antialiasing off, smoothing is turned off for text, images and vector paths alike.
        If Not dataExchange.SaveSettings.bUseAntialiasing Then
            rndFlags = rndFlags Or (RenderFlags.FPDF_RENDER_NO_SMOOTHTEXT Or RenderFlags.FPDF_RENDER_NO_SMOOTHIMAGE Or RenderFlags.FPDF_RENDER_NO_SMOOTHPATH)
        End If

        Try
            ' The list holds 1-based page numbers in output order, which allows reversal and
            ' skipped repeats. Nothing means the range selects no page.
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pdfiumDoc.Pages.Count, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
            If IsNothing(pages) Then
                Return Utils.RC.NoPagesInRange
            End If

            ' One grain with one step per selected page; False means the user cancelled.
            If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, pages.Count) Then
                Return Utils.RC.Cancel
            End If

            Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
            Dim bIsAlphaSupported As Boolean = False
            Dim bIsStripped As Boolean = False
            ' The ini object carries the writer's parameters. Format keys are set once below,
            ' while the size, stripe and output keys are overwritten for every page.
            Dim paramIniFile As IniFile = New IniFile

            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CTIFFSaveSettings)
                    Dim ss As ITaskProc.CTIFFSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CTIFFSaveSettings)
                    bIsAlphaSupported = CCommon.HasAlphaChannel(ss.ts.PixelType)
                    ' Pages are appended into one TIFF only when more than one page is rendered
                    ' and the multipage mode is not Split. A single page, or Split mode, gives one
                    ' file per page.
                    bIsStripped = pages.Count > 1 And ITaskProc.EMultipageMode.Split <> ss.nMultipageMode
                    If CCommon.IsGrayscaleCS(ss.ts.PixelType) Then
                        rndFlags = rndFlags Or RenderFlags.FPDF_GRAYSCALE
                    End If

                    Call paramIniFile.SetInt("Image", "PixelType", ss.ts.PixelType, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "PictureFormat", Utils.FileType.Tiff, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "TiffCompression", ss.ts.Compression, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "Dithering", CInt(ss.ts.Dithering), 0, Nothing)
                Case GetType(ITaskProc.CJPEGSaveSettings)
                    Dim ss As ITaskProc.CJPEGSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CJPEGSaveSettings)
                    ' JPEG cannot store alpha, so the stripe bitmap is always created without an
                    ' alpha channel for it.
                    bIsAlphaSupported = False
                    If CCommon.IsGrayscaleCS(ss.js.PixelType) Then
                        rndFlags = rndFlags Or RenderFlags.FPDF_GRAYSCALE
                    End If

                    Call paramIniFile.SetInt("Image", "PixelType", ss.js.PixelType, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "PictureFormat", Utils.FileType.Jpeg, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "JpegQuality", ss.js.JpegQuality, 0, Nothing)
                Case GetType(ITaskProc.CPNGSaveSettings)
                    Dim ss As ITaskProc.CPNGSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CPNGSaveSettings)
                    bIsAlphaSupported = CCommon.HasAlphaChannel(ss.ps.PixelType)
                    If CCommon.IsGrayscaleCS(ss.ps.PixelType) Then
                        rndFlags = rndFlags Or RenderFlags.FPDF_GRAYSCALE
                    End If

                    Call paramIniFile.SetInt("Image", "PixelType", ss.ps.PixelType, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "PictureFormat", Utils.FileType.Png, 0, Nothing)
                Case Else
                    ' Only the three raster save-settings types are handled here; any other type
                    ' is rejected before a page is rendered.
                    Return Utils.RC.FileFormatNotSupported
            End Select

            ' Number of pages handled so far. It marks the first page, where the multi-page TIFF
            ' path is fixed, and the last page, where that file is reported.
            Dim nActualPagesCounter As Integer = 0
            Dim sOutFile As String = Nothing

            For Each nActualPageIdx As Integer In pages
                If Not CHelperCallbackBase.StartPageCallback(m_Callback, cbData, 1) Then
                    Return Utils.RC.Cancel
                End If

                ' Page numbers are 1-based and the collection index is 0-based. The page is
                ' disposed at the end of each iteration.
                Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx - 1)
                    nActualPagesCounter += 1
                    ' Page size in device pixels at the output resolution, rounded up, so a
                    ' fractional width such as 2550.2 becomes 2551 and no edge column is lost.
                    Dim width As Integer = Convert.ToInt32(Math.Ceiling(CCommon.PDF2Pixels(CPDFiumCommon.GetPageWidth(pdfiumPage), dataExchange.SaveSettings.nResolution)))
                    Dim height As Integer = Convert.ToInt32(Math.Ceiling(CCommon.PDF2Pixels(CPDFiumCommon.GetPageHeight(pdfiumPage), dataExchange.SaveSettings.nResolution)))
                    ' Stripe height: at most the page height and at most the library's limit for
                    ' an ARGB bitmap of this width. It is then shrunk so one stripe holds about 2
                    ' million pixels. For example, 2550×3300 gives mpixels = 8,415,000/2,000,000 =
                    ' 4.2075 and a stripe height of 3300/4.2075, which rounds to 784; 2550×784 is
                    ' 1,999,200 pixels.
                    Dim nMaxHeight As Integer = Math.Min(height, CPDFiumCommon.GetMaxImageHeight(width, height, Patagames.Pdf.Enums.BitmapFormats.FXDIB_Argb))
                    Dim mpixels As Decimal = CType(nMaxHeight * width, Decimal) / 2000000
                    If mpixels > 1 Then
                        nMaxHeight = Convert.ToInt32(CType(nMaxHeight, Decimal) / mpixels)
                    End If
                    ' Keeps the stripe at least one row high, even for very wide pages where the
                    ' division above drops below 1.
                    nMaxHeight = If(nMaxHeight > 1, nMaxHeight, 1)

                    Call paramIniFile.SetInt("Image", "Width", width, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "Height", height, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "StripeHeight", nMaxHeight, 0, Nothing)
                    Call paramIniFile.SetInt("Image", "StripePixelFormat", 2498570, 0, Nothing)
                    Call paramIniFile.SetDecimal("Image", "XRes", dataExchange.SaveSettings.nResolution, 0)
                    Call paramIniFile.SetDecimal("Image", "YRes", dataExchange.SaveSettings.nResolution, 0)

                    Using imgWriter As GPInterfaceNET.StrippedImage = New GPInterfaceNET.StrippedImage
                        nRes = imgWriter.Create(paramIniFile)
                        If Utils.RC.Ok <> nRes Then
                            Return nRes
                        End If

                        ' The callback holder is created once and reused by every later page and
                        ' call on this instance.
                        If IsNothing(m_gch) Then
                            m_gch = New Utils.UnmanagedCallbackHolder(Of GPInterfaceNET.GPInterface.GPCallback)(AddressOf CGPHelper.GPCallbackAdaper, Me)
                        End If
                        ' CInt rounds to the nearest whole number, so the count can be one too
                        ' high: 3700/1000 gives 3.7, which becomes 4, plus 1 for the remainder,
                        ' giving 5. The check on h inside the loop stops at such a surplus stripe.
                        Dim nStripes As Integer = CInt(CDbl(height) / CDbl(nMaxHeight) + (If((CCommon.DivRemainder(height, nMaxHeight) > 0), 1, 0)))
                        ' One bitmap of full page width and stripe height is reused for every
                        ' stripe of the page. Alpha is kept only where the output format supports
                        ' it.
                        Using bmp As PdfBitmap = New PdfBitmap(width, nMaxHeight, bIsAlphaSupported, False)
                            For nActualStripe As Integer = 0 To nStripes - 1 Step 1
                                ' Rows still left below this stripe. The last stripe usually needs
                                ' fewer than nMaxHeight rows.
                                Dim h As Integer = height - (nActualStripe * nMaxHeight)
                                If 0 >= h Then
                                    Exit For
                                End If

                                h = Math.Min(nMaxHeight, h)
                                ' Only the rows this stripe uses are cleared to white, so
                                ' transparent page areas come out white.
                                bmp.FillRect(0, 0, width, h, FS_COLOR.White)
                                ' The page is rendered at full size, shifted up by the rows
                                ' already written, so the bitmap catches only this stripe and the
                                ' rest is clipped. Stripe 2 with 784-row stripes uses an offset of
                                ' -1568 and captures rows 1568 to 2351.
                                pdfiumPage.Render(bmp, 0, 0 - (nActualStripe * nMaxHeight), width, height, Patagames.Pdf.Enums.PageRotate.Normal, rndFlags)
                                ' Form fields are drawn over the page content with the same size
                                ' and offset, so they line up with the stripe.
                                pdfiumPage.RenderForms(bmp, 0, 0 - (nActualStripe * nMaxHeight), width, height, Patagames.Pdf.Enums.PageRotate.Normal, rndFlags)
                                nRes = imgWriter.AddStripe(nActualStripe, bmp.Image)
                                If Utils.RC.Ok <> nRes Then
                                    Return nRes
                                End If

                                ' A keep-alive call after every stripe lets the user cancel a long
                                ' page render partway through.
                                m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
                                If Not CHelperCallbackBase.CallbackHandler(m_Callback, m_cbData) Then
                                    Return Utils.RC.Cancel
                                End If
                            Next
                        End Using

                        If bIsStripped Then
                            ' First page of a multi-page TIFF: the output path is generated once,
                            ' and the Append flag is set in the shared parameters that the
                            ' following pages' writers also use.
                            If 1 >= nActualPagesCounter Then
                                Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                                sOutFile = Nothing
                                ' When GenerateFilePath returns False, the entry is recorded with
                                ' length 0 and the whole call ends as Ok without writing any
                                ' image.
                                If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                    Return Utils.RC.Ok
                                End If

                                Call paramIniFile.SetString("Image", "OutFilepath", sOutFile, 0)
                                Call paramIniFile.SetBool("Image", "Append", True, 0)
                            End If

                            nRes = imgWriter.SaveToFile()
                            If Utils.RC.Ok <> nRes Then
                                Return nRes
                            End If

                            ' The combined TIFF is added to the output list only after its last
                            ' page has been appended, using the final file length.
                            If pages.Count = nActualPagesCounter Then
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                            End If
                        Else
                            ' Split output: each page gets its own path, built from its page
                            ' number and the total number of pages. Append is off, so each file is
                            ' written fresh.
                            Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, nActualPageIdx, dataExchange.SaveSettings.sOutFolder, pages.Count, "")
                            sOutFile = Nothing
                            If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Return Utils.RC.Ok
                            End If

                            Call paramIniFile.SetString("Image", "OutFilepath", sOutFile, 0)
                            Call paramIniFile.SetBool("Image", "Append", False, 0)

                            nRes = imgWriter.SaveToFile()
                            If Utils.RC.Ok <> nRes Then
                                Return nRes
                            End If

                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        End If
                        '/////////
                    End Using
                End Using
            Next

        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPdfiumHelper.RenderPagesGP() throws an exception: '" & ex.Message & "'")
            nRes = Utils.RC.InternalError
        End Try

        Return nRes
    End Function

    ''' <summary>
    ''' Opens a text writer through the LongFile helpers. For any mode other than Append, an
    ''' existing file is deleted first, so Create starts from an empty file. Append keeps the
    ''' current content.
    ''' </summary>
    Private Function CreateLongFileStream(ByVal sFile As String, ByVal fm As FileMode, ByVal fa As FileAccess, ByVal fs As FileShare, ByVal enc As Encoding) As StreamWriter
        If (FileMode.Append <> fm) And LongFile.FileExists(sFile) Then
            Call LongFile.DeleteFile(sFile)
        End If
        Return New StreamWriter(LongFile.OpenFileStream(sFile, fm, fa, fs), enc)
    End Function

    ''' <summary>
    ''' Writes the plain text of the selected pages, one WriteLine per page. AsIs puts all pages
    ''' into a newly generated file. Append adds to an existing file, which is first deleted when
    ''' overwrite is set. Split writes one file per page and skips pages that get no path.
    ''' </summary>
    Private Function SaveAsTXT(ByVal pdfiumDoc As PdfDocument, ByVal dataExchange As ITaskProc.Convert_DataExchange, _
                               ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Dim nRes As Utils.RC = Utils.RC.UndefinedError

        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)

        Dim nMaxPath As Integer = 2048

        Try
            '//////////////////////////////////////////////////////////
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pdfiumDoc.Pages.Count, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
            If IsNothing(pages) Then
                Return Utils.RC.NoPagesInRange
            End If

            Select Case dataExchange.SaveSettings.nMultipageMode
                Case ITaskProc.EMultipageMode.AsIs
                    If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, pages.Count) Then
                        Return Utils.RC.Cancel
                    End If

                    Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sOutFile As String = Nothing
                    If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return Utils.RC.Ok
                    End If

                    Using sw = CreateLongFileStream(sOutFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite, Encoding.UTF8)
                        For Each nActualPageIdx As Integer In pages
                            If Not CHelperCallbackBase.StartPageCallback(m_Callback, cbData, 1) Then
                                Return Utils.RC.Cancel
                            End If

                            Dim pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx - 1)


                            ' The text is read from a rectangle covering the whole page, from the
                            ' origin to the page's width and height.
                            Dim sText As String = pdfiumPage.Text.GetBoundedText(0, 0, CPDFiumCommon.GetPageWidth(pdfiumPage), CPDFiumCommon.GetPageHeight(pdfiumPage))
                            sw.WriteLine(sText)

                            ' The page is not in a Using block, so it is disposed explicitly once
                            ' its text has been written.
                            pdfiumPage.Dispose()
                        Next
                    End Using
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))

                    nRes = Utils.RC.Ok
                Case ITaskProc.EMultipageMode.Append
                    If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, pages.Count) Then
                        Return Utils.RC.Cancel
                    End If

                    ' The overwrite mode given to the path generator is -1 here. The user's
                    ' overwrite setting is applied separately just below, by removing the file
                    ' before appending.
                    Dim pgi As New CPathGeneratorInfo(-1, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sOutFile As String = Nothing
                    If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return Utils.RC.Ok
                    End If
                    Call CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)

                    ' The overwrite setting acts as a flag: any non-zero value deletes the
                    ' existing file, so the appended text starts a new file.
                    If dataExchange.SaveSettings.nOverwriteExistingFile Then
                        Call CFileTools.RemoveFile(sOutFile)
                    End If

                    Using sw = CreateLongFileStream(sOutFile, FileMode.Append, FileAccess.ReadWrite, FileShare.ReadWrite, Encoding.UTF8)
                        For Each nActualPageIdx As Integer In pages
                            If Not CHelperCallbackBase.StartPageCallback(m_Callback, cbData, 1) Then
                                Return Utils.RC.Cancel
                            End If

                            Dim pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx - 1)


                            Dim sText As String = pdfiumPage.Text.GetBoundedText(0, 0, CPDFiumCommon.GetPageWidth(pdfiumPage), CPDFiumCommon.GetPageHeight(pdfiumPage))
                            sw.WriteLine(sText)

                            pdfiumPage.Dispose()
                        Next
                    End Using
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))

                    nRes = Utils.RC.Ok
                Case ITaskProc.EMultipageMode.Split
                    For Each nActualPageIdx As Integer In pages
                        If Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1) Then
                            Return Utils.RC.Cancel
                        End If

                        Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, nActualPageIdx, dataExchange.SaveSettings.sOutFolder, pages.Count, "")
                        Dim sOutFile As String = Nothing
                        If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                            ' In Split mode a page without a path is recorded with length 0, and
                            ' the loop continues with the next page instead of ending the call.
                            Continue For
                        End If

                        Using sw = CreateLongFileStream(sOutFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite, Encoding.UTF8)
                            Dim pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx - 1)


                            Dim sText As String = pdfiumPage.Text.GetBoundedText(0, 0, CPDFiumCommon.GetPageWidth(pdfiumPage), CPDFiumCommon.GetPageHeight(pdfiumPage))
                            sw.WriteLine(sText)

                            pdfiumPage.Dispose()
                        End Using
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                    Next
                    nRes = Utils.RC.Ok
            End Select
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPdfiumHelper.SaveAsTXT() throws an exception: '" & ex.Message & "'")
            nRes = Utils.RC.InternalError
        End Try

        Return nRes
    End Function

    ''' <summary>
    ''' Opens a source, trying passwords as needed. An empty password is tried first. If that
    ''' returns NeedsPassword, each candidate is tried in the set's order until one returns
    ''' something else. The password that succeeded comes back in sSrcPwdValue. A different failure
    ''' stops the search with that code, and running out of candidates returns NeedsPassword.
    ''' </summary>
    Public Shared Function OpenEncriptedPDF(ByVal sFile As String, ByVal loadingSettings As ITaskProc.CLoadingSettings, ByVal saPassword As HashSet(Of String), ByRef pdfiumDoc As PdfDocument, ByVal mw As Utils.MacrosWrapper, ByRef sSrcPwdValue As String, _
                                            ByVal sLogFilePath As String, ByVal sHelperFolder As String, ByVal gccb As Pdfium.GenerateContentCallback, _
                                            ByVal tpcb As ITaskProc.TPCallback, ByVal tpcbData As ITaskProc.CDataCallback) As Utils.RC
        Call CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumHelper.OpenEncriptedPDF() entry")

        sSrcPwdValue = Nothing

        ' An empty string rather than Nothing is the first attempt, which opens unencrypted files
        ' and files that have no user password.
        Dim nRes As Utils.RC = OpenFile(sFile, "", loadingSettings, pdfiumDoc, mw, sLogFilePath, sHelperFolder, gccb, tpcb, tpcbData)
        Select Case nRes
            Case Utils.RC.Ok
                sSrcPwdValue = Nothing
                OpenEncriptedPDF = nRes
            Case Utils.RC.NeedsPassword
                ' Without a candidate set, NeedsPassword is returned at once, and sSrcPwdValue
                ' stays Nothing.
                If IsNothing(saPassword) Then
                    OpenEncriptedPDF = nRes
                    Return OpenEncriptedPDF
                End If

                For Each sPwd As String In saPassword
                    nRes = OpenFile(sFile, sPwd, loadingSettings, pdfiumDoc, mw, sLogFilePath, sHelperFolder, gccb, tpcb, tpcbData)
                    If Utils.RC.NeedsPassword <> nRes Then
                        If Utils.RC.Ok <> nRes Then
                            Exit For
                        End If
                        sSrcPwdValue = sPwd
                        Exit For
                    End If
                Next

                OpenEncriptedPDF = nRes
            Case Else
                OpenEncriptedPDF = nRes
        End Select

        Return OpenEncriptedPDF
    End Function

    ''' <summary>
    ''' Saves the document as a complete, non-incremental file at the requested PDF version. Without
    ''' a password, RemoveSecurity strips any encryption inherited from the source. With a password,
    ''' the same string becomes both the user and the owner password, with RC4 encryption.
    ''' </summary>
    Public Shared Function SavePDFFile(ByVal pdfiumDoc As PdfDocument, ByVal sOutFileName As String, _
                                       ByVal nPDFFileVersion As ITaskProc.EPDFFileVersion, _
                                       Optional ByVal sPassword As String = Nothing, _
                                       Optional ByVal sLogFilePath As String = Nothing) As Utils.RC
        ' Rejects a missing document or output path before anything is written. IsNullOrEmpty also
        ' accepts Nothing.
        If IsNothing(pdfiumDoc) Or String.IsNullOrEmpty(sOutFileName) Then
            SavePDFFile = Utils.RC.InvalidParameter
            Return SavePDFFile
        End If

        Try
            Dim sf As SaveFlags = SaveFlags.NoIncremental

            ' Nothing and an empty string both mean no protection.
            If String.IsNullOrEmpty(sPassword) OrElse Not sPassword.Any() Then
                sf = sf Or SaveFlags.RemoveSecurity
            Else
                pdfiumDoc.SetPasswordProtection(sPassword, sPassword, CType(-4, PdfUserAccessPermission), True, EncriptionAlgorithm.RC4)
            End If

            pdfiumDoc.Save(sOutFileName, sf, nPDFFileVersion)

            SavePDFFile = Utils.RC.Ok
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumHelper.SavePDFFile('" & sOutFileName & "') throws an exception: '" & ex.Message & "'")
            SavePDFFile = Utils.RC.InternalError
        End Try

        Return SavePDFFile
    End Function

    ''' <summary>
    ''' Returns the position of a 1-based source page number inside the list of imported pages,
    ''' which is the page's index in the new document. For the list {5, 2, 9}, page 9 gives 2. A
    ''' duplicate gives its first position. An absent page, an empty list or a negative input gives
    ''' -1.
    ''' </summary>
    Private Function GetNewPageIdx(ByVal pagesList As List(Of Integer), ByVal oldPageIdx As Integer) As Integer
        If IsNothing(pagesList) OrElse Not pagesList.Any() OrElse (0 > oldPageIdx) Then
            Return -1
        End If

        Dim nNewpageIdx As Integer = 0
        For Each idx As Integer In pagesList
            If idx = oldPageIdx Then
                Return nNewpageIdx
            End If
            nNewpageIdx += 1
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Node of the intermediate bookmark tree: title, target page in the new document (Nothing when
    ''' its source page was not imported), child nodes, and the isDied mark that HigligtDiedBranches
    ''' sets for branches with no reachable page.
    ''' </summary>
    Public Class CBookmarkItem
        Public sTitle As String
        Public dstPage As PdfPage
        Public childs As List(Of CBookmarkItem)

        Public isDied As Boolean

        Public Sub New()
            sTitle = Nothing
            dstPage = Nothing
            childs = New List(Of CBookmarkItem)
            isDied = False
        End Sub
    End Class

    ''' <summary>
    ''' Mirrors one source bookmark and its subtree into bmList and maps its destination onto the
    ''' imported pages. The destination's PageIndex is 0-based, hence the +1 before looking it up in
    ''' the 1-based page list. A bookmark without a destination maps to index 0.
    ''' </summary>
    Private Sub CreateBookmarksList(ByVal newPDFPages As PdfPageCollection, ByVal newPagesList As List(Of Integer), ByVal bm As PdfBookmark, ByRef bmList As List(Of CBookmarkItem), ByVal nStartPageNo As Integer)
        If IsNothing(newPDFPages) Or IsNothing(bm) Or IsNothing(newPagesList) Then
            Return
        End If

        Dim nPageIdxNew As Integer
        If IsNothing(bm.Destination) Then
            nPageIdxNew = 0
        Else
            nPageIdxNew = GetNewPageIdx(newPagesList, bm.Destination.PageIndex + 1)
        End If

        ' A bookmark whose page was not imported is still kept when it has children, because some
        ' of them may point to imported pages.
        If 0 > nPageIdxNew And 0 = bm.Childs.Count Then
            '//Destination page for the bookmark isn't imported in the target file and bookmark hasn't childs => skip current bookmark
            Exit Sub
        End If

        ' Shifts the position into the new document. With page list {3, 7} and nStartPageNo 10, a
        ' bookmark to source page 7 maps to position 1 and becomes index 11. With nStartPageNo 0,
        ' an unmapped bookmark stays at -1 and gets no page.
        nPageIdxNew += nStartPageNo
        bmList.Add(New CBookmarkItem With {.sTitle = bm.Title, .dstPage = If(0 > nPageIdxNew, Nothing, newPDFPages(nPageIdxNew))})

        For Each childBm As PdfBookmark In bm.Childs
            ' The children are added beneath the item just appended, which is always the last
            ' entry of bmList.
            CreateBookmarksList(newPDFPages, newPagesList, childBm, bmList(bmList.Count - 1).childs, nStartPageNo)
        Next
    End Sub

    ''' <summary>
    ''' Returns True as soon as any descendant at any depth has a target page, searching
    ''' depth-first. Items without children return False.
    ''' </summary>
    Private Function FindAliveChilds(ByVal item As CBookmarkItem) As Boolean
        If IsNothing(item) Then
            Return False
        End If

        If 1 > item.childs.Count Then
            Return False
        End If

        For Each childItem As CBookmarkItem In item.childs
            If Not IsNothing(childItem.dstPage) Then
                Return True
            End If

            If FindAliveChilds(childItem) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Marks dead branches bottom-up, children first. An item is dead only if it has no page of its
    ''' own and no descendant has one. Items with a page are always alive.
    ''' </summary>
    Private Sub HigligtDiedBranches(ByRef bmList As List(Of CBookmarkItem))
        If IsNothing(bmList) Then
            Exit Sub
        End If

        For Each item As CBookmarkItem In bmList
            HigligtDiedBranches(item.childs)
            item.isDied = If(IsNothing(item.dstPage), Not FindAliveChilds(item), False)
        Next

        Return
    End Sub

    ''' <summary>
    ''' Writes the live items in order and recurses into each new bookmark's Childs. A dead item is
    ''' skipped together with its whole subtree. A live item without its own page points to
    ''' pdfPageDefault.
    ''' </summary>
    Private Sub CopyBookmarks(ByVal newPDFBookmarks As PdfBookmarkCollections, ByVal bmList As List(Of CBookmarkItem), ByVal pdfPageDefault As PdfPage)
        If IsNothing(newPDFBookmarks) Or IsNothing(bmList) Then
            Exit Sub
        End If

        For Each item As CBookmarkItem In bmList
            If Not item.isDied Then
                Dim nextBm As PdfBookmark = newPDFBookmarks.InsertAt(newPDFBookmarks.Count, item.sTitle, If(IsNothing(item.dstPage), pdfPageDefault, item.dstPage))
                CopyBookmarks(nextBm.Childs, item.childs, pdfPageDefault)
            End If
        Next

        Return
    End Sub

    ''' <summary>
    ''' Copies the source document's bookmark tree into newPDF for the imported pages. When a title
    ''' template is given, a root bookmark is made first, with its title expanded from the macros,
    ''' pointing to the first imported page at nStartPageNo. The copied bookmarks are nested under
    ''' that root; otherwise they go at the top level.
    ''' </summary>
    Private Sub CopyBookmarksAdv(ByVal pdfiumDoc As PdfDocument, ByVal sNewFileBookmarksTitleTemplate As String, ByVal mw As Utils.MacrosWrapper, ByVal newPDF As PdfDocument, ByVal pgi As CPathGeneratorInfo, ByVal pagesList As List(Of Integer), ByVal nStartPageNo As Integer)
        Dim bmList As List(Of CBookmarkItem) = New List(Of CBookmarkItem)
        Dim newRootBm As PdfBookmark = Nothing
        If Not String.IsNullOrEmpty(sNewFileBookmarksTitleTemplate) Then
            Dim sBookmarkTitle As String = CCommon.RenderMacroString(sNewFileBookmarksTitleTemplate, pgi, m_sLogFilePath, mw.Clone())
            newRootBm = newPDF.Bookmarks.InsertAt(newPDF.Bookmarks.Count, sBookmarkTitle, newPDF.Pages.Item(nStartPageNo))
        End If

        For Each bm As PdfBookmark In pdfiumDoc.Bookmarks
            CreateBookmarksList(newPDF.Pages, pagesList, bm, bmList, nStartPageNo)
        Next
        Call HigligtDiedBranches(bmList)

        Dim parentBookmarks As PdfBookmarkCollections = If(IsNothing(newRootBm), newPDF.Bookmarks, newRootBm.Childs)
        Call CopyBookmarks(parentBookmarks, bmList, newPDF.Pages.Item(nStartPageNo))

        Return
    End Sub

    ''' <summary>
    ''' Writes the selected pages as PDF. Split makes a new file for every splitStep pages of the
    ''' list. AsIs writes one file, saving the source whole when the range is exactly "all". Append
    ''' merges the pages into an existing output file, placed according to insertTo, and otherwise
    ''' writes a new file. Each saved file is added to saOutFilesList with its length.
    ''' </summary>
    Private Function SaveAsPDF(ByVal pdfiumDoc As PdfDocument, ByVal dataExchange As ITaskProc.Convert_DataExchange, _
                               ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.SaveAsPDF() entry")

        Dim nRes As Utils.RC = Utils.RC.InternalError

        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        Dim nMaxPath As Integer = 2048

        ' The output password may be the literal {*SrcPwd}, compared without regard to case, which
        ' reuses the password that opened the source. It is resolved once here, before any file is
        ' opened.
        Dim oDstPwd As Object = dataExchange.SaveSettings.sDstPassword
        If 0 = String.Compare(oDstPwd, "{*SrcPwd}", True) Then
            oDstPwd = m_sSrcPwdValue
        End If

        ' The null-conditional call yields Nothing when no settings are loaded, and CBool(Nothing)
        ' is False, so repeated pages are then kept.
        Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pdfiumDoc.Pages.Count, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings?.GetValue("SkipRepeatedPages")))
        If IsNothing(pages) Then
            Return Utils.RC.NoPagesInRange
        End If

        Try
            Select Case dataExchange.SaveSettings.nMultipageMode
                Case ITaskProc.EMultipageMode.Split
                    If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, pages.Count) Then
                        Return Utils.RC.Cancel
                    End If
                    ' Each output file takes splitStep consecutive entries of the page list. Seven
                    ' pages with a step of 3 start files at positions 0, 3 and 6, holding pages
                    ' {1,2,3}, {4,5,6} and {7}.
                    For nActualPageIdx As Integer = 0 To pages.Count - 1 Step dataExchange.SaveSettings.splitStep
                        If Not CHelperCallbackBase.StartPageCallback(m_Callback, cbData, 1) Then
                            Return Utils.RC.Cancel
                        End If

                        Using newPdfDoc As PdfDocument = PdfDocument.CreateNew(Nothing)

                            ' Each file is named from the page number of the first page in its
                            ' chunk.
                            Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, pages(nActualPageIdx), dataExchange.SaveSettings.sOutFolder, pages.Count, "")
                            Dim sOutFile As String = Nothing
                            If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                                nRes = Utils.RC.Ok
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                                Continue For
                            End If
                            Call CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)

                            Dim sPagesList As String = ""
                            ' Builds a 1-based, comma-separated list of this chunk's pages, cut
                            ' off at the end of the list. For the list {2,4,6,8}, a step of 3 and
                            ' a start at 3, it is just "8".
                            For nPos As Integer = nActualPageIdx To Math.Min(nActualPageIdx + dataExchange.SaveSettings.splitStep, pages.Count) - 1
                                If Not sPagesList.Any() Then
                                    sPagesList = pages(nPos).ToString
                                Else
                                    sPagesList += "," & pages(nPos).ToString
                                End If
                            Next

                            newPdfDoc.Pages.ImportPages(pdfiumDoc, sPagesList, 0)

                            nRes = SavePDFFile(newPdfDoc, sOutFile, CType(dataExchange.SaveSettings.nPDFFileVersion, ITaskProc.EPDFFileVersion), oDstPwd, m_sLogFilePath)
                            If Utils.RC.Ok = nRes Then
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                            End If
                        End Using
                    Next
                Case ITaskProc.EMultipageMode.AsIs
                    If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, -1) Then
                        Return Utils.RC.Cancel
                    End If

                    Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sOutFile As String = Nothing
                    If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return Utils.RC.Ok
                    End If
                    Call CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)

                    ' Only the exact, lower-case string "all" saves the source unchanged, with its
                    ' bookmarks and without importing pages. Any other range, even one that covers
                    ' every page, is imported into a new document.
                    If "all" = dataExchange.SaveSettings.sPageRange Then
                        nRes = SavePDFFile(pdfiumDoc, sOutFile, CType(dataExchange.SaveSettings.nPDFFileVersion, ITaskProc.EPDFFileVersion), oDstPwd, m_sLogFilePath)
                    Else
                        Using newPdfDoc As PdfDocument = PdfDocument.CreateNew(Nothing)
                            newPdfDoc.Pages.ImportPages(pdfiumDoc, CCommon.ListToString(pages), newPdfDoc.Pages.Count)
                            ' Bookmarks are copied only for the imported page selection, because a
                            ' fresh document has none of the source's.
                            If dataExchange.SaveSettings.bKeepBookmarks Then
                                Call CopyBookmarksAdv(pdfiumDoc, dataExchange.SaveSettings.sNewFileBookmarksTitleTemplate, dataExchange.mw, newPdfDoc, pgi, pages, 0)
                            End If
                            nRes = SavePDFFile(newPdfDoc, sOutFile, CType(dataExchange.SaveSettings.nPDFFileVersion, ITaskProc.EPDFFileVersion), oDstPwd, m_sLogFilePath)
                        End Using
                    End If
                    If Utils.RC.Ok = nRes Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                    End If
                Case ITaskProc.EMultipageMode.Append
                    If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, -1) Then
                        Return Utils.RC.Cancel
                    End If

                    ' The path is generated with overwrite mode -1. The user's overwrite setting
                    ' is applied just below by deleting the old output, and an output that still
                    ' exists is then merged into.
                    Dim pgi As New CPathGeneratorInfo(-1, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sOutFile As String = Nothing
                    If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, nMaxPath) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return Utils.RC.Ok
                    End If
                    Call CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)

                    If dataExchange.SaveSettings.nOverwriteExistingFile Then
                        Call CFileTools.RemoveFile(sOutFile)
                    End If

                    If CFileTools.IsFileExists(sOutFile) Then
                        ' The existing output is moved under a unique name in the helper folder
                        ' and opened from there, so the merged result can be saved to the original
                        ' path. If anything fails, the moved file can be put back.
                        Dim sTmpDstPath As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileNameExt(sOutFile))
                        Dim sSecondTempFilepath As String = CFileTools.CreateUnicueFileName(sTmpDstPath, False, CFileTools.m_nMaxPathLen)
                        If Not CFileTools.MoveFile(sOutFile, sSecondTempFilepath) Then
                            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiomHelper.SaveAsPDF() is unable to move file: '" & sOutFile & "' to '" & sSecondTempFilepath & "'.")
                            Return Utils.RC.InternalError
                        End If
                        Dim newPdfDoc As PdfDocument = Nothing
                        ' Opening the existing output also overwrites m_sSrcPwdValue with that
                        ' file's password. oDstPwd was resolved earlier, so this save is not
                        ' affected.
                        nRes = OpenEncriptedPDF(sSecondTempFilepath, m_LoadingSettings, dataExchange.saPassword, newPdfDoc, dataExchange.mw, m_sSrcPwdValue, m_sLogFilePath, m_sHelperFolder, AddressOf GenerateContentCallback, m_Callback, m_cbData)
                        If Utils.RC.Ok = nRes Then
                            Dim nExistingPagesCnt As Integer = newPdfDoc.Pages.Count
                            ' insertTo -1 appends after the existing pages (the only placement
                            ' that copies bookmarks), 0 puts the new pages in front, and a
                            ' positive value inserts before that index, clamped to the page count.
                            Select Case dataExchange.SaveSettings.insertTo
                                Case -1
                                    newPdfDoc.Pages.ImportPages(pdfiumDoc, CCommon.ListToString(pages), newPdfDoc.Pages.Count)
                                    If dataExchange.SaveSettings.bKeepBookmarks Then
                                        Call CopyBookmarksAdv(pdfiumDoc, dataExchange.SaveSettings.sNewFileBookmarksTitleTemplate, dataExchange.mw, newPdfDoc, pgi, pages, nExistingPagesCnt)
                                    End If
                                Case 0
                                    newPdfDoc.Pages.ImportPages(pdfiumDoc, CCommon.ListToString(pages), 0)
                                Case Is > 0
                                    newPdfDoc.Pages.ImportPages(pdfiumDoc, CCommon.ListToString(pages), Math.Min(newPdfDoc.Pages.Count, dataExchange.SaveSettings.insertTo))
                            End Select

                            nRes = SavePDFFile(newPdfDoc, sOutFile, CType(dataExchange.SaveSettings.nPDFFileVersion, ITaskProc.EPDFFileVersion), oDstPwd, m_sLogFilePath)
                            Call newPdfDoc.Dispose()
                        End If
                        ' The moved original is dropped only once the merged file is saved; else it is put back.
                        If Utils.RC.Ok = nRes Then
                            Call CFileTools.RemoveFile(sSecondTempFilepath)

                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Else
                            Call CFileTools.MoveFile(sSecondTempFilepath, sOutFile)
                        End If
                    Else
                        ' No existing output: a new document receives the pages and, if requested,
                        ' the bookmarks, just as in AsIs mode with a partial range.
                        Using newPdfDoc As PdfDocument = PdfDocument.CreateNew(Nothing)
                            newPdfDoc.Pages.ImportPages(pdfiumDoc, CCommon.ListToString(pages), 0)
                            If dataExchange.SaveSettings.bKeepBookmarks Then
                                Call CopyBookmarksAdv(pdfiumDoc, dataExchange.SaveSettings.sNewFileBookmarksTitleTemplate, dataExchange.mw, newPdfDoc, pgi, pages, 0)
                            End If

                            nRes = SavePDFFile(newPdfDoc, sOutFile, CType(dataExchange.SaveSettings.nPDFFileVersion, ITaskProc.EPDFFileVersion), oDstPwd, m_sLogFilePath)
                        End Using
                        If Utils.RC.Ok = nRes Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        End If
                    End If
            End Select
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.SaveAsPDF('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            nRes = Utils.RC.InternalError
        End Try

        Return nRes
    End Function

    ''' <summary>
    ''' Rotates a page by 90 degrees when its shape does not match the requested orientation. A page
    ''' wider than it is tall counts as landscape, so a square page counts as portrait. Clockwise
    ''' adds 90 to the current rotation and counter-clockwise subtracts 90. Other orientation values
    ''' leave the page unchanged.
    ''' </summary>
    Private Function DoPageAutoRotate(ByRef pdfiumPage As PdfPage, ByVal action As ITaskProc.CPageAutoRotate, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Dim w As Decimal
        Dim h As Decimal

        Select Case action.nOrientation
            Case ITaskProc.EPageOrientation.portrait, ITaskProc.EPageOrientation.landscape

                w = CPDFiumCommon.GetPageWidth(pdfiumPage)
                h = CPDFiumCommon.GetPageHeight(pdfiumPage)


                Dim nActualOrientation As ITaskProc.EPageOrientation = If(w > h, ITaskProc.EPageOrientation.landscape, ITaskProc.EPageOrientation.portrait)
                If action.nOrientation <> nActualOrientation Then
                    Dim nRotAngle As Integer = CPDFiumCommon.Enum2RotAngle(pdfiumPage.Rotation)
                    nRotAngle += If(action.bClockwiseRotation, 90, -90)
                    pdfiumPage.Rotation = CPDFiumCommon.RotAngle2Enum(nRotAngle)
                End If
                DoPageAutoRotate = Utils.RC.Ok
            Case Else
                DoPageAutoRotate = Utils.RC.Ok
        End Select

        Return DoPageAutoRotate
    End Function

    ''' <summary>
    ''' Adds the requested angle to the page's current rotation, or subtracts it when the rotation
    ''' is counter-clockwise, and stores the sum back through RotAngle2Enum.
    ''' </summary>
    Private Function DoPageRotate(ByRef pdfiumPage As PdfPage, ByVal action As ITaskProc.CPageRotate, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Dim a As Decimal = CPDFiumCommon.Enum2RotAngle(pdfiumPage.Rotation) + If(action.bClockwiseRotation, action.angle, -(action.angle))
        pdfiumPage.Rotation = CPDFiumCommon.RotAngle2Enum(a)

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Repeats one page number as a comma-separated range, so ImportPages copies that page several
    ''' times. PageIdx2StringRange(5, 3) gives "5,5,5".
    ''' </summary>
    Private Function PageIdx2StringRange(ByVal nIdx As Integer, ByVal nRepetitions As Integer) As String
        Dim sRet As String = ""
        For nRepeat As Integer = 1 To nRepetitions
            If sRet.Any() Then
                sRet += ","
            End If
            sRet += nIdx.ToString()
        Next
        Return sRet
    End Function

    ''' <summary>
    ''' Cuts a page into a grid of nHorParts × nVertParts tiles. Copies of the page are inserted
    ''' right after it, and then each copy's media and crop box is narrowed to its own tile. nPage
    ''' is 0-based and passed by reference, so the caller's index skips the copies that were added.
    ''' </summary>
    Private Function DoPageSplit(ByRef pdfiumDoc As PdfDocument, ByRef nPage As Integer, ByVal action As ITaskProc.CPageSplit, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        ' A zero or negative part count, or a 1×1 grid with no copies needed, leaves the page
        ' unchanged and still reports Ok.
        If 0 >= action.nHorParts Or 0 >= action.nVertParts Then
            DoPageSplit = Utils.RC.Ok
            Return DoPageSplit
        End If

        Dim nPagesCnt As Integer = action.nHorParts * action.nVertParts - 1
        If 0 = nPagesCnt Then
            DoPageSplit = Utils.RC.Ok
            Return DoPageSplit
        End If

        Dim w As Integer = 0
        Dim h As Integer = 0
        Dim nPageOffset As Integer

        Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nPage)
            Dim cx As Decimal = CPDFiumCommon.GetPageWidth(pdfiumPage)
            Dim cy As Decimal = CPDFiumCommon.GetPageHeight(pdfiumPage)

            ' Tile size is rounded to whole units. Convert.ToInt32 on a Decimal rounds halves to
            ' even, so 595/2 = 297.5 becomes 298.
            w = Convert.ToInt32(cx / action.nHorParts)
            h = Convert.ToInt32(cy / action.nVertParts)

            Using createdDoc As PdfDocument = PdfDocument.CreateNew(Nothing)
                ' The page is copied nPagesCnt times through a temporary document; the range needs
                ' the 1-based number, hence nPage + 1. The copies are then inserted, all at once,
                ' directly after the original.
                Dim sPagesRange As String = PageIdx2StringRange(nPage + 1, nPagesCnt)
                createdDoc.Pages.ImportPages(pdfiumDoc, sPagesRange, 0)
                pdfiumDoc.Pages.ImportPages(createdDoc, Nothing, nPage + 1)
            End Using
        End Using

        nPageOffset = 0
        ' x runs in the outer loop, so the pages go down each column before moving right. Tile (x,
        ' y) spans w·x to w·(x+1) horizontally and h·y to h·(y+1) vertically. On a 600×800 page
        ' cut 2×2, tile (1, 0) spans 300–600 by 0–400.
        For x As Integer = 0 To action.nHorParts - 1 Step 1
            For y As Integer = 0 To action.nVertParts - 1 Step 1
                Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nPage + nPageOffset)
                    Dim rect As FS_RECTF = New FS_RECTF(w * x, h * (y + 1), w * (x + 1), h * y)
                    Call CPDFiumCommon.SetMediaBox(pdfiumPage, rect.left, rect.bottom, rect.right, rect.top)
                    Call CPDFiumCommon.SetCropBox(pdfiumPage, rect.left, rect.bottom, rect.right, rect.top)
                End Using
                nPageOffset += 1
            Next
        Next

        '// Next source document page is a first child copied page
        nPage += nPagesCnt

        DoPageSplit = Utils.RC.Ok
        Return DoPageSplit
    End Function

    ''' <summary>
    ''' Inserts blank pages described per target index, where -1 means after the last page. Targets
    ''' are taken from the highest index down, so an insertion never shifts a target still waiting
    ''' to be handled. Keys below -1 or past the page count are ignored.
    ''' </summary>
    Private Function DoEmptyPagesInsert(ByRef pdfiumDoc As PdfDocument, ByVal action As ITaskProc.CInsertEmptyPages, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Dim pagesToInsertList = action.pagesToInsert.ToList()
        ' In descending order -1 comes last, so pages appended at the end are added after all
        ' positional inserts.
        Dim sortedList = pagesToInsertList.OrderByDescending(Function(x) x.Key)
        '/////////////////////////////////////////
        '//Set existing page size. After enumeration documtn could be changed for several sizes, so this type of insertion should be completed at first
        For Each pageRecord As KeyValuePair(Of Integer, List(Of ITaskProc.CPageSizeToInsert)) In sortedList
            '//pageRecord could be a paper size or exact size
            If (pageRecord.Key < -1) OrElse (pageRecord.Key > pdfiumDoc.Pages.Count) Then
                Continue For
            End If

            For Each pageSize As ITaskProc.CPageSizeToInsert In pageRecord.Value
                If pageSize.bUseExistingPageSize Then
                    ' The page to copy a size from is also checked. An index out of range skips
                    ' the entry, which keeps its existing-size flag and is therefore not inserted
                    ' in the second pass.
                    Dim idx As Integer = pageSize.nExistingPageIndex
                    If (idx < -1) OrElse (idx >= pdfiumDoc.Pages.Count) Then
                        Continue For
                    End If

                    ' -1 means the current last page.
                    If -1 = idx Then
                        idx = pdfiumDoc.Pages.Count - 1
                    End If
                    pageSize.userDefined.Width = CPDFiumCommon.GetPageWidth(pdfiumDoc.Pages(idx))
                    pageSize.userDefined.Height = CPDFiumCommon.GetPageHeight(pdfiumDoc.Pages(idx))
                    ' Once the size is resolved, the flag is cleared, so the second pass inserts
                    ' the entry with the copied size.
                    pageSize.bUseExistingPageSize = False
                End If
            Next
        Next

        '//Insert pages with exact size
        For Each pageRecord As KeyValuePair(Of Integer, List(Of ITaskProc.CPageSizeToInsert)) In sortedList
            '//pageRecord could be a paper size or exact size
            If (pageRecord.Key < -1) OrElse (pageRecord.Key > pdfiumDoc.Pages.Count) Then
                Continue For
            End If

            For Each pageSize As ITaskProc.CPageSizeToInsert In pageRecord.Value
                If Not pageSize.bUseExistingPageSize Then
                    ' Several sizes for the same key are all inserted at the same index, so the
                    ' last one in the list ends up first in the document.
                    Dim destIdx As Integer = If(pageRecord.Key = -1, pdfiumDoc.Pages.Count, pageRecord.Key)
                    pdfiumDoc.Pages.InsertPageAt(destIdx, pageSize.userDefined.Width, pageSize.userDefined.Height)
                End If
            Next
        Next

        '//////////////////////////////////////////////////////
        DoEmptyPagesInsert = Utils.RC.Ok
        Return DoEmptyPagesInsert
    End Function

    ''' <summary>
    ''' Draws a filled, rounded rectangle on a page. The action's position and size are converted
    ''' from its units into page units, taking the page rotation into account for percentages, and
    ''' measured from the page's top-left corner. The result is inserted in front of or behind the
    ''' existing content.
    ''' </summary>
    Private Function DoPagePainter(ByRef pdfiumPage As PdfPage, ByVal action As ITaskProc.CPagePainter, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Dim width As Decimal = CPDFiumCommon.GetPageWidth(pdfiumPage)
        Dim height As Decimal = CPDFiumCommon.GetPageHeight(pdfiumPage)
        ' The Rotation enum's numeric value times 90 gives the angle in degrees. The sine and
        ' cosine terms swap the width and height for 90 and 270 degrees: a 612×792 page rotated 90
        ' degrees gives width_expected = 792.
        Dim angle As Single = (pdfiumPage.Rotation) * 90
        Dim rad As Decimal = CCommon.Gradus2Radian(angle)
        Dim width_expected As Decimal = Math.Abs(width * Math.Cos(rad) + height * Math.Sin(rad))
        Dim height_expected As Decimal = Math.Abs(width * Math.Sin(rad) + height * Math.Cos(rad))

        Dim pos As Drawing.PointF = CPDFiumCommon.GetPagePosition(pdfiumPage)

        Dim x_left As Decimal = action.x
        Dim y_top As Decimal = action.y
        Dim x_right As Decimal = action.x + action.width
        Dim y_bottom As Decimal = action.y + action.height
        Dim penWidth As Decimal = action.penWidth
        Dim penRoundRadius As Decimal = action.roundRadius

        ' Only percentages are remapped for rotation, and only at 90 degrees. With x=10, width=20,
        ' y=5 and height=30, the rectangle becomes x 5–35 and y 70–90. At 180 and 270 degrees the
        ' values are used as given.
        If ITaskProc.EUnitMeasure.percents = action.units Then
            Select Case angle
                Case 0, 360
                Case 90
                    x_left = action.y
                    x_right = action.y + action.height
                    y_top = 100 - (action.x + action.width)
                    y_bottom = 100 - action.x
                Case 180
                Case 270
            End Select
        End If

        Select Case action.units
            Case ITaskProc.EUnitMeasure.percents
                x_left = width_expected * x_left / 100
                y_top = height_expected * y_top / 100
                x_right = width_expected * x_right / 100
                y_bottom = height_expected * y_bottom / 100
                '//'//Change pen width and round radius according width and height
                '//'//This is multiplication mean(abcsissa, ordinate) with a percents to calculate current pen width and round radius
                Dim medWH As Decimal = (width_expected + height_expected) / 2
                ' In percent mode, pen width and corner radius are percentages of the mean side
                ' length. On a 612×792 page the mean is 702, so 1% gives 7.02.
                penWidth = (medWH * penWidth) / 100
                penRoundRadius = (medWH * penRoundRadius) / 100
                DoPagePainter = Utils.RC.Ok
            Case ITaskProc.EUnitMeasure.points72
                DoPagePainter = Utils.RC.Ok
            Case ITaskProc.EUnitMeasure.inches
                x_left = CCommon.Inches2PDF(x_left)
                y_top = CCommon.Inches2PDF(y_top)
                x_right = CCommon.Inches2PDF(x_right)
                y_bottom = CCommon.Inches2PDF(y_bottom)
                penWidth = CCommon.Inches2PDF(penWidth)
                penRoundRadius = CCommon.Inches2PDF(penRoundRadius)
                DoPagePainter = Utils.RC.Ok
            Case ITaskProc.EUnitMeasure.millimeters
                x_left = CCommon.MM2PDF(x_left)
                y_top = CCommon.MM2PDF(y_top)
                x_right = CCommon.MM2PDF(x_right)
                y_bottom = CCommon.MM2PDF(y_bottom)
                penWidth = CCommon.MM2PDF(penWidth)
                penRoundRadius = CCommon.MM2PDF(penRoundRadius)
                DoPagePainter = Utils.RC.Ok
            Case ITaskProc.EUnitMeasure.pixels
                ' Pixels are taken at 72 per inch, so they convert on the same scale as
                ' 72-per-inch points.
                x_left = CCommon.Pixels2PDF(x_left, 72)
                y_top = CCommon.Pixels2PDF(y_top, 72)
                x_right = CCommon.Pixels2PDF(x_right, 72)
                y_bottom = CCommon.Pixels2PDF(y_bottom, 72)
                penWidth = CCommon.Pixels2PDF(penWidth, 72)
                penRoundRadius = CCommon.Pixels2PDF(penRoundRadius, 72)
                DoPagePainter = Utils.RC.Ok
            ' An unknown unit returns NotImplemented and draws nothing.
            Case Else
                DoPagePainter = Utils.RC.NotImplemented
        End Select

        If Utils.RC.Ok = DoPagePainter Then
            Dim left = (pos.X + x_left)
            Dim right = (pos.X + x_right)
            ' The action's y grows downward from the top, while PDF y grows upward, so it is
            ' subtracted from the top edge. With a height of 792 and y_top = 72, the top lies at
            ' 720 above the page origin.
            Dim top = (pos.Y + height_expected - y_top)
            Dim bottom = (pos.Y + height_expected - y_bottom)


            ' Colors arrive as unsigned ARGB values and are converted to signed integers for
            ' Color.FromArgb.
            Call CPDFiumCommon.InsertRoundRect(pdfiumPage, left, bottom, right, top, _
                                               CCommon.Color2FSColor(Color.FromArgb(CMath.Uint2Int(action.brushColor))), penWidth, _
                                               CCommon.Color2FSColor(Color.FromArgb(CMath.Uint2Int(action.penColor))), penRoundRadius, _
                                               action.bZOrderForeground)

            ' Rewrites the page content so the new shape becomes part of it. Progress goes to
            ' GenerateContentCallback, and the Boolean result is not checked.
            Dim bRet As Boolean = Pdfium.FPDFPage_GenerateContentEx(pdfiumPage.Handle, IntPtr.Zero, _
                                                             AddressOf GenerateContentCallback, IntPtr.Zero)
            DoPagePainter = Utils.RC.Ok
        End If

        Return DoPagePainter
    End Function

    ''' <summary>
    ''' Replaces a page with a JPEG picture of itself. The page is rendered at the action's
    ''' resolution onto white, then deleted, and a page of the same size holding the encoded image
    ''' is inserted at the same index. The caller's page variable is redirected to the new page.
    ''' </summary>
    Private Function DoPageRasterize(ByRef pdfiumPage As PdfPage, ByVal action As ITaskProc.CPageRasterize, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        If IsNothing(pdfiumPage) Then
            DoPageRasterize = Utils.RC.BadDocumentFile
            Return DoPageRasterize
        End If

        Dim rndFlags As RenderFlags = RenderFlags.FPDF_LCD_TEXT Or RenderFlags.FPDF_RENDER_FORCEHALFTONE
        If CBool(m_LoadingSettings.GetValue("PDF.DrawAnnotations")) Then
            rndFlags = rndFlags Or RenderFlags.FPDF_ANNOT
        End If
        If Not action.bUseAntialiasing Then
            rndFlags = rndFlags Or (RenderFlags.FPDF_RENDER_NO_SMOOTHTEXT Or RenderFlags.FPDF_RENDER_NO_SMOOTHIMAGE Or RenderFlags.FPDF_RENDER_NO_SMOOTHPATH)
        End If

        Dim pdfiumDoc As PdfDocument = pdfiumPage.Document
        ' The page's index is taken before the page is deleted, so the replacement goes back in
        ' the same place.
        Dim nActualPageIdx As Integer = pdfiumDoc.Pages.IndexOf(pdfiumPage)


        Dim width As Decimal = CPDFiumCommon.GetPageWidth(pdfiumPage)
        Dim height As Decimal = CPDFiumCommon.GetPageHeight(pdfiumPage)

        ' Bitmap size in pixels at the action's resolution, rounded up, without alpha.
        Dim n_width As Integer = Convert.ToInt32(Math.Ceiling(CCommon.PDF2Pixels(width, action.nResolution)))
        Dim n_height As Integer = Convert.ToInt32(Math.Ceiling(CCommon.PDF2Pixels(height, action.nResolution)))
        Dim bmp As PdfBitmap = New PdfBitmap(n_width, n_height, False, False)

        bmp.FillRect(0, 0, n_width, n_height, FS_COLOR.White)
        pdfiumPage.RenderEx(bmp, 0, 0, n_width, n_height, PageRotate.Normal, rndFlags)

        pdfiumDoc.Pages.DeleteAt(nActualPageIdx)

        pdfiumPage.Dispose()

        Dim pdfiumPathObj = PdfImageObject.Create(pdfiumPage.Document)


        Using ms As New MemoryStream
            ' GDI+ encodes the bitmap as JPEG at the action's quality (0–100) into a memory
            ' stream, and the image object is loaded from that buffer.
            Dim jgpEncoder As ImageCodecInfo = CGDIImageHelper.GetEncoder(ImageFormat.Jpeg)
            Dim myEncoder As Imaging.Encoder = Imaging.Encoder.Quality
            Dim myEncoderParameters As New EncoderParameters(1)
            Dim myEncoderParameter As New EncoderParameter(myEncoder, CLng(action.nJPEGQuality))
            myEncoderParameters.Param(0) = myEncoderParameter

            bmp.Image.Save(ms, jgpEncoder, myEncoderParameters)

            pdfiumPathObj.LoadJpegFile(ms.GetBuffer())
        End Using

        ' The image is scaled to the page's original size in PDF units, so the new page keeps its
        ' dimensions whatever the render resolution.
        pdfiumPathObj.Matrix = New Patagames.Pdf.FS_MATRIX(1.0F, 0.0F, 0.0F, 1.0F, 0.0F, 0.0F)
        pdfiumPathObj.Transform(width, 0.0F, 0.0F, height, 0.0F, 0.0F)

        pdfiumPage = pdfiumDoc.Pages.InsertPageAt(nActualPageIdx, width, height)
        pdfiumPage.PageObjects.Add(pdfiumPathObj)

        Dim bRet As Boolean = pdfiumPage.GenerateContent(False)

        DoPageRasterize = Utils.RC.Ok

        Return DoPageRasterize
    End Function

    ''' <summary>
    ''' Runs every edit action over the whole document in list order. For each action, the pages are
    ''' walked one by one and the action is applied to those in its range. Progress is one grain
    ''' sized pages × actions. The first non-Ok result ends everything.
    ''' </summary>
    Private Function ApplyChanges(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.Convert_DataExchange,
                                  ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        ' Without actions, the grain is still started, with zero steps, so the same number of
        ' grains is started whether or not there are edits.
        If Not dataExchange.EditOperationsList.Any Then
            Call CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, 0)
            Return Utils.RC.Ok
        End If

        If Not CHelperCallbackBase.StartGrainCallback(m_Callback, cbData, (pdfiumDoc.Pages.Count * dataExchange.EditOperationsList.Count)) Then
            Return Utils.RC.Cancel
        End If

        For Each action As ITaskProc.CPerPageAction In dataExchange.EditOperationsList
            ' An action with no page range is skipped entirely.
            If String.IsNullOrEmpty(action.sPageRange) Then
                Continue For
            End If
            '//Set an actual (source) page with --pages_list value (optionally reversed, if --reverse_order has been sat)
            Dim nActualPageIdx As Integer = -1
            ' nActualPageNum counts source pages, while nActualPageIdx is the position in the
            ' changing document. A page split advances the index past its copies but not the
            ' number, so range checks keep following the source numbering.
            Dim nActualPageNum As Integer = -1
            ' The range is resolved once per action against the page count at that moment. Pages
            ' added by earlier actions are reached only through the index loop.
            Dim pages_range As CRangesCollection = CCommon.GetRange(action.sPageRange, pdfiumDoc.Pages.Count, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
            Dim nRC As Utils.RC = Utils.RC.UndefinedAction
            Do
                nActualPageNum += 1
                nActualPageIdx += 1
                ' The page count is read again on every pass, so pages inserted or split during
                ' this action are walked too.
                If nActualPageIdx >= pdfiumDoc.Pages.Count Then Exit Do  '//go out of the limits => the end of document

                If Not CHelperCallbackBase.StartPageCallback(m_Callback, cbData, 1) Then
                    Return Utils.RC.Cancel
                End If

                ' The range holds 1-based numbers, hence the +1.
                If pages_range.IsItemInCollection(nActualPageNum + 1) Then
                    Select Case action.GetType()
                        Case GetType(ITaskProc.CPageAutoRotate)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = DoPageAutoRotate(pdfiumPage, CType(action, ITaskProc.CPageAutoRotate), cbData)
                            End Using
                        Case GetType(ITaskProc.CTextOnPageWatermark), GetType(ITaskProc.CImageFileOnPageWatermark), GetType(ITaskProc.CBarcodeOnPageWatermark), GetType(ITaskProc.CTextOnPageAnnotation)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                ' The watermark code receives its own clone of the macro wrapper,
                                ' the 0-based index, the source path and the output extension, for
                                ' its macros.
                                nRC = CPDFiumWatermark.DoPageWatermark(pdfiumPage, CType(action, ITaskProc.CPerPageWatermark), cbData, dataExchange.mw.Clone(), nActualPageIdx, m_sLogFilePath, m_sSrcFilePath, m_sOutFileExt)
                            End Using
                        Case GetType(ITaskProc.CPageSplit)
                            ' nActualPageIdx is passed by reference and moved past the copied
                            ' tiles, so the next pass reaches the following source page.
                            nRC = DoPageSplit(pdfiumDoc, nActualPageIdx, CType(action, ITaskProc.CPageSplit), cbData)
                        Case GetType(ITaskProc.CPageRotate)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = DoPageRotate(pdfiumPage, CType(action, ITaskProc.CPageRotate), cbData)
                            End Using
                        Case GetType(ITaskProc.CInsertEmptyPages)
                            ' The insertion covers the whole document, so it runs once and the next operation follows.
                            nRC = DoEmptyPagesInsert(pdfiumDoc, CType(action, ITaskProc.CInsertEmptyPages), cbData)
                            If Utils.RC.Ok = nRC Then Exit Do
                        Case GetType(ITaskProc.CPagePainter)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = DoPagePainter(pdfiumPage, CType(action, ITaskProc.CPagePainter), cbData)
                            End Using
                        Case GetType(ITaskProc.CPageAutoCrop)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = CPDFiumCrops.DoPageAutocrop(pdfiumPage, CType(action, ITaskProc.CPageAutoCrop), cbData, m_LoadingSettings)
                            End Using
                        Case GetType(ITaskProc.CPageCropMargins)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = CPDFiumCrops.DoPageCropMargins(pdfiumPage, CType(action, ITaskProc.CPageCropMargins), cbData)
                            End Using
                        Case GetType(ITaskProc.CPageCanvasRectangle)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = CPDFiumCrops.DoPageCanvasRectangle(pdfiumPage, CType(action, ITaskProc.CPageCanvasRectangle), cbData)
                            End Using
                        Case GetType(ITaskProc.CPageRasterize)
                            Using pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageIdx)
                                nRC = DoPageRasterize(pdfiumPage, CType(action, ITaskProc.CPageRasterize), cbData)
                            End Using
                        Case Else
                            nRC = Utils.RC.NotImplemented
                    End Select

                    ' A single failing page stops the conversion with that code. Earlier pages
                    ' keep the changes already made.
                    If Utils.RC.Ok <> nRC Then
                        Return nRC
                    End If
                End If

            Loop
        Next

        Return Utils.RC.Ok
    End Function


    ''' <summary>
    ''' Shared conversion path: it checks that the save settings map to a file extension, applies
    ''' the edit actions to the open document, then hands it to the writer for the output type.
    ''' Exceptions from the writers become InternalError.
    ''' </summary>
    Public Function ConvertFileShared(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal cbData As ITaskProc.CDataCallback) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.ConvertFileShared() entry")

        If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
            Return Utils.RC.InvalidConversion
        End If

        '//Changes should be applied to either PDF and Images converting
        Dim nRC As Utils.RC = ApplyChanges(pdfiumDoc, dataExchange, cbData)
        ' When editing fails or is cancelled, nothing is written and that result is returned.
        If Utils.RC.Ok <> nRC Then
            Return nRC
        End If

        Try
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CPDFSaveSettings)
                    Return SaveAsPDF(pdfiumDoc, dataExchange, cbData)
                Case GetType(ITaskProc.CJPEGSaveSettings), GetType(ITaskProc.CTIFFSaveSettings), GetType(ITaskProc.CPNGSaveSettings)
                    Return RenderPagesGP(pdfiumDoc, dataExchange, cbData)
                Case GetType(ITaskProc.CTEXTSaveSettings)
                    Return SaveAsTXT(pdfiumDoc, dataExchange, cbData)
                Case Else
                    Return Utils.RC.InvalidConversion
            End Select
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.InternalError
        End Try
    End Function

    ''' <summary>
    ''' Adapter for ProcessFile: passes on the callback data that ProcessFile created for this call.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        Return ConvertFileShared(pdfiumDoc, dataExchange, m_cbData)
    End Function

    ''' <summary>
    ''' Lists attachments without writing them, from the document-level EmbeddedFiles name tree and
    ''' from FileAttachment annotations on every page. The list is cleared first. Sizes are the
    ''' decoded stream lengths. Any exception turns the whole call into InternalError.
    ''' </summary>
    Private Function GetEmbeddedFilesListInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        dataExchange.saEmbeddedFilesList.Clear()
        Try
            If pdfiumDoc.Root.ContainsKey("Names") Then
                Dim dict_names As PdfTypeDictionary = pdfiumDoc.Root("Names").As(Of PdfTypeDictionary)()
                If dict_names.ContainsKey("EmbeddedFiles") Then
                    Dim dict_embedded_files As PdfTypeDictionary = dict_names("EmbeddedFiles").As(Of PdfTypeDictionary)()
                    If dict_embedded_files.ContainsKey("Names") Then
                        ' Only the Names array found directly in the EmbeddedFiles dictionary is
                        ' read. It holds pairs of name and file specification, so the loop steps
                        ' by 2 and reads the specification at i + 1.
                        Dim array_names As PdfTypeArray = dict_embedded_files("Names").As(Of PdfTypeArray)()

                        For i As Integer = 0 To array_names.Count - 1 Step 2
                            Dim dict_item As PdfTypeDictionary = array_names(i + 1).As(Of PdfTypeDictionary)()

                            Dim sFilepath As String = Nothing
                            ' The Unicode file name UF is preferred over F. Entries with neither,
                            ' or with an empty name, are skipped.
                            If dict_item.ContainsKey("UF") Then
                                sFilepath = dict_item("UF").As(Of PdfTypeString).UnicodeString
                            ElseIf dict_item.ContainsKey("F") Then
                                sFilepath = dict_item("F").As(Of PdfTypeString).UnicodeString
                            End If
                            If Not String.IsNullOrEmpty(sFilepath) Then
                                Dim content As Byte() = dict_item("EF").As(Of PdfTypeDictionary)()("F").As(Of PdfTypeStream)().DecodedData
                                dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sFilepath, content.Length, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                            End If
                        Next
                    End If
                End If
            End If

            ' Attachments on pages are file-attachment annotations; their file specification sits
            ' under FS and the data stream under EF/F.
            For Each page As PdfPage In pdfiumDoc.Pages
                If page.Dictionary.ContainsKey("Annots") Then
                    Dim annots As PdfTypeArray = page.Dictionary("Annots").As(Of PdfTypeArray)()
                    If Not IsNothing(annots) Then
                        For Each item As PdfTypeBase In annots
                            Dim annot As PdfTypeDictionary = item.As(Of PdfTypeDictionary)
                            ' The Subtype name is compared exactly, so only annotations of type
                            ' FileAttachment are listed.
                            If "FileAttachment" = annot("Subtype").As(Of PdfTypeName).Value Then
                                Dim fs As PdfTypeDictionary = annot("FS").As(Of PdfTypeDictionary)()
                                Dim sFilepath As String = Nothing
                                If fs.ContainsKey("UF") Then
                                    sFilepath = fs("UF").As(Of PdfTypeString).UnicodeString
                                Else
                                    sFilepath = fs("F").As(Of PdfTypeString).UnicodeString
                                End If
                                Dim content As Byte() = fs("EF").As(Of PdfTypeDictionary)()("F").As(Of PdfTypeStream)().DecodedData
                                dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sFilepath, content.Length, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                            End If
                        Next
                    End If
                End If
            Next

            GetEmbeddedFilesListInternal = Utils.RC.Ok
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.GetEmbeddedFilesListInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            GetEmbeddedFilesListInternal = Utils.RC.InternalError
        End Try

        Return GetEmbeddedFilesListInternal
    End Function

    ''' <summary>
    ''' Parses a PDF date string of the form D:YYYYMMDDHHmmSS followed by an optional zone such as
    ''' +HH'mm'. It is rewritten as YYYY-MM-DDTHH:mm:SS+HH:mm and parsed with Convert.ToDateTime,
    ''' which gives local time when an offset is present. Strings shorter than 16 characters, or
    ''' that fail to parse, give Date.MinValue.
    ''' </summary>
    Private Function PDFDate2Date(ByVal pdfDate As PdfTypeString) As Date
        Dim sDate As String = pdfDate.UnicodeString
        If String.IsNullOrEmpty(sDate) Then
            sDate = pdfDate.AnsiString
        End If

        If String.IsNullOrEmpty(sDate) Then
            Return Date.MinValue
        ElseIf 16 > sDate.Length Then
            Return Date.MinValue
        End If

        ' Substring(2, …) skips the two-character D: prefix. Everything from position 16 onward is
        ' the time zone part, possibly empty or Z.
        Dim year As String = sDate.Substring(2, 4)
        Dim month As String = sDate.Substring(6, 2)
        Dim day As String = sDate.Substring(8, 2)
        Dim hour As String = sDate.Substring(10, 2)
        Dim min As String = sDate.Substring(12, 2)
        Dim sec As String = sDate.Substring(14, 2)
        Dim tz As String = sDate.Substring(16)
        ' The trailing apostrophe is removed and the inner one becomes a colon, so +02'00' turns
        ' into +02:00.
        tz = tz.TrimSuffix("'", True, StringComparison.OrdinalIgnoreCase)
        tz = tz.Replace("'", ":")

        Dim sFinalDate As String = year & "-" & month & "-" & day & "T" & hour & ":" & min & ":" & sec & tz
        Try
            Return Convert.ToDateTime(sFinalDate)
        Catch ex As Exception
        End Try

        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Returns True only when sPath, fully resolved, lies under sFolder. GetFullPath collapses ".."
    ''' segments. The separator added to the base keeps a sibling folder such as "outer" from
    ''' matching "out". The comparison ignores case, and an empty folder means the current
    ''' directory.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal sPath As String, ByVal sFolder As String) As Boolean
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBase &= Path.DirectorySeparatorChar
        End If
        Dim sFull As String = Path.GetFullPath(sPath)
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes the attachments that pass the include and exclude masks into sOutFolder, from the
    ''' EmbeddedFiles name tree and from FileAttachment annotations, under unique names. Each
    ''' extracted file is recorded with its size and modification date. When
    ''' PDF.PortfolioFilesSorting is "index", the list is ordered by the portfolio index.
    ''' </summary>
    Private Function ExtractEmbeddedFilesInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
        ' The setting is lower-cased, so "Index" and "index" both select index sorting.
        Dim sFilesSorting As String = CStr(m_LoadingSettings.GetValue("PDF.PortfolioFilesSorting"))
        If Not String.IsNullOrEmpty(sFilesSorting) Then
            sFilesSorting = sFilesSorting.ToLower
        End If

        Try
            If pdfiumDoc.Root.ContainsKey("Names") Then
                Dim dict_names As PdfTypeDictionary = pdfiumDoc.Root("Names").As(Of PdfTypeDictionary)()
                If dict_names.ContainsKey("EmbeddedFiles") Then
                    Dim dict_embedded_files As PdfTypeDictionary = dict_names("EmbeddedFiles").As(Of PdfTypeDictionary)()
                    If dict_embedded_files.ContainsKey("Names") Then
                        Dim array_names As PdfTypeArray = dict_embedded_files("Names").As(Of PdfTypeArray)()

                        For i As Integer = 0 To array_names.Count - 1 Step 2
                            Dim dict_item As PdfTypeDictionary = array_names(i + 1).As(Of PdfTypeDictionary)()

                            Dim sFilepath As String = Nothing
                            If dict_item.ContainsKey("UF") Then
                                sFilepath = dict_item("UF").As(Of PdfTypeString).UnicodeString
                            ElseIf dict_item.ContainsKey("F") Then
                                sFilepath = dict_item("F").As(Of PdfTypeString).UnicodeString
                            End If
                            If Not String.IsNullOrEmpty(sFilepath) Then
                                If CCommon.CheckFileByMasks(sFilepath, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                                    Dim fileStream As PdfTypeStream = dict_item("EF").As(Of PdfTypeDictionary)()("F").As(Of PdfTypeStream)()
                                    Dim content As Byte() = fileStream.DecodedData
                                    Dim sFileName As String = CFileTools.GetFileName(sFilepath)
                                    Dim sFileExt As String = CFileTools.GetFileExt(sFilepath)
                                    ' A name-tree attachment without an extension keeps none; an
                                    ' annotation attachment without one gets ".pdf".
                                    If (String.IsNullOrEmpty(sFileExt)) Then
                                        sFileExt = ""
                                    End If
                                    ' For name-tree attachments, the macro wrapper builds the
                                    ' final file name from the source file and the attachment
                                    ' name.
                                    Dim sOutFilepath As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, sFileName & sFileExt)
                                    Dim sDstPath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sOutFilepath)
                                    ' An attachment whose name would resolve outside the output
                                    ' folder is logged and skipped, and extraction continues with
                                    ' the next one.
                                    If Not IsPathInsideFolder(sDstPath, dataExchange.sOutFolder) Then
                                        Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.ExtractEmbeddedFilesInternal() skips attachment with an invalid name: '" & sFilepath & "'")
                                        Continue For
                                    End If
                                    Dim sPath As String = CFileTools.CreateUnicueFileName(sDstPath, False, CFileTools.m_nMaxPathLen)
                                    ' The bytes go to a unique name derived from the destination,
                                    ' so an existing file there is not replaced.
                                    File.WriteAllBytes(sPath, content)
                                    Dim nLastModDate As Date = Date.MinValue
                                    ' The modification date is read from the stream's Params
                                    ' dictionary when present. Otherwise it stays Date.MinValue.
                                    If fileStream.Dictionary.ContainsKey("Params") Then
                                        Dim params_stream As PdfTypeDictionary = fileStream.Dictionary("Params").As(Of PdfTypeDictionary)()
                                        If params_stream.ContainsKey("ModDate") Then
                                            Dim pdfDate As PdfTypeString = params_stream.Item("ModDate").As(Of PdfTypeString)
                                            nLastModDate = PDFDate2Date(pdfDate)
                                        End If
                                    End If

                                    ' Only name-tree entries carry a portfolio index, taken from
                                    ' CI/Index. All other entries get index 0 and sort before any
                                    ' positive index.
                                    If (sFilesSorting = "index") AndAlso dict_item.ContainsKey("CI") Then
                                        Dim SortData As PdfTypeDictionary = dict_item("CI").As(Of PdfTypeDictionary)()
                                        If SortData.ContainsKey("Index") Then
                                            Dim nIndex As Integer = SortData("Index").As(Of PdfTypeNumber).IntValue
                                            dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sPath, content.Length, nLastModDate, dataExchange.mw.Clone(), nIndex, Date.MinValue))
                                            Continue For
                                        End If
                                    End If

                                    dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sPath, content.Length, nLastModDate, dataExchange.mw.Clone(), 0, Date.MinValue))
                                End If
                            End If
                        Next
                    End If
                End If
            End If


            For Each page As PdfPage In pdfiumDoc.Pages
                If page.Dictionary.ContainsKey("Annots") Then
                    Dim annots As PdfTypeArray = page.Dictionary("Annots").As(Of PdfTypeArray)()
                    If Not IsNothing(annots) Then
                        For Each item As PdfTypeBase In annots
                            Dim annot As PdfTypeDictionary = item.As(Of PdfTypeDictionary)
                            If "FileAttachment" = annot("Subtype").As(Of PdfTypeName).Value Then
                                Dim fs As PdfTypeDictionary = annot("FS").As(Of PdfTypeDictionary)()
                                Dim sFilepath As String = Nothing
                                If fs.ContainsKey("UF") Then
                                    sFilepath = fs("UF").As(Of PdfTypeString).UnicodeString
                                Else
                                    sFilepath = fs("F").As(Of PdfTypeString).UnicodeString
                                End If

                                If CCommon.CheckFileByMasks(sFilepath, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                                    Dim fileStream As PdfTypeStream = fs("EF").As(Of PdfTypeDictionary)()("F").As(Of PdfTypeStream)()
                                    Dim content As Byte() = fileStream.DecodedData
                                    Dim sFileName As String = CFileTools.GetFileName(sFilepath)
                                    Dim sFileExt As String = CFileTools.GetFileExt(sFilepath)
                                    If (String.IsNullOrEmpty(sFileExt)) Then
                                        sFileExt = ".pdf"
                                    End If
                                    Dim sDstPath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sFileName & sFileExt)
                                    If Not IsPathInsideFolder(sDstPath, dataExchange.sOutFolder) Then
                                        Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.ExtractEmbeddedFilesInternal() skips attachment with an invalid name: '" & sFilepath & "'")
                                        Continue For
                                    End If
                                    Dim sPath As String = CFileTools.CreateUnicueFileName(sDstPath, True, CFileTools.m_nMaxPathLen)
                                    File.WriteAllBytes(sPath, content)
                                    Dim nLastModDate As Date = Date.MinValue
                                    If fileStream.Dictionary.ContainsKey("Params") Then
                                        Dim params_stream As PdfTypeDictionary = fileStream.Dictionary("Params").As(Of PdfTypeDictionary)()
                                        If params_stream.ContainsKey("ModDate") Then
                                            Dim pdfDate As PdfTypeString = params_stream.Item("ModDate").As(Of PdfTypeString)
                                            nLastModDate = PDFDate2Date(pdfDate)
                                        End If
                                    End If

                                    dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sPath, content.Length, nLastModDate, dataExchange.mw.Clone(), 0, Date.MinValue))
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' List.Sort is not stable, so entries with equal indices, including all those with
            ' index 0, may change their relative order.
            If dataExchange.saExtractedFilesList.Any() AndAlso (sFilesSorting = "index") Then
                dataExchange.saExtractedFilesList.Sort(Function(x, y)
                                                           Return x.m_nPortfolioIndex.CompareTo(y.m_nPortfolioIndex)
                                                       End Function)
            End If

            ExtractEmbeddedFilesInternal = Utils.RC.Ok
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ExtractEmbeddedFilesInternal = Utils.RC.InternalError
        End Try

        Return ExtractEmbeddedFilesInternal
    End Function

    ''' <summary>
    ''' Progress hook the library calls while it generates page content. Only every 300th item (0,
    ''' 300, 600, …) sends a keep-alive message. It returns the callback's answer, and False asks
    ''' the library to stop. Without a callback it always continues.
    ''' </summary>
    Public Function GenerateContentCallback(ByVal userData As IntPtr, ByVal current As Integer, ByVal total As Integer) As Boolean
        If IsNothing(m_Callback) Then
            Return True
        ElseIf (CCommon.DivRemainder(current, 300) <> 0) Then
            Return True
        End If

        m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
        Return CHelperCallbackBase.CallbackHandler(m_Callback, m_cbData)
    End Function

    ''' <summary>
    ''' Runs before each printed page. It reports page progress, where False cancels the print job.
    ''' It loads the page at the current list position from m_PRN_pdfiumDoc and records the page
    ''' size in points so InitPageSettings can choose the paper and orientation.
    ''' </summary>
    Protected Sub QueryPageSettings(ByVal sender As Object, ByVal ev As QueryPageSettingsEventArgs)
        If Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1) Then
            ev.Cancel = True
            Exit Sub
        End If

        ' The list holds 1-based page numbers; the collection index is one lower.
        m_PRN_nActualPageNum = m_PRNpagesList(m_PRN_nActualPagesListPos)
        m_PRN_pdfiumPage = m_PRN_pdfiumDoc.Pages(m_PRN_nActualPageNum - 1)

        m_fSrcPageWidth = CCommon.PDF2Points(CPDFiumCommon.GetPageWidth(m_PRN_pdfiumPage))
        m_fSrcPageHeight = CCommon.PDF2Points(CPDFiumCommon.GetPageHeight(m_PRN_pdfiumPage))

        InitPageSettings(ev, m_PRN_nActualPageNum, m_sLogFilePath)

        Return
    End Sub

    ''' <summary>
    ''' Draws one page onto a printer Graphics. Annotations not marked for printing are removed
    ''' first, and the flags are set for printing and grayscale. The printable area and rotation
    ''' come from GetPagePrintingGeometry, and the page is rendered clipped to that area between the
    ''' two watermark passes. The print area and cut marks are drawn on top when requested. Returns
    ''' False when no geometry can be found.
    ''' </summary>
    Shared Function PrintPageCore(ByVal ev As System.Drawing.Printing.PrintPageEventArgs, ByVal ps As ITaskProc.CPrintSettings,
                                  ByVal pdfiumPage As PdfPage, ByVal nActualPageNum As Integer,
                                  ByVal sSrcFilePath As String, ByVal mw As Utils.MacrosWrapper,
                                  ByVal pb As CPrintingBase, ByVal pa As CPrintersAbilities, ByVal sLogFilePath As String) As Object
        CPDFiumCommon.RemoveNonPrintedAnnotations(pdfiumPage, Nothing)

        Dim rndFlags As RenderFlags = (RenderFlags.FPDF_ANNOT Or RenderFlags.FPDF_RENDER_FORCEHALFTONE Or RenderFlags.FPDF_PRINTING)
        ' Grayscale is used either when the printer page settings disable color or when the job's
        ' color mode asks for grayscale.
        If Not ev.PageSettings.Color Then
            rndFlags = rndFlags Or (RenderFlags.FPDF_GRAYSCALE)
        End If

        If ps.nColorMode = ITaskProc.EPrinterColorMode.Grayscale Then
            rndFlags = rndFlags Or RenderFlags.FPDF_GRAYSCALE
        End If

        Dim pagePageRotate As Integer = CPDFiumCommon.Enum2RotAngle(pdfiumPage.Rotation)
        Dim rotMatrix As System.Drawing.Drawing2D.Matrix = Nothing

        Dim rectPrintArea As RectangleF = Nothing
        Dim rectCutMarks As RectangleF = Nothing
        Dim nValidAreaRotAngle = 0

        ' Without a valid geometry nothing is drawn and the caller logs the failure.
        If Not GetPagePrintingGeometry(pagePageRotate, rectPrintArea, rotMatrix, rectCutMarks, nValidAreaRotAngle, ps, pb, pa) Then
            Return False
        End If

        ' The print area, in points, is passed through the rotation matrix. Rect.Transform gives
        ' the axis-aligned bounding box of the rotated rectangle, which becomes the render target.
        Dim rectBoundingClipping = New Rect(New System.Windows.Point(rectPrintArea.X, rectPrintArea.Y), New System.Windows.Size(rectPrintArea.Width, rectPrintArea.Height))

        If Not IsNothing(rotMatrix) Then
            rectBoundingClipping.Transform(CPDFiumCommon.Drawing2DMatrixToWindowsMediaMatrix(rotMatrix))
        End If


        ' The bounding box is converted from points to device pixels, separately for each axis,
        ' using the Graphics' own DPI.
        Dim rectRealPos = New Rect(New System.Windows.Point(CCommon.Points2Pixels(rectBoundingClipping.X, ev.Graphics.DpiX),
                                                         CCommon.Points2Pixels(rectBoundingClipping.Y, ev.Graphics.DpiY)),
                                New System.Windows.Size(CCommon.Points2Pixels(rectBoundingClipping.Width, ev.Graphics.DpiX),
                                                    CCommon.Points2Pixels(rectBoundingClipping.Height, ev.Graphics.DpiY)))

        Dim rndRotate As Patagames.Pdf.Enums.PageRotate = CPDFiumCommon.RotAngle2Enum(nValidAreaRotAngle)


        With ev.Graphics
            .PageUnit = GraphicsUnit.Display

            '//Draw In Print Watermarks
            Dim marginSettings = New ITaskProc.CPageMargins(pb.m_fHardMarginXLeft, pb.m_fHardMarginYTop, pb.m_fHardMarginXRight, pb.m_fHardMarginYBottom)
            ' The first watermark pass uses False and the second True, so watermarks can go behind
            ' or in front of the page content.
            Call DrawInPrintWatermarks(ev.Graphics, nActualPageNum, pdfiumPage.Document.Pages.Count, sSrcFilePath, ps.printInWatermarks, rectCutMarks, mw, marginSettings, False, sLogFilePath)

            ' The clip keeps the render inside the printable area even when the target box is
            ' larger after rotation.
            .SetClip(rectPrintArea)
            pdfiumPage.Render(ev.Graphics, CInt(rectRealPos.X), CInt(rectRealPos.Y), CInt(rectRealPos.Width), CInt(rectRealPos.Height), rndRotate, rndFlags)
            .ResetClip()

            '//Draw In Print Watermarks
            Call DrawInPrintWatermarks(ev.Graphics, nActualPageNum, pdfiumPage.Document.Pages.Count, sSrcFilePath, ps.printInWatermarks, rectCutMarks, mw, marginSettings, True, sLogFilePath)

            Dim prevTransform As System.Drawing.Drawing2D.Matrix = Nothing
            If Not IsNothing(rotMatrix) Then
                ' The current transform is saved so it can be restored after the print area and
                ' cut marks are drawn in the rotated frame.
                prevTransform = .Transform

                '//Sets a transformation matrix to rotate a physical printer area
                .MultiplyTransform(rotMatrix)
                rotMatrix.Dispose()
                rotMatrix = Nothing
            End If
            '//'//Show printing area
            If ps.bDisplayPrintArea Then
                .DrawRectangle(New Pen(Color.Blue), rectPrintArea.X, rectPrintArea.Y, rectPrintArea.Width, rectPrintArea.Height)
                .DrawRectangle(New Pen(Color.Red), rectCutMarks.X, rectCutMarks.Y, rectCutMarks.Width, rectCutMarks.Height)
            End If
            '//'//Show cut marks
            If ps.bPrintCutMarks Then
                Call DrawCutMarks(ev.Graphics, New Pen(Color.Black), rectPrintArea)
            End If

            If Not IsNothing(prevTransform) Then
                '//Restores transform matrix
                .Transform = prevTransform
                prevTransform.Dispose()
                prevTransform = Nothing
            End If
        End With

        ' Returns True as an Object; PrintPage converts it back to Boolean in its If test.
        Return True
    End Function

    ''' <summary>
    ''' Prints the page QueryPageSettings loaded, then disposes it, adds the copy count to the
    ''' processed total, moves to the next list position, and tells the printer whether more pages
    ''' follow.
    ''' </summary>
    Protected Sub PrintPage(ByVal sender As Object, ByVal ev As System.Drawing.Printing.PrintPageEventArgs)
        If Not PrintPageCore(ev, m_PrintSettings, m_PRN_pdfiumPage, m_PRN_nActualPageNum, m_sSrcFilePath,
                             m_MacrosWrapper, Me, m_PrintersAbilities, m_sLogFilePath) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintPage() failed. Incorrect offsets or page size?")
        End If

        m_PRN_pdfiumPage.Dispose()
        m_PRN_pdfiumPage = Nothing
        ' Each page counts nCopies times toward the processed total.
        m_PRN_nProcessedPagesCounter += m_PrintSettings.nCopies

        m_PRN_nActualPagesListPos += 1
        ev.HasMorePages = (m_PRN_nActualPagesListPos < m_PRNpagesList.Count)

        Return
    End Sub

    ''' <summary>
    ''' Cuts the print page list into jobs of at most nPagesPerPrintJob pages. Seven pages with 3
    ''' per job give {1,2,3}, {4,5,6} and {7}. A value below 1 keeps one job with the whole list,
    ''' Nothing gives Nothing, and an empty list gives an empty result.
    ''' </summary>
    Public Shared Function SplitList(ByVal PRNpagesList As List(Of Integer), ByVal nPagesPerPrintJob As Integer) As List(Of List(Of Integer))
        If IsNothing(PRNpagesList) Then
            Return Nothing
        ElseIf nPagesPerPrintJob < 1 Then
            Return New List(Of List(Of Integer)) From {PRNpagesList}
        End If
        Dim splittedList As List(Of List(Of Integer)) = New List(Of List(Of Integer))
        '/////////////////////////////////////
        For nStart As Integer = 0 To PRNpagesList.Count - 1
            Dim lstTmp As List(Of Integer) = New List(Of Integer)
            For idx As Integer = nStart To Math.Min((nStart + nPagesPerPrintJob), PRNpagesList.Count) - 1
                lstTmp.Add(PRNpagesList.Item(idx))
            Next
            ' Assigning the loop variable is allowed in VB. Together with the loop's own
            ' increment, it moves nStart to the start of the next chunk.
            nStart += lstTmp.Count - 1
            splittedList.Add(lstTmp)
        Next
        '/////////////////////////////////////
        Return splittedList
    End Function

    ''' <summary>
    ''' Prints the selected pages as one or more jobs. The page list is built and split into chunks,
    ''' and for each chunk the collage document is made (or the source is used), trays and color
    ''' modes are assigned, and the printer runs the page events. The result is Ok when at least one
    ''' page was printed; otherwise it is the last job's code.
    ''' </summary>
    Private Function PrintFileInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.PrintFileInternal() entry")

        Dim nRes As Utils.RC = Utils.RC.PrinterError
        ' A copy count below 1 is rejected before anything is sent to the printer.
        If 1 > dataExchange.PrintSettings.nCopies Then
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies.ToString())
            Return Utils.RC.InvalidParameter
        End If

        Try
            '//Create page list 
            m_PRNpagesList = CCommon.GetPagesListFromRanges(pdfiumDoc.Pages.Count, dataExchange.PrintSettings.sPageRange, dataExchange.PrintSettings.nReverseOrder, dataExchange.PrintSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))

            If IsNothing(m_PRNpagesList) Then
                Return Utils.RC.NoPagesInRange
            End If
            ' The print settings are stored on the instance because QueryPageSettings and
            ' PrintPage read them through the base class.
            m_PrintSettings = dataExchange.PrintSettings
            dataExchange.nPrintedPages = 0

            Dim splitedList As List(Of List(Of Integer)) = SplitList(m_PRNpagesList, dataExchange.PrintSettings.m_nPagesPerPrintJob)
            If IsNothing(splitedList) Then
                Return Utils.RC.NoPagesInRange
            End If

            Dim m_PRN_QueryPageSettingsEventHandler As QueryPageSettingsEventHandler = AddressOf QueryPageSettings
            Dim m_PRN_PrintPageEventHandler As PrintPageEventHandler = AddressOf PrintPage

            If Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, m_PRNpagesList.Count) Then
                Return Utils.RC.Cancel
            End If

            ' With a collage configured, ProcessFile set up an extra conversion grain, so a second
            ' grain is started here to keep the progress in step.
            If IsPagesCollageConfigured(dataExchange.PrintSettings) AndAlso Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, m_PRNpagesList.Count) Then
                Return Utils.RC.Cancel
            End If

            Dim nPrintJobCounter As Integer = 0
            For Each sublist As List(Of Integer) In splitedList
                '//Crate a new PDF document, collage template method
                m_PRNpagesList = sublist
                Dim newPdfiumDoc As PdfDocument = Nothing
                ' DocumentToCollage may leave newPdfiumDoc as Nothing. The job then prints the
                ' source document itself.
                nRes = DocumentToCollage(pdfiumDoc, dataExchange.PrintSettings, dataExchange.mw, m_sLogFilePath, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")), newPdfiumDoc)
                If Utils.RC.Ok <> nRes Then
                    Call CloseDoc(newPdfiumDoc, m_sLogFilePath)
                    Return nRes
                End If

                '//Init print
                m_PRN_nActualPagesListPos = 0
                ' The position and counters are reset for each job, since PrintPage advances them
                ' and decides HasMorePages from them.
                m_PRN_nProcessedPagesCounter = 0

                m_PRN_pdfiumDoc = If(IsNothing(newPdfiumDoc), pdfiumDoc, newPdfiumDoc)
                m_PRN_nTotalPageNum = m_PRN_pdfiumDoc.Pages.Count

                FillCustomTrayIDForPages(m_PRN_nTotalPageNum, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
                FillCustomColorModeForPages(m_PRN_nTotalPageNum, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))

                nPrintJobCounter += 1
                Dim jobDocName As String = CCommon.GetPrintJobName(dataExchange, splitedList, nPrintJobCounter)

                ' The printer raises QueryPageSettings and PrintPage for every page until
                ' HasMorePages becomes False or a page is cancelled.
                nRes = m_PrintersAbilities.Print(dataExchange.PrintSettings, jobDocName, m_PRN_QueryPageSettingsEventHandler, m_PRN_PrintPageEventHandler)
                dataExchange.nPrintedPages += m_PRN_nProcessedPagesCounter
                ' Only the collage document is closed here; the source belongs to ProcessFile, and
                ' CloseDoc ignores Nothing.
                Call CloseDoc(newPdfiumDoc, m_sLogFilePath)
            Next

            If 0 < dataExchange.nPrintedPages Then
                nRes = Utils.RC.Ok
            End If

        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPdfiumHelper.PrintFileInternal() throws an exception: '" & ex.Message & "'")
            nRes = Utils.RC.InternalError
        End Try

        Return nRes
    End Function

    ''' <summary>
    ''' Common wrapper for the single-file operations. It initializes the license, sets up the
    ''' progress grains for the operation, opens the source with the password list, and sets the
    ''' source path used by macros. It runs fpf on the open document and always closes the document.
    ''' A ReadError from opening lets the caller try another helper.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Call SetLicense()
        m_cbData = New ITaskProc.CDataCallback

        Dim dType As Type = dataExchange.GetType()
        If dType Is GetType(ITaskProc.Convert_DataExchange) Then
            ' Raster outputs get four equal grains, all other conversions three. The operations
            ' fpf leads into (editing, rendering or saving) start these grains one after another.
            Select Case (CType(dataExchange, ITaskProc.Convert_DataExchange)).SaveSettings.GetType()
                Case GetType(ITaskProc.CPNGSaveSettings), GetType(ITaskProc.CTIFFSaveSettings), GetType(ITaskProc.CJPEGSaveSettings)
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.25D})
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.25D})
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.25D})
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.25D})
                Case Else
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.333D})
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.333D})
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.333D})
            End Select
        ElseIf dType Is GetType(ITaskProc.Print_DataExchange) Then
            Dim pdx As ITaskProc.Print_DataExchange = CType(dataExchange, ITaskProc.Print_DataExchange)
            Dim gduration As Decimal = 0.0D

            ' For printing, a non-PDF source gets an extra conversion grain for the image-to-PDF
            ' step, and a collage adds one more conversion grain before the print grain. The
            ' grains in each case share the duration equally.
            If IsPagesCollageConfigured(pdx.PrintSettings) Then
                If Utils.FileType.Pdf <> GetFileType(dataExchange.sFile) Then
                    gduration = 0.333D
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = gduration})
                Else
                    gduration = 0.5D
                End If

                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = gduration})
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.Print, .duration = gduration})
            Else
                If Utils.FileType.Pdf <> GetFileType(dataExchange.sFile) Then
                    gduration = 0.5D
                    m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = gduration})
                Else
                    gduration = 1.0D
                End If
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.Print, .duration = gduration})
            End If
        End If


        ' The holder wraps the callback for the whole call, and disposing it at End Using covers
        ' every return path below.
        Using dcb As CHelperCallbackBase.CDocumentCallbackHolder = New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)
            Dim pdfiumDoc As PdfDocument = Nothing

            m_sSrcPwdValue = Nothing
            Dim nRes As Utils.RC = OpenEncriptedPDF(dataExchange.sFile, m_LoadingSettings, dataExchange.saPassword, pdfiumDoc, dataExchange.mw, m_sSrcPwdValue, m_sLogFilePath, m_sHelperFolder, AddressOf GenerateContentCallback, m_Callback, m_cbData)
            If Utils.RC.Ok = nRes Then
                If IsNothing(dataExchange.jobIniFile) Then
                    m_sSrcFilePath = dataExchange.sFile
                Else
                    ' With a job ini file, the path and output format used by macros come from its
                    ' Query section, falling back to the opened file's own path.
                    m_sSrcFilePath = dataExchange.jobIniFile.GetString("Query", "Filepath", dataExchange.sFile, 0)
                    m_sOutFileExt = dataExchange.jobIniFile.GetString("Query", "OutFormat", "", 0)
                End If


                nRes = fpf(pdfiumDoc, dataExchange)

            Else
                ' Only a ReadError marks the file as worth trying with another helper;
                ' NeedsPassword, Cancel and other codes do not.
                dataExchange.bCanTryAnotherHelper = (Utils.RC.ReadError = nRes)
            End If

            ' The document is closed after success and after failure alike; CloseDoc ignores a
            ' document that never opened.
            Call CloseDoc(pdfiumDoc, m_sLogFilePath)
            Return nRes
        End Using
    End Function

    ''' <summary>
    ''' Fills one metadata record with the document's information fields under fixed "PDF." keys,
    ''' together with the PDF version as text.
    ''' </summary>
    Private Function GetFileMetadataInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.GetFileMetadataInternal() entry")

        dataExchange.metadataList = New List(Of ITaskProc.FileMetadataBase) From {
            New ITaskProc.FileMetadataPdf With {
                .info = New Dictionary(Of String, String) From {
                    {"PDF.Author", pdfiumDoc.Author},
                    {"PDF.CreationDate", pdfiumDoc.CreationDate},
                    {"PDF.Creator", pdfiumDoc.Creator},
                    {"PDF.Keywords", pdfiumDoc.Keywords},
                    {"PDF.ModificationDate", pdfiumDoc.ModificationDate},
                    {"PDF.Producer", pdfiumDoc.Producer},
                    {"PDF.Subject", pdfiumDoc.Subject},
                    {"PDF.Title", pdfiumDoc.Title},
                    {"PDF.Trapped", pdfiumDoc.Trapped},
                    {"PDF.Version", pdfiumDoc.Version.ToString()}
                }
            }
        }

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Lists the width and height in inches of each page in the range, in natural order with no
    ''' reversal. A page whose size cannot be read is silently left out.
    ''' </summary>
    Private Function GetPageSizesInternal(ByRef pdfiumDoc As PdfDocument, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.GetPageSizesInternal() entry")

        Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(pdfiumDoc.Pages.Count, dataExchange.sPageRange, False, ITaskProc.EPageRangeSelection.All, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
        If IsNothing(pages) Then
            Return Utils.RC.NoPagesInRange
        End If
        dataExchange.pageSizesList = New List(Of Tuple(Of Integer, SizeF))

        For Each nActualPageNum As Integer In pages
            Dim pdfiumPage As PdfPage = pdfiumDoc.Pages(nActualPageNum - 1)
            Try
                dataExchange.pageSizesList.Add(New Tuple(Of Integer, SizeF)(nActualPageNum, New SizeF(CCommon.PDF2Inches(CPDFiumCommon.GetPageWidth(pdfiumPage)), CCommon.PDF2Inches(CPDFiumCommon.GetPageHeight(pdfiumPage)))))
            Catch ex As Exception

            End Try
        Next

        Return Utils.RC.Ok
    End Function


    ''' <summary>
    ''' Each entry point stores the loading settings and macro wrapper, then lets ProcessFile open
    ''' the file and run the matching Internal function.
    ''' </summary>
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw


        GetEmbeddedFilesList = ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf GetEmbeddedFilesListInternal))
    End Function

    ''' <summary>
    ''' Stores the settings like the other entry points but does not open the file and reports
    ''' NotImplemented.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        Return Utils.RC.NotImplemented
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        ExtractEmbeddedFiles = ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf ExtractEmbeddedFilesInternal))
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf CalculateTotalPagesQuantityInternal))
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf ConvertFileInternal))
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf PrintFileInternal))
    End Function

    ''' <summary>
    ''' Merges the listed files into one new PDF. Each file is opened with the password list, its
    ''' pages in the save range are appended in list order, and optionally its bookmarks are copied
    ''' under that file's own macros. The result is saved once under a path generated from
    ''' dataExchange.sFile. The first file that fails to open ends the whole call.
    ''' </summary>
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Call CLogging.SpannedMsgToLog(m_sLogFilePath, "CPDFiumHelper.CombineFilesList() entry")
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        Call SetLicense()
        m_cbData = New ITaskProc.CDataCallback

        ' With PDF.LoadImageAsJPEG the whole merge is tracked as one grain; otherwise the progress
        ' is divided into equal per-file grains.
        If CBool(ls.GetValue("PDF.LoadImageAsJPEG")) Then
            m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.CombineList, .duration = 1.0D})
        Else
            Dim nFilesCnt As Integer = (dataExchange.saFilesList.Count)
            Dim durationOfGrain As Decimal = (1D / nFilesCnt)
            For i As Integer = 0 To nFilesCnt
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.CombineList, .duration = durationOfGrain})
            Next
        End If
        If Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, dataExchange.saFilesList.Count) Then
            Return Utils.RC.Cancel
        End If

        ' Only PDF output is supported. This check runs after the grain has been started.
        If dataExchange.SaveSettings.GetType() <> GetType(ITaskProc.CPDFSaveSettings) Then
            Return Utils.RC.InvalidConversion
        End If
        Dim nFileRC As Utils.RC = Utils.RC.Error

        Try
            Using newPdfDoc As PdfDocument = PdfDocument.CreateNew(Nothing)
                ' Progress step size per file: one hundredth of the file count, but at least 1.
                ' CInt rounds to even, so 250 files give 2.5, which becomes 2, and 50 files give
                ' 1.
                Dim nFilesToWorkPerGrain As Integer = CInt(Math.Max(1, dataExchange.saFilesList.Count / 100))
                For Each sFile As String In dataExchange.saFilesList
                    ' Surrounding double quotes are stripped from each listed path before it is
                    ' opened.
                    sFile = sFile.TrimAffix("""", True, StringComparison.OrdinalIgnoreCase)
                    If Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, nFilesToWorkPerGrain) Then
                        Return Utils.RC.Cancel
                    End If
                    Dim tmpPdfDoc As PdfDocument = Nothing
                    ' Each opened file overwrites m_sSrcPwdValue, so a {*SrcPwd} output password
                    ' ends up as the password of the last file opened.
                    nFileRC = OpenEncriptedPDF(sFile, m_LoadingSettings, dataExchange.saPassword, tmpPdfDoc, dataExchange.mw, m_sSrcPwdValue, m_sLogFilePath, m_sHelperFolder, AddressOf GenerateContentCallback, m_Callback, m_cbData)
                    If Utils.RC.Ok <> nFileRC Then
                        Call CLogging.ErrorMsgToLog(m_sLogFilePath, "Unable to load file: " & sFile)
                        Return nFileRC
                    End If

                    '/////////////
                    Dim adoptedRange As String = CCommon.GetAdoptedPageRange(dataExchange.SaveSettings.sPageRange, tmpPdfDoc.Pages.Count, 1, CBool(m_LoadingSettings?.GetValue("SkipRepeatedPages")))
                    If adoptedRange.Any Then
                        Try
                            ' The page count before the import is where this file's pages start,
                            ' and it is passed as the bookmark start so bookmarks land on the
                            ' right pages.
                            Dim savedPagesCnt As Integer = newPdfDoc.Pages.Count
                            newPdfDoc.Pages.ImportPages(tmpPdfDoc, adoptedRange, newPdfDoc.Pages.Count)
                            If dataExchange.SaveSettings.bKeepBookmarks Then
                                Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, sFile, "", 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                                Dim pagesList As List(Of Integer) = CCommon.GetPagesListFromRanges(tmpPdfDoc.Pages.Count, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))

                                '//Set a macro wrapper for a current file record in the batch
                                Dim mwClone As Utils.MacrosWrapper = dataExchange.mw.Clone()
                                ' A cloned macro wrapper with this file's path lets the root
                                ' bookmark title show the file it came from.
                                mwClone.srcFilepath = sFile
                                Call CopyBookmarksAdv(tmpPdfDoc, dataExchange.SaveSettings.sNewFileBookmarksTitleTemplate, mwClone, newPdfDoc, pgi, pagesList, savedPagesCnt)
                            End If
                        Catch ex As Exception
                            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.CombineFilesList(" & sFile & ") throws an exception: '" & ex.Message & "'")
                            Return Utils.RC.InternalError
                        End Try
                    End If
                    Call CloseDoc(tmpPdfDoc, m_sLogFilePath)
                Next

                Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
                Dim pgin As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                Dim sOutFile As String = Nothing
                If Not CCommon.GenerateFilePath(pgin, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                    Return Utils.RC.Ok
                End If
                Call CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)

                Dim oDstPwd As Object = dataExchange.SaveSettings.sDstPassword
                If 0 = String.Compare(oDstPwd, "{*SrcPwd}", True) Then
                    oDstPwd = m_sSrcPwdValue
                End If
                nFileRC = SavePDFFile(newPdfDoc, sOutFile, CType(dataExchange.SaveSettings.nPDFFileVersion, ITaskProc.EPDFFileVersion), oDstPwd, m_sLogFilePath)
                If Utils.RC.Ok = nFileRC Then
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                End If

                ' Returning inside the Using block still disposes the merged document after it has
                ' been saved.
                Return nFileRC
            End Using
        Catch ex As Exception
            Call CLogging.ErrorMsgToLog(m_sLogFilePath, "CPDFiumHelper.CombineFilesList() throws an exception: '" & ex.Message & "'")
        End Try

        ' Reached only after an exception, which has already been logged.
        Return Utils.RC.InternalError
    End Function

    ''' <summary>
    ''' Unlike the overriding entry points, this one stores only the loading settings, not the macro
    ''' wrapper.
    ''' </summary>
    Public Function GetFileMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls

        GetFileMetadata = ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf GetFileMetadataInternal))
    End Function

    ''' <summary>
    ''' Reports which input and output types this helper accepts for each procedure id. Conversion
    ''' and document info accept PDF and common images and write PDF, TIFF, PNG, JPEG or text.
    ''' Combining writes only PDF. Printing and the page edits list only inputs. Any other id is
    ''' NotImplemented.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Wmf}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Png, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Text}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok
            Case ITaskProc.EProcID.CombineList
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Wmf}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                Return Utils.RC.Ok
            ' The range PrintDuplex To CanPrintWatermark covers every enum value between those two
            ' members, in addition to the ids listed by name.
            Case ITaskProc.EProcID.Print, ITaskProc.EProcID.PageAutoRotate, ITaskProc.EProcID.PageSplit, ITaskProc.EProcID.AddTextWatermark, ITaskProc.EProcID.AddImageWatermark, ITaskProc.EProcID.AddTextAnnotation, ITaskProc.EProcID.PageRotate, ITaskProc.EProcID.PagePainter, ITaskProc.EProcID.PageAutoCrop, ITaskProc.EProcID.AddBarcode, ITaskProc.EProcID.PageCropMargins, ITaskProc.EProcID.PageCanvasRectangle, ITaskProc.EProcID.InsertEmptyPages, ITaskProc.EProcID.PageRasterize, ITaskProc.EProcID.PrintDuplex To ITaskProc.EProcID.CanPrintWatermark
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Wmf}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.NotImplemented
        End Select
    End Function

    ''' <summary>
    ''' Signing is not supported by this helper and always reports NotImplemented.
    ''' </summary>
    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        SignFile = Utils.RC.NotImplemented
    End Function

    ''' <summary>
    ''' Stores the loading settings and runs GetPageSizesInternal through ProcessFile.
    ''' </summary>
    Public Overrides Function GetPageSizes(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls

        GetPageSizes = ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf GetPageSizesInternal))
    End Function

End Class 'CPDFiumHelper
