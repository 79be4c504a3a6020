Imports System.Runtime.InteropServices

Public Class CCOMHelper

    Public Delegate Function FileProcessingFunc(ByRef myDoc As Object, _
        ByRef dataExchange As ITaskProc.CDataExchange) As Utils.RC

    Public Shared Sub ReleaseCOMServer(ByRef appServer As Object)
        If (IsNothing(appServer)) = False AndAlso
            True = Marshal.IsComObject(appServer) Then

            ' This drops every runtime-callable-wrapper reference at once. The forced collection
            ' then lets any remaining wrappers finalize before returning.
            Marshal.FinalReleaseComObject(appServer)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' The caller's variable is cleared through ByRef, so the released object cannot be
            ' reused by mistake.
            appServer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' This returns True for any non-Nothing object the host handed back (a COM object, or the class CreateObject made for its ProgId).
    ''' </summary>
    Public Shared Function ValidateObject(ByVal x As Object) As Boolean
        If (True = IsNothing(x)) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splits page numbers into runs of consecutive pages, in list order (1,2,3,5 gives 1-3 and 5-5),
    ''' for hosts that print From..To.
    ''' </summary>
    Public Shared Function GetPageRuns(ByVal lstPages As List(Of Integer)) As List(Of CRange)
        Dim runs As New List(Of CRange)
        For Each nPage As Integer In lstPages
            If runs.Any() AndAlso runs.Last().m_nLast + 1 = nPage Then
                runs.Last().m_nLast = nPage
            Else
                runs.Add(New CRange(nPage, nPage))
            End If
        Next
        Return runs
    End Function

End Class
