Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports CaldaZa
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The jobs the engine hands to outside programs, through CTaskProc as TaskLauncher's TLCore calls
''' it: printing through notepad, wordpad, WBHelper, DRHelper and the eDrawings helper (to the CUPS
''' PDF printer, .ci/cups.sh); HTML to PDF through Chrome (Debian's chromium) and the Qt converter;
''' PCL and PostScript through GhostPCL (PCL.GhostPCLPath; PostScript goes on to Debian's gs). The
''' programs are the stand-ins in stubs/, copied beside the tests. ZPL labels to PDF through the label
''' service stand-in that .ci/servers.sh starts on 127.0.0.1:8089. Inputs are made here, outputs are
''' read back.
''' </summary>
Public Class OutsideProgramsJobsTests
    Implements IDisposable

    Private Const PrinterName As String = "PDF"
    Private ReadOnly m_sDir As String
    Private ReadOnly m_sMark As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly m_tp As CTaskProc

    Public Sub New()
        ' Each test gets a fresh instance of this class under xUnit, so every test works in its
        ' own uniquely named temporary folder, and Dispose removes it again.
        m_sDir = Path.Combine(Path.GetTempPath(), "CaldaZaOutside-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_sDir)
        m_tp = New CTaskProc()
        ' The log path is given with backslashes, while EngineLog reads the same file through the
        ' system's own path, so the log checks in the tests only pass if both forms reach one
        ' file; 60000 ms is a one-minute timeout.
        m_tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "engine.log").Replace("/"c, "\"c),
            .m_sTempFolderPath = m_sDir,
            .nTimeoutInMilliseconds = 60000})
    End Sub

    ''' <summary>
    ''' The engine is released before the folder is deleted because its log and temporary files live
    ''' in that folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_tp.Release()
        ' A failed delete, such as a file still held open, is swallowed so that cleanup never
        ' turns a passing test into a failure.
        Try
            Directory.Delete(m_sDir, True)
        Catch
        End Try
    End Sub

#Region "Inputs and read-back"

    ''' <summary>
    ''' The text is written as UTF-8 without a byte-order mark, so the file starts with exactly the
    ''' given characters: the PostScript inputs need "%!PS" and the PCL input needs ESC E as their
    ''' first bytes.
    ''' </summary>
    Private Function MakeFile(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        File.WriteAllText(sFile, sText, New UTF8Encoding(False))
        Return sFile
    End Function

    ''' <summary>
    ''' Each dictionary key becomes an entry path and its value the entry's UTF-8 text without a
    ''' mark; the archive is closed by the outer Using before the path is returned, so the file on
    ''' disk is a complete zip.
    ''' </summary>
    Private Function MakeZip(sName As String, parts As Dictionary(Of String, String)) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        Using z As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
            For Each kv In parts
                Using w As New StreamWriter(z.CreateEntry(kv.Key).Open(), New UTF8Encoding(False))
                    w.Write(kv.Value)
                End Using
            Next
        End Using
        Return sFile
    End Function

    ''' <summary>A DWFx (XPS) package of one page holding the text sText.</summary>
    Private Function MakeXps(sName As String, sText As String) As String
        ' The same XPS namespace is shared by the sequence, document and page parts.
        Const sNs As String = "http://schemas.microsoft.com/xps/2005/06"
        ' The chain runs content types, then the root relationship to the sequence, then the
        ' document, then the page. The page's 816 x 1056 are in XPS units of 1/96 inch, so it is
        ' 8.5 x 11 inches.
        Return MakeZip(sName, New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""fdseq"" ContentType=""application/vnd.ms-package.xps-fixeddocumentsequence+xml""/><Default Extension=""fdoc"" ContentType=""application/vnd.ms-package.xps-fixeddocument+xml""/><Default Extension=""fpage"" ContentType=""application/vnd.ms-package.xps-fixedpage+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""r1"" Type=""http://schemas.microsoft.com/xps/2005/06/fixedrepresentation"" Target=""/FixedDocumentSequence.fdseq""/></Relationships>"},
            {"FixedDocumentSequence.fdseq", "<FixedDocumentSequence xmlns=""" & sNs & """><DocumentReference Source=""/Documents/1/FixedDocument.fdoc""/></FixedDocumentSequence>"},
            {"Documents/1/FixedDocument.fdoc", "<FixedDocument xmlns=""" & sNs & """><PageContent Source=""Pages/1.fpage""/></FixedDocument>"},
            {"Documents/1/Pages/1.fpage", "<FixedPage xmlns=""" & sNs & """ Width=""816"" Height=""1056"" xml:lang=""en-US""><Glyphs Fill=""#FF000000"" FontUri=""/Resources/f.ttf"" FontRenderingEmSize=""24"" OriginX=""96"" OriginY=""120"" UnicodeString=""" & sText & """/></FixedPage>"}})
    End Function

    ''' <summary>
    ''' PDF save settings are used when none are passed. Every output goes to the "out" subfolder
    ''' and is named after the source with the target extension, so page.html becomes page.pdf.
    ''' </summary>
    Private Function NewConvert(sFile As String, helper As ITaskProc.EHelperID, Optional ss As ITaskProc.CSaveSettings = Nothing) As ITaskProc.Convert_DataExchange
        ss = If(ss, New ITaskProc.CPDFSaveSettings())
        ss.sOutFolder = Path.Combine(m_sDir, "out")
        ss.sPageRange = "all"
        Dim dx As New ITaskProc.Convert_DataExchange With {.sFile = sFile, .helperID = helper, .SaveSettings = ss}
        dx.mw.srcFilepath = sFile
        dx.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Return dx
    End Function

    ''' <summary>Converts and returns the one output file, in this system's slashes.</summary>
    Private Function Convert(dx As ITaskProc.Convert_DataExchange) As String
        ' Besides a result of Ok, exactly one output must be listed; Assert.Single fails a job
        ' that produced none or several.
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        Dim f As ITaskProc.CFileData = Assert.Single(dx.saOutFilesList)
        Assert.True(File.Exists(f.m_sFileName), f.m_sFileName)
        ' The size the engine reports must equal the size on disk, so a truncated or rewritten
        ' output fails here.
        Assert.Equal(New FileInfo(f.m_sFileName).Length, f.m_nFileSize)
        Return f.m_sFileName.Replace("\"c, "/"c)
    End Function

    ''' <summary>
    ''' Every print job goes to the printer named "PDF" with all pages; nCopies defaults to one
    ''' copy.
    ''' </summary>
    Private Function NewPrint(sFile As String, helper As ITaskProc.EHelperID, Optional nCopies As Integer = 1) As ITaskProc.Print_DataExchange
        Dim dx As New ITaskProc.Print_DataExchange With {
            .sFile = sFile, .helperID = helper,
            .PrintSettings = New ITaskProc.CPrintSettings With {.sPrinterName = PrinterName, .nCopies = nCopies, .sPageRange = "all"}}
        dx.mw.srcFilepath = sFile
        Return dx
    End Function

    ''' <summary>
    ''' PDFium is initialised and released on every call, with the release in Finally so a load that
    ''' throws still releases it. The bounds -10000..10000 on both axes reach far past any page, so
    ''' all of a page's text is taken.
    ''' </summary>
    Private Shared Function PdfPagesText(sFile As String) As List(Of String)
        Dim res As New List(Of String)
        Patagames.Pdf.Net.PdfCommon.Initialize()
        Try
            Using doc As Patagames.Pdf.Net.PdfDocument = Patagames.Pdf.Net.PdfDocument.Load(sFile)
                For Each page As Patagames.Pdf.Net.PdfPage In doc.Pages
                    res.Add(page.Text.GetBoundedText(-10000, 10000, 10000, -10000))
                Next
            End Using
        Finally
            Patagames.Pdf.Net.PdfCommon.Release()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' CUPS_PDF_OUT overrides the spool folder when it is set. A folder that does not exist yet
    ''' gives an empty set, so a snapshot taken before the first printout still works.
    ''' </summary>
    Private Shared Function PrintedPdfs() As HashSet(Of String)
        Dim sOut As String = If(Environment.GetEnvironmentVariable("CUPS_PDF_OUT"), "/var/spool/cups-pdf/out")
        Return New HashSet(Of String)(If(Directory.Exists(sOut), Directory.GetFiles(sOut, "*.pdf"), New String() {}))
    End Function

    ''' <summary>
    ''' The pages' text of the new, completely written PDF in the cups-pdf output folder that holds
    ''' sText (other tests print at the same time); Nothing when none comes within 30 seconds.
    ''' </summary>
    Private Shared Function WaitForPrintout(before As HashSet(Of String), sText As String) As List(Of String)
        ' There are 150 rounds with a 200 ms sleep after each, which makes the 30 seconds.
        For i As Integer = 1 To 150
            ' Only files missing from the snapshot taken before the job are looked at.
            For Each f As String In PrintedPdfs().Where(Function(x) Not before.Contains(x))
                Try
                    ' A file without a trailing %%EOF may still be being written, so it is passed
                    ' over. Read or parse errors on such a file are swallowed and it is tried
                    ' again in the next round.
                    If File.ReadAllText(f).TrimEnd().EndsWith("%%EOF") Then
                        Dim pages As List(Of String) = PdfPagesText(f)
                        If pages.Any(Function(p) p.Contains(sText)) Then Return pages
                    End If
                Catch ex As Exception
                End Try
            Next
            Threading.Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    Private Function PrintedPages(dx As ITaskProc.Print_DataExchange, sText As String) As List(Of String)
        ' The snapshot must come before PrintFile, or the new printout could already be in it and
        ' never be seen as new.
        Dim before = PrintedPdfs()
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFile(dx))
        ' nPrintedPages is compared with the copies asked for, not with the pages of the printout:
        ' the two-page Wordpad job passes with a count of 1.
        Assert.Equal(dx.PrintSettings.nCopies, dx.nPrintedPages)
        Dim pages As List(Of String) = WaitForPrintout(before, sText)
        Assert.NotNull(pages)
        Return pages
    End Function

    Private Function EngineLog() As String
        Return File.ReadAllText(Path.Combine(m_sDir, "engine.log"))
    End Function

    ''' <summary>
    ''' Helper programs are looked for in the test assembly's own folder.
    ''' </summary>
    Private Shared Function Beside(sName As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sName)
    End Function

#End Region

#Region "Print"

    <Fact>
    Public Sub TextFile_PrintedThroughNotepad()
        ' The mark ends up in the printout and lets WaitForPrintout pick it out among other tests'
        ' printouts. Both lines of the text file must land on one page.
        Dim pages = PrintedPages(NewPrint(MakeFile("note.txt", "Notepad " & m_sMark & vbCrLf & "second line"), ITaskProc.EHelperID.Notepad), m_sMark)
        Assert.Contains("second line", Assert.Single(pages))
        ' A printer that is not there fails the job, and no copy is counted.
        Dim dx As ITaskProc.Print_DataExchange = NewPrint(MakeFile("lost.txt", "Lost"), ITaskProc.EHelperID.Notepad)
        dx.PrintSettings.sPrinterName = "NoSuchPrinter"
        ' PrintError is expected, not a generic failure.
        Assert.Equal(Utils.RC.PrintError, m_tp.PrintFile(dx))
        Assert.Equal(0, dx.nPrintedPages)
    End Sub

    <Fact>
    Public Sub WordFile_PrintedThroughWordpad()
        ' The package holds only word/document.xml. The w:br of type page in the second paragraph
        ' is what splits the document onto two pages.
        Dim sDocx As String = MakeZip("letter.docx", New Dictionary(Of String, String) From {
            {"word/document.xml", "<?xml version=""1.0""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>Wordpad " & m_sMark & "</w:t></w:r></w:p><w:p><w:r><w:br w:type=""page""/><w:t>Second page</w:t></w:r></w:p></w:body></w:document>"}})
        ' The mark is on the first page, so it is used to find the printout.
        Dim pages = PrintedPages(NewPrint(sDocx, ITaskProc.EHelperID.Wordpad), m_sMark)
        Assert.Equal(2, pages.Count)
        Assert.Contains("Second page", pages(1))
        ' A printer that is not there fails the job.
        Dim dx As ITaskProc.Print_DataExchange = NewPrint(sDocx, ITaskProc.EHelperID.Wordpad)
        dx.PrintSettings.sPrinterName = "NoSuchPrinter"
        Assert.Equal(Utils.RC.PrintError, m_tp.PrintFile(dx))
    End Sub

    <Fact>
    Public Sub HtmlPage_PrintedThroughWBHelper()
        ' The style rule and the &amp; entity check the rendering: the page must show "A & B" and
        ' must not show the CSS as text.
        Dim sHtml As String = MakeFile("page.html", "<html><head><style>p{color:red}</style></head><body><h1>Browser " & m_sMark & "</h1><p>A &amp; B</p></body></html>")
        ' Without the helper program the application counts as not installed.
        Assert.Equal(Utils.RC.ApplicationIsNotInstalled, m_tp.PrintFile(NewPrint(sHtml, ITaskProc.EHelperID.WBHelper)))

        ' The setting is read per job, so the next PrintFile finds the helper that the call just
        ' before did not.
        m_tp.LoadingSettings.SetValue("HTML.WBHelperPath", Beside("WBHelper.exe"))
        ' Two copies of the one page reach the printer.
        Dim pages = PrintedPages(NewPrint(sHtml, ITaskProc.EHelperID.WBHelper, 2), m_sMark)
        ' With two copies of a one-page document, the printout has two pages, and page index 1 is
        ' the second copy.
        Assert.Equal(2, pages.Count)
        Assert.Contains("A & B", pages(1))
        Assert.DoesNotContain("color", pages(1))
        Assert.Contains("WBHelper: printed", EngineLog())
    End Sub

    <Fact>
    Public Sub DwfxDrawing_PrintedThroughDRHelper()
        ' The helper path must be set before PrintFile, since this test never runs the job without
        ' it.
        m_tp.LoadingSettings.SetValue("CAD.DRHelperPath", Beside("DRHelper.exe"))
        ' The mark is written only into the page's glyph text, but the assertion looks for the
        ' file name, so the printed sheet is expected to carry "plan.dwfx".
        Dim pages = PrintedPages(NewPrint(MakeXps("plan.dwfx", "Plan " & m_sMark), ITaskProc.EHelperID.DesignReviewHelper), m_sMark)
        Assert.Contains("plan.dwfx", Assert.Single(pages))
        ' The helper's own log comes back into the engine's log.
        Assert.Contains("DRHelper: printed 1 sheet(s)", EngineLog())
    End Sub

    <Fact>
    Public Sub CadFile_PrintedThroughEDrawingsHelper()
        m_tp.LoadingSettings.SetValue("CAD.eDrawingsHelperPath", Beside("eDrawingsX64Helper.exe"))
        ' The file's content is only "AC1027". The mark is in the file name alone, so
        ' WaitForPrintout can only find the printout if the name is printed on the sheet.
        Dim sFile As String = MakeFile("part-" & m_sMark & ".dwg", "AC1027")
        ' The returned pages are not needed here, since PrintedPages already fails the test when
        ' no printout holding the mark appears.
        PrintedPages(NewPrint(sFile, ITaskProc.EHelperID.EDrawingsHelper), m_sMark)
        Assert.Contains("eDrawings helper: printed", EngineLog())
    End Sub

    <Fact>
    Public Sub PostScriptFile_SentAsItIsToThePrinter()
        ' The PostScript program sets Helvetica at 20 points and shows "Raw" plus the mark at 72,
        ' 700 in PostScript points from the bottom left. That string is what must come out on the
        ' single printed page.
        Dim sPs As String = MakeFile("raw.ps", "%!PS" & vbLf & "/Helvetica findfont 20 scalefont setfont 72 700 moveto (Raw " & m_sMark & ") show showpage" & vbLf)
        Dim before = PrintedPdfs()
        ' The file goes to the printer as it is: the engine counts no pages.
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFile(NewPrint(sPs, ITaskProc.EHelperID.DirectPrintHelper)))
        Assert.Contains("Raw " & m_sMark, Assert.Single(WaitForPrintout(before, m_sMark)))
    End Sub

#End Region

#Region "Convert"

    <Fact>
    Public Sub HtmlPage_ToPdfThroughChrome()
        ' Chrome's path comes from the registry's App Paths key (Mono's registry here, which root may
        ' write): the stand-in beside the tests, which hands the page on to Debian's chromium.
        Const sKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe"
        ' CreateSubKey opens the key if it already exists. The empty value name sets the key's
        ' default value, which is where App Paths keeps a program's path.
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
            k.SetValue("", Beside("chrome.exe"))
        End Using
        Try
            ' The output is a PDF written by the browser's helper from the HTML page.
            Dim sOut As String = Convert(NewConvert(MakeFile("page.html", "<html><body><h1>Chromium " & m_sMark & "</h1></body></html>"), ITaskProc.EHelperID.ChromeHelper))
            Assert.Contains("Chromium " & m_sMark, String.Join(vbLf, PdfPagesText(sOut)))
        Finally
            ' The key is removed in Finally so that a failed assertion cannot leave the registry
            ' entry behind for later tests. Passing False makes the delete silent if the key is
            ' already gone.
            Registry.LocalMachine.DeleteSubKeyTree(sKey, False)
        End Try
    End Sub

    <Fact>
    Public Sub HtmlPage_ToPdfThroughEOPdf()
        ' TaskLauncher offers the conversions each helper's information lists.
        Dim hi As New ITaskProc.CHelperInfo With {.procedureID = ITaskProc.EProcID.ConvertFile}
        ' procedureID tells GetHelperInfo which procedure to describe, and srcFilesList comes back
        ' holding the source types that procedure accepts.
        Assert.Equal(Utils.RC.Ok, m_tp.GetHelperInfo(ITaskProc.EHelperID.EOPdf, hi))
        Assert.Contains(ITaskProc.EFileType.Html, hi.srcFilesList)
        Dim sOut As String = Convert(NewConvert(MakeFile("page.html", "<html><body><h1>EO " & m_sMark & "</h1></body></html>"), ITaskProc.EHelperID.EOPdf))
        Assert.Contains("EO " & m_sMark, String.Join(vbLf, PdfPagesText(sOut)))
    End Sub

    <Fact>
    Public Sub HtmlPage_ToPdfThroughEOPdf_UnknownCodePageFails()
        ' The code page is needed here because the page declares no charset. An unknown value such
        ' as 12345 fails the conversion outright, and no output is listed.
        m_tp.LoadingSettings.SetValue("HTML.CodePage", 12345)
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(MakeFile("nocharset.html", "<html><body><p>No charset</p></body></html>"), ITaskProc.EHelperID.EOPdf)
        Assert.Equal(Utils.RC.FileConvertingFailed, m_tp.ConvertFile(dx))
        Assert.Empty(dx.saOutFilesList)
    End Sub

    <Fact>
    Public Sub HtmlPage_ToPdfThroughQtConverter_PageSizeFromSettingsOrA4()
        ' A width in PDF.FromHtmlPageSize is taken, the unset height falls back to A4's.
        m_tp.LoadingSettings.SetValue("PDF.FromHtmlPageSize", New ITaskProc.CPageSize With {.width = 4D, .height = -1D})
        Dim sOut As String = Convert(NewConvert(MakeFile("page.html", "<html><body><p>Qt " & m_sMark & "</p></body></html>"), ITaskProc.EHelperID.QT))
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            ' A width of 4 inches at 72 points per inch gives 288 points. The height, 841.68
            ' points, is 11.69 inches; both are compared to whole points.
            Assert.Equal(288, doc.Pages(0).Width.Point, 0)
            Assert.Equal(841.68, doc.Pages(0).Height.Point, 0)
        End Using
        ' Only the first page is checked for the text.
        Assert.Contains("Qt " & m_sMark, PdfPagesText(sOut)(0))
    End Sub

    <Fact>
    Public Sub PclFile_ToPdfThroughGhostPCL_LinesPerPage()
        ' The PostScript test sets the same path, since both routes go through the program this
        ' setting names.
        m_tp.LoadingSettings.SetValue("PCL.GhostPCLPath", Beside("gpcl6.exe"))
        m_tp.LoadingSettings.SetValue("PCL.LinesPerPage", 2)
        ' ESC E resets the printer and ESC &l0O selects portrait orientation, both standard PCL. A
        ' second ESC E ends the job after the three lines of text.
        Dim sPcl As String = MakeFile("job.pcl", ChrW(27) & "E" & ChrW(27) & "&l0O" & "PCL " & m_sMark & vbCrLf & "line 2" & vbCrLf & "line 3" & vbCrLf & ChrW(27) & "E")
        Dim pages As List(Of String) = PdfPagesText(Convert(NewConvert(sPcl, ITaskProc.EHelperID.GhostPCL)))
        ' The engine's PJL FORMLINES of 2 puts the third line on a second page.
        Assert.Equal(2, pages.Count)
        Assert.Contains("PCL " & m_sMark, pages(0))
        Assert.Contains("line 3", pages(1))
    End Sub

    <Fact>
    Public Sub PostScript_ToPdfThroughGhostscript()
        m_tp.LoadingSettings.SetValue("PCL.GhostPCLPath", Beside("gpcl6.exe"))
        Dim sPs As String = MakeFile("doc.ps", "%!PS" & vbLf & "/Helvetica findfont 20 scalefont setfont 72 700 moveto (PS " & m_sMark & ") show showpage" & vbLf)
        ' Assert.Single requires the one-page PostScript program to come out as exactly one PDF
        ' page.
        Assert.Contains("PS " & m_sMark, Assert.Single(PdfPagesText(Convert(NewConvert(sPs, ITaskProc.EHelperID.GhostScript)))))
    End Sub

    <Fact>
    Public Sub ZplLabels_ToPdfThroughLabelService()
        ' The label service stand-in (.ci/servers.sh) is reached as the proxy of the service's host.
        m_tp.LoadingSettings.SetValue("ZPL.ProxyHost", "127.0.0.1")
        m_tp.LoadingSettings.SetValue("ZPL.ProxyPort", 8089)
        ' The label size is set in millimetres converted from inches: 2 x 1 inches, which the
        ' assertions below check as 144 x 72 points.
        m_tp.LoadingSettings.SetValue("ZPL.Width", CCommon.Inch2MM(2))
        m_tp.LoadingSettings.SetValue("ZPL.Height", CCommon.Inch2MM(1))
        ' Each ^XA ... ^XZ block is one label, so the two blocks must give two PDF pages, one
        ' label per page.
        Dim sZpl As String = MakeFile("labels.zpl", "^XA^FO20,20^A0N,30,30^FDLabel " & m_sMark & "^FS^FO20,60^A0N,20,20^FDSecond line^FS^XZ" & vbCrLf &
                                      "^XA^FO40,30^A0N,30,30^FDOther label^FS^XZ" & vbCrLf)
        Dim sOut As String = Convert(NewConvert(sZpl, ITaskProc.EHelperID.ZebraHelper))
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(sOut, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Assert.Equal(2, doc.PageCount)
            Assert.All(doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage)(), Sub(p)
                                                                     Assert.Equal(144, p.Width.Point, 0)
                                                                     Assert.Equal(72, p.Height.Point, 0)
                                                                 End Sub)
        End Using
        Dim pages As List(Of String) = PdfPagesText(sOut)
        Assert.Contains("Label " & m_sMark, pages(0))
        Assert.Contains("Second line", pages(0))
        ' The second label holds only "Other label", so its page's trimmed text must equal it
        ' exactly.
        Assert.Equal("Other label", pages(1).Trim())
    End Sub

    <Fact>
    Public Sub ZplLabels_AFailedPackFailsTheJob()
        m_tp.LoadingSettings.SetValue("ZPL.ProxyHost", "127.0.0.1")
        m_tp.LoadingSettings.SetValue("ZPL.ProxyPort", 8089)
        ' One label per request splits the file into two packs. The first pack is valid, yet the
        ' whole job must fail and list no output, not a partial PDF.
        m_tp.LoadingSettings.SetValue("ZPL.MaxLabelsPerRequest", 1)
        ' The second pack has no ^XA, so the label service refuses it.
        Dim sZpl As String = MakeFile("partial.zpl", "^XA^FO20,20^FDFirst^FS^XZ" & vbCrLf & "^FO20,20^FDNo start^FS^XZ" & vbCrLf)
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(sZpl, ITaskProc.EHelperID.ZebraHelper)
        Assert.NotEqual(Utils.RC.Ok, m_tp.ConvertFile(dx))
        Assert.Empty(dx.saOutFilesList)
    End Sub

#End Region

End Class
