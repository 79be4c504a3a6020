''' <summary>
''' FilesInfo.GetFileType over bytes in memory (CP7MHelper: the content of a signed P7M file):
''' the type whose signature the data starts with, from FilesInfo's own table. Types the table
''' knows only by extension (no signature) can't be told from bytes and don't match.
''' </summary>
Friend Module FilesInfoExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetFileType(fi As Utils.FilesInfo, data As Byte(), ByRef result As Utils.FileType) As Utils.RC
        result = Utils.FileType.Unknown
        If IsNothing(data) OrElse data.Length = 0 Then
            Return Utils.RC.FileHasZeroLength
        End If
        For Each sExt As String In Utils.FilesInfo.EnumAllExtensions()
            Dim ft As Utils.FileType
            If fi.GetFileType(sExt, ft) <> Utils.RC.Ok Then
                Continue For
            End If
            For Each sign As Byte() In fi.GetFileDescrByType(ft).signs
                If sign.Length > 0 AndAlso Utils.Func.ByteArrayCompare(data, 0, sign, 0, sign.Length) Then
                    result = ft
                    Return Utils.RC.Ok
                End If
            Next
        Next
        Return Utils.RC.UnsupportedFileType
    End Function
End Module
