' Stand-in for GhostPCL (gpcl6), the PCL interpreter of Ghostscript's GhostPDL, as the engine's
' CGhostPCLHelper and CGhostHelper start it through the loading setting PCL.GhostPCLPath (and
' TaskLauncher's ConvertToCmyk as the registered Ghostscript), with Ghostscript's switches:
' -dNOPAUSE -dBATCH [-J"@PJL SET FORMLINES=n"] [-J"@PJL Set PAPERWIDTH=w"]
' [-J"@PJL Set PAPERLENGTH=l"] -sDEVICE=pdfwrite|tifflzw -sOutputFile="<out>" "<in>" [-c <PostScript>].
' Debian ships no PCL interpreter and a printer language is not rebuilt: a PCL file's text (escape
' sequences and their binary data dropped, PJL lines read for FORMLINES, PAPERWIDTH and PAPERLENGTH)
' is laid out FORMLINES lines a page (60 unless set), a form feed starting a page, on pages of
' PAPERWIDTH x PAPERLENGTH decipoints (Letter unless set), and written as PDF (PDFsharp) or TIFF;
' PCL fonts, raster graphics and HP-GL/2 are not drawn. PostScript and PDF input is handed on to
' Debian's Ghostscript (gs) with the same switches, as GhostPDL reads those languages too.
' Exit code 0 when the output is written, else 1 (or Ghostscript's).
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Module GhostPCL

    Private m_nFormLines As Integer = 60
    Private m_nPaperWidth As Integer = 6120, m_nPaperLength As Integer = 7920 ' decipoints, Letter

    Function Main(args As String()) As Integer
        Dim sDevice As String = Nothing, sOut As String = Nothing, sIn As String = Nothing
        For Each a As String In args
            If a.StartsWith("-sDEVICE=") Then
                sDevice = a.Substring(9)
            ElseIf a.StartsWith("-sOutputFile=") Then
                sOut = a.Substring(13)
            ElseIf a.StartsWith("-J") Then
                ReadPjl(a.Substring(2))
            ElseIf a = "-c" Then
                Exit For ' PostScript code (ConvertToCmyk's "-c quit") follows, no more file names
            ElseIf Not a.StartsWith("-") Then
                sIn = a
            End If
        Next
        If sDevice Is Nothing OrElse sOut Is Nothing OrElse sIn Is Nothing Then
            Console.Error.WriteLine("usage: gpcl6 -dNOPAUSE -dBATCH [-J<PJL>] -sDEVICE=pdfwrite|tifflzw -sOutputFile=<out> <in>")
            Return 1
        End If
        Try
            Dim data As Byte() = File.ReadAllBytes(sIn)
            Dim sHead As String = Encoding.ASCII.GetString(data, 0, Math.Min(4, data.Length))
            If sHead.StartsWith("%!") OrElse sHead = "%PDF" Then Return RunGhostscript(args)
            Dim pages As List(Of StandInPage) = Layout(PclText(data))
            If sDevice = "pdfwrite" Then
                SavePdf(pages, sOut)
            ElseIf sDevice.StartsWith("tiff") Then
                StandInTiff.Save(pages.Select(AddressOf Render).ToList(), sOut)
            Else
                Throw New ArgumentException("Unknown device '" & sDevice & "'")
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Private Sub ReadPjl(sPjl As String)
        For Each m As Match In Regex.Matches(sPjl, "SET\s+(FORMLINES|PAPERWIDTH|PAPERLENGTH)\s*=\s*(\d+)", RegexOptions.IgnoreCase)
            Dim n As Integer = Integer.Parse(m.Groups(2).Value)
            If n <= 0 Then Continue For
            Select Case m.Groups(1).Value.ToUpperInvariant()
                Case "FORMLINES" : m_nFormLines = n
                Case "PAPERWIDTH" : m_nPaperWidth = n
                Case Else : m_nPaperLength = n
            End Select
        Next
    End Sub

    ''' <summary>The printable text of a PCL stream; a form feed separates pages.</summary>
    Private Function PclText(data As Byte()) As String
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < data.Length
            Dim b As Byte = data(i)
            If b = 27 AndAlso i + 1 < data.Length AndAlso data(i + 1) >= 33 AndAlso data(i + 1) <= 47 Then
                ' Parameterised sequence: ESC, parameter character, optional group character, then
                ' value/parameter pairs up to an upper-case parameter; "W" carries that many data bytes.
                Dim j As Integer = i + 2
                If j < data.Length AndAlso data(j) >= 96 AndAlso data(j) <= 126 Then j += 1
                Do While j < data.Length
                    Dim nStart As Integer = j
                    While j < data.Length AndAlso "0123456789+-.".IndexOf(ChrW(data(j))) >= 0
                        j += 1
                    End While
                    If j >= data.Length Then Exit Do
                    Dim t As Byte = data(j)
                    Dim value As Double = 0
                    Double.TryParse(Encoding.ASCII.GetString(data, nStart, j - nStart), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
                    j += 1
                    If t = AscW("W"c) OrElse t = AscW("w"c) Then j += CInt(Math.Max(0, value))
                    If t >= 64 AndAlso t <= 94 Then Exit Do
                Loop
                i = j
            ElseIf b = 27 Then
                i += 2
            Else
                If b = 10 OrElse b = 12 OrElse b >= 32 Then sb.Append(ChrW(b))
                i += 1
            End If
        End While
        ' PJL lines (after a universal exit) are commands, not text.
        Dim lines As New List(Of String)
        For Each sLine As String In sb.ToString().Split(ChrW(10))
            If sLine.StartsWith("@PJL", StringComparison.OrdinalIgnoreCase) Then ReadPjl(sLine) Else lines.Add(sLine)
        Next
        Return String.Join(vbLf, lines)
    End Function

    ''' <summary>FORMLINES lines a page in a monospaced font, half an inch of margin.</summary>
    Private Function Layout(sText As String) As List(Of StandInPage)
        Dim w As Double = m_nPaperWidth / 10.0, h As Double = m_nPaperLength / 10.0
        Dim lineH As Double = (h - 72) / m_nFormLines
        Dim pages As New List(Of StandInPage)
        For Each sPage As String In sText.TrimEnd(ChrW(10), ChrW(12)).Split(ChrW(12))
            Dim lines As String() = sPage.Split(ChrW(10))
            For k As Integer = 0 To Math.Max(0, lines.Length - 1) Step m_nFormLines
                Dim page As New StandInPage With {.Width = w, .Height = h}
                For n As Integer = k To Math.Min(lines.Length, k + m_nFormLines) - 1
                    If lines(n).Trim().Length = 0 Then Continue For
                    page.Items.Add(New StandInItem With {.Kind = "text", .Text = lines(n), .FontName = "DejaVu Sans Mono",
                                   .FontSize = Math.Min(12, lineH * 0.8), .X = 36, .Y = 36 + (n - k) * lineH, .H = lineH})
                Next
                pages.Add(page)
            Next
        Next
        Return pages
    End Function

    Private Function Render(page As StandInPage) As Bitmap
        Const Dpi As Integer = 150
        Dim bmp As New Bitmap(CInt(page.Width * Dpi / 72), CInt(page.Height * Dpi / 72))
        bmp.SetResolution(Dpi, Dpi)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Paint(page, g)
        End Using
        Return bmp
    End Function

    Private Function RunGhostscript(args As String()) As Integer
        Dim psi As New ProcessStartInfo("gs", String.Join(" ", args.Select(Function(a) """" & a.Replace("""", "\""") & """"))) With {.UseShellExecute = False}
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

End Module
