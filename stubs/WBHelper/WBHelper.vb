' Stand-in for the engine's web-browser print helper (WBHelper.exe, named by the loading setting
' HTML.WBHelperPath) as CWBHelper starts it: "print <file> <printer> <copies> <log>" prints an HTML
' page's text (scripts and styles dropped, block ends kept as line breaks) on the printer; layout,
' pictures and styles are not rendered. Log lines go to <log>. Exit code 0 when printed, 1 otherwise.
Imports System.IO

Module WBHelper

    Function Main(args As String()) As Integer
        Dim nCopies As Integer = 0
        If args.Length < 4 OrElse args(0) <> "print" OrElse Not Integer.TryParse(args(3), nCopies) Then
            Console.Error.WriteLine("usage: WBHelper print <file> <printer> <copies> <log>")
            Return 1
        End If
        Dim sLog As String = If(args.Length > 4, args(4), Nothing)
        Try
            Dim nPages As Integer = PrintText(HtmlToText(File.ReadAllText(args(1))), args(2), nCopies, Path.GetFileName(args(1)))
            Log(sLog, "WBHelper: printed '" & args(1) & "' on '" & args(2) & "': " & nPages & " page(s), " & nCopies & " copies")
            Return 0
        Catch ex As Exception
            Log(sLog, "WBHelper: '" & args(1) & "' not printed: " & ex.Message)
            Return 1
        End Try
    End Function

End Module
