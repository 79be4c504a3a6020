' Stand-in for Rebex.Security.Cryptography.Pkcs.SignedData, as CP7MHelper uses it: it reads a .p7m
' file (PKCS#7 / CMS signed data, DER or Base64) with BouncyCastle and gives the signed content. The
' signature is not checked.
Imports System.IO
Imports System.Text
Imports Org.BouncyCastle.Cms

Namespace Rebex.Security.Cryptography.Pkcs

    Public Class ContentInfo

        Private ReadOnly m_content As Byte()

        Friend Sub New(content As Byte())
            m_content = content
        End Sub

        ''' <summary>The content that was signed.</summary>
        Public Function ToArray() As Byte()
            Return CType(m_content.Clone(), Byte())
        End Function

    End Class

    Public Class SignedData

        Public Property ContentInfo As ContentInfo

        Public Sub Load(input As Stream)
            Dim data As Byte()
            Using buffer As New MemoryStream()
                input.CopyTo(buffer)
                data = buffer.ToArray()
            End Using
            Dim cms As CmsSignedData
            Try
                cms = New CmsSignedData(data)
            Catch ex As Exception When IsBase64(data)
                ' Many .p7m files hold the DER in Base64, with or without PEM lines around it.
                Dim text As String = Encoding.ASCII.GetString(data)
                Dim lines As String() = text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                cms = New CmsSignedData(Convert.FromBase64String(String.Concat(lines.Where(Function(l) Not l.StartsWith("-----")))))
            End Try
            If cms.SignedContent Is Nothing Then Throw New CmsException("The signed data holds no content (a detached signature).")
            Using content As New MemoryStream()
                cms.SignedContent.Write(content)
                ContentInfo = New ContentInfo(content.ToArray())
            End Using
        End Sub

        Private Shared Function IsBase64(data As Byte()) As Boolean
            For Each b As Byte In data
                If Not (Char.IsLetterOrDigit(ChrW(b)) OrElse b = AscW("+"c) OrElse b = AscW("/"c) OrElse b = AscW("="c) OrElse
                        b = 13 OrElse b = 10 OrElse b = 32 OrElse b = AscW("-"c)) Then Return False
            Next
            Return data.Length > 0
        End Function

    End Class

End Namespace
