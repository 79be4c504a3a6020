' Stand-in for Microsoft Visio's invisible automation server (ProgId "Visio.InvisibleApp"), with the
' members that 006_CaldaZa's CVisioHelper calls late-bound: EventsEnabled, ScreenUpdating, Settings,
' AlertResponse, Version, Documents.OpenEx, Saved/Close, Pages.Count and ExportAsFixedFormat, and for its
' print path ActivePrinter and Print/PrintOut. Drawing pages and their text come from .vsdx/.odg files
' (one page for other formats).
Imports System.Runtime.InteropServices

Namespace HostPrograms.Visio

    <ProgId("Visio.InvisibleApp")>
    Public Class InvisibleApp
        Public Property EventsEnabled As Integer = -1
        Public Property ScreenUpdating As Integer = -1
        Public Property Visible As Boolean
        Public Property AlertResponse As Integer
        ''' <summary>
        ''' Fixed here; Visio's Version gives the version of the installed program.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Public ReadOnly Property Settings As New Settings()
        Public ReadOnly Property Documents As Documents

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        Public Sub Quit()
            Documents.CloseAll()
        End Sub
    End Class

    Public Class Settings
        Public Property ShowFileOpenWarnings As Boolean = True
        Public Property ShowFileSaveWarnings As Boolean = True
        Public Property ShowChooseDrawingTypePane As Boolean = True
    End Class

    Public Class Documents
        Implements IEnumerable
        Private ReadOnly m_App As InvisibleApp
        Private ReadOnly m_List As New List(Of Document)

        Friend Sub New(ByVal app As InvisibleApp)
            m_App = app
        End Sub

        ''' <summary>Flags (visOpenRO, visOpenHidden, ...) change nothing here.</summary>
        Public Function OpenEx(ByVal FileName As Object, ByVal Flags As Object) As Document
            Dim d As New Document(m_App, HostFile.Open(CStr(FileName), HostFile.E_FAIL))
            m_List.Add(d)
            Return d
        End Function

        Public Function Open(ByVal FileName As Object) As Document
            Return OpenEx(FileName, 0)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Document
            Get
                ' Only a one-based number works here; Visio's Documents.Item also takes a
                ' document's name.
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        Friend Sub CloseAll()
            For Each d In m_List.ToList()
                d.Close()
            Next
        End Sub

        Friend Sub Remove(ByVal d As Document)
            m_List.Remove(d)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_App As InvisibleApp
        Private ReadOnly m_File As HostFile
        Private m_bClosed As Boolean
        Public Property Saved As Boolean = True
        Public ReadOnly Property Pages As Pages

        Friend Sub New(ByVal app As InvisibleApp, ByVal f As HostFile)
            m_App = app
            m_File = f
            Pages = New Pages(f)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_File.Name
            End Get
        End Property

        Private Function File() As HostFile
            If m_bClosed Then Throw New COMException("An exception occurred: the document is closed.", HostFile.E_FAIL)
            Return m_File
        End Function

        Public Sub Close()
            File()
            m_bClosed = True
            m_App.Documents.Remove(Me)
        End Sub

        Private Function Numbers(ByVal PrintRange As Object, ByVal FromPage As Object, ByVal ToPage As Object, ByVal nPages As Integer) As List(Of Integer)
            Dim all = Enumerable.Range(1, nPages).ToList()
            Select Case CInt(If(PrintRange, 0))
                Case 1 : Return HostFile.Range(all, CInt(If(FromPage, 1)), CInt(If(ToPage, nPages)))
                ' visPrintCurrentPage always gives page 1 here, where Visio uses the active page.
                Case 2 : Return New List(Of Integer) From {1}
            End Select
            Return all
        End Function

        ''' <summary>FixedFormat 1 PDF, 2 XPS; PrintRange 0 visPrintAll, 1 visPrintFromTo, 2 visPrintCurrentPage.</summary>
        Public Sub ExportAsFixedFormat(ByVal FixedFormat As Object, ByVal OutputFileName As Object, ByVal Intent As Object, ByVal PrintRange As Object,
                                       Optional ByVal FromPage As Object = Nothing, Optional ByVal ToPage As Object = Nothing, Optional ByVal ColorAsBlack As Object = Nothing,
                                       Optional ByVal IncludeBackground As Object = Nothing, Optional ByVal IncludeDocumentProperties As Object = Nothing,
                                       Optional ByVal IncludeStructureTags As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing,
                                       Optional ByVal FixedFormatExtClass As Object = Nothing)
            Dim f = File()
            Dim pages = f.GetPages()
            HostOutput.Save(f, pages, Numbers(PrintRange, FromPage, ToPage, pages.Count), CStr(OutputFileName), If(CInt(FixedFormat) = 2, "xps", "pdf"),
                            f.PageWidth, f.PageHeight, "Visio")
        End Sub

        Public Sub Print()
            PrintOut(0)
        End Sub

        ''' <summary>Prints to PrinterName, or else to the application's ActivePrinter.</summary>
        Public Sub PrintOut(Optional ByVal PrintRange As Object = Nothing, Optional ByVal FromPage As Object = Nothing, Optional ByVal ToPage As Object = Nothing,
                            Optional ByVal ScaleCurrentViewToPaper As Object = Nothing, Optional ByVal PrinterName As Object = Nothing,
                            Optional ByVal PrintToFile As Object = Nothing, Optional ByVal OutputFilename As Object = Nothing, Optional ByVal Copies As Object = Nothing,
                            Optional ByVal Collate As Object = Nothing, Optional ByVal ColorAsBlack As Object = Nothing)
            Dim f = File()
            Dim pages = f.GetPages()
            HostOutput.PrintPages(HostOutput.Labelled(f.Name, pages, Numbers(PrintRange, FromPage, ToPage, pages.Count)), CStr(If(PrinterName, m_App.ActivePrinter)),
                                  CInt(If(Copies, 1)), If(Collate Is Nothing, True, CBool(Collate)), f.Name)
        End Sub
    End Class

    Public Class Pages
        Implements IEnumerable
        Private ReadOnly m_List As New List(Of Page)

        Friend Sub New(ByVal f As HostFile)
            For i = 1 To f.PageCount()
                m_List.Add(New Page(If(i <= f.PartNames.Count, f.PartNames(i - 1), "Page-" & i), i))
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Page
            Get
                ' A name that matches no page throws InvalidOperationException from First here,
                ' where Visio raises a COM error.
                If TypeOf Index Is String Then Return m_List.First(Function(p) p.Name = CStr(Index))
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.GetEnumerator()
        End Function
    End Class

    Public Class Page
        Public ReadOnly Property Name As String
        Public ReadOnly Property Index As Integer

        Friend Sub New(ByVal sName As String, ByVal nIndex As Integer)
            Name = sName
            Index = nIndex
        End Sub
    End Class

End Namespace
