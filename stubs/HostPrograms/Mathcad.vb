' Stand-in for Mathcad Prime's automation server (ProgId "MathcadPrime.Application"), with the members
' that 006_CaldaZa's CMCADHelper calls late-bound: GetVersion, Open, the worksheet's SaveAs (XPS, PDF,
' RTF, text by extension) and Close, CloseAll and Quit. Worksheets are not read: one page each.
Imports System.Runtime.InteropServices

Namespace HostPrograms.Mathcad

    <ProgId("MathcadPrime.Application")>
    Public Class Application
        Private ReadOnly m_Sheets As New List(Of Worksheet)

        Public Function GetVersion() As String
            Return "10.0.0.0"
        End Function

        Public Function Open(ByVal FileName As String) As Worksheet
            Dim ws As New Worksheet(Me, HostFile.Open(FileName, HostFile.E_FAIL))
            m_Sheets.Add(ws)
            Return ws
        End Function

        ''' <summary>SaveOption 2 closes without saving.</summary>
        Public Sub CloseAll(ByVal SaveOption As Integer)
            m_Sheets.Clear()
        End Sub

        Public Sub Quit(ByVal SaveOption As Integer)
            CloseAll(SaveOption)
        End Sub

        Friend Sub Remove(ByVal ws As Worksheet)
            m_Sheets.Remove(ws)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly m_App As Application
        Private ReadOnly m_File As HostFile

        Friend Sub New(ByVal app As Application, ByVal f As HostFile)
            m_App = app
            m_File = f
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_File.Name
            End Get
        End Property

        Public Sub SaveAs(ByVal FileName As String)
            HostOutput.Save(m_File, m_File.GetPages(), Nothing, FileName, HostOutput.KindOf(FileName), 612, 792, "Mathcad Prime")
        End Sub

        Public Sub Close(ByVal SaveOption As Integer)
            m_App.Remove(Me)
        End Sub
    End Class

End Namespace
