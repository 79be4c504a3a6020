' Stand-in for SolidWorks' automation server (ProgId "SldWorks.Application"), with the members that
' 006_CaldaZa's CSolidWorksHelper calls late-bound: Visible, OpenDoc6 (Nothing and an error code for a
' file it cannot open, as SolidWorks does), LoadFile2/ActiveDoc, GetTitle, GetSheetNames (drawings
' only), CloseDoc, CloseAllDocuments, ExitApp, GetExportFileData(1).SetSheets, SetUserPreferenceToggle,
' Extension.SaveAs and, for its print path, PrintOut2. CAD data is not read: a drawing has one A3
' landscape sheet "Sheet1", a model one page.
Imports System.Runtime.InteropServices

Namespace HostPrograms.SolidWorks

    <ProgId("SldWorks.Application")>
    Public Class SldWorks
        ''' <summary>swFileNotFoundError; swGenericError is 1.</summary>
        Public Const swFileNotFoundError As Integer = 2
        Public Property Visible As Boolean
        Public Property ActiveDoc As ModelDoc
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Private ReadOnly m_Docs As New List(Of ModelDoc)
        Private ReadOnly m_Toggles As New Dictionary(Of Integer, Boolean)

        ''' <summary>Type 1 part, 2 assembly, 3 drawing; returns Nothing and sets Errors where the file cannot be opened.</summary>
        Public Function OpenDoc6(ByVal FileName As String, ByVal [Type] As Integer, ByVal Options As Integer, ByVal Configuration As String,
                                 ByRef Errors As Integer, ByRef Warnings As Integer) As ModelDoc
            Warnings = 0
            Try
                ActiveDoc = New ModelDoc(Me, HostFile.Open(FileName, HostFile.E_FAIL), [Type] = 3)
            Catch ex As COMException
                Errors = If(IO.File.Exists(FileName), 1, swFileNotFoundError)
                Return Nothing
            End Try
            Errors = 0
            m_Docs.Add(ActiveDoc)
            Return ActiveDoc
        End Function

        ''' <summary>Imports DXF/DWG/IGES/STEP into a new active document; False where the file cannot be read.</summary>
        Public Function LoadFile2(ByVal FileName As String, ByVal ArgString As String) As Boolean
            Dim nErr, nWarn As Integer
            Return OpenDoc6(FileName, If(HostOutput.KindOf(FileName) = "dxf" OrElse HostOutput.KindOf(FileName) = "dwg", 3, 1), 0, "", nErr, nWarn) IsNot Nothing
        End Function

        Public Function CloseDoc(ByVal Name As String) As Boolean
            Dim d = m_Docs.FirstOrDefault(Function(m) m.GetTitle() = Name)
            If d Is Nothing Then Return False
            m_Docs.Remove(d)
            If ActiveDoc Is d Then ActiveDoc = m_Docs.LastOrDefault()
            Return True
        End Function

        Public Function CloseAllDocuments(ByVal IncludeUnsaved As Boolean) As Boolean
            m_Docs.Clear()
            ActiveDoc = Nothing
            Return True
        End Function

        Public Sub ExitApp()
            CloseAllDocuments(True)
        End Sub

        ''' <summary>1 swExportPDFData.</summary>
        Public Function GetExportFileData(ByVal FileType As Integer) As ExportPdfData
            Return If(FileType = 1, New ExportPdfData(), Nothing)
        End Function

        Public Function SetUserPreferenceToggle(ByVal UserPreferenceValue As Integer, ByVal OnFlag As Boolean) As Boolean
            m_Toggles(UserPreferenceValue) = OnFlag
            Return True
        End Function

        Public Function GetUserPreferenceToggle(ByVal UserPreferenceValue As Integer) As Boolean
            Return m_Toggles.ContainsKey(UserPreferenceValue) AndAlso m_Toggles(UserPreferenceValue)
        End Function
    End Class

    Public Class ExportPdfData
        ''' <summary>1 all sheets, 2 the current sheet, 3 the named sheets.</summary>
        Public Property Which As Integer = 1
        Public Property Sheets As Object

        Public Function SetSheets(ByVal Which As Integer, ByVal Sheets As Object) As Boolean
            Me.Which = Which
            Me.Sheets = Sheets
            Return True
        End Function
    End Class

    Public Class ModelDoc
        Private ReadOnly m_App As SldWorks
        Friend ReadOnly File As HostFile
        Private ReadOnly m_bDrawing As Boolean
        Public ReadOnly Property Extension As ModelDocExtension

        Friend Sub New(ByVal app As SldWorks, ByVal f As HostFile, ByVal bDrawing As Boolean)
            m_App = app
            File = f
            m_bDrawing = bDrawing
            Extension = New ModelDocExtension(Me)
        End Sub

        Public Function GetTitle() As String
            Return File.Name
        End Function

        Public Function GetPathName() As String
            Return File.Path
        End Function

        ''' <summary>A drawing's sheet names; a part or assembly has no sheets, and the call fails.</summary>
        Public Function GetSheetNames() As String()
            If Not m_bDrawing Then Throw New MissingMemberException("IModelDoc2", "GetSheetNames")
            Return {"Sheet1"}
        End Function

        Friend Function Pages() As List(Of List(Of String))
            Return New List(Of List(Of String)) From {New List(Of String) From {If(m_bDrawing, "Sheet1", "Model")}}
        End Function

        ''' <summary>Prints PageArray (sheet numbers, all where empty) to PrinterName or the application's printer.</summary>
        Public Sub PrintOut2(ByVal PageArray As Object, ByVal Copies As Integer, ByVal Collate As Boolean, ByVal Printer As String, ByVal PrintFileName As String)
            Dim all = Pages()
            Dim numbers = If(TryCast(PageArray, IEnumerable), New Object() {}).Cast(Of Object)().Select(Function(o) CInt(o)).Where(Function(n) n >= 1 AndAlso n <= all.Count).ToList()
            If numbers.Count = 0 Then numbers = Enumerable.Range(1, all.Count).ToList()
            HostOutput.PrintPages(HostOutput.Labelled(File.Name, all, numbers), If(String.IsNullOrEmpty(Printer), m_App.ActivePrinter, Printer), Copies, Collate, File.Name)
        End Sub
    End Class

    Public Class ModelDocExtension
        Private ReadOnly m_Doc As ModelDoc

        Friend Sub New(ByVal d As ModelDoc)
            m_Doc = d
        End Sub

        ''' <summary>Writes the document by the name's extension (PDF, XPS, pictures); False with Errors 1 for anything else.</summary>
        Public Function SaveAs(ByVal Name As String, ByVal Version As Integer, ByVal Options As Integer, ByVal ExportData As Object,
                               ByRef Errors As Integer, ByRef Warnings As Integer) As Boolean
            Warnings = 0
            Try
                HostOutput.Save(m_Doc.File, m_Doc.Pages(), Nothing, Name, HostOutput.KindOf(Name), 1191, 842, "SolidWorks")
            Catch ex As Exception
                Errors = 1
                Return False
            End Try
            Errors = 0
            Return True
        End Function
    End Class

End Namespace
