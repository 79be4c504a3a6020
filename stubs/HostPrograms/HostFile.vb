' Common part of the host-program stand-ins (Office, Acrobat, OpenOffice, CAD and DTP programs that
' 006_CaldaZa reaches by CreateObject(ProgId) and drives late-bound). Under Mono there is no COM:
' Microsoft.VisualBasic's CreateObject makes the class whose <ProgId> attribute (or full name) fits,
' looking through the .dll/.exe files beside the calling assembly and in the application's base folder.
' No host is rebuilt: HostFile reads what a plain reader can see in a source file (its text, sheets,
' slides or drawing pages, a PDF's or TIFF's page count; one empty page for binary formats), and a
' missing or unreadable file fails with a COMException, as the host's Open does.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace HostPrograms

    ''' <summary>A sheet of a spreadsheet: its name and its rows of cell values (Nothing for an empty cell).</summary>
    Public Class HostSheet
        Public Property Name As String
        Public ReadOnly Property Rows As New List(Of Object())

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return If(Rows.Count = 0, 0, Rows.Max(Function(r) r.Length))
            End Get
        End Property

        Public Function Copy(ByVal sNewName As String) As HostSheet
            Dim s As New HostSheet With {.Name = sNewName}
            For Each r In Rows
                s.Rows.Add(CType(r.Clone(), Object()))
            Next
            Return s
        End Function

        ''' <summary>The rows as text lines, cells joined by tabs.</summary>
        Public Function Lines() As List(Of String)
            Return Rows.Select(Function(r) String.Join(vbTab, r.Select(Function(c) If(c Is Nothing, "", Convert.ToString(c, Globalization.CultureInfo.InvariantCulture))))).ToList()
        End Function
    End Class

    ''' <summary>A source file as a stand-in host sees it.</summary>
    Public Class HostFile
        Public Const LinesPerPage As Integer = 50
        Public Const CharsPerLine As Integer = 100
        Public Const E_FAIL As Integer = &H80004005

        Public ReadOnly Property Path As String
        ''' <summary>Lower-case extension without the dot.</summary>
        Public ReadOnly Property Extension As String
        ''' <summary>Flowing text: paragraphs end with vbLf, Chr(12) is a page break.</summary>
        Public Property Text As String = ""
        Public ReadOnly Property Sheets As New List(Of HostSheet)
        ''' <summary>Text of each slide or drawing page, one page each (pptx, vsdx, odp, odg).</summary>
        Public ReadOnly Property Parts As New List(Of String)
        Public ReadOnly Property PartNames As New List(Of String)
        ''' <summary>Page count the file states itself (PDF, TIFF frames); 0 when the pages come from the text.</summary>
        Public Property FixedPages As Integer
        Public Property PageWidth As Double = 595
        Public Property PageHeight As Double = 842
        ''' <summary>XML parts of an OOXML or ODF package, by part name.</summary>
        Public ReadOnly Property XmlParts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Set when a host changed the content, so a save in the source's own format writes it anew.</summary>
        Public Property Modified As Boolean

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(Path)
            End Get
        End Property

        Private Sub New(ByVal sPath As String)
            Path = sPath
            Extension = IO.Path.GetExtension(sPath).TrimStart("."c).ToLowerInvariant()
        End Sub

        ''' <summary>Reads a file; a missing or unreadable one throws a COMException with the host's code.</summary>
        Public Shared Function Open(ByVal sPath As String, ByVal hResult As Integer) As HostFile
            If String.IsNullOrEmpty(sPath) OrElse Not File.Exists(sPath) Then
                Throw New COMException("The file could not be found: " & sPath, hResult)
            End If
            Dim f As New HostFile(sPath)
            Try
                f.Read()
            Catch ex As Exception
                Throw New COMException("The file could not be opened: " & sPath & " (" & ex.Message & ")", hResult)
            End Try
            Return f
        End Function

        ''' <summary>The lines of each page: slides/drawing pages, then sheets, then the flowing text.</summary>
        Public Function GetPages() As List(Of List(Of String))
            Dim pages As New List(Of List(Of String))
            If Parts.Count > 0 Then
                For Each p In Parts
                    ' A slide's text beyond 50 wrapped lines is dropped here, while PowerPoint
                    ' keeps all of a slide's text on that one slide.
                    pages.Add(Wrap(p.Split(ChrW(10))).Take(LinesPerPage).ToList())
                Next
            ElseIf Sheets.Count > 0 Then
                For Each s In Sheets
                    pages.AddRange(SheetPages(s, LinesPerPage))
                Next
            ElseIf FixedPages > 0 Then
                For i = 1 To FixedPages
                    pages.Add(New List(Of String))
                Next
            Else
                For Each chunk In Text.Split(ChrW(12))
                    Dim lines = Wrap(chunk.TrimEnd(ChrW(10)).Split(ChrW(10)))
                    ' Text is paged by a fixed count of 50 lines of at most 100 characters each,
                    ' so the page count follows the line count alone, unlike Word, whose page
                    ' count depends on fonts, margins and page size.
                    For i = 0 To Math.Max(0, lines.Count - 1) Step LinesPerPage
                        pages.Add(lines.Skip(i).Take(LinesPerPage).ToList())
                    Next
                Next
            End If
            If pages.Count = 0 Then pages.Add(New List(Of String))
            Return pages
        End Function

        Public Function PageCount() As Integer
            Return GetPages().Count
        End Function

        ''' <summary>A sheet cut into pages of rowsPerPage rows; an empty sheet is one page.</summary>
        Public Shared Function SheetPages(ByVal s As HostSheet, ByVal rowsPerPage As Integer) As List(Of List(Of String))
            Dim lines = Wrap(s.Lines())
            Dim pages As New List(Of List(Of String))
            For i = 0 To Math.Max(0, lines.Count - 1) Step rowsPerPage
                pages.Add(lines.Skip(i).Take(rowsPerPage).ToList())
            Next
            Return pages
        End Function

        Public Shared Function Wrap(ByVal lines As IEnumerable(Of String)) As List(Of String)
            Dim res As New List(Of String)
            For Each l In lines
                Dim s = l.TrimEnd(ChrW(13))
                Do
                    res.Add(s.Substring(0, Math.Min(CharsPerLine, s.Length)))
                    s = s.Substring(Math.Min(CharsPerLine, s.Length))
                Loop While s.Length > 0
            Next
            Return res
        End Function

#Region "Reading"
        Private Sub Read()
            Select Case Extension
                Case "txt", "text", "log", "csv", "prn", "xml", "htm", "html", "mht", "mhtml", "rtf", "eml", "ini", "json"
                    Dim s = File.ReadAllText(Path).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                    Select Case Extension
                        Case "rtf" : s = RtfToText(s)
                        Case "htm", "html", "mht", "mhtml" : s = HtmlToText(s)
                        Case "csv" : Sheets.Add(ReadCsv(s, IO.Path.GetFileNameWithoutExtension(Path)))
                    End Select
                    Text = s
                Case "docx", "docm", "dotx", "dotm"
                    ReadPackage()
                    ReadDocx()
                Case "xlsx", "xlsm", "xltx"
                    ReadPackage()
                    ReadXlsx()
                Case "pptx", "pptm", "ppsx", "potx"
                    ReadPackage()
                    ReadPptx()
                Case "vsdx", "vsdm"
                    ReadPackage()
                    ReadVsdx()
                Case "odt", "ott", "ods", "ots", "odp", "otp", "odg", "otg"
                    ReadPackage()
                    ReadOdf()
                Case "pdf"
                    Using doc = PdfSharp.Pdf.IO.PdfReader.Open(Path, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                        FixedPages = doc.PageCount
                        If doc.PageCount > 0 Then
                            PageWidth = doc.Pages(0).Width.Point
                            PageHeight = doc.Pages(0).Height.Point
                        End If
                    End Using
                Case "tif", "tiff", "png", "jpg", "jpeg", "bmp", "gif"
                    Using img = Image.FromFile(Path)
                        FixedPages = Math.Max(1, If(img.FrameDimensionsList.Contains(FrameDimension.Page.Guid), img.GetFrameCount(FrameDimension.Page), 1))
                    End Using
            End Select
        End Sub

        Private Sub ReadPackage()
            Using zip = ZipFile.OpenRead(Path)
                For Each e In zip.Entries
                    If e.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) OrElse e.FullName.EndsWith(".rels", StringComparison.OrdinalIgnoreCase) Then
                        Using r As New StreamReader(e.Open())
                            XmlParts(e.FullName) = r.ReadToEnd()
                        End Using
                    End If
                Next
            End Using
        End Sub

        Private Function Part(ByVal sName As String) As XDocument
            Dim s As String = Nothing
            If Not XmlParts.TryGetValue(sName, s) Then Throw New InvalidDataException("Part " & sName & " is missing")
            Return XDocument.Parse(s)
        End Function

        ''' <summary>Part names under a folder that end in a number, in number order (slide1.xml, slide2.xml, ...).</summary>
        Private Function NumberedParts(ByVal sPrefix As String) As List(Of String)
            Return XmlParts.Keys.Where(Function(k) Regex.IsMatch(k, "^" & Regex.Escape(sPrefix) & "\d+\.xml$", RegexOptions.IgnoreCase)).
                OrderBy(Function(k) Integer.Parse(Regex.Match(k, "(\d+)\.xml$").Groups(1).Value)).ToList()
        End Function

        Private Sub ReadDocx()
            Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Dim doc = Part("word/document.xml")
            Dim sb As New System.Text.StringBuilder()
            For Each p In doc.Descendants(w + "p")
                For Each el In p.Descendants()
                    If el.Name = w + "t" Then
                        sb.Append(el.Value)
                    ElseIf el.Name = w + "tab" Then
                        sb.Append(vbTab)
                    ElseIf el.Name = w + "br" Then
                        sb.Append(If(CStr(el.Attribute(w + "type")) = "page", ChrW(12), ChrW(10)))
                    End If
                Next
                sb.Append(ChrW(10))
            Next
            Text = sb.ToString()
            Dim pgSz = doc.Descendants(w + "pgSz").FirstOrDefault()
            If pgSz IsNot Nothing AndAlso pgSz.Attribute(w + "w") IsNot Nothing Then
                PageWidth = CDbl(pgSz.Attribute(w + "w").Value) / 20
                PageHeight = CDbl(pgSz.Attribute(w + "h").Value) / 20
            End If
        End Sub

        Private Sub ReadXlsx()
            Dim x As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Dim r As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
            Dim pr As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
            Dim sharedStrings As New List(Of String)
            If XmlParts.ContainsKey("xl/sharedStrings.xml") Then
                sharedStrings = Part("xl/sharedStrings.xml").Root.Elements(x + "si").Select(Function(si) String.Concat(si.Descendants(x + "t").Select(Function(t) t.Value))).ToList()
            End If
            Dim targets = Part("xl/_rels/workbook.xml.rels").Root.Elements(pr + "Relationship").ToDictionary(Function(e) CStr(e.Attribute("Id")), Function(e) CStr(e.Attribute("Target")))
            For Each sh In Part("xl/workbook.xml").Descendants(x + "sheet")
                Dim sTarget = targets(CStr(sh.Attribute(r + "id"))).TrimStart("/"c)
                If Not sTarget.StartsWith("xl/") Then sTarget = "xl/" & sTarget
                Dim sheet As New HostSheet With {.Name = CStr(sh.Attribute("name"))}
                For Each row In Part(sTarget).Descendants(x + "row")
                    Dim cells As New List(Of Object)
                    For Each c In row.Elements(x + "c")
                        Dim col = ColumnIndex(CStr(c.Attribute("r")), cells.Count)
                        While cells.Count < col : cells.Add(Nothing) : End While
                        Dim v = CStr(c.Element(x + "v"))
                        Select Case CStr(c.Attribute("t"))
                            Case "s" : cells.Add(sharedStrings(CInt(v)))
                            Case "inlineStr" : cells.Add(String.Concat(c.Descendants(x + "t").Select(Function(t) t.Value)))
                            Case "str", "e" : cells.Add(v)
                            Case "b" : cells.Add(v = "1")
                            Case Else : cells.Add(If(v Is Nothing, Nothing, CObj(Double.Parse(v, Globalization.CultureInfo.InvariantCulture))))
                        End Select
                    Next
                    Dim nRow = If(row.Attribute("r") Is Nothing, sheet.Rows.Count + 1, CInt(row.Attribute("r").Value))
                    While sheet.Rows.Count < nRow - 1 : sheet.Rows.Add(New Object() {}) : End While
                    sheet.Rows.Add(cells.ToArray())
                Next
                Sheets.Add(sheet)
            Next
        End Sub

        ''' <summary>Zero-based column of a cell reference such as "C7"; the next column where there is none.</summary>
        Private Shared Function ColumnIndex(ByVal sRef As String, ByVal nNext As Integer) As Integer
            If String.IsNullOrEmpty(sRef) Then Return nNext
            Dim n = 0
            For Each ch In sRef.ToUpperInvariant().TakeWhile(Function(c) Char.IsLetter(c))
                n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return n - 1
        End Function

        Private Sub ReadPptx()
            Dim a As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
            Dim p As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
            For Each s In NumberedParts("ppt/slides/slide")
                Parts.Add(String.Join(vbLf, Part(s).Descendants(a + "p").Select(Function(para) String.Concat(para.Descendants(a + "t").Select(Function(t) t.Value)))))
                PartNames.Add(IO.Path.GetFileNameWithoutExtension(s))
            Next
            Dim sz = If(XmlParts.ContainsKey("ppt/presentation.xml"), Part("ppt/presentation.xml").Descendants(p + "sldSz").FirstOrDefault(), Nothing)
            PageWidth = If(sz Is Nothing, 720, CDbl(sz.Attribute("cx").Value) / 12700)
            PageHeight = If(sz Is Nothing, 540, CDbl(sz.Attribute("cy").Value) / 12700)
        End Sub

        Private Sub ReadVsdx()
            Dim v As XNamespace = "http://schemas.microsoft.com/office/visio/2012/main"
            Dim names = If(XmlParts.ContainsKey("visio/pages/pages.xml"), Part("visio/pages/pages.xml").Descendants(v + "Page").Select(Function(e) CStr(e.Attribute("Name"))).ToList(), New List(Of String))
            Dim files = NumberedParts("visio/pages/page")
            For i = 0 To files.Count - 1
                Parts.Add(String.Join(vbLf, Part(files(i)).Descendants(v + "Text").Select(Function(t) t.Value.Trim())))
                PartNames.Add(If(i < names.Count AndAlso names(i) IsNot Nothing, names(i), "Page-" & (i + 1)))
            Next
            ' Every Visio page is given US Letter size in points here, whatever size the drawing
            ' states, unlike Visio, which keeps each page's own size.
            PageWidth = 612 : PageHeight = 792
        End Sub

        Private Sub ReadOdf()
            Dim office As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:office:1.0"
            Dim txt As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:text:1.0"
            Dim table As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:table:1.0"
            Dim draw As XNamespace = "urn:oasis:names:tc:opendocument:xmlns:drawing:1.0"
            Dim body = Part("content.xml").Descendants(office + "body").First()
            Dim paraText = Function(e As XElement) String.Join(vbLf, e.Descendants().Where(Function(d) d.Name = txt + "p" OrElse d.Name = txt + "h").Select(Function(d) d.Value))
            Select Case Extension
                Case "odt", "ott"
                    Text = paraText(body) & vbLf
                Case "ods", "ots"
                    For Each t In body.Descendants(table + "table")
                        Dim sheet As New HostSheet With {.Name = CStr(t.Attribute(table + "name"))}
                        For Each row In t.Descendants(table + "table-row")
                            Dim cells As New List(Of Object)
                            For Each c In row.Elements().Where(Function(e) e.Name.LocalName = "table-cell" OrElse e.Name.LocalName = "covered-table-cell")
                                Dim n = Math.Min(If(c.Attribute(table + "number-columns-repeated") Is Nothing, 1, CInt(c.Attribute(table + "number-columns-repeated").Value)), 256)
                                Dim sVal = If(c.Attribute(office + "value") IsNot Nothing, CObj(Double.Parse(c.Attribute(office + "value").Value, Globalization.CultureInfo.InvariantCulture)), If(c.HasElements, CObj(paraText(c)), Nothing))
                                For i = 1 To n : cells.Add(sVal) : Next
                            Next
                            While cells.Count > 0 AndAlso cells(cells.Count - 1) Is Nothing : cells.RemoveAt(cells.Count - 1) : End While
                            sheet.Rows.Add(cells.ToArray())
                        Next
                        While sheet.Rows.Count > 0 AndAlso sheet.Rows(sheet.Rows.Count - 1).Length = 0 : sheet.Rows.RemoveAt(sheet.Rows.Count - 1) : End While
                        Sheets.Add(sheet)
                    Next
                Case Else
                    For Each pg In body.Descendants(draw + "page")
                        Parts.Add(paraText(pg))
                        PartNames.Add(CStr(pg.Attribute(draw + "name")))
                    Next
            End Select
        End Sub

        Private Shared Function ReadCsv(ByVal s As String, ByVal sName As String) As HostSheet
            Dim sheet As New HostSheet With {.Name = sName}
            Dim sep = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
            For Each line In s.TrimEnd(ChrW(10)).Split(ChrW(10))
                Dim cells As New List(Of Object)
                For Each m As Match In Regex.Matches(line, "(?:^|" & Regex.Escape(sep) & ")(""(?:[^""]|"""")*""|[^" & Regex.Escape(sep) & "]*)")
                    Dim v = m.Groups(1).Value
                    If v.StartsWith("""") Then v = v.Substring(1, v.Length - 2).Replace("""""", """")
                    Dim d As Double
                    cells.Add(If(v.Length = 0, Nothing, If(Double.TryParse(v, d), CObj(d), v)))
                Next
                sheet.Rows.Add(cells.ToArray())
            Next
            Return sheet
        End Function

        Private Shared Function HtmlToText(ByVal s As String) As String
            s = Regex.Replace(s, "<(script|style)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<br[^>]*>|</(p|div|tr|h\d|li|title)>", vbLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            s = Regex.Replace(Net.WebUtility.HtmlDecode(s), "[ \t]+", " ")
            Return Regex.Replace(s, "\n\s*\n+", vbLf).Trim() & vbLf
        End Function

        ''' <summary>The text of an RTF file: groups marked {\* ...}, fonts, colours and styles dropped.</summary>
        Private Shared Function RtfToText(ByVal s As String) As String
            Dim sb As New System.Text.StringBuilder()
            Dim skipDepth = -1, depth = 0, i = 0
            Dim skipGroups = {"fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer"}
            While i < s.Length
                Dim ch = s(i)
                If ch = "{"c Then
                    depth += 1 : i += 1
                ElseIf ch = "}"c Then
                    If depth = skipDepth Then skipDepth = -1
                    depth -= 1 : i += 1
                ElseIf ch = "\"c Then
                    Dim m = Regex.Match(s.Substring(i, Math.Min(40, s.Length - i)), "^\\(\*|'[0-9a-fA-F]{2}|[a-zA-Z]+-?\d* ?|.)")
                    Dim w = m.Value.TrimEnd(" "c)
                    i += Math.Max(1, m.Length)
                    If skipDepth >= 0 Then Continue While
                    If w = "\*" OrElse skipGroups.Contains(Regex.Replace(w.Substring(1), "-?\d+$", "")) Then
                        skipDepth = depth
                    ElseIf w.StartsWith("\'") Then
                        sb.Append(System.Text.Encoding.GetEncoding(1252).GetString({Convert.ToByte(w.Substring(2), 16)}))
                    ElseIf w = "\par" OrElse w = "\line" Then
                        sb.Append(ChrW(10))
                    ElseIf w = "\page" Then
                        sb.Append(ChrW(12))
                    ElseIf w = "\tab" Then
                        sb.Append(vbTab)
                    ElseIf w.StartsWith("\u") AndAlso Regex.IsMatch(w, "^\\u-?\d+$") Then
                        sb.Append(ChrW(CInt(w.Substring(2)) And &HFFFF))
                        If i < s.Length AndAlso s(i) = "?"c Then i += 1
                    ElseIf w.Length = 2 AndAlso Not Char.IsLetter(w(1)) Then
                        sb.Append(w(1))
                    End If
                Else
                    If skipDepth < 0 AndAlso ch <> ChrW(10) Then sb.Append(ch)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function
