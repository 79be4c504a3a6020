/*
 * Tests the Utils library against fakes in place of the task-launching process. The fake printer
 * and fake converter subclasses override Execute: each sent query is parsed into an IniFile,
 * recorded, and answered with a reply function the test sets, so a test can inspect the last job
 * with Job() and give a prepared result. The tests cover command-line parsing into scriptable
 * options, macro expansion, the settings file, conversion, printing, mail, FTP and HTTP jobs, the
 * conversions list, the HTML log, printer load balancing, an MO catalog built byte by byte,
 * byte-order streams, pixel arithmetic, the blank PDF and type detection by file signature.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Logging;
using TaskProcessor.Communicator;
using Utils;
using Utils.Localization;
using Xunit;

/// <summary>
/// Stands in for TaskLauncher.exe (a WPF program reached by window messages, which Mono lacks):
/// keeps every INI the library sends and answers with Reply.
/// </summary>
static class FakeTaskLauncher
{
    /// <summary>
    /// Every query is recorded before the reply function sees it, and the answer is always RC.Ok,
    /// so any other return code seen by a test comes from the library itself.
    /// </summary>
    public static RC Answer(List<IniFile> sent, Func<IniFile, string> reply, string query, out string result)
    {
        var q = IniFile.FromResource(query);
        sent.Add(q);
        result = reply(q);
        return RC.Ok;
    }

    /// <summary>
    /// Only queries with a Query/Verb value count as jobs, so a settings push sent before a verb is
    /// skipped.
    /// </summary>
    public static IniFile Job(this List<IniFile> sent) => sent.Last(q => q.HasValue("Query", "Verb"));

    public static XmlLogWriter MemoryLog()
    {
        var log = new XmlLogWriter { LogLocation = FileLogger.LogLocationKind.Memory };
        // With the location set to memory, an empty path is passed.
        log.Open("", out _, out _);
        return log;
    }
}

class TestPrinter : Printer
{
    public readonly List<IniFile> Sent = new List<IniFile>();
    public Func<IniFile, string> Reply = q => "";
    /// <summary>
    /// withLog: false leaves log unset, so the code paths that run without a log can be tested.
    /// </summary>
    public TestPrinter(bool withLog = true) { if (withLog) log = FakeTaskLauncher.MemoryLog(); }
    public override RC Execute(string query, out string result) => FakeTaskLauncher.Answer(Sent, Reply, query, out result);
}

class TestConverter : Converter
{
    public readonly List<IniFile> Sent = new List<IniFile>();
    public Func<IniFile, string> Reply = q => "";
    public RC SettingsRc = RC.Ok;
    /// <summary>
    /// The recorded query decides the result: only a query with a [Settings] section gets
    /// SettingsRc, and every verb query gets Ok.
    /// </summary>
    public override RC Execute(string query, out string result)
    {
        FakeTaskLauncher.Answer(Sent, Reply, query, out result);
        // The global settings come first, in a [Settings] section.
        return Sent.Last().HasSection("Settings") ? SettingsRc : RC.Ok;
    }
}

class OcrOptions : Scriptable
{
    public override string Name { get; protected set; } = "ocr";
    /// <summary>
    /// The dpi option defaults to 200, deskew defaults to false, and lang collects a list of
    /// strings.
    /// </summary>
    public OcrOptions() { AddInt("dpi", 200, "resolution"); AddBool("deskew", false, "straighten pages"); AddStrings("lang", "languages"); }
}

public class FCUtilsTests : IDisposable
{
    readonly string dir = Path.Combine(Path.GetTempPath(), "FCUtilsTests-" + Guid.NewGuid().ToString("N"));

    public FCUtilsTests() { Directory.CreateDirectory(dir); }
    public void Dispose() { try { Directory.Delete(dir, true); } catch { } }
    string PathOf(string name) => Path.Combine(dir, name);

    [Fact]
    public void CommandLine_FromCmdlineFile_ToScriptableOptions()
    {
        // The quotes keep "My Docs/a b.doc" as one parameter even though it contains a space; the
        // repeated lang:… items have to build a list.
        File.WriteAllText(PathOf("cmd.txt"), "-convert \"My Docs/a b.doc\" -ocr ocr dpi:300 deskew lang:eng lang:deu", Encoding.UTF8);
        var args = new[] { "-cmdline", PathOf("cmd.txt") };
        var cmd = new CmdLineWrapper();
        // Parse takes args by ref; the -cmdline switch makes it read the switches from the named
        // file.
        Assert.Equal(RC.Ok, cmd.Parse(ref args));
        Assert.Equal("My Docs/a b.doc", cmd.GetParams("convert", 0, null));

        var ocr = new OcrOptions();
        // The -ocr switch's parameters become a script item; dpi:300 replaces the default of 200,
        // the bare name deskew sets the bool to true, and the two lang items keep their order.
        Assert.True(ocr.FromScriptItem(ScriptItem.FromCmdLineItem(cmd.GetSwitch("ocr"))));
        Assert.Equal(300, ocr.GetInt("dpi"));
        Assert.True(ocr.GetBool("deskew"));
        Assert.Equal(new[] { "eng", "deu" }, ocr.GetStrings("lang"));

        // A value with no switch before it is rejected.
        Assert.Equal(RC.InvalidParameter, new CmdLineWrapper().Parse(new[] { "value-before-switch" }));
    }

    [Fact]
    public void Macros_ExpandOutputNamesAndWatermarkTexts()
    {
        // The file has 12 pages, which affects how the page-number macros are padded below.
        var mw = new MacrosWrapper { srcFilepath = "/docs/Invoice 2024.docx", dstFileExt = "pdf", srcFilePage = 3, srcFilePages = 12 };
        // SrcFilename drops the folder and the extension; the M page form gives "-03" for page 3
        // of 12.
        Assert.Equal("Invoice 2024-03.pdf", mw.Expand("{*SrcFilename}{*SrcFileMPageNo}.{*DstFileExt}"));
        // A quoted regular expression keeps its first group, here "2024"; D3 pads the page number
        // to three digits.
        Assert.Equal("2024_page 003", mw.Expand("{*SrcFileName(\"(\\d+)\")}_page {*SrcFilePageNo(D3)}"));
        Assert.Equal("INVOICE 2024", mw.Expand("{*SrcFileName(upper)}"));
        // An unknown macro is left in the text unchanged.
        Assert.Equal("{NoSuchMacro}", mw.Expand("{NoSuchMacro}"));

        // Each expansion of the subject starts from the stored subject.
        mw.msgSubject = "Order 42";
        // Both uses strip the first letter, which shows that expanding a macro does not change the
        // stored subject.
        Assert.Equal("rder 42|rder 42", mw.Expand("{*MsgSubject(\"^.(.*)\")}|{*MsgSubject(\"^.(.*)\")}"));

        var wm = new TextWatermarkMacrosResolver { SrcFilepath = "/docs/plan.dwg", SrcFilePage = 2, SrcFilePages = 5 };
        // sfname drops the extension, so /docs/plan.dwg gives "plan".
        Assert.Equal("plan: 2/5", wm.ExpandMacros("{sfname}: {sfpage}/{sfpages}"));
    }

    [Fact]
    public void AppSettings_SetupCreatesFolder_SettingsSaveAndLoad()
    {
        var settings = new AppSettings();
        // Setup creates the missing cfg folder for the settings file.
        settings.Setup(PathOf("cfg/app.ini"));
        Assert.True(Directory.Exists(PathOf("cfg")));
        Assert.Equal(RC.Ok, settings.OnInstall(out _));
        settings.SetString("General", "Language", "de");
        Assert.True(settings.SaveToFile(settings.FilePath));

        var ex = new AppSettingsEx();
        // AppSettingsEx reads back the same file that AppSettings wrote.
        ex.Setup(settings.FilePath);
        Assert.True(ex.LoadFromFile(ex.FilePath));
        Assert.Equal("de", ex.GetString("General", "Language"));
        // OnInstall on settings that were never given a path returns InvalidParameter.
        Assert.Equal(RC.InvalidParameter, new AppSettings().OnInstall(out _));
    }

    [Fact]
    public void ConvertFile_SendsJobWithSaveSettingsEditOperationsAndDemoLabel_ReadsResult()
    {
        File.WriteAllText(PathOf("report.docx"), "x");
        // The reply is the result INI that ConvertFile hands back; DemoVersionText is what the
        // demo label carries.
        var tl = new TestPrinter { DemoVersionText = "Demo version", Reply = q => "[Result]\r\nFilepath=\"" + PathOf("report.pdf") + "\"\r\n" };
        tl.EditOperSettings = new IniFile();
        // A 90° rotation is stored as edit operation 0, and the job must carry its section
        // through.
        new Tp_RotatePages { angle = 90 }.Set(tl.EditOperSettings, EditOperationsHelper.MakeSectionName(0, ProcId.PageRotate));

        Assert.Equal(RC.Ok, tl.ConvertFile(new FileSource(PathOf("report.docx")), PathOf("out"), FileType.Tiff, out IniFile result));
        var job = tl.Sent.Job();
        Assert.Equal("ConvertFile", job.GetString("Query", "Verb"));
        // The output format is sent as the extension "tif", and GetFileType on the next line maps
        // it back to FileType.Tiff.
        Assert.Equal("tif", job.GetString("Query", "OutFormat"));
        Assert.Equal(FileType.Tiff, job.GetFileType("Query", "OutFormat", new FilesInfo(), 0, FileType.Unknown));
        // TIFF options are filled in with RGB_24 as the pixel type, even though the test set none.
        Assert.Equal((uint)PixelType.RGB_24, job.GetUInt("OutFormat_Tiff", "PixelType", 0));
        Assert.True(job.HasSection("OutFormat_Pdf"));
        // The demo text is sent as the Template of an extra edit-operation section.
        Assert.Equal("Demo version", job.GetString("EditOper_666_AddDemoLabel", "Template"));
        Assert.Equal(90, job.GetInt(EditOperationsHelper.MakeSectionName(0, ProcId.PageRotate), "Angle", 0));
        Assert.Equal(PathOf("report.pdf"), result.GetString("Result", "Filepath"));

        // DWG as an output format is refused with UnsupportedFileType.
        Assert.Equal(RC.UnsupportedFileType, tl.ConvertFile(new FileSource(PathOf("report.docx")), PathOf("out"), FileType.Dwg, out _));
    }

    [Fact]
    public void GetFileType_ByExtensionAndScriptAliases()
    {
        var tl = new TestPrinter();
        var fi = new FilesInfo();
        // The communicator settings come from an empty INI, so the built-in extension table
        // decides.
        tl.LoadCommunicatorSetting(new IniFile(), "TaskLauncher", false);
        Assert.Equal(RC.Ok, tl.GetFileType("/in/Scan.TIFF", fi, out FileType t));
        Assert.Equal(FileType.Tiff, t);
        // Extensions are matched without regard to case (.TIFF), and a .cmd script counts as Text.
        Assert.Equal(RC.Ok, tl.GetFileType("/in/build.cmd", fi, out t));
        Assert.Equal(FileType.Text, t);
        Assert.Equal(RC.UnsupportedFileType, tl.GetFileType("/in/x.qqq", fi, out t));
        // No query was sent, so the type is decided from the extension without asking the
        // launcher.
        Assert.Empty(tl.Sent);
    }

    [Fact]
    public void PageCountsAndColors_AreAskedAndRead()
    {
        var tl = new TestPrinter
        {
            Reply = q => q.GetString("Query", "Verb") == "PagesCount" ? "[Result]\r\nPagesCount=7\r\n"
                : "[Result]\r\nPagesCount=7\r\nColorPagesCount=2\r\nGrayPagesCount=5\r\n"
        };
        // Passing true here sets PagesNumber_ExactButSlowly in the query.
        Assert.Equal(RC.Ok, tl.GetPagesCount("/in/a.pdf", null, out int pages, true, false, null));
        Assert.Equal(7, pages);
        Assert.True(tl.Sent.Job().GetBool("Query", "PagesNumber_ExactButSlowly"));
        // The reply counts 7 pages, of which 2 are colour and 5 are grey, and the three out values
        // hold these counts in that order.
        Assert.Equal(RC.Ok, tl.GetColorBWPagesCount("/in/a.pdf", null, out pages, out int color, out int bw, false, null));
        Assert.Equal("ColorBWPagesCount", tl.Sent.Job().GetString("Query", "Verb"));
        Assert.Equal((7, 2, 5), (pages, color, bw));
    }

    [Fact]
    public void PrintFile_AndPrintFileList_SendPrintSettingsAndCountResults()
    {
        File.WriteAllText(PathOf("a.docx"), "x");
        var tl = new TestPrinter();
        // The copies and duplex settings on ps must be copied into the PrintFile job.
        tl.ps.copies = 3;
        tl.ps.duplexMode = DuplexMode.Vertical;
        var pfp = new Printer.PrintFileParam();
        tl.Reply = q => "[Result]\r\nPrintedFiles=1\r\n[F_0]\r\nPath=\"" + PathOf("a.docx") + "\"\r\nType=200\r\nPages=4\r\n";
        Assert.Equal(RC.Ok, tl.PrintFile(new FileSource(PathOf("a.docx")), pfp));
        var job = tl.Sent.Job();
        Assert.Equal("PrintFile", job.GetString("Query", "Verb"));
        Assert.Equal(3, job.GetInt("Query", "Copies"));
        Assert.Equal((int)DuplexMode.Vertical, job.GetInt("Query", "DuplexMode"));
        // Item3 of the printed-file entry is the Pages value (4) taken from the reply's [F_0]
        // section.
        Assert.Equal(4, pfp.printedFiles.Single().Item3);

        var flist = new IniFile();
        flist.SetString("F_0", "Path", "/in/a.pdf");
        flist.SetString("F_1", "Path", "/in/b.pdf");
        // Each F_n line is a quoted path followed by numbers; F_0 has 2 pages and code 0, while
        // F_1 has 0 pages and the FileNotFound code.
        tl.Reply = q => "[Result]\r\nFiles=2\r\nF_0=\"/in/a.pdf\",401,2,0,0\r\nF_1=\"/in/b.pdf\",401,0," + (uint)RC.FileNotFound + ",1\r\n";
        var printed = new List<StatisticPrnItem>();
        var failed = new List<StatisticPrnItem>();
        // Entries with code 0 go into printed and entries with an error code go into failed, one
        // each here.
        Assert.Equal(RC.Ok, tl.PrintFileList(flist, printed, failed));
        Assert.Equal("PrintFileList", tl.Sent.Job().GetString("Query", "Verb"));
        Assert.Equal("/in/b.pdf", tl.Sent.Job().GetString("F_1", "Path"));
        Assert.Equal(2, printed.Single().printedPages);
        Assert.Equal(RC.FileNotFound, failed.Single().rc);
        // The same calls on a printer with no log must still return Ok.
        var noLog = new TestPrinter(withLog: false) { Reply = tl.Reply };
        Assert.Equal(RC.Ok, noLog.PrintFileList(flist, printed, failed));
        Assert.Equal(RC.Ok, noLog.PrintFile(new FileSource(PathOf("a.docx"))));
    }

    [Fact]
    public void MailFtpAndHttpVerbs_CarryTheirSettings()
    {
        var tl = new TestPrinter { Reply = q => "[Result]\r\nMsgCount=4\r\n" };
        var ims = new Tp_IncomingEMailSettings { server = "imap.example.org", userName = "me", password = "secret" };
        // The message count 4 comes from MsgCount in the reply.
        Assert.Equal(RC.Ok, tl.CheckMailBoxSettings(ims, out _, out int count));
        Assert.Equal(4, count);
        var sent = Tp_IncomingEMailSettings.FromIni(tl.Sent.Job(), "IncomingEMail");
        Assert.Equal(("imap.example.org", "secret"), (sent.server, sent.password));
        // FromIni gives back the plain password, but the text stored in the INI is not that
        // password.
        Assert.NotEqual("secret", tl.Sent.Job().GetString("IncomingEMail", "Password"));

        var smtp = new Tp_SMTPServerSettings { server = "smtp.example.org", port = 587, fromAddress = "Me <me@example.org>", toAddress = "you@example.org" };
        Assert.Equal(RC.Ok, tl.SendEMail(smtp, new List<string> { "/out/a.pdf" }));
        // Attachments are written as an indexed F_ list in their own section.
        Assert.Equal("/out/a.pdf", tl.Sent.Job().GetIndexedStrings("Attachments", "F_").Single());

        var ftp = new Tp_FtpSettings { hostName = "ftp.example.org", type = Tp_FtpSettings.ServerType.SFTP, port = 22 };
        Assert.Equal(RC.Ok, tl.UploadFilesToFtp(ftp, new List<string> { "/out/a.pdf" }));
        var ftpJob = tl.Sent.Job();
        Assert.Equal("UploadFilesToFtp", ftpJob.GetString("Query", "Verb"));
        // FTP settings and the file list both go in the Query section, so FromIni on Query reads
        // back the SFTP type.
        Assert.Equal(Tp_FtpSettings.ServerType.SFTP, Tp_FtpSettings.FromIni(ftpJob, "Query").type);
        Assert.Equal("/out/a.pdf", ftpJob.GetString("Query", "F_0"));

        // With no files to upload the call fails with FileListIsEmpty, before any job is sent.
        Assert.Equal(RC.FileListIsEmpty, tl.UploadFilesToHttp(new Tp_UploadToHttpSettings { url = "http://localhost/up" }, out _));
        tl.Reply = q => "";
        Assert.Equal(RC.Ok, tl.UploadFilesToHttp(new Tp_UploadToHttpSettings { url = "http://localhost/up", filesToUpload = new List<string> { "/out/a.pdf" } }, out _));
        Assert.Equal("http://localhost/up", tl.Sent.Job().GetString("HTTP", "Url"));
    }

    [Fact]
    public void Converter_AsksForTheConversionsOfItsOutputFormats()
    {
        // SrcFormat_n lists the source types for output format n, by its index in outFormats:
        // index 0 is Pdf and index 1 is Tiff.
        var cv = new TestConverter { Reply = q => "[Query]\r\nSrcFormat_0=100,200\r\nSrcFormat_1=401\r\n" };
        cv.outFormats = new List<FileType> { FileType.Pdf, FileType.Tiff };
        Assert.Equal(RC.Ok, cv.FillConversionsList());
        Assert.Equal((int)FileType.Tiff, cv.Sent.Job().GetInt("Query", "DstFormat_1"));
        Assert.True(cv.CanConvertFile(FileType.DocX, FileType.Pdf));
        Assert.True(cv.CanConvertFile(FileType.Pdf, FileType.Tiff));
        // PDF to PDF is not listed, so it is reported as not convertible.
        Assert.False(cv.CanConvertFile(FileType.Pdf, FileType.Pdf));
        Assert.True(cv.CanConvertFile("/in/letter.doc", out _, out _, out RC rc));
        Assert.Equal(RC.Ok, rc);
        // Only one query asked for the list, so CanConvertFile by path used the list already
        // loaded.
        Assert.Single(cv.Sent, q => q.HasValue("Query", "DstFormat_0"));
    }

    [Fact]
    public void Converter_AFailedSettingsPushStopsTheCommand()
    {
        // With refreshExecutorSettings set, the settings are sent first, and TestConverter fails
        // that push.
        var cv = new TestConverter { SettingsRc = RC.TaskProcInitFailed, refreshExecutorSettings = true };
        Assert.Equal(RC.TaskProcInitFailed, cv.FillConversionsList());
        // The failed settings push stops the command, so no verb query is ever sent.
        Assert.DoesNotContain(cv.Sent, q => q.HasValue("Query", "Verb"));
    }

    [Fact]
    public void HtmlLogger_WritesStyledEntriesInAnHtmlFrame()
    {
        // MaxBackupCount 0 keeps old backups out of the test folder.
        var log = new HtmlLogger { LogLocation = FileLogger.LogLocationKind.CustomFile, MaxBackupCount = 0 };
        Assert.True(log.Open(PathOf("log.html"), out _, out _));
        log.Info("plain line\n");
        log.Error("it failed\n");
        // At Minimal level the following warning is dropped, as the check on "hidden" shows.
        log.Level = ReportWriter.Verbosity.Minimal;
        log.Warning("hidden\n");
        log.Close();
        var html = File.ReadAllText(PathOf("log.html"));
        Assert.StartsWith("<html>", html);
        Assert.Contains("plain line", html);
        Assert.Contains("<span class=\"err\">it failed", html);
        Assert.DoesNotContain("hidden", html);
        // Close writes the closing tag, so the file ends with </html> and a newline.
        Assert.EndsWith("</html>\n", html);
    }

    [Fact]
    public void PrinterLoadBalancing_RoundRobinAndRandom()
    {
        var plb = new PrinterLoadBalancing(new List<string> { "P1", "P2", "P3" }) { Algo = Tp_PrinterLoadBalancing.Algorithm.RoundRobin };
        // Four round-robin picks walk the list and start again: P1, P2, P3, then P1.
        var picks = Enumerable.Range(0, 4).Select(_ => { Assert.True(plb.TryGetNextPrinter(out string p)); return p; }).ToList();
        Assert.Equal(new[] { "P1", "P2", "P3", "P1" }, picks);
        // The list runs from the least recently used printer to the most recent: after P1 was
        // picked again, it is P2, P3, P1.
        Assert.Equal(new[] { "P2", "P3", "P1" }, plb.LastSelectedPrinterList);

        plb.Algo = Tp_PrinterLoadBalancing.Algorithm.Random;
        Assert.True(plb.TryGetNextPrinter(out string r));
        Assert.Contains(r, plb.Printers);
        // A balancer with no printers cannot pick one.
        Assert.False(new PrinterLoadBalancing().TryGetNextPrinter(out _));
    }

    [Fact]
    public void Localization_TranslatesThroughMoCatalog()
    {
        // The second entry puts the context "menu" before Open, separated by the EOT character as
        // in gettext.
        var entries = new[] { ("Hello", "Hallo"), ("menu\u0004Open", "Öffnen") };
        using (var w = new BinaryWriter(File.Create(PathOf("de.mo"))))
        {
            // The header is 7 four-byte fields (28 bytes). The original-string table starts at 28,
            // the translation table at 28 + 8n, and the string data at 28 + 16n; with n = 2 that
            // is 28, 44 and 60.
            int n = entries.Length, tables = 28, data = tables + 16 * n;
            // The header holds the format's magic word, revision 0, the string count, the two
            // table offsets, and a zero hash-table size and offset.
            w.Write(0x950412deU); w.Write(0); w.Write(n); w.Write(tables); w.Write(tables + 8 * n); w.Write(0); w.Write(0);
            // The originals come first and then the translations, so the loop below writes both
            // tables one after the other.
            var blobs = entries.Select(e => Encoding.UTF8.GetBytes(e.Item1)).Concat(entries.Select(e => Encoding.UTF8.GetBytes(e.Item2))).ToList();
            int ofs = data;
            // Each table entry is a length and an offset; the length does not count the NUL
            // terminator, so the offset moves by length + 1.
            foreach (var b in blobs) { w.Write(b.Length); w.Write(ofs); ofs += b.Length + 1; }
            foreach (var b in blobs) { w.Write(b); w.Write((byte)0); }
        }
        var catalog = new Localization();
        Assert.True(catalog.ImportFrom_MO(PathOf("de.mo")));
        // T.Catalog is shared static state, so it is reset in finally to keep other tests from
        // seeing it.
        T.Catalog = catalog;
        try
        {
            Assert.Equal("Hallo", T._("Hello"));
            Assert.Equal("Öffnen", T._("Open", "menu"));
            // Open without the context has no entry, so the text comes back as it was given.
            Assert.Equal("Open", T._("Open"));
        }
        finally { T.Catalog = null; }
        Assert.False(new Localization().ImportFrom_MO(PathOf("fr.mo")));
    }

    [Fact]
    public void BinaryStream_ReadsAndWritesInTheDataByteOrder()
    {
        var ms = new MemoryStream();
        // The true flag selects big-endian order, as the bytes 1, 2, 3, 4 for 0x01020304 show.
        var bs = new BinaryStream(ms, true);
        bs.WriteUInt32(0x01020304);
        bs.WriteUInt16(0xA0B0);
        Assert.Equal(new byte[] { 1, 2, 3, 4, 0xA0, 0xB0 }, ms.ToArray());
        Assert.True(bs.TrySetPos(0));
        Assert.Equal(0x01020304u, bs.ReadUInt32());
        Assert.Equal((ushort)0xA0B0, bs.ReadUInt16());
        // Reading past the last byte sets IsEofOrError; it does not throw.
        bs.ReadByte();
        Assert.True(bs.IsEofOrError);
    }

    [Fact]
    public void GraphicsExtensions_PixelLayoutLinesAndThumbnailSizes()
    {
        Assert.Equal(24u, PixelType.RGB_24.BitsPerPixel());
        Assert.True(PixelType.RGBA_32.HasALpha());
        // 10 pixels at 1 bit take 2 bytes, which padding to a 4-byte boundary turns into 4.
        Assert.Equal(4, GraphicsExtensions.GetLineBytes(10, 1, true));
        // 3 pixels at 24 bits are 9 bytes, and with no padding the line stays 9 bytes.
        Assert.Equal(9, GraphicsExtensions.GetLineBytes(3, 24, false));
        int w = 200, h = 200;
        // A 4000 × 3000 source (4:3) fitted into 200 × 200 becomes 200 × 150.
        Assert.True(GraphicsExtensions.MakeProportionalSize(ref w, ref h, 4000, 3000));
        Assert.Equal((200, 150), (w, h));
        Assert.Equal(0x80402010u, GraphicsExtensions.RGBA64_2_RGBA32(GraphicsExtensions.RGBA32_2_RGBA64(0x80402010u)));
    }

    [Fact]
    public void BlankPdf_HasTheSizeAndValidCrossReferences()
    {
        var pdf = Encoding.ASCII.GetString(Utils.Const.GetBlankPDF());
        Assert.StartsWith("%PDF-1.1", pdf);
        Assert.Contains("/MediaBox [0 0 595 842]", pdf);
        // The size is given in inches and each inch is 72 points, so 8.5 × 11 becomes 612 × 792;
        // the default 595 × 842 is A4.
        Assert.Contains("/MediaBox [0 0 612 792]", Encoding.ASCII.GetString(Utils.Const.GetBlankPDF(8.5m, 11m)));
        // Two lines are skipped after "xref": the subsection header and the entry for object 0.
        // Each of the next three entries starts with a 10-digit byte offset.
        var xref = pdf.Substring(pdf.IndexOf("xref\n") + 5).Split('\n').Skip(2).Take(3).Select(l => int.Parse(l.Substring(0, 10))).ToList();
        for (int i = 0; i < 3; i++)
            Assert.StartsWith($"{i + 1} 0 obj", pdf.Substring(xref[i]));
        // startxref must give the byte offset of the xref keyword.
        Assert.Equal(pdf.IndexOf("xref\n"), int.Parse(pdf.Substring(pdf.IndexOf("startxref\n") + 10).Split('\n')[0]));
    }

    [Fact]
    public void FilesInfo_DetectsTypeBySignature()
    {
        // The .bin extension gives no hint, so the PDF type has to come from the file's content.
        File.WriteAllBytes(PathOf("a.bin"), Utils.Const.GetBlankPDF());
        File.WriteAllText(PathOf("b.bin"), "plain text");
        var info = new FilesInfo();
        Assert.Equal(RC.Ok, info.GetFileType(PathOf("a.bin"), out FileType type, true));
        Assert.Equal(FileType.Pdf, type);
        info.GetFileType(PathOf("b.bin"), out type, true);
        Assert.NotEqual(FileType.Doc, type);
    }
}
