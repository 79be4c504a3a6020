Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports CaldaZa
Imports PdfSharp.Drawing
Imports Xunit

''' <summary>
''' The PDF and image jobs through CTaskProc, called as TaskLauncher's TLCore calls it: a PDF and an
''' image converted to PDF, TIFF, JPEG and PNG with per-page edits (PDFium and GP helpers), OCR of a
''' page image (Ocr stand-in over Tesseract), a collage (GP), and printing a file and a list of files
''' to the CUPS PDF printer (.ci/cups.sh). Inputs are made here, outputs are read back.
''' </summary>
Public Class PdfImageJobsTests
    Implements IDisposable

    ''' <summary>
    ''' The printer name is the same one the other print tests use, so both classes print through
    ''' the same cups-pdf queue.
    ''' </summary>
    Private Const PrinterName As String = "PDF"
    Private ReadOnly m_sDir As String
    Private ReadOnly m_tp As CTaskProc

    Public Sub New()
        m_sDir = Path.Combine(Path.GetTempPath(), "CaldaZaPdfImage-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_sDir)
        ' Init switches on m_bUseTesseract, which the OCR tests in this class rely on.
        m_tp = New CTaskProc()
        ' The engine takes a log path as Windows writes it (it splits folders at "\").
        m_tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "engine.log").Replace("/"c, "\"c),
            .m_sTempFolderPath = m_sDir,
            .m_bUseTesseract = True})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Release comes before the delete because the engine's log and temporary files are kept in
        ' this folder.
        m_tp.Release()
        Try
            Directory.Delete(m_sDir, True)
        Catch
        End Try
    End Sub

