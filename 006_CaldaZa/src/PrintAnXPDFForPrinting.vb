' Declares two delegate types that let callers plug in XPS-file creation and print-ticket
' page-source setup for a print queue.
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports FCUtils

''' <summary>
''' The output path is passed by reference, so the callback can set it.
''' </summary>
Public Delegate Function CreatXPSForPrintingDelegate(ByRef sOutXPSFile As String, ByVal prnTicket As PrintTicket, ByVal prnCap As PrintCapabilities) As Utils.RC
''' <summary>
''' Ticket and capabilities are passed by reference, so the callback can replace either object.
''' </summary>
Public Delegate Sub SetPageSourceDelegate(ByRef prnTicket As PrintTicket, ByRef prnCap As PrintCapabilities, ByVal pq As PrintQueue)
