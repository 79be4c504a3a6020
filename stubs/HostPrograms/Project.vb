' Stand-in for Microsoft Project's automation server (ProgId "MSProject.Application"), for the Project
' helper that 006_CaldaZa's CDIHelper creates (CProjectHelper, which the first commit does not hold):
' Visible, DisplayAlerts, FileOpenEx, ActiveProject, DocumentExport (PDF/XPS), FilePrint,
' FileCloseEx and Quit. A Project XML file's task names are its text; .mpp files are one page.
Imports System.Runtime.InteropServices

Namespace HostPrograms.Project

    <ProgId("MSProject.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        ''' <summary>
        ''' Version is fixed at 16.0 in this stub, while Project reports the version that is
        ''' installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Public Property ActiveProject As Project
        Private ReadOnly m_Projects As New List(Of Project)

        Public ReadOnly Property Projects As List(Of Project)
            Get
                Return m_Projects
            End Get
        End Property

        Public Function FileOpenEx(Optional ByVal Name As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing, Optional ByVal Merge As Object = Nothing,
                                   Optional ByVal TaskInformation As Object = Nothing, Optional ByVal Table As Object = Nothing, Optional ByVal Sheet As Object = Nothing,
                                   Optional ByVal NoAuto As Object = Nothing, Optional ByVal UserID As Object = Nothing, Optional ByVal DatabasePassWord As Object = Nothing,
                                   Optional ByVal FormatID As Object = Nothing, Optional ByVal Map As Object = Nothing, Optional ByVal OpenPool As Object = Nothing,
                                   Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                                   Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal XMLName As Object = Nothing,
                                   Optional ByVal DoNotLoadFromEnterprise As Object = Nothing) As Boolean
            Dim f = HostFile.Open(CStr(Name), &H800A03EC)
            ' This stub reduces a Project XML file to its task names, one per line, and ignores
            ' every argument except Name, while Project loads the whole schedule and honours the
            ' read-only, password and other open options.
            If f.Extension = "xml" Then
                Dim p As XNamespace = "http://schemas.microsoft.com/project"
                f.Text = String.Join(vbLf, XDocument.Load(f.Path).Descendants(p + "Task").Select(Function(t) CStr(t.Element(p + "Name")))) & vbLf
            End If
            ActiveProject = New Project(f)
            m_Projects.Add(ActiveProject)
            Return True
        End Function

        ''' <summary>FileType 0 pjPDF, 1 pjXPS, for the active project.</summary>
        Public Function DocumentExport(Optional ByVal FileName As Object = Nothing, Optional ByVal FileType As Object = Nothing,
                                       Optional ByVal IncludeDocumentProperties As Object = Nothing, Optional ByVal IncludeDocumentMarkup As Object = Nothing,
                                       Optional ByVal ArchiveFormat As Object = Nothing, Optional ByVal FromDate As Object = Nothing, Optional ByVal ToDate As Object = Nothing) As Boolean
            Dim f = Active().File
            ' This stub ignores FromDate, ToDate and the document-property flags and always
            ' exports every page, while Project applies them.
            HostOutput.Save(f, f.GetPages(), Nothing, CStr(FileName), If(CInt(If(FileType, 0)) = 1, "xps", "pdf"), 792, 612, "Project")
            Return True
        End Function

        Public Function FilePrint(Optional ByVal FromPage As Object = Nothing, Optional ByVal ToPage As Object = Nothing, Optional ByVal PageBreaks As Object = Nothing,
                                  Optional ByVal Draft As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal FromDate As Object = Nothing,
                                  Optional ByVal ToDate As Object = Nothing, Optional ByVal OnePageWide As Object = Nothing, Optional ByVal Preview As Object = Nothing,
                                  Optional ByVal Color As Object = Nothing) As Boolean
            Dim f = Active().File
            Dim pages = f.GetPages()
            Dim numbers = HostFile.Range(Enumerable.Range(1, pages.Count).ToList(), CInt(If(FromPage, 1)), CInt(If(ToPage, pages.Count)))
            ' This stub ignores Preview, Draft, Color and the date range and always prints
            ' collated, while Project shows a preview instead of printing when Preview is True.
            HostOutput.PrintPages(HostOutput.Labelled(f.Name, pages, numbers), ActivePrinter, CInt(If(Copies, 1)), True, f.Name)
            Return True
        End Function

        ''' <summary>Closes the active project (Save 0 pjDoNotSave).</summary>
        Public Function FileCloseEx(Optional ByVal Save As Object = Nothing, Optional ByVal NoAuto As Object = Nothing, Optional ByVal CheckIn As Object = Nothing) As Boolean
            ' This stub ignores Save and never saves or prompts, while Project saves or asks when
            ' Save requests it.
            m_Projects.Remove(Active())
            ActiveProject = m_Projects.LastOrDefault()
            Return True
        End Function

        Public Function FileClose(Optional ByVal Save As Object = Nothing, Optional ByVal NoAuto As Object = Nothing) As Boolean
            Return FileCloseEx(Save, NoAuto)
        End Function

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
            m_Projects.Clear()
            ActiveProject = Nothing
        End Sub

        Private Function Active() As Project
            If ActiveProject Is Nothing Then Throw New COMException("No project is open.", &H800A03EC)
            Return ActiveProject
        End Function
    End Class

    Public Class Project
        Friend ReadOnly File As HostFile

        Friend Sub New(ByVal f As HostFile)
            File = f
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return File.Name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return File.Path
            End Get
        End Property

        ''' <summary>The number of pages a print of the project takes here.</summary>
        Public ReadOnly Property PageCount As Integer
            Get
                Return File.PageCount()
            End Get
        End Property
    End Class

End Namespace
