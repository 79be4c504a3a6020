' Stand-in for Patagames Pdfium.Net: the calls into the real PDFium C API (libpdfium.so from the
' bblanchon.PDFium.Linux package, copied beside this assembly) that the stand-in classes hand on to,
' and small helpers for PDFium's file-write and file-access callbacks.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Patagames.Pdf

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure NativeMatrix
        Public a As Single
        Public b As Single
        Public c As Single
        Public d As Single
        Public e As Single
        Public f As Single
    End Structure

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Friend Delegate Function WriteBlockProc(pThis As IntPtr, data As IntPtr, size As ULong) As Integer

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Friend Delegate Function GetBlockProc(param As IntPtr, position As ULong, buf As IntPtr, size As ULong) As Integer

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure FileWrite
        Public version As Integer
        Public writeBlock As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure FileAccess
        Public fileLen As ULong
        Public getBlock As IntPtr
        Public param As IntPtr
    End Structure

    Friend NotInheritable Class Native
        Private Const Dll As String = "pdfium"
        Private Const CC As CallingConvention = CallingConvention.Cdecl

        ' fpdfview.h
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDF_InitLibrary()
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDF_DestroyLibrary()
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_LoadMemDocument64(data As IntPtr, size As UIntPtr, password As String) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_CreateNewDocument() As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDF_CloseDocument(doc As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_GetLastError() As ULong
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_GetPageCount(doc As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_LoadPage(doc As IntPtr, index As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDF_ClosePage(page As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_GetPageWidthF(page As IntPtr) As Single
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_GetPageHeightF(page As IntPtr) As Single
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_GetFileVersion(doc As IntPtr, ByRef version As Integer) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_GetMetaText(doc As IntPtr, tag As String, buffer As Byte(), buflen As ULong) As ULong
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBitmap_Create(width As Integer, height As Integer, alpha As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBitmap_CreateEx(width As Integer, height As Integer, format As Integer, firstScan As IntPtr, stride As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBitmap_FillRect(bitmap As IntPtr, left As Integer, top As Integer, width As Integer, height As Integer, color As ULong) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBitmap_GetBuffer(bitmap As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBitmap_GetStride(bitmap As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFBitmap_Destroy(bitmap As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDF_RenderPageBitmap(bitmap As IntPtr, page As IntPtr, x As Integer, y As Integer, w As Integer, h As Integer, rotate As Integer, flags As Integer)
        End Sub

        ' fpdf_formfill.h
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFDOC_InitFormFillEnvironment(doc As IntPtr, formInfo As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFDOC_ExitFormFillEnvironment(form As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FORM_OnAfterLoadPage(page As IntPtr, form As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FORM_OnBeforeClosePage(page As IntPtr, form As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDF_FFLDraw(form As IntPtr, bitmap As IntPtr, page As IntPtr, x As Integer, y As Integer, w As Integer, h As Integer, rotate As Integer, flags As Integer)
        End Sub

        ' fpdf_edit.h, fpdf_ppo.h, fpdf_save.h, fpdf_transformpage.h
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_New(doc As IntPtr, index As Integer, width As Double, height As Double) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPage_Delete(doc As IntPtr, index As Integer)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_ImportPages(dest As IntPtr, src As IntPtr, range As String, index As Integer) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDF_SaveWithVersion(doc As IntPtr, ByRef fileWrite As FileWrite, flags As ULong, version As Integer) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetRotation(page As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPage_SetRotation(page As IntPtr, rotate As Integer)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetMediaBox(page As IntPtr, ByRef l As Single, ByRef b As Single, ByRef r As Single, ByRef t As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetCropBox(page As IntPtr, ByRef l As Single, ByRef b As Single, ByRef r As Single, ByRef t As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPage_SetMediaBox(page As IntPtr, l As Single, b As Single, r As Single, t As Single)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPage_SetCropBox(page As IntPtr, l As Single, b As Single, r As Single, t As Single)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_CountObjects(page As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetObject(page As IntPtr, index As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPage_InsertObject(page As IntPtr, obj As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_InsertObjectAtIndex(page As IntPtr, obj As IntPtr, index As UIntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_RemoveObject(page As IntPtr, obj As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GenerateContent(page As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPageObj_Destroy(obj As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_GetType(obj As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPageObj_Transform(obj As IntPtr, a As Double, b As Double, c As Double, d As Double, e As Double, f As Double)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_GetMatrix(obj As IntPtr, ByRef m As NativeMatrix) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_SetMatrix(obj As IntPtr, ByRef m As NativeMatrix) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_GetBounds(obj As IntPtr, ByRef l As Single, ByRef b As Single, ByRef r As Single, ByRef t As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_SetFillColor(obj As IntPtr, r As UInteger, g As UInteger, b As UInteger, a As UInteger) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_GetFillColor(obj As IntPtr, ByRef r As UInteger, ByRef g As UInteger, ByRef b As UInteger, ByRef a As UInteger) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_SetStrokeColor(obj As IntPtr, r As UInteger, g As UInteger, b As UInteger, a As UInteger) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_GetStrokeColor(obj As IntPtr, ByRef r As UInteger, ByRef g As UInteger, ByRef b As UInteger, ByRef a As UInteger) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_SetStrokeWidth(obj As IntPtr, width As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_GetStrokeWidth(obj As IntPtr, ByRef width As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_NewImageObj(doc As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFImageObj_SetBitmap(pages As IntPtr, count As Integer, obj As IntPtr, bitmap As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFImageObj_GetBitmap(obj As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFImageObj_LoadJpegFileInline(pages As IntPtr, count As Integer, obj As IntPtr, fileAccess As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_CreateNewPath(x As Single, y As Single) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPath_MoveTo(path As IntPtr, x As Single, y As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPath_LineTo(path As IntPtr, x As Single, y As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPath_BezierTo(path As IntPtr, x1 As Single, y1 As Single, x2 As Single, y2 As Single, x3 As Single, y3 As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPath_Close(path As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPath_SetDrawMode(path As IntPtr, fillMode As Integer, stroke As Integer) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPageObj_CreateTextObj(doc As IntPtr, font As IntPtr, size As Single) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFText_SetText(obj As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> text As String) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFText_LoadFont(doc As IntPtr, data As Byte(), size As UInteger, fontType As Integer, cid As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFText_LoadStandardFont(doc As IntPtr, name As String) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFTextObj_GetFont(obj As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFTextObj_GetFontSize(obj As IntPtr, ByRef size As Single) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFTextObj_GetText(obj As IntPtr, textPage As IntPtr, buffer As Byte(), length As ULong) As ULong
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFTextObj_GetTextRenderMode(obj As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFTextObj_SetTextRenderMode(obj As IntPtr, mode As Integer) As Integer
        End Function

        ' fpdf_text.h
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFText_LoadPage(page As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFText_ClosePage(textPage As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFText_GetBoundedText(textPage As IntPtr, l As Double, t As Double, r As Double, b As Double, buffer As Byte(), buflen As Integer) As Integer
        End Function

        ' fpdf_doc.h
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBookmark_GetFirstChild(doc As IntPtr, bookmark As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBookmark_GetNextSibling(doc As IntPtr, bookmark As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBookmark_GetTitle(bookmark As IntPtr, buffer As Byte(), buflen As ULong) As ULong
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBookmark_GetDest(doc As IntPtr, bookmark As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFBookmark_GetAction(bookmark As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFAction_GetDest(doc As IntPtr, action As IntPtr) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFDest_GetDestPageIndex(doc As IntPtr, dest As IntPtr) As Integer
        End Function

        ' fpdf_annot.h
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetAnnotCount(page As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetAnnot(page As IntPtr, index As Integer) As IntPtr
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_GetAnnotIndex(page As IntPtr, annot As IntPtr) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Sub FPDFPage_CloseAnnot(annot As IntPtr)
        End Sub
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFPage_RemoveAnnot(page As IntPtr, index As Integer) As Integer
        End Function
        <DllImport(Dll, CallingConvention:=CC)> Friend Shared Function FPDFAnnot_GetFlags(annot As IntPtr) As Integer
        End Function

        ' Decodes a UTF-16LE buffer of which the first byteCount bytes hold a zero-terminated string.
        Friend Shared Function Utf16(buffer As Byte(), byteCount As Long) As String
            Dim n As Integer = CInt(Math.Min(byteCount, buffer.Length))
            Dim s As String = Text.Encoding.Unicode.GetString(buffer, 0, n - (n Mod 2))
            Dim z As Integer = s.IndexOf(ChrW(0))
            Return If(z >= 0, s.Substring(0, z), s)
        End Function

        ' Saves a document through FPDF_SaveWithVersion into a byte array.
        Friend Shared Function SaveToBytes(doc As IntPtr, flags As ULong, version As Integer) As Byte()
            Using ms As New MemoryStream()
                Dim proc As WriteBlockProc = Function(pThis As IntPtr, data As IntPtr, size As ULong) As Integer
                                                 Dim buf(CInt(size) - 1) As Byte
                                                 If size > 0 Then Marshal.Copy(data, buf, 0, CInt(size))
                                                 ms.Write(buf, 0, buf.Length)
                                                 Return 1
                                             End Function
                Dim fw As New FileWrite With {.version = 1, .writeBlock = Marshal.GetFunctionPointerForDelegate(proc)}
                Dim ok As Integer = FPDF_SaveWithVersion(doc, fw, flags, version)
                GC.KeepAlive(proc)
                If ok = 0 Then Throw New IOException("PDFium could not save the document.")
                Return ms.ToArray()
            End Using
        End Function

        ' Runs a PDFium call that reads from a byte array through FPDF_FILEACCESS.
        Friend Shared Function WithFileAccess(data As Byte(), action As Func(Of IntPtr, Integer)) As Integer
            Dim proc As GetBlockProc = Function(param As IntPtr, position As ULong, buf As IntPtr, size As ULong) As Integer
                                           If position + size > CULng(data.LongLength) Then Return 0
                                           Marshal.Copy(data, CInt(position), buf, CInt(size))
                                           Return 1
                                       End Function
            Dim fa As New FileAccess With {.fileLen = CULng(data.LongLength), .getBlock = Marshal.GetFunctionPointerForDelegate(proc)}
            Dim mem As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(FileAccess)))
            Try
                Marshal.StructureToPtr(fa, mem, False)
                Return action(mem)
            Finally
                Marshal.FreeHGlobal(mem)
                GC.KeepAlive(proc)
            End Try
        End Function
    End Class

End Namespace
