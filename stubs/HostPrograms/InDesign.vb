' Stand-in for Adobe InDesign's automation server (ProgId "InDesign.Application"), with the members that
' 006_CaldaZa's CInDesignHelper calls late-bound: Version, Open, the document's Id, Export (format code
' or name: PDF, JPG, PNG, RTF, text) and Close, CancelAllTasks and Quit. Documents are not read: one
' page each. The helper's Ping also looks for InDesign's main window, which no process shows under
' Mono, so the helper does not get past starting the server there.
Imports System.Runtime.InteropServices

Namespace HostPrograms.InDesign

    <ProgId("InDesign.Application")>
    Public Class Application
        Private ReadOnly m_Docs As New List(Of Document)
        Private m_nNextId As Integer = 100
        Public ReadOnly Property Version As String = "19.0"

        Public Function Open(ByVal From As Object, Optional ByVal ShowingWindow As Object = Nothing, Optional ByVal OpenOption As Object = Nothing) As Document
            m_nNextId += 1
            Dim d As New Document(Me, HostFile.Open(CStr(From), HostFile.E_FAIL), m_nNextId)
            m_Docs.Add(d)
            Return d
        End Function

        Public Sub CancelAllTasks()
        End Sub

        Public Sub Quit(Optional ByVal SaveOptions As Object = Nothing)
            m_Docs.Clear()
        End Sub

        Friend Sub Remove(ByVal d As Document)
            m_Docs.Remove(d)
        End Sub
    End Class

    Public Class Document
        Private ReadOnly m_App As Application
        Private ReadOnly m_File As HostFile
        Public ReadOnly Property Id As Integer

        Friend Sub New(ByVal app As Application, ByVal f As HostFile, ByVal nId As Integer)
            m_App = app
            m_File = f
            Id = nId
        End Sub

        ''' <summary>idExportFormat codes ('t_PD', 't_iP' PDF, 'JPG ', 'ePNG', 'RTF ', 't_te' text) or format names ("Adobe PDF (Print)", ...).</summary>
        Public Sub Export(ByVal Format As Object, ByVal [To] As Object, Optional ByVal ShowingOptions As Object = Nothing, Optional ByVal [Using] As Object = Nothing,
                          Optional ByVal VersionComments As Object = Nothing, Optional ByVal ForceSave As Object = Nothing)
            Dim sKind As String
            If TypeOf Format Is String Then
                Dim s = CStr(Format).ToUpperInvariant()
                sKind = If(s.Contains("PDF"), "pdf", If(s.Contains("JPEG") OrElse s.Contains("JPG"), "jpg", If(s.Contains("PNG"), "png", If(s.Contains("RTF"), "rtf", "txt"))))
            Else
                Select Case CInt(Format)
                    Case &H745F5044, &H745F6950 : sKind = "pdf"
                    Case &H4A504720 : sKind = "jpg"
                    Case &H65504E47 : sKind = "png"
                    Case &H52544620 : sKind = "rtf"
                    Case &H745F7465, &H54677478 : sKind = "txt"
                    Case Else : sKind = HostOutput.KindOf(CStr([To]))
                End Select
            End If
            HostOutput.Save(m_File, m_File.GetPages(), Nothing, CStr([To]), sKind, 612, 792, "InDesign")
        End Sub

        Public Sub Close(Optional ByVal Saving As Object = Nothing, Optional ByVal SavingIn As Object = Nothing)
            m_App.Remove(Me)
        End Sub
    End Class

End Namespace
