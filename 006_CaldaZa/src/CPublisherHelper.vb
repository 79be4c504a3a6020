' Drives a Publisher instance through late-bound COM to count pages, convert or print one
' publication per call. Each public entry point stores the loading settings and then calls
' ProcessFile. ProcessFile reuses the instance in m_COMSrv if it still answers a Version query,
' and otherwise creates a hidden one. It then opens the file read-only, runs the chosen worker on
' the document and closes it in a Finally block. The instance persists across calls until Dispose
' quits and releases it. FillHelperInfo reports the supported procedures and file types and can
' require an installed Publisher of at least 12.0 SP2.
Imports ITaskProc
Imports Utils

Partial Friend Class CPublisherHelper
    Implements IDisposable

    Const m_sCOMServerID As String = "Publisher.Application"

    ''' <summary>
    ''' Late-bound Publisher.Application shared by every call; it is created lazily in ProcessFile
    ''' and kept until Dispose.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Set by each public entry point before ProcessFile runs, and PrintFileInternal reads
    ''' SkipRepeatedPages from it, so the workers depend on that order.
    ''' </summary>
    Private m_LoadingSettings As CLoadingSettings = Nothing

    ''' <summary>
    ''' Quit and release sit in separate Try blocks, so the reference is still released when Quit
    ''' throws.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If (Not IsNothing(m_COMSrv)) Then
            Try
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Sub New(ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Reading Version forces a cross-process call, so a server whose process has gone away throws
    ''' here and counts as dead, which makes ProcessFile create a new one.
    ''' </summary>
    Private Function Ping(appServer As Object) As Boolean
        If (IsNothing(appServer)) Then
            Return False
        End If

        Try
            Dim tmp = appServer.Version
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' On success appServer holds the new instance with its active window hidden. If hiding throws,
    ''' COMExcept is returned but appServer stays assigned, so through ProcessFile's ByRef argument
    ''' m_COMSrv keeps that instance.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String,
                                     ByRef appServer As Object) As RC
        appServer = Nothing

        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return RC.COMServerCreationFailed
        End Try

        Try
            appServer.ActiveWindow.Visible = False
        Catch ex As Exception
            Return RC.COMExcept
        End Try

        Return RC.OK
    End Function

    ''' <summary>
    ''' Opens sFile read-only without adding it to the recent-file list and takes ActiveDocument as
    ''' the opened publication. An exception or an object that fails ValidateObject yields BadOpen,
    ''' and only the exception case is logged.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef pubDoc As Object) As RC
        pubDoc = Nothing

        Try
            m_COMSrv.Open(sFile, True, False, pbDoNotSaveChanges)
            pubDoc = m_COMSrv.ActiveDocument
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath,
                                   "CPublisherHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return RC.BadOpen
        End Try

        If (CCOMHelper.ValidateObject(pubDoc) = False) Then
            Return RC.BadOpen
        End If
        Return RC.OK
    End Function

    ''' <summary>
    ''' Releasing the COM reference and then forcing collection and finalization drops the
    ''' document's wrappers before the next file is opened on the same instance. On an exception
    ''' the failure is only logged; if the release throws, pubDoc is left as it was.
    ''' </summary>
    Private Sub CloseDoc(ByRef pubDoc As Object)
        If (CCOMHelper.ValidateObject(pubDoc)) Then
            Try
                pubDoc.Close()
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath,
                                       "CPublisherHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
            Try
                Runtime.InteropServices.Marshal.FinalReleaseComObject(pubDoc)
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                pubDoc = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath,
                                       "CPublisherHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores in nPages the count that CCommon derives from the publication's Pages.Count and the
    ''' requested sPageRange. A COM or range failure is logged, returns GetPageInfoFailed and leaves
    ''' nPages unchanged.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef pubDoc As Object,
                                                 ByRef dataExchange As GetInfo_DataExchange) As RC
        Dim rc As RC = RC.GetPageInfoFailed

        Try
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pubDoc.Pages.Count,
                                                                      dataExchange.sPageRange,
                                                                      1,
                                                                      False)
            rc = RC.OK
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath,
                                   "CPublisherHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" &
                                   ex.Message & "'")
            rc = RC.GetPageInfoFailed
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Exports or saves the open publication in the format chosen by the runtime type of
    ''' SaveSettings and records the produced file with its length in saOutFilesList. A missing
    ''' extension returns InvalidParameter before any path is generated.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef pubDoc As Object,
                                         ByRef dataExchange As Convert_DataExchange) As RC
        Dim rc As RC = RC.GetPageInfoFailed
        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If (IsNothing(sFileExt)) Then
            Return RC.InvalidParameter
        End If

        Dim cpgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile,
                                           dataExchange.sFile,
                                           sFileExt,
                                           0,
                                           dataExchange.SaveSettings.sOutFolder,
                                           0,
                                           "")

        Dim sOutFilePath As String = Nothing
        ' When no output path is generated, the path is still recorded with length 0 and OK is
        ' returned without exporting, so the caller sees an entry rather than an error.
        If (CCommon.GenerateFilePath(cpgi,
                                         m_sLogFilePath,
                                         dataExchange.mw,
                                         sOutFilePath,
                                         CFileTools.m_nMaxPathLen) = False) Then
            dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath,
                                                              0,
                                                              Nothing,
                                                              dataExchange.mw.Clone,
                                                              0,
                                                              Nothing))
            Return RC.OK
        End If
        Try
            ' Matching on GetType compares exact types, so a class derived from one of these
            ' settings types falls to Case Else and gets InvalidParameter.
            Select Case dataExchange.SaveSettings.GetType
                Case GetType(CPDFSaveSettings)
                    ' The final ExportAsFixedFormat argument requests PDF/A. It is True only when
                    ' nPDFType equals PDFType.pdfa, and the XPS branch always passes False there.
                    Dim bUsePdfA = PDFType.pdfa = dataExchange.SaveSettings.nPDFType
                    pubDoc.ExportAsFixedFormat(pbFixedFormatTypePDF, sOutFilePath, pbIntentPrinting, True, , , , , , , , , 0, True, True, bUsePdfA)

                    ' The length is read after the export returns, so it reflects the file just
                    ' written.
                    dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath,
                        CFileTools.GetFileLength(sOutFilePath),
                        Nothing,
                        dataExchange.mw.Clone,
                        0,
                        Nothing))
                    rc = RC.OK
                Case GetType(CXPSSaveSettings)
                    pubDoc.ExportAsFixedFormat(pbFixedFormatTypeXPS, sOutFilePath, pbIntentPrinting, True, , , , , , , , , 0, True, True, False)

                    dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath,
                                                                      CFileTools.GetFileLength(sOutFilePath),
                                                                      Nothing,
                                                                      dataExchange.mw.Clone,
                                                                      0,
                                                                      Nothing))
                    rc = RC.OK
                Case GetType(CRTFSaveSettings)
                    ' RTF and Unicode text go through SaveAs with a Publisher file-format constant
                    ' instead of the fixed-format export.
                    pubDoc.SaveAs(sOutFilePath, pbFileRTF)
                    dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath,
                        CFileTools.GetFileLength(sOutFilePath),
                        Nothing,
                        dataExchange.mw.Clone,
                        0,
                        Nothing))
                    rc = RC.OK

                Case GetType(CTEXTSaveSettings)
                    pubDoc.SaveAs(sOutFilePath, pbFileUnicodeText)
                    dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath,
                        CFileTools.GetFileLength(sOutFilePath),
                        Nothing,
                        dataExchange.mw.Clone,
                        0,
                        Nothing))
                    rc = RC.OK
                Case Else
                    rc = RC.InvalidParameter
            End Select

        Catch ex As Exception
            ' Any exception from export, save or the length lookup is logged and mapped to
            ' FileConvertingFailed.
            CLogging.ErrorMsgToLog(m_sLogFilePath,
                                   "CPublisherHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            rc = RC.FileConvertingFailed
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Common path for every public operation: it ensures a live server, opens the file, runs fpf
    ''' and always closes the document. A failure to create the server or open the file sets
    ''' bCanTryAnotherHelper so the caller may hand the file to another helper. The worker's own
    ''' result is returned as is.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As RC
        Dim rc As RC = RC.GetPageInfoFailed
        m_sLogFilePath = m_sLogFilePath

        ' An existing instance is reused only if it still answers Ping; a dead one is replaced by
        ' assigning a new object to m_COMSrv.
        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If (rc <> RC.OK) Then
                dataExchange.bCanTryAnotherHelper = True
                Return rc
            End If
        End If

        Dim pubDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, pubDoc)
        If (rc <> RC.OK) Then
            dataExchange.bCanTryAnotherHelper = True
            Return rc
        End If

        ' The Finally closes and releases the document even when fpf throws, so the next file
        ' opens on an instance without it; the exception still propagates to the caller.
        Try
            rc = fpf(pubDoc, dataExchange)
        Finally
            CloseDoc(pubDoc)
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Prints the pages of the print range (even/odd selection and order applied) on the requested
    ''' printer, which becomes Publisher's active printer, one PrintOut per run of consecutive pages.
    ''' </summary>
    Private Function PrintFileInternal(ByRef pubDoc As Object, ByRef dataExchange As Print_DataExchange) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPublisherHelper.PrintFileInternal() entry")
        ' Reset first so every early return and every failure reports zero printed pages.
        dataExchange.nPrintedPages = 0
        Dim ps As CPrintSettings = dataExchange.PrintSettings
        ' Copies below one or an empty printer name are rejected before Publisher is touched.
        If (ps.nCopies < 1) OrElse String.IsNullOrEmpty(ps.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: copies = " & ps.nCopies & ", printer = '" & ps.sPrinterName & "'")
            Return RC.InvalidParameter
        End If
        If String.IsNullOrEmpty(ps.sPageRange) Then
            Return RC.EmptyRange
        End If
        Try
            ' Builds the ordered page list from the document's page count and the range string.
            ' The list is reversed unless the order is Direct, and the even/odd selection is
            ' applied. SkipRepeatedPages needs m_LoadingSettings, which PrintFile sets.
            Dim lstPages As List(Of Integer) = CCommon.GetPagesListFromRanges(pubDoc.Pages.Count, ps.sPageRange, ps.nReverseOrder <> EPrintOrder.Direct,
                                                                              ps.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
            If IsNothing(lstPages) OrElse Not lstPages.Any() Then
                Return RC.EmptyRange
            End If
            ' Setting ActivePrinter changes the printer of the shared instance, and it stays set
            ' for later calls.
            m_COMSrv.ActivePrinter = ps.sPrinterName
            ' Example: pages 1, 2, 3 and 7 form two runs, so PrintOut is called for 1 to 3 and for
            ' 7 to 7, each with the full copy count. Collation is on unless nCollate is ByPages.
            For Each run As CRange In CCOMHelper.GetPageRuns(lstPages)
                ' From, To, PrintToFile, Copies, Collate
                pubDoc.PrintOut(run.m_nFirst, run.m_nLast, False, ps.nCopies, ps.nCollate <> ECollationMode.ByPages)
            Next
            ' Counted only after every run has succeeded: 4 pages with 3 copies report 12. An
            ' exception in any run leaves 0, even if earlier runs printed.
            dataExchange.nPrintedPages = lstPages.Count * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath,
                                   "CPublisherHelper.PrintFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ' A print failure sets bCanTryAnotherHelper so another helper may retry the job, which
            ' the conversion worker does not do.
            dataExchange.bCanTryAnotherHelper = True
            Return RC.PrintError
        End Try
        Return RC.OK
    End Function

    ''' <summary>
    ''' Each public entry point stores ls first because the workers read it. AddressOf picks the
    ''' private two-argument overload that matches FileProcessingFunc.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Describes this helper for ConvertFile, GetDocInfo and Print: Publisher as the external app,
    ''' .pub input, PDF, XPS, RTF and text output, and page-count info. Any other procedure gets
    ''' UnsupportedFeature.
    ''' </summary>
    Public Function FillHelperInfo(appInfo As AppsInfo, _
                                   dataExchange As CHelperInfo, _
                                   ls As CLoadingSettings) As RC
        Dim procId As EProcID = dataExchange.procedureID

        Select Case procId
            Case EProcID.ConvertFile, EProcID.GetDocInfo, EProcID.Print
                ' externalAppsIDs is filled before the installation check, so it is set even when
                ' that check fails.
                dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.Publisher}

                If (dataExchange.checkInstalledApps) Then
                    Dim pubAppInfo As AppsInfo.AppItemInfo = appInfo.GetAppInfo(AppId.Publisher)
                    If (IsNothing(pubAppInfo) OrElse _
                        (pubAppInfo.status <> AppStatus.CanUsed)) Then
                        Return RC.ApplicationIsNotInstalled
                    End If

                    ' Versions below 12.0 fail, and 12.0 needs service pack 2 or later: 12.0 SP1
                    ' is rejected, while 12.0 SP2 and 14.0 pass. System.Version also compares
                    ' build and revision, so only a two-part value equals 12.0 and reaches the
                    ' service-pack test.
                    If ((New Version(12, 0) > pubAppInfo.version) Or _
                        ((New Version(12, 0) = pubAppInfo.version) AndAlso (pubAppInfo.servicePack < 2))) Then
                        Return RC.IncompatibleAppVersion
                    End If
                End If

                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Pub}
                dataExchange.dstFilesList = New List(Of EFileType) From {
                                                                          EFileType.Pdf, _
                                                                          EFileType.Xps, _
                                                                          EFileType.Rtf, _
                                                                          EFileType.Text
                                                                         }
                dataExchange.getInfoMode = New List(Of EGetInfoMode) From {EGetInfoMode.GetPages}

                Return RC.OK
            Case Else
                Return RC.UnsupportedFeature
        End Select
    End Function
End Class
