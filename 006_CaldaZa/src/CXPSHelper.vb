' Converts, counts and prints XPS documents through a set of overridden helper entry points. Each
' public entry stores the loading settings in m_LoadingSettings. Most then hand their
' data-exchange object to ProcessFile, which sets up fresh callback data and calls the matching
' private worker. The converter reads SkipRepeatedPages from those settings, so the store must
' happen first. PDF output runs an external executable, while image output renders each page with
' WPF and saves it through GPInterface. Printing builds a print ticket from the requested options,
' limited to what the queue reports it supports, and submits the file as a job.
Imports FCUtils
Imports System.IO
Imports System.Drawing
Imports System.Printing
Imports System.Windows.Media.Imaging
Imports GPInterfaceNET

''' <summary>
''' Operations this helper does not perform, such as combining, signing, counting color pages and
''' handling embedded files, return NotImplemented; FillHelperInfo declares the file types for the
''' operations it does perform.
''' </summary>
Class CXPSHelper
    Inherits CHelperCallbackBase

    ''' <summary>
    ''' Set by the public entry points before work starts; ConvertFileInternal reads
    ''' SkipRepeatedPages from it, so the image path depends on ConvertFile having stored it.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Copied from the global settings; it bounds both the external PDF conversion process and the
    ''' wait for that process's output file.
    ''' </summary>
    Private m_nTimeoutInMilliseconds As Integer = 0
    ''' <summary>
    ''' Created once in the constructor around an adapter callback bound to this instance, and
    ''' released in Dispose.
    ''' </summary>
    Private m_gch As Utils.UnmanagedCallbackHolder(Of GPInterface.GPCallback) = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Copies the fixed document sequence of srcFile into a new XPS package whose name is the
    ''' source name plus "-ms.xps". It goes in sOutFolderPath or, when that is empty or Nothing, in
    ''' the source's own folder. Returns the new path, or Nothing when the source has no sequence or
    ''' any step throws.
    ''' </summary>
    Public Shared Function XPS2MSXPS(ByVal srcFile As String, Optional ByVal sOutFolderPath As String = Nothing) As String
        Dim xpsSrcDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
        Dim xpsDstDoc As System.Windows.Xps.Packaging.XpsDocument = Nothing
        Dim sMSXPSFile As String = Nothing

        Try
            xpsSrcDoc = New System.Windows.Xps.Packaging.XpsDocument(srcFile, FileAccess.Read)
            If (String.IsNullOrEmpty(sOutFolderPath)) Then
                sOutFolderPath = CFileTools.GetFileDirectory(srcFile)
            End If

            Dim fixDocSeq As System.Windows.Documents.FixedDocumentSequence = xpsSrcDoc.GetFixedDocumentSequence()
            If (Not IsNothing(fixDocSeq)) Then
                sMSXPSFile = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(sOutFolderPath, CFileTools.GetFileName(srcFile) + "-ms.xps"), False, CFileTools.m_nMaxPathLen)
                xpsDstDoc = New System.Windows.Xps.Packaging.XpsDocument(sMSXPSFile, FileAccess.Write)
                Dim xpsDstWrtr As System.Windows.Xps.XpsDocumentWriter = System.Windows.Xps.Packaging.XpsDocument.CreateXpsDocumentWriter(xpsDstDoc)
                xpsDstWrtr.Write(fixDocSeq)
            End If
        Catch ex As Exception
            ' A failure after the destination package was opened still yields Nothing; the close
            ' step below runs either way.
            sMSXPSFile = Nothing
        End Try

        ' Errors while closing are swallowed, so the result decided above is returned unchanged.
        Try
            If (Not IsNothing(xpsSrcDoc)) Then
                xpsSrcDoc.Close()
                xpsSrcDoc = Nothing
            End If
            If (Not IsNothing(xpsDstDoc)) Then
                xpsDstDoc.Close()
                xpsDstDoc = Nothing
            End If
        Catch ex As Exception

        End Try

        Return sMSXPSFile
    End Function
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.NotImplemented
    End Function


    Public Overrides Sub Dispose()
        If (Not IsNothing(m_gch)) Then
            m_gch.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Copies timeout, log path and callback from the global settings and keeps the
    ''' printers-abilities object as given; the callback holder built here ties the adapter to this
    ''' instance until Dispose.
    ''' </summary>
    Public Sub New(ByVal gs As ITaskProc.CGlobalSettings, ByVal pa As CPrintersAbilities)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = gs.m_sLogFilePath
        m_Callback = gs.Callback
        m_gch = New Utils.UnmanagedCallbackHolder(Of GPInterface.GPCallback)(New GPInterface.GPCallback(AddressOf CGPHelper.GPCallbackAdaper), Me)
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Takes the page count of the first fixed document and passes it, with the requested page
    ''' range, to CCommon.CalculateTotalPagesQuantity. nPages is reset to 0 first, so any failure
    ''' leaves 0 alongside Error and a log entry. Failures include an unreadable file and a sequence
    ''' with no documents, where First throws. The dummy argument is unused and matches the
    ''' FileProcessingFunc shape that ProcessFile calls.
    ''' </summary>
    Private Function CalculateTotalPagesQuantityInternal(ByRef dummy As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        dataExchange.nPages = 0

        Try
            Using xpsSrcDoc As System.Windows.Xps.Packaging.XpsDocument = New System.Windows.Xps.Packaging.XpsDocument(dataExchange.sFile, FileAccess.Read)
                ' Only the first document reference is counted, whereas ConvertFileInternal
                ' paginates the whole sequence.
                Dim pc As System.Windows.Documents.PageContentCollection = xpsSrcDoc.GetFixedDocumentSequence().References.First().GetDocument(False).Pages

                dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(pc.Count, dataExchange.sPageRange, 1, False)
            End Using

            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CXPSHelper.CalculateTotalPagesQuantityInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
        End Try

        Return Utils.RC.Error
    End Function

    ''' <summary>
    ''' Dispatches on the concrete save-settings type. PDF goes through an external process, while
    ''' JPEG, PNG and TIFF are rendered page by page in-process. Any other type yields
    ''' UnsupportedFileType, as does a missing extension, before any file is touched.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef dummy As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CXPSHelper.ConvertFileInternal() entry")

        Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If (IsNothing(sOutFileExt)) Then
            Return Utils.RC.UnsupportedFileType
        End If

        Select Case (dataExchange.SaveSettings.GetType())
            Case GetType(ITaskProc.CPDFSaveSettings)
                Dim gi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                Dim sOutPDFFile As String = Nothing
                ' When GenerateFilePath returns False, the path it produced is recorded with
                ' length 0 and the call reports Ok without converting; the image branch repeats
                ' this pattern.
                If (Not CCommon.GenerateFilePath(gi, m_sLogFilePath, dataExchange.mw, sOutPDFFile, CFileTools.m_nMaxPathLen)) Then
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutPDFFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    Return Utils.RC.Ok
                End If
                ' Both paths are wrapped in double quotes so folders containing spaces reach the
                ' executable as single arguments.
                Dim sCallAppArgs As String = "-verb xps2pdf -src """ + dataExchange.sFile + """"
                sCallAppArgs &= " -dst """ & sOutPDFFile & """"
                ' A non-zero exit code is logged and mapped to Error. Even on exit code 0, the
                ' output file is awaited for up to the same timeout; if it never appears, control
                ' falls through to the final Return Error.
                Dim nExitCode As Integer = CCommon.CallExecutable("FCTools32.exe", sCallAppArgs, True, m_nTimeoutInMilliseconds)
                If (0 <> nExitCode) Then
                    CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " + nExitCode.ToString())
                    Return Utils.RC.Error
                End If
                If (CCommon.WaitForOutputFileCreation(sOutPDFFile, m_nTimeoutInMilliseconds)) Then
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutPDFFile, CFileTools.GetFileLength(sOutPDFFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    Return Utils.RC.Ok
                End If
            Case GetType(ITaskProc.CJPEGSaveSettings), GetType(ITaskProc.CPNGSaveSettings), GetType(ITaskProc.CTIFFSaveSettings)
                ' The grain size turns WPF page sizes, which are in 1/96-inch units, into pixels.
                ' At 300 dpi it is 300/96 = 3.125, so an A4 page of about 793.7 x 1122.5 units
                ' renders to 2480 x 3508 pixels.
                Dim fGrainSize As Decimal = 0
                Dim fResolution As Decimal = 0
                Try
                    Using xpsSrcDoc As System.Windows.Xps.Packaging.XpsDocument = New System.Windows.Xps.Packaging.XpsDocument(dataExchange.sFile, FileAccess.Read)
                        Dim fixdocSeq As System.Windows.Documents.FixedDocumentSequence = xpsSrcDoc.GetFixedDocumentSequence()
                        Dim nSrcPageCount As Integer = fixdocSeq.DocumentPaginator.PageCount

                        ' Page numbers in the list are 1-based, as GetPage below receives nPage -
                        ' 1; a Nothing list ends the call with InvalidParameter.
                        Dim plPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nSrcPageCount, dataExchange.SaveSettings.sPageRange, dataExchange.SaveSettings.bReverseOrder, dataExchange.SaveSettings.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
                        If (IsNothing(plPages)) Then
                            Return Utils.RC.InvalidParameter
                        End If

                        ' Progress is announced for the number of selected pages before any
                        ' rendering; a False answer from the callback cancels the whole
                        ' conversion.
                        If (Not StartGrainCallback(m_Callback, m_cbData, plPages.Count)) Then
                            Return Utils.RC.Cancel
                        End If

                        Dim fCreateSingleTiff As Boolean = False
                        Dim iniSaveSettings As New IniFile()
                        ' Append starts False in this shared settings object. In single-TIFF mode
                        ' it is switched to True and stays True for the rest of the call, since
                        ' every page in that mode takes the append branch.
                        iniSaveSettings.SetBool("Image", "Append", False, 0)

                        Select Case (dataExchange.SaveSettings.GetType())
                            Case GetType(ITaskProc.CTIFFSaveSettings)
                                Dim tiffsvst As ITaskProc.CTIFFSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CTIFFSaveSettings)
                                fResolution = CDec(tiffsvst.nResolution)
                                fGrainSize = CDec(Convert.ToDouble(fResolution) / 96)
                                ' Single-TIFF mode needs more than one selected page and any
                                ' multipage mode other than Split. For example, 3 pages in a
                                ' non-Split mode give one combined file, while a single page, or
                                ' Split, gives one file per page.
                                fCreateSingleTiff = (1 < plPages.Count) And (ITaskProc.EMultipageMode.Split <> tiffsvst.nMultipageMode)
                                iniSaveSettings.SetInt("Image", "PixelType", tiffsvst.ts.PixelType, 0, Nothing)
                                iniSaveSettings.SetInt("Image", "PictureFormat", Utils.FileType.Tiff, 0, Nothing)
                                iniSaveSettings.SetInt("Image", "TiffCompression", tiffsvst.ts.Compression, 0, Nothing)
                            Case GetType(ITaskProc.CJPEGSaveSettings)
                                Dim jpgsvst As ITaskProc.CJPEGSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CJPEGSaveSettings)
                                fResolution = CDec(jpgsvst.nResolution)
                                fGrainSize = CDec(Convert.ToDouble(fResolution) / 96)
                                iniSaveSettings.SetInt("Image", "PixelType", jpgsvst.js.PixelType, 0, Nothing)
                                iniSaveSettings.SetInt("Image", "PictureFormat", Utils.FileType.Jpeg, 0, Nothing)
                                iniSaveSettings.SetInt("Image", "JpegQuality", jpgsvst.js.JpegQuality, 0, Nothing)
                            Case GetType(ITaskProc.CPNGSaveSettings)
                                Dim pngsvst As ITaskProc.CPNGSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CPNGSaveSettings)
                                fResolution = CDec(pngsvst.nResolution)
                                fGrainSize = CDec(Convert.ToDouble(fResolution) / 96)
                                iniSaveSettings.SetInt("Image", "PixelType", pngsvst.ps.PixelType, 0, Nothing)
                                iniSaveSettings.SetInt("Image", "PictureFormat", Utils.FileType.Png, 0, Nothing)
                            Case Else
                                Return Utils.RC.InternalError
                        End Select

                        ' This path is the target of the combined TIFF; per-page files get their
                        ' own paths, built with the page number, inside the loop.
                        Dim gi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                        Dim sOutFile As String = Nothing
                        If (Not CCommon.GenerateFilePath(gi, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen)) Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
                            Return Utils.RC.Ok
                        End If

                        ' Each page is checked against the page callback before rendering, so a
                        ' cancel stops between pages and leaves files already written in
                        ' saOutFilesList.
                        For Each nPage As Integer In plPages
                            If (Not StartPageCallback(m_Callback, m_cbData, 1)) Then
                                Return Utils.RC.Cancel
                            End If

                            Using documentPage As System.Windows.Documents.DocumentPage = fixdocSeq.DocumentPaginator.GetPage(nPage - 1)
                                ' The bitmap size is the page size times the grain size, rounded
                                ' by CInt, and it carries the target resolution as its dpi.
                                Dim bitmap As New System.Windows.Media.Imaging.RenderTargetBitmap(CInt(documentPage.Size.Width * Convert.ToDouble(fGrainSize)), CInt(documentPage.Size.Height * Convert.ToDouble(fGrainSize)), Convert.ToDouble(fResolution), Convert.ToDouble(fResolution), System.Windows.Media.PixelFormats.[Default])
                                bitmap.Render(documentPage.Visual)

                                ' The render is encoded losslessly to PNG in memory and then
                                ' reloaded as a System.Drawing image, the type passed to
                                ' SaveToFileViaGP.
                                Dim encoder As New PngBitmapEncoder()
                                encoder.Frames.Add(BitmapFrame.Create(bitmap))

                                Using ms As New MemoryStream()
                                    encoder.Save(ms)
                                    ' Save leaves the stream at its end, so it is rewound for
                                    ' Image.FromStream to read from the start. The stream's Using
                                    ' encloses the image's, so the stream stays open for as long
                                    ' as the image is used.
                                    ms.Seek(0, SeekOrigin.Begin)
                                    Using img As Image = Image.FromStream(ms, True, True)
                                        If (fCreateSingleTiff) Then
                                            iniSaveSettings.SetBool("Image", "Append", True, 0)
                                            ' Every page is appended to the same sOutFile and a
                                            ' failed save returns its code at once; Continue For
                                            ' skips the per-page naming and listing, and the file
                                            ' is listed once after the loop.
                                            Dim rc1 As Utils.RC = GPInterface.SaveToFileViaGP(img, sOutFile, iniSaveSettings, Nothing, Nothing)
                                            If (Utils.RC.Ok = rc1) Then
                                                Continue For
                                            End If
                                            Return rc1
                                        End If
                                        ' The page number and source page count go into the path
                                        ' generator so each page receives its own file name.
                                        gi = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, nPage, dataExchange.SaveSettings.sOutFolder, nSrcPageCount, "")
                                        Dim sOutJPEGFile As String = Nothing
                                        ' As in the PDF branch, a False result records the path
                                        ' with length 0 and returns Ok, so pages after it are not
                                        ' rendered.
                                        If (Not CCommon.GenerateFilePath(gi, m_sLogFilePath, dataExchange.mw, sOutJPEGFile, CFileTools.m_nMaxPathLen)) Then
                                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutJPEGFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
                                            Return Utils.RC.Ok
                                        End If
                                        Dim rc As Utils.RC = GPInterface.SaveToFileViaGP(img, sOutJPEGFile, iniSaveSettings, Nothing, Nothing)
                                        If (rc <> Utils.RC.Ok) Then
                                            Return rc
                                        End If
                                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutJPEGFile, CFileTools.GetFileLength(sOutJPEGFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                                    End Using
                                End Using
                            End Using
                        Next

                        ' The combined TIFF is listed once, with its final length, only after all
                        ' pages have been appended.
                        If (fCreateSingleTiff) Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                        End If
                    End Using
                    Return Utils.RC.Ok
                Catch ex As Exception
                    ' Any exception while opening, paginating, rendering or saving is logged with
                    ' the source path and mapped to Error; files written before it stay listed.
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CXPSHelper.ConvertFileInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
                    Return Utils.RC.Error
                End Try
            Case Else
                Return Utils.RC.UnsupportedFileType
        End Select

        ' Reached only when the PDF output file did not appear within the timeout.
        Return Utils.RC.Error
    End Function

    ''' <summary>
    ''' Returns the local default queue for an empty name and the named queue on the local server
    ''' for a name without a server part; otherwise it returns the queue from the named print
    ''' server. A Nothing name is not handled, since Length would throw before any lookup.
    ''' </summary>
    Private Function GetPrintQueueObject(ByVal sPrinter As String) As PrintQueue
        If (0 = sPrinter.Length) Then
            Dim localServer As New LocalPrintServer()
            Return LocalPrintServer.GetDefaultPrintQueue()
        End If
        Dim sPrintServer As String = ""
        Dim sPrintQueue As String = Nothing
        ' This holds the position of the last backslash. For example,
        ' "\\srv\HP1" gives queue "HP1" and server "\\srv". A name with no backslash, or with
        ' one only at position 0, is looked up on the local server as given.
        Dim nLastSlashPosition As Integer = sPrinter.LastIndexOf("\")
        ' Substring keeps the backslash at the front of the queue part, so subtracting its length
        ' splits the string exactly there; Trim and TrimEnd then strip the separator from both
        ' halves.
        If (0 < nLastSlashPosition) Then
            sPrintQueue = sPrinter.Substring(nLastSlashPosition)
            sPrintServer = sPrinter.Substring(0, sPrinter.Length - sPrintQueue.Length)
            sPrintQueue = sPrintQueue.Trim("\".ToCharArray())
            sPrintServer = sPrintServer.TrimEnd("\".ToCharArray())
        End If
        If (0 = sPrintServer.Length) Then
            Dim lps As New LocalPrintServer()
            Return lps.GetPrintQueue(sPrinter)
        End If
        Dim server As New PrintServer(sPrintServer)
        Return server.GetPrintQueue(sPrintQueue)
    End Function

    ''' <summary>
    ''' Starts from the queue's current job ticket, falling back to its default ticket. Each
    ''' requested option is set only when the capabilities reported for that ticket include it; an
    ''' unsupported option silently keeps the ticket's existing value. The file is then added as a
    ''' job, and the queue is disposed when the Using ends.
    ''' </summary>
    Private Function PrintFileInternal(ByRef dummy As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CXPSHelper.PrintFileInternal() entry")

        Using pq As PrintQueue = GetPrintQueueObject(dataExchange.PrintSettings.sPrinterName)
            If (IsNothing(pq)) Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): GetPrintQueueObject() failed")
                ' A queue lookup that yields Nothing is reported as COMServerLost rather than
                ' PrintError.
                Return Utils.RC.COMServerLost
            End If

            Dim pt As PrintTicket = Nothing
            Try
                pt = pq.CurrentJobSettings.CurrentPrintTicket
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): 'pq.CurrentJobSettings.CurrentPrintTicket' failed. Exception message: " + ex.Message)
                Try
                    pt = pq.DefaultPrintTicket
                Catch ex1 As Exception
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): 'pq.DefaultPrintTicket' failed. Exception message: " + ex1.Message)
                End Try
            End Try
            If (IsNothing(pt)) Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): CurrentPrintTicket call failed")
                Return Utils.RC.InvalidParameter
            End If

            Dim pc As PrintCapabilities = pq.GetPrintCapabilities(pt)
            If (IsNothing(pc)) Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): GetPrintCapabilities() failed")
                Return Utils.RC.InvalidParameter
            End If

            ' The copy count is set without a capability check.
            pt.CopyCount = dataExchange.PrintSettings.nCopies

            Select Case (dataExchange.PrintSettings.nCollate)
                Case ITaskProc.ECollationMode.ByPages
                    If (pc.CollationCapability.Contains(Collation.Uncollated)) Then
                        pt.Collation = Collation.Uncollated
                    End If
                Case ITaskProc.ECollationMode.ByDocuments
                    If (pc.CollationCapability.Contains(Collation.Collated)) Then
                        pt.Collation = Collation.Collated
                    End If
            End Select

            Select Case (dataExchange.PrintSettings.nDuplexMode)
                ' Horizontal maps to long-edge binding and Vertical to short-edge binding; a mode
                ' outside the three cases leaves duplexing as the ticket had it.
                Case ITaskProc.EDuplexMode.Horizontal
                    If (pc.DuplexingCapability.Contains(Duplexing.TwoSidedLongEdge)) Then
                        pt.Duplexing = Duplexing.TwoSidedLongEdge
                    End If
                Case ITaskProc.EDuplexMode.Vertical
                    If (pc.DuplexingCapability.Contains(Duplexing.TwoSidedShortEdge)) Then
                        pt.Duplexing = Duplexing.TwoSidedShortEdge
                    End If
                Case ITaskProc.EDuplexMode.Simplex
                    If (pc.DuplexingCapability.Contains(Duplexing.OneSided)) Then
                        pt.Duplexing = Duplexing.OneSided
                    End If
            End Select

            Select Case (dataExchange.PrintSettings.nPageOrientation)
                Case ITaskProc.EPageOrientation.Portrait
                    If (pc.PageOrientationCapability.Contains(PageOrientation.Portrait)) Then
                        pt.PageOrientation = PageOrientation.Portrait
                    End If
                Case ITaskProc.EPageOrientation.Landscape
                    If (pc.PageOrientationCapability.Contains(PageOrientation.Landscape)) Then
                        pt.PageOrientation = PageOrientation.Landscape
                    End If
            End Select

            ' -2 means automatic tray selection. Values that name an InputBin (AutoSelect to
            ' Manual) are cast straight to it without a capability check; the ticket refuses any
            ' other value, so other values leave the tray unchanged.
            Select Case (dataExchange.PrintSettings.nSourceTrayID)
                Case -2
                    pt.InputBin = InputBin.AutoSelect
                Case InputBin.AutoSelect To InputBin.Manual
                    pt.InputBin = CType(dataExchange.PrintSettings.nSourceTrayID, InputBin)
            End Select

            ' Grayscale prefers true grayscale and falls back to monochrome; every other color
            ' mode asks for color.
            If (dataExchange.PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale) Then
                If (pc.OutputColorCapability.Contains(OutputColor.Grayscale)) Then
                    pt.OutputColor = OutputColor.Grayscale
                ElseIf (pc.OutputColorCapability.Contains(OutputColor.Monochrome)) Then
                    pt.OutputColor = OutputColor.Monochrome
                End If
            ElseIf (pc.OutputColorCapability.Contains(OutputColor.Color)) Then
                pt.OutputColor = OutputColor.Color
            End If

            ' Any order value other than Direct requests reverse page order.
            If (ITaskProc.EPrintOrder.Direct <> dataExchange.PrintSettings.nReverseOrder) Then
                If (pc.PageOrderCapability.Contains(PageOrder.Reverse)) Then
                    pt.PageOrder = PageOrder.Reverse
                End If
            ElseIf (pc.PageOrderCapability.Contains(PageOrder.Standard)) Then
                pt.PageOrder = PageOrder.Standard
            End If

            ' Pages per sheet is the product of the collage grid; for example, 2 across by 2 down
            ' gives 4, which is applied only if 4 is among the values the printer lists.
            Dim nPagesPerSheet As Integer = dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet * dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet
            If (pc.PagesPerSheetCapability.Contains(nPagesPerSheet)) Then
                pt.PagesPerSheet = nPagesPerSheet
            End If

            ' The job is named after the file name with extension and spools the file itself with
            ' the adjusted ticket; a Nothing job maps to PrintError.
            Dim job As PrintSystemJobInfo = pq.AddJob(CFileTools.GetFileNameExt(dataExchange.sFile), dataExchange.sFile, False, pt)
            If (IsNothing(job)) Then
                Return Utils.RC.PrintError
            End If
            ' For example, a 5-page job with 2 copies reports 10 printed pages.
            dataExchange.nPrintedPages = job.NumberOfPages * pt.CopyCount
        End Using

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Replaces m_cbData on every call and adds one grain of duration 1 for conversion or printing;
    ''' page-count requests get no grain. The callback holder spans the worker call.
    ''' bCanTryAnotherHelper is set True before the worker runs, and none of the workers here change
    ''' it.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        m_cbData = New ITaskProc.CDataCallback()
        Select Case (dataExchange.GetType())
            Case GetType(ITaskProc.Convert_DataExchange)
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 1})
            Case GetType(ITaskProc.Print_DataExchange)
                m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.Print, .duration = 1})
        End Select
        Using New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)
            dataExchange.bCanTryAnotherHelper = True
            Return fpf(Nothing, dataExchange)
        End Using
    End Function

    ''' <summary>
    ''' The settings are stored before ProcessFile because the image conversion path reads them.
    ''' </summary>
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function

    ''' <summary>
    ''' Stores the settings but performs no count.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return Utils.RC.NotImplemented
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return Utils.RC.NotImplemented
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return Utils.RC.NotImplemented
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.NotImplemented
    End Function

    ''' <summary>
    ''' Declares XPS as the only source type for document info, conversion and all four print
    ''' procedures. Only info and conversion also list destination types (PDF, JPEG, PNG, TIFF) and
    ''' the page-count info mode. Any other procedure gets NotImplemented.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case (dataExchange.procedureID)
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Xps}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Png, ITaskProc.EFileType.Tiff}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok
            Case ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintDuplex, ITaskProc.EProcID.PrintInGrayscale, ITaskProc.EProcID.PrintInColor
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Xps}
                Return Utils.RC.Ok
        End Select
        Return Utils.RC.NotImplemented
    End Function
End Class