#End Region

        ''' <summary>Pages first..last (1-based, clamped) of a list of pages.</summary>
        Public Shared Function Range(Of T)(ByVal pages As List(Of T), ByVal nFirst As Integer, ByVal nLast As Integer) As List(Of T)
            nFirst = Math.Max(1, nFirst)
            nLast = Math.Min(pages.Count, If(nLast <= 0, pages.Count, nLast))
            Return pages.Skip(nFirst - 1).Take(Math.Max(0, nLast - nFirst + 1)).ToList()
        End Function

        ''' <summary>Page numbers of a range text such as "1-3,5" or "2;4-6" (1-based, in order, within 1..nPages).</summary>
        Public Shared Function ParseRange(ByVal sRange As String, ByVal nPages As Integer) As List(Of Integer)
            Dim res As New List(Of Integer)
            If String.IsNullOrWhiteSpace(sRange) OrElse String.Equals(sRange.Trim(), "all", StringComparison.OrdinalIgnoreCase) Then
                Return Enumerable.Range(1, nPages).ToList()
            End If
            For Each sPart In sRange.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim ends = sPart.Split("-"c)
                Dim a, b As Integer
                If Integer.TryParse(ends(0).Trim(), a) Then
                    If ends.Length < 2 OrElse Not Integer.TryParse(ends(1).Trim(), b) Then b = If(ends.Length < 2, a, nPages)
                    For n = Math.Max(1, a) To Math.Min(nPages, b)
                        res.Add(n)
                    Next
                End If
            Next
            Return res
        End Function
    End Class

End Namespace
