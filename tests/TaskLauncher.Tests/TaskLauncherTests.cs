/*
 * Integration tests for the TLCore engine host. The tests send job INIs to TLCore's private
 * Call_TaskProcessor through reflection and read back the result INI. A static constructor runs
 * once to create a temporary root, register a Ghostscript program in Mono's file-based registry,
 * start the TLCore singleton with TestApp as its window and console, and send an initializing
 * settings job. TLCore, TestApp and their settings are shared by all tests, so parallel execution
 * is disabled for the assembly and tests that change TLCore fields restore them in finally blocks.
 * Each test instance works in its own subfolder. Transfer tests also need local SMTP, IMAP, POP3,
 * FTP, SFTP and HTTP servers on fixed ports.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using CaldaZa;
using TaskLauncher;
using TaskProcessor.Communicator;
using Utils;
using Xunit;
using IniFile = Logging.IniFile;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// What MainWindow gives TLCore: the tests run each queued action at once and keep the console text.
/// </summary>
class TestApp : ConsoleBase, ITLApp
{
    /// <summary>
    /// Console output builds up here until Take returns it and clears it, so each assertion sees
    /// only the text printed since the last Take.
    /// </summary>
    public readonly System.Text.StringBuilder Text = new System.Text.StringBuilder();
    public bool Visible, Quit;
    public TLWndProc Hook;
    /// <summary>
    /// The window handle is a fixed non-zero value; no real window exists.
    /// </summary>
    public IntPtr QueueWindowHWND => (IntPtr)0x1234;
    public bool IsMainWindowVisible => Visible;
    public void AddWndProcHook(TLWndProc hook) => Hook = hook;
    /// <summary>
    /// The action runs on the calling thread, so work TLCore queues has finished when the queuing
    /// call returns.
    /// </summary>
    public void BeginInvokeMethod(Action action) => action();
    public void ForceRefreshUI() { }
    public void ShowApp() => Visible = true;
    public void HideApp() => Visible = false;
    public void QuitApp() => Quit = true;
    public void SetMainWindowTitle(string title) { }
    public void SetBuildInfoText(string text) { }
    /// <summary>
    /// The colour arguments are ignored; only the text is kept.
    /// </summary>
    public override void Print(string text, uint back = 0xFFFFFFFFu, uint fore = 0xFF000000u) => Text.Append(text);
    public override void Cls() => Text.Clear();
    public string Take() { var s = Text.ToString(); Text.Clear(); return s; }
}

/// <summary>
/// TaskLauncher's engine host as the window drives it: TLCore started with a window, its first
/// script initializing the engine, then one job INI per verb, read back as the result INI.
/// </summary>
public partial class TaskLauncherTests : IDisposable
{
    static readonly TestApp app = new TestApp();
    static readonly TLCore tlc = TLCore.Instance;
    static readonly string root = Path.Combine(Path.GetTempPath(), "tl-tests-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Each test instance gets its own folder under the shared root.
    /// </summary>
    readonly string dir = Path.Combine(root, Guid.NewGuid().ToString("N"));

    static TaskLauncherTests()
    {
        Directory.CreateDirectory(root);
        // The root outlives every test instance, so it is removed when the app domain unloads,
        // ignoring errors.
        AppDomain.CurrentDomain.DomainUnload += (s, e) => { try { Directory.Delete(root, true); } catch { } };
        // Ghostscript registered as the README tells, in a machine registry of Mono's in the temporary folder.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(root, "registry"));
        var gs = Path.Combine(root, "gs", "bin", "gswin64c.exe");
        Directory.CreateDirectory(Path.GetDirectoryName(gs));
        // The registered executable is a shell script that runs gpcl6win32.exe from the
        // thirdparty/pcl folder next to the AppsInfo assembly under mono, forwarding all
        // arguments.
        File.WriteAllText(gs, $"#!/bin/sh\nexec mono \"{Path.GetDirectoryName(typeof(AppsInfo).Assembly.Location)}/thirdparty/pcl/gpcl6win32.exe\" \"$@\"\n");
        // The script must be executable before the engine can start it.
        System.Diagnostics.Process.Start("chmod", $"+x \"{gs}\"").WaitForExit();
        // The uninstall path mixes separators exactly as written and points into root/gs.
        Microsoft.Win32.Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript", "UninstallString", root + @"/gs\uninstgs.exe");
        tlc.IsStandalone = true;
        tlc.Startup(app, app);
        // This first job carries only Settings and no Verb: it sets the engine's temp folder, its
        // two log paths and its feature switches.
        var init = new IniFile();
        init.SetString("Settings", "TempFolderPath", Path.Combine(root, "temp"));
        init.SetString("Settings", "LogFilePath", Path.Combine(root, "tl.xml"));
        init.SetString("Settings", "LogFilePath_TP", Path.Combine(root, "tp.xml"));
        init.SetBool("Settings", "UseABC", true);
        init.SetBool("Settings", "UseOCR", true);
        init.SetBool("Settings", "TryUseSHXFonts", false);
        // The temp folder is created before the job that names it is sent.
        Directory.CreateDirectory(Path.Combine(root, "temp"));
        Assert.Equal(RC.Ok, Call(init, out _, out var err));
    }

    public TaskLauncherTests() { Directory.CreateDirectory(dir); }
    public void Dispose() { try { Directory.Delete(dir, true); } catch { } }
    string PathOf(string name) => Path.Combine(dir, name);

    /// <summary>
    /// The job travels as INI text; the three empty strings fill the method's out parameters, and
    /// reflection writes their values back into args after Invoke.
    /// </summary>
    static RC Call(IniFile job, out IniFile result, out string errorDetails)
    {
        var args = new object[] { job.ToString(), "", "", "", false };
        var rc = (RC)typeof(TLCore).GetMethod("Call_TaskProcessor", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(tlc, args);
        // The result text may not parse; an empty IniFile then lets callers read default values
        // instead of getting null.
        result = IniFile.FromResource((string)args[1]) ?? new IniFile();
        errorDetails = (string)args[2];
        return rc;
    }

    /// <summary>
    /// A job is a Query section with the Verb and, when given, the input file and output folder.
    /// </summary>
    static IniFile Job(string verb, string filepath = null, string outFolder = null)
    {
        var ini = new IniFile();
        ini.SetString("Query", "Verb", verb);
        if (filepath != null) ini.SetString("Query", "Filepath", filepath);
        if (outFolder != null) ini.SetString("Query", "OutFolder", outFolder);
        return ini;
    }

    /// <summary>
    /// The console is cleared first so that a failure message shows only this job's output together
    /// with the return code and error details.
    /// </summary>
    static IniFile Run(IniFile job)
    {
        app.Take();
        var rc = Call(job, out var result, out var err);
        if (rc != RC.Ok)
            Assert.Fail($"{rc}: {err}\n{app.Take()}");
        // A default of -1 makes a missing Retcode fail the assertion just like a non-zero one.
        Assert.Equal(0, result.GetInt("Result", "Retcode", -1));
        return result;
    }

    string Pdf(string name, int pages, params string[] outline)
    {
        var path = PathOf(name);
        using (var doc = new PdfSharp.Pdf.PdfDocument())
        {
            for (int i = 0; i < pages; i++)
            {
                var page = doc.AddPage();
                using (var g = PdfSharp.Drawing.XGraphics.FromPdfPage(page))
                    g.DrawRectangle(i % 2 == 0 ? PdfSharp.Drawing.XBrushes.Red : PdfSharp.Drawing.XBrushes.Black, 50, 50, 200, 200);
                // Outline entries are added only for the first outline.Length pages, one bookmark
                // per page.
                if (i < outline.Length)
                    doc.Outlines.Add(outline[i], page);
            }
            doc.Save(path);
        }
        return path;
    }

    /// <summary>A one-page PDF with a two-page PDF, inner.pdf, attached.</summary>
    string PdfWithAttachment(string name)
    {
        var path = PathOf(name);
        using (var doc = new PdfSharp.Pdf.PdfDocument())
        {
            doc.AddPage();
            // inner.pdf is written into the same folder and read into memory before it is
            // embedded.
            doc.AddEmbeddedFile("inner.pdf", new MemoryStream(File.ReadAllBytes(Pdf("inner.pdf", 2))));
            doc.Save(path);
        }
        return path;
    }

    string Png(string name, Color color)
    {
        var path = PathOf(name);
        using (var bmp = new Bitmap(60, 40))
        {
            using (var g = Graphics.FromImage(bmp)) g.Clear(color);
            bmp.Save(path, ImageFormat.Png);
        }
        return path;
    }

    string Zip(string name, params string[] files)
    {
        var path = PathOf(name);
        using (var zip = ZipFile.Open(path, ZipArchiveMode.Create))
            foreach (var f in files)
                zip.CreateEntryFromFile(f, Path.GetFileName(f));
        return path;
    }

    /// <summary>The engine names its outputs with Windows separators: here they are read as local paths.</summary>
    static string Local(string path) => path?.Replace('\\', '/');

    /// <summary>
    /// Output paths are read from the numbered F_ keys; a missing list becomes empty.
    /// </summary>
    static List<string> Files(IniFile result, string section = "Result") => (result.GetIndexedStrings(section, "F_") ?? new List<string>()).Select(Local).ToList();

    static string PdfText(string path)
    {
        // Only the first page's text is read.
        using (var doc = Docnet.Core.DocLib.Instance.GetDocReader(path, new Docnet.Core.Models.PageDimensions(1)))
        using (var page = doc.GetPageReader(0))
            return page.GetText();
    }

    #region The owner's messages and the job loop

    [Fact]
    public void Owner_Messages_PingQuitAndJob()
    {
        var wndProc = typeof(TLCore).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic);
        // Send calls the private WndProc with a zero window handle and zero wParam and returns its
        // result.
        IntPtr Send(int msg, IntPtr lParam)
        {
            var args = new object[] { IntPtr.Zero, msg, IntPtr.Zero, lParam, false };
            return (IntPtr)wndProc.Invoke(tlc, args);
        }
        Assert.Equal((IntPtr)TaskLauncherCommon.HOW_ARE_YOU_REPLY, Send(TaskLauncherCommon.WM_HOW_ARE_YOU, IntPtr.Zero));

        // A WM_COPYDATA job runs as the owner sends it: here an archive is unpacked.
        var zip = Zip("in.zip", Png("a.png", Color.Red));
        var job = Job("ExtractContent", zip, PathOf("out"));
        // The job text goes to the owner as UTF-16 bytes in unmanaged memory pointed to by a
        // COPYDATASTRUCT; both blocks are freed in finally even if the call throws.
        var bytes = System.Text.Encoding.Unicode.GetBytes(job.ToString());
        var data = Marshal.AllocHGlobal(bytes.Length);
        var cds = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NativeMethods.COPYDATASTRUCT)));
        try
        {
            Marshal.Copy(bytes, 0, data, bytes.Length);
            Marshal.StructureToPtr(new NativeMethods.COPYDATASTRUCT { cbData = bytes.Length, lpData = data }, cds, false);
            // A return of 1 means the job was accepted; it runs synchronously, so the file check
            // follows at once.
            Assert.Equal((IntPtr)1, Send(TLCore.WM_COPYDATA, cds));
        }
        finally
        {
            Marshal.FreeHGlobal(cds);
            Marshal.FreeHGlobal(data);
        }
        Assert.True(File.Exists(PathOf("out/a.png")));

        Send(TaskLauncherCommon.WM_RELEASE_ALL, IntPtr.Zero);
        // WM_RELEASE_ALL ends in QuitApp; the flag is reset because the app object is shared with
        // the other tests.
        Assert.True(app.Quit);
        app.Quit = false;
    }

    [Fact]
    public void Restart_OnRequest_AfterJobCount_AndPastMemoryLimit()
    {
        Assert.Equal(RC.PluginRestartRequest, Call(Job("Restart"), out _, out _));

        var jobs = typeof(TLCore).GetField("restartAfterJobs", BindingFlags.Instance | BindingFlags.NonPublic);
        var count = (int)typeof(TLCore).GetField("jobCount", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(tlc);
        var before = jobs.GetValue(tlc);
        // Setting the limit to the current count plus one makes this next job the one that reaches
        // it.
        jobs.SetValue(tlc, count + 1);
        try
        {
            var job = Job("GetFileType", Pdf("r.pdf", 1));
            Assert.Equal(RC.PluginRestartRequest, Call(job, out var result, out _));
            Assert.Equal(0, result.GetInt("Result", "Retcode", -1)); // the job itself succeeded
        }
        finally { jobs.SetValue(tlc, before); }

        // Past the memory limit the same: the job's own code stays in the result.
        var limit = typeof(TLCore).GetField("leaksLimit", BindingFlags.Instance | BindingFlags.NonPublic);
        var limitBefore = limit.GetValue(tlc);
        // long.MinValue puts any measured memory use past the limit.
        limit.SetValue(tlc, long.MinValue);
        try
        {
            Assert.Equal(RC.PluginRestartRequest, Call(Job("GetFileType", Pdf("m.pdf", 1)), out var result, out _));
            Assert.Equal(0, result.GetInt("Result", "Retcode", -1));
        }
        finally { limit.SetValue(tlc, limitBefore); }
    }

    [Fact]
    public void Callback_DrawsProgress_InTheVisibleWindow()
    {
        // Progress is drawn only while the window reports itself visible, so visibility is
        // switched on and restored in finally.
        app.Visible = true;
        try
        {
            app.Take();
            Run(Job("ConvertFile", Pdf("p.pdf", 2), PathOf("out")).With("Query", "OutFormat", "png"));
            Assert.Contains("▮", app.Take());
        }
        finally { app.Visible = false; }
    }

    #endregion

    #region Standalone console commands

    [Fact]
    public void Console_Commands()
    {
        tlc.RunCmd("hl");
        Assert.Contains("\"PatagamesPdfium\"", app.Take());
        tlc.RunCmd("show-cnv-helpers pdf png");
        Assert.Contains("Pdf->Png", app.Take());
        tlc.RunCmd("show-prn-helpers-for-format pdf");
        Assert.Contains("Helpers=", app.Take());
        tlc.RunCmd("show-getinfo-helpers-for-format pdf");
        Assert.Contains("Helpers=", app.Take());
        tlc.RunCmd("sinfo");
        Assert.Contains("===Info===", app.Take());
        tlc.RunCmd("dbg-callback 0");
        Assert.Contains("dbgCallback=False", app.Take());
        tlc.RunCmd("who-is-locking " + Pdf("l.pdf", 1));
        Assert.Contains("lock", app.Take(), StringComparison.OrdinalIgnoreCase);
        tlc.RunCmd("nonsense");
        Assert.Contains("Illegal: nonsense", app.Take());
    }

    [Fact]
    public void Console_RunScript_RepeatsTheJob()
    {
        var script = PathOf("job.ini");
        // The job is saved as a script file that the run command executes twice.
        Job("ExtractContent", Zip("s.zip", Png("s.png", Color.Blue)), PathOf("out")).With("Query", "ExistingFileActions", 2).SaveToFile(script);
        app.Take();
        tlc.RunCmd($"run \"{script}\" 2");
        var text = app.Take();
        Assert.Contains("Run script 2 of 2", text);
        Assert.True(File.Exists(PathOf("out/s.png")));
    }

    [Fact]
    // itest runs the engine's Ghostscript helper, which starts the program TLCore found through the registry.
    public void Console_IntegralTest_PostScriptThroughGhostscript()
    {
        File.WriteAllText(PathOf("doc.ps"), "%!PS\n/Helvetica findfont 20 scalefont setfont 72 700 moveto (PS) show showpage\n");
        // itestconf takes the output folder and then the input folder.
        tlc.RunCmd($"itestconf \"{PathOf("out")}\" \"{dir}\"");
        Assert.Contains("set itest config", app.Take());
        // The arguments name the helper, a wildcard, then the input and output formats; the output
        // lands in out/<helper>_<in>_<out>/.
        tlc.RunCmd("itest hid:GhostScript * Ps Pdf");
        Assert.Contains("itest: 1 conversion(s) ok, 0 failed", app.Take());
        Assert.True(File.Exists(PathOf("out/GhostScript_Ps_Pdf/doc.pdf")));
    }

    [Fact]
    // itest sets TLCore's own loading settings; the text helper reads TEXT.PaperSize from them.
    public void Console_IntegralTest_TextThroughTheTextHelper()
    {
        File.WriteAllText(PathOf("note.txt"), "A note of mine\r\nSecond line\r\n");
        tlc.RunCmd($"itestconf \"{PathOf("out")}\" \"{dir}\"");
        tlc.RunCmd("itest hid:TEXT * Text Pdf");
        Assert.Contains("itest: 1 conversion(s) ok, 0 failed", app.Take());
        Assert.Contains("Second line", PdfText(PathOf("out/TEXT_Text_Pdf/note.pdf")));
    }

    [Fact]
    // The PCL helper runs the registered Ghostscript's program: the GhostPCL stand-in, as registered above.
    public void Console_IntegralTest_PclThroughGhostPCL()
    {
        // ESC E is the PCL reset command and the form feed ends the page.
        File.WriteAllText(PathOf("doc.pcl"), "\u001bEPCL of mine\r\n\f");
        tlc.RunCmd($"itestconf \"{PathOf("out")}\" \"{dir}\"");
        tlc.RunCmd("itest hid:GhostPCL * Pcl Pdf");
        Assert.Contains("itest: 1 conversion(s) ok, 0 failed", app.Take());
        Assert.Contains("PCL of mine", PdfText(PathOf("out/GhostPCL_Pcl_Pdf/doc.pdf")));
    }

    [Fact]
    public void Console_DisableHelper()
    {
        tlc.RunCmd("dh Unknown");
        Assert.Contains("dh Unknown:", app.Take());
        // The private disabledHelpers set must now contain the helper named in the command.
        Assert.Contains(ITaskProc.EHelperID.Unknown, (HashSet<ITaskProc.EHelperID>)typeof(TLCore).GetField("disabledHelpers", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(tlc));
    }

    #endregion

    #region Conversion verbs

    [Fact]
    public void ConvertFile_PdfToPng()
    {
        // Each of the two PDF pages becomes its own PNG.
        var result = Run(Job("ConvertFile", Pdf("c.pdf", 2), PathOf("out")).With("Query", "OutFormat", "png"));
        Assert.Equal(2, result.GetInt("Result", "Files", 0));
        Assert.All(Files(result), f => Assert.True(File.Exists(f)));
    }

    [Fact]
    public void ConvertFile_PostScriptToPdf()
    {
        File.WriteAllText(PathOf("p.ps"), "%!PS\n/Helvetica findfont 20 scalefont setfont 72 700 moveto (PostScript of mine) show showpage\n");
        var result = Run(Job("ConvertFile", PathOf("p.ps"), PathOf("out")).With("Query", "OutFormat", "pdf"));
        Assert.Contains("PostScript of mine", PdfText(Files(result).Single()));
    }

    [Fact]
    public void ConvertFile_PngToPdf_ChainEndsWithOcr()
    {
        var job = Job("ConvertFile", Png("o.png", Color.White), PathOf("out")).With("Query", "OutFormat", "pdf");
        job.SetBool("Query", "Ocr", true);
        app.Take();
        Call(job, out _, out _); // the engine's PDF OCR answers FileLoadingFailed under Mono: only the chain is checked
        Assert.Contains("Start OCR: Helper: PatagamesOCR, Pdf -> Pdf", app.Take());
    }

    [Fact]
    public void ConvertFile_PdfWithAttachment_ConvertsItSeparately()
    {
        // With attachments treated separately, the main file and the attached inner.pdf give two
        // outputs.
        var job = Job("ConvertFile", PdfWithAttachment("main.pdf"), PathOf("out")).With("Query", "OutFormat", "pdf").With("Query", "ConvertAttachments", (int)TreatAttachments.Separate);
        Assert.Equal(2, Run(job).GetInt("Result", "Files", 0));
    }

    [Fact]
    public void AddWatermark_TextOnPdf()
    {
        var job = Job("AddWatermark", Pdf("w.pdf", 1), PathOf("out"));
        // The watermark settings are written into the job under the Watermark_1 section.
        new Tp_TextWatermark { enabled = true, template = "CONFIDENTIAL" }.Set(job, "Watermark_1", "");
        var result = Run(job);
        Assert.True(File.Exists(Files(result).Single()));
    }

    [Fact]
    public void CombineFiles_TwoPdfs()
    {
        // CombineFiles takes its inputs from numbered F_ keys instead of Filepath; 1 + 2 pages
        // give 3.
        var job = Job("CombineFiles", null, PathOf("out"));
        job.SetString("Query", "F_0", Pdf("a.pdf", 1));
        job.SetString("Query", "F_1", Pdf("b.pdf", 2));
        var combined = Local(Run(job).GetString("Result", "OutFile"));
        Assert.Equal(3, PdfSharp.Pdf.IO.PdfReader.Open(combined, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount);
    }

    [Fact]
    public void CollageFiles_Images()
    {
        // Two columns and one row at 400 by 100 pixels put both images into one TIFF.
        var job = Job("CollageFiles", null, PathOf("out")).With("Query", "OutFormat", "tif").With("Query", "BuildMode", 1)
            .With("Query", "Columns", 2).With("Query", "Rows", 1).With("Query", "CollageWidth", 400).With("Query", "CollageHeight", 100).With("Query", "Unit", "Pixel");
        job.SetString("Query", "F_0", Png("r.png", Color.Red));
        job.SetString("Query", "F_1", Png("g.png", Color.Green));
        Assert.True(File.Exists(Files(Run(job)).Single()));
    }

    [Fact]
    public void ExtractContent_Archive()
    {
        var result = Run(Job("ExtractContent", Zip("x.zip", Png("x.png", Color.Red), Pdf("x.pdf", 1)), PathOf("out")));
        // The output order is not fixed, so names are sorted before comparing.
        Assert.Equal(new[] { "x.pdf", "x.png" }, Files(result).Select(Path.GetFileName).OrderBy(x => x));
    }

    [Fact]
    public void GetDocumentPreview_FirstPageAsPng()
    {
        var result = Run(Job("GetDocumentPreview", Pdf("v.pdf", 3), PathOf("out")).With("Query", "OutFileNameTemplate", "Preview.png"));
        Assert.Equal("Preview.png", Path.GetFileName(Local(result.GetString("Result", "Filepath"))));
    }

    [Fact]
    public void GetConversionsForFormat_Pdf()
    {
        var job = Job("GetConversionsForFormat");
        job.SetInt("Query", "DstFormat_0", (int)FileType.Pdf);
        var result = Run(job);
        // The answer is read from the result's Query section under SrcFormat_0.
        Assert.Contains((int)FileType.Png, result.GetIntList("Query", "SrcFormat_0"));
    }

    [Fact]
    public void ConvertToCmyk_PdfToTiff()
    {
        var job = Job("ConvertToCmyk", Pdf("k.pdf", 2)).With("Query", "DstFilepath", PathOf("k.tif")).With("Query", "RasterizationResolution", 50);
        Run(job);
        Assert.True(File.Exists(PathOf("k.tif")));
    }

    [Fact]
    public void ConvertToCmyk_PdfToTiff_ThroughTheRegisteredGhostscript()
    {
        var job = Job("ConvertToCmyk", Pdf("k.pdf", 2)).With("Query", "DstFilepath", PathOf("k.tif")).With("Query", "RasterizationResolution", 50).With("Query", "UseGhostScript", 1);
        Run(job);
        Assert.True(File.Exists(PathOf("k.tif")));

        // Past the timeout Ghostscript is stopped, so it writes no file afterwards.
        var timeout = tlc.globalSettings.nTimeoutInMilliseconds;
        tlc.globalSettings.nTimeoutInMilliseconds = 1;
        // With reuses the same job object and only replaces DstFilepath.
        try { Assert.Equal(RC.PluginTimeout, Call(job.With("Query", "DstFilepath", PathOf("late.tif")), out _, out _)); }
        finally { tlc.globalSettings.nTimeoutInMilliseconds = timeout; }
        // The wait gives a Ghostscript process that was not stopped time to write late.tif before
        // its absence is checked.
        Thread.Sleep(3000);
        Assert.False(File.Exists(PathOf("late.tif")));
    }

    [Fact]
    public void LoadingSettings_ExcelGridlinesFromTaskInvoker()
    {
        var job = new IniFile();
        // TaskInvoker fills the job with loading settings only, and Call applies them to the
        // engine's shared LoadingSettings, where they stay for later tests.
        typeof(TaskInvoker).GetMethod("OnFillLoadingSettings", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(new TaskInvoker { excel_GridLines = true }, new object[] { job });
        Assert.Equal(RC.Ok, Call(job, out _, out _));
        Assert.Equal(true, tlc.tpImpl.LoadingSettings.GetValue("XLS.Gridlines"));
    }

    [Fact]
    public void ConvertExcelToIniFile()
    {
        var csv = PathOf("list.csv");
        // The list is semicolon-separated, with the header row matching the Headers list set
        // below.
        File.WriteAllText(csv, "Path;Copies\n/a.pdf;2\n");
        var job = Job("ConvertExcelToIniFile", csv).With("Query", "OutIniFilepath", PathOf("list.ini"));
        job.SetStringList("Query", "Headers", new List<string> { "Path", "Copies" });
        Run(job);
        Assert.True(File.Exists(PathOf("list.ini")));
    }

    #endregion

    #region File information verbs

    [Fact]
    public void PagesCount() => Assert.Equal(3, Run(Job("PagesCount", Pdf("n.pdf", 3))).GetInt("Result", "PagesCount", -1));

    [Fact]
    public void ColorBWPagesCount()
    {
        var result = Run(Job("ColorBWPagesCount", Pdf("cb.pdf", 2)));
        Assert.Equal(1, result.GetInt("Result", "ColorPagesCount", -1));
        Assert.Equal(1, result.GetInt("Result", "GrayPagesCount", -1));
    }

    [Fact]
    public void NotEmptyPages() => Assert.False(string.IsNullOrEmpty(Run(Job("NotEmptyPages", Pdf("e.pdf", 2))).GetString("Result", "NotEmptyPages")));

    [Fact]
    // 007 names the OpenCV detector here, which the engine lacks: the engine answers as for any helper it lacks.
    public void PagesWithBarcodes() => Assert.Equal(RC.FileLoadingFailed, Call(Job("PagesWithBarcodes", Pdf("bc.pdf", 1)), out _, out _));

    [Fact]
    public void PageSizes()
    {
        var result = Run(Job("PageSizes", Pdf("s.pdf", 2)));
        Assert.Equal(2, result.GetInt("Result", "PagesCount", 0));
        Assert.True(result.GetDecimal("Result", "PageSize_0", 0, 1) > 0);
    }

    [Fact]
    public void PageColors()
    {
        var result = Run(Job("PageColors", Pdf("pc.pdf", 2)));
        // Page 0 has the red square and page 1 the black one.
        Assert.True(result.GetBool("Result", "PageColor_0", false, 1));
        Assert.False(result.GetBool("Result", "PageColor_1", true, 1));
    }

    [Fact]
    public void AttachmentsCount()
    {
        var pdf = PathOf("att.pdf");
        using (var doc = new PdfSharp.Pdf.PdfDocument())
        {
            doc.AddPage();
            doc.AddEmbeddedFile("note.txt", new MemoryStream(new byte[] { 65, 66 }));
            doc.Save(pdf);
        }
        Assert.Equal(1, Run(Job("AttachmentsCount", pdf)).GetInt("Result", "AttachmentsCount", -1));
    }

    [Fact]
    public void GetFileType_ByExtension()
    {
        Assert.Equal((int)FileType.Pdf, Run(Job("GetFileType", Pdf("t.pdf", 1))).GetInt("Result", "FileType", 0));
    }

    [Fact]
    public void GetFileMetadata_Pdf() => Assert.Equal(1, Run(Job("GetFileMetadata", Pdf("m.pdf", 1))).GetInt("Result", "Count", 0));

    [Fact]
    public void GetFileBookmarkList()
    {
        var result = Run(Job("GetFileBookmarkList", Pdf("bm.pdf", 2, "One", "Two")));
        Assert.Equal(new[] { "One", "Two" }, result.GetIndexedStrings("Result", "Bookmark_"));
    }

    #endregion

    #region Printing verbs

    const string Printer = "PDF";

    [Fact]
    public void GetPrintFormats() => Assert.NotNull(Run(Job("GetPrintFormats")).GetEnumList<HelperId>("Result", "F_Pdf"));

    [Fact]
    public void GetResolvedPrintSettingsForFile()
    {
        var result = Run(Job("GetResolvedPrintSettingsForFile", Pdf("r.pdf", 1)).With("Query", "PrinterName", Printer));
        Assert.NotEqual((int)HelperId.Unknown, result.GetInt("Result", "HelperId", -1));
    }

    [Fact]
    public void GetResolvedPrintSettingsForFile_ForcedHelperLeavesTheFormatsChain()
    {
        // The last helper of the current PDF print chain is forced through SetHelper_Pdf, with
        // false stored as the key's second value.
        var chain = Run(Job("GetPrintFormats")).GetEnumList<HelperId>("Result", "F_Pdf");
        var job = Job("GetResolvedPrintSettingsForFile", Pdf("f.pdf", 1)).With("Query", "PrinterName", Printer);
        job.SetInt("Query", "SetHelper_Pdf", (int)chain.Last());
        job.SetBool("Query", "SetHelper_Pdf", false, 1);
        Assert.Equal((int)chain.Last(), Run(job).GetInt("Result", "HelperId", -1));
        // Forcing a helper for one job must leave the formats chain reported afterwards unchanged.
        Assert.Equal(chain, Run(Job("GetPrintFormats")).GetEnumList<HelperId>("Result", "F_Pdf"));
    }

    [Fact]
    public void PrintFile()
    {
        var result = Run(Job("PrintFile", Pdf("pr.pdf", 2)).With("Query", "PrinterName", Printer));
        Assert.Equal(1, result.GetInt("Result", "PrintedFiles", 0));

        // Printing only the attachments still answers with the printed files.
        var job = Job("PrintFile", PdfWithAttachment("pra.pdf")).With("Query", "PrinterName", Printer).With("Query", "PrintAttachments", (int)PrintAttachments.AttachmentsOnly);
        Assert.Equal(1, Run(job).GetInt("Result", "PrintedFiles", 0));
    }

    IniFile ListJob(string verb)
    {
        // List jobs keep each file in its own F_n section under Path, with FileListItems giving
        // the count.
        var job = Job(verb).With("Query", "PrinterName", Printer).With("Query", "FileListItems", 2);
        job.SetString("F_0", "Path", Pdf("l0.pdf", 1));
        job.SetString("F_1", "Path", Pdf("l1.pdf", 2));
        return job;
    }

    [Fact]
    public void PrintFileList() => Assert.Equal(2, Run(ListJob("PrintFileList")).GetInt("Result", "Files", 0));

    [Fact]
    public void PrintFileListAsCollage() => Assert.Equal(2, Run(ListJob("PrintFileListAsCollage")).GetInt("Result", "Files", 0));

    #endregion

    #region Transfer verbs (GetWebFile from this machine; the mail, FTP and HTTP servers of .ci/servers.sh)

    [Fact]
    public void GetWebFile_FromLocalServer()
    {
        // The listener serves exactly one request on a fixed local port; Join is bounded to 5
        // seconds so a missing request cannot hang the test.
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:18089/");
        listener.Start();
        var serve = new Thread(() =>
        {
            var ctx = listener.GetContext();
            var body = System.Text.Encoding.ASCII.GetBytes("hello");
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.Close();
        });
        serve.Start();
        try
        {
            // GetWebFile answers with its RC alone (no result INI).
            Assert.Equal(RC.Ok, Call(Job("GetWebFile", null, PathOf("web")).With("Query", "Url", "http://127.0.0.1:18089/greeting.txt"), out _, out _));
            // The download is saved under the output folder with the file name from the URL.
            Assert.Equal("hello", File.ReadAllText(PathOf("web/greeting.txt")));
        }
        finally { serve.Join(5000); listener.Stop(); }
    }

    const string Host = "127.0.0.1", User = "rbxtest", Pass = "rbx-pass1";
    /// <summary>
    /// The CALDAZA_SERVERS variable overrides the folder where the test servers store what they
    /// receive.
    /// </summary>
    static readonly string ServersDir = Environment.GetEnvironmentVariable("CALDAZA_SERVERS") ?? "/tmp/caldaza-servers";
    /// <summary>
    /// The tag is unique per test instance and goes into subjects, folder names and file contents,
    /// so this run's items can be told apart from earlier ones left on the servers.
    /// </summary>
    readonly string tag = "tl" + Guid.NewGuid().ToString("N").Substring(0, 10);

    static void RequireServer(int port, string name)
    {
        // This fails fast with a hint when nothing answers within 3 seconds, instead of letting
        // the engine time out.
        using (var tcp = new System.Net.Sockets.TcpClient())
            if (!tcp.ConnectAsync(Host, port).Wait(3000) || !tcp.Connected)
                Assert.Fail($"{name} server is not listening on {Host}:{port}; start the test servers with `bash .ci/servers.sh`");
    }

    string Text(string name)
    {
        var path = PathOf(name);
        File.WriteAllText(path, $"{name} of {tag}");
        return path;
    }

    Tp_IncomingEMailSettings Mailbox(Tp_IncomingEMailSettings.Type type, int port) => new Tp_IncomingEMailSettings
    {
        serverType = type, server = Host, port = port, sslMode = SslMode.None, userName = User, password = Pass,
        authentication = AuthenticationData.Authentication.UserNameAndPassword, subject = tag, arrivedSince = TimeSpan.FromDays(1).Ticks,
    };

    Tp_SMTPServerSettings Smtp() => new Tp_SMTPServerSettings
    {
        server = Host, port = 2525, sslMode = SslMode.None, userName = User, password = Pass,
        authentication = AuthenticationData.Authentication.UserNameAndPassword,
        fromAddress = "sender@example.org", toAddress = "rbxtest@localhost", subject = tag, body = "see the file",
    };

    [Fact]
    public void Mail_SendThenFetchAndDeleteByImap()
    {
        RequireServer(2525, "SMTP");
        RequireServer(1143, "IMAP");
        var smtp = Smtp();
        var job = Job("CheckSmtpSettings");
        smtp.Set(job, "Query");
        Run(job);

        job = Job("SendEMail");
        smtp.Set(job, "Query");
        job.SetIndexedStrings(new List<string> { Text("att.txt") }, "Attachments", "F_");
        Run(job);
        // Single requires exactly one stored message carrying this run's tag.
        var sent = Directory.GetFiles(Path.Combine(ServersDir, "smtp-out")).Single(f => File.ReadAllText(f).Contains(tag));

        // The sent message goes into the IMAP inbox as a mail server would deliver it.
        ImapAppend(File.ReadAllText(sent));
        var ims = Mailbox(Tp_IncomingEMailSettings.Type.IMAP, 1143);
        job = Job("CheckMailBoxSettings");
        ims.Set(job, "IncomingEMail");
        Assert.True(Run(job).GetInt("Result", "MsgCount", 0) >= 1);

        job = Job("GetEMailMessages", null, PathOf("mail"));
        ims.Set(job, "IncomingEMail");
        var result = Run(job);
        Assert.Equal(1, result.GetInt("Result", "MessagesCount", 0));
        // The same key's second value, read when building the delete action, is the message uid.
        Assert.True(File.Exists(result.GetString("Query", "F_0")));

        job = Job("DoEMailMessagesAction").With("Query", "MessagesCount", 1);
        ims.Set(job, "IncomingEMail");
        new Tp_EMailPostProcess { uid = result.GetString("Query", "F_0", "", 1), action = Tp_IncomingEMailSettings.PostProcessAction.Delete }.Set(job, "M_0");
        Run(job);
        job = Job("GetEMailMessages", null, PathOf("mail2"));
        ims.Set(job, "IncomingEMail");
        // After the delete, a fresh fetch finds no message with the tag.
        Assert.Equal(0, Run(job).GetInt("Result", "MessagesCount", -1));
    }

    [Fact]
    public void Mail_CheckPop3Mailbox()
    {
        RequireServer(1110, "POP3");
        var job = Job("CheckMailBoxSettings");
        Mailbox(Tp_IncomingEMailSettings.Type.POP3, 1110).Set(job, "IncomingEMail");
        Assert.True(Run(job).GetInt("Result", "MsgCount", -1) >= 0);
    }

    static void ImapAppend(string mime)
    {
        using (var tcp = new System.Net.Sockets.TcpClient(Host, 1143))
        {
            var s = tcp.GetStream();
            var r = new StreamReader(s, System.Text.Encoding.ASCII);
            var data = System.Text.Encoding.UTF8.GetBytes(mime);
            // The server greeting is read and discarded before the first command.
            r.ReadLine();
            void Command(string t, string command, byte[] literal = null)
            {
                var line = System.Text.Encoding.ASCII.GetBytes($"{t} {command}\r\n");
                s.Write(line, 0, line.Length);
                // A literal follows its command line directly, then CRLF; the {n+} form is a
                // non-synchronizing literal, so no continuation reply is awaited.
                if (literal != null) { s.Write(literal, 0, literal.Length); s.Write(new byte[] { 13, 10 }, 0, 2); }
                string reply;
                // Untagged lines are skipped until the reply carrying this command's tag arrives;
                // null means the connection closed.
                do reply = r.ReadLine(); while (reply != null && !reply.StartsWith(t + " "));
                Assert.True(reply != null && reply.StartsWith(t + " OK"), "IMAP " + command + ": " + reply);
            }
            Command("a1", $"LOGIN {User} {Pass}");
            Command("a2", $"APPEND INBOX {{{data.Length}+}}", data);
            Command("a3", "LOGOUT");
        }
    }

    [Theory]
    [InlineData(Tp_FtpSettings.ServerType.FTP, 2121)]
    [InlineData(Tp_FtpSettings.ServerType.SFTP, 2222)]
    public void Ftp_UploadListDownload(Tp_FtpSettings.ServerType type, int port)
    {
        RequireServer(port, type.ToString());
        // startFolder is the run's tag, so each run uses its own remote folder.
        var fts = new Tp_FtpSettings { type = type, hostName = Host, port = port, userName = User, password = Pass, startFolder = tag };
        var job = Job("UploadFilesToFtp");
        fts.Set(job, "Query");
        job.SetString("Query", "F_0", Text("up1.txt"));
        job.SetString("Query", "F_1", Text("up2.txt"));
        // The upload result lists the local files that were sent.
        Assert.Equal(new[] { PathOf("up1.txt"), PathOf("up2.txt") }, Files(Run(job)));

        job = Job("GetFtpItemsList");
        fts.Set(job, "Query");
        // Listed items are remote paths, so only the last segment is compared.
        Assert.Equal(new[] { "up1.txt", "up2.txt" }, Files(Run(job)).Select(f => f.Split('/').Last()).OrderBy(x => x));

        job = Job("GetFtpFiles", null, PathOf("down"));
        fts.Set(job, "Query");
        var result = Run(job);
        Assert.Equal(2, result.GetInt("Result", "Files", 0));
        Assert.Equal($"up1.txt of {tag}", File.ReadAllText(Files(result).Single(f => f.EndsWith("up1.txt")))); // under down/<tag>/
    }

    [Fact]
    public void Http_CheckAndUpload()
    {
        RequireServer(8088, "HTTP");
        var hts = new Tp_UploadToHttpSettings { url = $"http://{Host}:8088/upload" };
        var job = Job("CheckHttpConnection");
        hts.Set(job, "HTTP");
        // The HTTP test server answers with bytes starting "received ".
        Assert.StartsWith("received ", System.Text.Encoding.ASCII.GetString(Run(job).GetBytes("Result", "ServerReturn")));

        hts.filesToUpload = new List<string> { Text("h1.txt") };
        job = Job("UploadFilesToHttp");
        hts.Set(job, "HTTP");
        Run(job);
        Assert.Contains(Directory.GetFiles(Path.Combine(ServersDir, "http-out")), f => File.ReadAllText(f).Contains($"h1.txt of {tag}"));
    }

    #endregion
}

/// <summary>
/// The With overloads set a key and return the same IniFile so job settings can be chained; setting
/// an existing key overwrites it.
/// </summary>
static class IniJobExtensions
{
    public static IniFile With(this IniFile ini, string section, string key, string value)
    {
        ini.SetString(section, key, value);
        return ini;
    }

    public static IniFile With(this IniFile ini, string section, string key, int value)
    {
        ini.SetInt(section, key, value);
        return ini;
    }
}
