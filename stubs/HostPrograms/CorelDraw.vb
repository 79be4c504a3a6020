' Stand-in for CorelDRAW's automation server (ProgIds "CorelDRAW.Application" and
' "CorelDRAWSE.Application"), with the members that 006_CaldaZa's CCorelDrawHelper (Helper.vb) calls
' late-bound: Visible, StartupMode, OpenDocument, Pages.Count, PublishToPDF, Close and Quit. Pages
' come from .svg/.odg files as text (drawings are not rendered); other formats are one page.
Imports System.Runtime.InteropServices

Namespace HostPrograms.CorelDraw

    <ProgId("CorelDRAW.Application")>
    Public Class Application
        Public Property Visible As Boolean = True
        Public Property StartupMode As Integer

        Public Function OpenDocument(ByVal FileName As String, Optional ByVal CodePage As Object = Nothing) As Document
            Return New Document(HostFile.Open(FileName, HostFile.E_FAIL))
        End Function

        Public Sub Quit()
        End Sub
    End Class

    <ProgId("CorelDRAWSE.Application")>
    Public Class ApplicationSE
        Inherits Application
    End Class

    Public Class Document
        Private ReadOnly m_File As HostFile
        Public ReadOnly Property Pages As Pages

        Friend Sub New(ByVal f As HostFile)
            m_File = f
            Pages = New Pages(f.PageCount())
        End Sub

        Public Sub PublishToPDF(ByVal FileName As String)
            HostOutput.Save(m_File, m_File.GetPages(), Nothing, FileName, "pdf", m_File.PageWidth, m_File.PageHeight, "CorelDRAW")
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Pages
        Public ReadOnly Property Count As Integer

        Friend Sub New(ByVal n As Integer)
            Count = n
        End Sub
    End Class

End Namespace
