// Stand-in for DocuFreezer's activation server (the setting ActivationUrl): an HttpListener on this
// machine that reads the activation request (RegKey, AuthID, WinVer) and always refuses it with the
// server's error replies: "err3" (input not recognized) when RegKey or AuthID is missing, else "err0"
// (the serial is not valid: this stand-in knows no sold serial). It never answers "OK".
// Run alone: mcs ActivationServer.cs -r:System.Web && mono ActivationServer.exe [port]
using System;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;

public sealed class ActivationServer : IDisposable
{
    private readonly HttpListener listener = new HttpListener();

    /// <summary>The address to put in the ActivationUrl setting.</summary>
    public string Url { get; }

    public ActivationServer(int port)
    {
        Url = "http://127.0.0.1:" + port + "/activation.php";
        listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        listener.Start();
        new Thread(Serve) { IsBackground = true }.Start();
    }

    private void Serve()
    {
        while (listener.IsListening)
        {
            HttpListenerContext context;
            try { context = listener.GetContext(); }
            catch { return; }
            var query = HttpUtility.ParseQueryString(context.Request.Url.Query);
            string reply = string.IsNullOrEmpty(query["RegKey"]) || string.IsNullOrEmpty(query["AuthID"]) ? "err3" : "err0";
            byte[] body = Encoding.UTF8.GetBytes(reply);
            context.Response.ContentType = "text/plain";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }

    public void Dispose()
    {
        listener.Close();
    }

    public static void Main(string[] args)
    {
        using (var server = new ActivationServer(args.Length > 0 ? int.Parse(args[0]) : 8081))
        {
            Console.WriteLine("Activation stand-in (always refuses): " + server.Url + "  (Enter ends it)");
            Console.ReadLine();
        }
    }
}
