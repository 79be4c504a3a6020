' Adapts the GP image library to the task-processor helper base class, so that images can be
' counted, converted, queried for metadata and page sizes, and built into collages. Every
' file-based entry point stores the loading settings and hands a worker function to ProcessFile.
' ProcessFile creates a GP image, registers GPCallbackAdaper for progress, sets the spool folder,
' opens the file, runs the worker and then disposes the image. The Page_* routines each turn one
' task setting object into a GP data record and send it through ProcessImage. They return the
' library's code, or FileConvertingFailed after a logged exception. Progress state lives in
' m_cbData, which is recreated for each ProcessFile call and reached from the shared callback
' through the holder kept in m_gch until Dispose.
Imports ITaskProc.CTaskProcessorHelper
Imports System.Runtime.InteropServices
Imports FCUtils

Partial Friend Class CGPHelper
    Inherits CHelperCallbackBase

#Region "Fields"
    ''' <summary>
    ''' Settings of the call in progress; each public entry point overwrites it before any work, and
    ''' GetPageSizesInternal reads SkipRepeatedPages from it.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    ''' <summary>
    ''' Log file from the global settings; every caught exception and library error message in this
    ''' class is written here.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Helper working folder, used both as the GP image spool path and as the place for the
    ''' temporary barcode PNG.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Created on the first ProcessFile call and then reused by every later call on this instance;
    ''' it is released only in Dispose.
    ''' </summary>
    Private m_gch As Utils.UnmanagedCallbackHolder(Of GPInterfaceNET.GPInterface.GPCallback) = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing
#End Region

#Region "Base Class Override"
    ''' <summary>
    ''' Page count: the worker fills dataExchange.nPages from the opened image.
    ''' </summary>
    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange,
                                                          ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function

    ''' <summary>
    ''' Conversion is the only request that gets a progress grain in ProcessFile and a copy of the
    ''' library's load error in OpenFile.
    ''' </summary>
    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange,
                                          ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' Printing is not offered by this helper, although the settings are still stored.
    ''' </summary>
    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange,
                                        ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return Utils.RC.UnsupportedFeature
    End Function

    ''' <summary>
    ''' Log path and user callback come from the global settings, so progress and errors follow the
    ''' caller's configuration.
    ''' </summary>
    Public Sub New(sHelperFolder As String, gs As ITaskProc.CGlobalSettings, pa As CPrintersAbilities)
        m_sLogFilePath = gs.m_sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_Callback = gs.Callback
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Only the callback holder is freed here; native images are released per call by CloseDoc
    ''' inside ProcessFile.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not IsNothing(m_gch) Then
            m_gch.Dispose()
        End If
    End Sub

#End Region