#Region "Inputs and read-back"

    ''' <summary>
    ''' Two A4 pages: a red box on page 1, a blue box on page 2, each on white; or the picture given,
    ''' 300 points wide, where the box would be.
    ''' </summary>
    Private Function MakePdf(sName As String, Optional sPicture As String = Nothing) As String
        ' The page is A4 at 595 x 842 points. XGraphics measures from the top left, so the box
        ' spans x 100..400 and y 100..400 from the top.
        Dim sFile As String = Path.Combine(m_sDir, sName)
        Using doc As New PdfSharp.Pdf.PdfDocument()
            For i As Integer = 1 To 2
                Dim page As PdfSharp.Pdf.PdfPage = doc.AddPage()
                page.Width = PdfSharp.Drawing.XUnit.FromPoint(595)
                page.Height = PdfSharp.Drawing.XUnit.FromPoint(842)
                Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                    If sPicture Is Nothing Then
                        gfx.DrawRectangle(If(i = 1, XBrushes.Red, XBrushes.Blue), 100, 100, 300, 300)
                    Else
                        ' Given a picture, both pages show it 300 x 67 points, scaled to that box
                        ' whatever its own aspect ratio.
                        gfx.DrawImage(XImage.FromFile(sPicture), 100, 100, 300, 67)
                    End If
                End Using
            Next
            doc.Save(sFile)
        End Using
        Return sFile
    End Function

    ''' <summary>200 x 100 pixels at 96 dpi: left half red, right half blue.</summary>
    Private Function MakePng(sName As String, Optional left As Color = Nothing, Optional right As Color = Nothing) As String
        ' An omitted colour is Color.Empty, which IsEmpty turns into red on the left and blue on
        ' the right. Passing the same colour twice gives a solid image.
        Dim sFile As String = Path.Combine(m_sDir, sName)
        Using bmp As New Bitmap(200, 100, PixelFormat.Format24bppRgb)
            ' At 96 dpi the 200 x 100 pixels correspond to 150 x 75 points, which the image-to-PDF
            ' test checks.
            bmp.SetResolution(96, 96)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.FillRectangle(New SolidBrush(If(left.IsEmpty, Color.Red, left)), 0, 0, 100, 100)
                g.FillRectangle(New SolidBrush(If(right.IsEmpty, Color.Blue, right)), 100, 0, 100, 100)
            End Using
            bmp.Save(sFile, ImageFormat.Png)
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' Unlike the other test class, save settings must always be passed. The page number in the
    ''' name template gives per-page outputs distinct names such as doc-1.jpg and doc-2.jpg.
    ''' </summary>
    Private Function NewConvert(sFile As String, helper As ITaskProc.EHelperID, ss As ITaskProc.CSaveSettings) As ITaskProc.Convert_DataExchange
        ss.sOutFolder = Path.Combine(m_sDir, "out")
        ss.sPageRange = "all"
        Dim dx As New ITaskProc.Convert_DataExchange With {.sFile = sFile, .helperID = helper, .SaveSettings = ss}
        dx.mw.srcFilepath = sFile
        dx.mw.outFileNameTemplate = "{*SrcFileName}-{*SrcFilePageNo}.{*DstFileExt}"
        Return dx
    End Function

    ''' <summary>
    ''' The returned paths keep the order of saOutFilesList, which the callers index as page order.
    ''' </summary>
    Private Function Convert(dx As ITaskProc.Convert_DataExchange, nFiles As Integer) As List(Of String)
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        ' nFiles is the exact number of outputs expected, for example 1 for a multipage TIFF and 2
        ' for one JPEG per page of a two-page PDF.
        Assert.Equal(nFiles, dx.saOutFilesList.Count)
        ' The engine builds Windows paths; native readers need the slashes of this system.
        Dim files As List(Of String) = dx.saOutFilesList.Select(Function(f) f.m_sFileName.Replace("\"c, "/"c)).ToList()
        For Each f As ITaskProc.CFileData In dx.saOutFilesList
            Assert.True(File.Exists(f.m_sFileName), f.m_sFileName)
            Assert.Equal(New FileInfo(f.m_sFileName).Length, f.m_nFileSize)
        Next
        Return files
    End Function

    Private Shared Function LoadBitmap(sFile As String, Optional nFrame As Integer = 0) As Bitmap
        ' Image.FromFile keeps the file locked until disposal, so the frame is copied into a new
        ' Bitmap that outlives img and leaves the file free.
        Using img As Image = Image.FromFile(sFile)
            ' Frame 0 is the active frame after loading, so a frame is only selected for later
            ' TIFF pages.
            If nFrame > 0 Then img.SelectActiveFrame(FrameDimension.Page, nFrame)
            Return New Bitmap(img)
        End Using
    End Function

    ''' <summary>The text of every page of a PDF, read back through PDFium.</summary>
    Private Shared Function PdfPagesText(sFile As String) As List(Of String)
        Dim res As New List(Of String)
        Patagames.Pdf.Net.PdfCommon.Initialize()
        Try
            Using doc As Patagames.Pdf.Net.PdfDocument = Patagames.Pdf.Net.PdfDocument.Load(sFile)
                For Each page As Patagames.Pdf.Net.PdfPage In doc.Pages
                    ' The bounds reach far past any page on every side, so the whole page's text
                    ' is returned.
                    res.Add(page.Text.GetBoundedText(-10000, 10000, 10000, -10000))
                Next
            End Using
        Finally
            Patagames.Pdf.Net.PdfCommon.Release()
        End Try
        Return res
    End Function

    Private Shared Function IsGray(c As Color) As Boolean
        ' A tolerance of 2 per channel allows for JPEG and antialiasing noise: (128, 129, 130)
        ' counts as grey, pure red (255, 0, 0) does not. White and black both count.
        Return Math.Abs(CInt(c.R) - c.G) <= 2 AndAlso Math.Abs(CInt(c.G) - c.B) <= 2
    End Function

    ''' <summary>
    ''' The font size is a percentage, by default 20 %, and the text is black on a white back,
    ''' centred both ways.
    ''' </summary>
    Private Shared Function TextWatermark(sText As String, sRange As String, Optional nSizePercent As Integer = 20) As ITaskProc.CTextOnPageWatermark
        Return New ITaskProc.CTextOnPageWatermark With {
            .sTemplate = sText, .sPageRange = sRange, .fontSize = nSizePercent, .fontSizeUnit = ITaskProc.EUnitMeasure.percents,
            .fontColor = Color.Black, .backColor = Color.White, .lFont = New CLogFont With {.sFaceName = "Arial"},
            .nHorPosition = ITaskProc.EHAlign.Center, .nVertPosition = ITaskProc.EVAlign.Center}
    End Function

    Private Function ImageWatermark(sRange As String) As ITaskProc.CImageFileOnPageWatermark
        ' Both halves in lime make a solid lime stamp, rewritten as stamp.png on every call,
        ' placed at the top left at 30 % of the page size.
        Return New ITaskProc.CImageFileOnPageWatermark With {
            .sImageFilePath = MakePng("stamp.png", Color.Lime, Color.Lime), .sPageRange = sRange,
            .imageSizePercentOfPageSize = 30, .nHorPosition = ITaskProc.EHAlign.Left, .nVertPosition = ITaskProc.EVAlign.Top}
    End Function

    ''' <summary>
    ''' Waits for a new, completely written PDF of nPages pages in the cups-pdf output folder (another
    ''' program may print at the same time, so other new files are passed over).
    ''' </summary>
    Private Shared Function WaitForPrintedPdf(before As HashSet(Of String), nPages As Integer) As String
        ' 150 rounds of 200 ms give a 30-second wait. Files still missing their trailing %%EOF or
        ' failing to open are passed over and tried again in the next round.
        For i As Integer = 1 To 150
            For Each f As String In PrintedPdfs().Where(Function(x) Not before.Contains(x))
                Try
                    If File.ReadAllText(f).TrimEnd().EndsWith("%%EOF") Then
                        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(f, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                            ' Matching on the page count is what tells this job's printout from
                            ' another new file with a different number of pages.
                            If doc.PageCount = nPages Then Return f
                        End Using
                    End If
                Catch ex As Exception
                End Try
            Next
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    Private Shared Function PrintedPdfs() As HashSet(Of String)
        ' The environment variable overrides the default spool folder, and a missing folder yields
        ' an empty set.
        Dim sOut As String = If(Environment.GetEnvironmentVariable("CUPS_PDF_OUT"), "/var/spool/cups-pdf/out")
        Return New HashSet(Of String)(If(Directory.Exists(sOut), Directory.GetFiles(sOut, "*.pdf"), New String() {}))
    End Function

#End Region

#Region "Convert a PDF"

    <Fact>
    Public Sub PdfToPdf_RotatesAutoCropsAndStampsTextAndImage()
        Dim dx = NewConvert(MakePdf("doc.pdf"), ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPDFSaveSettings())
        ' Only page 1 is turned, while autocrop and the small 5 % text stamp apply to both pages
        ' and the image stamp to page 2 alone.
        dx.EditOperationsList.Add(New ITaskProc.CPageRotate With {.sPageRange = "1", .angle = 90})
        ' Autocrop renders each page at 72 dpi to find its ink, which is one pixel per point.
        dx.EditOperationsList.Add(New ITaskProc.CPageAutoCrop With {.sPageRange = "all", .nPDFPageRenderResolution = 72})
        dx.EditOperationsList.Add(TextWatermark("STAMPTEXT", "all", 5))
        dx.EditOperationsList.Add(ImageWatermark("2"))
        Dim sOut As String = Convert(dx, 1)(0)

        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(2, doc.PageCount)
            ' Mod 360 lets an equivalent value such as 450 count as a quarter turn.
            Assert.Equal(90, doc.Pages(0).Rotate Mod 360)
            ' The turned page is cropped to its red box too, in unrotated page space: x 100..400, y 442..742.
            Assert.InRange(doc.Pages(0).CropBox.X1, 90, 110)
            Assert.InRange(doc.Pages(0).CropBox.Y1, 432, 452)
            ' The blue box is 300 x 300 points; the page is cropped to it.
            Dim crop As PdfSharp.Pdf.PdfRectangle = doc.Pages(1).CropBox
            Assert.InRange(crop.Width, 290, 310)
            Assert.InRange(crop.Height, 290, 310)
            ' The image stamp on page 2 has to appear as an image XObject in that page's
            ' resources.
            Dim xobjects = doc.Pages(1).Resources.Elements.GetDictionary("/XObject")
            Assert.NotNull(xobjects)
        End Using
        ' The text stamp must be readable as text on every page.
        Assert.All(PdfPagesText(sOut), Sub(t) Assert.Contains("STAMPTEXT", t))
    End Sub

    <Fact>
    Public Sub PdfToPdf_EmptyPageInsertedOnceThenTheNextOperations()
        Dim dx = NewConvert(MakePdf("doc.pdf"), ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPDFSaveSettings())
        ' The blank page is 200 x 300 points.
        Dim blank As New ITaskProc.CPageSizeToInsert With {.userDefined = New SizeF(200, 300)}
        ' Key 0 of pagesToInsert puts the blank before the first page. Although the range is
        ' "all", only one page is inserted, so 2 pages become 3.
        dx.EditOperationsList.Add(New ITaskProc.CInsertEmptyPages With {.sPageRange = "all",
            .pagesToInsert = New Dictionary(Of Integer, List(Of ITaskProc.CPageSizeToInsert)) From {{0, New List(Of ITaskProc.CPageSizeToInsert) From {blank}}}})
        ' The rotation that follows the insertion reaches the inserted page too, so all three
        ' pages carry a quarter turn.
        dx.EditOperationsList.Add(New ITaskProc.CPageRotate With {.sPageRange = "all", .angle = 90})
        Dim sOut As String = Convert(dx, 1)(0)
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(3, doc.PageCount)
            Assert.Equal(200, doc.Pages(0).Width.Point, 0)
            Assert.All(doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage)(), Sub(p) Assert.Equal(90, p.Rotate Mod 360))
        End Using
    End Sub

    <Fact>
    Public Sub PdfToTiffJpegPng_GrayscaleMultipageAndOneFilePerPage()
        Dim sPdf As String = MakePdf("doc.pdf")

        ' At 72 dpi a point is a pixel, so the 595-point page is 595 pixels wide. One multipage
        ' TIFF holds both pages.
        Dim tiff As New ITaskProc.CTIFFSaveSettings With {.nResolution = 72}
        tiff.ts.PixelType = Utils.PixelType.GRAY_8
        Dim sTiff As String = Convert(NewConvert(sPdf, ITaskProc.EHelperID.PatagamesPdfium, tiff), 1)(0)
        Using img As Image = Image.FromFile(sTiff)
            Assert.Equal(2, img.GetFrameCount(FrameDimension.Page))
        End Using
        Using bmp As Bitmap = LoadBitmap(sTiff, 0)
            Assert.Equal(595, bmp.Width)
            Dim c As Color = bmp.GetPixel(250, 250)
            ' Pixel 250, 250 lies inside the red box of page 1. In 8-bit grey the red must come
            ' out as a grey darker than 200, not as white.
            Assert.True(IsGray(c) AndAlso c.R < 200, c.ToString())
        End Using

        ' At 36 dpi the page is 595 x 36 / 72 = 297.5, about 298 pixels wide. JPEG writes one file
        ' per page, hence 2 outputs.
        Dim jpegs = Convert(NewConvert(sPdf, ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CJPEGSaveSettings With {.nResolution = 36}), 2)
        Using bmp As Bitmap = LoadBitmap(jpegs(1))
            Assert.Equal(298, bmp.Width, 1)
            ' Pixel 125, 125 is 250 points in, inside page 2's blue box, which spans 50..200
            ' pixels at this resolution.
            Dim c As Color = bmp.GetPixel(125, 125)
            Assert.True(c.B > 180 AndAlso c.R < 80, c.ToString())
        End Using

        Dim pngs = Convert(NewConvert(sPdf, ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPNGSaveSettings With {.nResolution = 72}), 2)
        Using bmp As Bitmap = LoadBitmap(pngs(0))
            Assert.Equal(New Size(595, 842), bmp.Size)
            ' PNG is lossless, so the box comes out pure opaque red and the margin at 50, 50
            ' (outside the box at 100 points) pure white.
            Assert.Equal(Color.FromArgb(255, 255, 0, 0), bmp.GetPixel(250, 250))
            Assert.Equal(Color.FromArgb(255, 255, 255, 255), bmp.GetPixel(50, 50))
        End Using
    End Sub

    <Fact>
    Public Sub PdfToPdf_AppendsToTheExistingFile()
        Dim sPdf As String = MakePdf("doc.pdf")
        Dim sOut As String = Nothing
        For i As Integer = 1 To 2
            Dim dx = NewConvert(sPdf, ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPDFSaveSettings With {.nMultipageMode = ITaskProc.EMultipageMode.Append})
            ' A fixed name without the page number makes both runs target the same out/all.pdf, so
            ' the second run appends its 2 pages to the first run's 2.
            dx.mw.outFileNameTemplate = "all.{*DstFileExt}"
            sOut = Convert(dx, 1)(0)
        Next
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(4, doc.PageCount)
        End Using

        ' An existing file that can't be merged stays as it was.
        Dim sBad As String = Path.Combine(m_sDir, "out", "bad.pdf")
        File.WriteAllText(sBad, "not a pdf")
        Dim dxBad = NewConvert(sPdf, ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPDFSaveSettings With {.nMultipageMode = ITaskProc.EMultipageMode.Append})
        dxBad.mw.outFileNameTemplate = "bad.{*DstFileExt}"
        ' Merging into a file that is not a PDF must fail the job and leave the file's bytes
        ' untouched.
        Assert.NotEqual(Utils.RC.Ok, m_tp.ConvertFile(dxBad))
        Assert.Equal("not a pdf", File.ReadAllText(sBad))
    End Sub

#End Region

#Region "Convert an image"

    <Fact>
    Public Sub ImageToPdf_RotatedPageOfTheImageSize()
        ' The page takes the image's size in points, and the rotation is stored as the page's
        ' Rotate value, leaving width and height as they were.
        Dim dx = NewConvert(MakePng("pic.png"), ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPDFSaveSettings())
        dx.EditOperationsList.Add(New ITaskProc.CPageRotate With {.sPageRange = "all", .angle = 90})
        Dim sOut As String = Convert(dx, 1)(0)
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(1, doc.PageCount)
            ' 200 x 100 pixels at 96 dpi are 150 x 75 points.
            Assert.Equal(150, doc.Pages(0).Width.Point, 0)
            Assert.Equal(75, doc.Pages(0).Height.Point, 0)
            Assert.Equal(90, doc.Pages(0).Rotate Mod 360)
        End Using
    End Sub

    <Fact>
    Public Sub ImageToPdf_ThroughACopyOfTheSource()
        ' A second engine with its own log and m_bUseCopyOfTheSourceFile on. It is released in
        ' Finally so a failed assertion does not leave it open.
        Dim tp As New CTaskProc()
        tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "copy.log").Replace("/"c, "\"c), .m_sTempFolderPath = m_sDir, .m_bUseCopyOfTheSourceFile = True})
        Try
            Dim dx = NewConvert(MakePng("pic.png"), ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPDFSaveSettings())
            Assert.Equal(Utils.RC.Ok, tp.ConvertFile(dx))
            Assert.True(File.Exists(Assert.Single(dx.saOutFilesList).m_sFileName))
        Finally
            tp.Release()
        End Try
    End Sub

    <Fact>
    Public Sub ImageToImages_RotateCropScaleGrayscaleAndWatermarks()
        Dim sPng As String = MakePng("pic.png")

        ' Rotated a quarter turn clockwise: the red half moves to the top.
        Dim dx = NewConvert(sPng, ITaskProc.EHelperID.GPHelper, New ITaskProc.CPNGSaveSettings())
        ' No page range is set on this rotation. The 200 x 100 image becomes 100 x 200, and the
        ' red left half ends up on top.
        dx.EditOperationsList.Add(New ITaskProc.CPageRotate With {.angle = 90})
        Using bmp As Bitmap = LoadBitmap(Convert(dx, 1)(0))
            Assert.Equal(New Size(100, 200), bmp.Size)
            Assert.True(bmp.GetPixel(50, 20).R > 200 AndAlso bmp.GetPixel(50, 180).B > 200)
        End Using

        ' Margins of 10 % each, then half size.
        dx = NewConvert(sPng, ITaskProc.EHelperID.GPHelper, New ITaskProc.CTIFFSaveSettings())
        ' Margins of 10 % each take 20 of the 200 pixels and 10 of the 100 pixels from each side,
        ' leaving 160 x 80. The 50 % scale then gives 80 x 40.
        dx.EditOperationsList.Add(New ITaskProc.CPageCropMargins With {
            .tpobj = New TaskProcessor.Communicator.Tp_CropSizeto With {.left = 10, .top = 10, .right = 10, .bottom = 10, .marginsMode = True}})
        dx.EditOperationsList.Add(New ITaskProc.CPageResize With {
            .tpobj = New TaskProcessor.Communicator.Tp_Scale With {.width = 50, .height = 50, .units = Logging.UnitConverter.LengthUnit.Percent}})
        Using bmp As Bitmap = LoadBitmap(Convert(dx, 1)(0))
            Assert.Equal(New Size(80, 40), bmp.Size)
        End Using

        ' Grayscale JPEG.
        dx = NewConvert(sPng, ITaskProc.EHelperID.GPHelper, New ITaskProc.CJPEGSaveSettings())
        dx.EditOperationsList.Add(New ITaskProc.CPageGrayscale())
        ' After grayscale both the former red and the former blue halves must pass IsGray.
        Using bmp As Bitmap = LoadBitmap(Convert(dx, 1)(0))
            Assert.True(IsGray(bmp.GetPixel(50, 50)) AndAlso IsGray(bmp.GetPixel(150, 50)))
        End Using

        ' A text watermark (black on white) in the middle, a lime image watermark at the top left.
        dx = NewConvert(sPng, ITaskProc.EHelperID.GPHelper, New ITaskProc.CPNGSaveSettings())
        dx.EditOperationsList.Add(TextWatermark("WM", "all"))
        dx.EditOperationsList.Add(ImageWatermark("all"))
        Using bmp As Bitmap = LoadBitmap(Convert(dx, 1)(0))
            ' Watermarks must not change the image size.
            Assert.Equal(New Size(200, 100), bmp.Size)
            Dim c As Color = bmp.GetPixel(3, 3)
            Assert.True(c.G > 200 AndAlso c.R < 80 AndAlso c.B < 80, c.ToString())
            ' The black text and its white back both pass IsGray, while the red and blue image
            ' does not. More than 50 grey pixels in the central 81 x 41 area therefore show the
            ' text stamp is there.
            Dim nInk As Integer = 0
            For x As Integer = 60 To 140
                For y As Integer = 30 To 70
                    Dim p As Color = bmp.GetPixel(x, y)
                    If IsGray(p) Then nInk += 1
                Next
            Next
            Assert.True(nInk > 50, nInk.ToString())
        End Using

        ' A lime square 3 pixels wide drawn 3 pixels from the top left covers pixels 3 to 5.
        dx = NewConvert(sPng, ITaskProc.EHelperID.GPHelper, New ITaskProc.CPNGSaveSettings())
        dx.EditOperationsList.Add(New ITaskProc.CPagePainter With {
            .units = ITaskProc.EUnitMeasure.pixels, .x = 3, .y = 3, .width = 3, .height = 3, .brushColor = &HFF00FF00UI})
        Using bmp As Bitmap = LoadBitmap(Convert(dx, 1)(0))
            Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(3, 3).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), bmp.GetPixel(5, 5).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(6, 6).ToArgb())
        End Using
    End Sub

#End Region

#Region "OCR, collage"

    ''' <summary>A line of black text on white, 900 x 200 pixels at 300 dpi.</summary>
    Private Function MakeTextPng(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        ' At 300 dpi, with a 60-pixel DejaVu Sans font drawn 30, 50 from the top left, the line is
        ' large and clean enough to be read back by OCR.
        Using bmp As New Bitmap(900, 200, PixelFormat.Format24bppRgb)
            bmp.SetResolution(300, 300)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                g.DrawString(sText, New Font("DejaVu Sans", 60, FontStyle.Regular, GraphicsUnit.Pixel), Brushes.Black, 30, 50)
            End Using
            bmp.Save(sFile, ImageFormat.Png)
        End Using
        Return sFile
    End Function

    ''' <summary>OCR of a file (English) into the format of ss, in a folder of its own; the output file.</summary>
    Private Function Ocr(sFile As String, ss As ITaskProc.CSaveSettings) As String
        ' A fresh folder per call keeps the outputs of several OCR runs on a source of the same
        ' name from landing on one file, since the name template uses only the source name.
        ss.sOutFolder = Path.Combine(m_sDir, "ocr-" & Guid.NewGuid().ToString("N"))
        ss.sPageRange = "all"
        ' The language set holds English alone.
        Dim dx As New ITaskProc.OCR_DataExchange With {
            .sFile = sFile, .helperID = ITaskProc.EHelperID.PatagamesOCR,
            .OCRLanguages = New HashSet(Of ITaskProc.OCRLanguage) From {ITaskProc.OCRLanguage.English}, .SaveSettings = ss}
        dx.mw.srcFilepath = sFile
        dx.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Assert.Equal(Utils.RC.Ok, m_tp.OCRFile(dx))
        ' The engine builds Windows paths; native readers need the slashes of this system.
        Return Assert.Single(dx.saOutFilesList).m_sFileName.Replace("\"c, "/"c)
    End Function

    <Fact>
    Public Sub OcrPageImageAndPdfPages_ToTextAndSearchablePdf()
        Dim sFile As String = MakeTextPng("scan.png", "INVOICE 4711")
        ' The same image is read back twice, as plain text and as a PDF with a text layer; both
        ' must hold the line.
        Assert.Contains("INVOICE 4711", File.ReadAllText(Ocr(sFile, New ITaskProc.CTEXTSaveSettings)))
        Assert.Contains("INVOICE 4711", Assert.Single(PdfPagesText(Ocr(sFile, New ITaskProc.CPDFSaveSettings))))
        ' Tesseract writes the text layer to the engine's temporary file.
        Dim pages = PdfPagesText(Ocr(MakePdf("scan.pdf", sFile), New ITaskProc.CPDFSaveSettings))
        Assert.Equal(2, pages.Count)
        Assert.Contains("INVOICE 4711", pages(1))
    End Sub

    <Fact>
    Public Sub Collage_TwoImagesSideBySide()
        Dim files As New List(Of String) From {MakePng("a.png", Color.Red, Color.Red), MakePng("b.png", Color.Blue, Color.Blue)}
        ' The collage job is described by an INI: the image paths as indexed F_ entries under
        ' Collage, then a 2 x 1 grid of 400 x 100 pixels.
        Dim ini As New Logging.IniFile()
        ini.SetIndexedStrings(files, "Collage", "F_")
        ini.SetInt("Collage", "Columns", 2)
        ini.SetInt("Collage", "Rows", 1)
        ini.SetInt("Collage", "CollageWidth", 400)
        ini.SetInt("Collage", "CollageHeight", 100)
        ini.SetString("Collage", "Unit", "Pixel")
        Dim dx As New ITaskProc.Collage_DataExchange With {
            .saFilesList = files.ToArray(), .helperID = ITaskProc.EHelperID.GPHelper, .jobIniFile = ini,
            .SaveSettings = New ITaskProc.CTIFFSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "out")}}
        dx.mw.outFileNameTemplate = "Collaged.{*DstFileExt}"
        Assert.Equal(Utils.RC.Ok, m_tp.CollageFilesList(dx))
        Assert.Single(dx.saOutFilesList)
        Using bmp As Bitmap = LoadBitmap(dx.saOutFilesList(0).m_sFileName.Replace("\"c, "/"c))
            Assert.Equal(400, bmp.Width)
            ' Each cell is 200 pixels wide, so x 100 falls in the red image and x 300 in the blue
            ' one.
            Assert.True(bmp.GetPixel(100, 50).R > 200 AndAlso bmp.GetPixel(300, 50).B > 200)
        End Using
    End Sub

#End Region

#Region "Print"

    Private Shared Function PrintSettings() As ITaskProc.CPrintSettings
        ' A new object on every call keeps one test's changes, such as a zoom level or page range,
        ' out of the others.
        Return New ITaskProc.CPrintSettings With {.sPrinterName = PrinterName, .sPageRange = "all"}
    End Function

    <Fact>
    Public Sub PrintFile_ReachesThePdfPrinter()
        Dim before = PrintedPdfs()
        Dim dx As New ITaskProc.Print_DataExchange With {
            .sFile = MakePdf("print.pdf", MakeTextPng("line.png", "INVOICE 4711")), .helperID = ITaskProc.EHelperID.PatagamesPdfium, .PrintSettings = PrintSettings()}
        dx.mw.srcFilepath = dx.sFile
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFile(dx))
        ' Both pages of the source are counted as printed.
        Assert.Equal(2, dx.nPrintedPages)
        Dim sPrinted As String = WaitForPrintedPdf(before, 2)
        Assert.NotNull(sPrinted)
        ' The printed page holds the whole line, at the size it has on the source page.
        Assert.Contains("INVOICE 4711", PdfPagesText(Ocr(sPrinted, New ITaskProc.CPDFSaveSettings))(0))
    End Sub

    <Fact>
    Public Sub PrintFile_EachJobAtItsOwnZoomLevel()
        ' The same page printed at 50 % and then at 100 %: the box, drawn from the top left, comes
        ' out twice as wide in the second job.
        Dim widths As New List(Of Integer)
        ' The zoom levels run in this order, so widths(0) is the 50 % box and widths(1) the 100 %
        ' box.
        For Each nZoom In {50, 100}
            Dim ps As ITaskProc.CPrintSettings = PrintSettings()
            ps.nScaleMode = ITaskProc.EScaleMode.ZoomLevel
            ps.nZoomPercent = nZoom
            ps.nHorAlign = ITaskProc.EHAlign.Left
            ps.nVerAlign = ITaskProc.EVAlign.Top
            widths.Add(PrintedBox(ps).Width)
        Next
        ' A tolerance of 4 pixels each way allows for rounding in the rendering at 36 dpi.
        Assert.InRange(widths(1), widths(0) * 2 - 4, widths(0) * 2 + 4)
    End Sub

    ''' <summary>
    ''' Where the box of page 1 printed with these settings lies on the sheet, in pixels at 36 dpi
    ''' (red or grey, as the printer's colour mode is left).
    ''' </summary>
    Private Function PrintedBox(ps As ITaskProc.CPrintSettings) As Rectangle
        Dim sPdf As String = MakePdf("box.pdf")
        Dim before = PrintedPdfs()
        ' Only page 1, the red box, is printed. This overwrites the caller's page range on the
        ' settings object it passed.
        ps.sPageRange = "1"
        Dim dx As New ITaskProc.Print_DataExchange With {.sFile = sPdf, .helperID = ITaskProc.EHelperID.PatagamesPdfium, .PrintSettings = ps}
        dx.mw.srcFilepath = sPdf
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFile(dx))
        Dim sPrinted As String = WaitForPrintedPdf(before, 1)
        Assert.NotNull(sPrinted)
        ' The printout is rendered back through PDFium at 36 dpi, where one pixel is two points.
        Dim sPng As String = Convert(NewConvert(sPrinted, ITaskProc.EHelperID.PatagamesPdfium, New ITaskProc.CPNGSaveSettings With {.nResolution = 36}), 1)(0)
        Using bmp As Bitmap = LoadBitmap(sPng)
            ' Every pixel with brightness below 0.9 counts as ink, whether it is red or grey.
            Dim ink = (From x In Enumerable.Range(0, bmp.Width) From y In Enumerable.Range(0, bmp.Height)
                       Where bmp.GetPixel(x, y).GetBrightness() < 0.9 Select New Point(x, y)).ToList()
            ' FromLTRB takes exclusive right and bottom edges, hence the + 1: ink in columns 50 to
            ' 199 gives a width of 150. A printout with no ink would make Min throw.
            Return Rectangle.FromLTRB(ink.Min(Function(p) p.X), ink.Min(Function(p) p.Y), ink.Max(Function(p) p.X) + 1, ink.Max(Function(p) p.Y) + 1)
        End Using
    End Function

    <Fact>
    Public Sub PrintFile_PageRunningPastTheSheetIsShrunkOntoIt()
        ' At 200 % and centred the A4 page runs past the sheet on every side: it is shrunk onto the
        ' sheet, so the 300-point box comes out as at 100 %, 150 pixels wide and 50 from the left.
        Dim ps As ITaskProc.CPrintSettings = PrintSettings()
        ps.nScaleMode = ITaskProc.EScaleMode.ZoomLevel
        ps.nZoomPercent = 200
        Dim box As Rectangle = PrintedBox(ps)
        Assert.InRange(box.Width, 140, 160)
        Assert.InRange(box.Left, 40, 60)
        ' As it is, one inch from the left edge, it runs past the right edge: it is shrunk into the
        ' space right of the offset, so the box comes out narrower than its 150 pixels.
        ps = PrintSettings()
        ps.nScaleMode = ITaskProc.EScaleMode.AsIs
        ' The offset of 100 is what the expectation below reads as one inch from the left edge.
        ps.nHorOffset = 100
        ps.nHorAlign = ITaskProc.EHAlign.Left
        ps.nVerAlign = ITaskProc.EVAlign.Top
        ' The expected range of 120..142 pixels sits below the 150 that the same box has at 100 %.
        Assert.InRange(PrintedBox(ps).Width, 120, 142)
    End Sub

    ''' <summary>
    ''' The callback returns False during the InProcess stage and True otherwise, and the job is
    ''' stopped when False is returned.
    ''' </summary>
    Private Shared Function DeclinePages(ByRef cb As ITaskProc.CDataCallback) As Boolean
        Return cb.ps <> ITaskProc.CDataCallback.EProcStage.InProcess
    End Function

    <Fact>
    Public Sub PrintFile_AsCollage_StoppedByTheCallback()
        ' Two pages side by side on one sheet; the callback stops the job at the first page, through
        ' ABCpdf and PDFium alike.
        Dim tp As New CTaskProc()
        ' The engine has the ABC option switched on because the loop below also runs the ABCPDF
        ' helper.
        tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "declined.log").Replace("/"c, "\"c),
            .m_sTempFolderPath = m_sDir, .m_bUseABC = True, .Callback = AddressOf DeclinePages})
        Try
            Dim ps As ITaskProc.CPrintSettings = PrintSettings()
            ' Two pages side by side on a sheet means the two-page PDF would go on one sheet.
            ps.PagesCollage.nHorPagesOnTheSheet = 2
            For Each helper In {ITaskProc.EHelperID.ABCPDF, ITaskProc.EHelperID.PatagamesPdfium}
                Dim dx As New ITaskProc.Print_DataExchange With {.sFile = MakePdf("collage.pdf"), .helperID = helper, .PrintSettings = ps}
                dx.mw.srcFilepath = dx.sFile
                ' Both helpers must report Cancel and count no printed page once the callback
                ' refuses the first page.
                Assert.Equal(Utils.RC.Cancel, tp.PrintFile(dx))
                Assert.Equal(0, dx.nPrintedPages)
            Next
        Finally
            tp.Release()
        End Try
    End Sub

    <Fact>
    Public Sub PrintFileList_OneJobWithThePagesOfEveryFile()
        Dim before = PrintedPdfs()
        ' The list job takes common settings and settings per item, in one PrintFiles call.
        Dim dx As New ITaskProc.PrintList_DataExchange With {
            .helperID = ITaskProc.EHelperID.PatagamesPdfiumList, .CommonPrintSettings = PrintSettings(),
            .itemsList = New List(Of ITaskProc.CListItemData) From {
                New ITaskProc.CListItemData With {.sFilePath = MakePdf("one.pdf"), .PrintSettings = PrintSettings()},
                New ITaskProc.CListItemData With {.sFilePath = MakePng("two.png"), .PrintSettings = PrintSettings()}}}
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFiles(dx))
        ' The two-page PDF and the one-page PNG add up to 3 printed pages, and WaitForPrintedPdf
        ' requires them in one three-page printout.
        Assert.Equal(3, dx.nPrintedPages)
        Assert.NotNull(WaitForPrintedPdf(before, 3))
    End Sub

#End Region

End Class
