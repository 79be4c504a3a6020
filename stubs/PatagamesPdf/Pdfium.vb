' Stand-in for Patagames Pdfium.Net: class Patagames.Pdf.Pdfium, the flat calls that 006_CaldaZa
' makes on page and object handles. Most hand straight on to the PDFium function of the same name;
' FPDF_GenerateContentToStream writes a content stream for a free list of page objects by letting
' PDFium generate a scratch page from them and copying that page's content and resources (through
' PDFsharp) into the target stream.
Imports System.IO
Imports Patagames.Pdf.Net
Imports Patagames.Pdf.Net.BasicTypes

Namespace Patagames.Pdf

    Public NotInheritable Class Pdfium

        ''' <summary>Progress callback: return False to stop.</summary>
        Public Delegate Function GenerateContentCallback(userData As IntPtr, current As Integer, total As Integer) As Boolean

        ''' <summary>Writes the page objects into the page content; the callback (may be Nothing) is asked once before.</summary>
        Public Shared Function FPDFPage_GenerateContentEx(page As IntPtr, reserved As IntPtr, callback As GenerateContentCallback, userData As IntPtr) As Boolean
            If callback IsNot Nothing AndAlso Not callback(userData, 0, Native.FPDFPage_CountObjects(page)) Then Return False
            Return Native.FPDFPage_GenerateContent(page) <> 0
        End Function

        ''' <summary>The object's bounds, mapped through matrix when one is given.</summary>
        Public Shared Function FPDFPageObj_GetBBox(pageObject As IntPtr, matrix As FS_MATRIX, ByRef left As Single, ByRef bottom As Single, ByRef right As Single, ByRef top As Single) As Boolean
            If Native.FPDFPageObj_GetBounds(pageObject, left, bottom, right, top) = 0 Then Return False
            If matrix IsNot Nothing Then
                Dim xs As New List(Of Single)
                Dim ys As New List(Of Single)
                For Each p As Single() In {New Single() {left, bottom}, New Single() {left, top}, New Single() {right, bottom}, New Single() {right, top}}
                    xs.Add(matrix.a * p(0) + matrix.c * p(1) + matrix.e)
                    ys.Add(matrix.b * p(0) + matrix.d * p(1) + matrix.f)
                Next
                left = xs.Min() : right = xs.Max() : bottom = ys.Min() : top = ys.Max()
            End If
            Return True
        End Function

        Public Shared Function FPDFPageObj_SetLineWidth(pageObject As IntPtr, width As Single) As Boolean
            Return Native.FPDFPageObj_SetStrokeWidth(pageObject, width) <> 0
        End Function

        Public Shared Sub FPDFPage_SetCropBox(page As IntPtr, left As Single, bottom As Single, right As Single, top As Single)
            Native.FPDFPage_SetCropBox(page, left, bottom, right, top)
        End Sub

        Public Shared Sub FPDFPage_SetMediaBox(page As IntPtr, left As Single, bottom As Single, right As Single, top As Single)
            Native.FPDFPage_SetMediaBox(page, left, bottom, right, top)
        End Sub

        Public Shared Function FPDFPage_GetCropBox(page As IntPtr, ByRef left As Single, ByRef bottom As Single, ByRef right As Single, ByRef top As Single) As Boolean
            Return Native.FPDFPage_GetCropBox(page, left, bottom, right, top) <> 0
        End Function

        Public Shared Function FPDFPage_GetMediaBox(page As IntPtr, ByRef left As Single, ByRef bottom As Single, ByRef right As Single, ByRef top As Single) As Boolean
            Return Native.FPDFPage_GetMediaBox(page, left, bottom, right, top) <> 0
        End Function

        ''' <summary>
        ''' Fills stream (a PdfTypeStream handle) with content drawing the objects of pageObjects (a
        ''' free PdfPageObjectsCollection handle) and gives it the resources that content uses.
        ''' </summary>
        Public Shared Function FPDF_GenerateContentToStream(document As IntPtr, pageObjects As IntPtr, stream As IntPtr, reserved As IntPtr) As Boolean
            Dim doc As PdfDocument = PdfDocument.FromHandle(document)
            Dim objects As PdfPageObjectsCollection = TryCast(HandleTable.Lookup(pageObjects), PdfPageObjectsCollection)
            Dim target As PdfSharp.Pdf.PdfDictionary = TryCast(HandleTable.Lookup(stream), PdfSharp.Pdf.PdfDictionary)
            If doc Is Nothing OrElse objects Is Nothing OrElse objects.Items Is Nothing OrElse target Is Nothing Then Return False
            Dim sharp As PdfSharp.Pdf.PdfDocument = doc.EnsureSharp()

            ' The objects were made in this PDFium document, so the scratch page is made there too,
            ' as it is (without loading PDFsharp's changes), and removed again.
            Dim index As Integer = Native.FPDF_GetPageCount(document)
            Dim page As IntPtr = Native.FPDFPage_New(document, index, 612, 792)
            If page = IntPtr.Zero Then Return False
            Dim data As Byte()
            Try
                For Each o As PdfPageObject In objects.Items
                    Native.FPDFPage_InsertObject(page, o.Handle)
                Next
                Native.FPDFPage_GenerateContent(page)
                For Each o As PdfPageObject In objects.Items
                    Native.FPDFPage_RemoveObject(page, o.Handle)
                Next
                Native.FPDF_ClosePage(page)
                data = Native.SaveToBytes(document, 2UL Or 4UL, 0)
            Finally
                Native.FPDFPage_Delete(document, index)
            End Try

            Using scratch As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(New MemoryStream(data), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                Dim imported As PdfSharp.Pdf.PdfPage = sharp.Pages.Add(scratch.Pages(index))
                Using content As New MemoryStream()
                    For Each part As PdfSharp.Pdf.Advanced.PdfContent In imported.Contents
                        Dim bytes As Byte() = If(part.Stream.UnfilteredValue, part.Stream.Value)
                        content.Write(bytes, 0, bytes.Length)
                        content.WriteByte(10)
                    Next
                    If target.Stream Is Nothing Then target.CreateStream(content.ToArray()) Else target.Stream.Value = content.ToArray()
                End Using
                target.Elements.Remove("/Filter")
                target.Elements.Remove("/DecodeParms")
                target.Elements("/Resources") = imported.Elements("/Resources")
                sharp.Pages.Remove(imported)
            End Using
            doc.MarkSharpChanged()
            Return True
        End Function
    End Class

End Namespace
