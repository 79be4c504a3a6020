' Stand-in for Patagames Pdfium.Net: PdfPageCollection, PdfPage and PdfText, handing on to PDFium
' (page loading, sizes, boxes, rotation, rendering, content generation, text extraction). A page
' object stays usable after Dispose: it loads its PDFium page again when next used.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net.Annotations
Imports Patagames.Pdf.Net.BasicTypes

Namespace Patagames.Pdf.Net

    Public Class PdfPageCollection
        Implements IEnumerable(Of PdfPage)

        Private ReadOnly _doc As PdfDocument

        Friend Sub New(doc As PdfDocument)
            _doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                If _doc.SharpIsCurrent Then Return _doc.EnsureSharp().Pages.Count
                Return Native.FPDF_GetPageCount(_doc.EnsurePdfium())
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PdfPage
            Get
                If index < 0 OrElse index >= Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                For Each p As PdfPage In _doc.LivePages
                    If p.PageIndex = index Then Return p
                Next
                Dim page As New PdfPage(_doc, index, IntPtr.Zero)
                _doc.LivePages.Add(page)
                Return page
            End Get
        End Property

        Public Function IndexOf(page As PdfPage) As Integer
            Return If(page IsNot Nothing AndAlso page.Document Is _doc, page.PageIndex, -1)
        End Function

        ''' <summary>Adds an empty page of the given size (points) at index and returns it.</summary>
        Public Function InsertPageAt(index As Integer, width As Double, height As Double) As PdfPage
            Dim h As IntPtr = Native.FPDFPage_New(_doc.EnsurePdfium(), index, width, height)
            If h = IntPtr.Zero Then Throw New InvalidOperationException("PDFium could not add a page.")
            Shift(index, 1)
            Dim page As New PdfPage(_doc, index, h)
            _doc.LivePages.Add(page)
            _doc.MarkPdfiumChanged()
            Return page
        End Function

        Public Sub DeleteAt(index As Integer)
            Dim h As IntPtr = _doc.EnsurePdfium()
            For Each p As PdfPage In _doc.LivePages.ToArray()
                If p.PageIndex = index Then
                    p.ReleaseHandle()
                    p.Detach()
                    _doc.LivePages.Remove(p)
                End If
            Next
            Native.FPDFPage_Delete(h, index)
            Shift(index + 1, -1)
            _doc.MarkPdfiumChanged()
        End Sub

        ''' <summary>Copies pages of source (range like "1,3,5-7", 1-based; Nothing for all) to index.</summary>
        Public Sub ImportPages(source As PdfDocument, pageRange As String, index As Integer)
            Dim src As IntPtr = source.EnsurePdfium()
            Dim dst As IntPtr = _doc.EnsurePdfium()
            Dim before As Integer = Native.FPDF_GetPageCount(dst)
            If Native.FPDF_ImportPages(dst, src, If(String.IsNullOrEmpty(pageRange), Nothing, pageRange), index) = 0 Then
                Throw New InvalidOperationException("PDFium could not import the pages '" & pageRange & "'.")
            End If
            Shift(index, Native.FPDF_GetPageCount(dst) - before)
            _doc.MarkPdfiumChanged()
        End Sub

        Private Sub Shift(fromIndex As Integer, delta As Integer)
            For Each p As PdfPage In _doc.LivePages
                If p.PageIndex >= fromIndex Then p.PageIndex += delta
            Next
        End Sub

        Public Iterator Function GetEnumerator() As IEnumerator(Of PdfPage) Implements IEnumerable(Of PdfPage).GetEnumerator
            Dim i As Integer = 0
            While i < Count
                Yield Item(i)
                i += 1
            End While
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class PdfPage
        Implements IDisposable

        Private ReadOnly _doc As PdfDocument
        Private _handle As IntPtr
        Private ReadOnly _textPages As New List(Of IntPtr)
        Private _index As Integer

        ''' <summary>Zero-based position in the document; -1 once the page was deleted.</summary>
        Public Property PageIndex As Integer
            Get
                Return _index
            End Get
            Friend Set(value As Integer)
                _index = value
            End Set
        End Property

        Friend Sub New(doc As PdfDocument, index As Integer, handle As IntPtr)
            _doc = doc
            PageIndex = index
            _handle = handle
            If handle <> IntPtr.Zero AndAlso doc.FormHandle <> IntPtr.Zero Then Native.FORM_OnAfterLoadPage(handle, doc.FormHandle)
        End Sub

        Public ReadOnly Property Document As PdfDocument
            Get
                Return _doc
            End Get
        End Property

        ''' <summary>The PDFium page handle; the caller may change the page through it.</summary>
        Public ReadOnly Property Handle As IntPtr
            Get
                Dim h As IntPtr = Loaded()
                Changed()
                Return h
            End Get
        End Property

        Friend Function Loaded() As IntPtr
            Dim docHandle As IntPtr = _doc.EnsurePdfium()
            If PageIndex < 0 Then Throw New InvalidOperationException("The page was deleted.")
            If _handle = IntPtr.Zero Then
                _handle = Native.FPDF_LoadPage(docHandle, PageIndex)
                If _handle = IntPtr.Zero Then Throw New InvalidOperationException("PDFium could not load page " & PageIndex.ToString() & ".")
                If _doc.FormHandle <> IntPtr.Zero Then Native.FORM_OnAfterLoadPage(_handle, _doc.FormHandle)
            End If
            Return _handle
        End Function

        Friend Sub Changed()
            _doc.MarkPdfiumChanged()
            CloseSharedText()
        End Sub

        Private _sharedText As IntPtr

        ''' <summary>A text page kept until the page changes (PDFium's text pages go stale when objects change).</summary>
        Friend Function SharedTextPage() As IntPtr
            If _sharedText = IntPtr.Zero Then _sharedText = Native.FPDFText_LoadPage(Loaded())
            Return _sharedText
        End Function

        Private Sub CloseSharedText()
            If _sharedText <> IntPtr.Zero Then Native.FPDFText_ClosePage(_sharedText)
            _sharedText = IntPtr.Zero
        End Sub

        Friend Sub ReleaseHandle()
            CloseSharedText()
            For Each t As IntPtr In _textPages
                Native.FPDFText_ClosePage(t)
            Next
            _textPages.Clear()
            If _handle <> IntPtr.Zero Then
                If _doc.FormHandle <> IntPtr.Zero Then Native.FORM_OnBeforeClosePage(_handle, _doc.FormHandle)
                Native.FPDF_ClosePage(_handle)
            End If
            _handle = IntPtr.Zero
        End Sub

        Friend Sub Detach()
            PageIndex = -1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ReleaseHandle()
        End Sub

#Region "Size and boxes"
        ''' <summary>Width in points as displayed, i.e. after the page's rotation.</summary>
        Public ReadOnly Property Width As Single
            Get
                Return Native.FPDF_GetPageWidthF(Loaded())
            End Get
        End Property

        Public ReadOnly Property Height As Single
            Get
                Return Native.FPDF_GetPageHeightF(Loaded())
            End Get
        End Property

        Public Property Rotation As PageRotate
            Get
                Return CType(Native.FPDFPage_GetRotation(Loaded()), PageRotate)
            End Get
            Set(value As PageRotate)
                Native.FPDFPage_SetRotation(Loaded(), ((CInt(value) Mod 4) + 4) Mod 4)
                Changed()
            End Set
        End Property

        Public Property MediaBox As FS_RECTF
            Get
                Dim l, b, r, t As Single
                Native.FPDFPage_GetMediaBox(Loaded(), l, b, r, t)
                Return New FS_RECTF(l, t, r, b)
            End Get
            Set(value As FS_RECTF)
                Native.FPDFPage_SetMediaBox(Loaded(), value.left, value.bottom, value.right, value.top)
                Changed()
            End Set
        End Property

        Public Property CropBox As FS_RECTF
            Get
                Dim l, b, r, t As Single
                If Native.FPDFPage_GetCropBox(Loaded(), l, b, r, t) = 0 Then Return MediaBox
                Return New FS_RECTF(l, t, r, b)
            End Get
            Set(value As FS_RECTF)
                Native.FPDFPage_SetCropBox(Loaded(), value.left, value.bottom, value.right, value.top)
                Changed()
            End Set
        End Property
