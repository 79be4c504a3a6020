''' <summary>
''' An ordered list of CRange items read from a range string such as "1-3,5,7-last". Items keep
''' the order and repeats of the string. "all" is the range 0..-1 (the whole document), "last" is
''' CRange.nLAST and "lastN" is N pages before it, as CRange.IntersectionWith counts open ends.
''' </summary>
Public Class CRangesCollection

    Private m_Ranges As New List(Of CRange)

    ''' <summary>
    ''' Adds every comma-separated item of sRanges. Empty items and items that are not numbers
    ''' are left out.
    ''' </summary>
    Public Sub Add(ByVal sRanges As String)
        If (String.IsNullOrEmpty(sRanges)) Then Return

        For Each sItem As String In sRanges.Split(","c)
            sItem = sItem.Trim().ToLowerInvariant()
            If (sItem.Length = 0) Then Continue For

            If (sItem = CRange.sALL) Then
                m_Ranges.Add(New CRange(0, CRange.nLAST))
                Continue For
            End If

            Dim nDash As Integer = sItem.IndexOf("-"c)
            Dim nFirst, nLast As Integer
            If (-1 = nDash) Then
                If (Not ParseItemNo(sItem, nFirst)) Then Continue For
                nLast = nFirst
            Else
                ' "-5" starts at 1, and "3-" is open-ended, as "3-last".
                If (0 = nDash) Then
                    nFirst = 1
                ElseIf (Not ParseItemNo(sItem.Substring(0, nDash), nFirst)) Then
                    Continue For
                End If
                If (Not ParseItemNo(sItem.Substring(nDash + 1), nLast)) Then Continue For
            End If
            m_Ranges.Add(New CRange(nFirst, nLast))
        Next
    End Sub

    Private Shared Function ParseItemNo(ByVal s As String, ByRef n As Integer) As Boolean
        s = s.Trim()
        If (s.Length = 0) Then
            n = CRange.nLAST
            Return True
        End If
        If (s.StartsWith(CRange.sLAST)) Then
            Dim nBack As Integer = 0
            Dim sBack As String = s.Substring(CRange.sLAST.Length)
            If (sBack.Length > 0 AndAlso Not Integer.TryParse(sBack, nBack)) Then Return False
            n = CRange.nLAST - Math.Abs(nBack)
            Return True
        End If
        Return Integer.TryParse(s, n) AndAlso n >= 0
    End Function

    Public Function GetItemsQuantity() As Integer
        Return m_Ranges.Count
    End Function

    Public Function GeItem(ByVal nIndex As Integer) As CRange
        Return m_Ranges(nIndex)
    End Function

    Public Function IsItemInCollection(ByVal nItemNum As Integer) As Boolean
        Return m_Ranges.Any(Function(r) r.IsItemInRange(nItemNum))
    End Function

End Class
