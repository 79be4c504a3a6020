' Stand-in for Solid Edge's automation server (ProgId "SolidEdge.Application"), with the members that
' 006_CaldaZa's CSolidEdgeHelper calls late-bound: Version, Activate, DisplayAlerts,
' Get/SetGlobalParameter, Documents.Open, SaveAs (by the name's extension), Close and Quit. Draft data
' is not read: a drawing has one A3 landscape sheet. Under Mono the helper's Marshal.GetActiveObject
' and Type.GetTypeFromProgID throw NotImplementedException, so it does not reach this class.
Imports System.Runtime.InteropServices

Namespace HostPrograms.SolidEdge

    <ProgId("SolidEdge.Application")>
    Public Class Application
        Public ReadOnly Property Version As String = "224.00.00.000"
        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean
        Public ReadOnly Property Documents As Documents
        Private ReadOnly m_Params As New Dictionary(Of Integer, Object) From {{172, 0}}

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        Public Sub Activate()
        End Sub

        ''' <summary>172 seApplicationGlobalDraftSaveAsPDFSheetOptions (0 active sheet, 1 all sheets).</summary>
        Public Sub GetGlobalParameter(ByVal Parameter As Integer, ByRef Value As Object)
            Value = If(m_Params.ContainsKey(Parameter), m_Params(Parameter), Nothing)
        End Sub

        Public Sub SetGlobalParameter(ByVal Parameter As Integer, ByVal Value As Object)
            m_Params(Parameter) = Value
        End Sub

        Public Sub Quit()
            Documents.Clear()
        End Sub
    End Class

    Public Class Documents
        Inherits List(Of SolidEdgeDocument)
        Private ReadOnly m_App As Application

        Friend Sub New(ByVal app As Application)
            m_App = app
        End Sub

        Public Shadows Function Open(ByVal Filename As String, Optional ByVal DocRelationAutoServer As Object = Nothing, Optional ByVal AltPath As Object = Nothing,
                                     Optional ByVal RecognizeFeaturesIfPartTemplate As Object = Nothing, Optional ByVal RevisionRuleOption As Object = Nothing,
                                     Optional ByVal StopFileOpenIfRevisionRuleNotApplicable As Object = Nothing) As SolidEdgeDocument
            Dim d As New SolidEdgeDocument(Me, HostFile.Open(Filename, HostFile.E_FAIL))
            Add(d)
            Return d
        End Function
    End Class

    Public Class SolidEdgeDocument
        Private ReadOnly m_Docs As Documents
        Private ReadOnly m_File As HostFile

        Friend Sub New(ByVal docs As Documents, ByVal f As HostFile)
            m_Docs = docs
            m_File = f
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_File.Name
            End Get
        End Property

        Public Sub SaveAs(ByVal NewName As String, Optional ByVal ReplaceExistingFile As Object = Nothing)
            HostOutput.Save(m_File, New List(Of List(Of String)) From {New List(Of String) From {"Sheet1"}}, Nothing, NewName, HostOutput.KindOf(NewName), 1191, 842, "Solid Edge")
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_Docs.Remove(Me)
        End Sub
    End Class

End Namespace
