' Routes file-information, conversion and embedded-file extraction requests to helper objects
' picked by ID, calling them late-bound through Object so that any helper with a matching method
' name will do. Each public entry wraps the source path in a CSrcFileKeeper, which is given the
' helper folder and the m_bUseCopyOfTheSourceFile setting. It then calls the helper, clears the
' helper folder and puts the caller's original path back into dataExchange.sFile. Results go back
' as Utils.RC codes. Exceptions around helper calls are logged and turned into codes.
Imports System.Drawing
Imports System.IO
Imports FCUtils
Imports Independentsoft.Pst
Imports System.Security.Cryptography
Imports SharpCompress
Imports SharpCompress.Common
Imports SharpCompress.Writer
Imports SharpCompress.Writer.Zip
Imports SharpCompress.Readers

Partial Public Class CDIHelper
    Implements IDisposable

#Region "GetFileInfo"

    ''' <summary>
    ''' Sends PDFs to the Pdfium helper and every other extension to GPHelper. It is called from
    ''' GetDocInfo when the GetPageSizes flag is set.
    ''' </summary>
    Private Function GetPageSizes(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetPageSizes() entry")
        ' This stays the result if an exception is thrown before a helper answers.
        Dim iRet As Utils.RC = Utils.RC.UnsupportedFileType
        Try
            Dim sFileExt As String
            sFileExt = CFileTools.GetFileExt(dataExchange.sFile).ToLowerInvariant

            If sFileExt = ".pdf" Then
                Dim obj As Object = Me.GetHelper(ITaskProc.EHelperID.PatagamesPdfium)
                ' When GetHelper yields Nothing, obj?.GetPageSizes evaluates to Nothing and If
                ' substitutes FileLoadingFailed.
                iRet = If(obj?.GetPageSizes(dataExchange, ls), Utils.RC.FileLoadingFailed)
            Else
                Dim obj As Object = Me.GetHelper(ITaskProc.EHelperID.GPHelper)
                iRet = If(obj?.GetPageSizes(dataExchange, ls), Utils.RC.FileLoadingFailed)
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetPageSizes() exception: " & ex.Message)
        End Try
        ' Runs after the Try whether or not it failed. GetDocInfo clears the folder again once its
        ' keeper is disposed.
        Me.ClearHelperFolder()
        Return iRet
    End Function

    ''' <summary>
    ''' nMode is a set of bit flags, and each requested step assigns iRet, so the code returned is
    ''' that of the last step that ran. An earlier failure can be hidden by a later success. With no
    ''' flag set the result stays InternalError.
    ''' </summary>
    Public Function GetFileInfo(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileInfo() entry")
        Dim iRet As Utils.RC = Utils.RC.InternalError
        Dim sOrigFile As String = dataExchange.sFile
        ' The counters are zeroed so that values from an earlier call on the same exchange object
        ' cannot survive a skipped or failed step.
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0
        Dim obj As Object = Me.GetHelper(dataExchange.helperID)
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "GetHepler(" & dataExchange.helperID.ToString() & ") = " & obj?.ToString())
        Using src As New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, Me.GetHelperFolder(), m_gs.m_bUseCopyOfTheSourceFile)

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetPages) <> 0 Then
                Dim sFileExt As String = CFileTools.GetFileExt(dataExchange.sFile).ToLower()
                Select Case sFileExt
                    ' Image and vector formats are treated as a one-page document. The requested
                    ' page range is applied to that single page without asking a helper.
                    Case ".emf", ".wmf", ".png", ".bmp", ".jpg", ".jpeg", ".jpe", ".tga", ".pcx", ".psd", _
                         ".eps", ".dib", ".jbg", ".jbig", ".svg", ".svgz"
                        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(1, dataExchange.sPageRange, 1, False)
                        iRet = Utils.RC.Ok
                    Case Else
                        Try
                            ' If this throws, iRet keeps InternalError and the paper-sheet step
                            ' below is skipped.
                            iRet = If(Not IsNothing(obj), obj.CalculateTotalPagesQuantity(dataExchange, ls), Utils.RC.FileLoadingFailed)
                        Catch ex As Exception
                            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileInfo() exception: " & ex.Message)
                        End Try
                End Select

                ' Sheets are counted only after a successful page count, because they are derived
                ' from nPages.
                If iRet = Utils.RC.Ok Then
                    Dim ai As New Utils.AppsInfo
                    ' Asks the helper for its PrintDuplex procedure info. Only an Ok reply lets
                    ' the caller's nDuplexMode count; otherwise sheets are computed as Simplex,
                    ' giving one page per sheet side.
                    Dim hi As New ITaskProc.CHelperInfo With {.procedureID = ITaskProc.EProcID.PrintDuplex}
                    Dim bDuplexPrinting As Boolean = If(Not IsNothing(obj), Utils.RC.Ok = obj.FillHelperInfo(ai, hi, ls), False)
                    dataExchange.nPaperSheets = CCommon.GetPaperSheetsQuantity(dataExchange.nPages, If(bDuplexPrinting, dataExchange.nDuplexMode, ITaskProc.EDuplexMode.Simplex), dataExchange.sPrinterName, Me.GetPrintersAbilities())
                End If

            End If

            ' This step and the barcode step overwrite iRet, so they can replace a page-count
            ' result.
            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetNotEmptyPages) <> 0 Then
                Try
                    iRet = If(Not IsNothing(obj), obj.GetNotEmptyPages(dataExchange, ls), Utils.RC.FileLoadingFailed)
                Catch ex As Exception
                    CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileInfo() exception: " & ex.Message)
                End Try
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetBarcodes) <> 0 Then
                Try
                    iRet = If(Not IsNothing(obj), obj.GetBarcodes(dataExchange, ls), Utils.RC.FileLoadingFailed)
                Catch ex As Exception
                    CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileInfo() exception: " & ex.Message)
                End Try
            End If

        End Using 'src
        ' Runs after the keeper is disposed. Restoring sFile hands the caller back its own path
        ' whatever the keeper or helper left in the field.
        Me.ClearHelperFolder()
        dataExchange.sFile = sOrigFile

        Return iRet
    End Function

    ''' <summary>
    ''' The page and colour-page forecasts act as gates: a non-Ok result returns at once with sFile
    ''' restored. The keeper is still disposed, but ClearHelperFolder below is not reached. The
    ''' later steps never stop the chain; each overwrites iRet, so the last requested one decides
    ''' the result.
    ''' </summary>
    Public Function GetDocInfo(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetDocInfo() entry")
        Dim iRet As Utils.RC = Utils.RC.InternalError
        Dim sOrigFile As String = dataExchange.sFile
        Using fsrc As New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, Me.GetHelperFolder(), m_gs.m_bUseCopyOfTheSourceFile)

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetPages) <> 0 Then
                iRet = Me.ForecastTotalPagesQuantity(dataExchange, ls)
                If iRet <> Utils.RC.Ok Then
                    ' The path is restored before the early return because the restore at the end
                    ' is bypassed.
                    dataExchange.sFile = sOrigFile
                    Return iRet
                End If
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetColorPages) <> 0 Then
                iRet = Me.ForecastColorPagesQuantity(dataExchange, ls)
                If iRet <> Utils.RC.Ok Then
                    dataExchange.sFile = sOrigFile
                    Return iRet
                End If
            End If

            ' From here on a failing step does not prevent the following ones from running.
            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetEmbeddedFilesList) <> 0 Then
                iRet = Me.GetEmbeddedFilesList(dataExchange, ls)
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetFileTypeByExt) <> 0 Then
                iRet = Me.GetFileTypeByExt(dataExchange)
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetFileTypeBySignature) <> 0 Then
                iRet = Me.GetFileTypeBySignature(dataExchange)
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetFileMetadata) <> 0 Then
                iRet = Me.GetFileMetadata(dataExchange, ls)
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetPageSizes) <> 0 Then
                iRet = Me.GetPageSizes(dataExchange, ls)
            End If

            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetDocumentIdMetadata) <> 0 Then
                iRet = Me.GetDocumentIdMetadata(dataExchange, ls)
            End If
            If (dataExchange.nMode And ITaskProc.EGetInfoMode.GetBookmarkList) <> 0 Then
                iRet = Me.GetBookmarkList(dataExchange)
            End If

        End Using 'src
        Me.ClearHelperFolder()
        dataExchange.sFile = sOrigFile

        Return iRet
    End Function

    ''' <summary>
    ''' The outline titles of a PDF, depth first (PDFsharp); other formats have none the engine reads.
    ''' </summary>
    Private Function GetBookmarkList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' Other extensions return without touching bookmarkList.
        If CFileTools.GetFileExt(dataExchange.sFile).ToLowerInvariant() <> ".pdf" Then
            Return Utils.RC.UnsupportedFileType
        End If
        Try
            ' Import mode is enough, since the document is only read.
            Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(dataExchange.sFile, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                ' The list is created only after a successful open, so a failed open leaves the
                ' previous bookmarkList value in place.
                dataExchange.bookmarkList = New List(Of String)
                AddOutlineTitles(doc.Outlines, dataExchange.bookmarkList)
            End Using
            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetBookmarkList() exception: " & ex.Message)
            ' Any failure, in opening or while walking the outline, maps to BadOpen. A failure
            ' during the walk leaves the titles already added in the list.
            Return Utils.RC.BadOpen
        End Try
    End Function

    ''' <summary>
    ''' Pre-order recursion: each title comes before its children. Example: A with children A1 and
    ''' A2, followed by B, gives [A, A1, A2, B]. Recursion depth equals outline nesting depth.
    ''' </summary>
    Private Shared Sub AddOutlineTitles(outlines As PdfSharp.Pdf.PdfOutlineCollection, titles As List(Of String))
        For Each o As PdfSharp.Pdf.PdfOutline In outlines
            titles.Add(o.Title)
            AddOutlineTitles(o.Outlines, titles)
        Next
    End Sub
#End Region

#Region "ConvertFile"

    ''' <summary>
    ''' The output folder is created before the source is checked, so a missing source can still
    ''' leave a new empty folder behind.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings(Convert_DataExchange) entry")
        If IsNothing(dataExchange) Then
            Return Utils.RC.BadData
        End If

        If Not CFileTools.IsFileExists(dataExchange.SaveSettings.sOutFolder) Then
            Try
                CFileTools.CreateFolder(dataExchange.SaveSettings.sOutFolder)
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings() throws an exception: '" & ex.Message & "'")
                Return Utils.RC.CantCreateFolder
            End Try
        End If

        ' A source that is not an existing file is accepted if it parses as a URL. New Uri throws
        ' on malformed text; that exception is swallowed and the check falls through to
        ' FileNotFound.
        If Not CFileTools.IsFileExists(dataExchange.sFile) Then
            ' Try to verify If this Is an URL
            Try
                If CCommon.IsURL(dataExchange.sFile) Then
                    Dim uri As Uri = New Uri(dataExchange.sFile)
                    CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "URL detected")
                    Return Utils.RC.Ok
                End If
            Catch ex As Exception

            End Try
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Unable to find file: '" & dataExchange.sFile & "'")
            Return Utils.RC.FileNotFound
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Exceptions from the keeper or the helper are caught here and not passed on. A helper can
    ''' choose the returned code by storing it under the "rc" key of the exception's Data.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ConvertFile() entry")
        Dim iRet As Utils.RC = ValidateSettings(dataExchange)
        If iRet <> Utils.RC.Ok Then
            Return iRet
        End If
        Dim sOrigFile As String = dataExchange.sFile
        Try
            Using src As New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, Me.GetHelperFolder(), m_gs?.m_bUseCopyOfTheSourceFile)
                Dim obj As Object = Me.GetHelper(dataExchange.helperID)
                iRet = If(obj?.ConvertFile(dataExchange, ls), Utils.RC.FileLoadingFailed)
                Me.ClearHelperFolder()
            End Using
            dataExchange.sFile = sOrigFile
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Exception message = '" & ex.Message & "'")
            If ex.Data.Contains("rc") Then
                ' Data holds Object, and it is converted to Utils.RC on assignment. Example: a
                ' helper throwing with Data("rc") = BadOpen makes ConvertFile return BadOpen.
                iRet = ex.Data("rc")
            Else
                iRet = Utils.RC.ExeLaunchError
            End If
        End Try
        Return iRet
    End Function
#End Region

#Region "ExtractEmbeddedFiles"

    ''' <summary>
    ''' Unlike the conversion check, the source is verified first and a URL is not accepted. A
    ''' missing source therefore fails before any output folder is created.
    ''' </summary>
    Private Function ValidateSettings(ByVal dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings(Extract_DataExchange) entry")
        If IsNothing(dataExchange) Then
            Return Utils.RC.BadData
        End If

        If Not CFileTools.IsFileExists(dataExchange.sFile) Then
            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Unable to find file: '" & dataExchange.sFile & "'")
            Return Utils.RC.FileNotFound
        End If

        If Not CFileTools.IsFileExists(dataExchange.sOutFolder) Then
            Try
                CFileTools.CreateFolder(dataExchange.sOutFolder)
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ValidateSettings() throws an exception: '" & ex.Message & "'")
                Return Utils.RC.CantCreateFolder
            End Try
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Follows the same keeper, helper and restore sequence as ConvertFile, but has no exception
    ''' handler. A throw from the helper reaches the caller, and sFile is not restored in that case.
    ''' </summary>
    Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.ExtractEmbeddedFiles() entry")
        Dim iRet As Utils.RC = ValidateSettings(dataExchange)
        If iRet <> Utils.RC.Ok Then
            Return iRet
        End If

        Dim sOrigFile As String = dataExchange.sFile
        Using src As New CSrcFileKeeper(dataExchange.sFile, m_gs?.m_sLogFilePath, Me.GetHelperFolder(), m_gs?.m_bUseCopyOfTheSourceFile)
            Dim obj As Object = Me.GetHelper(dataExchange.helperID)
            iRet = If(obj?.ExtractEmbeddedFiles(dataExchange, ls), Utils.RC.FileLoadingFailed)
            Me.ClearHelperFolder()
        End Using
        dataExchange.sFile = sOrigFile

        Return iRet
    End Function

#End Region


#Region "General functions"

    ''' <summary>
    ''' Clear empties each list for any other holder of the same reference, and setting it to
    ''' Nothing leaves the helper to supply fresh lists. A missing helper yields PrinterError.
    ''' </summary>
    Public Function GetHelperInfo(ByVal helperID As ITaskProc.EHelperID,
                                  ByRef dataExchange As ITaskProc.CHelperInfo,
                                  ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

        If Not IsNothing(dataExchange.externalAppsIDs) Then
            dataExchange.externalAppsIDs.Clear()
            dataExchange.externalAppsIDs = Nothing
        End If

        If Not IsNothing(dataExchange.srcFilesList) Then
            dataExchange.srcFilesList.Clear()
            dataExchange.srcFilesList = Nothing
        End If

        If Not IsNothing(dataExchange.dstFilesList) Then
            dataExchange.dstFilesList.Clear()
            dataExchange.dstFilesList = Nothing
        End If

        Dim obj As Object = Me.GetHelper(helperID)
        Return If(obj?.FillHelperInfo(GetAppInfo(), dataExchange, ls), Utils.RC.PrinterError)
    End Function

#End Region

End Class
