' Stand-in for Patagames Ocr (namespaces Patagames.Ocr and Patagames.Ocr.Enums), holding the members
' that 006_CaldaZa's CPatagamesOCRHelper calls. Recognition is real: it hands on to Tesseract's C
' API in Debian's libtesseract.so.5 (package tesseract-ocr; each language needs its
' tesseract-ocr-<code> package, English and OSD come with tesseract-ocr). Languages are numbered as
' CaldaZa's ITaskProc.OCRLanguage numbers them, which follows Tesseract's language codes in
' alphabetical order (0 = afr ... 24 = eng ... 73 = osd ... 106 = yid).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports Patagames.Ocr.Enums

Namespace Patagames.Ocr.Enums

    Public Enum Languages
        Osd = 73
    End Enum

    ''' <summary>Tesseract's page segmentation modes.</summary>
    Public Enum PageSegMode
        AutoOsd = 1
        SingleBlock = 6
    End Enum

    ''' <summary>Tesseract's page orientations.</summary>
    Public Enum Orientation
        PageUp = 0
    End Enum

End Namespace

Namespace Patagames.Ocr

    Friend NotInheritable Class Tess
        Private Const Dll As String = "libtesseract.so.5"
        Private Const CC As CallingConvention = CallingConvention.Cdecl
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPICreate() As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessBaseAPIDelete(api As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPIInit3(api As IntPtr, datapath As String, language As String) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessBaseAPIEnd(api As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPIGetInitLanguagesAsString(api As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessBaseAPISetPageSegMode(api As IntPtr, mode As Integer)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPIGetPageSegMode(api As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessBaseAPISetImage(api As IntPtr, data As Byte(), width As Integer, height As Integer, bytesPerPixel As Integer, bytesPerLine As Integer)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessBaseAPISetSourceResolution(api As IntPtr, ppi As Integer)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessBaseAPISetInputName(api As IntPtr, name As String)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPIRecognize(api As IntPtr, monitor As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessMonitorCreate() As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessMonitorSetDeadlineMSecs(monitor As IntPtr, deadline As Integer)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessMonitorDelete(monitor As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPIGetUTF8Text(api As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessDeleteText(text As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessBaseAPIAnalyseLayout(api As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessPageIteratorOrientation(it As IntPtr, ByRef orientation As Integer, ByRef writingDirection As Integer, ByRef textlineOrder As Integer, ByRef deskewAngle As Single)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessPageIteratorDelete(it As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessPDFRendererCreate(outputbase As String, datadir As String, textonly As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessResultRendererBeginDocument(renderer As IntPtr, title As String) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessResultRendererAddImage(renderer As IntPtr, api As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function TessResultRendererEndDocument(renderer As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub TessDeleteResultRenderer(renderer As IntPtr)
        End Sub

        ''' <summary>Reads a zero-terminated UTF-8 string.</summary>
        Friend Shared Function Utf8(p As IntPtr) As String
            If p = IntPtr.Zero Then Return Nothing
            Dim n As Integer = 0
            While Marshal.ReadByte(p, n) <> 0
                n += 1
            End While
            Dim buf(n - 1) As Byte
            Marshal.Copy(p, buf, 0, n)
            Return System.Text.Encoding.UTF8.GetString(buf)
        End Function

        ''' <summary>The folder holding Tesseract's data (traineddata files and pdf.ttf): the given one if it has pdf.ttf, else TESSDATA_PREFIX or Debian's.</summary>
        Friend Shared Function DataFolder(preferred As String) As String
            If Not String.IsNullOrEmpty(preferred) AndAlso File.Exists(Path.Combine(preferred, "pdf.ttf")) Then Return preferred
            Dim env As String = Environment.GetEnvironmentVariable("TESSDATA_PREFIX")
            If Not String.IsNullOrEmpty(env) AndAlso File.Exists(Path.Combine(env, "pdf.ttf")) Then Return env
            If Directory.Exists("/usr/share/tesseract-ocr") Then
                For Each d As String In Directory.GetDirectories("/usr/share/tesseract-ocr").OrderByDescending(Function(x) x)
                    If File.Exists(Path.Combine(d, "tessdata", "pdf.ttf")) Then Return Path.Combine(d, "tessdata")
                Next
            End If
            Return preferred
        End Function
    End Class

    ''' <summary>An image prepared for Tesseract: 24-bit RGB rows and the resolution.</summary>
    Public Class OcrPix
        Implements IDisposable

        Friend ReadOnly Data As Byte()
        Friend ReadOnly Width As Integer
        Friend ReadOnly Height As Integer
        Friend ReadOnly Stride As Integer
        Friend ReadOnly Ppi As Integer

        Private Sub New(data As Byte(), width As Integer, height As Integer, stride As Integer, ppi As Integer)
            Me.Data = data
            Me.Width = width
            Me.Height = height
            Me.Stride = stride
            Me.Ppi = ppi
        End Sub

        Public Shared Function FromBitmap(bitmap As Bitmap) As OcrPix
            Return FromImage(bitmap)
        End Function

        Friend Shared Function FromImage(image As Image) As OcrPix
            Dim w As Integer = image.Width, h As Integer = image.Height
            Using rgb As New Bitmap(w, h, PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(rgb)
                    g.Clear(Color.White)
                    g.DrawImage(image, New Rectangle(0, 0, w, h))
                End Using
                Dim bd As BitmapData = rgb.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
                Dim data(bd.Stride * h - 1) As Byte
                Marshal.Copy(bd.Scan0, data, 0, data.Length)
                Dim stride As Integer = bd.Stride
                rgb.UnlockBits(bd)
                ' GDI+ keeps blue first; Tesseract reads red first.
                For y As Integer = 0 To h - 1
                    For x As Integer = y * stride To y * stride + w * 3 - 1 Step 3
                        Dim t As Byte = data(x)
                        data(x) = data(x + 2)
                        data(x + 2) = t
                    Next
                Next
                Dim ppi As Integer = CInt(Math.Round(image.HorizontalResolution))
                Return New OcrPix(data, w, h, stride, If(ppi >= 30, ppi, 300))
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class OcrRenderer
        Implements IDisposable

        Friend Handle As IntPtr

        Public Sub BeginDocument(title As String)
            If Tess.TessResultRendererBeginDocument(Handle, title) = 0 Then Throw New OcrException("Tesseract could not begin the document.")
        End Sub

        Public Sub EndDocument()
            If Tess.TessResultRendererEndDocument(Handle) = 0 Then Throw New OcrException("Tesseract could not end the document.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Handle <> IntPtr.Zero Then Tess.TessDeleteResultRenderer(Handle)
            Handle = IntPtr.Zero
        End Sub
    End Class

    ''' <summary>Writes recognised pages as a PDF: the page image with the text invisible over it.</summary>
    Public Class OcrPdfRenderer
        Inherits OcrRenderer

        ''' <summary>outputBase is the file path without ".pdf", which Tesseract adds; dataPath holds pdf.ttf.</summary>
        Public Shared Function Create(outputBase As String, dataPath As String) As OcrPdfRenderer
            Dim r As New OcrPdfRenderer()
            ' Native code sees no MONO_IOMAP: it gets the separators of this system, as managed calls would.
            r.Handle = Tess.TessPDFRendererCreate(outputBase.Replace("\"c, Path.DirectorySeparatorChar), Tess.DataFolder(dataPath), 0)
            If r.Handle = IntPtr.Zero Then Throw New OcrException("Tesseract could not create the PDF renderer.")
            Return r
        End Function
    End Class

    ''' <summary>The result of a layout analysis.</summary>
    Public Class OcrLayout
        Private ReadOnly _orientation As Orientation

        Friend Sub New(orientation As Orientation)
            _orientation = orientation
        End Sub

        Public ReadOnly Property Orientations As Orientation
            Get
                Return _orientation
            End Get
        End Property
    End Class

    Public Class OcrException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>One Tesseract engine.</summary>
    Public Class OcrApi
        Implements IDisposable

        Private Shared ReadOnly s_codes As String() = ("afr amh ara asm aze aze_cyrl bel ben bod bos bul cat ceb ces chi_sim chi_tra chr cym dan dan_frak " &
            "deu deu_frak dzo ell eng enm epo equ est eus fas fin fra frk frm gle glg grc guj hat heb hin hrv hun iku ind isl ita ita_old " &
            "jav jpn kan kat kat_old kaz khm kir kor kur lao lat lav lit mal mar mkd mlt msa mya nep nld nor ori osd pan pol por pus ron " &
            "rus san sin slk slk_frak slv spa spa_old sqi srp srp_latn swa swe syr tam tel tgk tgl tha tir tur uig ukr urd uzb uzb_cyrl vie yid").Split(" "c)

        Private _api As IntPtr
        Private _mode As PageSegMode = PageSegMode.SingleBlock

        ''' <summary>Accepted and not checked.</summary>
        Public Shared Property LicenseKey As String

        Private Sub New()
            _api = Tess.TessBaseAPICreate()
        End Sub

        Public Shared Function Create() As OcrApi
            Return New OcrApi()
        End Function

        ''' <summary>Loads the languages: values of Languages or of CaldaZa's OCRLanguage, single or in arrays.</summary>
        Public Sub Init(ParamArray languages As Object())
            Dim codes As New List(Of String)
            For Each l As Object In languages
                Dim items As IEnumerable = If(TryCast(l, Array), New Object() {l})
                For Each v As Object In items
                    Dim i As Integer = Convert.ToInt32(v)
                    If i < 0 OrElse i >= s_codes.Length Then Throw New ArgumentOutOfRangeException(NameOf(languages), "Unknown language " & i.ToString())
                    If Not codes.Contains(s_codes(i)) Then codes.Add(s_codes(i))
                Next
            Next
            If codes.Count = 0 Then codes.Add("eng")
            Dim lang As String = String.Join("+", codes)
            If Tess.TessBaseAPIInit3(_api, Nothing, lang) <> 0 Then
                Throw New OcrException("Tesseract could not load '" & lang & "'; install the Debian packages tesseract-ocr-" & String.Join(" tesseract-ocr-", codes.Select(Function(c) c.Replace("_", "-"))) & ".")
            End If
            Tess.TessBaseAPISetPageSegMode(_api, CInt(_mode))
        End Sub

        Public ReadOnly Property InitLanguages As String
            Get
                Return Tess.Utf8(Tess.TessBaseAPIGetInitLanguagesAsString(_api))
            End Get
        End Property

        Public Property PageSegmentationMode As PageSegMode
            Get
                Return _mode
            End Get
            Set(value As PageSegMode)
                _mode = value
                Tess.TessBaseAPISetPageSegMode(_api, CInt(value))
            End Set
        End Property

        ''' <summary>Unloads the languages; Init may be called again.</summary>
        Public Sub Release()
            Tess.TessBaseAPIEnd(_api)
        End Sub

        Public Sub SetImage(image As Image)
            Using pix As OcrPix = OcrPix.FromImage(image)
                SetPix(pix)
            End Using
        End Sub

        Private Sub SetPix(pix As OcrPix)
            Tess.TessBaseAPISetImage(_api, pix.Data, pix.Width, pix.Height, 3, pix.Stride)
            Tess.TessBaseAPISetSourceResolution(_api, pix.Ppi)
        End Sub

        Public Function Recognize() As Boolean
            Return Tess.TessBaseAPIRecognize(_api, IntPtr.Zero) = 0
        End Function

        ''' <summary>Finds the page layout of the image set last, with its orientation.</summary>
        Public Function AnalyseLayout() As OcrLayout
            Dim it As IntPtr = Tess.TessBaseAPIAnalyseLayout(_api)
            If it = IntPtr.Zero Then Throw New OcrException("Tesseract found no layout.")
            Try
                Dim orientation, direction, order As Integer
                Dim deskew As Single
                Tess.TessPageIteratorOrientation(it, orientation, direction, order, deskew)
                Return New OcrLayout(CType(orientation, Orientation))
            Finally
                Tess.TessPageIteratorDelete(it)
            End Try
        End Function

        Public Function GetTextFromImage(image As Image) As String
            SetImage(image)
            Dim p As IntPtr = Tess.TessBaseAPIGetUTF8Text(_api)
            Try
                Return Tess.Utf8(p)
            Finally
                If p <> IntPtr.Zero Then Tess.TessDeleteText(p)
            End Try
        End Function

        ''' <summary>Recognises pix and adds it as a page to renderer; filename (may be Nothing) names the image's file; timeoutMillisec above 0 limits the recognition time.</summary>
        Public Sub ProcessPage(pix As OcrPix, filename As String, timeoutMillisec As Integer, renderer As OcrRenderer)
            Tess.TessBaseAPISetInputName(_api, filename)
            SetPix(pix)
            Dim monitor As IntPtr = IntPtr.Zero
            If timeoutMillisec > 0 Then
                monitor = Tess.TessMonitorCreate()
                Tess.TessMonitorSetDeadlineMSecs(monitor, timeoutMillisec)
            End If
            Try
                If Tess.TessBaseAPIRecognize(_api, monitor) <> 0 Then Throw New OcrException("Tesseract could not recognise the page (or ran out of time).")
            Finally
                If monitor <> IntPtr.Zero Then Tess.TessMonitorDelete(monitor)
            End Try
            If Tess.TessResultRendererAddImage(renderer.Handle, _api) = 0 Then Throw New OcrException("Tesseract could not add the page to the output.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _api <> IntPtr.Zero Then Tess.TessBaseAPIDelete(_api)
            _api = IntPtr.Zero
        End Sub
    End Class

End Namespace