#End Region

#Region "Contents"
        Public ReadOnly Property PageObjects As PdfPageObjectsCollection
            Get
                Return New PdfPageObjectsCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Annots As PdfAnnotationCollection
            Get
                Return New PdfAnnotationCollection(Me)
            End Get
        End Property

        ''' <summary>The page dictionary (through PDFsharp).</summary>
        Public ReadOnly Property Dictionary As PdfTypeDictionary
            Get
                If PageIndex < 0 Then Throw New InvalidOperationException("The page was deleted.")
                Return New PdfTypeDictionary(_doc.EnsureSharp().Pages(PageIndex), _doc)
            End Get
        End Property

        Public ReadOnly Property Text As PdfText
            Get
                Dim t As IntPtr = Native.FPDFText_LoadPage(Loaded())
                _textPages.Add(t)
                Return New PdfText(t)
            End Get
        End Property

        ''' <summary>Writes the page objects into the page's content stream.</summary>
        Public Function GenerateContent(Optional reserved As Boolean = False) As Boolean
            Dim ok As Boolean = Native.FPDFPage_GenerateContent(Loaded()) <> 0
            Changed()
            Return ok
        End Function
#End Region

#Region "Rendering"
        Public Sub Render(bitmap As PdfBitmap, x As Integer, y As Integer, width As Integer, height As Integer, rotate As PageRotate, flags As RenderFlags)
            Native.FPDF_RenderPageBitmap(bitmap.Handle, Loaded(), x, y, width, height, CInt(rotate), CInt(flags))
        End Sub

        ''' <summary>Draws the form fields (PDFium's form-fill layer) over a rendered page.</summary>
        Public Sub RenderForms(bitmap As PdfBitmap, x As Integer, y As Integer, width As Integer, height As Integer, rotate As PageRotate, flags As RenderFlags)
            Dim h As IntPtr = Loaded()
            If _doc.FormHandle <> IntPtr.Zero Then Native.FPDF_FFLDraw(_doc.FormHandle, bitmap.Handle, h, x, y, width, height, CInt(rotate), CInt(flags))
        End Sub

        Public Sub RenderEx(bitmap As PdfBitmap, x As Integer, y As Integer, width As Integer, height As Integer, rotate As PageRotate, flags As RenderFlags)
            Render(bitmap, x, y, width, height, rotate, flags)
            RenderForms(bitmap, x, y, width, height, rotate, flags)
        End Sub

        ''' <summary>
        ''' Renders into a transparent bitmap of the target size and draws it on the Graphics. The
        ''' rectangle is in device pixels, as on the device context: the Graphics' unit, transform
        ''' and clip do not apply.
        ''' </summary>
        Public Sub Render(graphics As Graphics, x As Integer, y As Integer, width As Integer, height As Integer, rotate As PageRotate, flags As RenderFlags)
            If width <= 0 OrElse height <= 0 Then Return
            Using bmp As New PdfBitmap(width, height, True)
                bmp.FillRect(0, 0, width, height, FS_COLOR.Transparent)
                RenderEx(bmp, 0, 0, width, height, rotate, flags)
                Dim state As Drawing2D.GraphicsState = graphics.Save()
                graphics.PageUnit = GraphicsUnit.Pixel
                graphics.PageScale = 1
                graphics.ResetTransform()
                graphics.ResetClip()
                graphics.DrawImage(bmp.Image, New Rectangle(x, y, width, height))
                graphics.Restore(state)
            End Using
        End Sub

        Public Sub Render(graphics As Graphics, location As Point, size As Size, rotate As PageRotate, flags As RenderFlags)
            Render(graphics, location.X, location.Y, size.Width, size.Height, rotate, flags)
        End Sub
#End Region
    End Class

    Public Class PdfText
        Private ReadOnly _textPage As IntPtr

        Friend Sub New(textPage As IntPtr)
            _textPage = textPage
        End Sub

        ''' <summary>The text of the characters inside the rectangle (page coordinates, either edge order).</summary>
        Public Function GetBoundedText(left As Double, top As Double, right As Double, bottom As Double) As String
            Dim n As Integer = Native.FPDFText_GetBoundedText(_textPage, left, top, right, bottom, Nothing, 0)
            If n <= 0 Then Return ""
            Dim buf(n * 2 + 1) As Byte
            n = Native.FPDFText_GetBoundedText(_textPage, left, top, right, bottom, buf, n)
            Return Native.Utf16(buf, CLng(n) * 2)
        End Function
    End Class

End Namespace
