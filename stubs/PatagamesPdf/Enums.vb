' Stand-in for Patagames Pdfium.Net: the enumerations of namespace Patagames.Pdf.Enums that
' 006_CaldaZa uses. Values that PDFium takes as they are (render flags, rotation, save flags, object
' types, fill modes) carry PDFium's numbers from its public headers; annotation flags and
' permissions carry the bit values of the PDF reference; bitmap formats keep the bits per pixel in
' the low byte, which CPDFiumCommon.GetMaxImageHeight reads.

Namespace Patagames.Pdf.Enums

    <Flags>
    Public Enum RenderFlags
        FPDF_ANNOT = &H1
        FPDF_LCD_TEXT = &H2
        FPDF_GRAYSCALE = &H8
        FPDF_RENDER_FORCEHALFTONE = &H400
        FPDF_PRINTING = &H800
        FPDF_RENDER_NO_SMOOTHTEXT = &H1000
        FPDF_RENDER_NO_SMOOTHIMAGE = &H2000
        FPDF_RENDER_NO_SMOOTHPATH = &H4000
    End Enum

    ''' <summary>Quarter turns clockwise.</summary>
    Public Enum PageRotate
        Normal = 0
        Rotate90 = 1
        Rotate180 = 2
        Rotate270 = 3
    End Enum

    Public Enum BitmapFormats
        FXDIB_Invalid = 0
        FXDIB_1bppRgb = &H1
        FXDIB_8bppRgb = &H8
        FXDIB_Rgb = &H18
        FXDIB_Rgb32 = &H20
        FXDIB_Argb = &H220
    End Enum

    ''' <summary>The standard 14 fonts of the PDF reference; the Arial names stand for Helvetica.</summary>
    Public Enum FontStockNames
        Arial
        ArialBold
        ArialBoldItalic
        ArialItalic
        Courier
        CourierBold
        CourierBoldOblique
        CourierOblique
        Helvetica
        HelveticaBold
        HelveticaBoldOblique
        HelveticaOblique
        TimesRoman
        TimesBold
        TimesBoldItalic
        TimesItalic
        Symbol
        ZapfDingbats
    End Enum

    <Flags>
    Public Enum SaveFlags
        NoIncremental = 2
        RemoveSecurity = 4
    End Enum

    ''' <summary>User access permission bits of the PDF reference (table "User access permissions").</summary>
    <Flags>
    Public Enum PdfUserAccessPermission
        PermitPrint = &H4
        PermitModifyDocument = &H8
        PermitExtractContent = &H10
        PermitAnnotations = &H20
        PermitFormsFill = &H100
        PermitAssembleDocument = &H400
        PermitFullQualityPrint = &H800
    End Enum

    Public Enum EncriptionAlgorithm
        RC4
    End Enum

    Public Enum PageObjectTypes
        FPDF_PAGEOBJ_TEXT = 1
    End Enum

    Public Enum FillModes
        Alternate = 1
    End Enum

    <Flags>
    Public Enum PathPointFlags
        CloseFigure = &H1
        LineTo = &H2
        BezierTo = &H4
        MoveTo = &H6
    End Enum

    Public Enum AppearanceStreamModes
        Normal
        Rollover
        Down
    End Enum

    <Flags>
    Public Enum AnnotationFlags
        Print = &H4
    End Enum

End Namespace
