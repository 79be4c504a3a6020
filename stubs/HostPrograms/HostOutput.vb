' Common part of the host-program stand-ins: what their save, export and print calls produce.
' No document is laid out as its host would: a page of output names the source file and its page
' number and holds the text the stand-in read for that page. PDF goes through PDFsharp (base-14
' Helvetica, so no font files are needed), XPS is a fixed-page package whose pages are PNG images,
' images and printing go through System.Drawing (printing prints to the named CUPS printer), and
' text, RTF, HTML, DOCX and XLSX are written plainly. Saving in the source's own format copies it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports PdfSharp.Pdf

Namespace HostPrograms

    Public Module HostOutput

        ''' <summary>Lower-case extension of a path, without the dot.</summary>
        Public Function KindOf(ByVal sPath As String) As String
            Return Path.GetExtension(If(sPath, "")).TrimStart("."c).ToLowerInvariant()
        End Function

        ''' <summary>The selected pages (1-based numbers), each headed by the source's name and "Page n of N".</summary>
        Public Function Labelled(ByVal sName As String, ByVal pages As List(Of List(Of String)), ByVal numbers As IEnumerable(Of Integer)) As List(Of List(Of String))
            Return numbers.Select(Function(n) (New List(Of String) From {sName, "Page " & n & " of " & pages.Count}).Concat(pages(n - 1)).ToList()).ToList()
        End Function

        ''' <summary>
        ''' Writes the selected pages of a source to sOutPath as sKind (pdf, xps, an image, txt, rtf, html, docx,
        ''' xlsx); the source's own kind, unchanged, is copied. Anything else throws, as a host refusing a format.
        ''' </summary>
        Public Sub Save(ByVal src As HostFile, ByVal pages As List(Of List(Of String)), ByVal numbers As List(Of Integer),
                        ByVal sOutPath As String, ByVal sKind As String, ByVal w As Double, ByVal h As Double, ByVal sHost As String)
            If String.IsNullOrEmpty(sOutPath) OrElse Not Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(sOutPath))) Then
                Throw New COMException("The output path is not valid: '" & sOutPath & "'", HostFile.E_FAIL)
            End If
            If numbers Is Nothing Then numbers = Enumerable.Range(1, pages.Count).ToList()
            sKind = If(sKind, "").ToLowerInvariant()
            If sKind = src.Extension AndAlso Not src.Modified Then
                If Path.GetFullPath(sOutPath) <> Path.GetFullPath(src.Path) Then File.Copy(src.Path, sOutPath, True)
                Return
            End If
            Dim plain = numbers.Select(Function(n) pages(n - 1)).ToList()
            Select Case sKind
                Case "pdf"
                    File.WriteAllBytes(sOutPath, PdfBytes(Labelled(src.Name, pages, numbers), w, h, src.Name, sHost))
                Case "xps", "oxps"
                    WriteXps(Labelled(src.Name, pages, numbers), sOutPath, w, h)
                Case "png", "jpg", "jpeg", "bmp", "gif", "tif", "tiff"
                    WriteImage(Labelled(src.Name, pages, numbers), sOutPath, sKind, w, h)
                Case "txt", "text", "csv", "prn"
                    File.WriteAllText(sOutPath, String.Join(vbCrLf & ChrW(12), plain.Select(Function(p) String.Join(vbCrLf, p))) & vbCrLf, New System.Text.UTF8Encoding(True))
                Case "rtf"
                    File.WriteAllText(sOutPath, Rtf(plain), System.Text.Encoding.ASCII)
                Case "htm", "html"
                    File.WriteAllText(sOutPath, Html(src.Name, plain), System.Text.Encoding.UTF8)
                Case "docx"
                    WriteZip(sOutPath, DocxParts(String.Join(ChrW(12), plain.Select(Function(p) String.Join(vbLf, p))), w, h))
                Case "xlsx"
                    WriteZip(sOutPath, XlsxParts(If(src.Sheets.Count > 0, src.Sheets, New List(Of HostSheet) From {
                        New HostSheet With {.Name = "Sheet1"}}), plain))
                Case Else
                    ' A request for a binary Office format such as .doc or .xls also ends here and
                    ' throws, whereas Word and Excel can save in those formats.
                    Throw New COMException("The " & sHost & " stand-in cannot write ." & sKind & " files", HostFile.E_FAIL)
            End Select
        End Sub

