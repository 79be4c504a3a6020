/*
 * Tests three helpers that run without WPF: a collection that turns away items its comparer calls
 * equal, a reader that fetches byte ranges from a file, and a web client that downloads text. The
 * web client test runs a local HttpListener on a free loopback port and serves two requests, one
 * good and one 404, then checks a third call after the server is gone. Each test instance gets its
 * own temporary folder, which Dispose deletes.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Utils;
using Xunit;

/// <summary>The helpers of the program's windows whose work needs no WPF.</summary>
public class FCUtilsHelpersTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets a fresh folder with a unique
    /// name.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "FCUtilsHelpersTests-" + Guid.NewGuid().ToString("N"));

    public FCUtilsHelpersTests() { Directory.CreateDirectory(dir); }
    /// <summary>
    /// Errors while deleting are swallowed so that a file still locked cannot fail the test run.
    /// </summary>
    public void Dispose() { try { Directory.Delete(dir, true); } catch { } }

    [Fact]
    public void ObservableUniqueCollection_TakesNoSecondEqualItem_WhileUniqueContent()
    {
        // Equality comes from this comparer, so paths that differ only in case count as the same
        // file.
        var list = new ObservableUniqueCollection<string>(StringComparer.OrdinalIgnoreCase);
        int changes = 0;
        // The counter shows that a refused Add or Insert raises no change event at all.
        list.CollectionChanged += (s, e) => changes++;

        list.Add(@"C:\Docs\a.pdf");
        list.Add(@"c:\docs\A.PDF");
        list.Insert(0, @"C:\DOCS\a.pdf");
        Assert.Equal(new[] { @"C:\Docs\a.pdf" }, list);
        // Only the first Add raised an event, because the later Add and Insert were both refused
        // as duplicates.
        Assert.Equal(1, changes);

        // Once removed (or replaced), the same file may come in again.
        list.Add("b.pdf");
        // Replacing index 1 takes b.pdf out of the list, which is why B.pdf is accepted on the
        // next line.
        list[1] = "c.pdf";
        list.Add("B.pdf");
        list.Remove(@"C:\Docs\a.pdf");
        list.Add(@"C:\Docs\a.pdf");
        Assert.Equal(new[] { "c.pdf", "B.pdf", @"C:\Docs\a.pdf" }, list);

        // Without UniqueContent a second copy goes in; while one copy is left, no third comes in.
        list.UniqueContent = false;
        // With the check off, C.PDF goes in next to c.pdf, so the count is 4: c.pdf, B.pdf, a.pdf
        // and C.PDF.
        list.Add("C.PDF");
        Assert.Equal(4, list.Count);
        list.UniqueContent = true;
        list.RemoveAt(0);
        // RemoveAt(0) removes c.pdf, but C.PDF is still in the list, so c.pdf is refused once the
        // check is back on.
        list.Add("c.pdf");
        Assert.Equal(new[] { "B.pdf", @"C:\Docs\a.pdf", "C.PDF" }, list);
    }

    [Fact]
    public void FileByteProvider_ReadsTheFileByRanges()
    {
        string path = Path.Combine(dir, "data.bin");
        // Each byte holds i × 3, so a range read from the wrong offset would not compare equal.
        var bytes = Enumerable.Range(0, 40).Select(i => (byte)(i * 3)).ToArray();
        File.WriteAllBytes(path, bytes);
        var buffer = new byte[16];
        using (var provider = new FileByteProvider(path))
        {
            Assert.Equal(40, provider.Length);
            // Read takes a file offset, a buffer and a count, and returns how many bytes it
            // filled.
            Assert.Equal(16, provider.Read(16, buffer, 16));
            Assert.Equal(bytes.Skip(16).Take(16), buffer);
            // Only 40 − 32 = 8 bytes are left, so the rest of the buffer keeps its old contents.
            Assert.Equal(8, provider.Read(32, buffer, 16));
            Assert.Equal(bytes.Skip(32), buffer.Take(8));
            Assert.Equal(0, provider.Read(40, buffer, 16));
            // The file stays open to other programs, which may go on writing it.
            using (var writer = new FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                writer.WriteByte(1);
        }
    }

    [Fact]
    public void WebClientEx_GetsTheTextWithTheUserAgent_AndReportsWhyNot()
    {
        // Listening on port 0 makes the system choose a free port; the port is read and the
        // listener stopped so HttpListener can take it.
        var tcp = new TcpListener(IPAddress.Loopback, 0);
        tcp.Start();
        int port = ((IPEndPoint)tcp.LocalEndpoint).Port;
        tcp.Stop();
        string url = "http://127.0.0.1:" + port + "/";
        string agent = null;
        using (var server = new HttpListener())
        {
            server.Prefixes.Add(url);
            server.Start();
            var serving = Task.Run(() =>
            {
                // The server answers exactly two requests; the third GetFile below runs after the
                // listener is disposed.
                for (int i = 0; i < 2; i++)
                {
                    var ctx = server.GetContext();
                    // Only the first request's user agent is kept, which is the one sent with
                    // version.txt.
                    agent = agent ?? ctx.Request.UserAgent;
                    if (ctx.Request.Url.AbsolutePath == "/missing")
                        ctx.Response.StatusCode = 404;
                    else
                    {
                        var body = Encoding.UTF8.GetBytes("4,1\thttp://example.invalid/DocuFreezer-Ä.exe");
                        ctx.Response.OutputStream.Write(body, 0, body.Length);
                    }
                    ctx.Response.Close();
                }
            });

            var client = new WebClientEx();
            Assert.True(client.GetFile(out string text, url + "version.txt", "DocuFreezer/4.0 (f)"));
            Assert.Equal("4,1\thttp://example.invalid/DocuFreezer-Ä.exe", text);
            Assert.Equal("DocuFreezer/4.0 (f)", agent);

            Assert.False(new WebClientEx().GetFile(out _, url + "missing", "DocuFreezer/4.0 (f)"));
            // This waits for the server task to finish both requests, with a ten-second limit.
            Assert.True(serving.Wait(10000));
        }
        var closed = new WebClientEx();
        // With nothing listening, GetFile returns false, leaves the text null and fills errorMsg.
        Assert.False(closed.GetFile(out string none, url, null));
        Assert.Null(none);
        Assert.False(string.IsNullOrEmpty(closed.errorMsg));
    }
}