#Region "Internals"

    ''' <summary>
    ''' Loads sFile into the GP image, keeping the top sample when the depth varies and converting
    ''' colour profiles to sRGB, and returns the library's code unchanged on both success and
    ''' failure.
    ''' </summary>
    Private Function OpenFile(ByRef dataExchange As ITaskProc.CDataExchange, sFile As String, ByRef gpImage As IntPtr) As Utils.RC
        Try

            Dim data = New GPInterfaceNET.GPInterface.Data_LoadFromFile(sFile) With {
                .sampleDepthBehavior = GPInterfaceNET.GPLoadSampleDepthBehavior.TopSample,
                .colorProfileAction = GPInterfaceNET.GPColorProfileAction.ConvertToSRGB
            }
            ' Receives the library's result, including its lastError text.
            Dim oRes As New GPInterfaceNET.GPInterface.Data_LoadFromFile()

            'open and load document
            Dim nRes As Utils.RC = GPInterfaceNET.GPInterface.ProcessImage(gpImage,
                                                                           GPInterfaceNET.GPInterface.TaskId.LoadFromFile,
                                                                           data,
                                                                           oRes)
            ' The library message is only logged when the load failed and a message was supplied,
            ' so a successful load writes nothing.
            If (nRes <> Utils.RC.Ok) AndAlso (Not IsNothing(oRes)) AndAlso Not oRes.lastError.IsNullOrEmpty Then
                CLogging.ErrorMsgToLog(m_sLogFilePath, oRes.lastError)

                ' The GetType comparison matches only the exact Convert_DataExchange type, so
                ' page-count and metadata requests get no lastError copy.
                If (dataExchange.GetType = GetType(ITaskProc.Convert_DataExchange)) Then
                    CType(dataExchange, ITaskProc.Convert_DataExchange).lastError = oRes.lastError
                End If
            End If

            Return nRes

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        ' Reached only after an exception; a plain library failure has already returned its own
        ' code above.
        Return Utils.RC.FileLoadingFailed
    End Function

    ''' <summary>
    ''' Asks the library to dispose the image, then clears the caller's ByRef handle so the freed
    ''' pointer is not used again.
    ''' </summary>
    Private Sub CloseDoc(ByRef gpImage As IntPtr)
        Try
            GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Dispose, Nothing, Nothing)
            ' Runs only if the dispose call did not throw; after a logged exception the handle
            ' keeps its old value.
            gpImage = IntPtr.Zero
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub

    ''' <summary>
    ''' Native progress entry point; it turns one GP callback record into progress on the current
    ''' grain and forwards it to the user callback, whose answer is returned to the library. Every
    ''' missing piece of data and every exception returns True, so progress reporting on its own
    ''' never stops processing.
    ''' </summary>
    Public Shared Function GPCallbackAdaper(userData As IntPtr) As Boolean
        ' A null record from the library carries nothing to report.
        If (userData = IntPtr.Zero) Then
            Return True
        End If

        Try
            'retrieve callback definition
            Dim data = CType(Marshal.PtrToStructure(userData, GetType(GPInterfaceNET.GPInterface.Data_CallbackData)), GPInterfaceNET.GPInterface.Data_CallbackData)

            'check for INVALID callback definition
            If (data.userData = IntPtr.Zero) Then
                ' The record's userData must hold the GCHandle set up in ProcessFile; without it
                ' the owning helper cannot be found.
                Return True
            End If

            'retrieve our common data
            Dim hComData = GCHandle.FromIntPtr(data.userData)

            'cast
            Dim helper = CType(hComData.Target, CHelperCallbackBase)
            ' Or evaluates both sides, which is harmless here because helper itself is not Nothing
            ' when reached.
            If (IsNothing(helper.m_Callback) Or IsNothing(helper.m_cbData)) Then
                Return True
            End If

            'check for no grains (no progress info): NOTHING to do
            If (helper.m_cbData.grains.IsNullOrEmpty) Then
                ' Page-count and metadata calls create m_cbData without grains, so they never
                ' reach the user callback from here.
                Return True
            End If

            'retrieve the current grain:
            'IMPORTANT!!! It CAN'T BE CHANGED INSIDE THIS METHOD!!!
            Dim nGrain = helper.m_cbData.nActualGrain
            ' An out-of-range index falls back to the first grain, which exists because the empty
            ' case returned above.
            If (nGrain < 0) Or (nGrain >= helper.m_cbData.grains.Count) Then
                nGrain = 0
            End If

            'translate callback data
            Select Case data.mode
                ' Start resets the grain to 0 of 100 so that later InProgress values can be read
                ' as percentages.
                Case GPInterfaceNET.GPCallbackMode.Start
                    helper.m_cbData.ps = ITaskProc.CDataCallback.EProcStage.StartGrain

                    'set 100 because we don't know the amount of operations at the time that we executed the mode = Start
                    'This amount will be available and will be set when the mode = Complete will be received
                    helper.m_cbData.grains(nGrain).nTotal = 100
                    ' Starting from zero keeps the grain from showing the end state of an earlier
                    ' stage.
                    helper.m_cbData.grains(nGrain).nActual = 0

                ' Complete marks the grain as finished against the total of 100 set at Start.
                Case GPInterfaceNET.GPCallbackMode.Complete
                    'At this stage we already know the total operations amount so we chenges nActual = 100
                    helper.m_cbData.ps = ITaskProc.CDataCallback.EProcStage.InProcess
                    helper.m_cbData.grains(nGrain).nActual = 100 '(100% of total operations were completed)

                ' pos is a fraction of the work; a negative value only signals that the library is
                ' still running.
                Case GPInterfaceNET.GPCallbackMode.InProgress
                    If (data.pos < 0) Then
                        ' Alive with invalid progress tells the user callback that work continues
                        ' but the percentage is meaningless.
                        helper.m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
                        helper.m_cbData.grains(nGrain).bProgressIsValid = False
                    Else
                        helper.m_cbData.ps = ITaskProc.CDataCallback.EProcStage.InProcess
                        helper.m_cbData.grains(nGrain).bProgressIsValid = True
                        ' Scales the fraction to a percentage with banker's rounding: pos 0.375
                        ' gives 37.5, which becomes 38, while 0.125 gives 12.5, which becomes 12.
                        helper.m_cbData.grains(nGrain).nActual = Convert.ToInt32(data.pos * 100)
                    End If
            End Select

            ' The user's answer becomes the library's continue or stop decision.
            Return CHelperCallbackBase.CallbackHandler(helper.m_Callback, helper.m_cbData)

        Catch ex As Exception
        End Try

        ' An exception above ends up here, so the library keeps going.
        Return True 'continue document processing
    End Function

    ''' <summary>
    ''' Shared pipeline for every image request: create the image, attach the callback, set the
    ''' spool folder, open the file, run fpf and dispose the image. m_cbData is replaced on each
    ''' call, and only a conversion adds a grain, with duration 1.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        m_cbData = New ITaskProc.CDataCallback
        If (dataExchange.GetType = GetType(ITaskProc.Convert_DataExchange)) Then
            m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain With {.pid = ITaskProc.EProcID.ConvertFile,
                                                                         .duration = 1})
        End If
        ' The holder wraps the user callback and this call's m_cbData for the whole of the Using
        ' block.
        Using hDataCallback As New CDocumentCallbackHolder(m_Callback, m_cbData)


            'Create GP image first (that used like DOCUMENT object)
            Dim gpImage As IntPtr = IntPtr.Zero
            ' If creation fails there is no image yet, so the method returns without calling
            ' CloseDoc.
            Dim nRes As Utils.RC = GPInterfaceNET.GPInterface.CreateImage(gpImage)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If

            'set callback
            If (IsNothing(m_gch)) Then
                ' GPCallbackAdaper reads a GCHandle from the callback data's userData and casts
                ' its target to CHelperCallbackBase, so the parameter built here must lead back to
                ' this instance.
                m_gch = New Utils.UnmanagedCallbackHolder(Of GPInterfaceNET.GPInterface.GPCallback)(AddressOf GPCallbackAdaper, Me)
            End If

            'set callback into GP image
            Dim pData = New GPInterfaceNET.GPInterface.Data_SetCallback() With {
                .clbFun = m_gch.Callback,
                .clbParam = m_gch.Pointer
            }
            ' The callback is attached before the file is opened, so loading progress is reported
            ' as well.
            nRes = GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.SetCallback, pData, Nothing)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If

            'set spoolFilePath into GP image
            Dim pData1 = New GPInterfaceNET.GPInterface.Data_ImageSettings() With {
                .spoolFilePath = m_sHelperFolder
            }
            ' This code is overwritten by OpenFile's result next, so a settings failure does not
            ' stop the load.
            nRes = GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.ImageSettings, pData1, Nothing)

            'Open and load required document
            nRes = OpenFile(dataExchange, dataExchange.sFile, gpImage)
            ' The worker runs only on a successfully loaded image; otherwise the load code is
            ' returned.
            If (nRes = Utils.RC.Ok) Then

                'And now this DOCUMENT will be processed by passed function
                nRes = fpf(gpImage, dataExchange)
            End If
            ' The image is disposed whether loading or processing succeeded, and before the result
            ' is returned.
            CloseDoc(gpImage)

            ' Returns the worker's code, or the load code when the load failed.
            Return nRes
        End Using
    End Function

    ''' <summary>
    ''' Maps the exact save-settings type to a picture format; subclasses and any other type give
    ''' Unknown.
    ''' </summary>
    Private Function Resolve_GPPictureFormat(ByRef ss As ITaskProc.CSaveSettings) As Utils.PictureFormat
        Dim tp As System.Type = ss.GetType

        If (tp Is GetType(ITaskProc.CGIFSaveSettings)) Then
            Return Utils.PictureFormat.GIF
        ElseIf (tp Is GetType(ITaskProc.CBMPSaveSettings)) Then
            Return Utils.PictureFormat.BMP
        ElseIf (tp Is GetType(ITaskProc.CPNGSaveSettings)) Then
            Return Utils.PictureFormat.PNG
        ElseIf (tp Is GetType(ITaskProc.CJPEGSaveSettings)) Then
            Return Utils.PictureFormat.JPEG
        ElseIf (tp Is GetType(ITaskProc.CTIFFSaveSettings)) Then
            Return Utils.PictureFormat.TIFF
        End If

        Return Utils.PictureFormat.Unknown
    End Function

    ''' <summary>
    ''' Same exact-type mapping as Resolve_GPPictureFormat, but to the file-type enumeration.
    ''' </summary>
    Private Function Resolve_FileType(ByRef ss As ITaskProc.CSaveSettings) As Utils.FileType
        Dim tp As Type = ss.GetType

        If (tp Is GetType(ITaskProc.CGIFSaveSettings)) Then
            Return Utils.FileType.GIF
        ElseIf (tp Is GetType(ITaskProc.CBMPSaveSettings)) Then
            Return Utils.FileType.BMP
        ElseIf (tp Is GetType(ITaskProc.CPNGSaveSettings)) Then
            Return Utils.FileType.PNG
        ElseIf (tp Is GetType(ITaskProc.CJPEGSaveSettings)) Then
            Return Utils.FileType.JPEG
        ElseIf (tp Is GetType(ITaskProc.CTIFFSaveSettings)) Then
            Return Utils.FileType.TIFF
        End If

        Return Utils.FileType.Unknown
    End Function

    ''' <summary>
    ''' Returns the font size as a percentage of the page height for the watermark routines. When
    ''' both arguments are given the annotation's values are used. Percent sizes pass through
    ''' unchanged, points72 sizes are converted, and any other unit gives 1.0.
    ''' </summary>
    Private Function GetTextSizePercent(ByRef gpImage As IntPtr, ByRef dataTextAnno As ITaskProc.CTextOnPageAnnotation,
                                        ByRef dataTextWmrk As ITaskProc.CTextOnPageWatermark) As Double
        Dim units As ITaskProc.EUnitMeasure = If(IsNothing(dataTextAnno), dataTextWmrk.fontSizeUnit, dataTextAnno.fontSizeUnit)
        Dim fSize As Decimal = If(IsNothing(dataTextAnno), dataTextWmrk.fontSize, dataTextAnno.fontSize)

        ' Percent values need no page information.
        If (units = ITaskProc.EUnitMeasure.percents) Then
            Return fSize
        Else
            Dim iinfo = New GPInterfaceNET.GPInterface.Data_GetInfo()
            Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
            ' Without page metrics the raw size is returned as if it were a percentage; debug
            ' builds stop on the assertion.
            If (nRes <> Utils.RC.Ok) Then
                Debug.Assert(False)
                Return fSize
            End If

            Dim nVal As Integer = iinfo.height.ToInt32()
            Dim nRes2 As Single = (iinfo.xres + iinfo.yres) / 2
            ' Page height in inches uses the mean of both resolutions: 2000 px at 200 dpi is 10
            ' inches.
            Dim nSizeInInches As Single = nVal / nRes2

            If (units = ITaskProc.EUnitMeasure.points72) Then
                ' The font height in inches is divided by the page height: 36 pt is 0.5 inch,
                ' which is 5 percent of a 10-inch page.
                Return 100 * (Convert.ToDouble(fSize) / 72) / nSizeInInches
            End If
        End If

        Return 1.0
    End Function

    ''' <summary>
    ''' Builds the macro values for one output page; when the request already carries a wrapper it
    ''' is cloned, so per-page values do not change the shared one.
    ''' </summary>
    Private Function CreateMacrosWrapper(ByRef dataExchange As ITaskProc.Convert_DataExchange, dstFilepath As String, nTotalPages As Integer, nPage As Integer) As Utils.MacrosWrapper
        If IsNothing(dataExchange.mw) Then
            Return New Utils.MacrosWrapper With {
                .srcFilePages = nTotalPages,
                .srcFilePage = nPage,
                .srcFilepath = dataExchange.sFile,
                .dstFilename = IO.Path.GetFileName(dstFilepath)
            }
        Else
            Dim macros = dataExchange.mw.Clone()
            macros.srcFilePages = nTotalPages
            macros.srcFilePage = nPage
            macros.dstFilename = IO.Path.GetFileName(dstFilepath)
            ' A source path set by the caller is kept and only filled in when it is empty.
            If macros.srcFilepath.IsNullOrEmpty Then
                macros.srcFilepath = dataExchange.sFile
            End If
            Return macros
        End If
    End Function
#End Region

#Region "Internals"

    ''' <summary>
    ''' Draws the expanded annotation text through the library's watermark task. Bold is set from
    ''' weight FW_BOLD and up, italic from the font flag, and counter-clockwise rotation is sent as
    ''' a negative angle, so 30 degrees counter-clockwise becomes -30.
    ''' </summary>
    Private Function Page_AddTextAnnotation(ByRef gpImage As IntPtr, ByRef dataTextAnno As ITaskProc.CTextOnPageAnnotation,
                                            ByRef macro As Utils.MacrosWrapper) As Utils.RC
        Try
            ' An empty template is not an error: a warning is logged and the page is left
            ' unchanged.
            If (dataTextAnno.sTemplate.IsNullOrEmpty) Then
                CLogging.WarningMsgToLog(m_sLogFilePath, "GPHelper.Text of annotation is empty")
                Return Utils.RC.Ok
            End If

            ' Draw the text
            Dim data = New GPInterfaceNET.GPInterface.Data_AddWatermark(macro.Expand(dataTextAnno.sTemplate, Nothing, Nothing), Nothing) 'text, filePath
            ' The signed ARGB value is reinterpreted as the unsigned colour the library expects.
            data.textForeColor = CMath.Int2Uint(dataTextAnno.fontColor.ToArgb)
            data.fontFamily = dataTextAnno.sFontName
            ' The annotation is passed as the first argument, so its own font size and unit decide
            ' the text size.
            data.textSizePercent = GetTextSizePercent(gpImage, dataTextAnno, Nothing)
            data.bold = CByte(If(dataTextAnno.lFont.nWeight >= CLogFont.FontWeight.FW_BOLD, 1, 0))
            data.italic = CByte(If((dataTextAnno.lFont.nFlags And CLogFont.FontFlags.PDFFONT_ITALIC) = CLogFont.FontFlags.PDFFONT_ITALIC, 1, 0))
            data.underline = CByte(dataTextAnno.underline)
            data.rotationAngle = If(dataTextAnno.rotDirection = ITaskProc.ERotationDirection.Clockwise, dataTextAnno.nRotAngleGrad, -dataTextAnno.nRotAngleGrad)
            data.xpos = dataTextAnno.nHorPosition
            data.ypos = dataTextAnno.nVertPosition
            data.xOffset = CType(dataTextAnno.horOffset, Double)
            data.yOffset = CType(dataTextAnno.verOffset, Double)
            ' One flag covers both offsets: percent, or otherwise the library's default unit.
            data.offsetUnitInPercents = CByte(If(dataTextAnno.offsetSizeUnit = ITaskProc.EUnitMeasure.percents, 1, 0))
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.AddWatermark, data, Nothing)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, $"CGPImageHelper.Page_AddTextAnnotaton('{macro.srcFilepath}') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Same text drawing as Page_AddTextAnnotation, plus a background colour; image watermarks go
    ''' through a separate call, as the note below says.
    ''' </summary>
    Private Function Page_AddTextWatermark(ByRef gpImage As IntPtr, ByRef dataTextWmrk As ITaskProc.CTextOnPageWatermark,
                                           ByRef macro As Utils.MacrosWrapper) As Utils.RC
        Try
            If (dataTextWmrk.sTemplate.IsNullOrEmpty) Then
                CLogging.WarningMsgToLog(m_sLogFilePath, "GPHelper.Text of watermark is empty")
                Return Utils.RC.Ok
            End If

            'One note: YOU **CAN'T** ADD BOTH TEXT AND IMAGE WATERMARKS IN ONE GP CALL!!!

            '1) Draw the text
            Dim data = New GPInterfaceNET.GPInterface.Data_AddWatermark(macro.Expand(dataTextWmrk.sTemplate, Nothing, Nothing), Nothing) 'text, filePath
            data.textForeColor = CMath.Int2Uint(dataTextWmrk.fontColor.ToArgb)
            data.textBackColor = CMath.Int2Uint(dataTextWmrk.backColor.ToArgb)
            data.fontFamily = dataTextWmrk.sFontName
            ' Passing Nothing as the annotation makes GetTextSizePercent read the watermark's size
            ' and unit.
            data.textSizePercent = GetTextSizePercent(gpImage, Nothing, dataTextWmrk)
            data.bold = CByte(If(dataTextWmrk.lFont.nWeight >= CLogFont.FontWeight.FW_BOLD, 1, 0))
            data.italic = CByte(If((dataTextWmrk.lFont.nFlags And CLogFont.FontFlags.PDFFONT_ITALIC) = CLogFont.FontFlags.PDFFONT_ITALIC, 1, 0))
            data.underline = CByte(dataTextWmrk.underline)
            data.rotationAngle = If(dataTextWmrk.rotDirection = ITaskProc.ERotationDirection.Clockwise, dataTextWmrk.nRotAngleGrad, -dataTextWmrk.nRotAngleGrad)
            data.xpos = dataTextWmrk.nHorPosition
            data.ypos = dataTextWmrk.nVertPosition
            data.xOffset = CType(dataTextWmrk.horOffset, Double)
            data.yOffset = CType(dataTextWmrk.verOffset, Double)
            data.offsetUnitInPercents = CByte(If(dataTextWmrk.offsetSizeUnit = ITaskProc.EUnitMeasure.percents, 1, 0))
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.AddWatermark, data, Nothing)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, $"CGPImageHelper.Page_AddTextWatermark('{macro.srcFilepath}') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Adds a picture watermark, either from a file or from an in-memory buffer. An optional user
    ''' hook may adjust the settings or veto the watermark first.
    ''' </summary>
    Private Function Page_AddImageWatermark(ByRef gpImage As IntPtr, ByRef dataImageWmrk As ITaskProc.CImageFileOnPageWatermark,
                                            ByRef macro As Utils.MacrosWrapper) As Utils.RC
        ' Nullable so that Finally can tell whether a buffer was pinned at all.
        Dim io As System.Nullable(Of GCHandle) = Nothing
        Try

            'Execute user defined callback function
            If Not IsNothing(dataImageWmrk.PrepareWatermark) Then
                Dim nRes As Boolean = dataImageWmrk.PrepareWatermark(dataImageWmrk, macro)
                If Not nRes Then
                    ' A hook that returns False stops the watermark with InvalidWatermark, before
                    ' anything is drawn.
                    Return Utils.RC.InvalidWatermark
                End If
            End If

            ' The in-memory image is used only when it is both requested and present; otherwise
            ' the file path is used.
            Dim bEmbedImage As Boolean = (dataImageWmrk.embedImage AndAlso Not IsNothing(dataImageWmrk.embeddedImageData))

            ' With an embedded buffer the file path is left empty, so the library takes the image
            ' from io.
            Dim sImageFilePath As String = If(bEmbedImage, Nothing, dataImageWmrk.sImageFilePath)

            'One note: YOU **CAN'T** ADD BOTH TEXT AND IMAGE WATERMARKS IN ONE GP CALL!!!

            '3 add image watermark
            Dim data3 = New GPInterfaceNET.GPInterface.Data_AddWatermark(Nothing, sImageFilePath) With {
                .imageSizePercent = dataImageWmrk.imageSizePercentOfPageSize,
                .rotationAngle = If(dataImageWmrk.rotDirection = ITaskProc.ERotationDirection.Clockwise, dataImageWmrk.nRotAngleGrad, -dataImageWmrk.nRotAngleGrad),
                .xpos = dataImageWmrk.nHorPosition,
                .ypos = dataImageWmrk.nVertPosition,
                .xOffset = CType(dataImageWmrk.horOffset, Double),
                .yOffset = CType(dataImageWmrk.verOffset, Double),
                .offsetUnitInPercents = CByte(If(dataImageWmrk.offsetSizeUnit = ITaskProc.EUnitMeasure.percents, 1, 0)),
                .setOpacity = CByte(dataImageWmrk.setOpacity),
                .opacity = dataImageWmrk.opacity
            }
            If (bEmbedImage) Then
                ' Pinning keeps the byte array at a fixed address while native code reads it
                ' through io.buffer.
                io = GCHandle.Alloc(dataImageWmrk.embeddedImageData, GCHandleType.Pinned) 'pin the managed membuffer
                data3.io.buffer = io?.AddrOfPinnedObject()
                data3.io.bufferSize = dataImageWmrk.embeddedImageData.Length
            End If
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.AddWatermark, data3, Nothing)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_AddImageWatermark() throws an exception: '" & ex.Message & "'")
        Finally
            ' Runs on every exit, including the hook veto and exceptions, and frees only a handle
            ' that was actually allocated.
            If io?.IsAllocated Then
                io?.Free()
            End If
        End Try

        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Renders a barcode sized from the page's pixel dimensions, writes it to a temporary PNG in
    ''' the helper folder and adds that file as an image watermark. The temporary file is removed in
    ''' Finally on every exit.
    ''' </summary>
    Private Function Page_AddBarcodeWatermark(ByRef gpImage As IntPtr,
                                              ByRef dataBarcodeWmrk As ITaskProc.CBarcodeOnPageWatermark,
                                              ByRef macro As Utils.MacrosWrapper, nTotalPages As Integer, nPage As Integer) As Utils.RC


        Dim sFileName As String = Nothing
        Try

            ' Carries the source path, page number and total pages for the encoder's macro and
            ' path handling.
            Dim dpc As New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile,
                                              macro.srcFilepath, "", nPage, "", nTotalPages, "")

            'retrieve the image size (in pixels)
            Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo()
            Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If
            Dim nWidth As Integer = iinfo.width.ToInt32()
            Dim nHeight As Integer = iinfo.height.ToInt32()

            '1 - barcode image 
            Dim bc As System.Drawing.Bitmap = Nothing
            ' The barcode is sized in pixels against the page and imageSizePercentOfPageSize.
            nRes = CBarcoder.Encode(dataBarcodeWmrk.bcGenData, m_sLogFilePath, bc,
                                    nWidth, nHeight, dataBarcodeWmrk.imageSizePercentOfPageSize,
                                    macro, dpc, ITaskProc.EUnitMeasure.pixels)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If

            '2 save barcode image into a temp png file. By default we will save it in PNG format
            sFileName = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, "Barcode.png"), False, CFileTools.m_nMaxPathLen)
            ' The bitmap is disposed as soon as it has been saved, before the watermark is added.
            Using bc
                Dim iniFile = New IniFile
                iniFile.SetInt("Image", "PictureFormat", Utils.FileType.PNG, 0, Nothing)
                iniFile.SetInt("Image", "PixelType", Utils.PixelType.AutoDetect, 0, Nothing)
                ' The ini fields select PNG output and an automatically detected pixel type for
                ' the save.
                nRes = GPInterfaceNET.GPInterface.SaveToFileViaGP(bc, sFileName, iniFile, Nothing, Nothing)

                If nRes <> Utils.RC.Ok Then
                    Return nRes
                End If
            End Using

            '3 - add image watermark
            Dim data3 = New GPInterfaceNET.GPInterface.Data_AddWatermark(Nothing, sFileName) With {
                .imageSizePercent = -1,
                .rotationAngle = If(dataBarcodeWmrk.rotDirection = ITaskProc.ERotationDirection.Clockwise, dataBarcodeWmrk.nRotAngleGrad, -dataBarcodeWmrk.nRotAngleGrad),
                .xpos = dataBarcodeWmrk.nHorPosition,
                .ypos = dataBarcodeWmrk.nVertPosition,
                .xOffset = CType(dataBarcodeWmrk.horOffset, Double),
                .yOffset = CType(dataBarcodeWmrk.verOffset, Double),
                .offsetUnitInPercents = CByte(If(dataBarcodeWmrk.offsetSizeUnit = ITaskProc.EUnitMeasure.percents, 1, 0))
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.AddWatermark, data3, Nothing)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_AddBarcodeWatermark() throws an exception: '" & ex.Message & "'")
        Finally
            CFileTools.RemoveFile(sFileName)
        End Try

        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Converts the four crop values to pixels and sends a crop. In margins mode they are widths to
    ''' cut from each side; the same four pixel values are passed as x0, y0, x1 and y1 in either
    ''' mode.
    ''' </summary>
    Private Function Page_CropSizeto(ByRef gpImage As IntPtr, ByRef dataCrop As TaskProcessor.Communicator.Tp_CropSizeto) As Utils.RC
        Try
            'retrieve the image size (in pixels)
            Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo()
            Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If
            Dim nWidth As Integer = iinfo.width.ToInt32()
            Dim nHeight As Integer = iinfo.height.ToInt32()

            Dim left As Decimal = dataCrop.left
            Dim top As Decimal = dataCrop.top
            Dim right As Decimal = dataCrop.right
            Dim bottom As Decimal = dataCrop.bottom

            ' Physical units use the matching axis resolution, percent values use the image size
            ' (10 percent of a 1200 px width is 120 px), pixels pass unchanged, and any other unit
            ' is rejected.
            Select Case dataCrop.units
                Case Measurement.LengthUnit.Centimetre, Measurement.LengthUnit.Inch, Measurement.LengthUnit.Millimetre
                    left = Measurement.ConvertValue(iinfo.xres, dataCrop.units, left, Measurement.LengthUnit.Pixel)
                    top = Measurement.ConvertValue(iinfo.yres, dataCrop.units, top, Measurement.LengthUnit.Pixel)
                    right = Measurement.ConvertValue(iinfo.xres, dataCrop.units, right, Measurement.LengthUnit.Pixel)
                    bottom = Measurement.ConvertValue(iinfo.yres, dataCrop.units, bottom, Measurement.LengthUnit.Pixel)

                Case Measurement.LengthUnit.Percent
                    left = (left * nWidth) / 100
                    top = (top * nHeight) / 100
                    right = (right * nWidth) / 100
                    bottom = (bottom * nHeight) / 100

                Case Measurement.LengthUnit.Pixel

                Case Else
                    Return Utils.RC.InvalidParameter
            End Select

            If (dataCrop.marginsMode) Then
                'TP doesn't check this. I have to do it.
                If ((left + right) >= nWidth) OrElse ((top + bottom) >= nHeight) Then
                    CLogging.ErrorMsgToLog(m_sLogFilePath, $"Invalid margins value: {left},{top},{right},{bottom} px. Image size is: {nWidth} x {nHeight} px")
                    Return Utils.RC.SizeOrPositionMismatch
                End If
            End If

            '3 crop
            Dim data3 = New GPInterfaceNET.GPInterface.Data_CropSizeTo() With {
                .x1y1mode = If(dataCrop.marginsMode, GPInterfaceNET.GPCropX1Y1Behavior.Assume, GPInterfaceNET.GPCropX1Y1Behavior.Leave),
                .x0 = Convert.ToInt64(left), .y0 = Convert.ToInt64(top), .x1 = Convert.ToInt64(right), .y1 = Convert.ToInt64(bottom),
                .backgroundColor = dataCrop.backgroundColor}
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.CropSizeTo, data3, Nothing)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_CropSizeto() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Auto-crop passes the background colour and a tolerance converted to Double to the library
    ''' unchanged.
    ''' </summary>
    Private Function Page_AutoCrop(ByRef gpImage As IntPtr, ByRef dataCrop As ITaskProc.CPageAutoCrop) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_AutoCrop() With {
                .backgroundColor = dataCrop.backgroundColor,
                .tolerance = CType(dataCrop.tolerance, Double)
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.AutoCrop, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_AutoCrop() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Passes only the flip setting through to the library's mirror task.
    ''' </summary>
    Private Function Page_Mirror(ByRef gpImage As IntPtr, ByRef dataMirror As ITaskProc.CPageMirror) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Mirror() With {
                .flip = dataMirror.flip
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Mirror, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Mirror() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' The settings object is not read; a default grayscale record is always sent.
    ''' </summary>
    Private Function Page_Grayscale(ByRef gpImage As IntPtr, ByRef dataImageWmrk As ITaskProc.CPageGrayscale) As Utils.RC
        Try
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Grayscale, New GPInterfaceNET.GPInterface.Data_Grayscale(), Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Grayscale() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Radius, amount and threshold are copied across unchanged.
    ''' </summary>
    Private Function Page_Sharpen(ByRef gpImage As IntPtr, ByRef dataSharpen As ITaskProc.CPageSharpen) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Sharpen() With {
                .radius = dataSharpen.radius,
                .amount = dataSharpen.amount,
                .threshold = dataSharpen.threshold
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Sharpen, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Sharpen() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' The settings object is not read; a default levels record is always sent.
    ''' </summary>
    Private Function Page_Levels(ByRef gpImage As IntPtr, ByRef dataLevels As ITaskProc.CPageLevels) As Utils.RC
        Try
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Levels, New GPInterfaceNET.GPInterface.Data_Levels(), Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Levels() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Auto mode is sent as a byte flag, and the percentage as an Integer.
    ''' </summary>
    Private Function Page_Contrast(ByRef gpImage As IntPtr, ByRef dataContrast As ITaskProc.CPageContrast) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Contrast() With {
                .autoContrast = CByte(dataContrast.autoContrast),
                .percent = CType(dataContrast.percent, Integer)
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Contrast, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Contrast() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' The percentage is converted to an Integer for the library.
    ''' </summary>
    Private Function Page_Gamma(ByRef gpImage As IntPtr, ByRef dataGamma As ITaskProc.CPageGamma) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Gamma() With {
                .percent = CType(dataGamma.percent, Integer)
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Gamma, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Gamma() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' The percentage is converted to an Integer for the library.
    ''' </summary>
    Private Function Page_Brightness(ByRef gpImage As IntPtr, ByRef dataBrightness As ITaskProc.CPageBrightness) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Brightness() With {
                .percent = CType(dataBrightness.percent, Integer)
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Brightness, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Gamma() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' The settings object is not read; type is always sent as 0.
    ''' </summary>
    Private Function Page_SmoothingNoise(ByRef gpImage As IntPtr, ByRef dataSmoothingNoise As ITaskProc.CPageSmoothingNoise) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_SmoothingNoise() With {
                .[type] = 0
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.SmoothingNoise, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_SmoothingNoise() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' The threshold is copied across unchanged.
    ''' </summary>
    Private Function Page_BinaryThreshold(ByRef gpImage As IntPtr, ByRef dataBinaryThreshold As ITaskProc.CPageBinaryThreshold) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_BinaryThreshold() With {
                .threshold = dataBinaryThreshold.threshold
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.BinaryThreshold, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_BinaryThreshold() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Turns the page by a quarter turn when its shape does not match the requested orientation;
    ''' any orientation other than Portrait or Landscape leaves the page unchanged.
    ''' </summary>
    Private Function Page_AutoRotate(ByRef gpImage As IntPtr, ByRef dataRotate As ITaskProc.CPageAutoRotate) As Utils.RC
        Try
            'Note: 0 is not allowed
            If (dataRotate.nOrientation <> ITaskProc.EPageOrientation.Portrait) AndAlso (dataRotate.nOrientation <> ITaskProc.EPageOrientation.Landscape) Then
                Return Utils.RC.Ok
            End If

            'retrieve the image size (in pixels)
            Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo()
            Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
            If (nRes <> Utils.RC.Ok) Then
                Return nRes
            End If
            Dim nWidth As Integer = iinfo.width.ToInt32()
            Dim nHeight As Integer = iinfo.height.ToInt32()

            'Now ANGLE is what it actually should be (i.e. the resulting orientation) and not how much to rotate
            If (dataRotate.nOrientation = ITaskProc.EPageOrientation.Portrait) Then
                'rotate portrait
                If (nWidth >= nHeight) Then GoTo execute_rotate
                Return Utils.RC.Ok
            Else
                'rotate landscape
                If (nHeight < nWidth) Then Return Utils.RC.Ok
            End If

execute_rotate:

            ' 270 degrees is the same quarter turn in the other direction.
            Dim data = New GPInterfaceNET.GPInterface.Data_Rotate() With {
                .angle = If(dataRotate.bClockwiseRotation, 90, 270)
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Rotate, data, Nothing)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_AutoRotate() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Counter-clockwise angles are expressed as clockwise ones: 30 degrees counter-clockwise is
    ''' sent as 330.
    ''' </summary>
    Private Function Page_Rotate(ByRef gpImage As IntPtr, ByRef dataRotate As ITaskProc.CPageRotate) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Rotate() With {
                .angle = CType(If(dataRotate.bClockwiseRotation, dataRotate.angle, 360 - dataRotate.angle), Double),
                .interpolate = CByte(dataRotate.interpolate),
                .backgroundColor = dataRotate.backgroundColor
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Rotate, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Rotate() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    Private Function Page_Resize(ByRef gpImage As IntPtr, ByRef dataResize As ITaskProc.CPageResize) As Utils.RC
        Try
            ' tpobj must hold a Tp_Scale; any other object throws here and the call returns
            ' FileConvertingFailed.
            Return GPInterfaceNET.GPInterface.ResizeImage(gpImage, CType(dataResize.tpobj, TaskProcessor.Communicator.Tp_Scale))
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Resize() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Passes one drawing command to the library. Position and size are rounded with Floor(x +
    ''' 0.5), so 2.5 becomes 3 and -2.5 becomes -2, and the 32-bit colours are widened to 64-bit.
    ''' </summary>
    Private Function Page_Painter(ByRef gpImage As IntPtr, ByRef dataPainter As ITaskProc.CPagePainter) As Utils.RC
        Try
            Dim data = New GPInterfaceNET.GPInterface.Data_Painter() With {
                .cmd = CType(dataPainter.cmd, GPInterfaceNET.GPInterface.PainterCommand),
                .penWidth = Convert.ToDouble(dataPainter.penWidth),
                .x = Convert.ToInt32(Math.Floor(Convert.ToDouble(dataPainter.x) + 0.5)),
                .y = Convert.ToInt32(Math.Floor(Convert.ToDouble(dataPainter.y) + 0.5)),
                .width = Convert.ToInt32(Math.Floor(Convert.ToDouble(dataPainter.width) + 0.5)),
                .height = Convert.ToInt32(Math.Floor(Convert.ToDouble(dataPainter.height) + 0.5)),
                .roundRadius = Convert.ToDouble(dataPainter.roundRadius),
                .brushColor = Utils.GraphicsExtensions.RGBA32_2_RGBA64(dataPainter.brushColor),
                .penColor = Utils.GraphicsExtensions.RGBA32_2_RGBA64(dataPainter.penColor),
                .unitInPercents = CByte(If(dataPainter.units = ITaskProc.EUnitMeasure.percents, 1, 0))
            }
            Return GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.Painter, data, Nothing)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.Page_Painter() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' GIF and TIFF count as multipage outputs; PNG, JPEG and any other type do not.
    ''' </summary>
    Private Function IsSaveFrmMultipage(saveSettings As Object) As Boolean
        Dim t As System.Type = saveSettings.GetType

        If (t Is GetType(ITaskProc.CGIFSaveSettings)) OrElse (t Is GetType(ITaskProc.CTIFFSaveSettings)) Then
            Return True
        ElseIf (t Is GetType(ITaskProc.CPNGSaveSettings)) OrElse (t Is GetType(ITaskProc.CJPEGSaveSettings)) Then
            Return False 'In ITP GP wasn't used to save png\jpeg
        End If

        Return False
    End Function

    ''' <summary>
    ''' Scales 0..100 to 0..9 with banker's rounding: 100 gives 9 and 50 gives 4.5, which becomes 4.
    ''' </summary>
    Private Function PercentTo0_9(percent As Integer) As Integer
        Return CInt(percent * 9 / 100)
    End Function

    ''' <summary>
    ''' Reads the page count of the opened image into dataExchange.nPages.
    ''' </summary>
    Private Function CalculateTotalPagesQuantityInternal(ByRef gpImage As IntPtr, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' Reset first, so a failure or exception leaves the count at 0.
        dataExchange.nPages = 0

        Try

            Dim inData = New GPInterfaceNET.GPInterface.Data_GetInfo(True) With {.pageIdx = New IntPtr(-1)}
            ' Declared as Object, so pages is read by late binding from whatever the library
            ' returns.
            Dim oRes As Object = Nothing

            Dim nRes As Utils.RC = GPInterfaceNET.GPInterface.ProcessImage(gpImage,
                                                               GPInterfaceNET.GPInterface.TaskId.GetInfo,
                                                               inData, oRes)
            If (nRes = Utils.RC.Ok) Then
                Dim nPages As Integer = oRes.pages.ToInt32()
                dataExchange.nPages = nPages
            End If

            Return nRes

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        ' Reached only after an exception.
        Return Utils.RC.UndefinedError
    End Function

    ''' <summary>
    ''' Queries the library for the current page; the caller's record is sent as input and is
    ''' replaced by the result only on success.
    ''' </summary>
    Private Function GetInfo(gpImage As IntPtr, ByRef iinfo As GPInterfaceNET.GPInterface.Data_GetInfo) As Utils.RC
        Try
            Dim oRes As New GPInterfaceNET.GPInterface.Data_GetInfo()
            ' pageIdx is forced to -1 on every call, so callers cannot choose a page here;
            ' GetPageSizesInternal seeks first instead.
            iinfo.pageIdx = New IntPtr(-1)

            Dim nRes As Utils.RC = GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.GetInfo, iinfo, oRes)
            If (nRes = Utils.RC.Ok) Then
                ' On failure iinfo keeps its input values, so callers must check the code before
                ' reading sizes.
                iinfo = oRes
            End If
            Return nRes

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPImageHelper.GetInfo() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.UndefinedError
    End Function

#End Region

#Region "CollageMaker, MetadataExpacker"

    ''' <summary>
    ''' Builds a collage from the job ini rather than from an opened image, so ProcessFile is not
    ''' used.
    ''' </summary>
    Public Overloads Function CollageFilesList(ByRef dataExchange As ITaskProc.Collage_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls

        Dim nRes As Utils.RC = Utils.RC.UndefinedError
        ' Passed by reference to GenerateFilePath together with the path information.
        Dim nSkippedFiles As Integer = 2048
        Try
            Dim ss = dataExchange.SaveSettings
            Dim sExt As String = CCommon.GetFileExt(ss)
            If IsNothing(sExt) Then
                ' Save settings with no known extension cannot produce an output name.
                Return Utils.RC.UnsupportedFileType
            End If

            Dim dpc As New CPathGeneratorInfo(ss.nOverwriteExistingFile, dataExchange.sFile, sExt, 0, ss.sOutFolder, 1, "")

            Dim sOutFilePath As String = Nothing
            ' When GenerateFilePath reports False, the path it produced is listed with length 0
            ' and Ok is returned without building a collage.
            If Not CCommon.GenerateFilePath(dpc, m_sLogFilePath, dataExchange.mw, sOutFilePath, nSkippedFiles) Then
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                Return Utils.RC.Ok
            End If

            ' CollageMaker reads its output path from the Collage section of the same ini.
            dataExchange.jobIniFile.SetString("Collage", "OutFile", sOutFilePath, 0)


            nRes = (New GPInterfaceNET.CollageMaker()).Build(dataExchange.jobIniFile)

            If nRes = Utils.RC.Ok Then
                ' The output is listed with its real length only after a successful build.
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, CFileTools.GetFileLength(sOutFilePath), Nothing, dataExchange.mw.Clone, 0, Nothing))
            End If

            Return nRes
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGPHelper.CollageFileList() throws an exception: '" & ex.Message & "'")
        End Try

        ' After an exception this is UndefinedError unless the build had already set a code.
        Return nRes
    End Function

    ''' <summary>
    ''' Collects IPTC and EXIF blocks from the opened image as raw bytes.
    ''' </summary>
    Private Function GetFileMetadataInternal(ByRef gpImage As IntPtr, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "GPHelper.GetFileMetadataInternal() entry")
        Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo
        ' The readable-expansion choice is sent as input through the same record GetInfo passes to
        ' the library.
        iinfo.meta.expandBinaryToReadable = CByte(dataExchange.jobIniFile.GetBool("Query", "ExpandBinaryToReadable", False, 0))

        Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
        If (nRes <> Utils.RC.Ok) Then
            Return nRes
        End If

        Dim resList As New List(Of ITaskProc.FileMetadataBase)

        If (iinfo.meta.iptc <> IntPtr.Zero) Then
            ' The array is sized from the reported length, so a size of 0 gives an empty block.
            Dim iptc(iinfo.meta.iptcSize - 1) As Byte
            Marshal.Copy(iinfo.meta.iptc, iptc, 0, iinfo.meta.iptcSize)
            resList.Add(New ITaskProc.FileMetadataIptc With {.binaryData = iptc})
        End If

        If (iinfo.meta.exif <> IntPtr.Zero) Then
            Dim exif(iinfo.meta.exifSize - 1) As Byte
            Marshal.Copy(iinfo.meta.exif, exif, 0, iinfo.meta.exifSize)
            resList.Add(New ITaskProc.FileMetadataExif With {.binaryData = exif})
        End If

        ' The list is assigned only when at least one block was found; otherwise the previous
        ' value stays, and Ok is still returned.
        If Not resList.IsNullOrEmpty Then
            dataExchange.metadataList = resList
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Metadata is read by GetFileMetadataInternal on an image opened by ProcessFile.
    ''' </summary>
    Public Overloads Function GetFileMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange,
                                              ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetFileMetadataInternal)
    End Function

#End Region 'CollageMaker, MetadataExpacker

End Class
