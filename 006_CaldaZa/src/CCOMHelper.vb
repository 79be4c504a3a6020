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
    ''' This returns True only for a non-Nothing COM object.
    ''' </summary>
    Public Shared Function ValidateObject(ByVal x As Object) As Boolean
        If (True = IsNothing(x)) OrElse (False = Marshal.IsComObject(x)) Then
            Return False
        End If
        Return True
    End Function

End Class
