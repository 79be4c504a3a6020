' Holds the inputs used to generate an output file path: how to treat an existing file, the source
' path, the target extension, the page number and count, the output folder and the worksheet name.
' The constructor normalizes the extension and the folder separators.
Imports System.IO
Imports Utils

Public Class CPathGeneratorInfo
    Public m_nOverwriteExistingFile As ITaskProc.ExistingFileActions = _
        ITaskProc.ExistingFileActions.CreateNewFile
    Public m_sSrcFilePath As String = ""
    Public m_sDstFileExt As String = ""
    Public m_nSrcPageNumber As Integer = 0
    Public m_sOutFolderPath As String = ""
    Public m_nSrcPagesQty As Integer = 0
    Public m_sWorksheetName As String = ""

    Public Sub New(Optional ByVal nOverwriteExistingFile As ITaskProc.ExistingFileActions = _
            ITaskProc.ExistingFileActions.CreateNewFile, _
            Optional ByVal sSrcFilePath As String = "", _
            Optional ByVal sDstFileExt As String = "", _
            Optional ByVal nSrcPageNumber As Integer = 0, _
            Optional ByVal sOutFolderPath As String = "", _
            Optional ByVal nSrcPagesQty As Integer = 0, _
            Optional ByVal sWorksheetName As String = "")

        m_nOverwriteExistingFile = nOverwriteExistingFile
        m_sSrcFilePath = sSrcFilePath
        ' A leading dot is dropped, so ".pdf" and "pdf" give the same stored extension.
        m_sDstFileExt = sDstFileExt.TrimPrefix(".", _
          True, StringComparison.OrdinalIgnoreCase)
        m_nSrcPageNumber = nSrcPageNumber
        ' On Windows each '/' becomes '\'. Passing Nothing explicitly throws here, because Replace
        ' is called on the string.
        m_sOutFolderPath = sOutFolderPath.Replace(Path.AltDirectorySeparatorChar, _
            Path.DirectorySeparatorChar)
        m_nSrcPagesQty = nSrcPagesQty
        m_sWorksheetName = sWorksheetName
    End Sub
End Class
