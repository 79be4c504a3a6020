' Stand-in for Google Chrome (chrome.exe) as the engine's CChromeHelper starts it from the
' registry's App Paths\chrome.exe: "--headless ... --print-to-pdf="<pdf>" "<file URI>"". The page
' is handed on to Debian's chromium, which renders and prints it, with the same switches except
' --silent-launch (with it chromium here starts no page and never ends), with --no-sandbox when run
' as root (chromium refuses to start otherwise) and with the PDF path in this system's slashes.
' Exit code: chromium's, or 1 when no chromium is installed.
Imports System.IO

Module Chrome

    Function Main(args As String()) As Integer
        Dim sExe As String = {"/usr/bin/chromium", "/usr/bin/chromium-browser", "/usr/bin/google-chrome"}.FirstOrDefault(AddressOf File.Exists)
        If sExe Is Nothing Then
            Console.Error.WriteLine("chrome stand-in: no chromium installed")
            Return 1
        End If
        Dim list As New List(Of String)
        If Environment.UserName = "root" Then list.Add("--no-sandbox")
        For Each a As String In args
            If a = "--silent-launch" Then Continue For
            list.Add(If(a.StartsWith("--print-to-pdf=") AndAlso Path.DirectorySeparatorChar = "/"c, a.Replace("\"c, "/"c), a))
        Next
        Dim psi As New ProcessStartInfo(sExe, String.Join(" ", list.Select(Function(a) """" & a.Replace("""", "\""") & """"))) With {
            .UseShellExecute = False, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            ' chromium's diagnostics (no D-Bus and the like) stay out of the engine's output.
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

End Module
