''' <summary>
''' A folder of a PST/OST file: its display name and the relative path its items are listed and
''' extracted under (see CPSTHelper.GetParentFoldersDict).
''' </summary>
Friend Class CPSTFolderInfo
    Public m_sName As String = Nothing
    Public m_sPath As String = Nothing

    Public Sub New(ByVal sName As String, ByVal sPath As String)
        m_sName = sName
        m_sPath = sPath
    End Sub
End Class
