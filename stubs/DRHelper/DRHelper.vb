' Stand-in for the engine's Autodesk Design Review print helper (DRHelper.exe, named by the
' loading setting CAD.DRHelperPath) as CDesignReviewHelper starts it:
' "print <file> <printer> <copies> <log>". Design Review, a CAD viewer, is not rebuilt: each sheet
' of the DWF or DWFx package (a DWFx fixed page or a DWF .w2d section; one sheet for an older,
' unpacked DWF) is printed as a page naming the file and the sheet, with the text a DWFx sheet
' holds. Log lines go to <log>. Exit code 0 when printed, 1 otherwise.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq

Module DRHelper

    Function Main(args As String()) As Integer
        Dim nCopies As Integer = 0
        If args.Length < 4 OrElse args(0) <> "print" OrElse Not Integer.TryParse(args(3), nCopies) Then
            Console.Error.WriteLine("usage: DRHelper print <file> <printer> <copies> <log>")
            Return 1
        End If
        Dim sLog As String = If(args.Length > 4, args(4), Nothing)
        Try
            Dim sheets As List(Of String) = ReadSheets(args(1))
            Dim sText As String = String.Join(ChrW(12), sheets.Select(Function(s, i) Path.GetFileName(args(1)) & vbLf &
                                                                          "Sheet " & (i + 1) & " of " & sheets.Count & vbLf & s))
            PrintText(sText, args(2), nCopies, Path.GetFileName(args(1)))
            Log(sLog, "DRHelper: printed " & sheets.Count & " sheet(s) of '" & args(1) & "' on '" & args(2) & "', " & nCopies & " copies")
            Return 0
        Catch ex As Exception
            Log(sLog, "DRHelper: '" & args(1) & "' not printed: " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>The text of each sheet: a DWFx fixed page's glyph runs; nothing for a DWF section.</summary>
    Private Function ReadSheets(sFile As String) As List(Of String)
        Dim res As New List(Of String)
        Dim head(1) As Byte
        Using fs As FileStream = File.OpenRead(sFile)
            fs.Read(head, 0, 2)
        End Using
        If head(0) <> AscW("P"c) OrElse head(1) <> AscW("K"c) Then Return New List(Of String) From {""}
        Using z As ZipArchive = ZipFile.OpenRead(sFile)
            For Each e As ZipArchiveEntry In z.Entries.OrderBy(Function(x) x.FullName, StringComparer.Ordinal)
                If e.FullName.EndsWith(".fpage", StringComparison.OrdinalIgnoreCase) Then
                    Using s As Stream = e.Open()
                        res.Add(String.Join(vbLf, XDocument.Load(s).Descendants().Where(Function(x) x.Name.LocalName = "Glyphs").Select(Function(g) CStr(g.Attribute("UnicodeString")))))
                    End Using
                ElseIf e.FullName.EndsWith(".w2d", StringComparison.OrdinalIgnoreCase) Then
                    res.Add("")
                End If
            Next
        End Using
        If res.Count = 0 Then Throw New InvalidDataException("No sheet in '" & sFile & "'")
        Return res
    End Function

End Module
