using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

// Runs IVHelper.exe as 006 CInventorViewHelper.PrintFile does: print "<file>" "<printer>" <copies> <0|1> "<range>" "<log>".
public class IVHelperTests : IDisposable
{
    private readonly string m_sDir = Path.Combine(Path.GetTempPath(), "ivh_" + Guid.NewGuid().ToString("N"));
    private string Log => Path.Combine(m_sDir, "iv.log");

    public IVHelperTests()
    {
        Directory.CreateDirectory(m_sDir);
        // Sheet 1 is portrait, the others landscape (width height, cm).
        File.WriteAllText(Path.Combine(m_sDir, "a.idw"), "21 29.7\n42 29.7\n42 29.7\n42 29.7\n");
    }

    public void Dispose() => Directory.Delete(m_sDir, true);

    private int Run(string args, out string[] jobs, bool withoutPath = false)
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IVHelper.exe");
        // On the X display of the test run (.ci/run starts one), as the engine runs it.
        var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + args)
        { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        if (withoutPath) psi.EnvironmentVariables.Remove("PATH");
        using (var p = Process.Start(psi))
        {
            bool exited = p.WaitForExit(60000);
            if (!exited) p.Kill();
            string output = p.StandardOutput.ReadToEnd();
            p.StandardError.ReadToEnd();
            Assert.True(exited);
            jobs = output.Split('\n').Where(l => l.StartsWith("SubmitPrint")).Select(l => l.Trim()).ToArray();
            return p.ExitCode;
        }
    }

    private string ReadLog() => File.Exists(Log) ? File.ReadAllText(Log, Encoding.Unicode) : null;

    [Theory]
    [InlineData("1,3-4")]
    [InlineData("1,,3-4")]
    public void PrintsDrawingOneJobPerSheetRange(string range)
    {
        string idw = Path.Combine(m_sDir, "a.idw");
        Assert.Equal(0, Run($"print \"{idw}\" \"PDF\" 2 1 \"{range}\" \"{Log}\"", out string[] jobs));
        string common = $"SubmitPrint file=\"{idw}\" printer=\"PDF\" copies=2 color=kPrintGrayScalePalette orientation=kPortraitPrintOrient scale=kPrintFullScale sheets=";
        Assert.Equal(new[] { common + "1-1", common + "3-4" }, jobs);
        Assert.Equal("<span>CloseApp(success)</span>", ReadLog().Trim());
    }

    [Theory]
    [InlineData("print", "a.idw", "0", "all", "CloseApp(nCopyesToPrint <= 0)")]
    [InlineData("print", "a.idw", "1", "x,-2", "CloseApp(!PagesRange.bPrintAll && (PagesRange.ranges.Count == 0))")]
    [InlineData("print", "missing.idw", "1", "all", null)]
    [InlineData("show", "a.idw", "1", "all", null)]
    public void FailsWithExitCodeOne(string verb, string file, string copies, string range, string logLine)
    {
        Assert.Equal(1, Run($"{verb} \"{Path.Combine(m_sDir, file)}\" \"PDF\" {copies} 0 \"{range}\" \"{Log}\"", out string[] jobs));
        Assert.Empty(jobs);
        // The log path is taken only once the arguments are read, so earlier failures write no log.
        Assert.Equal(logLine == null ? null : "<span>" + logLine + "</span>", ReadLog()?.Trim());
    }

    [Fact]
    public void FailsWithExitCodeOneWhenTheServerCannotStart()
    {
        // Without PATH the server's install folder can't be added to it, so no server is created.
        Assert.Equal(1, Run($"print \"{Path.Combine(m_sDir, "a.idw")}\" \"PDF\" 1 0 \"all\" \"{Log}\"", out string[] jobs, withoutPath: true));
        Assert.Empty(jobs);
    }
}
