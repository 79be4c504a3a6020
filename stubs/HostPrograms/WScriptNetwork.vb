' Stand-in for Windows Script Host's network object (ProgId "WScript.Network"), with the one member
' that 006_CaldaZa (CIntalledPrinters.SetDefaultPrinter in CInDesignHelper.vb) calls: SetDefaultPrinter.
' It makes the printer the default through CUPS' lpoptions; a printer that is not installed throws.
Imports System.Runtime.InteropServices

Namespace HostPrograms.WScript

    <ProgId("WScript.Network")>
    Public Class Network
        Public Sub SetDefaultPrinter(ByVal Printer As String)
            If Not Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String)().Contains(Printer) Then
                Throw New COMException("The printer name is invalid: " & Printer, &H80070709)
            End If
            Using p = Process.Start(New ProcessStartInfo("lpoptions", "-d """ & Printer & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New COMException("lpoptions could not set the default printer " & Printer, HostFile.E_FAIL)
            End Using
        End Sub
    End Class

End Namespace
