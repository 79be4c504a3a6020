''' <summary>
''' Pairs a bitmap with a file extension string; Dispose releases the bitmap and clears the
''' reference, so calling Dispose again does nothing further.
''' </summary>
Friend Class CBitmapData
    Implements IDisposable

    Public bmpImage As System.Drawing.Bitmap = Nothing
    Public sFileExt As String = Nothing

    Public Sub New(bmp As System.Drawing.Bitmap, ext As String)
        bmpImage = bmp
        sFileExt = ext
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If (Not IsNothing(bmpImage)) Then
            bmpImage.Dispose()
            bmpImage = Nothing
        End If

    End Sub

End Class
