' Two plain data holders for page geometry: CPageMetrix stores a rotation angle with document and
' page rectangles, and CPageSettingsStorage stores hard margins, printable area and paper size.
Imports System.Drawing

Public Class CPageMetrix
    Public Sub New(rot As Integer, rcDoc As RectangleF, rcPage As RectangleF)
        m_RotAngle = rot
        ' RectangleF is a structure, so each stored rectangle is an independent copy of its
        ' argument.
        m_docRect = New System.Drawing.RectangleF(rcDoc.X, rcDoc.Y, rcDoc.Width, rcDoc.Height)
        m_pageRect = New System.Drawing.RectangleF(rcPage.X, rcPage.Y, rcPage.Width, rcPage.Height)
    End Sub

    Public m_RotAngle As Integer = 0
    Public m_docRect As RectangleF = New RectangleF()
    Public m_pageRect As RectangleF = New RectangleF()
End Class

Public Class CPageSettingsStorage
    Public Sub New()
    End Sub

    Public HardMarginX As Single
    Public HardMarginY As Single
    Public PrintableArea As RectangleF
    Public PaperSize As System.Drawing.Size
End Class
