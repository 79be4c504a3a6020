' Stand-in for Independentsoft.Pst (namespace Independentsoft.Pst), holding only the members that
' 006_CaldaZa's CPSTHelper calls. No registry serves a PST reader here, so this one reads no mail:
' PstFile checks that the file is an Outlook data file (the "!BDN" header of a PST or OST) and
' refuses anything else; the store it opens shows its root folder with no subfolders and no items.
' Item.Save writes the item's properties as text.
Imports System.Collections.Generic
Imports System.IO

Namespace Independentsoft.Pst

    Public Class PstFile
        Implements IDisposable

        Private m_stream As FileStream

        Public Sub New(ByVal sFile As String)
            m_stream = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim head(3) As Byte
            If m_stream.Read(head, 0, 4) <> 4 OrElse head(0) <> &H21 OrElse head(1) <> &H42 OrElse head(2) <> &H44 OrElse head(3) <> &H4E Then
                m_stream.Dispose()
                Throw New InvalidDataException("'" & sFile & "' is not an Outlook data file.")
            End If
            Root = New Folder With {.Id = 0, .ParentId = 0, .DisplayName = ""}
        End Sub

        Public ReadOnly Property Root As Folder

        Public Sub Dispose() Implements IDisposable.Dispose
            m_stream?.Dispose()
            m_stream = Nothing
        End Sub
    End Class

    Public Class Folder
        Friend ReadOnly m_folders As New List(Of Folder)
        Friend ReadOnly m_items As New List(Of Item)

        Public Property Id As Long
        Public Property ParentId As Long
        Public Property DisplayName As String

        ''' <summary>Subfolders; with deep = True every folder below, each parent before its children.</summary>
        Public Function GetFolders(ByVal deep As Boolean) As IList(Of Folder)
            Dim res As New List(Of Folder)
            For Each f As Folder In m_folders
                res.Add(f)
                If deep Then res.AddRange(f.GetFolders(True))
            Next
            Return res
        End Function

        Public Function GetItems() As IList(Of Item)
            Return New List(Of Item)(m_items)
        End Function
    End Class

    Public Class Item
        Public Property Subject As String
        Public Property MessageClass As String
        Public Property ParentId As Long
        Public Property Size As Long
        Public Property LastModificationTime As Date
        Public Property MessageDeliveryTime As Date
        Public Property Body As String

        ''' <summary>Writes the item's properties as text.</summary>
        Public Overridable Sub Save(ByVal sFile As String)
            File.WriteAllText(sFile, "Subject: " & Subject & vbCrLf & "Message-Class: " & MessageClass & vbCrLf & vbCrLf & Body)
        End Sub
    End Class

    Public Class Contact
        Inherits Item
        Public Property GivenName As String
        Public Property HomeAddress As String
        Public Property HomeAddressCity As String
        Public Property HomeAddressCountry As String
        Public Property BusinessAddress As String
        Public Property BusinessAddressCity As String
        Public Property BusinessAddressCountry As String
        Public Property Email1Address As String
        Public Property Email2Address As String
        Public Property CompanyName As String
        Public Property DepartmentName As String
        Public Property CellularPhone As String
        Public Property HomeFax As String
        Public Property HomePhone As String
        Public Property BusinessFax As String
        Public Property BusinessPhone As String
        Public Property Title As String
        Public Property PersonalHomePage As String
        Public Property BusinessHomePage As String
        Public Property Birthday As Date
    End Class

    Public Class Appointment
        Inherits Item
        Public Property TimeZone As String
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Location As String
    End Class
End Namespace
