' Converts DXF and DWG drawings to PDF and counts their pages, for a host that calls the public
' overrides with per-task loading settings. Each supported entry point stores those settings, then
' hands ProcessFile a worker delegate. ProcessFile sets up font lookup and progress callback data,
' opens the drawing, strips degenerate 2D polylines, runs the worker and disposes the model. For
' conversion, Export2PDF picks layouts by the configured worksheet name and writes one or several
' PDF files through MyPDFExporter. AddLayoutToPdfExporter sizes and maps each layout onto a page,
' with ReportProgress throttling liveness callbacks while a page is drawn.
Imports ITaskProc
Imports Utils
Imports WW.Cad.Base
Imports WW.Cad.Drawing
Imports WW.Cad.IO
Imports WW.Cad.Model
Imports WW.Cad.Model.Entities
Imports WW.Cad.Model.Objects
Imports WW.Cad.Model.Tables
Imports WW.Math
Imports System.Drawing.Printing
Imports System.Text
Imports Microsoft.Win32

Friend Class CCadLibHelper
    Inherits CHelperCallbackBase

    ''' <summary>
    ''' Settings of the current task; each public entry point assigns it before ProcessFile runs,
    ''' because Initialize, Export2PDF and AddLayoutToPdfExporter all read from it.
    ''' </summary>
    Private m_LoadingSettings As CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Time of the last liveness callback; ReportProgress compares against it to space callbacks at
    ''' least 1500 ms apart.
    ''' </summary>
    Private m_cbLastCall As DateTime = Now()
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' This override and the four after it report UnsupportedFeature without touching their
    ''' arguments, so only conversion and page counting do real work.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As RC
        Return RC.UnsupportedFeature
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As RC
        Return RC.UnsupportedFeature
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, ByVal ls As CLoadingSettings) As RC
        Return RC.UnsupportedFeature
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, ByVal ls As CLoadingSettings) As RC
        Return RC.UnsupportedFeature
    End Function

    Public Overrides Function SignFile(ByRef dataExchange As PDFSign_DataExchange, ByVal ls As CLoadingSettings) As RC
        Return RC.UnsupportedFeature
    End Function

    Public Overrides Sub Dispose()
    End Sub

    ''' <summary>
    ''' Takes the log path and host callback from the global settings, so every later log line and
    ''' progress report goes to the same place.
    ''' </summary>
    Public Sub New(ByVal gs As CGlobalSettings, pa As CPrintersAbilities)
        m_sLogFilePath = gs.m_sLogFilePath
        m_Callback = gs.Callback
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Disposes the model, then forces a full collection and waits for finalizers so the drawing's
    ''' memory is released before the caller continues; since the parameter is ByRef, the caller's
    ''' variable is cleared as well. Failures are only logged.
    ''' </summary>
    Private Sub CloseDoc(ByRef myModel As DxfModel)
        If Not IsNothing(myModel) Then
            Try
                myModel.Dispose()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                myModel = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CCadLibHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Owns a file stream together with the library's PDF exporter writing into it, so a Using
    ''' block can finish the PDF and close the file in one step.
    ''' </summary>
    Public Class MyPDFExporter
        Implements IDisposable

        Private m_strm As System.IO.FileStream = Nothing
        Private m_pdfExporter As WW.Cad.IO.PdfExporter = Nothing

        Public Sub New(ByVal strm As System.IO.FileStream, Optional ByVal bEmbedFonts As Boolean = True)
            m_strm = strm
            m_pdfExporter = New WW.Cad.IO.PdfExporter(m_strm) With {.EmbedFonts = bEmbedFonts}
        End Sub

        ''' <summary>
        ''' EndDocument must run before the stream is disposed so the exporter can write the end of
        ''' the PDF into a still-open stream; callers read the file length only after this has run.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_pdfExporter.EndDocument()
            m_strm.Dispose()
        End Sub

        Public Function GetExporterInstance() As WW.Cad.IO.PdfExporter
            Return m_pdfExporter
        End Function
    End Class

    ''' <summary>
    ''' Supplies Encoding.Default for every SHX big font, whatever name is passed in; each call is
    ''' logged.
    ''' </summary>
    Public Function FontEncodingResolver(str As String) As Encoding
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CCadLibHelper.FontEncodingResolver() entry")
        Return Encoding.Default
    End Function

    ''' <summary>
    ''' Clears the SHX font loaders first so lookup folders from an earlier task do not carry over,
    ''' then adds each non-empty folder from the "CAD.FontsFolders" setting. With no settings or no
    ''' folder list, only the cleared state and the encoding resolver remain.
    ''' </summary>
    Private Sub Initialize()
        DxfModel.ClearShxFontFileLoaders()
        ShxFile.BigFontEncodingResolver = New Func(Of String, Encoding)(AddressOf FontEncodingResolver)
        If Not IsNothing(m_LoadingSettings) Then
            Dim fldrs() As String = m_LoadingSettings.GetValue("CAD.FontsFolders")
            If Not IsNothing(fldrs) Then
                CLogging.SpannedMsgToLog(m_sLogFilePath, "CCadLibHelper.Initialize(): list of shx font folders:")
                For Each fld As String In fldrs
                    If Not String.IsNullOrEmpty(fld) Then
                        DxfModel.AddShxLookupDirectories(New String() {fld})
                        CLogging.SpannedMsgToLog(m_sLogFilePath, fld)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any exception from the reader is logged and turned into BadOpen, leaving myModel as Nothing;
    ''' Ok means the model was read.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef myModel As DxfModel) As RC
        myModel = Nothing
        Try
            myModel = WW.Cad.IO.CadReader.Read(sFile, True)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCadLibHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return RC.BadOpen
        End Try
        Return RC.Ok
    End Function

    ''' <summary>
    ''' Scales a size given in hundredths of an inch so its larger side is at most 20000 while
    ''' keeping the aspect ratio; sizes already within that limit are kept, because kd is never
    ''' below 1. Example: 30000 x 10000 gives kd = 1.5 and a page of 20000 x 6667. The GUID gives
    ''' each PaperSize a unique name.
    ''' </summary>
    Private Function GetPaperSize(ByVal w As Decimal, ByVal h As Decimal) As PaperSize

        Dim wInch As Decimal = w / 20000
        Dim hInch As Decimal = h / 20000
        Dim kd As Decimal = Math.Max(wInch, hInch)
        If kd < 1 Then
            'multiplication factor won't be less 1
            kd = 1
        End If

        Dim wCalculation As Decimal = w / kd
        Dim hCalculation As Decimal = h / kd

        Return New PaperSize(Guid.NewGuid.ToString(), CInt(wCalculation), CInt(hCalculation))
    End Function

    ''' <summary>
    ''' Looks for the requested kind among the default printer's paper sizes and falls back to the
    ''' first size in that list when none matches.
    ''' </summary>
    Private Function PaperKind2PaperSize(kd As PaperKind) As PaperSize
        Dim pr As PrinterSettings = New PrinterSettings
        For Each ps As PaperSize In pr.PaperSizes
            If ps.Kind = kd Then
                Return ps
            End If
        Next
        Return pr.PaperSizes(0)
    End Function

    ''' <summary>
    ''' Fits drawing extents w x h into the limit paper, turning the limit to match the drawing's
    ''' orientation. Because kd is not clamped, small drawings are scaled up as well as down.
    ''' Example: w = 800, h = 400, limit 850 x 1100 gives wLimit = 1100, hLimit = 850, ratios 0.727
    ''' and 0.47, kd = 0.727, page 1100 x 550.
    ''' </summary>
    Private Function GetPaperSize(ByVal w As Decimal, ByVal h As Decimal, paperSizeLimit As PaperSize) As PaperSize

        Dim wLimit As Decimal = Decimal.Zero
        Dim hLimit As Decimal = Decimal.Zero

        If w > h Then
            wLimit = Math.Max(paperSizeLimit.Width, paperSizeLimit.Height)
            hLimit = Math.Min(paperSizeLimit.Width, paperSizeLimit.Height)
        Else
            hLimit = Math.Max(paperSizeLimit.Width, paperSizeLimit.Height)
            wLimit = Math.Min(paperSizeLimit.Width, paperSizeLimit.Height)
        End If
        Dim wDecimation As Decimal = w / wLimit
        Dim hDecimation As Decimal = h / hLimit

        Dim kd As Decimal = Math.Max(wDecimation, hDecimation)

        Dim wCalculation As Decimal = w / kd
        Dim hCalculation As Decimal = h / kd

        Return New PaperSize(Guid.NewGuid.ToString(), CInt(wCalculation), CInt(hCalculation))
    End Function

    ''' <summary>
    ''' Draws one layout as one PDF page and returns True only when a page was drawn. False covers a
    ''' callback refusal, a skipped model view, empty or flat extents, a missing paper size or a
    ''' drawing exception, and the caller then does not count the page.
    ''' </summary>
    Private Function AddLayoutToPdfExporter(ByVal pdfExp As WW.Cad.IO.PdfExporter, ByVal cfg As GraphicsConfig, ByVal myModel As DxfModel, ByVal myModelView As DxfView, ByVal myLayout As DxfLayout) As Boolean

        If Not StartPageCallback(m_Callback, m_cbData, 1) Then
            Return False
        End If

        Dim layoutBounds As Bounds3D = Nothing
        Dim pgSize As PaperSize = Nothing
        Dim bUseView As Boolean = False
        Dim view As Matrix4D = Matrix4D.Identity
        Dim vPort As DxfVPort = Nothing

        ' No layout, or a layout that is not paper space, is drawn as model space.
        If IsNothing(myLayout) OrElse (myLayout.PaperSpace = False) Then
            ' model space
            If CBool(m_LoadingSettings.GetValue("CAD.SkipModelView")) Then
                Return False
            End If

            If Not IsNothing(myModel) AndAlso Not IsNothing(myModel.VPorts) Then
                vPort = myModel.VPorts.GetActiveVPort()
                If Not IsNothing(vPort) Then
                    ' The active viewport's transform is applied before computing bounds, so
                    ' extents and page size follow the viewed orientation rather than raw world
                    ' coordinates.
                    view = vPort.GetTransform(New Size2D(1, 1), 0, False) * view
                End If
            End If

            Dim boundsCalc As New BoundsCalculator
            boundsCalc.GetBounds(myModel, view)
            layoutBounds = boundsCalc.Bounds
            If Not layoutBounds.Initialized Then
                Return False
            End If
            ' A zero width or height would make GetPaperSize divide by zero, so such layouts are
            ' skipped.
            If (layoutBounds.Delta.X = 0) Or (layoutBounds.Delta.Y = 0) Then
                Return False
            End If

            If IsNothing(pgSize) Then
                pgSize = GetPaperSize(layoutBounds.Delta.X, layoutBounds.Delta.Y, CType(m_LoadingSettings.GetValue("CAD.PaperSizeLimit"), System.Drawing.Printing.PaperSize))
            End If

            ' A supplied model view switches page mapping to the view's own mapping transform
            ' further down.
            bUseView = (Not IsNothing(myModelView))
        Else
            ' The layout's effective plot area, not the entity extents, decides what a paper-space
            ' page shows.
            Dim plotAreaBounds2D As Bounds2D = myLayout.GetPlotAreaBounds(New Func(Of PlotArea, PlotArea)(AddressOf DxfLayout.DefaultGetEffectivePlotArea))
            If Not plotAreaBounds2D.Initialized Then
                Return False
            End If
            If (plotAreaBounds2D.Delta.X = 0) Or (plotAreaBounds2D.Delta.Y = 0) Then
                Return False
            End If

            layoutBounds = New Bounds3D

            Dim fct As Double = 1
            ' A custom scale is applied only when the standard-scale flag is off, the plot area is
            ' the whole layout and both terms are nonzero. Example: 1/2 gives fct = 0.5, so the
            ' bounds are divided by 0.5 and the extents double.
            If ((myLayout.PlotLayoutFlags And PlotLayoutFlags.UseStandardScale) = PlotLayoutFlags.None) AndAlso (myLayout.PlotArea = PlotArea.Layout) AndAlso (myLayout.CustomPrintScaleNumerator <> 0) AndAlso (myLayout.CustomPrintScaleDenominator <> 0) Then
                fct = myLayout.CustomPrintScaleNumerator / myLayout.CustomPrintScaleDenominator
            End If
            layoutBounds.Update(CType(CType(CType(plotAreaBounds2D.Min, Vector2D) / fct, Vector3D), Point3D))
            layoutBounds.Update(CType(CType(CType(plotAreaBounds2D.Max, Vector2D) / fct, Vector3D), Point3D))

            Try
                Select Case myLayout.PlotArea
                    Case PlotArea.Window, PlotArea.Layout

                        ' Paper-unit extents become hundredths of an inch: inches times 100,
                        ' millimetres times 100 / 25.4, so 254 mm gives 1000. Any other unit, or
                        ' any other plot area, leaves pgSize empty, and the limit-based size below
                        ' is used instead.
                        Select Case myLayout.PlotPaperUnits
                            Case PlotPaperUnits.Inches
                                ' inch
                                pgSize = GetPaperSize(layoutBounds.Delta.X * 100, layoutBounds.Delta.Y * 100)
                            Case PlotPaperUnits.Millimeters
                                ' mm
                                pgSize = GetPaperSize(layoutBounds.Delta.X * 100 / 25.4, layoutBounds.Delta.Y * 100 / 25.4)
                            Case Else
                                ' pixels
                        End Select
                End Select
            Catch ex As Exception
            End Try

            If IsNothing(pgSize) Then
                pgSize = GetPaperSize(layoutBounds.Delta.X, layoutBounds.Delta.Y, CType(m_LoadingSettings.GetValue("CAD.PaperSizeLimit"), System.Drawing.Printing.PaperSize))
            End If

        End If

        If IsNothing(pgSize) Then
            Return False
        End If

        ' PaperSize is in hundredths of an inch, so these values are in inches.
        Dim pageWidth As Decimal = pgSize.Width / 100
        Dim pageHeight As Decimal = pgSize.Height / 100

        Dim planScale As Double = 0
        Dim planMatrix As Matrix4D = Nothing

        ' Margins are divided by 100 and multiplied by 72 below, turning hundredths of an inch
        ' into PDF points at 72 per inch.
        Dim pm As CPageMargins = CType(m_LoadingSettings.GetValue("CAD.PageMargins"), CPageMargins)

        If bUseView Then
            ' The target rectangle is the page minus its margins, in points; planScale is NaN
            ' because this mapping has no single plot scale.
            planMatrix = myModelView.GetMappingTransform(New WW.Math.Geometry.Rectangle2D(Convert.ToDouble(pm.left) / 100.0 * 72.0, Convert.ToDouble(pm.top) / 100.0 * 72.0, (Convert.ToDouble(pageWidth) - Convert.ToDouble(pm.right) / 100.0) * 72.0, (Convert.ToDouble(pageHeight) - Convert.ToDouble(pm.bottom) / 100.0) * 72.0), False)
            planScale = Double.NaN
        Else

            ' The drawing is anchored at its horizontal centre and top edge, and that anchor is
            ' mapped to the horizontal centre of the page at the bottom-margin line, so the
            ' content is centred on the page horizontally.
            Dim center As Point3D = New Point3D(layoutBounds.Center.X, layoutBounds.Corner2.Y, 0)
            Dim page1 As Point3D = New Point3D(New Vector3D(Convert.ToDouble(pm.left) / 100.0, Convert.ToDouble(pm.top) / 100.0, 0) * 72.0)
            Dim page2 As Point3D = New Point3D(New Vector3D(Convert.ToDouble(pageWidth) - Convert.ToDouble(pm.right) / 100.0, Convert.ToDouble(pageHeight) - Convert.ToDouble(pm.bottom) / 100.0, 0) * 72.0)
            Dim pscenter As Point3D = New Point3D(New Vector3D(Convert.ToDouble(pageWidth) / 2.0, Convert.ToDouble(pageHeight) - Convert.ToDouble(pm.bottom) / 100.0, 0) * 72.0)

            ' Maps the layout bounds into the page rectangle inside the margins, keeping the two
            ' anchor points aligned.
            planMatrix = DxfUtil.GetScaleTransform(layoutBounds.Corner1, layoutBounds.Corner2, center, page1, page2, pscenter, planScale)
            If Not IsNothing(vPort) Then
                ' With a viewport transform present, the bounds were measured in view coordinates,
                ' so the view must be applied before the page mapping; the resulting scale is no
                ' longer a plain plot scale, so it is set to NaN.
                planMatrix = planMatrix * view
                planScale = Double.NaN
            End If
        End If


        Try
            ' Create a new page and draw the contents onto it using the
            ' supplied page coordinate system.
            If myLayout Is Nothing OrElse (myLayout.PaperSpace = False) Then
                ' Model space uses the overload without a layout; paper space also passes the
                ' layout and planScale so the library can place its viewports. ReportProgress lets
                ' the host cancel a long draw.
                pdfExp.DrawPage(myModel,
                   cfg, planMatrix, pgSize, AddressOf ReportProgress)
            Else
                pdfExp.DrawPage(myModel,
                   cfg, planMatrix, planScale, myLayout, Nothing, pgSize, AddressOf ReportProgress)
            End If
            Return True
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCadLibHelper.AddLayoutToPdfExporter() throws an exception: '" & ex.Message & "'")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Fires at most one Alive callback per 1500 ms of drawing; when the host handler returns False
    ''' the library is asked to cancel, and DrawPage then ends with an exception that
    ''' AddLayoutToPdfExporter logs.
    ''' </summary>
    Private Sub ReportProgress(sender As Object, e As WW.Cad.Base.ProgressEventArgs)
        If Not IsNothing(m_Callback) Then
            If ((Now() - m_cbLastCall).TotalMilliseconds >= 1500) Then
                m_cbLastCall = Now()
                m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
                If Not CHelperCallbackBase.CallbackHandler(m_Callback, m_cbData) Then
                    e.Cancel()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the font file of a system font by matching the names of values under the Windows Fonts
    ''' registry key. Returns Nothing for a null font or no match, and throws when neither registry
    ''' key exists; the key is disposed in every case.
    ''' </summary>
    Private Function GetSystemFontFileName(ByVal fnt As System.Drawing.Font) As String
        Dim res As String
        res = Nothing
        If IsNothing(fnt) Then
            Return res
        End If

        Dim FontsKey As RegistryKey = Nothing
        Try
            FontsKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Fonts", False)
            If (FontsKey Is Nothing) Then
                FontsKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Fonts", False)
                If (FontsKey Is Nothing) Then
                    Throw New Exception("Can't find font registry database.")
                End If
            End If
            Dim suffix As String = ""
            If (fnt.Bold) Then suffix = suffix + "(?: Bold)?"
            If (fnt.Italic) Then suffix = suffix + "(?: Italic)?"

            ' Allows combined entries joined by " & " and optional " Bold" or " Italic" suffixes
            ' matching the font's style. For a bold font named Arial, both "Arial Bold (TrueType)"
            ' and "Arial (TrueType)" match.
            Dim rxFontName As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("^(?:.+ & )?" & System.Text.RegularExpressions.Regex.Escape(fnt.Name) & "(?: & .+)?(?<suffix>" & suffix & ") \(TrueType\)$", System.Text.RegularExpressions.RegexOptions.Compiled)
            ' Sorting by captured suffix length, longest first, prefers the entry that really
            ' names the style: in the example, "Arial Bold (TrueType)" with suffix length 5 beats
            ' the plain entry with length 0.
            Dim FontNames = From n As String In FontsKey.GetValueNames() Select m = rxFontName.Match(n) Where m.Success Order By m.Groups("suffix").Length Descending Select m.Value
            Dim nRes As String = FontNames.FirstOrDefault
            If Not nRes Is Nothing Then
                ' The registry value holds the font's file name, which becomes the result.
                Return FontsKey.GetValue(nRes).ToString()
            End If

            Return Nothing
        Finally
            If (FontsKey IsNot Nothing) Then
                FontsKey.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the PDF output chosen by "CAD.WorksheetName" and adds each kept file to
    ''' saOutFilesList. Returns Ok when at least one page was drawn, NoErr_NothingToDo when none
    ''' was, Cancel when a grain callback refuses, and CantCreateFile after any exception in the
    ''' export block.
    ''' </summary>
    Private Function Export2PDF(ByVal myModel As DxfModel, ByVal dataExchange As Convert_DataExchange) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CCadLibHelper.Export2PDF() entry")
        If IsNothing(myModel) Then
            Return RC.NoErr_NothingToDo
        End If

        Dim defExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        Dim nPagesQuantity As Integer = 0

        Dim splitWorksheets As Object = m_LoadingSettings.GetValue("CAD.SplitWorksheets")
        Dim pps As CPDFSaveSettings = dataExchange.SaveSettings

        ' Each non-bold text style gets the file of its bold system variant; when no registry
        ' entry matches, FontFilename becomes Nothing. An exception ends the loop for the
        ' remaining styles but only logs a warning, so export continues.
        If CBool(m_LoadingSettings.GetValue("CAD.FontsToBold")) Then
            Try
                If Not IsNothing(myModel.TextStyles) Then
                    For Each style As DxfTextStyle In myModel.TextStyles
                        If ((style.FontStyle And System.Drawing.FontStyle.Bold) = 0) Then
                            ' if font not bold
                            Using fnt As New System.Drawing.Font(style.FontFamily, 1.0F, style.FontStyle Or System.Drawing.FontStyle.Bold)
                                style.FontFilename = GetSystemFontFileName(fnt)
                            End Using
                        End If
                    Next
                End If

            Catch ex As Exception
                CLogging.WarningMsgToLog(m_sLogFilePath, "CCadLibHelper.Export2PDF() throws an exception: '" & ex.Message & "'")
            End Try
        End If

        Try

            ' The shared preset is cloned so changes here do not alter the library's static
            ' configuration for later conversions.
            Dim gfxConfig As GraphicsConfig = CType(GraphicsConfig.WhiteBackgroundCorrectForBackColor.Clone(), GraphicsConfig)
            gfxConfig.DisplayLineTypeElementShapes = True
            gfxConfig.TryDrawingTextAsText = True

            If pps.bGrayScale Then
                ' Grayscale output draws every entity in black on a white background.
                gfxConfig.FixedForegroundColor = New WW.Drawing.ArgbColor(0, 0, 0)
                gfxConfig.BackColor = New WW.Drawing.ArgbColor(255, 255, 255)
            End If

            Dim defaultLineWeight As Integer = CInt(m_LoadingSettings.GetValue("CAD.DefaultLineWeight"))
            ' Zero or negative values keep the library's default line weight.
            If (defaultLineWeight > 0) Then
                gfxConfig.DefaultLineWeight = CShort(defaultLineWeight)
            End If
            ' When this setting is on, the Plot flag is set on the graphics configuration; when
            ' off, it is cleared.
            gfxConfig.Plot = CBool(m_LoadingSettings.GetValue("CAD.SkipLayersWithoutPlotEnabledFlag"))
            ' Any value other than Yes or No leaves the drawing's own header setting unchanged.
            Dim displayLineWeight As EDisplayLineWeight = CInt(m_LoadingSettings.GetValue("CAD.DisplayLineWeight"))
            Select Case displayLineWeight
                Case EDisplayLineWeight.Yes
                    myModel.Header.DisplayLineWeight = True
                Case EDisplayLineWeight.No
                    myModel.Header.DisplayLineWeight = False
            End Select

            ' Lower-casing makes the two keywords below case-insensitive; the Case Else branch
            ' rereads the setting to keep its original case.
            Dim sWorksheet As String = m_LoadingSettings.GetValue("CAD.WorksheetName").ToString.ToLower

            Select Case sWorksheet
                Case "*default*"
                    If Not StartGrainCallback(m_Callback, m_cbData, 1) Then
                        Return RC.Cancel
                    End If

                    Dim lt As DxfLayout = myModel.ActiveLayout
                    ' The model layout is used when the header says model space is shown or there
                    ' is no active layout.
                    If myModel.Header.ShowModelSpace Or IsNothing(lt) Then
                        lt = myModel.ModelLayout
                    End If
                    Dim genInfo As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, defExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim sFilePath As String = Nothing
                    ' When path generation reports False, the path is listed with zero length and
                    ' Ok is returned without drawing anything; this adds no pages.
                    If Not CCommon.GenerateFilePath(genInfo, m_sLogFilePath, dataExchange.mw, sFilePath, CFileTools.m_nMaxPathLen) Then
                        dataExchange.saOutFilesList.Add(New CFileData(sFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                        Return RC.Ok
                    End If

                    ' File.Create opens the file for writing and truncates it if it exists.
                    ' Leaving the Using block finishes the PDF and closes the file, which must
                    ' happen before GetFileLength below.
                    Using pdfExporter = New MyPDFExporter(System.IO.File.Create(sFilePath))
                        If AddLayoutToPdfExporter(pdfExporter.GetExporterInstance(), gfxConfig, myModel, Nothing, lt) Then
                            nPagesQuantity += 1
                        End If
                    End Using

                    If nPagesQuantity > 0 Then
                        dataExchange.saOutFilesList.Add(New CFileData(sFilePath, CFileTools.GetFileLength(sFilePath), Nothing, dataExchange.mw.Clone, 0, Nothing))
                    Else
                        ' A file with no drawn pages is deleted rather than listed.
                        CFileTools.RemoveFile(sFilePath)
                    End If

                Case "*all*"
                    ' The grain covers every ordered layout, model layout included.
                    If Not StartGrainCallback(m_Callback, m_cbData, myModel.OrderedLayouts.Count) Then
                        Return RC.Cancel
                    End If

                    Dim sFilePath As String
                    Dim res As RC

                    ' Split mode writes one file per layout, with the layout name passed for the
                    ' file name; otherwise all layouts go as pages into a single file.
                    If CBool(splitWorksheets) Then
                        For Each lt As DxfLayout In myModel.OrderedLayouts
                            ' res starts as UserAbort and becomes Ok only when the page is drawn,
                            ' so a failed layout leaves fileLength at 0 and its file is deleted.
                            res = RC.UserAbort
                            Dim fileLength As Integer = 0

                            Dim genInfo As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, defExt, 0, dataExchange.SaveSettings.sOutFolder, 0, lt.Name)
                            sFilePath = Nothing
                            If Not CCommon.GenerateFilePath(genInfo, m_sLogFilePath, dataExchange.mw, sFilePath, CFileTools.m_nMaxPathLen) Then
                                dataExchange.saOutFilesList.Add(New CFileData(sFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                                res = RC.Ok
                            Else

                                Using pdfExporter = New MyPDFExporter(System.IO.File.Create(sFilePath))
                                    If AddLayoutToPdfExporter(pdfExporter.GetExporterInstance(), gfxConfig, myModel, Nothing, lt) Then
                                        nPagesQuantity += 1
                                        res = RC.Ok
                                    End If
                                End Using
                                ' The length is read only after the Using block has closed the
                                ' file, so it measures the finished PDF.
                                If res = RC.Ok Then
                                    fileLength = CInt(CFileTools.GetFileLength(sFilePath))
                                End If
                                If fileLength > 0 Then
                                    dataExchange.saOutFilesList.Add(New CFileData(sFilePath, fileLength, Nothing, dataExchange.mw.Clone, 0, Nothing))
                                Else
                                    CFileTools.RemoveFile(sFilePath)
                                End If
                            End If
                        Next
                    Else

                        Dim genInfo As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, defExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                        sFilePath = Nothing
                        If Not CCommon.GenerateFilePath(genInfo, m_sLogFilePath, dataExchange.mw, sFilePath, CFileTools.m_nMaxPathLen) Then
                            dataExchange.saOutFilesList.Add(New CFileData(sFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                            Return RC.Ok
                        End If

                        ' One exporter collects every layout as a page; layouts that draw nothing
                        ' are just skipped.
                        Using pdfExporter = New MyPDFExporter(System.IO.File.Create(sFilePath))
                            For Each lt As DxfLayout In myModel.OrderedLayouts
                                If AddLayoutToPdfExporter(pdfExporter.GetExporterInstance(), gfxConfig, myModel, Nothing, lt) Then
                                    nPagesQuantity += 1
                                End If
                            Next
                        End Using
                        If nPagesQuantity > 0 Then
                            dataExchange.saOutFilesList.Add(New CFileData(sFilePath, CFileTools.GetFileLength(sFilePath), Nothing, dataExchange.mw.Clone, 0, Nothing))
                        Else
                            CFileTools.RemoveFile(sFilePath)
                        End If
                    End If
                Case Else
                    ' The name is matched without regard to case. Each layout with that name gets
                    ' its own file, and when none matches, no file is written and
                    ' NoErr_NothingToDo is returned.
                    Dim wsName As String = CType(m_LoadingSettings.GetValue("CAD.WorksheetName"), String)
                    If Not StartGrainCallback(m_Callback, m_cbData, 1) Then
                        Return RC.Cancel
                    End If
                    For Each lt As DxfLayout In myModel.OrderedLayouts
                        If String.Compare(lt.Name, wsName, True) = 0 Then
                            Dim res As RC = RC.UserAbort
                            Dim fileLength As Integer = 0

                            Dim genInfo As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, defExt, 0, dataExchange.SaveSettings.sOutFolder, 0, lt.Name)
                            Dim sFilePath As String = Nothing
                            If Not CCommon.GenerateFilePath(genInfo, m_sLogFilePath, dataExchange.mw, sFilePath, CFileTools.m_nMaxPathLen) Then
                                res = RC.Ok
                                dataExchange.saOutFilesList.Add(New CFileData(sFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                            Else

                                Using pdfExporter = New MyPDFExporter(System.IO.File.Create(sFilePath))
                                    If AddLayoutToPdfExporter(pdfExporter.GetExporterInstance(), gfxConfig, myModel, Nothing, lt) Then
                                        nPagesQuantity += 1
                                        res = RC.Ok
                                    End If
                                End Using
                                If res = RC.Ok Then
                                    fileLength = CInt(CFileTools.GetFileLength(sFilePath))
                                End If
                                If fileLength > 0 Then
                                    dataExchange.saOutFilesList.Add(New CFileData(sFilePath, fileLength, Nothing, dataExchange.mw.Clone, 0, Nothing))
                                Else
                                    CFileTools.RemoveFile(sFilePath)
                                End If
                            End If
                        End If
                    Next

            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCadLibHelper.Export2PDF() throws an exception: '" & ex.Message & "'")
            Return RC.CantCreateFile
        End Try

        If nPagesQuantity > 0 Then
            Return RC.Ok
        End If

        Return RC.NoErr_NothingToDo
    End Function

    ''' <summary>
    ''' Only save settings whose type is exactly CPDFSaveSettings are exported, since a GetType
    ''' comparison does not accept derived types; settings without a file extension, or of any other
    ''' type, yield InvalidConversion.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef myModel As DxfModel, ByRef dataExchange As ITaskProc.Convert_DataExchange) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CCadLibHelper.ConvertFileInternal() entry")

        Dim res As RC = RC.NoErr_NothingToDo
        If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
            Return RC.InvalidConversion
        End If
        If dataExchange.SaveSettings.GetType() = GetType(CPDFSaveSettings) Then
            res = Export2PDF(myModel, dataExchange)
        Else
            res = RC.InvalidConversion
        End If

        Return res
    End Function

    ''' <summary>
    ''' Every ordered layout, model layout included, counts as one page; CCommon then restricts that
    ''' count to the requested page range. Any failure leaves nPages at 0 and returns UserAbort.
    ''' </summary>
    Private Function CalculateTotalPagesQuantityInternal(ByRef myModel As DxfModel, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As RC
        dataExchange.nPages = 0
        Try
            Dim PageCount As Integer = myModel.OrderedLayouts.Count
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(PageCount, dataExchange.sPageRange, 1, False)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCadLibHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return RC.UserAbort
        End Try

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Removes top-level 2D polylines whose bounds are empty or collapse to a single point. They
    ''' are collected first and removed after the loop because the collection cannot change while it
    ''' is being enumerated. Errors only log a warning, leaving the model as far as it was changed.
    ''' </summary>
    Private Sub RemoveBrokenPOLYLINEentities(ByRef myModel As DxfModel)
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CCadLibHelper.RemoveBrokenPOLYLINEentities() entry")
        If Not IsNothing(myModel) Then
            Try
                Dim badEnts As New List(Of DxfEntity)
                For Each ent As DxfEntity In myModel.Entities
                    Dim poly As DxfPolyline2D = TryCast(ent, DxfPolyline2D)
                    If Not IsNothing(poly) Then
                        Dim bc As New BoundsCalculator
                        bc.GetBounds(myModel, poly)
                        If Not bc.Bounds.Initialized OrElse bc.Bounds.Corner1 = bc.Bounds.Corner2 Then
                            badEnts.Add(poly)
                        End If
                    End If
                Next
                For Each ent As DxfEntity In badEnts
                    myModel.Entities.Remove(ent)
                Next
            Catch ex As Exception
                CLogging.WarningMsgToLog(m_sLogFilePath, "CCadLibHelper.RemoveBrokenPOLYLINEentities() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Per-task pipeline: Initialize reads m_LoadingSettings, so callers must assign it first. A
    ''' fresh callback record with one ConvertFile grain is created for each file, and the model is
    ''' closed whether or not opening or the worker succeeded.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CCadLibHelper.ProcessFile() entry")

        Initialize()

        m_cbData = New CDataCallback
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.ConvertFile, .duration = 1})

        ' The holder lives for the whole document so its callback state covers opening, cleanup
        ' and the worker.
        Using docCallbackHolder As New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)
            Dim myModel As DxfModel = Nothing
            Dim res As RC = OpenFile(dataExchange.sFile, myModel)
            If res = RC.Ok Then
                ' Cleanup runs before the worker, so page counts and exports both see the model
                ' without degenerate polylines.
                RemoveBrokenPOLYLINEentities(myModel)
                res = fpf(myModel, dataExchange)
            End If
            CloseDoc(myModel)
            Return res
        End Using
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function

    ''' <summary>
    ''' Stores the settings for consistency with the other entry points, but printing is not
    ''' supported.
    ''' </summary>
    Public Overrides Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As RC
        m_LoadingSettings = ls

        Return RC.UnsupportedFeature
    End Function

    ''' <summary>
    ''' Declares DXF and DWG as the only sources and PDF as the only target for document info and
    ''' conversion, with page counting as the only info mode; every other procedure is reported as
    ''' unsupported.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As CLoadingSettings) As RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Dxf, ITaskProc.EFileType.Dwg}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return RC.Ok
            Case Else
                Return RC.UnsupportedFeature
        End Select
    End Function

End Class
