' Predicts how many pages a file will print by choosing a page-counting route from its file
' extension. Raster and vector image formats are counted inline from the page range, with the
' paper-sheet count then derived from duplex mode and printer abilities. Every other listed format
' is handed to a helper object fetched with GetHelper, and some formats try a second or third
' helper when the first one fails. The resulting RC code is returned, and the helper folder is
' cleared before the method exits.
Option Strict Off
Option Explicit On
Imports System.IO
Imports Independentsoft.Email.Mime.Header
Imports WW.Cad.IO
Imports EO.Pdf.Internal.Html.Css
Imports CaldaZa.Utils
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Xml
Imports CaldaZa.EmailMessaging
Imports System.Drawing.Printing
Imports System.Diagnostics.CodeAnalysis
Imports CaldaZa.Utils.CStructures

Partial Public Class CDIHelper
    Implements IDisposable

    ''' <summary>
    ''' Fills the counts in dataExchange and returns RC.OK on success. Helper branches take the RC
    ''' of whichever helper answered last in their fallback chain. The ByRef parameter lets the
    ''' caller see the counts that were written.
    ''' </summary>
    Private Function ForecastTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As RC
        ' The three counters are reset first, so a caller never reads counts left over from an
        ' earlier call unless a helper writes new ones.
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0
        ' This default is what gets returned for an extension that matches no Case, since no
        ' branch then assigns a result.
        ForecastTotalPagesQuantity = RC.InvalidOperation
        Try
            ' The extension is lowercased before matching, so mixed-case file names reach the same
            ' branch as lowercase ones.
            Select Case CFileTools.GetFileExt(dataExchange.sFile).ToLower
                Case ".emf", ".wmf", ".png", ".bmp", ".jpg", ".jpeg", ".jpe", ".tga", ".pcx", ".psd", ".eps", ".dib", ".jbg", ".jbig", ".svg", ".svgz", ".cal", ".heif", ".heic"
                    ' These formats need no helper. The page total comes straight from the
                    ' requested page range, and paper sheets are then derived from it together
                    ' with the duplex mode and the target printer's abilities.
                    dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(1, dataExchange.sPageRange, 1, False)
                    dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, dataExchange.nDuplexMode, dataExchange.sPrinterName, GetPrintersAbilities())
                    ' Only this branch sets OK directly, because no external counter can fail
                    ' here.
                    ForecastTotalPagesQuantity = RC.OK
                Case ".tif", ".tiff", ".gif", ".dcx", ".snp", ".dcm", ".dic"
                    ' Each helper call uses the null-conditional operator. If GetHelper returns
                    ' Nothing, the call is skipped and If() substitutes InvalidOperation instead
                    ' of throwing.
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.GPHelper)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".swf", ".ps", ".pdb"
                    ' Unlike the other helpers, this one receives the log file path rather than
                    ' the loading settings. The path is Nothing when m_gs is Nothing.
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.ABCImageHelper)?.CalculateTotalPagesQuantity(dataExchange, m_gs?.m_sLogFilePath), RC.InvalidOperation)
                Case ".doc", ".dot", ".docx", ".dotx", ".docm", ".dotm", ".rtf", ".txt", ".wpd", ".mht", ".mhtml", ".xml", ".htm", ".html"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.AsposeWords)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    ' Any non-OK result from the first helper triggers the Word fallback.
                    If RC.OK <> ForecastTotalPagesQuantity Then
                        ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Word)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If Aspose not applicable for specific MS Word file
                        ' The third step runs only when the failure was FailedToLoadProductDll.
                        ' Any other Word error is returned as is, without trying OpenOffice.
                        If RC.FailedToLoadProductDll = ForecastTotalPagesQuantity Then
                            ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If Aspose and MS Word not applicable
                        End If
                    End If
                ' For the OpenDocument text format the order is reversed, so OpenOffice is tried
                ' first and Word second. Word is tried on any non-OK result, and there is no third
                ' step.
                Case ".odt"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    If RC.OK <> ForecastTotalPagesQuantity Then
                        ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Word)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If OpenOffice not applicable
                    End If
                Case ".wps"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Word)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".msg", ".eml", ".emlx", ".ics"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Outlook)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".ppt", ".pptx", ".pptm", ".pot", ".potm", ".potx", ".pps", ".ppsx", ".ppsm"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.PowerPoint)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    ' PowerPoint presentations fall back to OpenOffice only when the product DLL
                    ' failed to load. Any other PowerPoint error is returned unchanged.
                    If RC.FailedToLoadProductDll = ForecastTotalPagesQuantity Then
                        ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If PowerPoint is not installed for example
                    End If
                Case ".odp"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    ' Here any non-OK result from OpenOffice sends the file to PowerPoint.
                    If RC.OK <> ForecastTotalPagesQuantity Then
                        ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.PowerPoint)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    End If
                Case ".xls", ".xlsx", ".xlsm", ".xlt", ".xltm", ".xltx", ".xlsb", ".csv"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.AsposeCells)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    ' Spreadsheets follow the same three-step chain as Word documents. Any failure
                    ' in the first step moves on, but the last step needs FailedToLoadProductDll.
                    If RC.OK <> ForecastTotalPagesQuantity Then
                        ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Excel)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If Aspose not applicable
                        If RC.FailedToLoadProductDll = ForecastTotalPagesQuantity Then
                            ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If Aspose and MS Excel not applicable
                        End If
                    End If
                Case ".ods"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                    ' Any non-OK result from OpenOffice sends the file to Excel.
                    If RC.OK <> ForecastTotalPagesQuantity Then
                        ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Excel)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation) 'If OpenOffice not applicable
                    End If
                Case ".pub"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Publisher)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".vsd", ".vst", ".vtx", ".vss", ".vssx", ".vsdx", ".vstx"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Visio)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".odg", ".odf"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.OpenOffice)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".mpp"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.Project)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".xps"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.XPSHelper)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".dft"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.SolidEdge)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".pdf"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.PatagamesPdfium)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".php", ".vbs", ".vb", ".cmd", ".bat", ".cpp", ".h", ".java", ".oxps"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.ABCPDF)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".zpl"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.ZebraHelper)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".slddrw", ".sldprt", ".sldasm", ".igs"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.SolidWorks)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".cdr", ".cgm"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.CorelDraw)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                Case ".dxf", ".dwg"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.CCadLibHelper)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
                ' EPUB goes only to the AsposeWords helper and has no fallback, unlike the
                ' Word-document branch that uses the same helper.
                Case ".epub"
                    ForecastTotalPagesQuantity = If(GetHelper(ITaskProc.EHelperID.AsposeWords)?.CalculateTotalPagesQuantity(dataExchange, ls), RC.InvalidOperation)
            End Select
        Catch ex As Exception
            ' Any exception raised while dispatching, including one thrown inside a helper, is
            ' logged with its message rather than propagated.
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ForecastTotalPagesQuantity() exception: " & ex.Message)
            ' InternalError separates a thrown exception from the InvalidOperation returned for
            ' unsupported extensions or missing helpers.
            ForecastTotalPagesQuantity = RC.InternalError 'Couldn't forecast
        End Try
        ' This sits after End Try, so it runs on the success path and after a caught exception
        ' alike.
        ClearHelperFolder()
    End Function

End Class
