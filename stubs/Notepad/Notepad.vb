' Stand-in for Windows Notepad (notepad.exe) as the engine's CNotepadHelper starts it:
' "notepad.exe /PT <file> <printer>" prints a text file on the named printer, "/P <file>" on the
' default one. Editing is not stood in. Exit code 0 when printed, 1 otherwise.
Imports System.IO

Module Notepad

    Function Main(args As String()) As Integer
        Dim sVerb As String = If(args.Length > 0, args(0).ToUpperInvariant(), "")
        If Not ((sVerb = "/PT" AndAlso args.Length >= 3) OrElse (sVerb = "/P" AndAlso args.Length >= 2)) Then
            Console.Error.WriteLine("usage: notepad /P <file> | /PT <file> <printer>")
            Return 1
        End If
        Try
            PrintText(File.ReadAllText(args(1)), If(sVerb = "/PT", args(2), Nothing), 1, Path.GetFileName(args(1)))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
