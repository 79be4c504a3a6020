' Prepares and renders print jobs by holding per-job state that derived printers share: the source
' page size, the printer page size and hard margins, and the list of pages to print. Before
' printing, FillCustomTrayIDForPages and FillCustomColorModeForPages expand per-range tray and
' color rules into per-page maps. InitPageSettings, run for each page, reads those maps and sets
' the paper size, orientation, tray and color, then stores the printer's page size and hard
' margins. GetPagePrintingGeometry reads that stored state to place and rotate the page.
' Watermarks are drawn through GDI+, and text watermarks are turned into bitmaps first so they
' share the image path. DocumentToCollage can replace the document with a new PDF that puts
' several source pages on each sheet, and it also rebuilds m_PRNpagesList.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports ITaskProc
Imports Patagames.Pdf
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net
Imports GPInterfaceNET.GPInterface

''' <summary>
''' Instance methods read m_PrintSettings and m_PrintersAbilities without checking them first, so a
''' derived class has to assign both before it calls any of them.
''' </summary>
Public MustInherit Class CPrintingBase
    Inherits CHelperCallbackBase
    ''' <summary>
    ''' DocumentToCollage uses this value and m_sOutFileExt as macro inputs when it renders the
    ''' per-thumbnail label text.
    ''' </summary>
    Public m_sSrcFilePath As String = ""
    Public m_sOutFileExt As String = ""
    Public m_PrintSettings As CPrintSettings = Nothing
    ''' <summary>
    ''' Holds 1-based page numbers of the source document, in print order. DocumentToCollage reads
    ''' it one entry per collage cell and then replaces it with every page of the new collage
    ''' document.
    ''' </summary>
    Public m_PRNpagesList As List(Of Integer) = Nothing
    Public m_PRN_nActualPagesListPos As Integer = 0
    Public m_PRN_nActualPageNum As Integer = 0
    Public m_PRN_nTotalPageNum As Integer = 0
    ''' <summary>
    ''' Source page size. InitPageSettings uses it for automatic paper matching and for AsInDocument
    ''' orientation, and GetPagePrintingGeometry passes it to the page metrics calculation.
    ''' </summary>
    Public m_fSrcPageWidth As Decimal = 0
    Public m_fSrcPageHeight As Decimal = 0
    ''' <summary>
    ''' Printer page size and the four hard margins. InitPageSettings fills them already swapped for
    ''' the chosen orientation, and GetPagePrintingGeometry reads them back from the instance it is
    ''' given.
    ''' </summary>
    Public m_fPrnPageWidth As Decimal = 0
    Public m_fPrnPageHeight As Decimal = 0
    Public m_fHardMarginXLeft As Decimal = 0
    Public m_fHardMarginXRight As Decimal = 0
    Public m_fHardMarginYTop As Decimal = 0
    Public m_fHardMarginYBottom As Decimal = 0
    Public m_PRN_nProcessedPagesCounter As Integer = 0

    ''' <summary>
    ''' Maps a 1-based page number to a tray ID. When page ranges overlap, the first rule added for
    ''' a page wins, because a duplicate Add throws and the exception is ignored.
    ''' </summary>
    Private m_CustomTrayIDForPages As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps a 1-based page number to a color mode. Pages with no entry fall back to the job-wide
    ''' color mode in InitPageSettings.
    ''' </summary>
    Private m_CustomColorModeForPages As Dictionary(Of Integer, EPrinterColorMode) = New Dictionary(Of Integer, EPrinterColorMode)
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Returns Nothing unless the watermark has a positive font size, a font name and a template.
    ''' The caller owns the returned Font and has to dispose it.
    ''' </summary>
    Public Shared Function GetPNFont(ptw As CTextOnPageWatermarkBase, outRect As RectangleF) As System.Drawing.Font
        If IsNothing(ptw) Then Return Nothing
        If ptw.fontSize > 0 And (Not String.IsNullOrEmpty(ptw.sFontName)) And (Not String.IsNullOrEmpty(ptw.sTemplate)) Then
            Dim fSize As Decimal = ptw.fontSize
            Select Case ptw.fontSizeUnit
                ' A percent size is turned into an absolute size relative to outRect. Any other
                ' unit uses fontSize as it stands.
                Case EUnitMeasure.percents
                    fSize = CCommon.GetSizeFromPercentOfPageSize(ptw.fontSize, outRect.Width, outRect.Height)
            End Select
            Dim lfstyle As FontStyle = FontStyle.Regular
            If Not IsNothing(ptw.lFont) Then
                ' Regular is zero and Bold, Italic and Underline are distinct bits, each added at
                ' most once, so adding them here gives the same result as combining them with Or.
                lfstyle += If(ptw.lFont.nWeight > CLogFont.FontWeight.FW_MEDIUM, FontStyle.Bold, 0) + If((ptw.lFont.nFlags And CLogFont.FontFlags.PDFFONT_ITALIC) <> 0, FontStyle.Italic, 0)
            End If
            lfstyle += If(ptw.underline, FontStyle.Underline, 0)
            Return New System.Drawing.Font(ptw.sFontName, fSize, lfstyle)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws two 21-unit marks at each of the four corners, eight lines in all, each starting 9
    ''' units outside the rectangle along its edge lines. At the top-left corner, for example, the
    ''' horizontal mark runs from X-30 to X-9 at height Y. Units are whatever page unit g currently
    ''' uses.
    ''' </summary>
    Public Shared Sub DrawCutMarks(g As Graphics, p As Pen, outRect As RectangleF)
        g.DrawLine(p, outRect.X - 9 - 21, outRect.Y, outRect.X - 9, outRect.Y)
        g.DrawLine(p, outRect.X - 9 - 21, outRect.Y + outRect.Height, outRect.X - 9, outRect.Y + outRect.Height)
        g.DrawLine(p, outRect.X + outRect.Width + 9 + 21, outRect.Y, outRect.X + outRect.Width + 9, outRect.Y)
        g.DrawLine(p, outRect.X + outRect.Width + 9 + 21, outRect.Y + outRect.Height, outRect.X + outRect.Width + 9, outRect.Y + outRect.Height)

        ' These four lines are the vertical marks, placed above and below the top and bottom
        ' corners.
        g.DrawLine(p, outRect.X, outRect.Y - 9 - 21, outRect.X, outRect.Y - 9)
        g.DrawLine(p, outRect.X, outRect.Y + outRect.Height + 9 + 21, outRect.X, outRect.Y + outRect.Height + 9)
        g.DrawLine(p, outRect.X + outRect.Width, outRect.Y - 9 - 21, outRect.X + outRect.Width, outRect.Y - 9)
        g.DrawLine(p, outRect.X + outRect.Width, outRect.Y + outRect.Height + 9 + 21, outRect.X + outRect.Width, outRect.Y + outRect.Height + 9)
    End Sub

    ''' <summary>
    ''' Draws only the watermarks whose bZOrderForeground equals bZOrderForegroundOunly, so
    ''' background and foreground watermarks can be drawn in separate passes around the page
    ''' content. Each watermark is checked against its own page range for nTotalPages.
    ''' </summary>
    Public Shared Sub DrawInPrintWatermarks(gr As Graphics, nPage As Integer, nTotalPages As Integer, sDocName As String, printInWatermarks As List(Of CPerPageWatermark), outPageRect As RectangleF, mw As Utils.MacrosWrapper, hardMargins As CPageMargins, bZOrderForegroundOunly As Boolean, sLogFilePath As String)
        If Not IsNothing(printInWatermarks) AndAlso printInWatermarks.Count >= 1 Then
            For Each printInWatermark As CPerPageWatermark In printInWatermarks
                If printInWatermark.bZOrderForeground = bZOrderForegroundOunly Then
                    ' Ranges are resolved with a start of 1, so nPage has to be a 1-based page
                    ' number for Contains to match.
                    Dim pagelist As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, printInWatermark.sPageRange, False, printInWatermark.nPageRangeSelection, 1, True)
                    If Not IsNothing(pagelist) AndAlso pagelist.Any AndAlso pagelist.Contains(nPage) Then
                        Dim pageRect As RectangleF = New RectangleF(New PointF(outPageRect.Location.X, outPageRect.Location.Y), New SizeF(outPageRect.Width, outPageRect.Height))
                        ' This widens the rectangle outward by the hard margins, so the watermark
                        ' is placed relative to the whole sheet instead of the printable area. For
                        ' example, (0,0,500,700) with 12 on every side becomes (-12,-12,524,724).
                        If printInWatermark.bIgnoreHardMarginsOnPage And (Not IsNothing(hardMargins)) Then
                            pageRect = New RectangleF(New PointF(outPageRect.Left - hardMargins.left, outPageRect.Top - hardMargins.top), New SizeF(outPageRect.Width + hardMargins.left + hardMargins.right, outPageRect.Height + hardMargins.top + hardMargins.bottom))
                        End If
                        ' A counter-clockwise angle becomes its clockwise equivalent, so 30
                        ' counter-clockwise becomes 330.
                        Dim rotAngle As Integer = If(printInWatermark.rotDirection = ERotationDirection.Clockwise, printInWatermark.nRotAngleGrad, 360 - printInWatermark.nRotAngleGrad)

                        ' Matching is on the exact runtime type, so an object of any other class,
                        ' including a subclass of these three, is skipped.
                        Select Case printInWatermark.GetType
                            Case GetType(CTextOnPageWatermark)
                                DrawTextWatermark(gr, nPage, nTotalPages, sDocName, printInWatermark, pageRect, mw, hardMargins, rotAngle)
                            Case GetType(CImageFileOnPageWatermark)
                                Dim printInImageWatermark As CImageFileOnPageWatermark = printInWatermark
                                ' PrepareWatermark is an optional hook. When it is set and returns
                                ' False, this image watermark is not drawn on the page.
                                If IsNothing(printInImageWatermark.PrepareWatermark) OrElse printInImageWatermark.PrepareWatermark(printInImageWatermark, mw) Then
                                    Dim gdiImgStamp As Bitmap = Nothing
                                    ' Embedded image data is used only when embedding is enabled
                                    ' and the data exists. Otherwise the file path is taken from a
                                    ' template expanded with the page and document macros.
                                    Dim bEmbedded As Boolean = (printInImageWatermark.embedImage AndAlso Not IsNothing(printInImageWatermark.embeddedImageData))
                                    Dim gpi As CPathGeneratorInfo = New CPathGeneratorInfo(ExistingFileActions.CreateNewFile, sDocName, "", nPage, "", nTotalPages, "")
                                    Dim sImageFilePath As String = If(bEmbedded, Nothing, CCommon.RenderWatermarkString(printInImageWatermark.sImageFilePath, gpi, Nothing, mw))
                                    ' Opacity is passed to the loader, so any transparency is
                                    ' applied while the bitmap is built, not while it is drawn.
                                    Dim res As GPResults = LoadImageViaGP(gdiImgStamp, sImageFilePath, printInImageWatermark.embeddedImageData, printInImageWatermark.setOpacity, printInImageWatermark.opacity, Nothing, Nothing)
                                    If res = GPResults.rcOK Then
                                        DrawImageWatermark(gr, nPage, nTotalPages, printInImageWatermark, pageRect, hardMargins, rotAngle, gdiImgStamp)
                                    End If
                                    ' The bitmap is disposed whenever one was produced, even if
                                    ' loading returned an error code.
                                    If Not IsNothing(gdiImgStamp) Then
                                        gdiImgStamp.Dispose()
                                    End If
                                End If
                            Case GetType(CBarcodeOnPageWatermark)
                                Dim printInBarCodedWatermark As CBarcodeOnPageWatermark = printInWatermark
                                Dim gdiImgStamp As Bitmap = Nothing
                                Dim gpi As CPathGeneratorInfo = New CPathGeneratorInfo(ExistingFileActions.CreateNewFile, sDocName, "", nPage, "", nTotalPages, "")
                                ' The barcode bitmap is generated at a size relative to pageRect,
                                ' using the watermark's percent-of-page setting.
                                Dim res As Utils.RC = CBarcoder.Encode(printInBarCodedWatermark.bcGenData, Nothing, gdiImgStamp, pageRect.Width, pageRect.Height, printInBarCodedWatermark.imageSizePercentOfPageSize, mw, gpi, EUnitMeasure.points100)

                                If res = Utils.RC.Ok Then
                                    DrawImageWatermark(gr, nPage, nTotalPages, printInBarCodedWatermark, pageRect, hardMargins, rotAngle, gdiImgStamp)
                                End If
                                If Not IsNothing(gdiImgStamp) Then
                                    gdiImgStamp.Dispose()
                                End If
                        End Select
                    End If
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Computes the center point (x, y) of a rotated watermark of size sz inside outRect. An
    ''' approximate rotated extent is clamped to at least the smaller side of the image, and the
    ''' center is set half that extent in from the aligned edge. The offset is then added, as a
    ''' percent of outRect when offsetSizeUnit is percents. The misleadingly named pageWidth is the
    ''' vertical extent and pageHeight is the horizontal extent. If an alignment value matches no
    ''' case, x or y keeps the value the caller passed in.
    ''' </summary>
    Public Shared Sub CalcWatermarkPosition(outRect As RectangleF, sz As SizeF, nRotAngle As Integer, _
                                             nHorPosition As EHAlign, _
                                             nVertPosition As EVAlign, _
                                             nHorOffset As Integer, _
                                             nVerOffset As Integer, _
                                             offsetSizeUnit As EUnitMeasure, _
                                             ByRef x As Integer, _
                                             ByRef y As Integer)

        Dim nMinAdditionalOffset As Double = 0
        Select Case nRotAngle
            Case 90, 270
            Case Else
                ' This equals |h·tan(angle)|, the extra run that the image height adds along a
                ' slanted edge. At 0 or 180 degrees the tangent of ±90 degrees is huge, so the
                ' result is effectively zero.
                Dim nMaxStraightAdditionalOffset As Double = sz.Height / Math.Tan(CCommon.Gradus2Radian(90 - nRotAngle))
                nMinAdditionalOffset = Math.Abs(nMaxStraightAdditionalOffset)
        End Select

        Dim pageWidth As Double = Math.Abs(2 * (sz.Width / 2.0F + nMinAdditionalOffset) * Math.Sin(CCommon.Gradus2Radian(nRotAngle)))
        Dim pageHeight As Double = Math.Abs(2 * (sz.Width / 2.0F + nMinAdditionalOffset) * Math.Cos(CCommon.Gradus2Radian(nRotAngle)))

        Dim minImgSize As Single = Math.Min(sz.Width, sz.Height)
        ' Worked case: at 0 degrees with an image of 200×50, the vertical extent is about 0 and is
        ' clamped to 50, and the horizontal extent is 200. Top-left alignment therefore gives a
        ' center at (left+100, top+25).
        pageWidth = Math.Max(pageWidth, minImgSize)
        pageHeight = Math.Max(pageHeight, minImgSize)

        Select Case nHorPosition
            Case EHAlign.Left
                x = outRect.Left + pageHeight / 2.0!
            Case EHAlign.Center
                x = outRect.Left + outRect.Width / 2.0!
            Case EHAlign.Right
                x = outRect.Left + outRect.Width - pageHeight / 2.0!
        End Select
        Select Case nVertPosition
            Case EVAlign.Top
                y = outRect.Top + pageWidth / 2.0!
            Case EVAlign.Center
                y = outRect.Top + outRect.Height / 2.0!
            Case EVAlign.Bottom
                y = outRect.Top + outRect.Height - pageWidth / 2.0!
        End Select

        Select Case offsetSizeUnit
            Case EUnitMeasure.percents
                ' The percent is taken of the rectangle's size and then rounded to an Integer. For
                ' example, width 600 and an offset of 10 gives 60.
                nHorOffset = outRect.Width * nHorOffset / 100.0
                nVerOffset = outRect.Height * nVerOffset / 100.0
        End Select

        x = x + nHorOffset
        y = y + nVerOffset
    End Sub

    ''' <summary>
    ''' Sizes the bitmap in points from its pixel size and resolution, then draws it rotated around
    ''' its own center at the point that CalcWatermarkPosition returns. Any exception, for example
    ''' from a missing bitmap, ends drawing of this watermark without reaching the caller.
    ''' </summary>
    Public Shared Sub DrawImageWatermark(gr As Graphics, _
                                         nPage As Integer, nTotalPages As Integer, _
                                         piw As CImageOnPageWatermarkBase, _
                                         outPageRect As RectangleF, _
                                         hardMargins As CPageMargins, _
                                         nWatermarkRotAngle As Integer, _
                                         gdiImgStamp As Bitmap)
        If IsNothing(piw) Then
            Return
        End If
        Try
            Dim nImgStampWidthInitialPts As New SizeF(CCommon.Pixels2Points(gdiImgStamp.Size.Width, gdiImgStamp.HorizontalResolution), CCommon.Pixels2Points(gdiImgStamp.Size.Height, gdiImgStamp.VerticalResolution))
            Dim nImgStampSizePts As New SizeF
            ' A negative percent means actual size. Otherwise the image is fitted inside that
            ' percent of the page with its aspect ratio kept.
            If piw.imageSizePercentOfPageSize < 0 Then
                'scale=-1. -This means: actual size
                nImgStampSizePts = nImgStampWidthInitialPts
            Else
                Dim nImgStampTargetWidth As Single = outPageRect.Width * piw.imageSizePercentOfPageSize / 100.0F
                Dim nImgStampTargetHeight As Single = outPageRect.Height * piw.imageSizePercentOfPageSize / 100.0F
                ' For a 600×800 page at 50%, the target box is 300×400. A 200×100 pt image then
                ' gets scale min(1.5, 4) = 1.5 and becomes 300×150.
                Dim nImgStampTargetScale As Single = Math.Min(nImgStampTargetWidth / nImgStampWidthInitialPts.Width, nImgStampTargetHeight / nImgStampWidthInitialPts.Height)
                nImgStampSizePts = New SizeF(nImgStampWidthInitialPts.Width * nImgStampTargetScale, nImgStampWidthInitialPts.Height * nImgStampTargetScale)
            End If
            Dim x As Integer = 0
            Dim y As Integer = 0
            CalcWatermarkPosition(outPageRect, nImgStampSizePts, nWatermarkRotAngle, _
                                  piw.nHorPosition, _
                                  piw.nVertPosition, _
                                  piw.horOffset, _
                                  piw.verOffset, _
                                  piw.offsetSizeUnit, _
                                  x, y)
            ' With Append order, the image is rotated about the origin first, then moved to (x,
            ' y), then passed through the transform that was already active. Drawing it centered
            ' on the origin therefore rotates it about its own middle. The saved state is restored
            ' afterward so the caller's transform is left unchanged.
            Dim st As GraphicsState = gr.Save()
            Dim m2 As Matrix = gr.Transform.Clone()
            gr.ResetTransform()
            gr.RotateTransform(nWatermarkRotAngle, MatrixOrder.Append)

            gr.TranslateTransform(x, y, MatrixOrder.Append)
            gr.MultiplyTransform(m2, MatrixOrder.Append)
            gr.DrawImage(gdiImgStamp, -nImgStampSizePts.Width / 2.0F, -nImgStampSizePts.Height / 2.0F, nImgStampSizePts.Width, nImgStampSizePts.Height)
            gr.Restore(st)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The measured text size is treated as points and turned into pixels at gr0's DPI. The bitmap
    ''' is created from gr0 so that it takes gr0's resolution. The caller owns the returned bitmap.
    ''' </summary>
    Public Shared Function Text2Bitmap(gr0 As Graphics, sLabelText As String, fnt As Font, fontColor As Color, backColor As Color) As Bitmap
        Dim myStringFormat As New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Near}
        Dim origin As New System.Drawing.PointF(0, 0F)
        Dim rText As SizeF = gr0.MeasureString(sLabelText, fnt, origin, myStringFormat)
        Dim gdiImgStamp As New Bitmap(CInt(CCommon.Points2Pixels(rText.Width, gr0.DpiX)), CInt(CCommon.Points2Pixels(rText.Height, gr0.DpiY)), gr0)
        Using g As Graphics = Graphics.FromImage(gdiImgStamp), backBrush As New SolidBrush(backColor), fontBrush As New SolidBrush(fontColor)
            g.FillRectangle(backBrush, New RectangleF(origin, rText))
            g.DrawString(sLabelText, fnt, fontBrush, origin, myStringFormat)
        End Using
        myStringFormat.Dispose()
        Return gdiImgStamp
    End Function

    ''' <summary>
    ''' Expands the template with macros, wraps it to the page edge that runs along the text
    ''' direction, and renders it to a bitmap. It then hands that bitmap to DrawImageWatermark as a
    ''' synthetic image watermark at actual size, so text and images share one positioning path.
    ''' </summary>
    Public Shared Sub DrawTextWatermark(gr As Graphics, nPage As Integer, nTotalPages As Integer, sDocName As String, ptw As CTextOnPageWatermarkBase, _
                                        outRect As RectangleF, mw As Utils.MacrosWrapper, hardMargins As CPageMargins, nRotAngle As Integer)

        If ptw.fontSize <= 0 Or String.IsNullOrEmpty(ptw.sTemplate) Then
            Return
        Else
            Dim gpi As New CPathGeneratorInfo(ExistingFileActions.CreateNewFile, sDocName, "", nPage, "", nTotalPages, "")
            Dim sImageText As String = CCommon.RenderWatermarkString(ptw.sTemplate, gpi, Nothing, mw)
            Using lfnt As Font = GetPNFont(ptw, outRect)
                If IsNothing(lfnt) Then
                    Return
                End If
                Dim outpagerect As New RectangleF(New System.Drawing.PointF(outRect.X, outRect.Y), New SizeF(outRect.Width, outRect.Height))
                ' At 0 and 180 degrees the text runs across the page width. At any other angle the
                ' page height is used as the wrap limit.
                Dim longestWatermarkEdge As Decimal = CDec(If(nRotAngle = 0 Or nRotAngle = 180, outpagerect.Width, outpagerect.Height))
                Dim aWatermarkText As List(Of String) = CTEXTHelper.Text2List(sImageText, longestWatermarkEdge, True, lfnt, lfnt.Height, gr)
                If IsNothing(aWatermarkText) Then
                    Return
                Else
                    ' The wrapped lines are joined back together with a line break after each one,
                    ' so that DrawString reproduces the wrapping.
                    sImageText = ""
                    For Each sLine As String In aWatermarkText
                        sImageText = sImageText & sLine & vbNewLine
                    Next
                End If
                Using gdiImgStamp As Bitmap = Text2Bitmap(gr, sImageText, lfnt, ptw.fontColor, ptw.backColor)
                    If IsNothing(gdiImgStamp) Then
                        Return
                    End If
                    ' A percent of -1 keeps the text bitmap at its rendered size. Only the
                    ' position and offset fields are copied from the text watermark.
                    Dim piw As CImageFileOnPageWatermark = New CImageFileOnPageWatermark(Nothing) With {.imageSizePercentOfPageSize = -1, .nHorPosition = ptw.nHorPosition, .nVertPosition = ptw.nVertPosition, _
                                                                .horOffset = ptw.horOffset, .verOffset = ptw.verOffset, .offsetSizeUnit = ptw.offsetSizeUnit}

                    DrawImageWatermark(gr, nPage, nTotalPages, piw, outRect, hardMargins, nRotAngle, gdiImgStamp)
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Starts from the job-wide tray ID. A page with no entry in the map raises a lookup exception
    ''' here, which is caught and leaves the default tray in use.
    ''' </summary>
    Private Function GetPaperSource(nPageNo As Integer, sLogFilePath As String) As PaperSource
        Dim nTrayID As Integer = m_PrintSettings.nSourceTrayID
        If m_CustomTrayIDForPages.Any Then
            Try
                nTrayID = m_CustomTrayIDForPages(nPageNo)
            Catch ex As Exception
            End Try
        End If
        Dim ps As PaperSource
        ps = m_PrintersAbilities.GetPaperSource(m_PrintSettings.sPrinterName, nTrayID)
        CLogging.SpannedMsgToLog(sLogFilePath, "GetPaperSource() returns: " & If(IsNothing(ps), Nothing, ps.ToString))
        Return ps
    End Function

    ''' <summary>
    ''' Returns Unknown when the page has no override, which makes InitPageSettings fall back to the
    ''' job-wide color mode.
    ''' </summary>
    Private Function GetPaperColor(nPageNo As Integer, sLogFilePath As String) As EPrinterColorMode
        Dim nColorMode As EPrinterColorMode = EPrinterColorMode.Unknown
        If m_CustomColorModeForPages.Any AndAlso m_CustomColorModeForPages.TryGetValue(nPageNo, nColorMode) Then
            Return nColorMode
        End If
        Return EPrinterColorMode.Unknown
    End Function

    ''' <summary>
    ''' Expands each page-range rule into individual page numbers for nTotalPages and records the
    ''' tray ID for each one. Call it before InitPageSettings, because the tray is set only when
    ''' this map is not empty. For example, rules "1-2"→3 then "2-4"→5 give 1→3, 2→3, 3→5 and 4→5,
    ''' since the first rule to claim a page keeps it.
    ''' </summary>
    Public Sub FillCustomTrayIDForPages(nTotalPages As Integer, bSkipRepeatedPages As Boolean)
        m_CustomTrayIDForPages.Clear()
        If m_PrintSettings.TrayIDForPages.Any Then
            For Each kvp As KeyValuePair(Of String, Integer) In m_PrintSettings.TrayIDForPages
                Dim sPageRange As String = kvp.Key
                Dim nTrayID As Integer = kvp.Value
                Dim pages As New CRangesCollection
                pages.Add(CCommon.GetAdoptedPageRange(sPageRange, nTotalPages, 1, bSkipRepeatedPages))
                Dim nItemsQuantity As Integer = pages.GetItemsQuantity()
                Dim aFlatPagesList As New List(Of Integer)
                For i As Integer = 0 To nItemsQuantity - 1
                    CCommon.AddRangeToList(pages.GeItem(i), aFlatPagesList)
                Next
                For Each pgNo As Integer In aFlatPagesList
                    Try
                        ' A duplicate page makes Add throw. The exception is ignored, so the
                        ' earlier mapping stays.
                        m_CustomTrayIDForPages.Add(pgNo, nTrayID)
                    Catch ex As Exception

                    End Try
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the per-page color mode map in the same way as the tray map: ranges are expanded to
    ''' pages, and the first rule that claims a page wins.
    ''' </summary>
    Public Sub FillCustomColorModeForPages(nTotalPages As Integer, bSkipRepeatedPages As Boolean)
        m_CustomColorModeForPages.Clear()
        If m_PrintSettings.ColorModeForPages.Any Then
            For Each kvp As KeyValuePair(Of String, EPrinterColorMode) In m_PrintSettings.ColorModeForPages
                Dim sPageRange As String = kvp.Key
                Dim nColorMode As EPrinterColorMode = kvp.Value
                Dim pages As New CRangesCollection
                pages.Add(CCommon.GetAdoptedPageRange(sPageRange, nTotalPages, 1, bSkipRepeatedPages))
                Dim nItemsQuantity As Integer = pages.GetItemsQuantity()
                Dim aFlatPagesList As New List(Of Integer)
                For i As Integer = 0 To nItemsQuantity - 1
                    CCommon.AddRangeToList(pages.GeItem(i), aFlatPagesList)
                Next
                For Each pgNo As Integer In aFlatPagesList
                    Try
                        m_CustomColorModeForPages.Add(pgNo, nColorMode)
                    Catch ex As Exception

                    End Try
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies this job's settings to the page settings of one page, then records the printer's
    ''' page geometry for those settings. Landscape has to be set before GetPageSettingsStorage
    ''' reads ev, so that the stored size and margins match the final orientation.
    ''' </summary>
    Public Sub InitPageSettings(ev As QueryPageSettingsEventArgs, nPageNo As Integer, sLogFilePath As String)
        ' A paper size ID of -2 asks for the printer paper that matches the source page size.
        If -2 = m_PrintSettings.nPaperSizeID Then
            ev.PageSettings.PaperSize = m_PrintersAbilities.FindPageSize(m_PrintSettings.sPrinterName, New SizeF(CSng(m_fSrcPageWidth), CSng(m_fSrcPageHeight)))
        End If


        Select Case m_PrintSettings.nPageOrientation
            Case EPageOrientation.AsInDocument
                ' AsInDocument chooses landscape only when the source page is wider than it is
                ' tall. A square page stays portrait.
                ev.PageSettings.Landscape = (m_fSrcPageWidth > m_fSrcPageHeight)
            Case Else
                ev.PageSettings.Landscape = m_PrintersAbilities.GetLandscape(m_PrintSettings.sPrinterName, m_PrintSettings.nPageOrientation)
        End Select


        ' If no storage is returned, the printer page size and hard margins keep their values from
        ' the previous page.
        Dim ps As CPageSettingsStorage = m_PrintersAbilities.GetPageSettingsStorage(m_PrintSettings.sPrinterName, ev)
        If Not IsNothing(ps) Then
            If ev.PageSettings.Landscape Then
                ' In landscape the paper size and printable area come back in portrait
                ' orientation, so width and height are swapped here.
                m_fPrnPageWidth = ps.PaperSize.Height
                m_fPrnPageHeight = ps.PaperSize.Width
                m_fHardMarginXLeft = ps.HardMarginX
                m_fHardMarginXRight = m_fPrnPageWidth - ps.PrintableArea.Height - m_fHardMarginXLeft
                m_fHardMarginYTop = ps.HardMarginY
                m_fHardMarginYBottom = m_fPrnPageHeight - ps.PrintableArea.Width - m_fHardMarginYTop
            Else
                m_fPrnPageWidth = ps.PaperSize.Width
                m_fPrnPageHeight = ps.PaperSize.Height
                m_fHardMarginXLeft = ps.HardMarginX
                ' The right margin is whatever is left of the width after the left margin and the
                ' printable width. For example, 850 − 800 − 25 = 25.
                m_fHardMarginXRight = m_fPrnPageWidth - ps.PrintableArea.Width - m_fHardMarginXLeft
                m_fHardMarginYTop = ps.HardMarginY
                m_fHardMarginYBottom = m_fPrnPageHeight - ps.PrintableArea.Height - m_fHardMarginYTop
            End If
        End If

        ' The paper source is changed only when per-page tray rules exist. Otherwise the printer's
        ' current source is left alone.
        If m_CustomTrayIDForPages.Any Then
            Dim paperSrc As PaperSource = GetPaperSource(nPageNo, sLogFilePath)
            ev.PageSettings.PaperSource = paperSrc
        End If


        ' A per-page color override comes first. Unknown, meaning no override, falls through to
        ' the job-wide color mode.
        Select Case GetPaperColor(nPageNo, sLogFilePath)
            Case EPrinterColorMode.Color
                ev.PageSettings.Color = True
            Case EPrinterColorMode.Grayscale
                ev.PageSettings.Color = False
            Case EPrinterColorMode.AsInPrinter
                ' AsInPrinter restores the printer's default color setting, and it writes the
                ' value only when it differs.
                If (ev.PageSettings.Color <> ev.PageSettings.PrinterSettings.DefaultPageSettings.Color) Then
                    ev.PageSettings.Color = ev.PageSettings.PrinterSettings.DefaultPageSettings.Color
                End If
            Case Else
                Select Case m_PrintSettings.nColorMode
                    Case EPrinterColorMode.Color
                        ev.PageSettings.Color = True
                    Case EPrinterColorMode.Grayscale
                        ev.PageSettings.Color = False
                    Case EPrinterColorMode.AsInPrinter
                        If (ev.PageSettings.Color <> ev.PageSettings.PrinterSettings.DefaultPageSettings.Color) Then
                            ev.PageSettings.Color = ev.PageSettings.PrinterSettings.DefaultPageSettings.Color
                        End If
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Takes the page metrics from the printer abilities, using the page sizes and margins that
    ''' InitPageSettings stored on pb. It returns False when no metrics come back. For 90, ±180 and
    ''' 270/-90 degrees it builds a matrix that turns the content inside docRect. For 180 degrees,
    ''' with docRect (10,20,100,50), the corner (10,20) maps to (110,70).
    ''' </summary>
    Public Shared Function GetPagePrintingGeometry(pdfRotAngle As Integer, ByRef docRect As RectangleF, ByRef transform As Matrix, ByRef pageRect As RectangleF, ByRef nRotAngle As Integer, ps As CPrintSettings, pb As CPrintingBase, pa As CPrintersAbilities) As Boolean
        Dim mtx As CPageMetrix
        mtx = pa.GetPrnPageMetrix(pb.m_fSrcPageWidth, pb.m_fSrcPageHeight, pb.m_fHardMarginXLeft, pb.m_fHardMarginYTop, pb.m_fHardMarginXRight, pb.m_fHardMarginYBottom, pb.m_fPrnPageWidth, pb.m_fPrnPageHeight, ps.nAutoRotate, ps.nScaleMode, ps.nHorAlign, ps.nVerAlign, pdfRotAngle, ps.nHorOffset, ps.nVerOffset, ps.nZoomPercent)
        If IsNothing(mtx) Then
            Return False
        End If
        nRotAngle = mtx.m_RotAngle
        pageRect = mtx.m_pageRect
        docRect = mtx.m_docRect
        Dim p1 As PointF = New PointF(docRect.X, docRect.Y)
        Dim w1 As Single = docRect.Width
        Dim h1 As Single = docRect.Height

        If nRotAngle <> 0 Then
            Dim m As Matrix
            Select Case nRotAngle
                Case 90
                    m = New Matrix(0, 1, -1, 0, 2 * p1.Y + h1, 0)
                Case -180, 180
                    m = New Matrix(-1, 0, 0, -1, 2 * p1.X + w1, 2 * p1.Y + h1)
                Case -90, 270
                    m = New Matrix(0, -1, 1, 0, 0, 2 * p1.X + w1)
                ' Any other nonzero angle returns True and leaves transform as the caller passed
                ' it.
                Case Else
                    Return True
            End Select
            transform = m
        End If
        Return True
    End Function

    ''' <summary>
    ''' A positive resolution ID is already a DPI value. Otherwise the printer's default resolution
    ''' is used, taking the larger of its two axes. The result is 300 when there is no printer name
    ''' or when the query throws.
    ''' </summary>
    Public Shared Function ResolutionID2DPI(sPrinterName As String, nResolutionID As EPrinterResolution) As Integer
        If nResolutionID > 0 Then
            Return nResolutionID
        End If
        If String.IsNullOrEmpty(sPrinterName) Then Return 300
        Try
            Using prdoc As New PrintDocument
                prdoc.PrinterSettings.PrinterName = sPrinterName
                Return Math.Max(prdoc.DefaultPageSettings.PrinterResolution.X, prdoc.DefaultPageSettings.PrinterResolution.Y)
            End Using
        Catch ex As Exception

        End Try
        Return 300
    End Function

    ''' <summary>
    ''' Gets the sheet size for the configured paper and orientation, then splits it into equal
    ''' cells of nHor × nVer. The spacing is a percent of the longer sheet side. For a 600×800
    ''' portrait sheet with 2×2 cells, each cell is 300×400, and a horSpace of 1 gives a spacing of
    ''' 8.
    ''' </summary>
    Public Function GetCollageGeometryInPoints(printSettings As CPrintSettings, ByRef pageWidth As Decimal, ByRef pageHeight As Decimal, ByRef maxThumbWidth As Decimal, ByRef maxThumbHeight As Decimal, ByRef horMargin As Decimal, ByRef verMargin As Decimal) As Boolean
        ' The automatic-size ID -2 has no fixed paper, so the lookup uses -1 in its place.
        Dim nPaperID As Integer = If(-2 = printSettings.nPaperSizeID, -1, printSettings.nPaperSizeID)
        Dim ps As PaperSize = m_PrintersAbilities.GetPageSize(printSettings.sPrinterName, nPaperID)
        If IsNothing(ps) Then Return False
        Select Case printSettings.nPageOrientation
            Case EPageOrientation.Portrait
                pageWidth = Math.Min(ps.Width, ps.Height)
                pageHeight = Math.Max(ps.Width, ps.Height)
            Case EPageOrientation.Landscape
                pageWidth = Math.Max(ps.Width, ps.Height)
                pageHeight = Math.Min(ps.Width, ps.Height)
            ' Any orientation other than Portrait or Landscape, including AsInDocument, follows
            ' the printer's own landscape setting.
            Case Else
                If m_PrintersAbilities.GetLandscape(printSettings.sPrinterName, EPageOrientation.AsInPrinter) Then
                    pageWidth = Math.Max(ps.Width, ps.Height)
                    pageHeight = Math.Min(ps.Width, ps.Height)
                Else
                    pageWidth = Math.Min(ps.Width, ps.Height)
                    pageHeight = Math.Max(ps.Width, ps.Height)
                End If
        End Select

        maxThumbWidth = pageWidth / printSettings.PagesCollage.nHorPagesOnTheSheet
        maxThumbHeight = pageHeight / printSettings.PagesCollage.nVerPagesOnTheSheet

        horMargin = CDec(printSettings.PagesCollage.horSpace * Math.Max(pageWidth, pageHeight) / 100.0)
        verMargin = CDec(printSettings.PagesCollage.verSpace * Math.Max(pageWidth, pageHeight) / 100.0)
        Return True
    End Function

    ''' <summary>
    ''' Returns the same geometry as GetCollageGeometryInPoints, with every value converted to PDF
    ''' units so it can be used to build PDFium pages.
    ''' </summary>
    Public Function GetCollageGeometryInPDFPoints(printSettings As CPrintSettings, ByRef pageWidth As Decimal, ByRef pageHeight As Decimal, ByRef maxThumbWidth As Decimal, ByRef maxThumbHeight As Decimal, ByRef horMargin As Decimal, ByRef verMargin As Decimal) As Boolean
        If Not GetCollageGeometryInPoints(printSettings, pageWidth, pageHeight, maxThumbWidth, maxThumbHeight, horMargin, verMargin) Then Return False
        pageWidth = CCommon.Points2PDF(pageWidth)
        pageHeight = CCommon.Points2PDF(pageHeight)

        maxThumbWidth = CCommon.Points2PDF(maxThumbWidth)
        maxThumbHeight = CCommon.Points2PDF(maxThumbHeight)


        horMargin = CCommon.Points2PDF(horMargin)
        verMargin = CCommon.Points2PDF(verMargin)

        Return True
    End Function

    ''' <summary>
    ''' A collage is used only when a sheet holds more than one cell.
    ''' </summary>
    Public Function IsPagesCollageConfigured(printSettings As CPrintSettings) As Boolean
        Dim nTotal As Integer = printSettings.PagesCollage.nHorPagesOnTheSheet * printSettings.PagesCollage.nVerPagesOnTheSheet
        Return nTotal > 1
    End Function

    ''' <summary>
    ''' Builds a new PDF in which each sheet holds rows × columns thumbnails, filled row by row from
    ''' m_PRNpagesList. Each thumbnail is an image rendered from the source page, with an optional
    ''' frame and a label taken from the first collage watermark. The last sheet may have empty
    ''' cells. The callback can cancel at any cell, and in that case newPdfiumDoc keeps the sheets
    ''' built so far. If no collage is configured, the method returns Ok and does nothing.
    ''' </summary>
    Public Function DocumentToCollage(pdfiumDoc As PdfDocument, printSettings As CPrintSettings, mw As Utils.MacrosWrapper, sLogFilePath As String, bSkipRepeatedPages As Boolean, ByRef newPdfiumDoc As PdfDocument) As Utils.RC
        If Not IsPagesCollageConfigured(printSettings) Then
            Return Utils.RC.Ok
        End If
        CLogging.SpannedMsgToLog(sLogFilePath, "CPrintingBase::DocumentToCollage() is started")

        Dim pageWidth As Decimal = 0
        Dim pageHeight As Decimal = 0
        Dim maxThumbWidth As Decimal = 0
        Dim maxThumbHeight As Decimal = 0
        Dim horMargin As Decimal = 0
        Dim verMargin As Decimal = 0


        If Not GetCollageGeometryInPDFPoints(printSettings, pageWidth, pageHeight, maxThumbWidth, maxThumbHeight, horMargin, verMargin) Then
            Return Utils.RC.InvalidParameter
        End If

        Dim nSrcPgsListPos As Integer = 0
        ' Counts positions in the page list, not pages in the source document, so only the
        ' selected pages are placed.
        Dim nTotalOldPages As Integer = m_PRNpagesList.Count
        Dim ptw As CTextOnPageWatermarkBase = Nothing
        Dim brdFontColor As System.Drawing.Color = Nothing
        If Not IsNothing(printSettings.PagesCollage.printInWatermarks) AndAlso printSettings.PagesCollage.printInWatermarks.Count > 0 Then

            ' Only the first collage watermark is used, both for the label font and for the label
            ' color.
            ptw = printSettings.PagesCollage.printInWatermarks(0)
            brdFontColor = If(ptw.fontColor, Color.Empty)
        End If

        Dim brdColor As System.Drawing.Color = printSettings.PagesCollage.sbFrameRectBrush.Color
        newPdfiumDoc = PdfDocument.CreateNew(Nothing)
        ' Each pass of this loop builds one sheet. The loop ends only through the jump that
        ' follows the last source page.
        Do
            Using newpage As PdfPage = newPdfiumDoc.Pages.InsertPageAt(newPdfiumDoc.Pages.Count, pageWidth, pageHeight)
                For iRow As Integer = 0 To printSettings.PagesCollage.nVerPagesOnTheSheet - 1
                    For iCol As Integer = 0 To printSettings.PagesCollage.nHorPagesOnTheSheet - 1
                        ' The callback is asked once per cell. A False result stops the whole
                        ' collage.
                        If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                            Return Utils.RC.Cancel
                        End If
                        Dim nPgNum As Integer = m_PRNpagesList(nSrcPgsListPos)
                        ' List entries are 1-based page numbers, while the Pages collection is
                        ' 0-based.
                        Using oldpage As PdfPage = pdfiumDoc.Pages(nPgNum - 1)
                            Dim pw As Decimal = CPDFiumCommon.GetPageWidth(oldpage)
                            Dim ph As Decimal = CPDFiumCommon.GetPageHeight(oldpage)
                            ' The page is fitted into the cell, shrunk by twice the spacing, and
                            ' centered. A 612×792 page in a 300×400 cell with spacing 8 gets zoom
                            ' 0.4902, becomes 284×372.24, and is offset by 8 and 13.88.
                            Dim nZoomRatio As Decimal = Math.Min(maxThumbWidth / pw, maxThumbHeight / ph)
                            Dim vw As Decimal = pw * nZoomRatio - 2 * horMargin
                            Dim vh As Decimal = ph * nZoomRatio - 2 * verMargin
                            Dim nXOffset As Decimal = (maxThumbWidth - vw) / 2
                            Dim nYOffset As Decimal = (maxThumbHeight - vh) / 2
                            Dim font As System.Drawing.Font = GetPNFont(ptw, New RectangleF(CSng(nXOffset), CSng(nYOffset), CSng(vw), CSng(vh)))
                            Dim nltrbRect As FS_RECTF = New FS_RECTF

                            ' The page is rendered to a bitmap of the thumbnail size, with 200
                            ' passed as the render parameter.
                            Using bmp As PdfBitmap = CPDFiumCommon.PDFPage2Image(oldpage, 200, vw, vh)
                                Using imgObj As PdfImageObject = PdfImageObject.Create(newPdfiumDoc)
                                    imgObj.SetBitmap(bmp)
                                    imgObj.Matrix = New FS_MATRIX(1, 0, 0, 1, 0, 0)
                                    ' PDF coordinates start at the bottom-left, so row iRow is
                                    ' counted down from the top of the sheet. The unit image is
                                    ' scaled to vw×vh, and its bottom edge sits nYOffset above the
                                    ' bottom of the cell.
                                    imgObj.Transform(CSng(vw), 0, 0, CSng(vh), CSng(iCol * maxThumbWidth + nXOffset), CSng(pageHeight - ((iRow + 1) * maxThumbHeight - nYOffset)))
                                    newpage.PageObjects.Add(imgObj)
                                    ' The placed image's box is kept and later used to position
                                    ' both the frame and the label.
                                    nltrbRect = imgObj.BoundingBox
                                End Using
                            End Using

                            Dim nBorderWidth As Integer = 1
                            If printSettings.PagesCollage.bDrawFrameRect Then
                                CPDFiumCommon.InsertFrameRect(newpage, nltrbRect.left, nltrbRect.top, nltrbRect.right, nltrbRect.bottom, CCommon.Color2FSColor(brdColor), nBorderWidth)
                            End If
                            If Not IsNothing(font) Then
                                ' The label macros use the source file path, the source page
                                ' number and the source document's page count.
                                Dim gpi As New CPathGeneratorInfo(CType(-1, ExistingFileActions), m_sSrcFilePath, m_sOutFileExt, nPgNum, "", pdfiumDoc.Pages.Count, "")
                                Dim sWatermarkString As String = CCommon.RenderWatermarkString(ptw.sTemplate, gpi, Nothing, mw)
                                If Not String.IsNullOrEmpty(sWatermarkString) Then
                                    ' The GDI+ font name is mapped to one of the standard PDF
                                    ' fonts, and its size is used directly as the PDF text size.
                                    Dim ff As FontStockNames = CPDFiumCommon.FontNameToPdfiulID(font.Name)
                                    Dim po As PdfTextObject = PdfTextObject.Create(sWatermarkString, 0, 0, PdfFont.CreateStock(newpage.Document, ff), font.Size)
                                    Dim width As Single = po.BoundingBox.Width
                                    Dim height As Single = po.BoundingBox.Height


                                    Dim nLeft As Double = 0
                                    Dim nTop As Double = 0
                                    ' The label is aligned inside the thumbnail's box. Top is the
                                    ' larger PDF y value, and the border width nudges the text
                                    ' inside the frame.
                                    Select Case ptw.nHorPosition
                                        Case EHAlign.Left
                                            nLeft = nltrbRect.left + nBorderWidth
                                        Case EHAlign.Center
                                            nLeft = nltrbRect.left + (nltrbRect.Width - width) / 2.0!
                                        Case EHAlign.Right
                                            nLeft = nltrbRect.left + (nltrbRect.Width - width) - 2 * nBorderWidth
                                    End Select
                                    Select Case ptw.nVertPosition
                                        Case EVAlign.Top
                                            nTop = nltrbRect.top - height
                                        Case EVAlign.Center
                                            nTop = nltrbRect.top - (nltrbRect.Height + height) / 2.0!
                                        Case EVAlign.Bottom
                                            nTop = nltrbRect.top - nltrbRect.Height + 2 * nBorderWidth
                                    End Select

                                    ' The text object is created at the origin, so shifting the e
                                    ' and f translation parts of its matrix moves it into place.
                                    Dim m As FS_MATRIX = po.Matrix
                                    m.e += nLeft
                                    m.f += nTop
                                    po.Matrix = m
                                    po.FillColor = CCommon.Color2FSColor(brdFontColor)
                                    newpage.PageObjects.Add(po)
                                End If
                                font.Dispose()
                            End If


                        End Using

                        ' When the last listed page is placed, this sheet's content is generated
                        ' before the jump, because the jump skips the generate call after the
                        ' loops.
                        nSrcPgsListPos += 1
                        If (nSrcPgsListPos >= nTotalOldPages) Then
                            Pdfium.FPDFPage_GenerateContentEx(newpage.Handle, IntPtr.Zero, Nothing, IntPtr.Zero)
                            GoTo LExitFromCollageLoop
                        End If


                    Next
                Next
                ' Writes the objects added to this full sheet into its page content before the
                ' page object is disposed.
                Pdfium.FPDFPage_GenerateContentEx(newpage.Handle, IntPtr.Zero, Nothing, IntPtr.Zero)
            End Using
        Loop
LExitFromCollageLoop:
        ' Later printing then walks every sheet of the collage document in order.
        m_PRNpagesList = CCommon.GetPagesListFromRanges(newPdfiumDoc.Pages.Count, "all", False, EPageRangeSelection.All, 1, bSkipRepeatedPages)
        Return Utils.RC.Ok
    End Function

End Class
