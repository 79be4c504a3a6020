' Stand-in for Microsoft Publisher's automation server (ProgId "Publisher.Application"), with the
' members that 006_CaldaZa's CPublisherHelper calls late-bound: ActiveWindow.Visible, Version, Open
' (then ActiveDocument), Close, Pages.Count, ExportAsFixedFormat, SaveAs and, for its print path,
' ActivePrinter and PrintOut. A publication (.pub is not read) is one page.
Imports System.Runtime.InteropServices

Namespace HostPrograms.Publisher

    <ProgId("Publisher.Application")>
    Public Class Application
        Public ReadOnly Property ActiveWindow As New Window()
        ''' <summary>
        ''' Version is fixed at 16.0 in this stub, while Publisher reports the version that is
        ''' installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Public Property ActiveDocument As Document

        ''' <summary>Opens a publication and makes it the active document.</summary>
        Public Function Open(ByVal Filename As Object, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing,
                             Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OpenConflictDocument As Object = Nothing) As Document
            ActiveDocument = New Document(Me, HostFile.Open(CStr(Filename), HostFile.E_FAIL))
            Return ActiveDocument
        End Function

        Public Sub Quit()
            ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Window
        Public Property Visible As Boolean = True
    End Class

    Public Class Document
        Private ReadOnly m_App As Application
        Private ReadOnly m_File As HostFile
        Private m_bClosed As Boolean
        Public ReadOnly Property Pages As Pages

        Friend Sub New(ByVal app As Application, ByVal f As HostFile)
            m_App = app
            m_File = f
            Pages = New Pages(f.PageCount())
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_File.Name
            End Get
        End Property

        Private Function File() As HostFile
            If m_bClosed Then Throw New COMException("The document is closed.", HostFile.E_FAIL)
            Return m_File
        End Function

        Public Sub Close()
            File()
            m_bClosed = True
            If m_App.ActiveDocument Is Me Then m_App.ActiveDocument = Nothing
        End Sub

        ''' <summary>Format 2 pbFixedFormatTypePDF, 1 pbFixedFormatTypeXPS; From/To limit the pages.</summary>
        Public Sub ExportAsFixedFormat(ByVal Format As Object, ByVal Filename As Object, Optional ByVal Intent As Object = Nothing,
                                       Optional ByVal IncludeDocumentProperties As Object = Nothing, Optional ByVal ColorDownsampleTarget As Object = Nothing,
                                       Optional ByVal ColorDownsampleThreshold As Object = Nothing, Optional ByVal OneBitDownsampleTarget As Object = Nothing,
                                       Optional ByVal OneBitDownsampleThreshold As Object = Nothing, Optional ByVal GrayDownsampleTarget As Object = Nothing,
                                       Optional ByVal GrayDownsampleThreshold As Object = Nothing, Optional ByVal FixedFormatExtClassPtr As Object = Nothing,
                                       Optional ByVal PrintStyle As Object = Nothing, Optional ByVal DocStructureTags As Object = Nothing,
                                       Optional ByVal BitmapMissingFonts As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing,
                                       Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing)
            Dim f = File()
            Dim pages = f.GetPages()
            ' This stub ignores Intent, the downsampling settings, PrintStyle and the other export
            ' options, so only Format, Filename and the From/To range change the output, while
            ' Publisher applies them.
            HostOutput.Save(f, pages, HostFile.Range(Enumerable.Range(1, pages.Count).ToList(), CInt(If(From, 1)), CInt(If([To], pages.Count))),
                            CStr(Filename), If(CInt(Format) = 1, "xps", "pdf"), 612, 792, "Publisher")
        End Sub

        ''' <summary>Format 6 is written as RTF and 9 as plain text; other formats by the file's extension.</summary>
        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal Format As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing)
            Dim f = File()
            Dim sFile = If(Filename Is Nothing, f.Path, CStr(Filename))
            Dim sKind = HostOutput.KindOf(sFile)
            Select Case CInt(If(Format, 0))
                Case 6 : sKind = "rtf"
                Case 9 : sKind = "txt"
            End Select
            HostOutput.Save(f, f.GetPages(), Nothing, sFile, sKind, 612, 792, "Publisher")
        End Sub

        Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing,
                            Optional ByVal Copies As Object = Nothing, Optional ByVal Collate As Object = Nothing)
            Dim f = File()
            Dim pages = f.GetPages()
            Dim numbers = HostFile.Range(Enumerable.Range(1, pages.Count).ToList(), CInt(If(From, 1)), CInt(If([To], pages.Count)))
            ' This stub ignores PrintToFile and always sends the pages to the printer, while
            ' Publisher writes them to a file when it is set.
            HostOutput.PrintPages(HostOutput.Labelled(f.Name, pages, numbers), m_App.ActivePrinter, CInt(If(Copies, 1)), If(Collate Is Nothing, True, CBool(Collate)), f.Name)
        End Sub
    End Class

    Public Class Pages
        Public ReadOnly Property Count As Integer

        Friend Sub New(ByVal n As Integer)
            Count = n
        End Sub
    End Class

End Namespace
