' Stand-in for Patagames Pdfium.Net: page objects (text, image, path), the page-object collection
' and fonts, handing on to PDFium's editing API (FPDFPageObj_*, FPDFText_*, FPDFImageObj_*,
' FPDFPath_*). Fonts named by face are found through fontconfig (libfontconfig.so.1) and embedded.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Patagames.Pdf.Enums

Namespace Patagames.Pdf.Net

    Public Class PdfPageObject
        Implements IDisposable

        Protected _handle As IntPtr
        ''' <summary>The page that owns the object (PDFium frees it with the page), or Nothing.</summary>
        Friend Owner As PdfPage
        Friend Doc As PdfDocument
        ''' <summary>The PDFium document the object was made in (a document reloaded after PDFsharp's changes has a new one).</summary>
        Friend RawDoc As IntPtr

        Friend Sub New(handle As IntPtr, doc As PdfDocument, owner As PdfPage)
            _handle = handle
            Me.Doc = doc
            Me.Owner = owner
            If doc IsNot Nothing Then RawDoc = doc.Handle
        End Sub

        Friend Shared Function Wrap(handle As IntPtr, page As PdfPage) As PdfPageObject
            Select Case Native.FPDFPageObj_GetType(handle)
                Case 1 : Return New PdfTextObject(handle, page.Document, page)
                Case 2 : Return New PdfPathObject(handle, page)
                Case 3 : Return New PdfImageObject(handle, page.Document, page)
                Case Else : Return New PdfPageObject(handle, page.Document, page)
            End Select
        End Function

        Public Overridable ReadOnly Property Handle As IntPtr
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property ObjectType As PageObjectTypes
            Get
                Return CType(Native.FPDFPageObj_GetType(Handle), PageObjectTypes)
            End Get
        End Property

        Public ReadOnly Property BoundingBox As FS_RECTF
            Get
                Dim l, b, r, t As Single
                Native.FPDFPageObj_GetBounds(Handle, l, b, r, t)
                Return New FS_RECTF(l, t, r, b)
            End Get
        End Property

        Public Property Matrix As FS_MATRIX
            Get
                Dim m As New NativeMatrix()
                Native.FPDFPageObj_GetMatrix(Handle, m)
                Return FS_MATRIX.FromNative(m)
            End Get
            Set(value As FS_MATRIX)
                Dim m As NativeMatrix = value.ToNative()
                Native.FPDFPageObj_SetMatrix(Handle, m)
            End Set
        End Property

        Public Sub Transform(a As Single, b As Single, c As Single, d As Single, e As Single, f As Single)
            Native.FPDFPageObj_Transform(Handle, a, b, c, d, e, f)
        End Sub

        Public Sub Transform(matrix As FS_MATRIX)
            Transform(matrix.a, matrix.b, matrix.c, matrix.d, matrix.e, matrix.f)
        End Sub

        Public Property FillColor As FS_COLOR
            Get
                Dim r, g, b, a As UInteger
                Native.FPDFPageObj_GetFillColor(Handle, r, g, b, a)
                Return New FS_COLOR(CInt(a), CInt(r), CInt(g), CInt(b))
            End Get
            Set(value As FS_COLOR)
                Native.FPDFPageObj_SetFillColor(Handle, CUInt(value.R), CUInt(value.G), CUInt(value.B), CUInt(value.A))
            End Set
        End Property

        Public Property StrokeColor As FS_COLOR
            Get
                Dim r, g, b, a As UInteger
                Native.FPDFPageObj_GetStrokeColor(Handle, r, g, b, a)
                Return New FS_COLOR(CInt(a), CInt(r), CInt(g), CInt(b))
            End Get
            Set(value As FS_COLOR)
                Native.FPDFPageObj_SetStrokeColor(Handle, CUInt(value.R), CUInt(value.G), CUInt(value.B), CUInt(value.A))
            End Set
        End Property

        ''' <summary>A copy that belongs to no page.</summary>
        Public Overridable Function Clone() As PdfPageObject
            Throw New NotSupportedException("Only text objects can be copied.")
        End Function

        ''' <summary>Frees the object unless a page owns it.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Owner Is Nothing AndAlso _handle <> IntPtr.Zero Then Native.FPDFPageObj_Destroy(_handle)
            _handle = IntPtr.Zero
        End Sub
    End Class

    Public Class PdfTextObject
        Inherits PdfPageObject

        Private _font As IntPtr
        Private _text As String

        Friend Sub New(handle As IntPtr, doc As PdfDocument, owner As PdfPage)
            MyBase.New(handle, doc, owner)
        End Sub

        ''' <summary>A text object with its baseline starting at (x, y).</summary>
        Public Shared Function Create(text As String, x As Single, y As Single, font As PdfFont, fontSize As Single) As PdfTextObject
            Dim h As IntPtr = Native.FPDFPageObj_CreateTextObj(font.RawDoc, font.Handle, fontSize)
            If h = IntPtr.Zero Then Throw New InvalidOperationException("PDFium could not create a text object.")
            Native.FPDFText_SetText(h, If(text, ""))
            Native.FPDFPageObj_Transform(h, 1, 0, 0, 1, x, y)
            Dim t As New PdfTextObject(h, font.Document, Nothing)
            t.RawDoc = font.RawDoc
            t._font = font.Handle
            t._text = text
            Return t
        End Function

        Public Property FontSize As Single
            Get
                Dim s As Single
                Native.FPDFTextObj_GetFontSize(Handle, s)
                Return s
            End Get
            Set(value As Single)
                ' PDFium sets the size only when it creates a text object, so the object is made again.
                Dim h As IntPtr = Native.FPDFPageObj_CreateTextObj(RawDoc, Font(), value)
                Native.FPDFText_SetText(h, GetText())
                CopyState(Handle, h)
                Replace(h)
            End Set
        End Property

        ''' <summary>Where the text starts: the translation part of its matrix.</summary>
        Public Property Location As FS_POINTF
            Get
                Dim m As FS_MATRIX = Matrix
                Return New FS_POINTF(m.e, m.f)
            End Get
            Set(value As FS_POINTF)
                Dim m As FS_MATRIX = Matrix
                m.e = value.X
                m.f = value.Y
                Matrix = m
            End Set
        End Property

        ''' <summary>A new text object with the same text, font, size, matrix, colour and render mode.</summary>
        Public Overrides Function Clone() As PdfPageObject
            Dim h As IntPtr = Native.FPDFPageObj_CreateTextObj(RawDoc, Font(), FontSize)
            Dim text As String = GetText()
            If h = IntPtr.Zero OrElse Native.FPDFText_SetText(h, text) = 0 Then Throw New InvalidOperationException("PDFium could not copy the text object.")
            CopyState(Handle, h)
            Dim t As New PdfTextObject(h, Doc, Nothing)
            t.RawDoc = RawDoc
            t._font = Font()
            t._text = text
            Return t
        End Function

        Private Function Font() As IntPtr
            If _font = IntPtr.Zero Then _font = Native.FPDFTextObj_GetFont(Handle)
            Return _font
        End Function

        Private Function GetText() As String
            If _text Is Nothing Then
                Dim tp As IntPtr = Owner.SharedTextPage()
                Dim n As ULong = Native.FPDFTextObj_GetText(Handle, tp, Nothing, 0UL)
                Dim buf(CInt(n) + 1) As Byte
                n = Native.FPDFTextObj_GetText(Handle, tp, buf, CULng(buf.Length))
                _text = Native.Utf16(buf, CLng(n))
            End If
            Return _text
        End Function

        Private Shared Sub CopyState(src As IntPtr, dst As IntPtr)
            Dim m As New NativeMatrix()
            Native.FPDFPageObj_GetMatrix(src, m)
            Native.FPDFPageObj_SetMatrix(dst, m)
            Native.FPDFTextObj_SetTextRenderMode(dst, Native.FPDFTextObj_GetTextRenderMode(src))
            Dim r, g, b, a As UInteger
            If Native.FPDFPageObj_GetFillColor(src, r, g, b, a) <> 0 Then Native.FPDFPageObj_SetFillColor(dst, r, g, b, a)
        End Sub

        ' Puts h where the old object was: in its page at the same place, or alone.
        Private Sub Replace(h As IntPtr)
            Dim old As IntPtr = _handle
            If Owner IsNot Nothing Then
                Dim page As IntPtr = Owner.Loaded()
                Dim n As Integer = Native.FPDFPage_CountObjects(page)
                For i As Integer = 0 To n - 1
                    If Native.FPDFPage_GetObject(page, i) = old Then
                        Native.FPDFPage_RemoveObject(page, old)
                        Native.FPDFPage_InsertObjectAtIndex(page, h, New UIntPtr(CUInt(i)))
                        Exit For
                    End If
                Next
                Owner.Changed()
            End If
            Native.FPDFPageObj_Destroy(old)
            _handle = h
        End Sub
    End Class

    Public Class PdfImageObject
        Inherits PdfPageObject

        Friend Sub New(handle As IntPtr, doc As PdfDocument, owner As PdfPage)
            MyBase.New(handle, doc, owner)
        End Sub

        Public Shared Function Create(doc As PdfDocument) As PdfImageObject
            Return New PdfImageObject(Native.FPDFPageObj_NewImageObj(doc.EnsurePdfium()), doc, Nothing)
        End Function

        Public Shared Function Create(doc As PdfDocument, bitmap As PdfBitmap) As PdfImageObject
            Dim img As PdfImageObject = Create(doc)
            img.SetBitmap(bitmap)
            Return img
        End Function

        Public Sub SetBitmap(bitmap As PdfBitmap)
            If Native.FPDFImageObj_SetBitmap(IntPtr.Zero, 0, Handle, bitmap.Handle) = 0 Then Throw New InvalidOperationException("PDFium could not set the image.")
        End Sub

        ' An image object made in another document is made again in doc (PDFium cannot write an
        ' image object into a page of another document).
        Friend Sub MoveTo(doc As PdfDocument)
            Dim bmp As IntPtr = Native.FPDFImageObj_GetBitmap(_handle)
            If bmp = IntPtr.Zero Then Throw New InvalidOperationException("PDFium could not read the image.")
            Dim m As New NativeMatrix()
            Native.FPDFPageObj_GetMatrix(_handle, m)
            Dim h As IntPtr = Native.FPDFPageObj_NewImageObj(doc.EnsurePdfium())
            Native.FPDFImageObj_SetBitmap(IntPtr.Zero, 0, h, bmp)
            Native.FPDFPageObj_SetMatrix(h, m)
            Native.FPDFBitmap_Destroy(bmp)
            Native.FPDFPageObj_Destroy(_handle)
            _handle = h
            Me.Doc = doc
            RawDoc = doc.Handle
        End Sub

        Public Sub LoadJpegFile(path As String)
            LoadJpegFile(File.ReadAllBytes(path))
        End Sub

        ''' <summary>Embeds JPEG data as it is (DCTDecode), without decoding it.</summary>
        Public Sub LoadJpegFile(data As Byte())
            Dim h As IntPtr = Handle
            If Native.WithFileAccess(data, Function(fa) Native.FPDFImageObj_LoadJpegFileInline(IntPtr.Zero, 0, h, fa)) = 0 Then
                Throw New InvalidOperationException("PDFium could not load the JPEG data.")
            End If
        End Sub
    End Class

    Public Class PdfPathObject
        Inherits PdfPageObject

        Private ReadOnly _path As PdfPathPoints
        Private _fillMode As FillModes
        Private _stroke As Boolean
        Private _placeholder As Boolean

        Friend Sub New(handle As IntPtr, owner As PdfPage)
            MyBase.New(handle, If(owner Is Nothing, Nothing, owner.Document), owner)
            _path = New PdfPathPoints(Me)
        End Sub

        Public Shared Function Create(fillMode As FillModes, stroke As Boolean) As PdfPathObject
            PdfCommon.EnsureInit()
            Dim p As New PdfPathObject(IntPtr.Zero, Nothing)
            p._fillMode = fillMode
            p._stroke = stroke
            Return p
        End Function

        ''' <summary>PDFium starts a path at a point; until the first point comes, the path starts at (0, 0).</summary>
        Public Overrides ReadOnly Property Handle As IntPtr
            Get
                If _handle = IntPtr.Zero Then
                    _handle = NewPath(0, 0)
                    _placeholder = True
                End If
                Return _handle
            End Get
        End Property

        Private Function NewPath(x As Single, y As Single) As IntPtr
            Dim h As IntPtr = Native.FPDFPageObj_CreateNewPath(x, y)
            Native.FPDFPath_SetDrawMode(h, CInt(_fillMode), If(_stroke, 1, 0))
            Return h
        End Function

        Public ReadOnly Property Path As PdfPathPoints
            Get
                Return _path
            End Get
        End Property

        ' Called for the first MoveTo: the placeholder start is replaced, keeping colours and line width.
        Friend Sub StartAt(x As Single, y As Single)
            Dim h As IntPtr = NewPath(x, y)
            If _placeholder Then
                Dim r, g, b, a As UInteger
                If Native.FPDFPageObj_GetFillColor(_handle, r, g, b, a) <> 0 Then Native.FPDFPageObj_SetFillColor(h, r, g, b, a)
                If Native.FPDFPageObj_GetStrokeColor(_handle, r, g, b, a) <> 0 Then Native.FPDFPageObj_SetStrokeColor(h, r, g, b, a)
                Dim w As Single
                If Native.FPDFPageObj_GetStrokeWidth(_handle, w) <> 0 Then Native.FPDFPageObj_SetStrokeWidth(h, w)
                Native.FPDFPageObj_Destroy(_handle)
                _placeholder = False
            End If
            _handle = h
        End Sub

        Friend ReadOnly Property HasStart As Boolean
            Get
                Return _handle <> IntPtr.Zero AndAlso Not _placeholder
            End Get
        End Property
    End Class

    ''' <summary>The points of a path; three BezierTo points in a row make one curve.</summary>
    Public Class PdfPathPoints
        Private ReadOnly _owner As PdfPathObject
        Private ReadOnly _bezier As New List(Of FS_PATHPOINTF)

        Friend Sub New(owner As PdfPathObject)
            _owner = owner
        End Sub

        Public Sub Add(point As FS_PATHPOINTF)
            Dim kind As PathPointFlags = point.Flags And PathPointFlags.MoveTo
            If Not _owner.HasStart Then
                _owner.StartAt(point.X, point.Y)
                If kind = PathPointFlags.MoveTo Then Return
            End If
            Dim h As IntPtr = _owner.Handle
            Select Case kind
                Case PathPointFlags.MoveTo
                    Native.FPDFPath_MoveTo(h, point.X, point.Y)
                Case PathPointFlags.LineTo
                    Native.FPDFPath_LineTo(h, point.X, point.Y)
                Case PathPointFlags.BezierTo
                    _bezier.Add(point)
                    If _bezier.Count < 3 Then Return
                    Native.FPDFPath_BezierTo(h, _bezier(0).X, _bezier(0).Y, _bezier(1).X, _bezier(1).Y, _bezier(2).X, _bezier(2).Y)
                    _bezier.Clear()
            End Select
            If (point.Flags And PathPointFlags.CloseFigure) <> 0 Then Native.FPDFPath_Close(h)
        End Sub
    End Class

    ''' <summary>The objects of a page, or a free list of objects that a content stream is generated from.</summary>
    Public Class PdfPageObjectsCollection
        Implements IEnumerable(Of PdfPageObject)

        Private ReadOnly _page As PdfPage
        Private ReadOnly _list As List(Of PdfPageObject)
        Friend ReadOnly Document As PdfDocument

        Friend Sub New(page As PdfPage)
            _page = page
            Document = page.Document
        End Sub

        ''' <summary>A free list for a content stream (stream and resources are handles of PdfTypeBase objects).</summary>
        Friend Sub New(doc As PdfDocument, resources As IntPtr, stream As IntPtr)
            Document = doc
            _list = New List(Of PdfPageObject)
        End Sub

        Public ReadOnly Property Handle As IntPtr
            Get
                Return If(_page Is Nothing, HandleTable.HandleOf(Me), _page.Handle)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                If _list IsNot Nothing Then Return _list.Count
                Return Native.FPDFPage_CountObjects(_page.Loaded())
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PdfPageObject
            Get
                If _list IsNot Nothing Then Return _list(index)
                Dim h As IntPtr = Native.FPDFPage_GetObject(_page.Loaded(), index)
                If h = IntPtr.Zero Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return PdfPageObject.Wrap(h, _page)
            End Get
        End Property

        Public Sub Add(obj As PdfPageObject)
            If _list IsNot Nothing Then
                _list.Add(obj)
                Return
            End If
            FitDocument(obj)
            Native.FPDFPage_InsertObject(_page.Loaded(), obj.Handle)
            Adopt(obj)
        End Sub

        Public Sub Insert(index As Integer, obj As PdfPageObject)
            If _list IsNot Nothing Then
                _list.Insert(index, obj)
                Return
            End If
            FitDocument(obj)
            Native.FPDFPage_InsertObjectAtIndex(_page.Loaded(), obj.Handle, New UIntPtr(CUInt(index)))
            Adopt(obj)
        End Sub

        Private Sub FitDocument(obj As PdfPageObject)
            If obj.RawDoc = IntPtr.Zero OrElse obj.RawDoc = _page.Document.EnsurePdfium() Then Return
            If TypeOf obj Is PdfImageObject Then
                DirectCast(obj, PdfImageObject).MoveTo(_page.Document)
            Else
                Throw New InvalidOperationException("The object was made for another document.")
            End If
        End Sub

        Private Sub Adopt(obj As PdfPageObject)
            obj.Owner = _page
            obj.Doc = _page.Document
            obj.RawDoc = _page.Document.Handle
            _page.Changed()
        End Sub

        ''' <summary>Removes the object at index from the page and frees it.</summary>
        Public Sub RemoveAt(index As Integer)
            If _list IsNot Nothing Then
                _list.RemoveAt(index)
                Return
            End If
            Dim page As IntPtr = _page.Loaded()
            Dim h As IntPtr = Native.FPDFPage_GetObject(page, index)
            If h = IntPtr.Zero Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Native.FPDFPage_RemoveObject(page, h)
            Native.FPDFPageObj_Destroy(h)
            _page.Changed()
        End Sub

        Friend ReadOnly Property Items As List(Of PdfPageObject)
            Get
                Return _list
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator(Of PdfPageObject) Implements IEnumerable(Of PdfPageObject).GetEnumerator
            Dim n As Integer = Count
            For i As Integer = 0 To n - 1
                Yield Item(i)
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class PdfFont
        Private ReadOnly _handle As IntPtr
        Private ReadOnly _doc As PdfDocument
        Friend ReadOnly RawDoc As IntPtr

        Private Sub New(handle As IntPtr, doc As PdfDocument)
            If handle = IntPtr.Zero Then Throw New InvalidOperationException("PDFium could not load the font.")
            _handle = handle
            _doc = doc
            RawDoc = doc.Handle
        End Sub

        Public ReadOnly Property Handle As IntPtr
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property Document As PdfDocument
            Get
                Return _doc
            End Get
        End Property

        Public Shared Function CreateStock(doc As PdfDocument, font As FontStockNames) As PdfFont
            Dim names As String() = {"Helvetica", "Helvetica-Bold", "Helvetica-BoldOblique", "Helvetica-Oblique",
                "Courier", "Courier-Bold", "Courier-BoldOblique", "Courier-Oblique",
                "Helvetica", "Helvetica-Bold", "Helvetica-BoldOblique", "Helvetica-Oblique",
                "Times-Roman", "Times-Bold", "Times-BoldItalic", "Times-Italic", "Symbol", "ZapfDingbats"}
            Return New PdfFont(Native.FPDFText_LoadStandardFont(doc.EnsurePdfium(), names(CInt(font))), doc)
        End Function

        ''' <summary>Embeds the installed font that best matches the face (weight above 400 is bold; flags use the PDF font-flag bits, 64 = italic).</summary>
        Public Shared Function CreateFont(doc As PdfDocument, faceName As String, isEmbed As Boolean, flags As Integer, weight As Integer, italicAngle As Integer, Optional charset As Integer = 0, Optional isVertical As Boolean = False) As PdfFont
            ' In this stub isEmbed is ignored and the matched font file is always embedded,
            ' whereas Pdfium.Net makes a font that is not embedded when isEmbed is False.
            Return CreateFont(doc, faceName, charset, weight > 400, (flags And &H40) <> 0 OrElse italicAngle <> 0, isVertical)
        End Function

        Public Shared Function CreateFont(doc As PdfDocument, faceName As String, charset As Integer, bold As Boolean, italic As Boolean, Optional isVertical As Boolean = False) As PdfFont
            ' One embedded copy per font file and document.
            Dim file As String = FontConfig.Match(faceName, bold, italic)
            Dim font As PdfFont = Nothing
            If Not doc.FontCache.TryGetValue(file, font) OrElse font.RawDoc <> doc.EnsurePdfium() Then
                font = CreateEmbeddedFont(doc, IO.File.ReadAllBytes(file), charset, isVertical)
                doc.FontCache(file) = font
            End If
            Return font
        End Function

        ''' <summary>Embeds TrueType font data as a CID font, so any Unicode text can be set.</summary>
        Public Shared Function CreateEmbeddedFont(doc As PdfDocument, fontData As Byte(), Optional charset As Integer = 0, Optional isVertical As Boolean = False) As PdfFont
            ' In this stub charset and isVertical are ignored, and the data always loads as a
            ' horizontal TrueType CID font, while Pdfium.Net uses both when it builds the font.
            Return New PdfFont(Native.FPDFText_LoadFont(doc.EnsurePdfium(), fontData, CUInt(fontData.Length), 2, 1), doc)
        End Function
    End Class

    ''' <summary>Finds font files through fontconfig.</summary>
    Friend NotInheritable Class FontConfig
        Private Const Fc As String = "libfontconfig.so.1"
        <DllImport(Fc)> Private Shared Function FcPatternCreate() As IntPtr
        End Function
        <DllImport(Fc)> Private Shared Function FcPatternAddString(p As IntPtr, obj As String, s As String) As Integer
        End Function
        <DllImport(Fc)> Private Shared Function FcPatternAddInteger(p As IntPtr, obj As String, i As Integer) As Integer
        End Function
        <DllImport(Fc)> Private Shared Function FcConfigSubstitute(config As IntPtr, p As IntPtr, kind As Integer) As Integer
        End Function
        <DllImport(Fc)> Private Shared Sub FcDefaultSubstitute(p As IntPtr)
        End Sub
        <DllImport(Fc)> Private Shared Function FcFontMatch(config As IntPtr, p As IntPtr, ByRef result As Integer) As IntPtr
        End Function
        <DllImport(Fc)> Private Shared Function FcPatternGetString(p As IntPtr, obj As String, n As Integer, ByRef s As IntPtr) As Integer
        End Function
        <DllImport(Fc)> Private Shared Sub FcPatternDestroy(p As IntPtr)
        End Sub

        Friend Shared Function Match(family As String, bold As Boolean, italic As Boolean) As String
            Dim pat As IntPtr = FcPatternCreate()
            FcPatternAddString(pat, "family", family)
            FcPatternAddInteger(pat, "weight", If(bold, 200, 80))
            FcPatternAddInteger(pat, "slant", If(italic, 100, 0))
            FcPatternAddString(pat, "fontformat", "TrueType")
            FcConfigSubstitute(IntPtr.Zero, pat, 0)
            FcDefaultSubstitute(pat)
            Dim result As Integer
            Dim found As IntPtr = FcFontMatch(IntPtr.Zero, pat, result)
            FcPatternDestroy(pat)
            If found = IntPtr.Zero Then Throw New FileNotFoundException("No installed font matches '" & family & "'.")
            Try
                Dim s As IntPtr
                If FcPatternGetString(found, "file", 0, s) <> 0 Then Throw New FileNotFoundException("No installed font matches '" & family & "'.")
                Return Marshal.PtrToStringAnsi(s)
            Finally
                FcPatternDestroy(found)
            End Try
        End Function
    End Class

End Namespace
