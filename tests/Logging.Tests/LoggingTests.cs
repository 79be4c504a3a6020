/*
 * Unit tests for the Logging library. They cover IniFile typed values, merging, comparing and
 * cloning after a save and load through disk; XmlLogWriter nested entries, partial copies and
 * sub-log inclusion; RangeParser page-range syntax; MoTranslator against a catalog built in
 * memory; FileNameTemplate macro expansion; FileTypeDetector; UnitConverter; Base64Packer;
 * FileHelpers collision modes; and AppCatalog and product-key rejection. xUnit creates a new
 * instance for each test, so each test gets its own temporary directory, made in the constructor
 * and removed in Dispose.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Logging;
using Xunit;

public class LoggingTests : IDisposable
{
    /// <summary>
    /// The GUID in "N" form is 32 hex digits with no dashes, so concurrent runs never share a
    /// folder.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "LoggingTests-" + Guid.NewGuid().ToString("N"));

    public LoggingTests() { Directory.CreateDirectory(dir); }
    /// <summary>
    /// Cleanup errors are swallowed so a file still held open cannot turn a passing test into a
    /// failure.
    /// </summary>
    public void Dispose() { try { Directory.Delete(dir, true); } catch { } }
    string PathOf(string name) => Path.Combine(dir, name);

    [Fact]
    public void IniFile_TypedValuesSectionsMergeCompareClone()
    {
        var ini = new IniFile();
        // The embedded quotes and CRLF check that string escaping survives the save and load round
        // trip asserted after FromFile.
        ini.SetString("Job", "Title", "Say \"hi\"\r\nline 2");
        ini.SetInt("Job", "Copies", -3);
        // This passes a hex format string for the stored text; the read-back assertion requires
        // GetLong to still return 31.
        ini.SetLong("Job", "Flags", 0x1F, 0, "{0:X8}");
        ini.SetDecimal("Job", "Scale", 1.25m);
        ini.SetBool("Job", "Duplex", true);
        // The first item itself contains ", ", so the list encoding must not split on it; the
        // read-back must still yield exactly two items.
        ini.SetStringList("Job", "Files", new List<string> { "a, b.pdf", "c.pdf" });
        // The byte cast wraps after 255, so the 300 bytes cover every byte value once and then 0
        // to 43 again.
        ini.SetBytes("Data", "Blob", Enumerable.Range(0, 300).Select(i => (byte)i).ToArray());
        ini.WriteDictionary("Data", "Trays", new Dictionary<string, int> { { "Upper", 1 }, { "Lower", 2 } });
        Assert.True(ini.SaveToFile(PathOf("job.ini")));

        var back = IniFile.FromFile(PathOf("job.ini"));
        Assert.Equal("Say \"hi\"\r\nline 2", back.GetString("Job", "Title"));
        Assert.Equal(-3, back.GetInt("Job", "Copies", 0));
        Assert.Equal(0x1F, back.GetLong("Job", "Flags", 0));
        Assert.Equal(1.25m, back.GetDecimal("Job", "Scale", 0));
        Assert.True(back.GetBool("Job", "Duplex", false));
        Assert.Equal(new[] { "a, b.pdf", "c.pdf" }, back.GetStringList("Job", "Files"));
        Assert.Equal(ini.GetBytes("Data", "Blob"), back.GetBytes("Data", "Blob"));
        Assert.Equal(2, back.ReadDictionary("Data", "Trays", null)["Lower"]);
        // The assertion does not rely on section order, so the names are sorted before comparing.
        Assert.Equal(new[] { "Data", "Job" }, back.GetSectionNames().OrderBy(s => s));
        // An empty difference set means every key written before saving read back unchanged.
        Assert.True(back.GetDifferences(ini).IsEmpty());

        // "Jo" keeps the Job section and drops Data, as the next assertion checks.
        var clone = back.CloneFiltered("Jo");
        Assert.False(clone.HasSection("Data"));
        // The clone is independent: changing its Copies leaves back at -3.
        clone.SetInt("Job", "Copies", 5);
        clone.SetInt("Extra", "N", 1);
        Assert.Equal(-3, back.GetInt("Job", "Copies", 0));
        // Only the changed key is reported under Job; the new Extra section does not appear among
        // Job's key names.
        Assert.Equal(new[] { "Copies" }, clone.GetDifferences(back).GetKeyNames("Job"));

        // With false, existing keys are kept (Copies stays -3) while keys missing from back, such
        // as Extra/N, are added.
        back.MergeFrom(clone, false);
        Assert.Equal(-3, back.GetInt("Job", "Copies", 0));
        Assert.Equal(1, back.GetInt("Extra", "N", 0));
        // The default overload overwrites existing keys, so Copies becomes 5.
        back.MergeFrom(clone.CloneFiltered());
        Assert.Equal(5, back.GetInt("Job", "Copies", 0));

        var copy = new IniFile();
        Assert.True(copy.CopyKey(ini, "Job", "Title"));
        Assert.Equal("Say \"hi\"\r\nline 2", copy.GetString("Job", "Title"));
        // Writing a one-item list over the two-item list leaves no stale second item.
        ini.SetStringList("Job", "Files", new List<string> { "x.pdf" });
        Assert.Equal(new[] { "x.pdf" }, ini.GetStringList("Job", "Files"));
    }

    [Fact]
    public void XmlLog_WritesEntriesAndParts_AndReadsThemBack()
    {
        // This writes to an explicit file with no backup copies kept.
        var log = new XmlLogWriter { LogLocation = FileLogger.LogLocationKind.CustomFile, MaxBackupCount = 0 };
        // Open reports failure through its bool return; the error text becomes the assertion
        // message.
        Assert.True(log.Open(PathOf("run.xml"), out string error, out string _), error);
        log.Info("start <1>");
        long start = 0, end = 0, id = 0;
        // The start position is taken after the first Info entry, so the part copied later
        // excludes "start".
        log.GetPos(ref start, ref id);
        // The Warning written next lands inside this pushed entry until PopEntry closes it.
        var job = log.PushEntry(log.CreateInfo("job"));
        log.Warning("inner");
        // The assertion at the end of this test shows this Trace entry is not written.
        log.Trace("hidden at Verbose");
        log.PopEntry(job);
        log.GetPos(ref end, ref id);
        // GetPart copies the log between the two positions into part.xml; the log file's creation
        // time is passed as a Windows file time.
        Assert.Equal(ErrorCode.Ok, log.GetPart(start, end, File.GetCreationTime(log.FilePath).ToFileTime(), PathOf("part.xml")));
        log.Close();

        string part = File.ReadAllText(PathOf("part.xml"));
        // A="w" marks the warning entry, and its text follows on a new line.
        Assert.Contains("A=\"w\">\ninner</R>", part);
        Assert.DoesNotContain("start", part);

        // A writer in Memory mode opened with a null path builds the log only in memory.
        var reader = new XmlLogWriter { LogLocation = FileLogger.LogLocationKind.Memory };
        reader.Open(null, out error, out string _);
        // AddSubLogFile brings the entries of run.xml into the "all" entry.
        var all = reader.CreateInfo("all").AddSubLogFile(PathOf("run.xml"));
        reader.PushEntry(all);
        reader.PopEntry(all);
        string text = Encoding.UTF8.GetString(reader.ToBytes());
        // The angle brackets from "start <1>" come back XML-escaped.
        Assert.Contains("start &lt;1&gt;", text);
        // Each entry is an R element whose T attribute holds 16 uppercase hex digits; the warning
        // R nests inside the job R.
        Assert.Matches("A=\"i\">\njob<R T=\"[0-9A-F]{16}\" A=\"w\">\ninner</R>\n</R>", text);
        Assert.DoesNotContain("hidden", text);
    }

    [Fact]
    public void RangeParser_ParsesCountsAndFormats()
    {
        // "last2" is counted back from the total: 10 - 2 = 8, and "last" is 10, so the third range
        // is 8-10; spaces after commas are allowed.
        Assert.True(RangeParser.TryParseRanges("1-3, 5,last2-last", 10, out var ranges));
        Assert.Equal(new[] { Tuple.Create(1, 3), Tuple.Create(5, 5), Tuple.Create(8, 10) }, ranges);
        // 3 pages (1-3) + 1 (5) + 3 (8-10) = 7.
        Assert.Equal(7, RangeParser.CountPages("1-3,5,last2-last", 10));
        // The reversed range 7-5 is normalized to 5-7 and the adjacent 1,2 merges into 1-2, while
        // the order of the input is kept.
        Assert.True(RangeParser.TryFormatRanges("7-5,1,2", 10, out string text));
        Assert.Equal("5-7,1-2", text);
        Assert.True(RangeParser.ContainsPage(ranges, 9));
        // Page 0 is rejected, as are "last11" on 10 pages (10 - 11 < 1) and any range when the
        // total is 0.
        Assert.False(RangeParser.TryParseRanges("0,3", 10, out _));
        Assert.False(RangeParser.TryParseRanges("last11", 10, out _));
        Assert.False(RangeParser.TryParseRanges("1-3", 0, out _));
        // An open-ended range such as "8-" is counted as 0 pages.
        Assert.Equal(0, RangeParser.CountPages("8-", 12));
    }

    [Fact]
    public void RangeParser_ReplacesOnlyTheLastTokenItReads()
    {
        // With 20 pages, last1 is 19 and last10 is 10; the reversed pair becomes 10-19.
        Assert.True(RangeParser.TryParseRanges("last1-last10", 20, out var ranges));
        Assert.Equal(Tuple.Create(10, 19), ranges.Single());
        // A bare "last" is 20 here, so last-last10 gives 10-20.
        Assert.True(RangeParser.TryParseRanges("last-last10", 20, out ranges));
        Assert.Equal(Tuple.Create(10, 20), ranges.Single());
        // "ALL" is accepted in any letter case and counts every page.
        Assert.Equal(12, RangeParser.CountPages("ALL", 12));
        Assert.True(RangeParser.TryFormatRanges("All", 4, out string text));
        Assert.Equal("1-4", text);
    }

    /// <summary>
    /// This builds an MO catalog from alternating original and translation strings.
    /// </summary>
    static byte[] MoFile(params string[] pairs)
    {
        // The header is 7 ints (28 bytes), followed by two tables of count entries of 8 bytes
        // each; with 2 pairs the string data starts at 28 + 32 = 60.
        int count = pairs.Length / 2, data = 28 + count * 16;
        var table = new MemoryStream();
        var strings = new MemoryStream();
        var offsets = new List<int>();
        // The first pass takes originals (even indexes) and the second takes translations (odd),
        // so the two tables come out in that order.
        foreach (int first in new[] { 0, 1 })
            for (int i = first; i < pairs.Length; i += 2)
            {
                byte[] bytes = Encoding.UTF8.GetBytes(pairs[i]);
                // Each table entry is the string's byte length and then its absolute file offset;
                // the NUL terminator written after it is not counted in the length.
                offsets.Add(bytes.Length);
                offsets.Add(data + (int)strings.Length);
                strings.Write(bytes, 0, bytes.Length);
                strings.WriteByte(0);
            }
        var file = new MemoryStream();
        // Header values are the format's magic number, revision 0, string count, the originals
        // table at 28 and the translations table at 28 + count * 8, then a zero hash-table size
        // and offset, all in the machine's byte order.
        foreach (int value in new[] { unchecked((int)0x950412de), 0, count, 28, 28 + count * 8, 0, 0 }.Concat(offsets))
            file.Write(BitConverter.GetBytes(value), 0, 4);
        strings.WriteTo(file);
        return file.ToArray();
    }

    [Fact]
    public void MoTranslator_TranslatesWithAndWithoutContext()
    {
        File.WriteAllBytes(PathOf("de_DE.mo"), MoFile("Open", "Öffnen", "Menu\u0004Open", "Aufmachen"));
        var mo = new MoTranslator();
        Assert.True(mo.LoadMoFile(PathOf("de_DE.mo")));
        Assert.Equal("Öffnen", mo.Translate("Open", ""));
        Assert.Equal("Aufmachen", mo.Translate("Open", "Menu"));
        // A string with no entry is returned unchanged.
        Assert.Equal("Close", mo.Translate("Close", ""));
        File.WriteAllText(PathOf("bad.mo"), "not a catalog");
        Assert.False(mo.LoadMoFile(PathOf("bad.mo")));
        // After the failed load the earlier catalog no longer applies, so "Open" comes back
        // untranslated.
        Assert.Equal("Open", mo.Translate("Open", ""));
    }

    [Fact]
    public void FileNameTemplate_ExpandsMacros()
    {
        var template = new FileNameTemplate
        {
            CurrentFilePath = "/in/123-quick brown fox-report.pdf", PageCount = 12, PageNumber = 3,
            CustomTextValue = "one", CustomTexts = new Dictionary<int, string> { { 2, "two" } },
            CustomMacroResolver = (name, argument) => name == "*Mine" ? argument.ToUpperInvariant() : null,
        };
        // SrcFileName drops the extension, and SrcFileMPageNo renders page 3 of 12 as "-03".
        Assert.Equal("123-quick brown fox-report-03.pdf", template.Expand("{*SrcFileName}{*SrcFileMPageNo}.{*SrcFileExt}"));
        // The macro name is matched in any letter case; with a regex argument the capture groups
        // are joined, so "^(\d+)" gives "123" and the two groups give "123-" + "-report".
        Assert.Equal("123_123--report", template.Expand("{*srcfilename(\"^(\\d+)\")}_{*srcfilename(\"(.*)quick brown fox(.*)\")}"));
        // "_{0:D3}" formats page 3 as "_003", and "D*" gives "03"; CustomText(9) has no entry in
        // the dictionary, so CustomTextValue "one" is used.
        Assert.Equal("_003 03 two one " + DateTime.Now.Year, template.Expand("{*SrcFileMPageNo(_{0:D3})} {*SrcFilePageNo(D*)} {*CustomText(2)} {*CustomText(9)} {*Date(yyyy)}"));
        // The resolver handles *Mine by upper-casing its argument, and macros nobody resolves stay
        // as written.
        Assert.Equal("ABC {Unknown} {*Copies}", template.Expand("{*Mine(abc)} {Unknown} {*Copies}"));
        // The second argument replaces unresolved macros, while an unclosed brace is left
        // literally.
        Assert.Equal("x-x {not closed", template.Expand("{Unknown}-{*Copies} {not closed", "x"));
        template.CurrentFilePath = "C:\\Jobs\\2024\\a.pdf";
        // With the Windows path, level 1 is "Jobs" and level 2 is "2024"; level 9 is past the
        // depth and expands to empty.
        Assert.Equal("Jobs/2024/", template.Expand("{*SrcFileFullpath(1)}/{*SrcFileFullpath(2)}/{*SrcFileFullpath(9)}"));
        var nested = new FileNameTemplate { Template = "{*ContainerName}{*SrcFileName}", CurrentFilePath = "/in" };
        Assert.Equal("a.x", nested.ExpandForFile("/in/a.zip", "x.pdf"));
        // The second call keeps "a." from the first, so container names build up across calls on
        // the same instance.
        Assert.Equal("a.b.y", nested.ExpandForFile("/in/b.zip", "y.pdf"));
    }

    [Fact]
    public void FileTypeDetector_ByExtensionAndContent()
    {
        var detector = new FileTypeDetector();
        // The extension is given without a dot and matched in any letter case.
        Assert.Equal(ErrorCode.Ok, detector.DetectByExtension("DOCX", out CommandId format));
        Assert.Equal(CommandId.Document_Docx, format);
        // With false, the content is not read, so detection succeeds for x.tar even though that
        // file does not exist.
        Assert.Equal(ErrorCode.Ok, detector.DetectPath(PathOf("x.tar"), out format, false));
        Assert.True(FileTypeDetector.IsArchiveFormat(format));
        Assert.Equal(ErrorCode.UnsupportedFileType, detector.DetectByExtension("xyz", out format));

        File.WriteAllText(PathOf("pdf.txt"), "%PDF-1.4 ...");
        // With content checking on, the PDF header outweighs the .txt extension.
        Assert.Equal(ErrorCode.Ok, detector.DetectPath(PathOf("pdf.txt"), out format, true));
        Assert.Equal(CommandId.Document_Pdf, format);
        // The bytes form an ftyp box of size 24 with brand "heic" and compatible brands "mif1" and
        // "heic".
        File.WriteAllBytes(PathOf("photo.bin"), new byte[] { 0, 0, 0, 24 }.Concat(Encoding.ASCII.GetBytes("ftypheic\0\0\0\0mif1heic")).ToArray());
        Assert.Equal(ErrorCode.Ok, detector.DetectPath(PathOf("photo.bin"), out format, true));
        Assert.Equal(CommandId.Picture_Heif, format);
        Assert.True(FileTypeDetector.IsImageFormat(format));
        File.WriteAllText(PathOf("plain.doc"), "plain text");
        // A .doc whose content matches no known signature is reported as unsupported rather than
        // trusted by extension.
        Assert.Equal(ErrorCode.FileFormatNotSupported, detector.DetectPath(PathOf("plain.doc"), out format, true));
        Assert.Equal(ErrorCode.FileNotFound, detector.DetectPath(PathOf("none.pdf"), out format, true));
        Assert.Equal("File not found", ErrorCode.FileNotFound.GetMessage());
        File.WriteAllBytes(PathOf("empty.pdf"), new byte[0]);
        Assert.Equal(ErrorCode.FileHasZeroLength, detector.DetectPath(PathOf("empty.pdf"), out format, true));
        Assert.Equal("pdf", detector.GetExtension(CommandId.Document_Pdf));
    }

    [Fact]
    public void UnitConverter_ConvertsLengths()
    {
        // 25.4 mm is one inch, so at 300 dpi it is 300 pixels and 2.54 cm.
        var length = new UnitConverter { Unit = UnitConverter.LengthUnit.Millimetre, Value = 25.4m, Dpi = 300 };
        Assert.Equal(300m, length.ToPixels());
        Assert.Equal(2.54m, length.ToCentimetres());
        // SwitchUnit returns the value expressed in the new unit: 1 inch.
        Assert.Equal(1m, length.SwitchUnit(UnitConverter.LengthUnit.Inch));
        Assert.Equal(50m, UnitConverter.ConvertValue(96, UnitConverter.LengthUnit.Percent, 50m, UnitConverter.LengthUnit.Pixel));
        // A dpi of 0 makes a pixel-to-inch conversion divide by zero, and the exception is not
        // caught.
        Assert.Throws<DivideByZeroException>(() => UnitConverter.ConvertValue(0, UnitConverter.LengthUnit.Pixel, 1m, UnitConverter.LengthUnit.Inch));
    }

    [Fact]
    public void Base64Packer_PacksAndChecksBytes()
    {
        // This builds 300 bytes of repeated text.
        byte[] data = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("abc", 100)));
        Assert.True(Base64Packer.TryEncode(data, out string packed));
        var output = new MemoryStream();
        Assert.True(Base64Packer.TryDecode(packed, output));
        Assert.Equal(data, output.ToArray());

        byte[] raw = Convert.FromBase64String(packed);
        raw[6] ^= 1; // checksum
        // Flipping one bit of the packed bytes makes TryDecode fail rather than write bad data.
        Assert.False(Base64Packer.TryDecode(Convert.ToBase64String(raw), new MemoryStream()));
        // Empty input is refused rather than encoded.
        Assert.False(Base64Packer.TryEncode(new byte[0], out _));
    }

    [Fact]
    public void FileHelpers_RenameAndCopyFollowTheCollisionMode()
    {
        string source = PathOf("a.txt"), target = PathOf("b.txt");
        File.WriteAllText(source, "new");
        File.WriteAllText(target, "old");
        // Skip mode returns true when the target exists but leaves the source where it was.
        Assert.True(FileHelpers.TryRenameFile(source, target, RenameCollisionMode.Skip));
        Assert.True(File.Exists(source));
        // Rename mode moves the source to the first free name, "b (1).txt".
        Assert.True(FileHelpers.TryRenameFile(source, target, RenameCollisionMode.Rename));
        Assert.Equal("new", File.ReadAllText(PathOf("b (1).txt")));
        // The copy target already exists, so under Rename the copy goes to the next free name, "b
        // (2).txt".
        Assert.True(FileHelpers.TryCopyFile(target, PathOf("b (1).txt"), FileHelpers.ToCollisionMode(RenameCollisionMode.Rename)));
        Assert.Equal("old", File.ReadAllText(PathOf("b (2).txt")));
        // The default mode overwrites the existing target.
        Assert.True(FileHelpers.TryRenameFile(PathOf("b (2).txt"), PathOf("b (1).txt")));
        Assert.Equal("old", File.ReadAllText(PathOf("b (1).txt")));
        // Renaming a file onto itself returns false.
        Assert.False(FileHelpers.TryRenameFile(target, target));
        // The unique name is built as prefix, dash, 16 hex digits and extension; no file is
        // created.
        string unique = FileHelpers.GetUniqueFileName(dir, "tmp", "txt");
        Assert.Matches("tmp-[0-9A-F]{16}\\.txt$", unique);
        Assert.False(File.Exists(unique));
        // "old" is 3 bytes.
        Assert.Equal(3, FileHelpers.GetFileSize(target));
    }

    [Fact]
    public void AppCatalog_KindsAndLicenceCheck()
    {
        Assert.True(AppCatalog.IsOfficeAppKind(OperationKind.Publisher));
        Assert.False(AppCatalog.IsOfficeAppKind(OperationKind.OneNote));
        // Find returns null for a kind it has no entry for.
        Assert.Null(new AppCatalog().Find(OperationKind.QT));
        Assert.Equal(OperationKind.MsProject, new AppCatalog().Find(OperationKind.MsProject).Kind);
        // When no process matches the listed names, no process is terminated and 0 is returned.
        Assert.Equal(0, new UnusedProcessKiller { FileNames = { "no-such-process-8f3a.exe" } }.Terminate());

        // Each call differs from a plausible key in one way (empty, short, version "3", trailing
        // '#', repeated digit), and every one is rejected.
        Assert.False(SystemConfigurator.VerifyProductKey("", "Tool", "3.1"));
        Assert.False(SystemConfigurator.VerifyProductKey("ABCD-EFGH", "Tool", "3.1"));
        Assert.False(SystemConfigurator.VerifyProductKey(new string('7', 24), "Tool", "3"));
        Assert.False(SystemConfigurator.VerifyProductKey(new string('7', 24) + "#", "Tool", "3.1"));
        Assert.False(SystemConfigurator.VerifyProductKey(new string('7', 24), "Tool", "3.1"));
    }
}
