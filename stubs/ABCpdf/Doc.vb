' Stand-in for ABCpdf 10 (namespace WebSupergoo.ABCpdf10 with .Objects and .Operations), holding
' only the members that 006_CaldaZa's CABCHelper and CABCImageHelper call. A Doc is a PDFsharp
' document: PDF files are read (passwords too), pages are added, deleted, reordered, drawn into
' other pages (AddImageDoc: scaled, cropped, turned by the transform), given images, text and
' frames, and saved with or without encryption, as PDF/A or signed. Pages are rendered by PDFium
' (Docnet.Core) for GetData/Save of images and for their text. PDF is read, and PostScript and EPS
' through Debian's Ghostscript (gs): other formats (XPS, SWF, Office) are refused. HTML is not
' rendered: AddImageUrl lays out the page's text. XPS output holds each page as an image. Text is
' not turned into outlines (VectorizeText throws). XSettings.InstallLicense installs nothing and
' needs no key.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced
Imports PdfSharp.Pdf.IO

Namespace WebSupergoo.ABCpdf10

    Public NotInheritable Class XSettings
        ''' <summary>Returns False: the stand-in has no licensing, so no licence is installed.</summary>
        Public Shared Function InstallLicense(ByVal license As String) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>A rectangle in PDF points (origin bottom-left); String is "left bottom right top".</summary>
    Public Class XRect
        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal s As String)
            [String] = s
        End Sub

        Friend Sub New(ByVal l As Double, ByVal b As Double, ByVal r As Double, ByVal t As Double)
            Left = l : Bottom = b : Right = r : Top = t
        End Sub

        Public Property Width As Double
            Get
                Return Right - Left
            End Get
            Set(value As Double)
                Right = Left + value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return Top - Bottom
            End Get
            Set(value As Double)
                Top = Bottom + value
            End Set
        End Property

        Public Property [String] As String
            Get
                Return String.Join(" ", New Double() {Left, Bottom, Right, Top}.Select(Function(d) d.ToString("0.####", Globalization.CultureInfo.InvariantCulture)))
            End Get
            Set(value As String)
                Dim n() As Double = value.Split(New Char() {","c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).
                    Select(Function(x) Double.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray()
                If n.Length <> 4 Then Throw New FormatException("A rectangle needs four numbers: '" & value & "'.")
                Left = n(0) : Bottom = n(1) : Right = n(2) : Top = n(3)
            End Set
        End Property

        Public Sub SetRect(ByVal r As XRect)
            Left = r.Left : Bottom = r.Bottom : Right = r.Right : Top = r.Top
        End Sub

        Public Sub SetRect(ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double)
            Left = x : Bottom = y : Right = x + w : Top = y + h
        End Sub

        ''' <summary>Moves the rectangle's bottom-left corner, keeping its size.</summary>
        Public Sub Position(ByVal x As Double, ByVal y As Double)
            Dim w As Double = Width, h As Double = Height
            Left = x : Bottom = y : Right = x + w : Top = y + h
        End Sub

        Public Sub Resize(ByVal w As Double, ByVal h As Double)
            Width = w : Height = h
        End Sub

        Public Sub Magnify(ByVal sx As Double, ByVal sy As Double)
            Width = Width * sx : Height = Height * sy
        End Sub

        Public Sub Inset(ByVal dx As Double, ByVal dy As Double)
            Left += dx : Right -= dx : Bottom += dy : Top -= dy
        End Sub

        Public Overrides Function ToString() As String
            Return [String]
        End Function
    End Class

    Public Class XPoint
        Public Property X As Double
        Public Property Y As Double
    End Class

    ''' <summary>Drawing colour; String is "r g b" (0-255, commas or spaces).</summary>
    Public Class XColor
        Public Property Red As Integer
        Public Property Green As Integer
        Public Property Blue As Integer
        Public Property [String] As String
            Get
                Return Red & " " & Green & " " & Blue
            End Get
            Set(value As String)
                Dim n() As Integer = value.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) CInt(Double.Parse(x, Globalization.CultureInfo.InvariantCulture))).ToArray()
                Red = n(0) : Green = If(n.Length > 1, n(1), n(0)) : Blue = If(n.Length > 2, n(2), n(0))
            End Set
        End Property
        Friend Function ToXColor() As PdfSharp.Drawing.XColor
            Return PdfSharp.Drawing.XColor.FromArgb(Red, Green, Blue)
        End Function
    End Class

    ''' <summary>An affine map in PDF space: x' = A x + C y + E, y' = B x + D y + F.</summary>
    Public Class XTransform
        Friend A As Double = 1, B As Double = 0, C As Double = 0, D As Double = 1, E As Double = 0, F As Double = 0

        ''' <summary>Turns later drawing clockwise by angle degrees about (x, y).</summary>
        Public Sub Rotate(ByVal angle As Double, ByVal x As Double, ByVal y As Double)
            Dim r As Double = angle * Math.PI / 180, cs As Double = Math.Cos(r), sn As Double = Math.Sin(r)
            Append(cs, -sn, sn, cs, x - cs * x - sn * y, y + sn * x - cs * y)
        End Sub

        Public Sub Translate(ByVal x As Double, ByVal y As Double)
            Append(1, 0, 0, 1, x, y)
        End Sub

        Public Sub Reset()
            A = 1 : B = 0 : C = 0 : D = 1 : E = 0 : F = 0
        End Sub

        ' This map followed by (a, b, c, d, e, f).
        Friend Sub Append(ByVal a2 As Double, ByVal b2 As Double, ByVal c2 As Double, ByVal d2 As Double, ByVal e2 As Double, ByVal f2 As Double)
            Dim na As Double = a2 * A + c2 * B, nb As Double = b2 * A + d2 * B
            Dim nc As Double = a2 * C + c2 * D, nd As Double = b2 * C + d2 * D
            Dim ne As Double = a2 * E + c2 * F + e2, nf As Double = b2 * E + d2 * F + f2
            A = na : B = nb : C = nc : D = nd : E = ne : F = nf
        End Sub

        Friend Function Clone() As XTransform
            Return DirectCast(MemberwiseClone(), XTransform)
        End Function
    End Class

    Public Class XReadOptions
        Public Property Password As String = ""
        Public Property Timeout As Integer
        Public Property ExtraChecks As Boolean
        Public Property OpenPortfolios As Boolean = True
    End Class

    Public Class XHtmlOptions
        Public Property Engine As Integer
        Public Property Timeout As Integer
    End Class

    Public Enum CryptMethodType
        Identity = 1
        V2 = 2
        AesV2 = 3
    End Enum

    ''' <summary>Type 0 saves without encryption; any other type with a password encrypts
    ''' (with AES where the crypt method says so).</summary>
    Public Class XEncryption
        Public Property Type As Integer
        Public Property Password As String = ""
        Public Property OwnerPassword As String = ""
        Friend CryptMethod As CryptMethodType = CryptMethodType.Identity
        Public Sub SetCryptMethods(ByVal method As CryptMethodType)
            CryptMethod = method
        End Sub
    End Class

    Public Class XSaveOptions
        Public Enum EmbeddedGraphicsType
            Embedded = 0
            Linked = 1
        End Enum
        Public Enum FontSubstitutionType
            None = 0
            Substitute = 1
        End Enum
        ''' <summary>
        ''' Save in this stub reads none of these options, so a file asked to be linearized is
        ''' written plain; ABCpdf applies them, writing a linearized file when Linearize is set.
        ''' </summary>
        Public Property SaveQuality As Integer = 75
        Public Property EmbeddedGraphics As EmbeddedGraphicsType
        Public Property FontSubstitution As FontSubstitutionType
        Public Property Linearize As Boolean
        Public Property Remap As Boolean
    End Class

    ''' <summary>A raster image file, one frame at a time (frames are numbered from 1).</summary>
    Public Class XImage
        Implements IDisposable
        Private m_image As Image
        Private m_frame As Integer = 1

        Public Sub SetFile(ByVal sFile As String)
            Dispose()
            m_image = Image.FromStream(New MemoryStream(File.ReadAllBytes(sFile)))
            m_frame = 1
        End Sub

        Private Function Dimension() As FrameDimension
            If m_image.FrameDimensionsList.Length = 0 Then Return FrameDimension.Page
            Return New FrameDimension(m_image.FrameDimensionsList(0))
        End Function

        Public ReadOnly Property FrameCount As Integer
            Get
                Try
                    Return Math.Max(1, m_image.GetFrameCount(Dimension()))
                Catch
                    Return 1
                End Try
            End Get
        End Property

        Public Property Frame As Integer
            Get
                Return m_frame
            End Get
            Set(value As Integer)
                m_frame = value
                If FrameCount > 1 Then m_image.SelectActiveFrame(Dimension(), value - 1)
            End Set
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return m_image.Width
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return m_image.Height
            End Get
        End Property
        Public ReadOnly Property HRes As Double
            Get
                Return If(m_image.HorizontalResolution > 0, m_image.HorizontalResolution, 72)
            End Get
        End Property
        Public ReadOnly Property VRes As Double
            Get
                Return If(m_image.VerticalResolution > 0, m_image.VerticalResolution, 72)
            End Get
        End Property

        ''' <summary>The current frame as PNG bytes.</summary>
        Friend Function FramePng() As Byte()
            Using bmp As New Bitmap(m_image), ms As New MemoryStream()
                bmp.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_image?.Dispose()
            m_image = Nothing
        End Sub
    End Class

    ''' <summary>Renders the current page of a Doc with PDFium (Docnet.Core).</summary>
    Public Class XRendering
        Public Enum ColorSpaceType
            Gray = 1
            Rgb = 2
            Cmyk = 3
        End Enum
        Public Enum Compression
            None = 0
            Lzw = 5
            Deflate = 32946
        End Enum

        Private Shared ReadOnly s_lock As New Object
        Private ReadOnly m_doc As Doc

        Friend Sub New(ByVal doc As Doc)
            m_doc = doc
        End Sub

        Public Property DotsPerInchX As Double = 72
        Public Property DotsPerInchY As Double = 72
        Public Property DotsPerInch As Double
            Get
                Return DotsPerInchX
            End Get
            Set(value As Double)
                DotsPerInchX = value : DotsPerInchY = value
            End Set
        End Property
        ''' <summary>
        ''' Render in this stub only ever gives 8-bit RGB or gray, so Cmyk gives RGB and
        ''' BitsPerChannel is never read, where ABCpdf renders in the colour space and depth that
        ''' are set.
        ''' </summary>
        Public Property ColorSpace As ColorSpaceType = ColorSpaceType.Rgb
        Public Property BitsPerChannel As Integer = 8
        Public Property DrawAnnotations As Boolean = True
        Public Property SaveAppend As Boolean
        ''' <summary>
        ''' SaveAlpha and SaveCompression are stored but never read here: pages come out opaque on
        ''' white, and TIFF frames are written as StandInTiff writes them, where ABCpdf keeps the
        ''' alpha channel and uses the chosen compression.
        ''' </summary>
        Public Property SaveAlpha As Boolean
        Public Property SaveCompression As Compression
        Public Property AutoRotate As Boolean = True

        ''' <summary>The current page on white at the set resolution (and in gray where asked).</summary>
        Friend Function Render() As Bitmap
            If m_doc.PageNumber < 1 Then Throw New InvalidOperationException("There is no current page.")
            Dim bytes As Byte() = m_doc.GetBytes()
            Dim raw As Byte(), w As Integer, h As Integer
            SyncLock s_lock
                Using reader = Docnet.Core.DocLib.Instance.GetDocReader(bytes, New Docnet.Core.Models.PageDimensions(Math.Max(1.0, DotsPerInchX) / 72.0))
                    Using pr = reader.GetPageReader(m_doc.PageNumber - 1)
                        raw = If(DrawAnnotations, pr.GetImage(Docnet.Core.Models.RenderFlags.RenderAnnotations), pr.GetImage())
                        w = pr.GetPageWidth() : h = pr.GetPageHeight()
                    End Using
                End Using
            End SyncLock
            Dim bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
            Using src As New Bitmap(w, h, PixelFormat.Format32bppArgb)
                Dim bd As BitmapData = src.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
                For y As Integer = 0 To h - 1
                    Runtime.InteropServices.Marshal.Copy(raw, y * w * 4, bd.Scan0 + y * bd.Stride, w * 4)
                Next
                src.UnlockBits(bd)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.DrawImage(src, 0, 0, w, h)
                End Using
            End Using
            If ColorSpace = ColorSpaceType.Gray Then
                For y As Integer = 0 To h - 1
                    For x As Integer = 0 To w - 1
                        Dim c As Color = bmp.GetPixel(x, y)
                        Dim l As Integer = CInt(c.R * 0.299 + c.G * 0.587 + c.B * 0.114)
                        bmp.SetPixel(x, y, Color.FromArgb(l, l, l))
                    Next
                Next
            End If
            If Math.Abs(DotsPerInchY - DotsPerInchX) > 0.5 Then
                Dim scaled As New Bitmap(bmp, w, Math.Max(1, CInt(h * DotsPerInchY / DotsPerInchX)))
                bmp.Dispose()
                bmp = scaled
            End If
            bmp.SetResolution(CSng(DotsPerInchX), CSng(DotsPerInchY))
            Return bmp
        End Function

        Private Shared Function FormatOf(ByVal ext As String) As ImageFormat
            Select Case ext.TrimStart("."c).ToLowerInvariant()
                Case "bmp" : Return ImageFormat.Bmp
                Case "png" : Return ImageFormat.Png
                Case "jpg", "jpeg", "jpe" : Return ImageFormat.Jpeg
                Case "gif" : Return ImageFormat.Gif
                Case "tif", "tiff" : Return ImageFormat.Tiff
            End Select
            Return Nothing
        End Function

        ''' <summary>The rendered page in the format that ext names (bmp, png, jpg, gif, tif, emf);
        ''' Nothing for a format that cannot be written here.</summary>
        Public Function GetData(ByVal ext As String) As Byte()
            If ext.TrimStart("."c).Equals("emf", StringComparison.OrdinalIgnoreCase) Then Return Emf()
            Dim fmt As ImageFormat = FormatOf(ext)
            If fmt Is Nothing Then Return Nothing
            Using bmp As Bitmap = Render(), ms As New MemoryStream()
                bmp.Save(ms, fmt)
                Return ms.ToArray()
            End Using
        End Function

        ' An EMF holding the rendered page, where System.Drawing can record one (not under
        ' libgdiplus, which gives Nothing here).
        Private Function Emf() As Byte()
            Try
                Using bmp As Bitmap = Render(), ms As New MemoryStream()
                    Using refBmp As New Bitmap(1, 1), refG As Graphics = Graphics.FromImage(refBmp)
                        Dim hdc As IntPtr = refG.GetHdc()
                        Try
                            Using mf As New Metafile(ms, hdc, New RectangleF(0, 0, bmp.Width, bmp.Height), MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
                                Using g As Graphics = Graphics.FromImage(mf)
                                    g.DrawImage(bmp, 0, 0, bmp.Width, bmp.Height)
                                End Using
                            End Using
                        Finally
                            refG.ReleaseHdc(hdc)
                        End Try
                    End Using
                    Return If(ms.Length = 0, Nothing, ms.ToArray())
                End Using
            Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is OutOfMemoryException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is Runtime.InteropServices.ExternalException
                Return Nothing
            End Try
        End Function

        ''' <summary>Saves the rendered page; a TIFF with SaveAppend gets the page as a further frame.</summary>
        Public Sub Save(ByVal sFile As String)
            Dim fmt As ImageFormat = FormatOf(Path.GetExtension(sFile))
            If fmt Is Nothing Then Throw New NotSupportedException("Cannot render to '" & Path.GetExtension(sFile) & "'.")
            Using bmp As Bitmap = Render()
                If fmt.Equals(ImageFormat.Tiff) Then
                    SaveTiff(sFile, bmp)
                Else
                    bmp.Save(sFile, fmt)
                End If
            End Using
        End Sub

        Private Sub SaveTiff(ByVal sFile As String, ByVal page As Bitmap)
            Dim frames As New List(Of Bitmap)
            Try
                If SaveAppend AndAlso File.Exists(sFile) Then frames.AddRange(StandInTiff.ReadFrames(sFile))
                frames.Add(New Bitmap(page))
                StandInTiff.Save(frames, sFile)
            Finally
                For Each f As Bitmap In frames
                    f.Dispose()
                Next
            End Try
        End Sub
    End Class

    ''' <summary>Access to the document's objects by ID.</summary>
    Public Class ObjectSoup
        Private ReadOnly m_doc As Doc
        Friend Sub New(ByVal doc As Doc)
            m_doc = doc
        End Sub

        ''' <summary>The page with this ID as an Objects.Page; Nothing for any other ID.</summary>
        Default Public ReadOnly Property Item(ByVal id As Integer) As Objects.IndirectObject
            Get
                ' Only pages are found here, because other objects get no ID; ABCpdf's ObjectSoup
                ' returns the object of any valid ID.
                Dim p As PdfPage = m_doc.PageOf(id)
                Return If(p Is Nothing, Nothing, New Objects.Page(m_doc, p))
            End Get
        End Property

        Public ReadOnly Property Catalog As Objects.Catalog
            Get
                Return New Objects.Catalog(m_doc)
            End Get
        End Property
    End Class

    ''' <summary>The form fields of the document, signatures being added included.</summary>
    Public Class XForm
        Private ReadOnly m_doc As Doc
        Friend Sub New(ByVal doc As Doc)
            m_doc = doc
        End Sub

        Public ReadOnly Property Fields As IEnumerable(Of Objects.Field)
            Get
                Dim res As New List(Of Objects.Field)
                Dim form As PdfSharp.Pdf.AcroForms.PdfAcroForm = Nothing
                If m_doc.m_pdf.Internals.Catalog.Elements.ContainsKey("/AcroForm") Then form = m_doc.m_pdf.AcroForm
                If form IsNot Nothing Then
                    For i As Integer = 0 To form.Fields.Count - 1
                        res.Add(New Objects.Field(form.Fields(i).Name))
                    Next
                End If
                If m_doc.m_signature IsNot Nothing Then res.Add(m_doc.m_signature.Field)
                Return res
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Objects.Field
            Get
                Return Fields.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>A signature waiting for the document to be saved (not part of the vendor's API).</summary>
    Friend Class PendingSignature
        Public Field As Objects.Signature
        Public Rect As XRect
        Public PageIndex As Integer
        Public Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2
        Public Reason As String
        Public Location As String
        Public ImagePng As Byte()
        Public Visible As Boolean
    End Class

    Public Class Doc
        Implements IDisposable

        Friend m_pdf As New PdfDocument()
        Friend m_signature As PendingSignature = Nothing
        Private m_current As PdfPage = Nothing
        Private m_bytes As Byte() = Nothing
        Private ReadOnly m_ids As New Dictionary(Of PdfPage, Integer)
        Private m_nextId As Integer = 100
        Private ReadOnly m_settings As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_chains As New Dictionary(Of Integer, List(Of String))
        Private ReadOnly m_fonts As New List(Of String) From {"Arial"}
        ''' <summary>
        ''' IDs here are this stub's own numbers: Root is always 1, the pages tree 2, and pages and
        ''' chains count up from 100. In ABCpdf they are the object numbers of the PDF, so code must
        ''' not expect these fixed values.
        ''' </summary>
        Private Const RootId As Integer = 1
        Private Const PagesId As Integer = 2

        Public Sub New()
            StandInFonts.Ensure()
            Rendering = New XRendering(Me)
            ObjectSoup = New ObjectSoup(Me)
            Form = New XForm(Me)
        End Sub

        Public ReadOnly Property MediaBox As New XRect(0, 0, 612, 792)
        Public ReadOnly Property Rect As New XRect(0, 0, 612, 792)
        Public ReadOnly Property Pos As New XPoint()
        Public ReadOnly Property Color As New XColor()
        Public ReadOnly Property Transform As New XTransform()
        Public ReadOnly Property HtmlOptions As New XHtmlOptions()
        Public ReadOnly Property Encryption As New XEncryption()
        Public ReadOnly Property SaveOptions As New XSaveOptions()
        Public ReadOnly Property Rendering As XRendering
        Public ReadOnly Property ObjectSoup As ObjectSoup
        Public ReadOnly Property Form As XForm
        Public Property FontSize As Double = 10
        Public Property Font As Integer = 1

        Public ReadOnly Property Root As Integer
            Get
                Return RootId
            End Get
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return m_pdf.PageCount
            End Get
        End Property

        Friend Sub Changed()
            m_bytes = Nothing
        End Sub

        Friend Function IdOf(ByVal p As PdfPage) As Integer
            Dim id As Integer
            If Not m_ids.TryGetValue(p, id) Then
                id = m_nextId
                m_nextId += 1
                m_ids.Add(p, id)
            End If
            Return id
        End Function

        Friend Function PageOf(ByVal id As Integer) As PdfPage
            For Each p As PdfPage In m_pdf.Pages
                If IdOf(p) = id Then Return p
            Next
            Return Nothing
        End Function

        Private Shared Function BoxOf(ByVal r As PdfRectangle) As XRect
            Return New XRect(r.X1, r.Y1, r.X2, r.Y2)
        End Function

        Private Sub MakeCurrent(ByVal p As PdfPage)
            m_current = p
            If p IsNot Nothing Then MediaBox.SetRect(BoxOf(p.MediaBox))
        End Sub

        ''' <summary>The ID of the current page (0 when there is none); setting it selects a page.</summary>
        Public Property Page As Integer
            Get
                Return If(m_current Is Nothing, 0, IdOf(m_current))
            End Get
            Set(value As Integer)
                Dim p As PdfPage = PageOf(value)
                If p Is Nothing Then Throw New ArgumentException("No page has the ID " & value & ".")
                MakeCurrent(p)
            End Set
        End Property

        ''' <summary>The 1-based number of the current page (0 when there is none).</summary>
        Public Property PageNumber As Integer
            Get
                If m_current Is Nothing Then Return 0
                For i As Integer = 0 To m_pdf.PageCount - 1
                    If m_pdf.Pages(i) Is m_current Then Return i + 1
                Next
                Return 0
            End Get
            Set(value As Integer)
                If value < 1 OrElse value > m_pdf.PageCount Then Throw New ArgumentOutOfRangeException(NameOf(PageNumber), "No page " & value & ".")
                MakeCurrent(m_pdf.Pages(value - 1))
            End Set
        End Property

        ''' <summary>The current page's crop box (its media box where it has none).</summary>
        Public ReadOnly Property CropBox As XRect
            Get
                If m_current Is Nothing Then Return New XRect(MediaBox.Left, MediaBox.Bottom, MediaBox.Right, MediaBox.Top)
                Return BoxOf(If(m_current.Elements.ContainsKey("/CropBox"), m_current.CropBox, m_current.MediaBox))
            End Get
        End Property

        ''' <summary>Adds a page of MediaBox's size at the end, or before page number index; returns its ID.</summary>
        Public Function AddPage(Optional ByVal index As Integer = 0) As Integer
            Dim p As PdfPage
            If index >= 1 AndAlso index <= m_pdf.PageCount Then
                p = m_pdf.InsertPage(index - 1)
            Else
                p = m_pdf.AddPage()
            End If
            p.MediaBox = New PdfRectangle(New PdfSharp.Drawing.XPoint(MediaBox.Left, MediaBox.Bottom), New PdfSharp.Drawing.XPoint(MediaBox.Right, MediaBox.Top))
            Changed()
            Return IdOf(p)
        End Function

        ''' <summary>Deletes the page with this ID.</summary>
        Public Sub Delete(ByVal id As Integer)
            Dim p As PdfPage = PageOf(id)
            ' An ID that is not a page is ignored in this stub, where ABCpdf's Delete removes an
            ' object of any kind.
            If p Is Nothing Then Return
            m_pdf.Pages.Remove(p)
            m_ids.Remove(p)
            If p Is m_current Then m_current = Nothing
            Changed()
        End Sub

        ''' <summary>Keeps the pages in the order of the comma-separated page numbers (repeats allowed).</summary>
        Public Sub RemapPages(ByVal pages As String)
            Dim order As List(Of Integer) = pages.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Integer.Parse(s)).ToList()
            If order.SequenceEqual(Enumerable.Range(1, m_pdf.PageCount)) Then Return
            Dim bytes As Byte() = GetBytes()
            Using src As PdfDocument = PdfReader.Open(New MemoryStream(bytes), PdfDocumentOpenMode.Import)
                Dim old As List(Of PdfPage) = m_pdf.Pages.Cast(Of PdfPage).ToList()
                Dim used As New HashSet(Of Integer)
                Dim pos As Integer = 0
                For Each n As Integer In order
                    If used.Add(n) Then
                        ' The first use of a page moves the page itself.
                        Dim cur As Integer = m_pdf.Pages.Cast(Of PdfPage).ToList().IndexOf(old(n - 1))
                        m_pdf.Pages.MovePage(cur, pos)
                    Else
                        m_pdf.Pages.Insert(pos, src.Pages(n - 1))
                    End If
                    pos += 1
                Next
                While m_pdf.PageCount > pos
                    Dim p As PdfPage = m_pdf.Pages(pos)
                    m_pdf.Pages.RemoveAt(pos)
                    m_ids.Remove(p)
                End While
            End Using
            m_current = Nothing
            If m_pdf.PageCount > 0 Then MakeCurrent(m_pdf.Pages(0))
            Changed()
        End Sub

        ''' <summary>Reads a PDF file, or a PostScript or EPS file as gs turns it into PDF; a wrong or
        ''' missing password gives "PDF password is incorrect.".</summary>
        Public Sub Read(ByVal sFile As String, ByVal options As XReadOptions)
            Dim head(1023) As Byte
            Dim n As Integer
            Using fs As FileStream = File.OpenRead(sFile)
                n = fs.Read(head, 0, head.Length)
            End Using
            Dim sFromPs As String = Nothing
            ' "%!" starts PostScript and EPS; C5 D0 D3 C6 starts an EPS with a DOS binary header.
            If Encoding.ASCII.GetString(head, 0, Math.Min(n, 2)) = "%!" OrElse (n >= 4 AndAlso BitConverter.ToUInt32(head, 0) = &HC6D3D0C5UI) Then
                sFromPs = PostScriptToPdf(sFile)
                sFile = sFromPs
            ElseIf Not Encoding.ASCII.GetString(head, 0, n).Contains("%PDF") Then
                Throw New NotSupportedException("Unable to read '" & sFile & "': the stand-in reads PDF, PostScript and EPS documents only.")
            End If
            Dim pwd As String = If(options?.Password, "")
            Dim pdf As PdfDocument
            Try
                pdf = PdfReader.Open(sFile, pwd, PdfDocumentOpenMode.Modify)
            Catch ex As Exception When ex.Message.IndexOf("owner password", StringComparison.OrdinalIgnoreCase) >= 0
                ' Opened with the user password: the pages are copied into a new document.
                Using src As PdfDocument = PdfReader.Open(sFile, pwd, PdfDocumentOpenMode.Import)
                    pdf = New PdfDocument()
                    For Each p As PdfPage In src.Pages
                        pdf.AddPage(p)
                    Next
                End Using
                pwd = ""
            Catch ex As Exception When ex.Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0
                Throw New Exception("PDF password is incorrect.", ex)
            End Try
            If sFromPs IsNot Nothing Then File.Delete(sFromPs)
            m_pdf.Dispose()
            m_pdf = pdf
            If Not String.IsNullOrEmpty(pwd) Then m_pdf.SecurityHandler.SetEncryptionToNoneAndResetPasswords()
            m_ids.Clear()
            m_current = Nothing
            If m_pdf.PageCount > 0 Then MakeCurrent(m_pdf.Pages(0))
            Changed()
        End Sub

        ''' <summary>A PostScript or EPS file as a temporary PDF, written by Debian's Ghostscript (gs).</summary>
        Private Shared Function PostScriptToPdf(ByVal sFile As String) As String
            Dim sPdf As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
            Dim psi As New Diagnostics.ProcessStartInfo("gs", "-q -dNOPAUSE -dBATCH -dSAFER -dEPSCrop -sDEVICE=pdfwrite -sOutputFile=""" & sPdf & """ """ & sFile & """") With {.UseShellExecute = False}
            Using p As Diagnostics.Process = Diagnostics.Process.Start(psi)
                p.WaitForExit()
                If p.ExitCode <> 0 OrElse Not File.Exists(sPdf) Then File.Delete(sPdf) : Throw New Exception("Unable to read '" & sFile & "': Ghostscript exit code " & p.ExitCode & ".")
            End Using
            Return sPdf
        End Function

        ''' <summary>The document as PDF bytes (kept until the next change).</summary>
        Friend Function GetBytes() As Byte()
            If m_bytes Is Nothing Then m_bytes = Snapshot(Nothing)
            Return m_bytes
        End Function

        ' PDFsharp writes a document only once, so the written bytes are read back as the working
        ' document; page IDs and the current page carry over by position, and the working copy
        ' stays unencrypted.
        Private Function Snapshot(ByVal password As String) As Byte()
            Dim ids As List(Of Integer) = m_pdf.Pages.Cast(Of PdfPage).Select(Function(p) IdOf(p)).ToList()
            Dim cur As Integer = PageNumber
            Dim bytes As Byte()
            Using ms As New MemoryStream()
                m_pdf.Save(ms, False)
                bytes = ms.ToArray()
            End Using
            m_pdf.Dispose()
            m_pdf = PdfReader.Open(New MemoryStream(bytes), password, PdfDocumentOpenMode.Modify)
            If password IsNot Nothing Then m_pdf.SecurityHandler.SetEncryptionToNoneAndResetPasswords()
            m_ids.Clear()
            For i As Integer = 0 To Math.Min(ids.Count, m_pdf.PageCount) - 1
                m_ids(m_pdf.Pages(i)) = ids(i)
            Next
            m_current = If(cur >= 1 AndAlso cur <= m_pdf.PageCount, m_pdf.Pages(cur - 1), Nothing)
            Return bytes
        End Function

        Private Function Gfx() As XGraphics
            If m_current Is Nothing Then Throw New InvalidOperationException("There is no current page.")
            Changed()
            Return XGraphics.FromPdfPage(m_current, XGraphicsPdfPageOptions.Append)
        End Function

        Private ReadOnly Property CurrentHeight As Double
            Get
                Return m_current.MediaBox.Y2
            End Get
        End Property

        ''' <summary>Draws page pageNumber of src (its srcRect part, the whole media box for Nothing)
        ''' into Rect of the current page, through Transform; returns an ID for the drawing.</summary>
        Public Function AddImageDoc(ByVal src As Doc, ByVal pageNumber As Integer, ByVal srcRect As XRect, ByVal drawAnnotations As Boolean) As Integer
            Dim srcPage As PdfPage = src.m_pdf.Pages(pageNumber - 1)
            Dim box As XRect = BoxOf(srcPage.MediaBox)
            Dim part As XRect = If(srcRect, box)
            If part.Width <= 0 OrElse part.Height <= 0 Then Return 0
            Dim sx As Double = Rect.Width / part.Width, sy As Double = Rect.Height / part.Height
            ' form (y down from the box's top-left) -> source page -> Rect -> Transform -> this page (y down)
            Dim m As New XTransform()
            m.Append(1, 0, 0, -1, box.Left, box.Top)
            m.Append(sx, 0, 0, sy, Rect.Left - part.Left * sx, Rect.Bottom - part.Bottom * sy)
            Dim t As XTransform = Transform
            m.Append(t.A, t.B, t.C, t.D, t.E, t.F)
            m.Append(1, 0, 0, -1, 0, CurrentHeight)
            ' The page is drawn as stored: its /Rotate is left out of the copy that PDFsharp imports.
            Dim rot As Integer = srcPage.Rotate
            Dim bytes As Byte()
            If rot <> 0 Then
                srcPage.Rotate = 0
                src.Changed()
                bytes = src.GetBytes()
                src.m_pdf.Pages(pageNumber - 1).Rotate = rot
                src.Changed()
            Else
                bytes = src.GetBytes()
            End If
            Using g As XGraphics = Gfx(), form As XPdfForm = XPdfForm.FromStream(New MemoryStream(bytes))
                form.PageNumber = pageNumber
                g.MultiplyTransform(New XMatrix(m.A, m.B, m.C, m.D, m.E, m.F))
                g.DrawImage(form, 0, 0, form.PointWidth, form.PointHeight)
            End Using
            ' This gives back the current page's ID, so two drawings on one page return the same
            ' number; ABCpdf returns an ID of its own for each object it adds. AddImageObject,
            ' AddText and FrameRect do the same.
            Return IdOf(m_current)
        End Function

        ''' <summary>Draws the image's current frame into Rect of the current page.</summary>
        Public Function AddImageObject(ByVal img As XImage, ByVal transparent As Boolean) As Integer
            Using g As XGraphics = Gfx(), xi As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(New MemoryStream(img.FramePng()))
                g.DrawImage(xi, Rect.Left, CurrentHeight - Rect.Top, Rect.Width, Rect.Height)
            End Using
            Return IdOf(m_current)
        End Function

        ''' <summary>
        ''' The result is a position in this stub's font list (Arial is 1, so the first font added
        ''' gives 2) and is what Font takes; ABCpdf returns the ID of a new font object.
        ''' </summary>
        Public Function AddFont(ByVal name As String) As Integer
            m_fonts.Add(name)
            Return m_fonts.Count
        End Function

        Private Function CurrentFont() As XFont
            Return StandInLayout.MakeFont(m_fonts(Math.Max(0, Math.Min(m_fonts.Count - 1, Font - 1))), FontSize, False)
        End Function

        Public Function MeasureText(ByVal text As String) As Double
            Return StandInLayout.MeasureWidth(text, CurrentFont())
        End Function

        ''' <summary>Writes text with its top-left corner at Pos, in Color.</summary>
        Public Function AddText(ByVal text As String) As Integer
            Using g As XGraphics = Gfx()
                g.DrawString(text, CurrentFont(), New XSolidBrush(Color.ToXColor()), Pos.X, CurrentHeight - Pos.Y, XStringFormats.TopLeft)
            End Using
            Return IdOf(m_current)
        End Function

        ''' <summary>Draws the outline of Rect in Color.</summary>
        Public Function FrameRect(Optional ByVal flag As Boolean = False) As Integer
            Using g As XGraphics = Gfx()
                g.DrawRectangle(New XPen(Color.ToXColor(), 1), Rect.Left, CurrentHeight - Rect.Top, Rect.Width, Rect.Height)
            End Using
            Return IdOf(m_current)
        End Function

        ''' <summary>Lays the text of an HTML page (file path or address) out in Rect, adding a
        ''' page when there is none; what does not fit waits for AddImageToChain.</summary>
        Public Function AddImageUrl(ByVal url As String) As Integer
            Dim uri As New Uri(url)
            Dim html As String
            If uri.IsFile Then
                html = File.ReadAllText(uri.LocalPath)
                If uri.LocalPath.EndsWith(".mht", StringComparison.OrdinalIgnoreCase) OrElse uri.LocalPath.EndsWith(".mhtml", StringComparison.OrdinalIgnoreCase) Then html = StandInLayout.MhtToHtml(html)
            Else
                Using wc As New System.Net.WebClient()
                    html = wc.DownloadString(uri)
                End Using
            End If
            If m_current Is Nothing Then Page = AddPage()
            Dim lines As List(Of String) = StandInLayout.Wrap(StandInLayout.HtmlToText(html), CurrentFont(), Math.Max(10, Rect.Width - 4))
            Dim id As Integer = m_nextId
            m_nextId += 1
            m_chains(id) = lines
            DrawChain(id)
            Return id
        End Function

        Public Function Chainable(ByVal id As Integer) As Boolean
            Return m_chains.ContainsKey(id) AndAlso m_chains(id).Count > 0
        End Function

        Public Function AddImageToChain(ByVal id As Integer) As Integer
            Dim lines As List(Of String) = Nothing
            If Not m_chains.TryGetValue(id, lines) Then Return 0
            m_chains.Remove(id)
            Dim nid As Integer = m_nextId
            m_nextId += 1
            m_chains(nid) = lines
            DrawChain(nid)
            Return nid
        End Function

        Private Sub DrawChain(ByVal id As Integer)
            Dim lines As List(Of String) = m_chains(id)
            Dim font As XFont = CurrentFont()
            Dim lineH As Double = FontSize * 1.25
            Dim fit As Integer = Math.Max(1, CInt(Math.Floor((Rect.Height - 4) / lineH)))
            Using g As XGraphics = Gfx()
                Dim y As Double = CurrentHeight - Rect.Top + 2
                For i As Integer = 0 To Math.Min(fit, lines.Count) - 1
                    g.DrawString(lines(i), font, XBrushes.Black, Rect.Left + 2, y, XStringFormats.TopLeft)
                    y += lineH
                Next
            End Using
            lines.RemoveRange(0, Math.Min(fit, lines.Count))
        End Sub

        ''' <summary>The text of the current page.</summary>
        Public Function GetText(ByVal type As String) As String
            ' The type argument is ignored, so the page's plain text is returned whatever is
            ' asked; ABCpdf's GetText gives other output, such as SVG, for other types.
            SyncLock GetType(XRendering)
                Using reader = Docnet.Core.DocLib.Instance.GetDocReader(GetBytes(), New Docnet.Core.Models.PageDimensions(1.0))
                    Using pr = reader.GetPageReader(PageNumber - 1)
                        Return pr.GetText()
                    End Using
                End Using
            End SyncLock
        End Function

        Private Function DictOf(ByVal id As Integer) As PdfDictionary
            If id = RootId Then Return m_pdf.Internals.Catalog
            If id = PagesId Then Return TryCast(m_pdf.Internals.Catalog.Elements.GetDictionary("/Pages"), PdfDictionary)
            Return PageOf(id)
        End Function

        ''' <summary>An integer entry of the object with this ID (Root's "Pages" gives the pages
        ''' tree's ID); 0 where there is none.</summary>
        Public Function GetInfoInt(ByVal id As Integer, ByVal name As String) As Integer
            Dim key As String = "/" & name.TrimStart("/"c)
            If id = 0 Then
                Dim v As Object = Nothing
                Return If(m_settings.TryGetValue(key, v), CInt(v), 0)
            End If
            If id = RootId AndAlso key = "/Pages" Then Return PagesId
            Dim p As PdfPage = PageOf(id)
            If p IsNot Nothing AndAlso key = "/Rotate" Then Return p.Rotate
            Dim d As PdfDictionary = DictOf(id)
            If d Is Nothing OrElse Not d.Elements.ContainsKey(key) Then Return 0
            Dim item As PdfItem = d.Elements(key)
            If TypeOf item Is PdfReference Then item = DirectCast(item, PdfReference).Value
            If TypeOf item Is PdfInteger Then Return DirectCast(item, PdfInteger).Value
            If TypeOf item Is PdfReal Then Return CInt(DirectCast(item, PdfReal).Value)
            Return 0
        End Function

        ''' <summary>Sets an entry of the object with this ID; ID 0 holds settings of the document.</summary>
        Public Sub SetInfo(ByVal id As Integer, ByVal name As String, ByVal value As Object)
            Dim key As String = "/" & name.TrimStart("/"c)
            If id = 0 Then
                m_settings(key) = value
                Return
            End If
            Dim p As PdfPage = PageOf(id)
            If p IsNot Nothing AndAlso key = "/Rotate" Then
                p.Rotate = ((CInt(value) Mod 360) + 360) Mod 360
            Else
                Dim d As PdfDictionary = DictOf(id)
                If d Is Nothing Then Throw New ArgumentException("No object has the ID " & id & ".")
                If TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Long Then
                    d.Elements(key) = New PdfInteger(CInt(value))
                ElseIf TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                    d.Elements(key) = New PdfReal(CDbl(value))
                Else
                    d.Elements(key) = New PdfString(CStr(value))
                End If
            End If
            Changed()
        End Sub

        ''' <summary>Saves as PDF (with Encryption, and the pending signature), or as XPS
        ''' holding each page as an image.</summary>
        Public Sub Save(ByVal sFile As String)
            If Path.GetExtension(sFile).Equals(".xps", StringComparison.OrdinalIgnoreCase) OrElse Path.GetExtension(sFile).Equals(".oxps", StringComparison.OrdinalIgnoreCase) Then
                SaveXps(sFile)
                Return
            End If
            Dim pwd As String = Nothing
            If Encryption.Type = 0 OrElse (String.IsNullOrEmpty(Encryption.Password) AndAlso String.IsNullOrEmpty(Encryption.OwnerPassword)) Then
                m_pdf.SecurityHandler.SetEncryptionToNoneAndResetPasswords()
            Else
                ' Type only chooses between plain and encrypted here, with AES only for AesV2,
                ' where ABCpdf picks the encryption standard and key length by Type.
                If Encryption.CryptMethod = CryptMethodType.AesV2 Then m_pdf.SecurityHandler.SetEncryptionToV4UsingAES(False)
                pwd = If(String.IsNullOrEmpty(Encryption.OwnerPassword), Encryption.Password, Encryption.OwnerPassword)
                m_pdf.SecuritySettings.UserPassword = Encryption.Password
                m_pdf.SecuritySettings.OwnerPassword = pwd
            End If
            If m_signature IsNot Nothing Then
                Dim s As PendingSignature = m_signature
                Dim opts As New PdfSharp.Pdf.Signatures.DigitalSignatureOptions With {
                    .Reason = s.Reason, .Location = s.Location, .PageIndex = s.PageIndex,
                    .Rectangle = If(s.Visible, New PdfSharp.Drawing.XRect(s.Rect.Left, s.Rect.Bottom, s.Rect.Width, s.Rect.Height), New PdfSharp.Drawing.XRect(0, 0, 0, 0)),
                    .AppearanceHandler = New SignatureLook(s)}
                Dim signer As New PdfSharp.Pdf.Signatures.PdfSharpDefaultSigner(s.Certificate, PdfSharp.Pdf.Signatures.PdfMessageDigestType.SHA256, s.Field.TimestampServiceUrl)
                PdfSharp.Pdf.Signatures.DigitalSignatureHandler.ForDocument(m_pdf, signer, opts)
                m_signature = Nothing
            End If
            Changed()
            File.WriteAllBytes(sFile, Snapshot(pwd))
        End Sub

        ' The look of a visible signature: its image, or its reason and location as text.
        Private Class SignatureLook
            Implements PdfSharp.Pdf.Annotations.IAnnotationAppearanceHandler
            Private ReadOnly m_sig As PendingSignature
            Public Sub New(ByVal sig As PendingSignature)
                m_sig = sig
            End Sub
            Public Sub DrawAppearance(ByVal gfx As XGraphics, ByVal rect As PdfSharp.Drawing.XRect) Implements PdfSharp.Pdf.Annotations.IAnnotationAppearanceHandler.DrawAppearance
                If m_sig.ImagePng IsNot Nothing Then
                    Using xi As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(New MemoryStream(m_sig.ImagePng))
                        gfx.DrawImage(xi, rect)
                    End Using
                Else
                    Dim text As String = "Signed by " & m_sig.Certificate.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.SimpleName, False) &
                        If(String.IsNullOrEmpty(m_sig.Reason), "", vbLf & m_sig.Reason) & If(String.IsNullOrEmpty(m_sig.Location), "", vbLf & m_sig.Location)
                    Dim font As XFont = StandInLayout.MakeFont("Arial", 8, False)
                    Dim y As Double = rect.Top
                    For Each line As String In text.Split(ControlChars.Lf)
                        gfx.DrawString(line, font, XBrushes.Black, rect.Left, y, XStringFormats.TopLeft)
                        y += 10
                    Next
                End If
            End Sub
        End Class

        ' XPS package with one fixed page per PDF page, each holding the page rendered at 150 dpi.
        Private Sub SaveXps(ByVal sFile As String)
            Const Dpi As Double = 150
            Dim keep As Integer = PageNumber
            If File.Exists(sFile) Then File.Delete(sFile)
            Using z As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
                Dim put = Sub(name As String, content As String)
                              Using sw As New StreamWriter(z.CreateEntry(name).Open(), New UTF8Encoding(False))
                                  sw.Write(content)
                              End Using
                          End Sub
                Const Xml As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
                put("[Content_Types].xml", Xml & "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""fdseq"" ContentType=""application/vnd.ms-package.xps-fixeddocumentsequence+xml""/><Default Extension=""fdoc"" ContentType=""application/vnd.ms-package.xps-fixeddocument+xml""/><Default Extension=""fpage"" ContentType=""application/vnd.ms-package.xps-fixedpage+xml""/><Default Extension=""png"" ContentType=""image/png""/></Types>")
                put("_rels/.rels", Xml & "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""R0"" Type=""http://schemas.microsoft.com/xps/2005/06/fixedrepresentation"" Target=""/FixedDocSeq.fdseq""/></Relationships>")
                put("FixedDocSeq.fdseq", Xml & "<FixedDocumentSequence xmlns=""http://schemas.microsoft.com/xps/2005/06""><DocumentReference Source=""/Documents/1/FixedDoc.fdoc""/></FixedDocumentSequence>")
                Dim fdoc As New StringBuilder(Xml & "<FixedDocument xmlns=""http://schemas.microsoft.com/xps/2005/06"">")
                Dim saveDpi As Double = Rendering.DotsPerInch
                Rendering.DotsPerInch = Dpi
                Try
                    For n As Integer = 1 To PageCount
                        PageNumber = n
                        Dim w As String, h As String, img As String = "/Documents/1/Resources/Images/" & n & ".png"
                        Using bmp As Bitmap = Rendering.Render()
                            Using s As Stream = z.CreateEntry(img.TrimStart("/"c)).Open()
                                bmp.Save(s, ImageFormat.Png)
                            End Using
                            w = (bmp.Width * 96.0 / Dpi).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
                            h = (bmp.Height * 96.0 / Dpi).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
                            put("Documents/1/Pages/" & n & ".fpage", String.Format("{0}<FixedPage Width=""{1}"" Height=""{2}"" xmlns=""http://schemas.microsoft.com/xps/2005/06"" xml:lang=""und""><Path Data=""M 0,0 L {1},0 {1},{2} 0,{2} Z""><Path.Fill><ImageBrush ImageSource=""{3}"" Viewbox=""0,0,{4},{5}"" ViewboxUnits=""Absolute"" Viewport=""0,0,{1},{2}"" ViewportUnits=""Absolute"" TileMode=""None""/></Path.Fill></Path></FixedPage>",
                                                                                    Xml, w, h, img, bmp.Width, bmp.Height))
                        End Using
                        put("Documents/1/Pages/_rels/" & n & ".fpage.rels", Xml & "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""R1"" Type=""http://schemas.microsoft.com/xps/2005/06/required-resource"" Target=""" & img & """/></Relationships>")
                        fdoc.Append("<PageContent Source=""/Documents/1/Pages/" & n & ".fpage""/>")
                    Next
                Finally
                    Rendering.DotsPerInch = saveDpi
                End Try
                put("Documents/1/FixedDoc.fdoc", fdoc.Append("</FixedDocument>").ToString())
            End Using
            If keep > 0 Then PageNumber = keep
        End Sub

        Friend Sub AddSignature(ByVal sig As PendingSignature)
            sig.PageIndex = Math.Max(0, PageNumber - 1)
            m_signature = sig
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_pdf?.Dispose()
            m_current = Nothing
            m_bytes = Nothing
        End Sub
    End Class
End Namespace
