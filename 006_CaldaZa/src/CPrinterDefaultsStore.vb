''' <summary>
''' Groups printer default values: paper size and source, duplex mode, landscape orientation.
''' </summary>
Class CPrinterDefaultsStore
    Public m_PaperSize As System.Drawing.Printing.PaperSize
    Public m_Duplex As System.Drawing.Printing.Duplex
    Public m_PaperSource As System.Drawing.Printing.PaperSource
    Public m_Landscape As Boolean
End Class
