''' <summary>
''' Holds an inclusive item range whose end may be negative, meaning it is open or counts back from
''' the last item, with -1 as the last one. Membership, intersection, length and text form are all
''' computed from the two public fields.
''' </summary>
Public Class CRange

    Public Const MAXVALUE As Integer = Int16.MaxValue
    Public Const nLAST As Integer = -1
    Public Const sLAST As String = "last"
    Public Const sALL As String = "all"

    Public m_nFirst As Integer
    Public m_nLast As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal first As Integer, ByVal last As Integer)

        m_nFirst = first
        m_nLast = last

    End Sub

    Public Sub New(ByVal r As CRange)

        m_nFirst = r.m_nFirst
        m_nLast = r.m_nLast

    End Sub

    Public Function IsItemInRange(ByVal nItemNum As Integer) As Boolean
        ' Any negative end leaves the range open, so every item from m_nFirst on matches.
        If (m_nLast < 0) Then
            Return (nItemNum >= m_nFirst)
        End If

        Return ((nItemNum >= m_nFirst) And (nItemNum <= m_nLast))
    End Function

    Public Function IntersectionWith(ByVal r2 As CRange) As CRange
        Dim r As New CRange
        r.m_nFirst = Math.Max(r2.m_nFirst, m_nFirst)

        Dim nLast2 As Integer = r2.m_nLast
        If (nLast2 < 0) Then
            nLast2 = CRange.MAXVALUE
        End If

        Dim nLast1 As Integer = m_nLast
        If (nLast1 < 0) Then
            ' Counts back from the other range's end. With r2 = 1..10, an end of -1 gives 10 and
            ' -2 gives 9, so 3..-2 intersected with it yields 3..9. An open end on r2 first
            ' becomes 32767.
            nLast1 = nLast2 - (nLAST - nLast1)
        End If
        r.m_nLast = Math.Min(nLast2, nLast1)
        ' Disjoint ranges return Nothing: 5..8 with 10..12 gives a first of 10 after a last of 8.
        If (r.m_nFirst > r.m_nLast) Then
            Return Nothing
        End If

        Return r
    End Function

    Public Function Length() As Integer
        ' Both ends are inclusive, so 3..7 has length 5.
        Return (m_nLast - m_nFirst) + 1
    End Function

    Public Overrides Function ToString() As String
        If (m_nFirst = m_nLast) Then
            Return m_nFirst.ToString()
        End If
        Return m_nFirst.ToString + "-" + m_nLast.ToString
    End Function

End Class
