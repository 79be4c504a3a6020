Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports CaldaZa
Imports PdfSharp.Drawing
Imports Xunit

''' <summary>
''' The engine's core jobs through CTaskProc, called as TaskLauncher's TLCore calls it: file
''' information of a PDF, an image and a Word file (Aspose.Words stand-in); text, XML, vCard and
''' vCalendar files to PDF; several PDFs combined into one. Inputs are made here, outputs are read
''' back.
''' </summary>
Public Class CoreJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Per-test working folder with a GUID in its name, so each test instance gets its own inputs,
    ''' engine log and output folders, and Dispose can delete them all at once.
    ''' </summary>
    Private ReadOnly m_sDir As String
    ''' <summary>
    ''' Engine under test, initialised in the constructor; Convert_MissingSourceOrNoInit shows that
    ''' a CTaskProc which has not been through Init answers NotInitialized, so Init must come before
    ''' any job call.
    ''' </summary>
    Private ReadOnly m_tp As CTaskProc

    Public Sub New()
        ' The "N" format writes the GUID as 32 hex digits with no hyphens, which keeps the folder
        ' name to plain path characters.
        m_sDir = Path.Combine(Path.GetTempPath(), "CaldaZaCore-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_sDir)
        m_tp = New CTaskProc()
        ' The log and the temp folder both live inside m_sDir, so the recursive delete in Dispose
        ' also removes whatever the engine wrote there.
        m_tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "engine.log"),
            .m_sTempFolderPath = m_sDir,
            .m_bUseABC = True})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_tp.Release()
        ' The delete is wrapped in an empty Catch so that a folder that cannot be removed does not
        ' turn a test whose assertions passed into a failure.
        Try
            Directory.Delete(m_sDir, True)
        Catch
        End Try
    End Sub

#Region "Inputs"

    ''' <summary>
    ''' Three pages: A4 with a red box, Letter left blank, A4 with a grey box; title "Core test"
    ''' and one attached text file.
    ''' </summary>
    Private Function MakePdf(sName As String, Optional nPages As Integer = 3) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        Using doc As New PdfSharp.Pdf.PdfDocument()
            doc.Info.Title = "Core test"
            ' Pages are numbered from 1; with nPages = 5 (PageRange test), pages 4 and 5 take the
            ' Else branches too and become grey-boxed A4 pages.
            For i As Integer = 1 To nPages
                Dim page As PdfSharp.Pdf.PdfPage = doc.AddPage()
                ' Sizes are in points: A4 is 595 × 842 and Letter 612 × 792. At 72 points per
                ' inch, 595/72 ≈ 8.26 in and 612/72 = 8.5 in, the figures PdfInfo expects.
                page.Width = PdfSharp.Drawing.XUnit.FromPoint(If(i = 2, 612, 595))
                page.Height = PdfSharp.Drawing.XUnit.FromPoint(If(i = 2, 792, 842))
                If i <> 2 Then
                    Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                        ' Only page 1 gets a colour fill, so the colour count is 1 and the grey
                        ' count is 2. That grey count covers the blank page 2 and the grey-boxed
                        ' page 3.
                        gfx.DrawRectangle(If(i = 1, XBrushes.Red, XBrushes.Gray), 100, 100, 300, 300)
                    End Using
                End If
            Next
            Using ms As New MemoryStream(Encoding.ASCII.GetBytes("attached"))
                ' This single attachment is what GetEmbeddedFilesList must report as exactly one
                ' entry.
                doc.AddEmbeddedFile("note.txt", ms)
            End Using
            doc.Save(sFile)
        End Using
        Return sFile
    End Function

    Private Function MakeText(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        ' UTF8Encoding(False) writes no byte-order mark. The emoji check in TextToPdf relies on
        ' this, because the encoding must then be told from the byte sequences alone.
        File.WriteAllText(sFile, sText, New UTF8Encoding(False))
        Return sFile
    End Function

    ''' <summary>
    ''' A Word document whose custom XML part carries a SharePoint document ID.
    ''' </summary>
    Private Function MakeDocx(sName As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        ' In Create mode a ZipArchive lets only one entry be open for writing at a time. Each put
        ' call disposes its StreamWriter, which closes the entry before the next CreateEntry.
        Using z As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
            Dim put = Sub(sEntry As String, sContent As String)
                          Using w As New StreamWriter(z.CreateEntry(sEntry).Open(), New UTF8Encoding(False))
                              w.Write(sContent)
                          End Using
                      End Sub
            ' The content-types part maps word/document.xml to the main document type, and
            ' _rels/.rels points the package at it; without both, the file is not a readable Word
            ' package.
            put("[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>")
            put("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>")
            ' The w:br with type "page" between the two paragraphs is what makes WordInfo count 2
            ' pages.
            put("word/document.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>First page</w:t></w:r></w:p><w:p><w:r><w:br w:type=""page""/></w:r></w:p><w:p><w:r><w:t>Second page</w:t></w:r></w:p></w:body></w:document>")
            ' The _dlc_DocId element in the sharepoint/v3 namespace holds the value
            ' GetDocumentIdMetadata must return under the SharePointID key, here "DOCID-42".
            put("customXml/item1.xml", "<?xml version=""1.0""?><p:properties xmlns:p=""http://schemas.microsoft.com/office/2006/metadata/properties""><documentManagement><_dlc_DocId xmlns=""http://schemas.microsoft.com/sharepoint/v3"">DOCID-42</_dlc_DocId></documentManagement></p:properties>")
        End Using
        Return sFile
    End Function

    Private Function NewConvert(sFile As String, helper As ITaskProc.EHelperID) As ITaskProc.Convert_DataExchange
        ' The type of SaveSettings picks the output format: CPDFSaveSettings here, while
        ' individual tests swap in CTIFFSaveSettings or CTEXTSaveSettings. Every PDF conversion
        ' writes to the shared "out" folder.
        Dim dx As New ITaskProc.Convert_DataExchange With {
            .sFile = sFile,
            .helperID = helper,
            .SaveSettings = New ITaskProc.CPDFSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "out"), .sPageRange = "all"}}
        dx.mw.srcFilepath = sFile
        ' The placeholders expand at output time: a source "notes.txt" converted to PDF becomes
        ' "notes.pdf". CombineSeveralPdfsIntoOne shows {*DstFileExt} expanding to "pdf" without
        ' the dot.
        dx.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Return dx
    End Function

    ''' <summary>
    ''' The text of every page of a PDF, read back through PDFium.
    ''' </summary>
    Private Shared Function PdfPagesText(sFile As String) As List(Of String)
        Dim res As New List(Of String)
        ' Initialize and Release are paired on every call, with Release in Finally, so the PDFium
        ' library is shut down even when Load throws on a bad output file.
        Patagames.Pdf.Net.PdfCommon.Initialize()
        Try
            Using doc As Patagames.Pdf.Net.PdfDocument = Patagames.Pdf.Net.PdfDocument.Load(sFile)
                For Each page As Patagames.Pdf.Net.PdfPage In doc.Pages
                    ' The bounds run from (0, page.Height) to (page.Width, 0), a rectangle in page
                    ' points that covers the whole page, so all of the page's text comes back.
                    res.Add(page.Text.GetBoundedText(0, page.Height, page.Width, 0))
                Next
            End Using
        Finally
            Patagames.Pdf.Net.PdfCommon.Release()
        End Try
        Return res
    End Function

    Private Function ConvertToPdf(sFile As String, helper As ITaskProc.EHelperID) As String
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(sFile, helper)
        ' Callers get back a path only after these checks pass: the call returned Ok, exactly one
        ' file was reported, it exists, it has a .pdf extension and its reported m_nFileSize
        ' equals its size on disk.
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        Assert.Single(dx.saOutFilesList)
        Dim sOut As String = dx.saOutFilesList(0).m_sFileName
        Assert.True(File.Exists(sOut), sOut)
        Assert.Equal(".pdf", Path.GetExtension(sOut))
        Assert.Equal(New FileInfo(sOut).Length, dx.saOutFilesList(0).m_nFileSize)
        Return sOut
    End Function

#End Region

#Region "File information"

    <Fact>
    Public Sub PdfInfo_PagesSizesTypeMetadataAttachmentsColourAndBlankPages()
        Dim sPdf As String = MakePdf("info.pdf")
        Dim dx As New ITaskProc.GetInfo_DataExchange With {
            .sFile = sPdf, .sPageRange = "all",
            .nMode = ITaskProc.EGetInfoMode.GetPages Or ITaskProc.EGetInfoMode.GetColorPages}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Equal(3, dx.nPages)
        Assert.Equal(1, dx.nColorPages)
        Assert.Equal(2, dx.nGrayPages)

        ' GetDocToBePrintedInfo is given no page range and must still count all three pages with
        ' the same colour split as GetDocInfo.
        Dim toPrint As New ITaskProc.GetToBePrintedInfo_DataExchange With {
            .sFile = sPdf, .nMode = ITaskProc.EGetInfoMode.GetPages Or ITaskProc.EGetInfoMode.GetColorPages}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocToBePrintedInfo(toPrint))
        Assert.Equal(3, toPrint.nPages)
        Assert.Equal(1, toPrint.nColorPages)
        Assert.Equal(2, toPrint.nGrayPages)

        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sPdf, .sPageRange = "all", .nMode = ITaskProc.EGetInfoMode.GetPageSizes}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Equal(3, dx.pageSizesList.Count)
        ' No getPageSizeUnits is set, and the expected values are the point sizes divided by 72,
        ' so the default unit is inches. The last argument is the precision: 8.26 and 11.69
        ' compared to one decimal.
        Assert.Equal(8.26, dx.pageSizesList(0).Item2.Width, 1)
        Assert.Equal(11.69, dx.pageSizesList(0).Item2.Height, 1)
        Assert.Equal(8.5, dx.pageSizesList(1).Item2.Width, 1)
        Assert.Equal(11.0, dx.pageSizesList(1).Item2.Height, 1)

        ' Only the file's signature is asked for here, so no page range is needed.
        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sPdf, .nMode = ITaskProc.EGetInfoMode.GetFileTypeBySignature}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Equal(ITaskProc.EFileType.Pdf, dx.nFileType)

        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sPdf, .nMode = ITaskProc.EGetInfoMode.GetFileMetadata}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        ' Single fails if the metadata list holds no PDF entry, or more than one.
        Dim meta As ITaskProc.FileMetadataPdf = dx.metadataList.OfType(Of ITaskProc.FileMetadataPdf)().Single()
        Assert.Equal("Core test", meta.info(ITaskProc.FileMetadataPdf.PDF_Title))

        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sPdf, .nMode = ITaskProc.EGetInfoMode.GetEmbeddedFilesList}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Single(dx.saEmbeddedFilesList)

        ' Blank pages are asked of one helper by its id, as TLCore's NotEmptyPages does.
        dx = New ITaskProc.GetInfo_DataExchange With {
            .sFile = sPdf, .sPageRange = "all", .helperID = ITaskProc.EHelperID.ABCPDF,
            .nMode = ITaskProc.EGetInfoMode.GetNotEmptyPages}
        ' GetFileInfo, unlike GetDocInfo, goes to the helper named by helperID, here
        ' EHelperID.ABCPDF.
        Assert.Equal(Utils.RC.Ok, m_tp.GetFileInfo(dx))
        ' Dashes are turned into commas so the expected "1,3" matches either separator coming
        ' back. Pages 1 and 3 carry boxes and page 2 is blank.
        Assert.Equal("1,3", dx.sNotEmptyPages.Replace("-", ","))
    End Sub

    <Fact>
    Public Sub ImageInfo_OnePageTypeColourAndSize()
        Dim sPng As String = Path.Combine(m_sDir, "pic.png")
        ' A white 300 × 150 bitmap with one blue square, so the single page counts as colour.
        Using bmp As New Bitmap(300, 150)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Blue, 50, 25, 100, 100)
            End Using
            bmp.Save(sPng, Imaging.ImageFormat.Png)
        End Using

        Dim dx As New ITaskProc.GetInfo_DataExchange With {
            .sFile = sPng, .sPageRange = "all",
            .nMode = ITaskProc.EGetInfoMode.GetPages Or ITaskProc.EGetInfoMode.GetColorPages}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Equal(1, dx.nPages)
        Assert.Equal(1, dx.nColorPages)

        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sPng, .nMode = ITaskProc.EGetInfoMode.GetFileTypeBySignature}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Equal(ITaskProc.EFileType.Png, dx.nFileType)

        ' Raster sizes are asked in pixels, as TLCore's PageSizes does.
        dx = New ITaskProc.GetInfo_DataExchange With {
            .sFile = sPng, .sPageRange = "all", .nMode = ITaskProc.EGetInfoMode.GetPageSizes,
            .getPageSizeUnits = ITaskProc.EUnitMeasure.pixels}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Single(dx.pageSizesList)
        ' In pixel units the size equals the bitmap's own dimensions, compared with zero decimals.
        Assert.Equal(300.0, dx.pageSizesList(0).Item2.Width, 0)
        Assert.Equal(150.0, dx.pageSizesList(0).Item2.Height, 0)
    End Sub

    <Fact>
    Public Sub TiffInfo_SizeOfTheChosenPage()
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(MakePdf("sizes.pdf"), ITaskProc.EHelperID.PatagamesPdfium)
        ' Replacing SaveSettings with CTIFFSaveSettings switches the output to TIFF. nResolution
        ' 72 makes pixels equal points, so A4 pages come out 595 px wide.
        dx.SaveSettings = New ITaskProc.CTIFFSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "out"), .sPageRange = "all", .nResolution = 72}
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        ' Page 2 of the multipage TIFF is the Letter page, 612 pixels wide at 72 dpi.
        Dim info As New ITaskProc.GetInfo_DataExchange With {
            .sFile = dx.saOutFilesList(0).m_sFileName, .sPageRange = "2",
            .nMode = ITaskProc.EGetInfoMode.GetPageSizes, .getPageSizeUnits = ITaskProc.EUnitMeasure.pixels}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(info))
        Dim size = Assert.Single(info.pageSizesList)
        ' Item1 holds the page number asked for, not a list index: the list has one entry for
        ' range "2", yet Item1 is 2.
        Assert.Equal(2, size.Item1)
        Assert.Equal(612.0, size.Item2.Width, 0)
    End Sub

    <Fact>
    Public Sub WordInfo_PagesTypeAndDocumentId()
        Dim sDocx As String = MakeDocx("letter.docx")
        Dim dx As New ITaskProc.GetInfo_DataExchange With {
            .sFile = sDocx, .sPageRange = "all", .nMode = ITaskProc.EGetInfoMode.GetPages}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        ' Two pages, split by the page break in word/document.xml.
        Assert.Equal(2, dx.nPages)

        ' GetFileTypeByExt decides by the ".docx" extension.
        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sDocx, .nMode = ITaskProc.EGetInfoMode.GetFileTypeByExt}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Assert.Equal(ITaskProc.EFileType.DocX, dx.nFileType)

        dx = New ITaskProc.GetInfo_DataExchange With {.sFile = sDocx, .nMode = ITaskProc.EGetInfoMode.GetDocumentIdMetadata}
        Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
        Dim meta As ITaskProc.FileMetadataDocX = dx.metadataList.OfType(Of ITaskProc.FileMetadataDocX)().Single()
        Assert.Equal("DOCID-42", meta.info(ITaskProc.FileMetadataDocX.SharePointID))
    End Sub

    <Fact>
    Public Sub PageRange_CountsOnlyTheChosenPages()
        Dim sPdf As String = MakePdf("range.pdf", 5)
        ' Traced on 5 pages: "2-last" is 2–5, giving 4; "1,3-4" gives 3; "last1-last" is 4–5,
        ' giving 2; "4-9" is cut at 5, giving 2; "3-" runs open to 5, giving 3.
        For Each c In {Tuple.Create("2-last", 4), Tuple.Create("1,3-4", 3), Tuple.Create("last1-last", 2), Tuple.Create("4-9", 2), Tuple.Create("3-", 3)}
            Dim dx As New ITaskProc.GetInfo_DataExchange With {.sFile = sPdf, .sPageRange = c.Item1, .nMode = ITaskProc.EGetInfoMode.GetPages}
            Assert.Equal(Utils.RC.Ok, m_tp.GetDocInfo(dx))
            ' Assert.True with a message, rather than Assert.Equal, so a failure names the range
            ' string that miscounted.
            Assert.True(c.Item2 = dx.nPages, c.Item1 & ": " & dx.nPages)
        Next
    End Sub

#End Region

#Region "Conversion to PDF"

    <Fact>
    Public Sub TextToPdf()
        ' CRLF breaks a line within a page, while vbFormFeed starts a new page, hence 2 pages with
        ' both first lines on page 0.
        Dim sTxt As String = MakeText("notes.txt", "Hello CaldaZa" & vbCrLf & "Second line" & vbFormFeed & "Next page")
        Dim pages As List(Of String) = PdfPagesText(ConvertToPdf(sTxt, ITaskProc.EHelperID.TEXT))
        Assert.Equal(2, pages.Count)
        Assert.Contains("Hello CaldaZa", pages(0))
        Assert.Contains("Second line", pages(0))
        Assert.Contains("Next page", pages(1))

        ' Without a BOM, UTF-8 is told by its sequences, a four-byte one (an emoji) included,
        ' before the given code page is taken.
        Dim sEmoji As String = MakeText("emoji.txt", "Smile " & Char.ConvertFromUtf32(&H1F600) & " please")
        ' WebName ("utf-8") is compared rather than the Encoding objects, because UTF8Encoding
        ' equality also compares the byte-order-mark setting. Code page 1252 is the fallback the
        ' text must not fall into.
        Assert.Equal(Encoding.UTF8.WebName, CTEXTHelper.GetPlainTextFileEncoding(sEmoji, 1252).WebName)
    End Sub

    <Fact>
    Public Sub XmlToPdf()
        Dim sXml As String = MakeText("order.xml", "<?xml version=""1.0""?>" & vbCrLf & "<order><item>Blue pen</item></order>")
        Dim pages As List(Of String) = PdfPagesText(ConvertToPdf(sXml, ITaskProc.EHelperID.TEXT))
        ' Markup is kept as literal text: the element tags themselves appear on the single PDF
        ' page.
        Assert.Single(pages)
        Assert.Contains("<item>Blue pen</item>", pages(0))
    End Sub

    <Fact>
    Public Sub XmlToPlainText()
        ' The input mixes an XML comment and a CDATA section. The expected output drops the
        ' comment and unwraps the CDATA with its "<ink>" kept as plain characters.
        Dim sXml As String = MakeText("order.xml", "<?xml version=""1.0""?>" & vbCrLf & "<order><item>Blue pen</item><!-- none --><item><![CDATA[Red <ink>]]></item></order>")
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(sXml, ITaskProc.EHelperID.XML)
        dx.SaveSettings = New ITaskProc.CTEXTSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "out")}
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        Dim sOut As String = dx.saOutFilesList.Single().m_sFileName
        Assert.Equal(".txt", Path.GetExtension(sOut))
        ' The plain-text output is read back as Encoding.Unicode (UTF-16 little-endian), so the
        ' XML helper writes it in that encoding.
        Assert.Equal({"Blue pen", "Red <ink>"}, File.ReadAllLines(sOut, Encoding.Unicode))
    End Sub

    <Fact>
    Public Sub VCardToPdf()
        ' Files written with CRLF and with plain LF line ends read alike.
        For Each sEnd In {vbCrLf, vbLf}
            ' sEnd.Length is 2 for CRLF and 1 for LF, so the two runs write contact2.vcf and
            ' contact1.vcf rather than overwriting each other. The trailing "" ends the file with
            ' a line end.
            Dim sVcf As String = MakeText("contact" & sEnd.Length & ".vcf", String.Join(sEnd, {"BEGIN:VCARD", "VERSION:3.0", "N:Smith;Anna;;;", "FN:Anna Smith", "ORG:Acme Ltd", "TEL;TYPE=WORK:+1 555 0100", "EMAIL:anna@example.com", "END:VCARD", ""}))
            ' Pages are joined with spaces so a field is found whichever page it lands on.
            Dim sText As String = String.Join(" ", PdfPagesText(ConvertToPdf(sVcf, ITaskProc.EHelperID.VCardHelper)))
            Assert.Contains("Anna Smith", sText)
            Assert.Contains("Acme Ltd", sText)
            Assert.Contains("anna@example.com", sText)
        Next
    End Sub

    <Fact>
    Public Sub VCalendarToPdf()
        ' The trailing "" makes the last line end with CRLF, as for the vCard input.
        Dim sIcs As String = MakeText("meeting.ics", String.Join(vbCrLf, {"BEGIN:VCALENDAR", "VERSION:2.0", "PRODID:-//Test//EN", "BEGIN:VEVENT", "UID:1@example.com", "DTSTART:20240305T100000Z", "DTEND:20240305T110000Z", "SUMMARY:Budget review", "LOCATION:Room 4", "END:VEVENT", "END:VCALENDAR", ""}))
        Dim sText As String = String.Join(" ", PdfPagesText(ConvertToPdf(sIcs, ITaskProc.EHelperID.VCalHelper)))
        Assert.Contains("Budget review", sText)
        Assert.Contains("Room 4", sText)
    End Sub

    <Fact>
    Public Sub PdfToText()
        ' Round trip: the PDF made by the TEXT helper is fed back through the Pdfium helper with
        ' text save settings, into a separate "txt" folder.
        Dim sPdf As String = ConvertToPdf(MakeText("notes.txt", "Hello CaldaZa" & vbCrLf & "Second line"), ITaskProc.EHelperID.TEXT)
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(sPdf, ITaskProc.EHelperID.PatagamesPdfium)
        dx.SaveSettings = New ITaskProc.CTEXTSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "txt"), .sPageRange = "all"}
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        Dim sText As String = File.ReadAllText(dx.saOutFilesList.Single().m_sFileName)
        Assert.Contains("Hello CaldaZa", sText)
        Assert.Contains("Second line", sText)
    End Sub

    <Fact>
    Public Sub Convert_MissingSourceOrNoInit()
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(Path.Combine(m_sDir, "none.txt"), ITaskProc.EHelperID.TEXT)
        ' none.txt is never created, so the call must fail with FileNotFound and add nothing to
        ' saOutFilesList.
        Assert.Equal(Utils.RC.FileNotFound, m_tp.ConvertFile(dx))
        Assert.Empty(dx.saOutFilesList)
        Dim tp As New CTaskProc()
        ' The same exchange object goes to a CTaskProc that never had Init, which must answer
        ' NotInitialized rather than look at the file.
        Assert.Equal(Utils.RC.NotInitialized, tp.ConvertFile(dx))
    End Sub

#End Region

#Region "Combine"

    <Fact>
    Public Sub CombineSeveralPdfsIntoOne()
        ' 3 + 1 + 2 = 6 pages. In zero-based order: a.pdf gives A4, Letter, A4 (indices 0–2),
        ' b.pdf gives A4 (3), and c.pdf gives A4, Letter (4–5).
        Dim files As String() = {MakePdf("a.pdf", 3), MakePdf("b.pdf", 1), MakePdf("c.pdf", 2)}
        Dim dx As New ITaskProc.Combine_DataExchange With {
            .helperID = ITaskProc.EHelperID.PatagamesPdfium,
            .saFilesList = files,
            .SaveSettings = New ITaskProc.CPDFSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "out"), .sPageRange = "all"}}
        ' A fixed template without {*SrcFilename}, since several sources feed one output; it
        ' expands to "Combined.pdf".
        dx.mw.outFileNameTemplate = "Combined.{*DstFileExt}"
        Assert.Equal(Utils.RC.Ok, m_tp.CombineFilesList(dx))
        Dim sOut As String = dx.saOutFilesList.Single().m_sFileName
        Assert.Equal("Combined.pdf", Path.GetFileName(sOut))
        ' The result is read with PdfSharp in Import mode, apart from the Pdfium helper that wrote
        ' it.
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(6, doc.PageCount)
            ' Index 1 is a.pdf's Letter page (612 pt) and index 3 is b.pdf's only page (A4, 595
            ' pt), which shows the sources were appended in list order.
            Assert.Equal(612.0, doc.Pages(1).Width.Point, 0)
            Assert.Equal(595.0, doc.Pages(3).Width.Point, 0)
        End Using
    End Sub

#End Region

End Class
