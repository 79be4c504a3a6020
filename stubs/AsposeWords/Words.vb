' Stand-in for Aspose.Words (namespaces Aspose.Words, .Loading, .Layout, .Drawing, .Saving),
' holding only the members that 006_CaldaZa calls (CAsposeWordsHelper, CVCardHelper, CVCalendar).
' There is no word-processing engine here. A Document holds a flow of paragraphs, images, rules
' and page breaks: built with DocumentBuilder, or read from a file's text (.txt, .htm/.html,
' .mht, .xml, .rtf, .docx with its custom XML parts, .odt, .epub); a Word 97-2003 .doc and an
' encrypted file give one paragraph naming the file. Pages are that flow laid out on the
' section's paper; they are saved as PDF (PDFsharp; passwords, PDF/A), text, a plain .docx or a
' TIFF (System.Drawing), and printed through System.Drawing.Printing. Fields, revisions, styles
' and tables' grid are not kept. License.SetLicense unlocks nothing and needs no key.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Aspose.Words

    ''' <summary>
    ''' SetLicense accepts any stream, even one holding no valid licence, while Aspose.Words checks
    ''' the licence and throws on an invalid one.
    ''' </summary>
    Public Class License
        ''' <summary>Accepts the licence stream and unlocks nothing: the stand-in has no licensing.</summary>
        Public Sub SetLicense(ByVal stream As Stream)
        End Sub
    End Class

    Public Class IncorrectPasswordException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class FileCorruptedException
        Inherits Exception
        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class UnsupportedFileFormatException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class DocumentReaderPluginLoadException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Enum Orientation
        Portrait = 1
        Landscape = 2
    End Enum

    ''' <summary>Paper sizes; Custom keeps the section's own width and height.</summary>
    Public Enum PaperSize
        A3 = 0
        A4 = 1
        A5 = 2
        B4 = 3
        B5 = 4
        Executive = 5
        Folio = 6
        Ledger = 7
        Legal = 8
        Letter = 9
        EnvelopeDL = 10
        Quarto = 11
        Statement = 12
        Tabloid = 13
        Paper10x14 = 14
        Paper11x17 = 15
        Custom = 16
    End Enum

    Public Enum ParagraphAlignment
        Left = 0
        Center = 1
        Right = 2
        Justify = 3
    End Enum

    Public Enum LineStyle
        None = 0
        [Single] = 1
    End Enum

    Public Enum BreakType
        ParagraphBreak = 0
        PageBreak = 1
        LineBreak = 6
    End Enum

    Public Enum SectionStart
        Continuous = 0
        NewColumn = 1
        NewPage = 2
        EvenPage = 3
        OddPage = 4
    End Enum

    Public Enum ImportFormatMode
        UseDestinationStyles = 0
        KeepSourceFormatting = 1
        KeepDifferentStyles = 2
    End Enum

    Public Enum RevisionsView
        Final = 0
        Original = 1
    End Enum

    Public Enum SaveFormat
        Unknown = 0
        Docx = 20
        Text = 70
        Pdf = 40
        Tiff = 100
    End Enum

    Public Class PageSetup
        Private m_paper As PaperSize = PaperSize.Letter
        Public Property PageWidth As Double = 612
        Public Property PageHeight As Double = 792
        Public Property LeftMargin As Double = 90
        Public Property RightMargin As Double = 90
        Public Property TopMargin As Double = 72
        Public Property BottomMargin As Double = 72
        Public Property FirstPageTray As Integer
        Public Property OtherPagesTray As Integer
        Public Property SectionStart As SectionStart = SectionStart.NewPage

        ''' <summary>Setting a paper size sets the page width and height (in the current orientation).</summary>
        Public Property PaperSize As PaperSize
            Get
                Return m_paper
            End Get
            Set(value As PaperSize)
                m_paper = value
                Dim inch As SizeF
                Select Case value
                    Case PaperSize.A3 : inch = New SizeF(11.69F, 16.54F)
                    Case PaperSize.A4 : inch = New SizeF(8.27F, 11.69F)
                    Case PaperSize.A5 : inch = New SizeF(5.83F, 8.27F)
                    Case PaperSize.B4 : inch = New SizeF(9.84F, 13.9F)
                    Case PaperSize.B5 : inch = New SizeF(6.93F, 9.84F)
                    Case PaperSize.Executive : inch = New SizeF(7.25F, 10.5F)
                    Case PaperSize.Folio : inch = New SizeF(8.5F, 13.0F)
                    Case PaperSize.Ledger : inch = New SizeF(17.0F, 11.0F)
                    Case PaperSize.Legal : inch = New SizeF(8.5F, 14.0F)
                    Case PaperSize.Letter : inch = New SizeF(8.5F, 11.0F)
                    Case PaperSize.EnvelopeDL : inch = New SizeF(4.33F, 8.66F)
                    Case PaperSize.Quarto : inch = New SizeF(8.46F, 10.83F)
                    Case PaperSize.Statement : inch = New SizeF(5.5F, 8.5F)
                    Case PaperSize.Tabloid, PaperSize.Paper11x17 : inch = New SizeF(11.0F, 17.0F)
                    Case PaperSize.Paper10x14 : inch = New SizeF(10.0F, 14.0F)
                    Case Else : Return
                End Select
                Dim land As Boolean = Orientation = Orientation.Landscape
                PageWidth = If(land, inch.Height, inch.Width) * 72
                PageHeight = If(land, inch.Width, inch.Height) * 72
            End Set
        End Property

        ''' <summary>Turning the orientation swaps the page width and height.</summary>
        Public Property Orientation As Orientation
            Get
                Return If(PageWidth > PageHeight, Orientation.Landscape, Orientation.Portrait)
            End Get
            Set(value As Orientation)
                If value <> Orientation Then
                    Dim t As Double = PageWidth : PageWidth = PageHeight : PageHeight = t
                End If
            End Set
        End Property

        Friend Sub CopyFrom(ByVal o As PageSetup)
            m_paper = o.m_paper : PageWidth = o.PageWidth : PageHeight = o.PageHeight
            LeftMargin = o.LeftMargin : RightMargin = o.RightMargin : TopMargin = o.TopMargin : BottomMargin = o.BottomMargin
            FirstPageTray = o.FirstPageTray : OtherPagesTray = o.OtherPagesTray : SectionStart = o.SectionStart
        End Sub
    End Class

    Public Class Section
        Public ReadOnly Property PageSetup As New PageSetup()
    End Class

    Public Class LayoutOptions
        Public Property Callback As Layout.IPageLayoutCallback
    End Class

    Public Class CustomXmlPart
        Friend Sub New(ByVal data As Byte())
            Me.Data = data
        End Sub
        Public ReadOnly Property Data As Byte()
    End Class

    ''' <summary>Common base of documents, so that nodes can name the document they belong to.</summary>
    Public MustInherit Class DocumentBase
        Friend ReadOnly m_blocks As New List(Of StandInBlock)
        Public MustOverride ReadOnly Property Document As Document
    End Class

    Public Class Document
        Inherits DocumentBase

        Private ReadOnly m_sections As New List(Of Section) From {New Section()}
        Private ReadOnly m_xmlParts As New List(Of CustomXmlPart)
        Private m_pages As List(Of StandInPage) = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal sFile As String, ByVal options As Loading.LoadOptions)
            OriginalFileName = sFile
            If Not File.Exists(sFile) Then Throw New FileNotFoundException("File not found.", sFile)
            Dim ext As String = Path.GetExtension(sFile).ToLowerInvariant()
            Dim head(7) As Byte
            Using fs As FileStream = File.OpenRead(sFile)
                fs.Read(head, 0, head.Length)
            End Using
            Dim isZip As Boolean = head(0) = &H50 AndAlso head(1) = &H4B
            Dim isOle As Boolean = head(0) = &HD0 AndAlso head(1) = &HCF AndAlso head(2) = &H11 AndAlso head(3) = &HE0
            Dim text As String = Nothing
            ' The format is chosen by extension alone, so a valid file with another extension
            ' throws UnsupportedFileFormatException, whereas Aspose.Words detects the format from
            ' the content.
            Select Case ext
                Case ".txt", ".text"
                    text = File.ReadAllText(sFile)
                Case ".htm", ".html", ".xhtml", ".xml"
                    text = StandInLayout.HtmlToText(File.ReadAllText(sFile))
                Case ".mht", ".mhtml"
                    text = StandInLayout.HtmlToText(StandInLayout.MhtToHtml(File.ReadAllText(sFile)))
                Case ".rtf"
                    text = RtfText(File.ReadAllText(sFile, Encoding.Default))
                Case ".docx", ".docm", ".dotx", ".dotm", ".odt", ".epub", ".doc", ".dot"
                    If isOle AndAlso ext <> ".doc" AndAlso ext <> ".dot" Then
                        ' An encrypted Office Open XML file is an OLE container.
                        If String.IsNullOrEmpty(options?.Password) Then Throw New IncorrectPasswordException("The document is encrypted and no password was given.")
                        ' Any non-empty password passes and nothing is decrypted, unlike
                        ' Aspose.Words, which decrypts with the right password and throws
                        ' IncorrectPasswordException on a wrong one.
                        text = NamedOnly(sFile, "an encrypted document, which the stand-in does not decrypt")
                    ElseIf ext = ".doc" OrElse ext = ".dot" Then
                        If Not isOle Then Throw New FileCorruptedException("'" & sFile & "' is not a Word 97-2003 document.")
                        ' Aspose.Words reads the text and formatting of a .doc or .dot, but here
                        ' the result is only the one paragraph naming the file.
                        text = NamedOnly(sFile, "a Word 97-2003 document, whose text the stand-in does not read")
                    ElseIf Not isZip Then
                        Throw New FileCorruptedException("'" & sFile & "' is not a valid " & ext & " package.")
                    Else
                        text = ZipText(sFile, ext)
                    End If
                Case Else
                    Throw New UnsupportedFileFormatException("Unsupported file format: " & ext)
            End Select
            For Each para As String In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
                If para = ChrW(12) Then
                    m_blocks.Add(New StandInBlock With {.Kind = "break"})
                Else
                    m_blocks.Add(New StandInBlock With {.Text = para, .FontSize = 11})
                End If
            Next
        End Sub

        Private Shared Function NamedOnly(ByVal sFile As String, ByVal what As String) As String
            Return Path.GetFileName(sFile) & ": " & what & "."
        End Function

        Private Shared Function RtfText(ByVal rtf As String) As String
            Dim s As String = Regex.Replace(rtf, "\{\\\*[^{}]*(\{[^{}]*\}[^{}]*)*\}", "")
            s = Regex.Replace(s, "\{\\(fonttbl|colortbl|stylesheet|info)[^{}]*(\{[^{}]*\}[^{}]*)*\}", "")
            s = Regex.Replace(s, "\\'([0-9a-fA-F]{2})", Function(m) Encoding.Default.GetString(New Byte() {Convert.ToByte(m.Groups(1).Value, 16)}))
            s = Regex.Replace(s, "\\u(-?\d+)\??", Function(m) ChrW(CInt(m.Groups(1).Value) And &HFFFF).ToString())
            s = Regex.Replace(s, "\\(par|line)\b ?", vbLf)
            s = Regex.Replace(s, "\\page\b ?", vbLf & ChrW(12) & vbLf)
            s = Regex.Replace(s, "\\tab\b ?", vbTab)
            s = Regex.Replace(s, "\\[a-zA-Z]+-?\d* ?", "")
            s = s.Replace("\{", "{").Replace("\}", "}").Replace("\\", "\")
            s = Regex.Replace(s, "[{}\r\n]", "")
            Return s.Trim()
        End Function

        ' Text of a zipped document: WordprocessingML paragraphs, OpenDocument paragraphs or the
        ' XHTML files of an EPUB; custom XML parts of a .docx are kept.
        Private Function ZipText(ByVal sFile As String, ByVal ext As String) As String
            Try
                Using z As ZipArchive = ZipFile.OpenRead(sFile)
                    Dim read = Function(name As String) As String
                                   Dim e As ZipArchiveEntry = z.GetEntry(name)
                                   If e Is Nothing Then Return Nothing
                                   Using sr As New StreamReader(e.Open())
                                       Return sr.ReadToEnd()
                                   End Using
                               End Function
                    Select Case ext
                        Case ".odt"
                            Dim xml As String = read("content.xml")
                            If xml Is Nothing Then Throw New FileCorruptedException("content.xml is missing.")
                            xml = Regex.Replace(xml, "<text:(p|h)\b[^>]*/>", vbLf)
                            xml = Regex.Replace(xml, "</text:(p|h)>", vbLf)
                            xml = Regex.Replace(xml, "<text:tab\s*/>", vbTab)
                            Return System.Net.WebUtility.HtmlDecode(Regex.Replace(xml, "<[^>]*>", "")).Trim(ControlChars.Lf)
                        Case ".epub"
                            Dim sb As New StringBuilder()
                            For Each e As ZipArchiveEntry In z.Entries.OrderBy(Function(x) x.FullName)
                                If Regex.IsMatch(e.FullName, "\.(x?html?)$", RegexOptions.IgnoreCase) Then
                                    sb.AppendLine(StandInLayout.HtmlToText(read(e.FullName)))
                                    sb.AppendLine(ChrW(12))
                                End If
                            Next
                            Return sb.ToString().TrimEnd(ChrW(12), ControlChars.Cr, ControlChars.Lf)
                        Case Else
                            Dim xml As String = read("word/document.xml")
                            If xml Is Nothing Then Throw New FileCorruptedException("word/document.xml is missing.")
                            For Each e As ZipArchiveEntry In z.Entries
                                If Regex.IsMatch(e.FullName, "^customXml/item\d+\.xml$", RegexOptions.IgnoreCase) Then
                                    Using ms As New MemoryStream(), s As Stream = e.Open()
                                        s.CopyTo(ms)
                                        m_xmlParts.Add(New CustomXmlPart(ms.ToArray()))
                                    End Using
                                End If
                            Next
                            xml = Regex.Replace(xml, "<w:br\b[^>]*w:type=""page""[^>]*/>", "</w:p>" & ChrW(12) & "</w:p>")
                            xml = Regex.Replace(xml, "<w:tab\s*/>", vbTab)
                            xml = Regex.Replace(xml, "<w:br\b[^>]*/>", vbLf)
                            xml = Regex.Replace(xml, "</w:p>", vbLf)
                            xml = Regex.Replace(xml, "<w:instrText\b.*?</w:instrText>", "", RegexOptions.Singleline)
                            xml = Regex.Replace(xml, "<[^>]*>", "")
                            Return System.Net.WebUtility.HtmlDecode(xml).Replace(ChrW(12) & vbLf, vbLf & ChrW(12) & vbLf).TrimEnd(ControlChars.Lf)
                    End Select
                End Using
            Catch ex As InvalidDataException
                Throw New FileCorruptedException(ex.Message, ex)
            End Try
        End Function

        Public Overrides ReadOnly Property Document As Document
            Get
                Return Me
            End Get
        End Property

        Public Property OriginalFileName As String
        Public Property ShowGrammaticalErrors As Boolean
        Public Property ShowSpellingErrors As Boolean
        Public Property RevisionsView As RevisionsView
        Public ReadOnly Property LayoutOptions As New LayoutOptions()

        Public ReadOnly Property Sections As IEnumerable(Of Section)
            Get
                Return m_sections
            End Get
        End Property

        Public ReadOnly Property FirstSection As Section
            Get
                Return m_sections(0)
            End Get
        End Property

        Public ReadOnly Property CustomXmlParts As IEnumerable(Of CustomXmlPart)
            Get
                Return m_xmlParts
            End Get
        End Property

        ''' <summary>Fields keep the results the file holds: there is nothing to update.</summary>
        Public Sub UpdateFields()
        End Sub

        ''' <summary>Only the text that the file shows is read, so there are no revisions left to accept.</summary>
        Public Sub AcceptAllRevisions()
        End Sub

        ''' <summary>Lays the content out again on the first section's paper; the layout callback
        ''' hears of every page.</summary>
        Public Sub UpdatePageLayout()
            Dim ps As PageSetup = FirstSection.PageSetup
            m_pages = StandInLayout.Flow(m_blocks, ps.PageWidth, ps.PageHeight, ps.LeftMargin, ps.TopMargin, ps.RightMargin, ps.BottomMargin)
            If LayoutOptions.Callback IsNot Nothing Then
                For i As Integer = 1 To m_pages.Count
                    LayoutOptions.Callback.Notify(New Layout.PageLayoutCallbackArgs(Me, i))
                Next
            End If
        End Sub

        Friend Function Pages() As List(Of StandInPage)
            If m_pages Is Nothing Then UpdatePageLayout()
            Return m_pages
        End Function

        Public ReadOnly Property PageCount As Integer
            Get
                Return Pages().Count
            End Get
        End Property

        ''' <summary>Appends the other document's content; its first section's start decides
        ''' whether it begins on a new page.</summary>
        Public Sub AppendDocument(ByVal src As Document, ByVal mode As ImportFormatMode)
            ' The mode is never read, and only the source's blocks and XML parts are taken: its
            ' sections and their own page setup are not appended as Aspose.Words appends them, and
            ' the same block objects end up in both documents rather than imported copies.
            If src.FirstSection.PageSetup.SectionStart <> SectionStart.Continuous Then m_blocks.Add(New StandInBlock With {.Kind = "break"})
            m_blocks.AddRange(src.m_blocks)
            m_xmlParts.AddRange(src.m_xmlParts)
            m_pages = Nothing
        End Sub

        Friend Sub Changed()
            m_pages = Nothing
        End Sub

        ''' <summary>Prints all pages, or FromPage..ToPage when the settings ask for some pages.</summary>
        Public Sub Print(ByVal ps As System.Drawing.Printing.PrinterSettings, ByVal documentName As String)
            Dim pages As List(Of StandInPage) = Me.Pages()
            Dim some As Boolean = ps IsNot Nothing AndAlso ps.PrintRange = System.Drawing.Printing.PrintRange.SomePages
            StandInLayout.PrintPages(pages, ps, Nothing, documentName, If(some, ps.FromPage, 1), If(some, ps.ToPage, pages.Count))
        End Sub

        Public Sub Save(ByVal sFile As String, ByVal options As Saving.SaveOptions)
            Dim fmt As SaveFormat = If(options Is Nothing, SaveFormatOf(sFile), options.SaveFormat)
            Select Case fmt
                Case SaveFormat.Pdf
                    Dim pdf As Saving.PdfSaveOptions = TryCast(options, Saving.PdfSaveOptions)
                    Dim pdfA As Boolean = pdf IsNot Nothing AndAlso (pdf.Compliance = Saving.PdfCompliance.PdfA1a OrElse pdf.Compliance = Saving.PdfCompliance.PdfA1b)
                    StandInLayout.SavePdf(Pages(), sFile, pdf?.EncryptionDetails?.UserPassword, pdf?.EncryptionDetails?.OwnerPassword, pdfA, Path.GetFileNameWithoutExtension(If(OriginalFileName, sFile)))
                Case SaveFormat.Text
                    File.WriteAllText(sFile, PlainText(), Encoding.UTF8)
                Case SaveFormat.Docx
                    SaveDocx(sFile)
                Case SaveFormat.Tiff
                    SaveTiff(sFile, 150)
                Case Else
                    ' Unknown, and any format not handled above, throws here. With no options the
                    ' format comes from the extension, so only .pdf, .txt, .docx, .tif and .tiff
                    ' can be saved that way.
                    Throw New NotSupportedException("The stand-in saves PDF, text, DOCX and TIFF only.")
            End Select
        End Sub

        Private Shared Function SaveFormatOf(ByVal sFile As String) As SaveFormat
            Select Case Path.GetExtension(sFile).ToLowerInvariant()
                Case ".pdf" : Return SaveFormat.Pdf
                Case ".txt" : Return SaveFormat.Text
                Case ".docx" : Return SaveFormat.Docx
                Case ".tif", ".tiff" : Return SaveFormat.Tiff
            End Select
            Return SaveFormat.Unknown
        End Function

        Private Function PlainText() As String
            Return String.Join(vbCrLf, m_blocks.Where(Function(b) b.Kind = "text" OrElse b.Kind = "break").Select(Function(b) If(b.Kind = "break", ChrW(12).ToString(), b.Text)))
        End Function

        ' A minimal WordprocessingML package: one paragraph per text block, page breaks kept.
        Private Sub SaveDocx(ByVal sFile As String)
            If File.Exists(sFile) Then File.Delete(sFile)
            Using z As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
                Dim put = Sub(name As String, content As String)
                              Using sw As New StreamWriter(z.CreateEntry(name).Open(), New UTF8Encoding(False))
                                  sw.Write(content)
                              End Using
                          End Sub
                put("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>")
                put("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>")
                Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>")
                For Each b As StandInBlock In m_blocks
                    If b.Kind = "break" Then
                        sb.Append("<w:p><w:r><w:br w:type=""page""/></w:r></w:p>")
                    ElseIf b.Kind = "text" Then
                        sb.Append("<w:p><w:r>").Append(If(b.Bold, "<w:rPr><w:b/></w:rPr>", "")).Append("<w:t xml:space=""preserve"">").Append(System.Security.SecurityElement.Escape(b.Text)).Append("</w:t></w:r></w:p>")
                    End If
                Next
                Dim ps As PageSetup = FirstSection.PageSetup
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "<w:sectPr><w:pgSz w:w=""{0}"" w:h=""{1}""/><w:pgMar w:top=""{2}"" w:right=""{3}"" w:bottom=""{4}"" w:left=""{5}""/></w:sectPr></w:body></w:document>",
                                CInt(ps.PageWidth * 20), CInt(ps.PageHeight * 20), CInt(ps.TopMargin * 20), CInt(ps.RightMargin * 20), CInt(ps.BottomMargin * 20), CInt(ps.LeftMargin * 20))
                put("word/document.xml", sb.ToString())
            End Using
        End Sub

        ' Every page drawn with System.Drawing into one multi-page TIFF.
        Private Sub SaveTiff(ByVal sFile As String, ByVal dpi As Integer)
            Dim bitmaps As New List(Of Bitmap)
            Try
                For Each p As StandInPage In Pages()
                    Dim bmp As New Bitmap(CInt(p.Width * dpi / 72), CInt(p.Height * dpi / 72))
                    bmp.SetResolution(dpi, dpi)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.White)
                        StandInLayout.Paint(p, g)
                    End Using
                    bitmaps.Add(bmp)
                Next
                StandInTiff.Save(bitmaps, sFile)
            Finally
                For Each b As Bitmap In bitmaps
                    b.Dispose()
                Next
            End Try
        End Sub
    End Class

    Public Class ParagraphFormat
        Public Property Alignment As ParagraphAlignment = ParagraphAlignment.Left
    End Class

    Public Class Shading
        Public Property BackgroundPatternColor As Color = Color.Empty
    End Class

    Public Class Font
        Public Property Color As Color = Color.Black
        Public Property Bold As Boolean
        Public Property Size As Double = 11
        Public Property Name As String = "Arial"
        Public ReadOnly Property Shading As New Shading()
    End Class

    Public Class Border
        Public Property LineStyle As LineStyle = LineStyle.Single
    End Class

    Public Class RowFormat
        Public ReadOnly Property Borders As New Border()
    End Class

    ''' <summary>Writes into a document's flow; table cells become paragraphs of their own.</summary>
    Public Class DocumentBuilder
        Private ReadOnly m_doc As Document
        Private m_para As StandInBlock = Nothing

        Public Sub New(ByVal doc As Document)
            m_doc = doc
        End Sub

        Public ReadOnly Property ParagraphFormat As New ParagraphFormat()
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property RowFormat As New RowFormat()

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return m_doc.FirstSection.PageSetup
            End Get
        End Property

        Private Sub EndParagraph()
            m_para = Nothing
            m_doc.Changed()
        End Sub

        Public Sub Write(ByVal text As String)
            If m_para Is Nothing Then
                ' Font and alignment are read only when a paragraph starts, so changing Font
                ' mid-paragraph has no effect until the next one, unlike Aspose.Words, which
                ' formats each run. Mod 3 turns Justify (3) into 0, that is Left.
                m_para = New StandInBlock With {.FontName = Font.Name, .FontSize = Font.Size, .Bold = Font.Bold, .Color = Font.Color, .Align = CInt(ParagraphFormat.Alignment) Mod 3}
                m_doc.m_blocks.Add(m_para)
            End If
            m_para.Text &= text
            m_doc.Changed()
        End Sub

        Public Sub Writeln(Optional ByVal text As String = "")
            Write(text)
            EndParagraph()
        End Sub

        Public Sub InsertHtml(ByVal html As String)
            EndParagraph()
            ' The HTML becomes plain lines in the builder's font, so its own formatting is lost
            ' and Bold is not carried, where Aspose.Words keeps the markup's formatting.
            For Each line As String In StandInLayout.HtmlToText(html).Split(ControlChars.Lf)
                m_doc.m_blocks.Add(New StandInBlock With {.Text = line, .FontName = Font.Name, .FontSize = Font.Size, .Color = Font.Color})
            Next
        End Sub

        Public Sub InsertImage(ByVal img As Image, ByVal width As Double, ByVal height As Double)
            EndParagraph()
            If img IsNot Nothing Then m_doc.m_blocks.Add(New StandInBlock With {.Kind = "image", .Image = New Bitmap(img), .W = width, .H = height})
        End Sub

        Public Sub InsertNode(ByVal node As Drawing.Shape)
            EndParagraph()
            ' Only line shapes are kept, so a rectangle is dropped, whereas Aspose.Words inserts
            ' any shape.
            If node IsNot Nothing AndAlso node.ShapeType = Drawing.ShapeType.Line Then
                m_doc.m_blocks.Add(New StandInBlock With {.Kind = "rule", .W = node.Width, .H = node.Height, .Color = If(node.Filled, node.FillColor, Color.Black)})
            End If
        End Sub

        Public Sub InsertBreak(ByVal type As BreakType)
            EndParagraph()
            ' A LineBreak ends the paragraph here just as a ParagraphBreak does, whereas
            ' Aspose.Words puts a line break inside the same paragraph.
            If type = BreakType.PageBreak Then m_doc.m_blocks.Add(New StandInBlock With {.Kind = "break"})
        End Sub

        Public Sub StartTable()
            EndParagraph()
        End Sub

        Public Sub InsertCell()
            EndParagraph()
        End Sub

        Public Sub EndRow()
            EndParagraph()
        End Sub

        Public Sub EndTable()
            EndParagraph()
        End Sub
    End Class
End Namespace

Namespace Aspose.Words.Loading
    Public Class LoadOptions
        Public Property Password As String
    End Class
End Namespace

Namespace Aspose.Words.Layout
    Public Class PageLayoutCallbackArgs
        Friend Sub New(ByVal doc As Document, ByVal pageIndex As Integer)
            Document = doc
            Me.PageIndex = pageIndex
        End Sub
        Public ReadOnly Property Document As Document
        Public ReadOnly Property PageIndex As Integer
    End Class

    Public Interface IPageLayoutCallback
        Sub Notify(ByVal args As PageLayoutCallbackArgs)
    End Interface
End Namespace

Namespace Aspose.Words.Drawing
    Public Enum ShapeType
        Rectangle = 1
        Line = 20
    End Enum

    Public Class Shape
        Public Sub New(ByVal doc As DocumentBase, ByVal type As ShapeType)
            Document = doc
            ShapeType = type
        End Sub
        Public ReadOnly Property Document As DocumentBase
        Public ReadOnly Property ShapeType As ShapeType
        Public Property Width As Double
        Public Property Height As Double
        Public Property FillColor As Color = Color.Black
        Public Property Filled As Boolean
    End Class
End Namespace

Namespace Aspose.Words.Saving
    Public Enum PdfCompliance
        Pdf15 = 0
        PdfA1a = 1
        PdfA1b = 2
        Pdf17 = 3
    End Enum

    Public Class PdfEncryptionDetails
        Public Sub New(ByVal userPassword As String, ByVal ownerPassword As String)
            Me.UserPassword = userPassword
            Me.OwnerPassword = ownerPassword
        End Sub
        Public ReadOnly Property UserPassword As String
        Public ReadOnly Property OwnerPassword As String
    End Class

    Public NotInheritable Class PageSet
        Public Shared ReadOnly All As New PageSet()
    End Class

    Public Class SaveOptions
        Public Property SaveFormat As SaveFormat

        Public Shared Function CreateSaveOptions(ByVal format As SaveFormat) As SaveOptions
            ' Only PDF gets its own options class, whereas Aspose.Words returns format-specific
            ' classes for text, DOCX and TIFF as well.
            If format = SaveFormat.Pdf Then Return New PdfSaveOptions()
            Return New SaveOptions With {.SaveFormat = format}
        End Function
    End Class

    Public Class PdfSaveOptions
        Inherits SaveOptions
        Public Sub New()
            SaveFormat = SaveFormat.Pdf
        End Sub
        Public Property Compliance As PdfCompliance = PdfCompliance.Pdf17
        ''' <summary>
        ''' Save reads only SaveFormat, Compliance and EncryptionDetails, so PreserveFormFields,
        ''' PageSet, UseHighQualityRendering and UseAntiAliasing change nothing and every page is
        ''' always written. Pdf15 and Pdf17 also save alike. Aspose.Words honours all of these.
        ''' </summary>
        Public Property PreserveFormFields As Boolean
        Public Property EncryptionDetails As PdfEncryptionDetails
        Public Property PageSet As PageSet = PageSet.All
        Public Property UseHighQualityRendering As Boolean
        Public Property UseAntiAliasing As Boolean
    End Class
End Namespace
