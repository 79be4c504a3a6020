Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Global.Utils

    ''' <summary>
    ''' XML file conversions of the engine (CXMLHelper, CWordHelper): FCUtils' namespace, as the
    ''' callers name it. Each returns False with sError set when the file can't be read or written.
    ''' </summary>
    Public NotInheritable Class XmlHelpers

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes the document again in UTF-16 (with a byte order mark), its declaration saying so,
        ''' whatever encoding the source had.
        ''' </summary>
        Public Shared Function ConvertToUtf16(ByVal sSrcFile As String, ByVal sDstFile As String, ByRef sError As String) As Boolean
            Try
                Dim doc As New XmlDocument() With {.PreserveWhitespace = True}
                doc.Load(sSrcFile)
                ' Saving through a UTF-16 text writer also sets the declaration's encoding.
                Using w As New StreamWriter(sDstFile, False, Encoding.Unicode)
                    doc.Save(w)
                End Using
                sError = Nothing
                Return True
            Catch ex As Exception
                sError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the text the document holds (text and CDATA nodes, trimmed, one a line, in document
        ''' order) in the given encoding; markup, comments and whitespace-only nodes are left out.
        ''' </summary>
        Public Shared Function ConvertToPlainText(ByVal sSrcFile As String, ByVal sDstFile As String, ByRef sError As String, ByVal enc As Encoding) As Boolean
            Try
                Dim doc As New XmlDocument()
                doc.Load(sSrcFile)
                Using w As New StreamWriter(sDstFile, False, enc)
                    WriteText(doc.DocumentElement, w)
                End Using
                sError = Nothing
                Return True
            Catch ex As Exception
                sError = ex.Message
                Return False
            End Try
        End Function

        Private Shared Sub WriteText(ByVal node As XmlNode, ByVal w As TextWriter)
            If IsNothing(node) Then Return
            For Each child As XmlNode In node.ChildNodes
                Select Case child.NodeType
                    Case XmlNodeType.Text, XmlNodeType.CDATA
                        Dim s As String = child.Value.Trim()
                        If s.Length > 0 Then w.WriteLine(s)
                    Case XmlNodeType.Element
                        WriteText(child, w)
                End Select
            Next
        End Sub

    End Class

End Namespace
