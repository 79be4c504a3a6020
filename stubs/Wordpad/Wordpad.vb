' Stand-in for Windows WordPad (wordpad.exe) as the engine's CWordpadHelper starts it:
' "wordpad.exe /pt <file> <printer>" prints a text file or the paragraphs of a Word (.docx) file
' on the named printer, "/p <file>" on the default one. Fonts, tables and pictures of a Word file
' are not reproduced; editing is not stood in. Exit code 0 when printed, 1 otherwise.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq

Module Wordpad

    Function Main(args As String()) As Integer
        Dim sVerb As String = If(args.Length > 0, args(0).ToLowerInvariant(), "")
        If Not ((sVerb = "/pt" AndAlso args.Length >= 3) OrElse (sVerb = "/p" AndAlso args.Length >= 2)) Then
            Console.Error.WriteLine("usage: wordpad /p <file> | /pt <file> <printer>")
            Return 1
        End If
        Try
            PrintText(ReadText(args(1)), If(sVerb = "/pt", args(2), Nothing), 1, Path.GetFileName(args(1)))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>A Word file's paragraphs, one a line, page breaks as form feeds; else the file's text.</summary>
    Private Function ReadText(sFile As String) As String
        If Not Path.GetExtension(sFile).Equals(".docx", StringComparison.OrdinalIgnoreCase) Then Return File.ReadAllText(sFile)
        Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Using z As ZipArchive = ZipFile.OpenRead(sFile)
            Using s As Stream = z.GetEntry("word/document.xml").Open()
                Return String.Join(vbLf, XDocument.Load(s).Descendants(w + "p").Select(
                    Function(p) String.Concat(p.Descendants().Select(Function(e) If(e.Name = w + "t", e.Value,
                        If(e.Name = w + "br" AndAlso CStr(e.Attribute(w + "type")) = "page", ChrW(12), ""))))))
            End Using
        End Using
    End Function

End Module
