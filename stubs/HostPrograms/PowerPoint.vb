' Stand-in for Microsoft PowerPoint's automation server (ProgId "PowerPoint.Application"), with the
' members that 006_CaldaZa's CPowerPointHelper calls late-bound: application settings, Caption,
' WindowState, Presentations.Open, Final, Slides(.Count, .Item(n).SlideNumber), PrintOptions.Ranges.Add,
' SaveAs, ExportAsFixedFormat and, for its print path, PrintOptions and PrintOut. Slides and their text
' come from .pptx/.odp files (one slide for other formats), at the presentation's slide size.
Imports System.Runtime.InteropServices

Namespace HostPrograms.PowerPoint

    <ProgId("PowerPoint.Application")>
    Public Class Application
        Public Property DisplayAlerts As Integer = 2
        Public Property FeatureInstall As Integer
        Public Property AutomationSecurity As Integer = 1
        Public Property DisplayDocumentInformationPanel As Boolean
        Public Property Caption As String = "PowerPoint"
        Public Property Visible As Integer = -1
        ''' <summary>1 ppWindowNormal, 2 ppWindowMinimized, 3 ppWindowMaximized.</summary>
        Public Property WindowState As Integer = 1
        ''' <summary>
        ''' Version is fixed at "16.0" here, whereas PowerPoint reports the installed version.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Public ReadOnly Property Presentations As Presentations

        Public Sub New()
            Presentations = New Presentations(Me)
        End Sub

        Public Sub Quit()
            Presentations.CloseAll()
        End Sub
    End Class

    Public Class Presentations
        Implements IEnumerable
        Private ReadOnly m_App As Application
        Private ReadOnly m_List As New List(Of Presentation)

        Friend Sub New(ByVal app As Application)
            m_App = app
        End Sub

        ''' <summary>
        ''' ReadOnly, Untitled and WithWindow are ignored in this stub, while PowerPoint uses them
        ''' to open read-only, untitled or without a window.
        ''' </summary>
        Public Function Open(ByVal FileName As Object, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Untitled As Object = Nothing,
                             Optional ByVal WithWindow As Object = Nothing) As Presentation
            Dim p As New Presentation(m_App, HostFile.Open(CStr(FileName), HostFile.E_FAIL))
            m_List.Add(p)
            Return p
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        ''' <summary>
        ''' Only a number is accepted here, while PowerPoint's Presentations.Item also takes a
        ''' presentation's name.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Presentation
            Get
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        Friend Sub CloseAll()
            For Each p In m_List.ToList()
                p.Close()
            Next
        End Sub

        Friend Sub Remove(ByVal p As Presentation)
            m_List.Remove(p)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Presentation
        Private ReadOnly m_File As HostFile
        Private m_bClosed As Boolean

        Public ReadOnly Property Application As Application
        Public Property Final As Boolean
        Public Property Saved As Integer = -1
        Public ReadOnly Property Slides As Slides
        Public ReadOnly Property PrintOptions As New PrintOptions()
        Public ReadOnly Property PageSetup As New PageSetup()

        Friend Sub New(ByVal app As Application, ByVal f As HostFile)
            Application = app
            m_File = f
            Slides = New Slides(Me, f.PageCount())
            If f.Parts.Count > 0 Then
                PageSetup.SlideWidth = CSng(f.PageWidth)
                PageSetup.SlideHeight = CSng(f.PageHeight)
            End If
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_File.Name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return m_File.Path
            End Get
        End Property

        Private Function File() As HostFile
            If m_bClosed Then Throw New COMException("Presentation (unknown member) : Object does not exist.", HostFile.E_FAIL)
            Return m_File
        End Function

        Public Sub Close()
            File()
            m_bClosed = True
            Application.Presentations.Remove(Me)
        End Sub

        ''' <summary>Slide numbers (as SlideNumber gives them) of the ranges, as slide indexes.</summary>
        Private Function SlideIndexes(ByVal ranges As PrintRanges) As List(Of Integer)
            Dim res As New List(Of Integer)
            For Each r As PrintRange In ranges
                For n = r.Start To r.End
                    Dim i = n - PageSetup.FirstSlideNumber + 1
                    If i >= 1 AndAlso i <= Slides.Count AndAlso Not res.Contains(i) Then res.Add(i)
                Next
            Next
            Return res
        End Function

        ''' <summary>ppSaveAsPDF 32, XPS 33, OpenXMLPresentation 24, RTF 6, PNG 18, JPG 17; by extension otherwise.</summary>
        Public Sub SaveAs(ByVal FileName As Object, Optional ByVal FileFormat As Object = Nothing, Optional ByVal EmbedTrueTypeFonts As Object = Nothing)
            ' EmbedTrueTypeFonts is ignored here, and any format code other than these six falls
            ' back to the extension, where PowerPoint writes the format the code names.
            Dim f = File()
            Dim sKind = HostOutput.KindOf(CStr(FileName))
            If FileFormat IsNot Nothing Then
                Select Case CInt(FileFormat)
                    Case 32 : sKind = "pdf"
                    Case 33 : sKind = "xps"
                    Case 24 : sKind = "pptx"
                    Case 6 : sKind = "rtf"
                    Case 18 : sKind = "png"
                    Case 17 : sKind = "jpg"
                End Select
            End If
            HostOutput.Save(f, f.GetPages(), Nothing, CStr(FileName), sKind, PageSetup.SlideWidth, PageSetup.SlideHeight, "PowerPoint")
            Saved = -1
        End Sub

        ''' <summary>FixedFormatType 2 PDF, 1 XPS; RangeType 1 all, 4 the slide ranges of PrintRange (a PrintRanges or PrintRange).</summary>
        Public Sub ExportAsFixedFormat(ByVal Path As Object, ByVal FixedFormatType As Object, Optional ByVal Intent As Object = Nothing,
                                       Optional ByVal FrameSlides As Object = Nothing, Optional ByVal HandoutOrder As Object = Nothing, Optional ByVal OutputType As Object = Nothing,
                                       Optional ByVal PrintHiddenSlides As Object = Nothing, Optional ByVal PrintRange As Object = Nothing, Optional ByVal RangeType As Object = Nothing,
                                       Optional ByVal SlideShowName As Object = Nothing, Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal KeepIRMSettings As Object = Nothing,
                                       Optional ByVal DocStructureTags As Object = Nothing, Optional ByVal BitmapMissingFonts As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing,
                                       Optional ByVal ExternalExporter As Object = Nothing)
            Dim f = File()
            Dim numbers As List(Of Integer) = Nothing
            ' Only RangeType 4 narrows the slides here; PowerPoint also honours the current-slide,
            ' selection and named-show range types. PrintRange may also be a PrintRanges in this
            ' stub, where PowerPoint takes a single PrintRange. FrameSlides, HandoutOrder,
            ' OutputType and PrintHiddenSlides are ignored.
            If CInt(If(RangeType, 1)) = 4 AndAlso PrintRange IsNot Nothing Then
                Dim ranges = TryCast(PrintRange, PrintRanges)
                If ranges Is Nothing Then
                    ranges = New PrintRanges()
                    ranges.Add(CType(PrintRange, PrintRange).Start, CType(PrintRange, PrintRange).End)
                End If
                numbers = SlideIndexes(ranges)
            End If
            ' Any FixedFormatType other than 1 gives PDF here, while PowerPoint defines only 1
            ' (XPS) and 2 (PDF).
            HostOutput.Save(f, f.GetPages(), numbers, CStr(Path), If(CInt(FixedFormatType) = 1, "xps", "pdf"), PageSetup.SlideWidth, PageSetup.SlideHeight, "PowerPoint")
        End Sub

        ''' <summary>Prints From..To (slide numbers), or else the PrintOptions ranges when RangeType is 4, to PrintOptions.ActivePrinter.</summary>
        Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing,
                            Optional ByVal Copies As Object = Nothing, Optional ByVal Collate As Object = Nothing)
            ' PrintToFile is ignored in this stub, which always prints, while PowerPoint writes
            ' the output to that file.
            Dim f = File()
            Dim all = f.GetPages()
            Dim numbers = Enumerable.Range(1, all.Count).ToList()
            If From IsNot Nothing OrElse [To] IsNot Nothing Then
                Dim r As New PrintRanges()
                r.Add(CInt(If(From, PageSetup.FirstSlideNumber)), CInt(If([To], PageSetup.FirstSlideNumber + all.Count - 1)))
                numbers = SlideIndexes(r)
            ElseIf PrintOptions.RangeType = 4 Then
                numbers = SlideIndexes(PrintOptions.Ranges)
            End If
            HostOutput.PrintPages(HostOutput.Labelled(f.Name, all, numbers), If(PrintOptions.ActivePrinter, Application.ActivePrinter),
                                  CInt(If(Copies, PrintOptions.NumberOfCopies)), CBool(If(Collate, PrintOptions.Collate)), f.Name)
        End Sub
    End Class

    Public Class PageSetup
        Public Property SlideWidth As Single = 720
        Public Property SlideHeight As Single = 540
        Public Property FirstSlideNumber As Integer = 1
    End Class

    Public Class Slides
        Implements IEnumerable
        Private ReadOnly m_List As New List(Of Slide)

        Friend Sub New(ByVal p As Presentation, ByVal nCount As Integer)
            For i = 1 To nCount
                m_List.Add(New Slide(p, i))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Slide
            Get
                Dim n = CInt(Index)
                ' Only a number is accepted here, while PowerPoint's Slides.Item also takes a
                ' slide's name.
                If n < 1 OrElse n > m_List.Count Then Throw New COMException("Slides.Item : Integer out of range.", HostFile.E_FAIL)
                Return m_List(n - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.GetEnumerator()
        End Function
    End Class

    Public Class Slide
        Private ReadOnly m_Presentation As Presentation
        Public ReadOnly Property SlideIndex As Integer

        Friend Sub New(ByVal p As Presentation, ByVal nIndex As Integer)
            m_Presentation = p
            SlideIndex = nIndex
        End Sub

        ''' <summary>The index shifted by the presentation's first slide number.</summary>
        Public ReadOnly Property SlideNumber As Integer
            Get
                Return SlideIndex + m_Presentation.PageSetup.FirstSlideNumber - 1
            End Get
        End Property
    End Class

    Public Class PrintOptions
        Public Property ActivePrinter As String
        Public Property NumberOfCopies As Integer = 1
        Public Property Collate As Boolean = True
        ''' <summary>1 ppPrintAll, 4 ppPrintSlideRange.</summary>
        Public Property RangeType As Integer = 1
        Public Property OutputType As Integer = 1
        Public Property PrintHiddenSlides As Boolean
        Public Property PrintInBackground As Boolean = True
        Public Property FitToPage As Boolean
        Public Property PrintColorType As Integer = 1
        Public ReadOnly Property Ranges As New PrintRanges()
    End Class

    Public Class PrintRanges
        Implements IEnumerable
        Private ReadOnly m_List As New List(Of PrintRange)

        Public Function Add(ByVal Start As Object, ByVal [End] As Object) As PrintRange
            Dim r As New PrintRange(CInt(Start), CInt([End]))
            m_List.Add(r)
            Return r
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As PrintRange
            Get
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        Public Sub ClearAll()
            m_List.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.GetEnumerator()
        End Function
    End Class

    Public Class PrintRange
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property [End] As Integer

        Friend Sub New(ByVal nStart As Integer, ByVal nEnd As Integer)
            Start = nStart
            [End] = nEnd
        End Sub
    End Class

End Namespace
