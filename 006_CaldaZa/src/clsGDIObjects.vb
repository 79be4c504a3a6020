''' <summary>
''' Wraps a GDI+ image that is loaded from a file path or a stream, and keeps it in a shared public
''' field. Each subclass constructor first runs the base constructor and then builds its own
''' Metafile or Bitmap. GetImage returns whatever is held, and Dispose releases it.
''' </summary>
Class CGDIFileObject(Of t)
    Public m_gdiObject As t = Nothing
    Private m_sFile As String
    Public Sub New(ByVal sFile As String)
        m_sFile = sFile
    End Sub
    Function GetImage() As t
        Return m_gdiObject
    End Function
End Class

Class CMetaFileObject
    Inherits CGDIFileObject(Of System.Drawing.Imaging.Metafile)
    Public Sub New(ByVal sFile As String)
        MyBase.New(sFile)
        m_gdiObject = New System.Drawing.Imaging.Metafile(sFile)
    End Sub
    Public Sub New(ByVal strm As System.IO.Stream)
        ' A stream has no file path, so the base receives an empty name.
        MyBase.New("")
        m_gdiObject = New System.Drawing.Imaging.Metafile(strm)
    End Sub
    Public Sub Dispose()
        If Not IsNothing(m_gdiObject) Then
            m_gdiObject.Dispose()
            ' Clearing the field makes a repeated Dispose call do nothing, and GetImage then
            ' returns Nothing.
            m_gdiObject = Nothing
        End If
    End Sub
End Class

Class CBitmapObject
    Inherits CGDIFileObject(Of System.Drawing.Bitmap)
    Public Sub New(ByVal sFile As String)
        MyBase.New(sFile)
        m_gdiObject = New System.Drawing.Bitmap(sFile)
    End Sub
    Public Sub New(ByVal strm As System.IO.Stream)
        MyBase.New("")
        m_gdiObject = New System.Drawing.Bitmap(strm)
    End Sub
    Public Sub Dispose()
        If Not IsNothing(m_gdiObject) Then
            m_gdiObject.Dispose()
            ' As in the metafile class, resetting the field guards against disposing the bitmap
            ' twice.
            m_gdiObject = Nothing
        End If
    End Sub
End Class
