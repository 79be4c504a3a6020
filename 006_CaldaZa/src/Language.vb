''' <summary>
''' Font choice by the scripts a text is written in (CCommon.GetAdoptedFont): a face that can't
''' show the text's letters is replaced with one that can.
''' </summary>
Public NotInheritable Class Language

    ''' <summary>
    ''' The PDF stock faces hold Latin letters only.
    ''' </summary>
    Private Shared ReadOnly m_LatinOnlyFaces As String() = {"Courier", "Helvetica", "Times", "Times-Roman", "Symbol", "ZapfDingbats"}

    Private Shared ReadOnly m_ThaiFaces As String() = {"Tahoma", "Arial Unicode MS", "Leelawadee", "Leelawadee UI", "Cordia New", "Angsana New"}

    Private Sub New()
    End Sub

    Public Shared Function HasThaiLetters(sText As String) As Boolean
        Return Not IsNothing(sText) AndAlso sText.Any(Function(ch) ch >= ChrW(&HE00) AndAlso ch <= ChrW(&HE7F))
    End Function

    ''' <summary>
    ''' Greek, Cyrillic, Armenian, Hebrew and Arabic letters (U+0370 to U+06FF) and the Arabic
    ''' presentation forms.
    ''' </summary>
    Public Shared Function HasNonLatinLetters(sText As String) As Boolean
        Return Not IsNothing(sText) AndAlso sText.Any(Function(ch) (ch >= ChrW(&H370) AndAlso ch <= ChrW(&H6FF)) OrElse (ch >= ChrW(&HFB50) AndAlso ch <= ChrW(&HFEFF)))
    End Function

    ''' <summary>
    ''' Thai text gets Tahoma unless the face is one that holds Thai letters. Other non-Latin text
    ''' gets Arial when the face is empty or a Latin-only stock face. Any other face is kept.
    ''' </summary>
    Public Shared Sub CheckFontName(ByRef sFaceName As String, sText As String)
        Dim sFace As String = If(sFaceName, "").Trim()
        If HasThaiLetters(sText) Then
            If Not m_ThaiFaces.Any(Function(f) String.Equals(f, sFace, StringComparison.OrdinalIgnoreCase)) Then
                sFaceName = "Tahoma"
            End If
        ElseIf HasNonLatinLetters(sText) Then
            If sFace.Length = 0 OrElse m_LatinOnlyFaces.Any(Function(f) String.Equals(f, sFace, StringComparison.OrdinalIgnoreCase)) Then
                sFaceName = "Arial"
            End If
        End If
    End Sub

End Class
