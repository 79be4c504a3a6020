''' <summary>
''' Describes a font for PDF output: face name, optional raw font bytes, TrueType flag, style flags,
''' weight, italic angle, character set and a vertical flag. The enums give the numeric codes those
''' fields take.
''' </summary>
Public Class CLogFont

#Region "Constants"

    ''' <summary>
    ''' The weights step by 100 from 0 to 900. FW_DONTCARE, the default, leaves the weight
    ''' unspecified.
    ''' </summary>
    Public Enum FontWeight
        FW_DONTCARE = 0
        FW_THIN = 100
        FW_EXTRALIGHT = 200
        FW_LIGHT = 300
        FW_NORMAL = 400
        FW_MEDIUM = 500
        FW_SEMIBOLD = 600
        FW_BOLD = 700
        FW_EXTRABOLD = 800
        FW_HEAVY = 900
    End Enum

    ' Font Flags
    Public Enum FontFlags
        ''' <summary>
        ''' Each value is a single bit, so several flags combine with Or into nFlags.
        ''' </summary>
        PDFFONT_FIXEDPITCH = &H1
        PDFFONT_SERIF = &H2
        PDFFONT_SYMBOLIC = &H4
        PDFFONT_SCRIPT = &H8
        PDFFONT_NONSYMBOLIC = &H20
        PDFFONT_ITALIC = &H40
        PDFFONT_ALLCAP = &H10000
        PDFFONT_SMALLCAP = &H20000
        PDFFONT_FORCEBOLD = &H40000
        PDFFONT_USEEXTERNATTR = &H80000
    End Enum

    ' Font Character Sets
    Public Enum FontCharSet As Byte
        ANSI_CHARSET = 0
        DEFAULT_CHARSET = 1
        SYMBOL_CHARSET = 2
        MAC_CHARSET = 77
        SHIFTJIS_CHARSET = 128
        HANGEUL_CHARSET = 129
        HANGUL_CHARSET = 129
        JOHAB_CHARSET = 130
        GB2312_CHARSET = 134
        CHINESEBIG5_CHARSET = 136
        GREEK_CHARSET = 161
        TURKISH_CHARSET = 162
        VIETNAMESE_CHARSET = 163
        HEBREW_CHARSET = 177
        ARABIC_CHARSET = 178
        BALTIC_CHARSET = 186
        RUSSIAN_CHARSET = 204
        THAI_CHARSET = 222
        EASTEUROPE_CHARSET = 238
        UNICODE_CHARSET = 255
    End Enum
#End Region


#Region "Variables"
    Public sFaceName As String = Nothing 'Fontname: Family name and sub-family name 
    Public content As Byte() = Nothing
    Public bTrueType As Boolean = True 'true if truetype font, false if not truetype font
    ''' <summary>
    ''' A new instance starts with only the fixed-pitch bit set.
    ''' </summary>
    Public nFlags As FontFlags = FontFlags.PDFFONT_FIXEDPITCH
    Public nWeight As FontWeight = FontWeight.FW_DONTCARE
    Public nIitalicAngle As Integer = 0
    Public nCharSet As FontCharSet = FontCharSet.DEFAULT_CHARSET
    Public bVertical As Boolean = False  'Vertical font aren't supported
#End Region

End Class
