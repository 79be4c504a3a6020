' Stand-in for the engine's Qt HTML-to-PDF converter (html2pdf.exe, which CQTHelper starts from
' CaldaZa.dll's folder): "html2pdf.exe <html> <pdf> <page width> <page height>", sizes in inches
' with a decimal point. A browser engine is not rebuilt: the page's text (scripts and styles
' dropped, block ends kept as line breaks) is laid out on pages of that size and written as PDF
' with PDFsharp, titled with the page's <title>. Exit code 0 when the PDF is written, 1 otherwise.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Module Html2Pdf

    Function Main(args As String()) As Integer
        Dim w, h As Double
        If args.Length < 4 OrElse Not Double.TryParse(args(2), NumberStyles.Float, CultureInfo.InvariantCulture, w) OrElse
           Not Double.TryParse(args(3), NumberStyles.Float, CultureInfo.InvariantCulture, h) OrElse w <= 0 OrElse h <= 0 Then
            Console.Error.WriteLine("usage: html2pdf <html> <pdf> <width in> <height in>")
            Return 1
        End If
        Try
            Dim sHtml As String = File.ReadAllText(args(0))
            Dim sTitle As String = Regex.Match(sHtml, "<title[^>]*>(.*?)</title", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
            SavePdf(Flow(TextBlocks(HtmlToText(sHtml), 11), w * 72, h * 72, 36, 36, 36, 36), args(1),
                    title:=System.Net.WebUtility.HtmlDecode(sTitle).Trim())
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
