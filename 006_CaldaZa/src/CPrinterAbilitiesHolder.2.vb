' Defines the callback signature that writes an XPS file to outFilePath from a print ticket and
' capabilities, returning a result code.
Imports FCUtils

Public Delegate Function CreatXPSForPrintingDelegate(ByRef outFilePath As String, _
                                                     ByVal pt As System.Printing.PrintTicket, _
                                                     ByVal pc As System.Printing.PrintCapabilities) As Utils.RC
