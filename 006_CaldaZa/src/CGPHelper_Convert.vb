Imports System.Runtime.InteropServices

Partial Friend Class CGPHelper

#Region "Convert"
    ''' <summary>
    ''' Converts the loaded image page by page: each page of the save settings' range is selected,
    ''' gets the edit operations whose range holds it and is saved. TIFF and GIF keep the pages in
    ''' one file unless the multipage mode is Split; the other formats get one file per page.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef gpImage As IntPtr, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        ' The whole loop sits in one Try, so any exception raised by the interop calls, the path
        ' generator or file access is logged and turned into FileConvertingFailed at the end
        ' instead of reaching the caller.
        Try
            Dim ss As ITaskProc.CRasterSaveSettings = TryCast(dataExchange.SaveSettings, ITaskProc.CRasterSaveSettings)
            Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
            ' The conversion needs three things: raster save settings, an extension that CCommon
            ' can derive from them, and a format that Resolve_GPPictureFormat maps to something
            ' other than Unknown. If any one is missing, nothing is touched and InvalidConversion
            ' is returned.
            If IsNothing(ss) OrElse IsNothing(sFileExt) OrElse Resolve_GPPictureFormat(ss) = Utils.PictureFormat.Unknown Then
                Return Utils.RC.InvalidConversion
            End If

            Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo()
            Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If
            ' The page count reported by the loaded image bounds the range parsing below and is
            ' handed on to the edit operations and the macros. Page ranges are therefore checked
            ' against the source document, not against the selected pages.
            Dim nTotalPages As Integer = iinfo.pages.ToInt32()
            Dim bSkipRepeatedPages As Boolean = CBool(m_LoadingSettings?.GetValue("SkipRepeatedPages"))
            ' The list holds one-based page numbers in the order they will be written. With
            ' bReverseOrder set, a range of 1-3 comes back as 3, 2, 1. An empty or unparsable
            ' range ends the call with NoPagesInRange.
            Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, ss.sPageRange, ss.bReverseOrder, ss.nPageRangeSelection, 1, bSkipRepeatedPages)
            If IsNothing(pages) OrElse Not pages.Any Then
                Return Utils.RC.NoPagesInRange
            End If
            ' One output file is used only when the format is multipage, more than one page is
            ' selected and the mode is not Split. For example, TIFF with pages {1,2,3} writes one
            ' file. A single selected TIFF page follows the per-page path instead.
            Dim bOneFile As Boolean = IsSaveFrmMultipage(ss) AndAlso pages.Count > 1 AndAlso ss.nMultipageMode <> ITaskProc.EMultipageMode.Split

            Dim sOutFile As String = Nothing
            Dim nSaved As Integer = 0
            For Each nPage As Integer In pages
                ' GP pages are zero-based, so page 3 of the list seeks to index 2. Later edits and
                ' the save act on whichever page this call makes current.
                nRes = GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.SeekToPage, New GPInterfaceNET.GPInterface.Data_SeekToPage(nPage - 1), Nothing)
                If (nRes <> Utils.RC.Ok) Then
                    Return nRes
                End If

                ' In one-file mode the path is generated only before the first page. It is built
                ' with page number 0 and count 0, and every later page reuses that same sOutFile.
                If Not bOneFile OrElse nSaved = 0 Then
                    Dim pgi As New CPathGeneratorInfo(ss.nOverwriteExistingFile, dataExchange.sFile, sFileExt, If(bOneFile, 0, nPage), ss.sOutFolder, If(bOneFile, 0, pages.Count), "")
                    sOutFile = Nothing
                    ' When GenerateFilePath returns False, the path it produced is recorded with
                    ' zero length and the conversion ends with Ok. No later page is seeked, edited
                    ' or saved.
                    If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, 2048) Then
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                        Return Utils.RC.Ok
                    End If
                End If

                ' The macros are rebuilt for each page, so text and barcode operations see the
                ' current page number, the total page count and the output path.
                nRes = ApplyEditOperations(gpImage, dataExchange, CreateMacrosWrapper(dataExchange, sOutFile, nTotalPages, nPage), nTotalPages, nPage, bSkipRepeatedPages)
                If (nRes <> Utils.RC.Ok) Then
                    Return nRes
                End If

                ' The append flag is true only for the second and later pages of one-file mode.
                ' The first page creates the file and the rest are added to it.
                nRes = SavePage(gpImage, ss, sOutFile, bOneFile AndAlso nSaved > 0)
                If (nRes <> Utils.RC.Ok) Then
                    Return nRes
                End If
                nSaved += 1

                ' A file is listed once. In per-page mode that happens after every save; in
                ' one-file mode only after the last page, so the recorded length covers the
                ' complete file.
                If Not bOneFile OrElse nSaved = pages.Count Then
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                End If
            Next
            Return Utils.RC.Ok

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' This line is reached only through the Catch.
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Runs, in list order, every edit operation whose page range holds nPage on the current page.
    ''' A failing operation stops the page unless it ignores errors.
    ''' </summary>
    Private Function ApplyEditOperations(ByRef gpImage As IntPtr, ByRef dataExchange As ITaskProc.Convert_DataExchange, macro As Utils.MacrosWrapper,
                                         nTotalPages As Integer, nPage As Integer, bSkipRepeatedPages As Boolean) As Utils.RC
        For Each action As ITaskProc.CPerPageAction In dataExchange.EditOperationsList
            ' An operation with an empty range is never applied to any page.
            If String.IsNullOrEmpty(action.sPageRange) Then
                Continue For
            End If
            ' The range is parsed again for every page and every operation, against the document's
            ' total pages. Operation ranges therefore use source page numbers, whatever the save
            ' range or its order is.
            Dim pagesOfAction As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, action.sPageRange, False, action.nPageRangeSelection, 1, bSkipRepeatedPages)
            If IsNothing(pagesOfAction) OrElse Not pagesOfAction.Contains(nPage) Then
                Continue For
            End If

            Dim nRes As Utils.RC
            ' The match compares exact runtime types. A subclass of one of these actions falls to
            ' Case Else and yields NotImplemented.
            Select Case action.GetType()
                Case GetType(ITaskProc.CTextOnPageAnnotation)
                    nRes = Page_AddTextAnnotation(gpImage, CType(action, ITaskProc.CTextOnPageAnnotation), macro)
                Case GetType(ITaskProc.CTextOnPageWatermark)
                    nRes = Page_AddTextWatermark(gpImage, CType(action, ITaskProc.CTextOnPageWatermark), macro)
                Case GetType(ITaskProc.CImageFileOnPageWatermark)
                    nRes = Page_AddImageWatermark(gpImage, CType(action, ITaskProc.CImageFileOnPageWatermark), macro)
                Case GetType(ITaskProc.CBarcodeOnPageWatermark)
                    nRes = Page_AddBarcodeWatermark(gpImage, CType(action, ITaskProc.CBarcodeOnPageWatermark), macro, nTotalPages, nPage)
                ' Crop margins and canvas rectangle share one routine, which takes its parameters
                ' from action.tpobj rather than from the action itself.
                Case GetType(ITaskProc.CPageCropMargins), GetType(ITaskProc.CPageCanvasRectangle)
                    nRes = Page_CropSizeto(gpImage, CType(action.tpobj, TaskProcessor.Communicator.Tp_CropSizeto))
                Case GetType(ITaskProc.CPageAutoCrop)
                    nRes = Page_AutoCrop(gpImage, CType(action, ITaskProc.CPageAutoCrop))
                Case GetType(ITaskProc.CPageMirror)
                    nRes = Page_Mirror(gpImage, CType(action, ITaskProc.CPageMirror))
                Case GetType(ITaskProc.CPageGrayscale)
                    nRes = Page_Grayscale(gpImage, CType(action, ITaskProc.CPageGrayscale))
                Case GetType(ITaskProc.CPageSharpen)
                    nRes = Page_Sharpen(gpImage, CType(action, ITaskProc.CPageSharpen))
                Case GetType(ITaskProc.CPageLevels)
                    nRes = Page_Levels(gpImage, CType(action, ITaskProc.CPageLevels))
                Case GetType(ITaskProc.CPageContrast)
                    nRes = Page_Contrast(gpImage, CType(action, ITaskProc.CPageContrast))
                Case GetType(ITaskProc.CPageGamma)
                    nRes = Page_Gamma(gpImage, CType(action, ITaskProc.CPageGamma))
                Case GetType(ITaskProc.CPageBrightness)
                    nRes = Page_Brightness(gpImage, CType(action, ITaskProc.CPageBrightness))
                Case GetType(ITaskProc.CPageSmoothingNoise)
                    nRes = Page_SmoothingNoise(gpImage, CType(action, ITaskProc.CPageSmoothingNoise))
                Case GetType(ITaskProc.CPageBinaryThreshold)
                    nRes = Page_BinaryThreshold(gpImage, CType(action, ITaskProc.CPageBinaryThreshold))
                Case GetType(ITaskProc.CPageAutoRotate)
                    nRes = Page_AutoRotate(gpImage, CType(action, ITaskProc.CPageAutoRotate))
                Case GetType(ITaskProc.CPageRotate)
                    nRes = Page_Rotate(gpImage, CType(action, ITaskProc.CPageRotate))
                Case GetType(ITaskProc.CPageResize)
                    nRes = Page_Resize(gpImage, CType(action, ITaskProc.CPageResize))
                Case GetType(ITaskProc.CPagePainter)
                    nRes = Page_Painter(gpImage, CType(action, ITaskProc.CPagePainter))
                Case Else
                    nRes = Utils.RC.NotImplemented
            End Select
            ' An unknown action type also stops the page with NotImplemented, unless that action
            ' has bIgnoreAnyError set.
            If (nRes <> Utils.RC.Ok) AndAlso Not action.bIgnoreAnyError Then
                Return nRes
            End If
        Next
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Saves the current page in the format, pixel type, JPEG quality and TIFF compression of the
    ''' save settings, at the page's own resolution; bAppend adds it to an existing TIFF or GIF.
    ''' </summary>
    Private Function SavePage(gpImage As IntPtr, ss As ITaskProc.CRasterSaveSettings, sOutFile As String, bAppend As Boolean) As Utils.RC
        ' The info is read after the edits have run, so the saved resolution is that of the page
        ' as edited.
        Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo()
        Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
        If (nRes <> Utils.RC.Ok) Then
            Return nRes
        End If

        Dim fs As TaskProcessor.Communicator.FormatSaveSettings = Nothing
        Dim details As Object = Nothing
        ' Only TIFF and JPEG get a details block. For an unlisted settings type fs stays Nothing,
        ' and the pixel type is sent as 0.
        Select Case ss.GetType()
            Case GetType(ITaskProc.CTIFFSaveSettings)
                fs = CType(ss, ITaskProc.CTIFFSaveSettings).ts
                details = New GPInterfaceNET.GPInterface.TIFF_Details(CInt(CType(ss, ITaskProc.CTIFFSaveSettings).ts.Compression))
            Case GetType(ITaskProc.CJPEGSaveSettings)
                fs = CType(ss, ITaskProc.CJPEGSaveSettings).js
                details = New GPInterfaceNET.GPInterface.JPEG_Details(192) With {.quality = CType(ss, ITaskProc.CJPEGSaveSettings).js.JpegQuality}
            Case GetType(ITaskProc.CPNGSaveSettings)
                fs = CType(ss, ITaskProc.CPNGSaveSettings).ps
            Case GetType(ITaskProc.CGIFSaveSettings)
                fs = CType(ss, ITaskProc.CGIFSaveSettings).gs
            Case GetType(ITaskProc.CBMPSaveSettings)
                fs = CType(ss, ITaskProc.CBMPSaveSettings).bs
        End Select

        ' The details structure is copied into unmanaged memory that lives only for the SaveToFile
        ' call. It is freed in Finally whether the call succeeds or throws.
        Dim pDetails As IntPtr = IntPtr.Zero
        Try
            Dim data As New GPInterfaceNET.GPInterface.Data_SaveToFile(sOutFile) With {
                .pictureFormat = CULng(Resolve_GPPictureFormat(ss)),
                .pixelType = If(IsNothing(fs), 0UI, CUInt(fs.PixelType)),
                .xres = iinfo.xres,
                .yres = iinfo.yres,
                .dither = 1,
                .appendToFile = CByte(If(bAppend, 1, 0))
            }
            If Not IsNothing(details) Then
                pDetails = Marshal.AllocHGlobal(Marshal.SizeOf(details))
                ' The buffer has just been allocated, so there is no old content to release; that
                ' is why fDeleteOld is False.
                Marshal.StructureToPtr(details, pDetails, False)
                data.formatDetails = pDetails
            End If
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.SaveToFile, data, Nothing)
        Finally
            If pDetails <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pDetails)
            End If
        End Try
    End Function
#End Region

End Class
