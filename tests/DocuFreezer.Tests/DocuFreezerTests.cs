/*
 * Runs the DocuFreezer library inside the test process with xUnit and checks what reaches its
 * outputs. Covered are settings read from an INI, the ConvertFile job a converter builds, shortcut
 * targets, refused activation keys, the update check against an HttpListener on the loopback
 * address, and find/replace in the INI editor. Conversion requests go through TestConverter, so
 * the tests can inspect each INI query and choose the reply and return code. Each test instance
 * creates its own temp folder in the constructor and deletes it in Dispose, and PathOf builds
 * paths inside it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using DocuFreezer;
using DocuFreezer.Visitors;
using Logging;
using TaskProcessor.Communicator;
using Utils;
using Xunit;

/// <summary>
/// The program's engine link with TaskLauncher.exe replaced (a WPF program reached by window
/// messages, which Mono lacks): keeps every INI sent and answers with Reply and Code.
/// </summary>
class TestConverter : DocuFreezerConverter
{
    /// <summary>
    /// Every parsed query in the order it was sent, including those without a [Query] Verb.
    /// </summary>
    public readonly List<IniFile> Sent = new List<IniFile>();
    /// <summary>
    /// Defaults to an empty reply; tests set it to return a [Result] INI.
    /// </summary>
    public Func<IniFile, string> Reply = q => "";
    public RC Code = RC.Ok;

    public override RC Execute(string query, out string result)
    {
        var q = IniFile.FromResource(query);
        Sent.Add(q);
        result = reply(q);
        // A query without a Verb always gets RC.Ok and an empty result, so a failing Code that a
        // test sets affects only conversion jobs.
        return q.HasValue("Query", "Verb") ? Code : RC.Ok;
    }

    string reply(IniFile q) => q.HasValue("Query", "Verb") ? Reply(q) : "";
    /// <summary>
    /// The last query that has a Verb; Last throws if none has been sent.
    /// </summary>
    public IniFile Job => Sent.Last(q => q.HasValue("Query", "Verb"));
}

/// <summary>An editor over a string, in place of the INI editor's RichTextBox (RichTextBoxAdapter).</summary>
class StringEditor : IEditor
{
    public string Text { get; private set; }
    /// <summary>
    /// Tests assign it directly to place the selection, and Select writes the same tuple.
    /// </summary>
    public (int start, int length) Selection;
    public StringEditor(string text) { Text = text; }
    public int SelectionStart() => Selection.start;
    public int SelectionLength() => Selection.length;
    public void BeginChange() { }
    public void EndChange() { }
    public void Select(int start, int length) { Selection = (start, length); }
    /// <summary>
    /// Drops length characters at start and inserts with there; out-of-range arguments throw from
    /// Substring.
    /// </summary>
    public void Replace(int start, int length, string with) { Text = Text.Substring(0, start) + with + Text.Substring(start + length); }
}

public class DocuFreezerTests : IDisposable
{
    /// <summary>
    /// A new folder per test instance, so tests don't share files.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "DocuFreezerTests-" + Guid.NewGuid().ToString("N"));

    public DocuFreezerTests() { Directory.CreateDirectory(dir); }
    /// <summary>
    /// Errors during cleanup are swallowed so that deletion never fails a test.
    /// </summary>
    public void Dispose() { try { Directory.Delete(dir, true); } catch { } }
    string PathOf(string name) => Path.Combine(dir, name);

    [Fact]
    public void Settings_DocuFreezerIni_ReachConverterPostActionsAndLog()
    {
        // The sections that DocuFreezerSettings hands to the converter and the log.
        File.WriteAllText(PathOf("DocuFreezer.ini"),
            "[Convert]\r\nRecurseSubfolders=1\r\nSubfolderExcludeMasks=\"*\\Temp\"\r\n" +
            "[PassedFilesAction]\r\nAction=2\r\nFolder=\"" + PathOf("done") + "\"\r\n" +
            "[FailedFilesAction]\r\nAction=1\r\n[Log]\r\nVerbosity=3\r\n", Encoding.Unicode);
        var ini = new IniFile();
        Assert.True(ini.LoadFromFile(PathOf("DocuFreezer.ini")));
        var task = new TestConverter();
        var log = new AppLogger("DocuFreezer");
        // LoadConvertSetting reads [Convert], and LoadAdditionalSettings reads the two post-action
        // sections.
        task.LoadConvertSetting(ini, "Convert");
        task.LoadAdditionalSettings(ini);
        log.LoadSetting(ini, "Log");

        Assert.True(task.recurseSubfolders);
        Assert.Equal(new[] { "*\\Temp" }, task.subfolderExcludeMasks);
        // Action=2 together with Folder gives Move to the done folder, and Action=1 gives Delete.
        Assert.Equal((TaskInvoker.PostProcessFilesAction.Move, PathOf("done")), (task.succeedFilesAction, task.processedFolder));
        Assert.Equal(TaskInvoker.PostProcessFilesAction.Delete, task.failedFilesAction);
        // Verbosity=3 maps to Verbose.
        Assert.Equal(ReportWriter.Verbosity.Verbose, log.VerbosityLevel);
        // Loading settings sends no query to the engine.
        Assert.Empty(task.Sent);

        // An INI with no Log section resets the level to Normal.
        log.LoadSetting(new IniFile(), "Log");
        Assert.Equal(ReportWriter.Verbosity.Normal, log.VerbosityLevel);
    }

    [Fact]
    public void Convert_ListItem_SendsConvertFileJob_KeepsOutputFiles()
    {
        File.WriteAllText(PathOf("report.docx"), "x");
        // The reply lists two outputs as Files=2 with F_0 and F_1, which ConvertItem should return
        // in outFiles in that order.
        var task = new TestConverter
        {
            Reply = q => "[Result]\r\nFiles=2\r\nF_0=\"" + PathOf("out/report-1.pdf") + "\"\r\nF_1=\"" + PathOf("out/report-2.pdf") + "\"\r\n"
        };
        var settings = new IniFile();
        // The job is expected to carry the settings' MacrosInfo values unchanged.
        settings.SetInt("MacrosInfo", "ListItemNo", 3, 0);

        // An empty archive and index -1 mean a plain file on disk, and FileType.Pdf becomes
        // OutFormat=pdf.
        Assert.Equal(RC.Ok, task.ConvertItem(PathOf("report.docx"), "", -1, 1, PathOf("out"), FileType.Pdf, settings));
        var job = task.Job;
        Assert.Equal("ConvertFile", job.GetString("Query", "Verb"));
        Assert.Equal(PathOf("report.docx"), job.GetString("Query", "Filepath"));
        Assert.Equal("pdf", job.GetString("Query", "OutFormat"));
        Assert.Equal(3, job.GetInt("MacrosInfo", "ListItemNo", 0, 0));
        Assert.False(job.HasValue("Query", "Archive"));
        Assert.Equal(new[] { PathOf("out/report-1.pdf"), PathOf("out/report-2.pdf") }, task.outFiles);

        // An entry of an archive goes with its archive and duplicate index; a failure keeps no files.
        task.Code = RC.NeedsPassword;
        Assert.Equal(RC.NeedsPassword, task.ConvertItem("docs/a.pdf", PathOf("in.zip"), 2, 10, PathOf("out"), FileType.Tiff, new IniFile()));
        // Both the archive path and the duplicate index 2 are read back from the Archive key.
        Assert.Equal((PathOf("in.zip"), 2), (task.Job.GetString("Query", "Archive"), task.Job.GetInt("Query", "Archive", -1, 1)));
        Assert.Empty(task.outFiles);
    }

    /// <summary>A .lnk with a LinkInfo local base path (ANSI) and an empty path suffix.</summary>
    static byte[] LocalPathShortcut(string target)
    {
        // Follows the shell link layout: a 0x4C-byte header, then LinkInfo with offsets counted
        // from the start of LinkInfo.
        var data = new List<byte>();
        var header = new byte[0x4C];
        // The header's first field is its own size.
        BitConverter.GetBytes(0x4C).CopyTo(header, 0);
        BitConverter.GetBytes(0x02u).CopyTo(header, 0x14);               // HasLinkInfo
        data.AddRange(header);
        byte[] basePath = Encoding.Default.GetBytes(target + "\0");
        // For C:\Docs\report.pdf the path plus its NUL is 19 bytes, so localBase is 0x1C+0x11=0x2D
        // (45), suffix is 45+19=64, and LinkInfoSize is 65.
        int volumeId = 0x1C, localBase = volumeId + 0x11, suffix = localBase + basePath.Length;
        data.AddRange(BitConverter.GetBytes(suffix + 1));                // LinkInfoSize
        data.AddRange(BitConverter.GetBytes(0x1C));                      // LinkInfoHeaderSize
        data.AddRange(BitConverter.GetBytes(1));                         // VolumeIDAndLocalBasePath
        data.AddRange(BitConverter.GetBytes(volumeId));
        data.AddRange(BitConverter.GetBytes(localBase));
        data.AddRange(BitConverter.GetBytes(0));                         // no network link
        data.AddRange(BitConverter.GetBytes(suffix));
        data.AddRange(BitConverter.GetBytes(0x11));                      // VolumeID: size, type, serial, label offset, ""
        data.AddRange(BitConverter.GetBytes(3));
        data.AddRange(BitConverter.GetBytes(0x1234));
        data.AddRange(BitConverter.GetBytes(0x10));
        data.Add(0);
        data.AddRange(basePath);
        // The empty suffix is a single NUL, which is the +1 in LinkInfoSize.
        data.Add(0);
        return data.ToArray();
    }

    [Fact]
    public void AddShortcut_ReadsTheFileItPointsTo()
    {
        File.WriteAllBytes(PathOf("report.lnk"), LocalPathShortcut(@"C:\Docs\report.pdf"));
        Assert.Equal(RC.Ok, ShortcutReader.GetTarget(PathOf("report.lnk"), out string target));
        Assert.Equal(@"C:\Docs\report.pdf", target);

        // A shortcut with only a relative path is taken from the shortcut's folder.
        byte[] header = new byte[0x4C];
        BitConverter.GetBytes(0x4C).CopyTo(header, 0);
        BitConverter.GetBytes(0x08u | 0x80u).CopyTo(header, 0x14);       // HasRelativePath, IsUnicode
        string rel = @"..\in\a.doc";
        // With no LinkInfo or ID list flagged, the relative path follows the header directly, as a
        // 16-bit character count and then UTF-16 text.
        byte[] relLink = header.Concat(BitConverter.GetBytes((ushort)rel.Length)).Concat(Encoding.Unicode.GetBytes(rel)).ToArray();
        Directory.CreateDirectory(PathOf("links"));
        File.WriteAllBytes(PathOf("links/a.lnk"), relLink);
        Assert.Equal(RC.Ok, ShortcutReader.GetTarget(PathOf("links/a.lnk"), out target));
        // From the links folder, ..\in\a.doc resolves to dir\in\a.doc.
        Assert.Equal(Path.Combine(dir, "in", "a.doc"), target);

        File.WriteAllText(PathOf("fake.lnk"), "not a shortcut");
        // A file that doesn't start with the 0x4C header gives BadData, and a missing file gives
        // FileNotFound.
        Assert.Equal(RC.BadData, ShortcutReader.GetTarget(PathOf("fake.lnk"), out _));
        Assert.Equal(RC.FileNotFound, ShortcutReader.GetTarget(PathOf("missing.lnk"), out _));
    }

    static int FreePort()
    {
        // Port 0 lets the system choose an unused port, which is read from LocalEndpoint before
        // the listener stops.
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    [Fact]
    public void Activation_MadeUpSerialAndActivationKey_AreRefused()
    {
        var activation = new VisitorExceptionMock("DocuFreezer", 4, 0, false, false);
        // No serial installed (the installer writes it to HKLM): no key activates.
        Assert.Equal(VisitorExceptionMock.ServerProcessing.BadOrMissingKey, activation.MapModel("3F2A-91C4-77D0-5E1B", 6));
        // Activation also reports failure here.
        Assert.False(activation.RevertSystem());

        // The checks behind MapModel, with the AuthID given: Mono has no system volume to read it from.
        const string authId = "0000000000000000-1A2B3C4D-5E6F7081-92A3B4C5", serial = "K7M2P9-Q4R8T3-V6W1N5-H3J8A2";
        // The private checks are invoked by reflection on the same object, which works because
        // VisitorExceptionMock is an Activation.
        var doCheck = typeof(Activation).GetMethod("DoCheck", BindingFlags.Instance | BindingFlags.NonPublic);
        var keyFits = typeof(Activation).GetMethod("CheckActivationKey", BindingFlags.Instance | BindingFlags.NonPublic);
        Activation.RC Check(string s, string key) => (Activation.RC)doCheck.Invoke(activation, new object[] { s, authId, key });
        bool KeyFits(string key) => (bool)keyFits.Invoke(activation, new object[] { key, serial, authId });

        Assert.Equal(Activation.RC.BadOrMissingKey, Check(serial, "3F2A91C4"));                       // its CRC does not match
        Assert.Equal(Activation.RC.BadOrMissingKey, Check("K7M2P9-Q4R8T3", ""));                      // shorter than the header
        Assert.Equal(Activation.RC.BadOrMissingKey, Check("K7M2P9-Q4R8T3-V6W1N5-H3J8A!", ""));        // not base 33
        // Two uppercase hex digits per serial character with the dashes removed, so 'K' becomes
        // 4B.
        string plainSerialHex = string.Concat(Encoding.ASCII.GetBytes(serial.Replace("-", "")).Select(b => b.ToString("X2")));
        Assert.False(KeyFits(plainSerialHex));                                                     // not enciphered with the AuthID
        // A well-formed hex key of arbitrary digits, an odd-length key and an empty key are all
        // refused.
        Assert.False(KeyFits("3F2A-91C4-77D0-5E1B-A0C2-D4E6-F809-1B2D-3F4A-5C6E-7E80-92A4"));
        Assert.False(KeyFits("3F2A91C"));
        Assert.False(KeyFits(""));
    }

    [Fact]
    public void UpdateCheck_VersionFileOnThisMachine_TellsNewerFromEqual()
    {
        int port = FreePort();
        // The version file holds the version followed by the download page, and "4,1" with a comma
        // should read as 4.1.
        string url = "http://127.0.0.1:" + port + "/docufreezer-version-info.txt", versionFile = "4,1 http://127.0.0.1/get";
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        listener.Start();
        // Serves the current versionFile to every request, since the closure sees later
        // assignments, until Close makes GetContext throw.
        new Thread(() =>
        {
            while (true)
            {
                HttpListenerContext c;
                try { c = listener.GetContext(); } catch { return; }
                byte[] body = Encoding.UTF8.GetBytes(versionFile);
                c.Response.OutputStream.Write(body, 0, body.Length);
                c.Response.Close();
            }
        }) { IsBackground = true }.Start();
        try
        {
            // 4.1 is newer than the current 4, so the result is true with the version and page and
            // no error.
            Assert.True(InstallationHelper.CheckForNewVersion(url, "DocuFreezer 4.0", 4m, out string version, out string page, out string error));
            Assert.Equal(("4.1", "http://127.0.0.1/get", (string)null), (version, page, error));
            versionFile = "4.0 http://127.0.0.1/get";
            // An equal version gives false and still reports the version read.
            Assert.False(InstallationHelper.CheckForNewVersion(url, null, 4m, out version, out _, out error));
            Assert.Equal(("4.0", (string)null), (version, error));
            versionFile = "no version here";
            // Text that can't be parsed gives null and no error message.
            Assert.Null(InstallationHelper.CheckForNewVersion(url, null, 4m, out _, out _, out error));
            Assert.Null(error);
        }
        finally
        {
            listener.Close();
        }
        // After the listener is closed the request itself fails, so the result is null and an
        // error is set.
        Assert.Null(InstallationHelper.CheckForNewVersion(url, null, 4m, out _, out _, out string failed));
        Assert.NotNull(failed);
    }

    [Fact]
    public void FindReplace_InTheEditorsText()
    {
        // Ignoring case, "language" matches at 13 and 26, because "[Interface]\r\n" and
        // "Language=en\r\n" are 13 characters each.
        var editor = new StringEditor("[Interface]\r\nLanguage=en\r\nlanguage=EN\r\n");
        var search = new EditorSearch { CurrentEditor = editor, TextToFind = "language", ReplacementText = "Lang" };

        Assert.True(search.FindNext(false));
        Assert.Equal((13, 8), editor.Selection);
        Assert.True(search.FindNext(false));
        Assert.Equal((26, 8), editor.Selection);
        Assert.True(search.FindNext(false));                    // wraps to the first
        Assert.Equal((13, 8), editor.Selection);
        Assert.True(search.FindNext(true));                     // Shift+F3: back to the second, wrapping
        Assert.Equal((26, 8), editor.Selection);

        search.Replace();                                       // the selected match, then the next one is selected
        Assert.Equal("[Interface]\r\nLanguage=en\r\nLang=EN\r\n", editor.Text);
        // After the replacement at 26, the search wraps to the match at 13 and selects its 8
        // characters.
        Assert.Equal((13, 8), editor.Selection);
        editor.Selection = (0, 3);
        search.Replace();                                       // a selection that is no match stays
        Assert.StartsWith("[Interface]\r\nLanguage", editor.Text);

        search.CaseSensitive = true;
        search.TextToFind = "en";
        search.ReplacementText = "de";
        // With case sensitivity on, "en" occurs only in "=en", because "EN" differs in case and
        // neither "Language" nor "Interface" contains it.
        Assert.Equal(1, search.ReplaceAll(false));
        Assert.Equal("[Interface]\r\nLanguage=de\r\nLang=EN\r\n", editor.Text);
        search.TextToFind = "Spanish";
        // Text that isn't present gives false.
        Assert.False(search.FindNext(false));
    }
}
