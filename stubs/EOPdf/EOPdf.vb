' Stand-in for EO.Pdf and EO.WebBrowser (namespaces EO.Base, EO.Pdf, EO.WebBrowser, EO.WebBrowser.DOM),
' holding only the members that 006_CaldaZa's CEOPdfHelper calls. There is no browser engine here:
' a page is read as HTML (a local file, a file:// address, an .mht archive's HTML part, or any
' address WebClient can fetch), its text is laid out with PDFsharp into a PDF (ConvertHtml,
' ConvertUrl) or printed through System.Drawing.Printing (WebView.Print). Styles, scripts and
' images of the page are not rendered. The licence calls unlock nothing and need no key.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace EO.Base
    Public NotInheritable Class Runtime
        Public Shared Property EnableEOWP As Boolean
    End Class
End Namespace

Namespace EO.Pdf
    Public NotInheritable Class Runtime
        ''' <summary>Accepts the key and unlocks nothing: the stand-in has no licensing.</summary>
        Public Shared Sub AddLicense(ByVal key As String)
        End Sub
    End Class

    Public Enum HtmlToPdfAutoFitMode
        None = 0
        ShrinkToFit = 1
        ScaleToFit = 2
    End Enum

    ''' <summary>Page size and output area are in inches.</summary>
    Public Class HtmlToPdfOptions
        Public Property PageSize As SizeF = New SizeF(8.27F, 11.69F)
        Public Property OutputArea As RectangleF = New RectangleF(0.5F, 0.5F, 7.27F, 10.69F)
        Public Property MaxLoadWaitTime As Integer
        Public Property BaseUrl As String
        Public Property ZoomLevel As Single
        Public Property AutoFitX As HtmlToPdfAutoFitMode = HtmlToPdfAutoFitMode.ShrinkToFit
        Public Property AutoFitY As HtmlToPdfAutoFitMode = HtmlToPdfAutoFitMode.None
    End Class

    Public NotInheritable Class HtmlToPdf
        Public Shared Sub ConvertUrl(ByVal url As String, ByVal sOutFile As String, ByVal options As HtmlToPdfOptions)
            ConvertHtml(HtmlSource.Load(url), sOutFile, options)
        End Sub

        Public Shared Sub ConvertHtml(ByVal html As String, ByVal sOutFile As String, ByVal options As HtmlToPdfOptions)
            If options Is Nothing Then options = New HtmlToPdfOptions()
            Dim w As Double = options.PageSize.Width * 72.0, h As Double = options.PageSize.Height * 72.0
            Dim area As RectangleF = options.OutputArea
            If area.Width <= 0 OrElse area.Height <= 0 Then area = New RectangleF(0, 0, options.PageSize.Width, options.PageSize.Height)
            Dim zoom As Double = If(options.ZoomLevel > 0, options.ZoomLevel, 1.0)
            Dim pages = StandInLayout.Flow(StandInLayout.TextBlocks(StandInLayout.HtmlToText(html), 10 * zoom), w, h,
                                           area.Left * 72.0, area.Top * 72.0, w - area.Right * 72.0, h - area.Bottom * 72.0)
            StandInLayout.SavePdf(pages, sOutFile, title:=HtmlSource.Title(html))
        End Sub
    End Class

    ''' <summary>Reads the HTML of a page (not part of the vendor's API).</summary>
    Friend Module HtmlSource
        Public Function Load(ByVal url As String) As String
            Dim sPath As String = url
            Dim uri As Uri = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, uri) AndAlso Not uri.IsFile Then
                Using wc As New System.Net.WebClient()
                    Return wc.DownloadString(uri)
                End Using
            End If
            If uri IsNot Nothing AndAlso uri.IsFile Then sPath = uri.LocalPath
            Dim sText As String = File.ReadAllText(sPath)
            Dim ext As String = Path.GetExtension(sPath).ToLowerInvariant()
            Return If(ext = ".mht" OrElse ext = ".mhtml", StandInLayout.MhtToHtml(sText), sText)
        End Function

        Public Function Title(ByVal html As String) As String
            Dim m As Match = Regex.Match(If(html, ""), "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return If(m.Success, System.Net.WebUtility.HtmlDecode(m.Groups(1).Value).Trim(), Nothing)
        End Function

    End Module
End Namespace

Namespace EO.WebBrowser
    Public NotInheritable Class Runtime
        ''' <summary>Accepts the key and unlocks nothing: the stand-in has no licensing.</summary>
        Public Shared Sub AddLicense(ByVal key As String)
        End Sub
    End Class

    Public Enum PrintResult
        OK = 0
        Canceled = 1
        Failed = 2
    End Enum

    Public Class AfterPrintEventArgs
        Inherits EventArgs
        Public Sub New(ByVal result As PrintResult)
            Me.Result = result
        End Sub
        Public ReadOnly Property Result As PrintResult
    End Class

    Public Delegate Sub AfterPrintHandler(ByVal sender As Object, ByVal e As AfterPrintEventArgs)

    Public Class ThreadRunner
        Implements IDisposable
        Public Function CreateWebView() As WebView
            Return New WebView()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Holds one loaded page and prints its text.</summary>
    Public Class WebView
        Implements IDisposable

        Private m_html As String = ""
        Private m_window As DOM.Window = Nothing

        Public Event AfterPrint As AfterPrintHandler

        Public Sub LoadUrlAndWait(ByVal url As String)
            m_html = EO.Pdf.HtmlSource.Load(url)
            m_window = New DOM.Window(New DOM.Document With {.title = EO.Pdf.HtmlSource.Title(m_html)})
        End Sub

        Public Function GetDOMWindow() As DOM.Window
            Return m_window
        End Function

        ''' <summary>Prints the page's text on the paper and margins of pageSettings; AfterPrint tells the result.</summary>
        Public Sub Print(ByVal printerSettings As System.Drawing.Printing.PrinterSettings, ByVal pageSettings As System.Drawing.Printing.PageSettings)
            Dim result As PrintResult = PrintResult.OK
            Try
                Dim paper As System.Drawing.Printing.PaperSize = pageSettings.PaperSize
                Dim w As Double = paper.Width * 0.72, h As Double = paper.Height * 0.72
                If pageSettings.Landscape Then
                    Dim t As Double = w : w = h : h = t
                End If
                Dim m As System.Drawing.Printing.Margins = pageSettings.Margins
                Dim pages = StandInLayout.Flow(StandInLayout.TextBlocks(StandInLayout.HtmlToText(m_html), 10), w, h,
                                               m.Left * 0.72, m.Top * 0.72, m.Right * 0.72, m.Bottom * 0.72)
                StandInLayout.PrintPages(pages, printerSettings, pageSettings, m_window?.document?.title, 1, pages.Count)
            Catch ex As Exception
                result = PrintResult.Failed
            End Try
            RaiseEvent AfterPrint(Me, New AfterPrintEventArgs(result))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_html = ""
        End Sub
    End Class
End Namespace

Namespace EO.WebBrowser.DOM
    Public Class Window
        Public Sub New(ByVal doc As Document)
            document = doc
        End Sub
        Public ReadOnly Property document As Document
    End Class

    Public Class Document
        Public Property title As String
    End Class
End Namespace
