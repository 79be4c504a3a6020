Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports CaldaZa
Imports Xunit

''' <summary>
''' The engine's Office and CAD jobs through CTaskProc, called as TaskLauncher's TLCore calls it: a
''' Word and an Excel file converted to PDF through their host stand-ins, a DXF drawing through
''' CadLib, a Word document printed (the default printer: CUPS with a queue, which Excel's page setup
''' needs too) and an Inventor drawing printed through IVHelper.exe (001), and the error paths of
''' those helpers. Inputs are made here, outputs are read back.
''' </summary>
Public Class OfficeCadJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Per-test working folder with a GUID in its name; Dispose deletes it with everything the
    ''' engine wrote there.
    ''' </summary>
    Private ReadOnly m_sDir As String
    Private ReadOnly m_tp As CTaskProc
    ''' <summary>
    ''' Xvfb server started only by IVHelperPath when needed. It stays Nothing otherwise, and
    ''' Dispose clears DISPLAY and kills it only when it was started.
    ''' </summary>
    Private m_xvfb As Process = Nothing

    Public Sub New()
        m_sDir = Path.Combine(Path.GetTempPath(), "CaldaZaOffice-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_sDir)
        m_tp = New CTaskProc()
        ' The engine takes the log's folder as on Windows (up to the last "\"); MONO_IOMAP maps it.
        m_tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "engine.log").Replace("/"c, "\"c),
            .m_sTempFolderPath = m_sDir,
            .nTimeoutInMilliseconds = 60000})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_tp.Release()
        If m_xvfb IsNot Nothing Then
            ' DISPLAY is process-wide. It is cleared before the server is killed, so a later test
            ' in the same process does not point at a dead display and IVHelperPath starts a fresh
            ' one.
            Environment.SetEnvironmentVariable("DISPLAY", Nothing)
            m_xvfb.Kill()
            m_xvfb.Dispose()
        End If
        Try
            Directory.Delete(m_sDir, True)
        Catch
        End Try
    End Sub

#Region "Inputs"

    Private Function MakeZip(sName As String, parts As Dictionary(Of String, String)) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        Using z As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
            For Each kv In parts
                ' In Create mode only one entry can be open for writing, so each StreamWriter is
                ' disposed, closing its entry, before the next CreateEntry.
                Using w As New StreamWriter(z.CreateEntry(kv.Key).Open(), New UTF8Encoding(False))
                    w.Write(kv.Value)
                End Using
            Next
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' Two pages: "First page", a page break, "Second page".
    ''' </summary>
    Private Function MakeDocx(sName As String) As String
        Return MakeZip(sName, New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"},
            {"word/document.xml", "<?xml version=""1.0""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>First page</w:t></w:r></w:p><w:p><w:r><w:br w:type=""page""/></w:r></w:p><w:p><w:r><w:t>Second page</w:t></w:r></w:p></w:body></w:document>"}})
    End Function

    ''' <summary>
    ''' Two sheets, "Prices" and "Stock", a few cells each.
    ''' </summary>
    Private Function MakeXlsx(sName As String) As String
        Const sMain As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Const sRel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        ' Each sheet has two rows: a label in column A as an inline string, which needs no
        ' shared-strings part, and a number in B (12.5 and 7).
        Dim sheet = Function(a As String, b As String) "<?xml version=""1.0""?><worksheet xmlns=""" & sMain & """><sheetData><row r=""1""><c r=""A1"" t=""inlineStr""><is><t>" & a & "</t></is></c><c r=""B1""><v>12.5</v></c></row><row r=""2""><c r=""A2"" t=""inlineStr""><is><t>" & b & "</t></is></c><c r=""B2""><v>7</v></c></row></sheetData></worksheet>"
        ' The r:id values in workbook.xml must match the Ids in xl/_rels/workbook.xml.rels: rId1
        ' leads "Prices" to sheet1.xml and rId2 leads "Stock" to sheet2.xml.
        Return MakeZip(sName, New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""" & sRel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<?xml version=""1.0""?><workbook xmlns=""" & sMain & """ xmlns:r=""" & sRel & """><sheets><sheet name=""Prices"" sheetId=""1"" r:id=""rId1""/><sheet name=""Stock"" sheetId=""2"" r:id=""rId2""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""" & sRel & "/worksheet"" Target=""worksheets/sheet1.xml""/><Relationship Id=""rId2"" Type=""" & sRel & "/worksheet"" Target=""worksheets/sheet2.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", sheet("Apples", "Pears")},
            {"xl/worksheets/sheet2.xml", sheet("Boxes", "Crates")}})
    End Function

    ''' <summary>
    ''' A model-space drawing: a frame of lines and the text "Gear plate".
    ''' </summary>
    Private Function MakeDxf(sName As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        ' DXF is written as group-code/value pairs, one per line. Code 0 starts an item, 2 names
        ' the section, 8 is the layer, and 10/20 and 11/21 are the start and end X/Y.
        Dim pairs As New List(Of String) From {"0", "SECTION", "2", "ENTITIES"}
        ' The four segments run (0,0)→(200,0)→(200,100)→(0,100)→(0,0), a closed 200 × 100 frame.
        For Each ln As Integer() In {New Integer() {0, 0, 200, 0}, New Integer() {200, 0, 200, 100}, New Integer() {200, 100, 0, 100}, New Integer() {0, 100, 0, 0}}
            pairs.AddRange({"0", "LINE", "8", "0", "10", ln(0).ToString(), "20", ln(1).ToString(), "11", ln(2).ToString(), "21", ln(3).ToString()})
        Next
        ' The TEXT pairs read X=20 (code 10), Y=40 (code 20), height 10 (code 40) and string "Gear
        ' plate" (code 1). ENDSEC and EOF then close the only section and the file.
        pairs.AddRange({"0", "TEXT", "8", "0", "10", "20", "20", "40", "40", "10", "1", "Gear plate", "0", "ENDSEC", "0", "EOF"})
        File.WriteAllLines(sFile, pairs)
        Return sFile
    End Function

    ''' <summary>
    ''' The stand-in Apprentice server reads a drawing's sheets as "width height" lines (cm): sheet 1
    ''' portrait, sheet 2 landscape.
    ''' </summary>
    Private Function MakeIdw(sName As String) As String
        Dim sFile As String = Path.Combine(m_sDir, sName)
        ' Each line is one sheet as width and height: 21 < 29.7 makes sheet 1 portrait, and 42 >
        ' 29.7 makes sheet 2 landscape.
        File.WriteAllText(sFile, "21 29.7" & vbLf & "42 29.7" & vbLf)
        Return sFile
    End Function

    ''' <summary>
    ''' sPageRange defaults to "all"; the Word test passes "2" to export one page.
    ''' </summary>
    Private Function NewConvert(sFile As String, helper As ITaskProc.EHelperID, Optional sPageRange As String = "all") As ITaskProc.Convert_DataExchange
        Dim dx As New ITaskProc.Convert_DataExchange With {
            .sFile = sFile,
            .helperID = helper,
            .SaveSettings = New ITaskProc.CPDFSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "out"), .sPageRange = sPageRange}}
        dx.mw.srcFilepath = sFile
        dx.mw.outFileNameTemplate = "{*SrcFilename}.{*DstFileExt}"
        Return dx
    End Function

    Private Function NewPrint(sFile As String, helper As ITaskProc.EHelperID, sPrinter As String, nCopies As Integer, sPageRange As String) As ITaskProc.Print_DataExchange
        ' Colour mode is fixed to Grayscale for every print test. No outFileNameTemplate is set,
        ' because printing reports pages, not output files.
        Dim dx As New ITaskProc.Print_DataExchange With {
            .sFile = sFile,
            .helperID = helper,
            .PrintSettings = New ITaskProc.CPrintSettings With {
                .sPrinterName = sPrinter, .nCopies = nCopies, .sPageRange = sPageRange,
                .nColorMode = ITaskProc.EPrinterColorMode.Grayscale}}
        dx.mw.srcFilepath = sFile
        Return dx
    End Function

    ''' <summary>
    ''' Converts to PDF and returns the text of each page of the one PDF written.
    ''' </summary>
    Private Function ConvertToPdf(dx As ITaskProc.Convert_DataExchange) As List(Of String)
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        ' Assert.Single both checks that exactly one file was reported and returns it.
        Dim sOut As String = Assert.Single(dx.saOutFilesList).m_sFileName
        Assert.True(File.Exists(sOut), sOut)
        Assert.Equal(".pdf", Path.GetExtension(sOut))
        Assert.Equal(New FileInfo(sOut).Length, dx.saOutFilesList(0).m_nFileSize)
        Return PdfPagesText(sOut)
    End Function

    Private Shared Function PdfPagesText(sFile As String) As List(Of String)
        Dim res As New List(Of String)
        ' Initialize and Release are paired on every call, with Release in Finally, so the library
        ' is shut down even if Load throws.
        Patagames.Pdf.Net.PdfCommon.Initialize()
        Try
            Using doc As Patagames.Pdf.Net.PdfDocument = Patagames.Pdf.Net.PdfDocument.Load(sFile)
                For Each page As Patagames.Pdf.Net.PdfPage In doc.Pages
                    ' The bounds from (0, page.Height) to (page.Width, 0) cover the whole page.
                    res.Add(page.Text.GetBoundedText(0, page.Height, page.Width, 0))
                Next
            End Using
        Finally
            Patagames.Pdf.Net.PdfCommon.Release()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' IVHelper.exe (copied beside the tests) is a WinForms program: where there is no display, an
    ''' Xvfb server is started for it and DISPLAY, which the engine's child process inherits, names it.
    ''' </summary>
    Private Function IVHelperPath() As String
        ' Xvfb is started only when there is no display and the run is on Mono;
        ' Type.GetType("Mono.Runtime") is non-null only there. Once DISPLAY is set, a second call
        ' skips the start.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' With "-displayfd 1", Xvfb picks a free display number and writes it to file
            ' descriptor 1, its redirected stdout. "-nolisten tcp" keeps it to local connections.
            m_xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' ReadLine blocks until Xvfb has written its number, so the display exists before the
            ' engine's child starts. The ":" turns a number such as 5 into ":5".
            Environment.SetEnvironmentVariable("DISPLAY", ":" & m_xvfb.StandardOutput.ReadLine().Trim())
        End If
        ' The helper program is looked for in the test assembly's base directory.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IVHelper.exe")
    End Function

    Private Function EngineLog() As String
        ' Reads the engine log in full after a print, to find the lines IVHelper's own log
        ' contributed.
        Return File.ReadAllText(Path.Combine(m_sDir, "engine.log"))
    End Function

#End Region

#Region "Convert"

    <Fact>
    Public Sub WordDocument_ToPdf_AllPagesOrThePageRange()
        Dim sDocx As String = MakeDocx("letter.docx")
        ' The docx goes through EHelperID.Word, and its page break must survive as two PDF pages.
        Dim pages As List(Of String) = ConvertToPdf(NewConvert(sDocx, ITaskProc.EHelperID.Word))
        Assert.Equal(2, pages.Count)
        Assert.Contains("First page", pages(0))
        Assert.Contains("Second page", pages(1))

        ' A page range exports only its pages (ExportAsFixedFormat From..To).
        pages = ConvertToPdf(NewConvert(sDocx, ITaskProc.EHelperID.Word, "2"))
        Assert.Contains("Second page", Assert.Single(pages))
    End Sub

    <Fact>
    Public Sub WriterDocument_ToText_OneFilePerPage()
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(MakeDocx("letter.docx"), ITaskProc.EHelperID.OpenOffice)
        ' CTEXTSaveSettings with Split mode asks for one text file per page.
        dx.SaveSettings = New ITaskProc.CTEXTSaveSettings With {.sOutFolder = Path.Combine(m_sDir, "txt"), .nMultipageMode = ITaskProc.EMultipageMode.Split}
        ' {*SrcFileMPageNo} puts the page number in each name; without it, both page files would
        ' expand to the same name.
        dx.mw.outFileNameTemplate = "{*SrcFilename}{*SrcFileMPageNo}.{*DstFileExt}"
        Assert.Equal(Utils.RC.Ok, m_tp.ConvertFile(dx))
        ' The list holds the two page files alone.
        Assert.Equal(2, dx.saOutFilesList.Count)
        ' Index 1 holds the second page's file, so the list follows page order.
        Assert.Contains("Second page", File.ReadAllText(dx.saOutFilesList(1).m_sFileName))
    End Sub

    <Fact>
    Public Sub ExcelWorkbook_ToPdf_EverySheetInOneFile()
        Dim pages As List(Of String) = ConvertToPdf(NewConvert(MakeXlsx("stock.xlsx"), ITaskProc.EHelperID.Excel))
        ' Sheets may land on any page, so all page texts are joined and only the presence of each
        ' label is checked.
        Dim sAll As String = String.Join(vbLf, pages)
        For Each s In {"Apples", "Pears", "Boxes", "Crates"}
            Assert.Contains(s, sAll)
        Next
    End Sub

    <Fact>
    Public Sub ExcelWorkbook_PageCount_EveryNamedSheet()
        ' The setting is stored on m_tp before the loop so both helpers read the same two sheet
        ' names. m_tp is per test, so the setting does not reach other tests.
        m_tp.LoadingSettings.SetValue("XLS.WorksheetNames", New List(Of String) From {"Prices", "Stock"})
        Dim sXlsx As String = MakeXlsx("count.xlsx")
        For Each helper In {ITaskProc.EHelperID.Excel, ITaskProc.EHelperID.AsposeCells}
            Dim dx As New ITaskProc.GetInfo_DataExchange With {.sFile = sXlsx, .sPageRange = "all", .helperID = helper, .nMode = ITaskProc.EGetInfoMode.GetPages}
            Assert.Equal(Utils.RC.Ok, m_tp.GetFileInfo(dx))
            ' 2 pages, one per named sheet, for each helper. The message names the helper that
            ' miscounted.
            Assert.True(2 = dx.nPages, helper.ToString() & ": " & dx.nPages)
        Next
    End Sub

    <Fact>
    Public Sub DxfDrawing_ToPdf_ThroughCadLib()
        Dim pages As List(Of String) = ConvertToPdf(NewConvert(MakeDxf("plate.dxf"), ITaskProc.EHelperID.CCadLibHelper))
        Assert.Contains("Gear plate", Assert.Single(pages))
    End Sub

    ''' <summary>
    ''' Returns False only at the InProcess stage and True at every other stage. ByRef matches the
    ''' callback signature Init expects.
    ''' </summary>
    Private Shared Function DeclinePages(ByRef cb As ITaskProc.CDataCallback) As Boolean
        Return cb.ps <> ITaskProc.CDataCallback.EProcStage.InProcess
    End Function

    <Fact>
    Public Sub DxfDrawing_PageDeclinedByTheCallback_NoFile()
        ' A separate engine is used because the callback is fixed at Init. It has its own log file
        ' so the two engines never write to the same log.
        Dim tp As New CTaskProc()
        tp.Init(New ITaskProc.CGlobalSettings With {
            .m_sLogFilePath = Path.Combine(m_sDir, "declined.log").Replace("/"c, "\"c),
            .m_sTempFolderPath = m_sDir, .Callback = AddressOf DeclinePages})
        Try
            Dim dx As ITaskProc.Convert_DataExchange = NewConvert(MakeDxf("declined.dxf"), ITaskProc.EHelperID.CCadLibHelper)
            ' Only "not Ok" is pinned, since the declined page is what is being tested, not a
            ' particular return code.
            Assert.NotEqual(Utils.RC.Ok, tp.ConvertFile(dx))
            Assert.Empty(dx.saOutFilesList)
        Finally
            ' Release runs in Finally, so this second engine is released even when an assertion
            ' fails.
            tp.Release()
        End Try
    End Sub

#End Region

#Region "Print"

    <Fact>
    Public Sub WordDocument_PrintsThePageRange()
        ' A new PrinterSettings names the default printer, so the job goes to whatever queue the
        ' machine has as default.
        Dim sPrinter As String = New Drawing.Printing.PrinterSettings().PrinterName
        ' One page ("2") times 2 copies; the nPrintedPages of 2 is that product.
        Dim dx As ITaskProc.Print_DataExchange = NewPrint(MakeDocx("letter.docx"), ITaskProc.EHelperID.Word, sPrinter, 2, "2")
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFile(dx))
        Assert.Equal(2, dx.nPrintedPages)
    End Sub

    <Fact>
    Public Sub InventorDrawing_PrintedThroughIVHelper()
        ' The helper path goes into LoadingSettings before PrintFile, which reads it from there.
        m_tp.LoadingSettings.SetValue("CAD.IVHelperPath", IVHelperPath())
        ' Two copies of range "1-2" on the printer named "PDF".
        Dim dx As ITaskProc.Print_DataExchange = NewPrint(MakeIdw("frame.idw"), ITaskProc.EHelperID.InventorViewHelper, "PDF", 2, "1-2")
        Assert.Equal(Utils.RC.Ok, m_tp.PrintFile(dx))
        ' The engine counts the copies it asked for; IVHelper's log comes back into the engine's log.
        Assert.Equal(2, dx.nPrintedPages)
        ' "CloseApp(success)" is IVHelper's closing line, found in the engine log.
        Assert.Contains("CloseApp(success)", EngineLog())
    End Sub

    <Fact>
    Public Sub InventorDrawing_HelperFailureAndMissingHelper()
        ' IVHelper refuses the range and exits with 1: a print error another helper may retry.
        m_tp.LoadingSettings.SetValue("CAD.IVHelperPath", IVHelperPath())
        ' "x,-2" is not a valid range, which makes IVHelper exit with 1.
        Dim dx As ITaskProc.Print_DataExchange = NewPrint(MakeIdw("frame.idw"), ITaskProc.EHelperID.InventorViewHelper, "PDF", 1, "x,-2")
        Assert.Equal(Utils.RC.PrintError, m_tp.PrintFile(dx))
        Assert.True(dx.bCanTryAnotherHelper)
        Assert.Equal(0, dx.nPrintedPages)
        ' The log holds IVHelper's CloseApp line for the range check it failed.
        Assert.Contains("CloseApp(!PagesRange.bPrintAll", EngineLog())

        ' Without the helper program the application counts as not installed.
        m_tp.LoadingSettings.SetValue("CAD.IVHelperPath", Path.Combine(m_sDir, "IVHelper.exe"))
        ' dx.sFile reuses the drawing already written, so the source exists and the result is down
        ' to the missing program alone.
        Assert.Equal(Utils.RC.ApplicationIsNotInstalled, m_tp.PrintFile(NewPrint(dx.sFile, ITaskProc.EHelperID.InventorViewHelper, "PDF", 1, "all")))
    End Sub

#End Region

#Region "Error paths"

    <Fact>
    Public Sub MissingOrUnreadableSource()
        ' A missing source never reaches a host.
        Dim sMissing As String = Path.Combine(m_sDir, "missing.docx")
        Assert.Equal(Utils.RC.FileNotFound, m_tp.ConvertFile(NewConvert(sMissing, ITaskProc.EHelperID.Word)))
        ' FileNotFound comes back here although this test never sets CAD.IVHelperPath, so the
        ' source check comes before the helper lookup.
        Assert.Equal(Utils.RC.FileNotFound, m_tp.PrintFile(NewPrint(Path.Combine(m_sDir, "missing.idw"), ITaskProc.EHelperID.InventorViewHelper, "PDF", 1, "all")))

        ' A file Word can't open, even through its repair dialog, is left to another helper.
        Dim sBroken As String = Path.Combine(m_sDir, "broken.docx")
        ' Plain text under a .docx name is not a zip package at all.
        File.WriteAllText(sBroken, "not a zip package")
        Dim dx As ITaskProc.Convert_DataExchange = NewConvert(sBroken, ITaskProc.EHelperID.Word)
        ' The unreadable package gives ArchiveFileError, with bCanTryAnotherHelper set and no
        ' output files.
        Assert.Equal(Utils.RC.ArchiveFileError, m_tp.ConvertFile(dx))
        Assert.True(dx.bCanTryAnotherHelper)
        Assert.Empty(dx.saOutFilesList)
    End Sub

#End Region

End Class
