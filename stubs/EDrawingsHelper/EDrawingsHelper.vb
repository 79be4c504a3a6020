' Stand-in for the engine's eDrawings print helper (eDrawingsX64Helper.exe, named by the loading
' setting CAD.eDrawingsHelperPath) as CEDrawingsHelper starts it: "print <file> <printer> <copies>
' <grayscale 0|1> <range> <log> <orientation -1|1|2> <scale mode 0|1|2>". eDrawings, a CAD viewer,
' is not rebuilt: the drawing is printed as one page naming the file, in grayscale when asked, in
' landscape for orientation 2; the range and the scale mode have no other page to act on. Log lines
' go to <log>. Exit code 0 when printed, 1 otherwise.
Imports System.IO

Module EDrawingsHelper

    Function Main(args As String()) As Integer
        Dim nCopies As Integer = 0
        If args.Length < 8 OrElse args(0) <> "print" OrElse Not Integer.TryParse(args(3), nCopies) Then
            Console.Error.WriteLine("usage: eDrawingsX64Helper print <file> <printer> <copies> <grayscale> <range> <log> <orientation> <scale mode>")
            Return 1
        End If
        Dim sLog As String = args(6)
        Try
            If Not File.Exists(args(1)) Then Throw New FileNotFoundException("No such file", args(1))
            PrintText(Path.GetFileName(args(1)) & vbLf & "Sheet 1 of 1", args(2), nCopies, Path.GetFileName(args(1)), args(4) = "1", args(7) = "2")
            Log(sLog, "eDrawings helper: printed '" & args(1) & "' on '" & args(2) & "', " & nCopies & " copies")
            Return 0
        Catch ex As Exception
            Log(sLog, "eDrawings helper: '" & args(1) & "' not printed: " & ex.Message)
            Return 1
        End Try
    End Function

End Module
