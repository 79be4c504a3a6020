' Shared helper of the PDFsharp-based stand-ins (ABCpdf, EO.Pdf, Aspose.Words, Aspose.Cells,
' WW.Cad): it is no vendor's API. Each of those projects links this one file and keeps its types
' Friend. It gives PDFsharp fonts from the machine's TrueType files, turns HTML into plain text,
' lays out text, images and rules in pages, and paints such pages into a PDF document or onto a
' System.Drawing surface (printing).
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

''' <summary>Font resolver that serves the TrueType files of this machine to PDFsharp.</summary>
Friend NotInheritable Class StandInFonts
    Implements IFontResolver

    Private Shared ReadOnly s_lock As New Object
    Private Shared s_files As Dictionary(Of String, String) = Nothing
    Private Shared ReadOnly s_data As New Dictionary(Of String, Byte())

    ''' <summary>Sets this resolver unless PDFsharp already has one (another stand-in's).</summary>
    Public Shared Sub Ensure()
        SyncLock s_lock
            If GlobalFontSettings.FontResolver Is Nothing Then
                GlobalFontSettings.FontResolver = New StandInFonts()
            End If
        End SyncLock
    End Sub

    Private Shared Function Norm(s As String) As String
        Return New String(s.ToLowerInvariant().Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
    End Function

    Private Shared Function Files() As Dictionary(Of String, String)
        SyncLock s_lock
            If s_files Is Nothing Then
                s_files = New Dictionary(Of String, String)
                Dim home As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                Dim dirs As New List(Of String) From {
                    Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts", "/usr/local/share/fonts",
                    Path.Combine(home, ".fonts"), Path.Combine(home, ".local/share/fonts")}
                For Each d As String In dirs
                    If String.IsNullOrEmpty(d) OrElse Not Directory.Exists(d) Then Continue For
                    For Each f As String In Directory.GetFiles(d, "*.ttf", SearchOption.AllDirectories)
                        Dim key As String = Path.GetFileNameWithoutExtension(f).ToLowerInvariant()
                        If Not s_files.ContainsKey(key) Then s_files.Add(key, f)
                    Next
                Next
            End If
            Return s_files
        End SyncLock
    End Function

    ' Finds "family[-style]" among the file names; style is "", "bold", "italic" or "bolditalic".
    Private Shared Function Find(family As String, bold As Boolean, italic As Boolean) As String
        Dim fam As String = Norm(family)
        Dim best As String = Nothing
        For Each kv In Files()
            Dim parts() As String = kv.Key.Split("-"c)
            If Norm(parts(0)) <> fam Then Continue For
            Dim style As String = If(parts.Length > 1, Norm(String.Join("", parts.Skip(1))), "")
            Dim isBold As Boolean = style.Contains("bold")
            Dim isItalic As Boolean = style.Contains("italic") OrElse style.Contains("oblique")
            Dim isPlain As Boolean = style = "" OrElse style = "regular" OrElse style = "book" OrElse style = "r"
            If isBold = bold AndAlso isItalic = italic AndAlso (isBold OrElse isItalic OrElse isPlain) Then Return kv.Value
            If best Is Nothing AndAlso isPlain Then best = kv.Value
        Next
        Return best
    End Function

    Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        For Each fam As String In New String() {familyName, "DejaVu Sans", "Liberation Sans", "Arial", "FreeSans"}
            If String.IsNullOrEmpty(fam) Then Continue For
            Dim exact As String = Find(fam, isBold, isItalic)
            Dim plain As String = Find(fam, False, False)
            If exact IsNot Nothing AndAlso (Path.GetFileName(exact) <> Path.GetFileName(plain) OrElse Not (isBold OrElse isItalic)) Then
                Return New FontResolverInfo(exact)
            End If
            If plain IsNot Nothing Then Return New FontResolverInfo(plain, isBold, isItalic)
        Next
        Dim any As String = Files().Values.FirstOrDefault()
        Return If(any Is Nothing, Nothing, New FontResolverInfo(any, isBold, isItalic))
    End Function

    Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
        SyncLock s_lock
            Dim b As Byte() = Nothing
            If Not s_data.TryGetValue(faceName, b) Then
                b = File.ReadAllBytes(faceName)
                s_data.Add(faceName, b)
            End If
            Return b
        End SyncLock
    End Function
End Class

''' <summary>What one laid-out page holds; coordinates in points from the top-left corner.</summary>
Friend Class StandInItem
    Public Kind As String ' "text", "image", "line" or "rect"
    Public X As Double, Y As Double, W As Double, H As Double
    Public Text As String
    Public FontName As String = "Arial"
    Public FontSize As Double = 10
    Public Bold As Boolean
    Public Color As Color = Color.Black
    Public Image As Image
End Class

Friend Class StandInPage
    Public Width As Double = 595
    Public Height As Double = 842
    Public Items As New List(Of StandInItem)
End Class

''' <summary>One block of a flowing document: a paragraph, an image, a rule or a page break.</summary>
Friend Class StandInBlock
    Public Kind As String = "text" ' "text", "image", "rule", "break"
    Public Text As String = ""
    Public FontName As String = "Arial"
    Public FontSize As Double = 10
    Public Bold As Boolean
    Public Color As Color = Color.Black
    Public Align As Integer ' 0 left, 1 centre, 2 right
    Public Image As Image
    Public W As Double, H As Double
End Class

Friend Module StandInLayout

    Private ReadOnly s_measureLock As New Object
    Private s_measure As XGraphics = Nothing

    Public Function MakeFont(name As String, size As Double, bold As Boolean) As XFont
        StandInFonts.Ensure()
        Return New XFont(If(String.IsNullOrEmpty(name), "Arial", name), Math.Max(1.0, size), If(bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
    End Function

    Public Function MeasureWidth(s As String, font As XFont) As Double
        SyncLock s_measureLock
            If s_measure Is Nothing Then
                s_measure = XGraphics.CreateMeasureContext(New XSize(10000, 10000), XGraphicsUnit.Point, XPageDirection.Downwards)
            End If
            Return s_measure.MeasureString(If(s, ""), font).Width
        End SyncLock
    End Function

    ''' <summary>Plain text of an HTML page: scripts and styles dropped, block ends kept as line breaks.</summary>
    Public Function HtmlToText(html As String) As String
        ' The page comes out as plain text only: styles, table layout, images and links are
        ' dropped, whereas the HTML converters of ABCpdf and EO.Pdf lay out and render the page as
        ' a browser would.
        If String.IsNullOrEmpty(html) Then Return ""
        Dim s As String = Regex.Replace(html, "<(script|style|head|title)[^>]*>.*?</\1\s*>", " ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        s = Regex.Replace(s, "<!--.*?-->", " ", RegexOptions.Singleline)
        ' Line breaks and spaces inside <pre> survive the collapsing of white space below.
        s = Regex.Replace(s, "<pre\b[^>]*>(.*?)</pre\s*>", Function(m) m.Groups(1).Value.Replace(vbCrLf, vbLf).Replace(vbLf, "<br>").Replace(vbTab, "    ").Replace(" ", ChrW(&HE000)),
                          RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        s = Regex.Replace(s, "\s+", " ")
        s = Regex.Replace(s, "<\s*(br|/p|p|/div|/tr|/li|/h\d|/table|hr)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<\s*/t[dh]\s*>", vbTab, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<[^>]*>", "")
        s = System.Net.WebUtility.HtmlDecode(s)
        Dim lines = s.Split(ControlChars.Lf).Select(Function(l) Regex.Replace(l.Replace(vbTab, "   "), " {4,}", "   ").Trim().Replace(ChrW(&HE000), " "))
        Return Regex.Replace(String.Join(vbLf, lines), "\n{3,}", vbLf & vbLf).Trim(ControlChars.Lf)
    End Function

    ''' <summary>The text/html part of a MIME (.mht) archive, decoded from quoted-printable or base64.</summary>
    Public Function MhtToHtml(ByVal mime As String) As String
        For Each part As String In Regex.Split(mime, "\r?\n--[^\r\n]*\r?\n")
            Dim m As Match = Regex.Match(part, "^(.*?)\r?\n\r?\n(.*)$", RegexOptions.Singleline)
            If Not m.Success OrElse Not Regex.IsMatch(m.Groups(1).Value, "content-type:\s*text/html", RegexOptions.IgnoreCase) Then Continue For
            Dim head As String = m.Groups(1).Value, body As String = m.Groups(2).Value
            If Regex.IsMatch(head, "content-transfer-encoding:\s*base64", RegexOptions.IgnoreCase) Then
                Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Regex.Replace(body, "[^A-Za-z0-9+/=]", "")))
            End If
            If Regex.IsMatch(head, "content-transfer-encoding:\s*quoted-printable", RegexOptions.IgnoreCase) Then
                body = Regex.Replace(body, "=\r?\n", "")
                Dim bytes As New List(Of Byte)
                Dim i As Integer = 0
                While i < body.Length
                    If body(i) = "="c AndAlso i + 2 < body.Length AndAlso Uri.IsHexDigit(body(i + 1)) AndAlso Uri.IsHexDigit(body(i + 2)) Then
                        bytes.Add(Convert.ToByte(body.Substring(i + 1, 2), 16))
                        i += 3
                    Else
                        bytes.AddRange(System.Text.Encoding.UTF8.GetBytes(body(i).ToString()))
                        i += 1
                    End If
                End While
                Return System.Text.Encoding.UTF8.GetString(bytes.ToArray())
            End If
            Return body
        Next
        Return mime
    End Function

    ''' <summary>Splits one paragraph into lines no wider than width.</summary>
    Public Function Wrap(text As String, font As XFont, width As Double) As List(Of String)
        Dim res As New List(Of String)
        For Each para As String In If(text, "").Replace(vbCr, "").Split(ControlChars.Lf)
            Dim line As String = ""
            For Each word As String In para.Split(" "c)
                Dim candidate As String = If(line.Length = 0, word, line & " " & word)
                If line.Length > 0 AndAlso MeasureWidth(candidate, font) > width Then
                    res.Add(line)
                    line = word
                Else
                    line = candidate
                End If
                ' A single word wider than the line is cut by characters.
                While line.Length > 1 AndAlso MeasureWidth(line, font) > width
                    Dim n As Integer = line.Length - 1
                    While n > 1 AndAlso MeasureWidth(line.Substring(0, n), font) > width
                        n -= 1
                    End While
                    res.Add(line.Substring(0, n))
                    line = line.Substring(n)
                End While
            Next
            res.Add(line)
        Next
        Return res
    End Function

    ''' <summary>Flows the blocks into pages of the given size and margins (all in points).</summary>
    Public Function Flow(blocks As IEnumerable(Of StandInBlock), pageW As Double, pageH As Double,
                         left As Double, top As Double, right As Double, bottom As Double) As List(Of StandInPage)
        Dim pages As New List(Of StandInPage)
        Dim page As StandInPage = Nothing
        Dim y As Double = 0
        Dim areaW As Double = Math.Max(10, pageW - left - right)
        Dim areaBottom As Double = pageH - bottom
        Dim newPage = Sub()
                          page = New StandInPage With {.Width = pageW, .Height = pageH}
                          pages.Add(page)
                          y = top
                      End Sub
        newPage()
        For Each b As StandInBlock In blocks
            Select Case b.Kind
                Case "break"
                    newPage()
                Case "rule"
                    If y + Math.Max(b.H, 1) > areaBottom AndAlso y > top Then newPage()
                    page.Items.Add(New StandInItem With {.Kind = "rect", .X = left, .Y = y, .W = If(b.W > 0, Math.Min(b.W, areaW), areaW), .H = Math.Max(b.H, 0.5), .Color = b.Color})
                    y += Math.Max(b.H, 1) + 2
                Case "image"
                    If b.Image Is Nothing Then Continue For
                    Dim w As Double = If(b.W > 0, b.W, b.Image.Width * 72.0 / Math.Max(1.0F, b.Image.HorizontalResolution))
                    Dim h As Double = If(b.H > 0, b.H, b.Image.Height * 72.0 / Math.Max(1.0F, b.Image.VerticalResolution))
                    Dim k As Double = Math.Min(1.0, Math.Min(areaW / w, (areaBottom - top) / h))
                    w *= k : h *= k
                    If y + h > areaBottom AndAlso y > top Then newPage()
                    page.Items.Add(New StandInItem With {.Kind = "image", .X = left, .Y = y, .W = w, .H = h, .Image = b.Image})
                    y += h + 2
                Case Else
                    Dim font As XFont = MakeFont(b.FontName, b.FontSize, b.Bold)
                    Dim lineH As Double = b.FontSize * 1.25
                    For Each line As String In Wrap(b.Text, font, areaW)
                        If y + lineH > areaBottom AndAlso y > top Then newPage()
                        Dim x As Double = left
                        If b.Align <> 0 Then
                            Dim free As Double = areaW - MeasureWidth(line, font)
                            x += If(b.Align = 1, free / 2, free)
                        End If
                        If line.Length > 0 Then
                            page.Items.Add(New StandInItem With {.Kind = "text", .X = x, .Y = y, .H = lineH, .Text = line,
                                           .FontName = b.FontName, .FontSize = b.FontSize, .Bold = b.Bold, .Color = b.Color})
                        End If
                        y += lineH
                    Next
            End Select
        Next
        Return pages
    End Function

    Public Function TextBlocks(text As String, fontSize As Double) As List(Of StandInBlock)
        Return New List(Of StandInBlock) From {New StandInBlock With {.Text = text, .FontSize = fontSize}}
    End Function

    ''' <summary>Paints the items of a page; (x0, y0) is where the page's top-left corner goes.</summary>
    Public Sub Paint(page As StandInPage, gfx As XGraphics, Optional x0 As Double = 0, Optional y0 As Double = 0)
        For Each it As StandInItem In page.Items
            Select Case it.Kind
                Case "text"
                    Dim font As XFont = MakeFont(it.FontName, it.FontSize, it.Bold)
                    gfx.DrawString(it.Text, font, New XSolidBrush(XColor.FromArgb(it.Color.ToArgb())), x0 + it.X, y0 + it.Y + it.FontSize, XStringFormats.Default)
                Case "image"
                    Using ms As New MemoryStream()
                        it.Image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                        ms.Position = 0
                        Using xi As XImage = XImage.FromStream(ms)
                            gfx.DrawImage(xi, x0 + it.X, y0 + it.Y, it.W, it.H)
                        End Using
                    End Using
                Case "line"
                    gfx.DrawLine(New XPen(XColor.FromArgb(it.Color.ToArgb()), 0.5), x0 + it.X, y0 + it.Y, x0 + it.X + it.W, y0 + it.Y + it.H)
                Case "rect"
                    gfx.DrawRectangle(New XSolidBrush(XColor.FromArgb(it.Color.ToArgb())), x0 + it.X, y0 + it.Y, it.W, it.H)
            End Select
        Next
    End Sub

    ''' <summary>Paints a page onto a System.Drawing surface whose unit is set to points here.</summary>
    Public Sub Paint(page As StandInPage, g As Graphics, Optional x0 As Single = 0, Optional y0 As Single = 0)
        g.PageUnit = GraphicsUnit.Point
        For Each it As StandInItem In page.Items
            Select Case it.Kind
                Case "text"
                    Using f As New Font(If(String.IsNullOrEmpty(it.FontName), "Arial", it.FontName), CSng(it.FontSize), If(it.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Point)
                        Using br As New SolidBrush(it.Color)
                            g.DrawString(it.Text, f, br, x0 + CSng(it.X), y0 + CSng(it.Y))
                        End Using
                    End Using
                Case "image"
                    g.DrawImage(it.Image, x0 + CSng(it.X), y0 + CSng(it.Y), CSng(it.W), CSng(it.H))
                Case "line"
                    Using p As New Pen(it.Color, 0.5F)
                        g.DrawLine(p, x0 + CSng(it.X), y0 + CSng(it.Y), x0 + CSng(it.X + it.W), y0 + CSng(it.Y + it.H))
                    End Using
                Case "rect"
                    Using br As New SolidBrush(it.Color)
                        g.FillRectangle(br, x0 + CSng(it.X), y0 + CSng(it.Y), CSng(it.W), CSng(it.H))
                    End Using
            End Select
        Next
    End Sub

    ''' <summary>Writes the pages into a new PDF file; a user password encrypts it, pdfA marks it PDF/A.</summary>
    Public Sub SavePdf(pages As IList(Of StandInPage), sFile As String, Optional userPassword As String = Nothing,
                       Optional ownerPassword As String = Nothing, Optional pdfA As Boolean = False, Optional title As String = Nothing)
        StandInFonts.Ensure()
        Using doc As New PdfDocument()
            If Not String.IsNullOrEmpty(title) Then doc.Info.Title = title
            For Each p As StandInPage In pages
                Dim pg As PdfPage = doc.AddPage()
                pg.Width = XUnit.FromPoint(p.Width)
                pg.Height = XUnit.FromPoint(p.Height)
                Using gfx As XGraphics = XGraphics.FromPdfPage(pg)
                    Paint(p, gfx)
                End Using
            Next
            If pdfA Then
                doc.SetPdfA()
            ElseIf Not String.IsNullOrEmpty(userPassword) OrElse Not String.IsNullOrEmpty(ownerPassword) Then
                doc.SecuritySettings.UserPassword = If(userPassword, "")
                doc.SecuritySettings.OwnerPassword = If(String.IsNullOrEmpty(ownerPassword), userPassword, ownerPassword)
            End If
            doc.Save(sFile)
        End Using
    End Sub

    ''' <summary>Prints pages fromPage..toPage (1-based) through System.Drawing.Printing.</summary>
    Public Sub PrintPages(pages As IList(Of StandInPage), ps As System.Drawing.Printing.PrinterSettings,
                          pgs As System.Drawing.Printing.PageSettings, docName As String, fromPage As Integer, toPage As Integer)
        If pages.Count = 0 Then Return
        Dim first As Integer = Math.Max(1, fromPage)
        Dim last As Integer = Math.Min(pages.Count, If(toPage < 1, pages.Count, toPage))
        If first > last Then Return
        Dim current As Integer = first
        Using pd As New System.Drawing.Printing.PrintDocument()
            pd.DocumentName = If(docName, "")
            If ps IsNot Nothing Then pd.PrinterSettings = ps
            If pgs IsNot Nothing Then pd.DefaultPageSettings = pgs
            pd.PrintController = New System.Drawing.Printing.StandardPrintController()
            AddHandler pd.PrintPage, Sub(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
                                         Paint(pages(current - 1), e.Graphics)
                                         current += 1
                                         e.HasMorePages = current <= last
                                     End Sub
            pd.Print()
        End Using
    End Sub
End Module

''' <summary>Writes multi-page TIFF files itself (RGB, Deflate), since libgdiplus cannot add frames.</summary>
Friend Module StandInTiff

    ''' <summary>The frames of an image file as bitmaps (one for a single-frame image).</summary>
    Public Function ReadFrames(sFile As String) As List(Of Bitmap)
        Dim res As New List(Of Bitmap)
        Using img As Image = Image.FromStream(New MemoryStream(File.ReadAllBytes(sFile)))
            Dim n As Integer = 1
            Try
                n = Math.Max(1, img.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page))
            Catch
            End Try
            For i As Integer = 0 To n - 1
                If n > 1 Then img.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, i)
                Dim b As New Bitmap(img.Width, img.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                If img.HorizontalResolution > 0 AndAlso img.VerticalResolution > 0 Then b.SetResolution(img.HorizontalResolution, img.VerticalResolution)
                Using g As Graphics = Graphics.FromImage(b)
                    g.DrawImage(img, 0, 0, img.Width, img.Height)
                End Using
                res.Add(b)
            Next
        End Using
        Return res
    End Function

    Public Sub Save(frames As IList(Of Bitmap), sFile As String)
        Using fs As New FileStream(sFile, FileMode.Create, FileAccess.ReadWrite), w As New BinaryWriter(fs)
            w.Write(New Byte() {&H49, &H49, 42, 0})
            Dim nextPtr As Long = fs.Position
            w.Write(0)
            For Each bmp As Bitmap In frames
                Dim data As Byte() = Zlib(RgbRows(bmp))
                Dim stripAt As Long = fs.Position
                w.Write(data)
                If fs.Position Mod 2 = 1 Then w.Write(CByte(0))
                Dim bpsAt As Long = fs.Position
                w.Write(CShort(8)) : w.Write(CShort(8)) : w.Write(CShort(8))
                Dim resAt As Long = fs.Position
                For k As Integer = 0 To 1
                    w.Write(CInt(Math.Round(If(k = 0, bmp.HorizontalResolution, bmp.VerticalResolution) * 100))) : w.Write(100)
                Next
                Dim ifdAt As Long = fs.Position
                fs.Position = nextPtr : w.Write(CInt(ifdAt)) : fs.Position = ifdAt
                Dim entries As New List(Of Integer()) From {
                    New Integer() {256, 4, 1, bmp.Width}, New Integer() {257, 4, 1, bmp.Height}, New Integer() {258, 3, 3, CInt(bpsAt)},
                    New Integer() {259, 3, 1, 8}, New Integer() {262, 3, 1, 2}, New Integer() {273, 4, 1, CInt(stripAt)},
                    New Integer() {277, 3, 1, 3}, New Integer() {278, 4, 1, bmp.Height}, New Integer() {279, 4, 1, data.Length},
                    New Integer() {282, 5, 1, CInt(resAt)}, New Integer() {283, 5, 1, CInt(resAt + 8)}, New Integer() {284, 3, 1, 1},
                    New Integer() {296, 3, 1, 2}}
                w.Write(CShort(entries.Count))
                For Each e As Integer() In entries
                    w.Write(CShort(e(0))) : w.Write(CShort(e(1))) : w.Write(e(2))
                    If e(1) = 3 AndAlso e(2) = 1 Then
                        w.Write(CShort(e(3))) : w.Write(CShort(0))
                    Else
                        w.Write(e(3))
                    End If
                Next
                nextPtr = fs.Position
                w.Write(0)
            Next
        End Using
    End Sub

    Private Function RgbRows(bmp As Bitmap) As Byte()
        Dim w As Integer = bmp.Width, h As Integer = bmp.Height
        Dim res(w * h * 3 - 1) As Byte
        Using b24 As New Bitmap(w, h, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(b24)
                g.Clear(Color.White)
                g.DrawImage(bmp, 0, 0, w, h)
            End Using
            Dim bd = b24.LockBits(New Rectangle(0, 0, w, h), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim row(bd.Stride - 1) As Byte
            For y As Integer = 0 To h - 1
                System.Runtime.InteropServices.Marshal.Copy(bd.Scan0 + y * bd.Stride, row, 0, bd.Stride)
                For x As Integer = 0 To w - 1
                    Dim o As Integer = (y * w + x) * 3
                    res(o) = row(x * 3 + 2) : res(o + 1) = row(x * 3 + 1) : res(o + 2) = row(x * 3)
                Next
            Next
            b24.UnlockBits(bd)
        End Using
        Return res
    End Function

    ' zlib stream (RFC 1950) around a raw deflate stream.
    Private Function Zlib(data As Byte()) As Byte()
        Using ms As New MemoryStream()
            ms.WriteByte(&H78) : ms.WriteByte(&H9C)
            Using ds As New System.IO.Compression.DeflateStream(ms, System.IO.Compression.CompressionLevel.Optimal, True)
                ds.Write(data, 0, data.Length)
            End Using
            Dim a As UInteger = 1, b As UInteger = 0
            For Each x As Byte In data
                a = (a + x) Mod 65521UI
                b = (b + a) Mod 65521UI
            Next
            Dim adler As UInteger = (b << 16) Or a
            ms.WriteByte(CByte(adler >> 24)) : ms.WriteByte(CByte((adler >> 16) And &HFF)) : ms.WriteByte(CByte((adler >> 8) And &HFF)) : ms.WriteByte(CByte(adler And &HFF))
            Return ms.ToArray()
        End Using
    End Function
End Module
