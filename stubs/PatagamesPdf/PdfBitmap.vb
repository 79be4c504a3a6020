' Stand-in for Patagames Pdfium.Net: PdfBitmap, a PDFium bitmap (FPDFBitmap_*) whose pixels are
' also shown as a System.Drawing image without copying. Pixels handed in from a GDI+ bitmap are
' copied at once; indexed ones (1 or 8 bits) are expanded through their palette to 24-bit BGR the
' first time PDFium needs them, since PDFium bitmaps hold no palette. A 24-bit image is a copy made
' after the last PDFium use (libgdiplus does not read 24-bit pixels from a foreign buffer).
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Patagames.Pdf.Enums

Namespace Patagames.Pdf.Net

    Public Class PdfBitmap
        Implements IDisposable

        ' PDFium's FPDFBitmap_* format numbers.
        Private Const FmtBGR As Integer = 2, FmtBGRx As Integer = 3, FmtBGRA As Integer = 4

        Private _handle As IntPtr
        Private _image As Bitmap
        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer
        Private ReadOnly _format As BitmapFormats
        Private _indexed As Byte()          ' rows of an indexed bitmap, waiting for the palette
        Private _indexedStride As Integer
        Private _palette As Integer()
        Private _version As Integer         ' counts the uses of Handle, after which PDFium may have drawn
        Private _imageVersion As Integer = -1

        ''' <summary>A 32-bit bitmap, with alpha (BGRA) or without (BGRx). The last argument is accepted and not used.</summary>
        Public Sub New(width As Integer, height As Integer, isAlpha As Boolean, Optional reserved As Boolean = False)
            Me.New(width, height, If(isAlpha, BitmapFormats.FXDIB_Argb, BitmapFormats.FXDIB_Rgb32))
        End Sub

        Public Sub New(width As Integer, height As Integer, format As BitmapFormats)
            PdfCommon.EnsureInit()
            _width = width
            _height = height
            _format = format
            Select Case format
                Case BitmapFormats.FXDIB_Rgb, BitmapFormats.FXDIB_Rgb32, BitmapFormats.FXDIB_Argb
                    _handle = Native.FPDFBitmap_CreateEx(width, height, PdfiumFormat(format), IntPtr.Zero, 0)
                    If _handle = IntPtr.Zero Then Throw New OutOfMemoryException("PDFium could not create a " & width & "x" & height & " bitmap.")
                Case BitmapFormats.FXDIB_1bppRgb, BitmapFormats.FXDIB_8bppRgb
                    _indexedStride = ((width * (format And 255) + 31) \ 32) * 4
                    _indexed = New Byte(_indexedStride * height - 1) {}
                Case Else
                    Throw New ArgumentException("Unsupported bitmap format " & format.ToString())
            End Select
        End Sub

        ''' <summary>A bitmap holding a copy of the pixels at scan0 (rows stride bytes apart, top row first).</summary>
        Public Sub New(width As Integer, height As Integer, format As BitmapFormats, scan0 As IntPtr, stride As Integer)
            Me.New(width, height, format)
            If _indexed IsNot Nothing Then
                Dim n As Integer = Math.Min(_indexedStride, Math.Abs(stride))
                For y As Integer = 0 To height - 1
                    Marshal.Copy(IntPtr.Add(scan0, y * stride), _indexed, y * _indexedStride, n)
                Next
            Else
                Dim dst As IntPtr = Native.FPDFBitmap_GetBuffer(_handle)
                Dim dstStride As Integer = Native.FPDFBitmap_GetStride(_handle)
                Dim row(Math.Min(dstStride, Math.Abs(stride)) - 1) As Byte
                For y As Integer = 0 To height - 1
                    Marshal.Copy(IntPtr.Add(scan0, y * stride), row, 0, row.Length)
                    Marshal.Copy(row, 0, IntPtr.Add(dst, y * dstStride), row.Length)
                Next
            End If
        End Sub

        Private Shared Function PdfiumFormat(format As BitmapFormats) As Integer
            Select Case format
                Case BitmapFormats.FXDIB_Rgb : Return FmtBGR
                Case BitmapFormats.FXDIB_Rgb32 : Return FmtBGRx
                Case Else : Return FmtBGRA
            End Select
        End Function

        ''' <summary>ARGB palette entries of an indexed bitmap.</summary>
        Public WriteOnly Property Palette As Integer()
            Set(value As Integer())
                _palette = value
            End Set
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return _width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return _height
            End Get
        End Property

        Public ReadOnly Property Handle As IntPtr
            Get
                _version += 1
                Return Ensure()
            End Get
        End Property

        Private Function Ensure() As IntPtr
            If _handle = IntPtr.Zero AndAlso _indexed IsNot Nothing Then ExpandIndexed()
            Return _handle
        End Function

        ' Turns the indexed rows into a 24-bit BGR PDFium bitmap (gray or black/white without a palette).
        Private Sub ExpandIndexed()
            Dim bpp As Integer = _format And 255
            Dim pal As Integer() = _palette
            If pal Is Nothing Then
                If bpp = 1 Then
                    pal = {&HFF000000, -1}
                Else
                    pal = Enumerable.Range(0, 256).Select(Function(i) &HFF000000 Or (i << 16) Or (i << 8) Or i).ToArray()
                End If
            End If
            _handle = Native.FPDFBitmap_CreateEx(_width, _height, FmtBGR, IntPtr.Zero, 0)
            If _handle = IntPtr.Zero Then Throw New OutOfMemoryException("PDFium could not create a bitmap.")
            Dim dst As IntPtr = Native.FPDFBitmap_GetBuffer(_handle)
            Dim dstStride As Integer = Native.FPDFBitmap_GetStride(_handle)
            Dim row(dstStride - 1) As Byte
            For y As Integer = 0 To _height - 1
                For x As Integer = 0 To _width - 1
                    Dim idx As Integer
                    If bpp = 1 Then
                        idx = (_indexed(y * _indexedStride + (x >> 3)) >> (7 - (x And 7))) And 1
                    Else
                        idx = _indexed(y * _indexedStride + x)
                    End If
                    Dim c As Integer = If(idx < pal.Length, pal(idx), 0)
                    row(x * 3) = CByte(c And 255)
                    row(x * 3 + 1) = CByte((c >> 8) And 255)
                    row(x * 3 + 2) = CByte((c >> 16) And 255)
                Next
                Marshal.Copy(row, 0, IntPtr.Add(dst, y * dstStride), dstStride)
            Next
            _indexed = Nothing
        End Sub

        Public Sub FillRect(left As Integer, top As Integer, width As Integer, height As Integer, color As FS_COLOR)
            Native.FPDFBitmap_FillRect(Handle, left, top, width, height, color.ToArgb())
        End Sub

        ''' <summary>The pixels as a GDI+ bitmap: 32-bit ones share PDFium's buffer, 24-bit ones are a copy.</summary>
        Public ReadOnly Property Image As Image
            Get
                Dim h As IntPtr = Ensure()
                Dim buffer As IntPtr = Native.FPDFBitmap_GetBuffer(h)
                Dim stride As Integer = Native.FPDFBitmap_GetStride(h)
                If _format = BitmapFormats.FXDIB_Argb OrElse _format = BitmapFormats.FXDIB_Rgb32 Then
                    If _image Is Nothing Then
                        Dim pf As PixelFormat = If(_format = BitmapFormats.FXDIB_Argb, PixelFormat.Format32bppArgb, PixelFormat.Format32bppRgb)
                        _image = New Bitmap(_width, _height, stride, pf, buffer)
                    End If
                ElseIf _image Is Nothing OrElse _imageVersion <> _version Then
                    If _image IsNot Nothing Then _image.Dispose()
                    _image = New Bitmap(_width, _height, PixelFormat.Format24bppRgb)
                    Dim bd As BitmapData = _image.LockBits(New Rectangle(0, 0, _width, _height), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
                    Dim row(_width * 3 - 1) As Byte
                    For y As Integer = 0 To _height - 1
                        Marshal.Copy(IntPtr.Add(buffer, y * stride), row, 0, row.Length)
                        Marshal.Copy(row, 0, IntPtr.Add(bd.Scan0, y * bd.Stride), row.Length)
                    Next
                    _image.UnlockBits(bd)
                    _imageVersion = _version
                End If
                Return _image
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If _image IsNot Nothing Then _image.Dispose()
            _image = Nothing
            If _handle <> IntPtr.Zero Then Native.FPDFBitmap_Destroy(_handle)
            _handle = IntPtr.Zero
        End Sub
    End Class

End Namespace
