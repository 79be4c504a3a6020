' Stand-in for Patagames Pdfium.Net: bookmarks (the document outline). Bookmarks are read through
' PDFium (FPDFBookmark_*, FPDFDest_GetDestPageIndex); new ones are written through PDFsharp's
' outlines, since PDFium's public API cannot add them.

Namespace Patagames.Pdf.Net

    Public Class PdfDestination
        Private ReadOnly _pageIndex As Integer

        Friend Sub New(pageIndex As Integer)
            _pageIndex = pageIndex
        End Sub

        ''' <summary>Zero-based index of the target page.</summary>
        Public ReadOnly Property PageIndex As Integer
            Get
                Return _pageIndex
            End Get
        End Property
    End Class

    Public Class PdfBookmark
        Private ReadOnly _doc As PdfDocument
        Private ReadOnly _handle As IntPtr                       ' a PDFium bookmark, or
        Friend ReadOnly Outline As PdfSharp.Pdf.PdfOutline       ' a PDFsharp outline item

        Friend Sub New(doc As PdfDocument, handle As IntPtr)
            _doc = doc
            _handle = handle
        End Sub

        Friend Sub New(doc As PdfDocument, outline As PdfSharp.Pdf.PdfOutline)
            _doc = doc
            Me.Outline = outline
        End Sub

        Public ReadOnly Property Title As String
            Get
                If Outline IsNot Nothing Then Return Outline.Title
                Dim h As IntPtr = _doc.EnsurePdfium()
                Dim n As ULong = Native.FPDFBookmark_GetTitle(_handle, Nothing, 0UL)
                If n <= 2UL Then Return ""
                Dim buf(CInt(n) - 1) As Byte
                Native.FPDFBookmark_GetTitle(_handle, buf, n)
                Return Native.Utf16(buf, CLng(n))
            End Get
        End Property

        ''' <summary>The target page, or Nothing when the bookmark leads to no page.</summary>
        Public ReadOnly Property Destination As PdfDestination
            Get
                If Outline IsNot Nothing Then
                    Dim pages As PdfSharp.Pdf.PdfPages = _doc.EnsureSharp().Pages
                    For i As Integer = 0 To pages.Count - 1
                        If pages(i) Is Outline.DestinationPage Then Return New PdfDestination(i)
                    Next
                    Return Nothing
                End If
                Dim doc As IntPtr = _doc.EnsurePdfium()
                Dim dest As IntPtr = Native.FPDFBookmark_GetDest(doc, _handle)
                If dest = IntPtr.Zero Then
                    Dim action As IntPtr = Native.FPDFBookmark_GetAction(_handle)
                    If action <> IntPtr.Zero Then dest = Native.FPDFAction_GetDest(doc, action)
                End If
                If dest = IntPtr.Zero Then Return Nothing
                Dim index As Integer = Native.FPDFDest_GetDestPageIndex(doc, dest)
                Return If(index < 0, Nothing, New PdfDestination(index))
            End Get
        End Property

        Public ReadOnly Property Childs As PdfBookmarkCollections
            Get
                Return New PdfBookmarkCollections(_doc, Me)
            End Get
        End Property

        Friend ReadOnly Property PdfiumHandle As IntPtr
            Get
                Return _handle
            End Get
        End Property
    End Class

    ''' <summary>The top-level bookmarks of a document, or the children of a bookmark.</summary>
    Public Class PdfBookmarkCollections
        Implements IEnumerable(Of PdfBookmark)

        Private ReadOnly _doc As PdfDocument
        Private ReadOnly _parent As PdfBookmark

        Friend Sub New(doc As PdfDocument, parent As PdfBookmark)
            _doc = doc
            _parent = parent
        End Sub

        ' PDFsharp's list when it holds the current state, else Nothing (then PDFium is read).
        Private Function SharpList() As PdfSharp.Pdf.PdfOutlineCollection
            If _parent IsNot Nothing Then Return If(_parent.Outline Is Nothing, Nothing, _parent.Outline.Outlines)
            Return If(_doc.SharpIsCurrent, _doc.EnsureSharp().Outlines, Nothing)
        End Function

        Private Iterator Function PdfiumItems() As IEnumerable(Of PdfBookmark)
            Dim doc As IntPtr = _doc.EnsurePdfium()
            Dim h As IntPtr = Native.FPDFBookmark_GetFirstChild(doc, If(_parent Is Nothing, IntPtr.Zero, _parent.PdfiumHandle))
            While h <> IntPtr.Zero
                Yield New PdfBookmark(_doc, h)
                h = Native.FPDFBookmark_GetNextSibling(doc, h)
            End While
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Dim list As PdfSharp.Pdf.PdfOutlineCollection = SharpList()
                Return If(list Is Nothing, PdfiumItems().Count(), list.Count)
            End Get
        End Property

        ''' <summary>Adds a bookmark that leads to page, at index, and returns it.</summary>
        Public Function InsertAt(index As Integer, title As String, page As PdfPage) As PdfBookmark
            Dim list As PdfSharp.Pdf.PdfOutlineCollection = SharpList()
            If list Is Nothing Then
                ' In this stub a bookmark read through PDFium cannot take children, so InsertAt on
                ' its Childs throws NotSupportedException; Pdfium.Net inserts under any bookmark.
                If _parent IsNot Nothing Then Throw New NotSupportedException("Children can be added to new bookmarks only.")
                list = _doc.EnsureSharp().Outlines
            End If
            Dim outline As New PdfSharp.Pdf.PdfOutline(title, _doc.EnsureSharp().Pages(page.PageIndex))
            If index >= list.Count Then list.Add(outline) Else list.Insert(Math.Max(0, index), outline)
            _doc.MarkSharpChanged()
            Return New PdfBookmark(_doc, outline)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of PdfBookmark) Implements IEnumerable(Of PdfBookmark).GetEnumerator
            Dim list As PdfSharp.Pdf.PdfOutlineCollection = SharpList()
            If list Is Nothing Then Return PdfiumItems().GetEnumerator()
            Return list.Select(Function(o) New PdfBookmark(_doc, o)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
