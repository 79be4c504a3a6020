' Stand-in for the engine's tool program FCTools32.exe as CXPSHelper starts it:
' "FCTools32.exe -verb xps2pdf -src <xps> -dst <pdf>" converts the pages of an XPS document into a
' PDF, handing on to the PdfSharp.Xps stand-in (stubs/PdfSharpXps) as the engine's CPdfSharpHelper
' does. The tool's other verbs are not stood in. Exit code 0 when the PDF is written, 1 otherwise.
Imports System.IO
Imports PdfSharp.Xps

Module FCTools32

    Function Main(args As String()) As Integer
        Dim opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To args.Length - 2 Step 2
            opts(args(i)) = args(i + 1)
        Next
        If Not (opts.ContainsKey("-verb") AndAlso opts("-verb") = "xps2pdf" AndAlso opts.ContainsKey("-src") AndAlso opts.ContainsKey("-dst")) Then
            Console.Error.WriteLine("usage: FCTools32 -verb xps2pdf -src <xps> -dst <pdf>")
            Return 1
        End If
        Try
            Using pdf As New PdfSharp.Pdf.PdfDocument(), fs As FileStream = File.OpenRead(opts("-src")),
                  xps As XpsModel.XpsDocument = XpsModel.XpsDocument.Open(fs)
                Dim converter As New XpsConverter(pdf, xps)
                For i As Integer = 0 To xps.Documents(0).PageCount - 1
                    converter.RenderPage(converter.CreatePage(i), i)
                Next
                pdf.Save(opts("-dst"))
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
