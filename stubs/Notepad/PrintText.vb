' Shared part of the stand-ins for the programs the engine starts to print (notepad.exe,
' wordpad.exe, WBHelper.exe, DRHelper.exe, the eDrawings helper): no program's own code. It lays
' text out in pages (StandInPages.vb) and prints them through System.Drawing.Printing, which is
' CUPS under Mono, and writes the helpers' log lines.
Imports System.Drawing.Printing
Imports System.IO

Friend Module StandInPrint

    ''' <summary>
    ''' Prints the text (a form feed starts a new page) on the named printer, or the default one when
    ''' the name is empty; returns the number of pages of one copy. An unknown printer throws.
    ''' </summary>
    Public Function PrintText(sText As String, sPrinter As String, nCopies As Integer, sDocName As String,
                              Optional bGrayscale As Boolean = False, Optional bLandscape As Boolean = False) As Integer
        Dim ps As New PrinterSettings With {.Copies = CShort(Math.Max(1, nCopies))}
        If Not String.IsNullOrEmpty(sPrinter) Then ps.PrinterName = sPrinter
        If Not ps.IsValid Then Throw New ArgumentException("Unknown printer: '" & sPrinter & "'")
        Dim pgs As New PageSettings(ps) With {.Color = Not bGrayscale, .Landscape = bLandscape}
        Dim w As Double = pgs.PaperSize.Width * 0.72, h As Double = pgs.PaperSize.Height * 0.72
        If bLandscape Then
            Dim t As Double = w : w = h : h = t
        End If
        Dim blocks As New List(Of StandInBlock)
        For Each sPage As String In If(sText, "").Replace(vbCrLf, vbLf).Split(ChrW(12))
            If blocks.Count > 0 Then blocks.Add(New StandInBlock With {.Kind = "break"})
            blocks.Add(New StandInBlock With {.Text = sPage, .FontSize = 11})
        Next
        Dim pages As List(Of StandInPage) = Flow(blocks, w, h, 54, 54, 54, 54)
        PrintPages(pages, ps, pgs, sDocName, 1, pages.Count)
        Return pages.Count
    End Function

    ''' <summary>Appends a line to the helper's log file; "", "no" and "*" mean no log.</summary>
    Public Sub Log(sLogFile As String, sMsg As String)
        If String.IsNullOrEmpty(sLogFile) OrElse sLogFile = "no" OrElse sLogFile = "*" Then Return
        Try
            File.AppendAllText(sLogFile, "<span>" & System.Net.WebUtility.HtmlEncode(sMsg) & "</span>" & Environment.NewLine)
        Catch
        End Try
    End Sub

End Module