#Region "PDF"
        ''' <summary>A PDF with one page per entry: the first line in bold 12 pt, the others in 9 pt Helvetica.</summary>
        Public Function PdfBytes(ByVal pages As List(Of List(Of String)), ByVal w As Double, ByVal h As Double, ByVal sTitle As String, ByVal sCreator As String) As Byte()
            Using doc As New PdfDocument()
                doc.Info.Title = sTitle
                doc.Info.Creator = sCreator & " (stand-in)"
                Dim fonts As New PdfDictionary(doc)
                fonts.Elements("/F1") = BaseFont(doc, "/Helvetica").Reference
                fonts.Elements("/F2") = BaseFont(doc, "/Helvetica-Bold").Reference
                For Each lines In pages
                    Dim page = doc.AddPage()
                    page.Width = PdfSharp.Drawing.XUnit.FromPoint(If(w > 0, w, 595))
                    page.Height = PdfSharp.Drawing.XUnit.FromPoint(If(h > 0, h, 842))
                    page.Resources.Elements("/Font") = fonts
                    Dim sb As New System.Text.StringBuilder()
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "BT 36 {0:0.##} Td", page.Height.Point - 48)
                    For i = 0 To lines.Count - 1
                        sb.Append(If(i = 0, " /F2 12 Tf 16 TL ", If(i = 1, " /F1 9 Tf T* 11 TL ", " T* "))).Append(PdfText(lines(i))).Append(" Tj")
                    Next
                    sb.Append(" ET")
                    page.Contents.AppendContent().CreateStream(Latin1.GetBytes(sb.ToString()))
                Next
                Using ms As New MemoryStream()
                    doc.Save(ms, False)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        Public ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

        ''' <summary>A base-14 font dictionary, added to the document as an indirect object.</summary>
        Public Function BaseFont(ByVal doc As PdfDocument, ByVal sName As String) As PdfDictionary
            Dim font As New PdfDictionary(doc)
            font.Elements.SetName("/Type", "/Font")
            font.Elements.SetName("/Subtype", "/Type1")
            font.Elements.SetName("/BaseFont", sName)
            font.Elements.SetName("/Encoding", "/WinAnsiEncoding")
            doc.Internals.AddObject(font)
            Return font
        End Function

        ''' <summary>A PDF string literal; characters outside Latin-1 become '?'.</summary>
        Public Function PdfText(ByVal s As String) As String
            Dim sb As New System.Text.StringBuilder("(")
            For Each ch In s
                Select Case AscW(ch)
                    Case AscW("\"c), AscW("("c), AscW(")"c) : sb.Append("\"c).Append(ch)
                    Case Is < 32 : sb.Append(" "c)
                    Case Is > 255 : sb.Append("?"c)
                    Case Else : sb.Append(ch)
                End Select
            Next
            Return sb.Append(")").ToString()
        End Function
#End Region

#Region "Pictures, XPS, printing"
        ''' <summary>Draws a page's lines into a rectangle: the first line in bold.</summary>
        Public Sub DrawPage(ByVal g As Graphics, ByVal lines As List(Of String), ByVal bounds As RectangleF)
            Using fBold As New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold, GraphicsUnit.Point),
                  fText As New Font(FontFamily.GenericSansSerif, 9, FontStyle.Regular, GraphicsUnit.Point)
                Dim y = bounds.Top
                For i = 0 To lines.Count - 1
                    Dim f = If(i = 0, fBold, fText)
                    g.DrawString(lines(i), f, Brushes.Black, bounds.Left, y)
                    y += f.GetHeight(g) * If(i = 0, 1.3F, 1.05F)
                    If y > bounds.Bottom Then Exit For
                Next
            End Using
        End Sub

        ''' <summary>A page as a 96-dpi picture on white.</summary>
        Public Function Render(ByVal lines As List(Of String), ByVal w As Double, ByVal h As Double) As Bitmap
            Dim bmp As New Bitmap(CInt(If(w > 0, w, 595) * 96 / 72), CInt(If(h > 0, h, 842) * 96 / 72))
            bmp.SetResolution(96, 96)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                DrawPage(g, lines, New RectangleF(48, 48, bmp.Width - 96, bmp.Height - 96))
            End Using
            Return bmp
        End Function

        ''' <summary>The first selected page as a picture (libgdiplus writes no multi-page TIFF).</summary>
        Public Sub WriteImage(ByVal pages As List(Of List(Of String)), ByVal sOutPath As String, ByVal sKind As String, ByVal w As Double, ByVal h As Double)
            Dim fmt As ImageFormat
            Select Case sKind
                Case "jpg", "jpeg" : fmt = ImageFormat.Jpeg
                Case "bmp" : fmt = ImageFormat.Bmp
                Case "gif" : fmt = ImageFormat.Gif
                Case "tif", "tiff" : fmt = ImageFormat.Tiff
                Case Else : fmt = ImageFormat.Png
            End Select
            Using bmp = Render(pages(0), w, h)
                bmp.Save(sOutPath, fmt)
            End Using
        End Sub

        ''' <summary>An XPS package: a fixed document whose pages are filled by their rendered pictures.</summary>
        Public Sub WriteXps(ByVal pages As List(Of List(Of String)), ByVal sOutPath As String, ByVal w As Double, ByVal h As Double)
            Dim xps As XNamespace = "http://schemas.microsoft.com/xps/2005/06"
            Dim relNs As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
            Dim w96 = Math.Round(If(w > 0, w, 595) * 96 / 72, 2), h96 = Math.Round(If(h > 0, h, 842) * 96 / 72, 2)
            Dim parts As New Dictionary(Of String, Object)
            parts("[Content_Types].xml") = New XElement(XName.Get("Types", "http://schemas.openxmlformats.org/package/2006/content-types"),
                {("rels", "application/vnd.openxmlformats-package.relationships+xml"), ("fdseq", "application/vnd.ms-package.xps-fixeddocumentsequence+xml"),
                 ("fdoc", "application/vnd.ms-package.xps-fixeddocument+xml"), ("fpage", "application/vnd.ms-package.xps-fixedpage+xml"), ("png", "image/png")}.
                Select(Function(t) New XElement(XName.Get("Default", "http://schemas.openxmlformats.org/package/2006/content-types"), New XAttribute("Extension", t.Item1), New XAttribute("ContentType", t.Item2))))
            parts("_rels/.rels") = Rels(relNs, "http://schemas.microsoft.com/xps/2005/06/fixedrepresentation", "/FixedDocSeq.fdseq")
            parts("FixedDocSeq.fdseq") = New XElement(xps + "FixedDocumentSequence", New XElement(xps + "DocumentReference", New XAttribute("Source", "/Documents/1/FixedDoc.fdoc")))
            parts("Documents/1/FixedDoc.fdoc") = New XElement(xps + "FixedDocument", Enumerable.Range(1, pages.Count).Select(Function(n) New XElement(xps + "PageContent",
                New XAttribute("Source", "Pages/" & n & ".fpage"), New XAttribute("Width", w96), New XAttribute("Height", h96))))
            For n = 1 To pages.Count
                Using bmp = Render(pages(n - 1), w, h), ms As New MemoryStream()
                    bmp.Save(ms, ImageFormat.Png)
                    parts("Documents/1/Resources/Images/" & n & ".png") = ms.ToArray()
                    Dim sImage = "/Documents/1/Resources/Images/" & n & ".png"
                    parts("Documents/1/Pages/" & n & ".fpage") = New XElement(xps + "FixedPage", New XAttribute("Width", w96), New XAttribute("Height", h96),
                        New XAttribute(XNamespace.Xml + "lang", "und"),
                        New XElement(xps + "Path", New XAttribute("Data", String.Format(Globalization.CultureInfo.InvariantCulture, "M 0,0 L {0},0 {0},{1} 0,{1} Z", w96, h96)),
                            New XElement(xps + "Path.Fill", New XElement(xps + "ImageBrush", New XAttribute("ImageSource", sImage),
                                New XAttribute("Viewbox", "0,0," & bmp.Width & "," & bmp.Height), New XAttribute("ViewboxUnits", "Absolute"),
                                New XAttribute("Viewport", String.Format(Globalization.CultureInfo.InvariantCulture, "0,0,{0},{1}", w96, h96)), New XAttribute("ViewportUnits", "Absolute")))))
                    parts("Documents/1/Pages/_rels/" & n & ".fpage.rels") = Rels(relNs, "http://schemas.microsoft.com/xps/2005/06/required-resource", sImage)
                End Using
            Next
            WriteZip(sOutPath, parts)
        End Sub

        Private Function Rels(ByVal ns As XNamespace, ByVal sType As String, ByVal sTarget As String) As XElement
            Return New XElement(ns + "Relationships", New XElement(ns + "Relationship", New XAttribute("Id", "R1"), New XAttribute("Type", sType), New XAttribute("Target", sTarget)))
        End Function

        ''' <summary>The default printer's name ("" where there is none).</summary>
        Public Function DefaultPrinter() As String
            Return New PrinterSettings().PrinterName
        End Function

        ''' <summary>Prints pages through System.Drawing.Printing; a printer that is not there throws. Returns the pages printed.</summary>
        Public Function PrintPages(ByVal pages As List(Of List(Of String)), ByVal sPrinter As String, ByVal nCopies As Integer, ByVal bCollate As Boolean, ByVal sTitle As String) As Integer
            Using pd As New PrintDocument()
                Dim bValid As Boolean
                Try
                    If Not String.IsNullOrEmpty(sPrinter) Then pd.PrinterSettings.PrinterName = sPrinter
                    bValid = pd.PrinterSettings.IsValid
                Catch ex As Exception
                    bValid = False
                End Try
                If Not bValid Then Throw New COMException("The printer '" & sPrinter & "' is not available", HostFile.E_FAIL)
                pd.DocumentName = sTitle
                pd.PrinterSettings.Copies = CShort(Math.Max(1, nCopies))
                pd.PrinterSettings.Collate = bCollate
                Dim i = 0
                AddHandler pd.PrintPage, Sub(s, e)
                                             DrawPage(e.Graphics, pages(i), e.MarginBounds)
                                             i += 1
                                             e.HasMorePages = i < pages.Count
                                         End Sub
                If pages.Count > 0 Then pd.Print()
            End Using
            Return pages.Count * Math.Max(1, nCopies)
        End Function
#End Region

#Region "RTF, HTML, DOCX, XLSX"
        Private Function Rtf(ByVal pages As List(Of List(Of String))) As String
            Dim sb As New System.Text.StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0\fs20" & vbCrLf)
            For p = 0 To pages.Count - 1
                If p > 0 Then sb.Append("\page" & vbCrLf)
                For Each l In pages(p)
                    For Each ch In l
                        Select Case AscW(ch)
                            Case AscW("\"c), AscW("{"c), AscW("}"c) : sb.Append("\"c).Append(ch)
                            Case 9 : sb.Append("\tab ")
                            Case Is > 127 : sb.Append("\u").Append(CShort(AscW(ch) - If(AscW(ch) > 32767, 65536, 0))).Append("?"c)
                            Case Else : sb.Append(ch)
                        End Select
                    Next
                    sb.Append("\par" & vbCrLf)
                Next
            Next
            Return sb.Append("}").ToString()
        End Function

        Private Function Html(ByVal sTitle As String, ByVal pages As List(Of List(Of String))) As String
            Return New XElement("html", New XElement("head", New XElement("meta", New XAttribute("charset", "utf-8")), New XElement("title", sTitle)),
                New XElement("body", pages.Select(Function(p) New XElement("pre", String.Join(vbLf, p))))).ToString()
        End Function

        ''' <summary>The parts of a plain DOCX: one paragraph per line, Chr(12) as a page break.</summary>
        Public Function DocxParts(ByVal sText As String, ByVal w As Double, ByVal h As Double) As Dictionary(Of String, Object)
            Dim ct As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"
            Dim wn As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Dim parts As New Dictionary(Of String, Object)
            parts("[Content_Types].xml") = New XElement(ct + "Types",
                New XElement(ct + "Default", New XAttribute("Extension", "rels"), New XAttribute("ContentType", "application/vnd.openxmlformats-package.relationships+xml")),
                New XElement(ct + "Default", New XAttribute("Extension", "xml"), New XAttribute("ContentType", "application/xml")),
                New XElement(ct + "Override", New XAttribute("PartName", "/word/document.xml"), New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml")))
            parts("_rels/.rels") = Rels("http://schemas.openxmlformats.org/package/2006/relationships", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument", "word/document.xml")
            Dim body As New XElement(wn + "body")
            For Each chunk In sText.Split(ChrW(12)).Select(Function(c, i) New With {c, i})
                If chunk.i > 0 Then body.Add(New XElement(wn + "p", New XElement(wn + "r", New XElement(wn + "br", New XAttribute(wn + "type", "page")))))
                For Each l In chunk.c.TrimEnd(ChrW(10)).Split(ChrW(10))
                    body.Add(New XElement(wn + "p", New XElement(wn + "r", New XElement(wn + "t", New XAttribute(XNamespace.Xml + "space", "preserve"), l))))
                Next
            Next
            body.Add(New XElement(wn + "sectPr", New XElement(wn + "pgSz", New XAttribute(wn + "w", CInt(If(w > 0, w, 612) * 20)), New XAttribute(wn + "h", CInt(If(h > 0, h, 792) * 20)))))
            parts("word/document.xml") = New XElement(wn + "document", New XAttribute(XNamespace.Xmlns + "w", wn.NamespaceName), body)
            Return parts
        End Function

        ''' <summary>The parts of a plain XLSX with the given sheets (or, where they hold no rows, the page lines as one sheet).</summary>
        Public Function XlsxParts(ByVal sheets As List(Of HostSheet), ByVal pages As List(Of List(Of String))) As Dictionary(Of String, Object)
            Dim ct As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"
            Dim x As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Dim r As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
            Dim pr As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
            If sheets.All(Function(s) s.Rows.Count = 0) Then
                Dim s As New HostSheet With {.Name = sheets(0).Name}
                s.Rows.AddRange(pages.SelectMany(Function(p) p).Select(Function(l) New Object() {l}))
                sheets = New List(Of HostSheet) From {s}
            End If
            Dim parts As New Dictionary(Of String, Object)
            parts("[Content_Types].xml") = New XElement(ct + "Types",
                New XElement(ct + "Default", New XAttribute("Extension", "rels"), New XAttribute("ContentType", "application/vnd.openxmlformats-package.relationships+xml")),
                New XElement(ct + "Default", New XAttribute("Extension", "xml"), New XAttribute("ContentType", "application/xml")),
                New XElement(ct + "Override", New XAttribute("PartName", "/xl/workbook.xml"), New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml")),
                sheets.Select(Function(s, i) New XElement(ct + "Override", New XAttribute("PartName", "/xl/worksheets/sheet" & (i + 1) & ".xml"),
                    New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml"))))
            parts("_rels/.rels") = Rels(pr, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument", "xl/workbook.xml")
            parts("xl/_rels/workbook.xml.rels") = New XElement(pr + "Relationships", sheets.Select(Function(s, i) New XElement(pr + "Relationship",
                New XAttribute("Id", "rId" & (i + 1)), New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"),
                New XAttribute("Target", "worksheets/sheet" & (i + 1) & ".xml"))))
            parts("xl/workbook.xml") = New XElement(x + "workbook", New XAttribute(XNamespace.Xmlns + "r", r.NamespaceName), New XElement(x + "sheets",
                sheets.Select(Function(s, i) New XElement(x + "sheet", New XAttribute("name", SheetName(s.Name, i)), New XAttribute("sheetId", i + 1), New XAttribute(r + "id", "rId" & (i + 1))))))
            For i = 0 To sheets.Count - 1
                parts("xl/worksheets/sheet" & (i + 1) & ".xml") = New XElement(x + "worksheet", New XElement(x + "sheetData",
                    sheets(i).Rows.Select(Function(row, nRow) New XElement(x + "row", New XAttribute("r", nRow + 1),
                        row.Select(Function(v, nCol) Cell(x, v, ColumnName(nCol) & (nRow + 1))).Where(Function(c) c IsNot Nothing)))))
            Next
            Return parts
        End Function

        Private Function Cell(ByVal x As XNamespace, ByVal v As Object, ByVal sRef As String) As XElement
            If v Is Nothing Then Return Nothing
            If TypeOf v Is Double OrElse TypeOf v Is Integer Then
                Return New XElement(x + "c", New XAttribute("r", sRef), New XElement(x + "v", Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
            End If
            Return New XElement(x + "c", New XAttribute("r", sRef), New XAttribute("t", "inlineStr"), New XElement(x + "is", New XElement(x + "t", Convert.ToString(v))))
        End Function

        Private Function ColumnName(ByVal n As Integer) As String
            Dim s = ""
            n += 1
            While n > 0
                s = ChrW(AscW("A"c) + (n - 1) Mod 26) & s
                n = (n - 1) \ 26
            End While
            Return s
        End Function

        Private Function SheetName(ByVal s As String, ByVal i As Integer) As String
            s = New String(If(s, "").Where(Function(c) "[]:*?/\".IndexOf(c) < 0).ToArray())
            Return If(s.Length = 0, "Sheet" & (i + 1), s.Substring(0, Math.Min(31, s.Length)))
        End Function

        ''' <summary>A ZIP package from parts given as XML elements, strings or bytes.</summary>
        Public Sub WriteZip(ByVal sOutPath As String, ByVal parts As Dictionary(Of String, Object))
            Using fs As New FileStream(sOutPath, FileMode.Create), zip As New ZipArchive(fs, ZipArchiveMode.Create)
                For Each kv In parts
                    Using es = zip.CreateEntry(kv.Key).Open()
                        Dim bytes = If(TypeOf kv.Value Is Byte(), CType(kv.Value, Byte()),
                            New System.Text.UTF8Encoding(False).GetBytes(If(TypeOf kv.Value Is XElement, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & CType(kv.Value, XElement).ToString(SaveOptions.DisableFormatting), CStr(kv.Value))))
                        es.Write(bytes, 0, bytes.Length)
                    End Using
                Next
            End Using
        End Sub
#End Region

    End Module

End Namespace
