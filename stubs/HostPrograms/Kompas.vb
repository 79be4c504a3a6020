' Stand-in for KOMPAS-3D's automation server, API 7 (ProgId "Kompas.Application.7"), with the members
' that 006_CaldaZa's CKompasHelper calls late-bound: Visible, HideMessage, Converter(<Pdf2d.dll path>)
' and the converter's Convert(source, target, command, showDialog). KOMPAS data is not read: a drawing
' is one page naming the source.
Imports System.Runtime.InteropServices

Namespace HostPrograms.Kompas

    <ProgId("Kompas.Application.7")>
    Public Class Application
        Public Property Visible As Boolean = True
        Public Property HideMessage As Integer

        ''' <summary>The converter of a converter library; the library file must exist.</summary>
        Public Function Converter(ByVal LibraryName As String) As Converter
            If Not IO.File.Exists(LibraryName) Then Throw New COMException("The converter library was not found: " & LibraryName, HostFile.E_FAIL)
            Return New Converter()
        End Function

        Public Sub Quit()
        End Sub
    End Class

    Public Class Converter
        ''' <summary>Writes the target by its extension (PDF from Pdf2d.dll); a source it cannot open throws.</summary>
        Public Function Convert(ByVal InputFile As String, ByVal OutputFile As String, ByVal Command As Integer, ByVal ShowParametersDialog As Boolean) As Boolean
            Dim f = HostFile.Open(InputFile, HostFile.E_FAIL)
            HostOutput.Save(f, f.GetPages(), Nothing, OutputFile, HostOutput.KindOf(OutputFile), 1191, 842, "KOMPAS")
            Return True
        End Function
    End Class

End Namespace
