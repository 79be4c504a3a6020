' Stand-in for Patagames Pdfium.Net: the annotations of a page (namespace
' Patagames.Pdf.Net.Annotations), read and removed through PDFium (FPDFPage_GetAnnot,
' FPDFAnnot_GetFlags, FPDFPage_RemoveAnnot).
Imports Patagames.Pdf.Enums

Namespace Patagames.Pdf.Net.Annotations

    Public Class PdfAnnotation
        Friend ReadOnly Handle As IntPtr

        Friend Sub New(handle As IntPtr)
            Me.Handle = handle
        End Sub

        ''' <summary>The annotation flags (F entry) as in the PDF reference.</summary>
        Public ReadOnly Property Flags As AnnotationFlags
            Get
                Return CType(Native.FPDFAnnot_GetFlags(Handle), AnnotationFlags)
            End Get
        End Property
    End Class

    Public Class PdfAnnotationCollection
        Implements IEnumerable(Of PdfAnnotation)

        Private ReadOnly _page As PdfPage

        Friend Sub New(page As PdfPage)
            _page = page
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Native.FPDFPage_GetAnnotCount(_page.Loaded())
            End Get
        End Property

        Public Sub Remove(annotation As PdfAnnotation)
            Dim page As IntPtr = _page.Loaded()
            Dim index As Integer = Native.FPDFPage_GetAnnotIndex(page, annotation.Handle)
            If index < 0 Then Return
            Native.FPDFPage_RemoveAnnot(page, index)
            Native.FPDFPage_CloseAnnot(annotation.Handle)
            _page.Changed()
        End Sub

        Public Iterator Function GetEnumerator() As IEnumerator(Of PdfAnnotation) Implements IEnumerable(Of PdfAnnotation).GetEnumerator
            Dim page As IntPtr = _page.Loaded()
            Dim n As Integer = Native.FPDFPage_GetAnnotCount(page)
            For i As Integer = 0 To n - 1
                Yield New PdfAnnotation(Native.FPDFPage_GetAnnot(page, i))
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
