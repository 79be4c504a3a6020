' Routes two per-document queries, counting color pages and listing embedded files, to a helper
' chosen by the lowercased file extension. Each query starts with UnsupportedFileType, so an
' extension not in its lists returns that code. When GetHelper yields Nothing, the
' null-conditional call gives Nothing and the code falls back to ExeLaunchError. Both queries call
' ClearHelperFolder before a normal return.
Imports FCUtils
Imports CaldaZa.CFileTools
Imports CaldaZa.CLrTools
Imports CaldaZa.CLogging

Imports x = CaldaZa.ExtensionMethods

Partial Public Class CDIHelper
    Implements IDisposable

#Region "Private methods"
    ''' <summary>
    ''' Calculates number of color pages in the document.
    ''' </summary>
    ''' <param name="dataExchange">DataExchange structure.</param>
    ''' <param name="ls">LoadingSettings object.</param>
    ''' <returns>Errocode</returns>
    Private Function ForecastColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        'Fix nColorPages for return 
        dataExchange.nColorPages = 0
        ' All counters are zeroed before dispatch, so an unsupported or failing file reports 0
        ' rather than values left over from a previous call.
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0

        'Fix rc 
        Dim retCode As Utils.RC = Utils.RC.UnsupportedFileType

        Try
            ' Lowercasing lets ".PDF" match the ".pdf" case.
            Dim ext As String = CFileTools.GetFileExt(dataExchange.sFile).ToLower()

            Select Case ext
                Case ".emf", ".wmf", ".png", ".bmp",
                     ".jpg", ".jpeg", ".jpe", ".tif", ".tiff", ".gif"

                    ' If GetHelper returns Nothing, the ?. call yields Nothing, and If()
                    ' substitutes ExeLaunchError.
                    retCode = If(GetHelper(ITaskProc.EHelperID.GDIImage)?.
                        CalculateColorPagesQuantity(dataExchange, ls), Utils.RC.ExeLaunchError)

                Case ".msg", ".eml", ".emlx", ".ics"

                    retCode = If(GetHelper(ITaskProc.EHelperID.Outlook)?.
                        CalculateColorPagesQuantity(dataExchange, ls), Utils.RC.ExeLaunchError)

                Case ".pdf", ".xps", ".oxps", ".psd", ".eps", ".swf", ".ps", ".pdb",
                     ".doc", ".dot", ".docx", ".dotx", ".docm", ".dotm", ".rtf", ".odt", ".txt", ".htm", ".html",
                     ".ppt", ".pptx", ".pptm", ".pot", ".potm", ".potx", ".pps", ".ppsx", ".ppsm", ".odp",
                     ".xls", ".xlsx", ".xlsm", ".xlt", ".xltm", ".xltx", ".xlsb", ".ods",
                     ".wpd", ".mht"

                    retCode = If(GetHelper(ITaskProc.EHelperID.ABCPDF)?.
                        CalculateColorPagesQuantity(dataExchange, ls), Utils.RC.ExeLaunchError)

            End Select
        Catch ex As Exception
            ' On this path the function returns InternalError at once, so the nPages total and
            ' ClearHelperFolder are skipped.
            ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ForecastColorPagesQuantity() exception: " & ex.Message)

            Return Utils.RC.InternalError
        End Try

        ' The total is computed only on Ok and replaces whatever the helper stored in nPages. For
        ' example, 3 gray and 2 color pages give nPages = 5.
        If retCode = Utils.RC.Ok Then 'Hot fix for empty nPages
            dataExchange.nPages = dataExchange.nGrayPages + dataExchange.nColorPages
        End If

        ' This line runs for Ok, for helper failure codes and for unsupported extensions.
        ClearHelperFolder()

        Return retCode
    End Function

    Private Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetEmbeddedFilesList() entry")
        Dim retCode As Utils.RC = Utils.RC.UnsupportedFileType

        Try
            Dim ext As String = CFileTools.GetFileExt(dataExchange.sFile).ToLower()
            Select Case ext
                Case ".pdf"

                    retCode = If(GetHelper(ITaskProc.EHelperID.PatagamesPdfium)?.GetEmbeddedFilesList(dataExchange, ls), Utils.RC.ExeLaunchError)

                Case ".msg", ".eml", ".emlx"

                    ' A loading setting can choose which helper extracts mail attachments. If the
                    ' setting is absent, Rebex is used.
                    Dim nMsgExtractAttachmentsHelperId = ls.GetValue("MsgExtractAttachmentsHelperId")

                    nMsgExtractAttachmentsHelperId = If(IsNothing(nMsgExtractAttachmentsHelperId), ITaskProc.EHelperID.Rebex, nMsgExtractAttachmentsHelperId)
                    retCode = If(GetHelper(nMsgExtractAttachmentsHelperId)?.GetEmbeddedFilesList(dataExchange, ls), Utils.RC.ExeLaunchError)

                Case ".zip", ".rar", ".tar", ".gz", ".bz2", ".lz", ".xz", ".7z"
                    retCode = If(GetHelper(ITaskProc.EHelperID.SharpCompress)?.GetEmbeddedFilesList(dataExchange, ls), Utils.RC.ExeLaunchError)

                Case ".pst", ".ost"
                    retCode = If(GetHelper(ITaskProc.EHelperID.PST)?.GetEmbeddedFilesList(dataExchange, ls), Utils.RC.ExeLaunchError)

                Case ".p7m"
                    retCode = If(GetHelper(ITaskProc.EHelperID.P7M)?.GetEmbeddedFilesList(dataExchange, ls), Utils.RC.ExeLaunchError)
            End Select
        Catch ex As Exception
            ' Here the exception is only logged and execution continues, so ClearHelperFolder
            ' still runs. retCode keeps its last value, which is UnsupportedFileType if the throw
            ' happened before any assignment.
            ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetEmbeddedFilesList() exception: " & ex.Message)
        End Try

        ClearHelperFolder()

        Return retCode
    End Function
#End Region

End Class
