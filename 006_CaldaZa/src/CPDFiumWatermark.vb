' Places per-page watermarks on a PDFium page: text drawn as page content or as text annotations,
' an image file, or a barcode. DoPageWatermark drives the flow. It works out page size, rotation
' and offsets, then calls CreateWatermarkObjects, which dispatches on the exact action type. Text
' goes to CreateTextObjects, which makes one text object per line using CreateFont or a stock font
' and the size from GetFontSize; images and barcodes are loaded as bitmaps and scaled. Every
' object is built at the origin first, then stacked, rotated, shifted, aligned and offset by
' matrix transforms in a fixed order before it is added to the page or as an annotation, with
' optional link annotations.
Imports System.Drawing
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net
Imports Patagames.Pdf
Imports CaldaZa.CPDFiumCommon
Imports Utils

Public Class CPDFiumWatermark
#Region "text watermark stuff"
    ''' <summary>
    ''' Builds a PdfFont from a CLogFont. With no font bytes in content, sFaceName is passed to
    ''' PdfFont.CreateFont as a file path and embedded with the flags, weight, charset and vertical
    ''' setting. With bytes, they are embedded directly. Returns Nothing when the page or font is
    ''' missing, or when neither a face name nor bytes are given, so callers must check the result.
    ''' </summary>
    Public Shared Function CreateFont(ByVal page As PdfPage, ByVal lFont As CLogFont) As PdfFont

        If IsNothing(page) Or IsNothing(lFont) Then Return Nothing

        If String.IsNullOrEmpty(lFont.sFaceName) And IsNothing(lFont.content) Then Return Nothing

        If IsNothing(lFont.content) Then
            'CreateFont(PdfDocument doc, string filePath, bool isEmbed, FontFlags flags, int weight, int italicAngle, int certSet = 0, bool isVertical = false) 
            Return PdfFont.CreateFont(page.Document, lFont.sFaceName, True, lFont.nFlags, lFont.nWeight, 0, lFont.nCharSet, lFont.bVertical)
        Else
            'CreateEmbeddedFont(PdfDocument doc, byte[] fontData, int charset = 0, bool isVertical = false)
            Return PdfFont.CreateEmbeddedFont(page.Document, lFont.content, lFont.nCharSet, lFont.bVertical)
        End If

    End Function
    ''' <summary>
    ''' Resolves the font size in points for the two text action types only. A percent size is
    ''' converted against the page dimensions by CCommon.GetSizeFromPercentOfPageSize; otherwise
    ''' fontSize is used as is. The match is on the exact runtime type, so subclasses fall to Case
    ''' Else, whose Nothing becomes 0 as a Decimal.
    ''' </summary>
    Public Shared Function GetFontSize(ByVal action As ITaskProc.CPerPageWatermark,
                                       ByVal pgWidth As Decimal, ByVal pgHeight As Decimal) As Decimal
        ' Held as Object so fontSize and fontSizeUnit resolve by late binding on either text type.
        Dim watermark As Object = action
        Select Case action.GetType
            Case GetType(ITaskProc.CTextOnPageWatermark), GetType(ITaskProc.CTextOnPageAnnotation)
                Return If(watermark.fontSizeUnit = ITaskProc.EUnitMeasure.percents,
                                    CCommon.GetSizeFromPercentOfPageSize(watermark.fontSize, pgWidth, pgHeight), watermark.fontSize)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Turns a text action into PdfTextObjects, one per line, all at 0,0 with the chosen font, size
    ''' and fill colour; DoPageWatermark later stacks and places them. textObjectsList is only
    ''' assigned once the font and line list exist, so on any early return it keeps what the caller
    ''' passed.
    ''' </summary>
    Public Shared Function CreateTextObjects(ByVal pdfiumPage As PdfPage,
        ByVal action As ITaskProc.CPerPageWatermark,
        ByVal mw As MacrosWrapper, ByVal pgi As CPathGeneratorInfo,
        ByVal pgWidth As Decimal, ByVal pgHeight As Decimal,
        ByRef textObjectsList As List(Of PdfTextObject),
        ByVal rotAngleGradInTotal As Integer,
        ByVal sLogFilePath As String) As Utils.RC

        If IsNothing(pdfiumPage) Or IsNothing(action) Then Return RC.InternalError

        Dim sTemplate As String = Nothing
        Dim lFont As CLogFont = Nothing
        Dim sFontName As String = Nothing
        Dim dFontSize As Decimal = Nothing
        Dim fontColor As Color = Nothing

        ' Both text types expose the same fields; any other action type leaves sTemplate empty and
        ' ends as NoErr_NothingToDo below.
        Select Case action.GetType
            Case GetType(ITaskProc.CTextOnPageWatermark)
                With DirectCast(action, ITaskProc.CTextOnPageWatermark)
                    sTemplate = .sTemplate
                    lFont = .lFont
                    sFontName = .sFontName
                    dFontSize = GetFontSize(action, pgWidth, pgHeight)
                    fontColor = .fontColor
                End With

            Case GetType(ITaskProc.CTextOnPageAnnotation)
                With DirectCast(action, ITaskProc.CTextOnPageAnnotation)
                    sTemplate = .sTemplate
                    lFont = .lFont
                    sFontName = .sFontName
                    dFontSize = GetFontSize(action, pgWidth, pgHeight)
                    fontColor = .fontColor
                End With
        End Select

        ' An empty template is not an error: DoPageWatermark maps NoErr_NothingToDo to Ok without
        ' adding anything. A size under one point, including the 0 from an unresolved type, is
        ' rejected.
        If String.IsNullOrEmpty(sTemplate) Then Return RC.NoErr_NothingToDo
        If dFontSize < 1 Then Return RC.InvalidParameter

        ' Template macros are expanded before font selection, because the adopted font is chosen
        ' for the actual rendered characters.
        Dim sString As String = CCommon.RenderWatermarkString(sTemplate, pgi, sLogFilePath, mw)

        Dim fontId As Enums.FontStockNames = FontNameToPdfiulID(sFontName)

        ' Without a CLogFont a stock font chosen by name is used; otherwise the font is adopted to
        ' the rendered string and built or embedded through CreateFont, which may return Nothing.
        Dim SFont As PdfFont = If(IsNothing(lFont),
            PdfFont.CreateStock(pdfiumPage.Document, fontId),
            CreateFont(pdfiumPage, CCommon.GetAdoptedFont(lFont, sString)))

        Dim fsFontColor As FS_COLOR = CCommon.Color2FSColor(fontColor)

        If IsNothing(SFont) Then Return RC.InternalError

        Dim dRotAngleRad As Decimal = CCommon.Gradus2Radian(rotAngleGradInTotal)
        ' Width available for a line, blending page width and height by the rotation as
        ' W*cos²+H*sin². Example: a 600x800 page gives 600 at 0°, 800 at 90° and 700 at 45°.
        Dim dRotWidth As Decimal = pgWidth * Math.Cos(dRotAngleRad) * Math.Cos(dRotAngleRad) + pgHeight * Math.Sin(dRotAngleRad) * Math.Sin(dRotAngleRad)

        ' The line list depends on this width, the font and the size; a Nothing list means no
        ' lines could be produced.
        Dim textList As List(Of String) = CTEXTHelper.Text2List(sString, dRotWidth, True, SFont, dFontSize)
        If IsNothing(textList) Then Return RC.EmptyList

        textObjectsList = New List(Of PdfTextObject)

        ' Each line becomes its own object, so later steps can stack them vertically and give each
        ' its own background rectangle and link.
        For Each txt In textList
            Dim newTextObj As PdfTextObject = PdfTextObject.Create(txt, 0, 0, SFont, dFontSize)
            newTextObj.FillColor = fsFontColor
            textObjectsList.Add(newTextObj)
        Next

        Return RC.Ok
    End Function
#End Region

    ''' <summary>
    ''' fills vars by objects ready to be placed on the page and return object's border in corresponded vars
    ''' </summary>
    ''' <param name="bgColor">color of background that will be filled under text object</param>
    ''' <param name="pgWidth">page width</param>
    ''' <param name="pgHeight">page height</param>
    ''' <param name="newObjects">list of objects ready to be placed on the page. if error it is set to Nothing</param>
    Public Shared Function CreateWatermarkObjects(ByVal pdfiumPage As PdfPage, ByVal action As ITaskProc.CPerPageWatermark, ByVal mw As MacrosWrapper,
                                                  ByRef bgColor As FS_COLOR,
                                                  ByVal pgi As CPathGeneratorInfo, ByVal pgWidth As Decimal, ByVal pgHeight As Decimal,
                                                  ByRef newObjects As Object,
                                                  ByVal rotAngleGradInTotal As Integer,
                                                  ByVal sLogFilePath As String) As Utils.RC

        ' Dispatches on the exact action type; newObjects receives a list of PdfTextObject, or a
        ' list holding one PdfImageObject, whose members DoPageWatermark reaches by late binding.
        ' retCode starts as RasterizationError, so an unmatched type returns that without touching
        ' newObjects.
        CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumWatermark.CreateWatermarkObjects() entry")

        Dim retCode As Utils.RC = RC.RasterizationError

        Select Case action.GetType
            Case GetType(ITaskProc.CTextOnPageWatermark)
                With DirectCast(action, ITaskProc.CTextOnPageWatermark)

                    retCode = CreateTextObjects(pdfiumPage, action, mw, pgi, pgWidth, pgHeight,
                                           newObjects, rotAngleGradInTotal, sLogFilePath)

                    ' Only the text watermark sets a background colour; for annotations bgColor
                    ' keeps the caller's value, so with Transparent no background rectangles are
                    ' drawn.
                    bgColor = CCommon.Color2FSColor(.backColor)
                End With


            Case GetType(ITaskProc.CTextOnPageAnnotation)
                With DirectCast(action, ITaskProc.CTextOnPageAnnotation)

                    retCode = CreateTextObjects(pdfiumPage, action, mw, pgi, pgWidth, pgHeight,
                                           newObjects, rotAngleGradInTotal, sLogFilePath)
                End With

            Case GetType(ITaskProc.CImageFileOnPageWatermark)
                With DirectCast(action, ITaskProc.CImageFileOnPageWatermark)
                    ' An optional preparation delegate runs first; if it returns False the
                    ' watermark is aborted with InvalidWatermark.
                    If Not IsNothing(.PrepareWatermark) Then
                        If Not .PrepareWatermark(action, mw) Then Return RC.InvalidWatermark
                    End If

                    ' Embedded bytes are used only when embedding is requested and data exists;
                    ' otherwise the file path, trimmed of spaces, must be non-empty.
                    Dim embeddedTransporent As Boolean = .embedImage AndAlso Not IsNothing(.embeddedImageData)

                    Dim sFilePath As String = If(embeddedTransporent, Nothing, Logging.StringExtensions.TrimAffix(.sImageFilePath, " ", True, StringComparison.OrdinalIgnoreCase))
                    If Not embeddedTransporent AndAlso String.IsNullOrEmpty(sFilePath) Then Return RC.FileNotFound

                    Dim ImageFileToOpen As Bitmap = Nothing
                    ' Loads the image from the path or from the embedded bytes, applying opacity
                    ' when setOpacity is set.
                    retCode = GPInterfaceNET.GPInterface.LoadImageViaGP(ImageFileToOpen, sFilePath, .embeddedImageData,
                                .setOpacity, .opacity)
                    If retCode <> RC.Ok Then
                        CLogging.WarningMsgToLog(sLogFilePath, String.Format("LoadImageViaGP failed, {0}", retCode.GetDescription))
                        Return retCode
                    End If

                    ' Both the GDI+ bitmap and the PdfBitmap are disposed at the end of this
                    ' block, after the image object has been created from them.
                    Using ImageFileToOpen
                        Using bmp As PdfBitmap = CreateBitmap(ImageFileToOpen)
                            Dim sizeWTransparency As New Decimal(ImageFileToOpen.Width)
                            Dim sizeHTransparency As New Decimal(ImageFileToOpen.Height)

                            Dim resX As Decimal = New Decimal(ImageFileToOpen.HorizontalResolution)
                            Dim resY As Decimal = New Decimal(ImageFileToOpen.VerticalResolution)

                            ' Pixel size and DPI give the image's natural size in PDF units.
                            Dim imageWidthPDF As Decimal = CCommon.Pixels2PDF(sizeWTransparency, resX)
                            Dim imageHeightPDF As Decimal = CCommon.Pixels2PDF(sizeHTransparency, resY)

                            Dim newSizeNormFactor As Decimal

                            ' The value -1 keeps the natural size. Otherwise the image is fitted
                            ' inside a box that is the given percent of the page, keeping its
                            ' aspect ratio by taking the smaller factor. Example: a 600x800 page
                            ' at 50% gives a 300x400 box; a 200x100 image gets min(1.5, 4) = 1.5
                            ' and becomes 300x150.
                            If .imageSizePercentOfPageSize = -1 Then
                                newSizeNormFactor = 1
                            Else
                                Dim newSize As New SizeF(pgWidth * .imageSizePercentOfPageSize / 100,
                                                         pgHeight * .imageSizePercentOfPageSize / 100)

                                newSizeNormFactor = Math.Min(newSize.Width / imageWidthPDF, newSize.Height / imageHeightPDF)
                            End If

                            Dim tranImage As PdfImageObject = PdfImageObject.Create(pdfiumPage.Document, bmp)
                            ' The matrix is reset to identity before scaling so the image starts
                            ' at 0,0. A PDF image is drawn into a unit square, so the two scale
                            ' values become its width and height.
                            tranImage.Matrix = New FS_MATRIX(1, 0, 0, 1, 0, 0)
                            tranImage.Transform(imageWidthPDF * newSizeNormFactor, 0, 0, imageHeightPDF * newSizeNormFactor, 0, 0)

                            ' Wrapped in a list so the caller can treat image and text results
                            ' alike.
                            newObjects = New List(Of PdfImageObject) From {tranImage}
                        End Using
                    End Using
                End With

            Case GetType(ITaskProc.CBarcodeOnPageWatermark)
                With DirectCast(action, ITaskProc.CBarcodeOnPageWatermark)
                    Dim barcodeBmp As Bitmap = Nothing
                    ' The barcode is rendered to a bitmap from the page size and the percent
                    ' value, measured in 72-dpi points.
                    retCode = CBarcoder.Encode(.bcGenData, sLogFilePath, barcodeBmp, pgWidth, pgHeight,
                                          .imageSizePercentOfPageSize, mw, pgi, ITaskProc.EUnitMeasure.points72)

                    If retCode <> RC.Ok Then Return retCode

                    ' Sizing and placement follow the same steps as the image branch above.
                    Using barcodeBmp
                        Using bmp As PdfBitmap = CreateBitmap(barcodeBmp)
                            Dim sizeWTransparency As New Decimal(barcodeBmp.Width)
                            Dim sizeHTransparency As New Decimal(barcodeBmp.Height)

                            Dim resX As Decimal = New Decimal(barcodeBmp.HorizontalResolution)
                            Dim resY As Decimal = New Decimal(barcodeBmp.VerticalResolution)

                            Dim imageWidthPDF As Decimal = CCommon.Pixels2PDF(sizeWTransparency, resX)
                            Dim imageHeightPDF As Decimal = CCommon.Pixels2PDF(sizeHTransparency, resY)

                            Dim newSizeNormFactor As Decimal

                            If .imageSizePercentOfPageSize = -1 Then
                                newSizeNormFactor = 1
                            Else
                                Dim newSize As New SizeF(pgWidth * .imageSizePercentOfPageSize / 100,
                                                         pgHeight * .imageSizePercentOfPageSize / 100)

                                newSizeNormFactor = Math.Min(newSize.Width / imageWidthPDF, newSize.Height / imageHeightPDF)
                            End If

                            Dim tranImage As PdfImageObject = PdfImageObject.Create(pdfiumPage.Document, bmp)
                            tranImage.Matrix = New FS_MATRIX(1, 0, 0, 1, 0, 0)
                            tranImage.Transform(imageWidthPDF * newSizeNormFactor, 0, 0, imageHeightPDF * newSizeNormFactor, 0, 0)

                            newObjects = New List(Of PdfImageObject) From {tranImage}
                        End Using
                    End Using
                End With
        End Select

        ' A success code with no objects is treated as an internal error.
        If retCode <> RC.Ok Then Return retCode

        If IsNothing(newObjects) Then Return RC.InternalError

        Return retCode
    End Function

    ''' <summary>
    ''' if at least 1 object is placed on page rc = eOK
    ''' </summary>
    ''' <param name="nActualPage">index of page (started with 0)</param>
    Public Shared Function DoPageWatermark(ByRef pdfiumPage As PdfPage, ByVal action As ITaskProc.CPerPageWatermark,
                                           ByVal cbData As ITaskProc.CDataCallback,
                                           ByVal mw As MacrosWrapper, ByVal nActualPage As Integer,
                                           ByVal sLogFilePath As String,
                                           ByVal sSrcFilePath As String, ByVal sOutFileExt As String) As Utils.RC
        ' Adds one watermark to a page. The order of steps matters: build objects at the origin,
        ' stack the lines, rotate, shift into positive coordinates, align within the rotated page,
        ' add offsets and the page origin, then insert. Text watermarks, images and barcodes
        ' become page content; text annotations and URLs become annotations.
        If IsNothing(pdfiumPage) Or IsNothing(action) Then
            CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumWatermark.DoPageWatermark() failed")
            Return RC.BadData
        End If

        ' Path info carries the 1-based page number and the page count for template macros.
        Dim pgi As New CPathGeneratorInfo(CType(-1, ITaskProc.ExistingFileActions), sSrcFilePath, sOutFileExt,
                                          nActualPage + 1, "", pdfiumPage.Document.Pages.Count, "") ' bookmark is not used

        Dim bgColor As FS_COLOR = FS_COLOR.Transparent
        Dim pgWidth As Decimal = GetPageWidth(pdfiumPage)
        Dim pgHeight As Decimal = GetPageHeight(pdfiumPage)

        ' Rotation times 90 gives the page rotation in degrees.
        Dim rotAngle As Single = pdfiumPage.Rotation * 90.0F

        Dim rotAngleRad As Decimal = CCommon.Gradus2Radian(rotAngle)

        ' Its hor and vert alignment are used for the final placement; it also receives the page
        ' rotation.
        Dim sizeCalculator As New CStampAlignCalculator(action.nHorPosition, action.nVertPosition, rotAngle)

        ' Counter-clockwise angles are turned into clockwise ones, then the page rotation is
        ' subtracted so the watermark keeps its angle relative to the displayed page. Example:
        ' counter-clockwise 30° on an unrotated page gives 330; clockwise 30° on a page rotated
        ' 90° gives -60 before AngleTo360.
        Dim rotAngleGradInTotal As Integer = CCommon.AngleTo360(CInt(If(action.rotDirection = ITaskProc.ERotationDirection.Clockwise,
                            action.nRotAngleGrad,
                            360 - action.nRotAngleGrad) - rotAngle)) ' turn watermark clockwise by page rotation

        Dim matrixTotal As FS_MATRIX = GetRotationMatrix(rotAngleGradInTotal)

        ' 0,0
        ' |------- page -------|
        ' |                   | 
        ' |                   |
        ' |                   |
        ' -------------------- -
#Region "Calc positions. Pdfium scheme"
        ' Page size as displayed: width and height swap at 90° and 270° and stay at 0° and 180°,
        ' where Abs removes the negative cosine.
        Dim pgWidthAfterRot As Decimal = Math.Abs(pgWidth * Math.Cos(rotAngleRad) + pgHeight * Math.Sin(rotAngleRad))
        Dim pgHeightAfterRot As Decimal = Math.Abs(pgWidth * Math.Sin(rotAngleRad) + pgHeight * Math.Cos(rotAngleRad))

        ' Page origin, added in the final translation.
        Dim pgPosition As PointF = GetPagePosition(pdfiumPage)

        Dim horOffset As Decimal = Nothing
        Dim verOffset As Decimal = Nothing

        ' Offsets are remapped and sign-flipped per page rotation. At 0° a positive vertical
        ' offset moves the watermark down, since PDF y grows upwards.
        Select Case rotAngle
            Case 90
                horOffset = action.verOffset
                verOffset = action.horOffset
            Case 180
                horOffset = -action.horOffset
                verOffset = action.verOffset
            Case 270
                horOffset = -action.verOffset
                verOffset = -action.horOffset
            Case Else
                horOffset = action.horOffset
                verOffset = -action.verOffset
        End Select

        ' Percent offsets scale by the displayed page size: 10% of a 600-point-wide page gives 60.
        If action.offsetSizeUnit = ITaskProc.EUnitMeasure.percents Then
            horOffset = pgWidthAfterRot * horOffset / 100
            verOffset = pgHeightAfterRot * verOffset / 100
        End If
#End Region ' end pdfium scheme

#Region "Create Objects"
        Dim newObjects As Object = Nothing

        ' Holds the background rectangles, one per object when a background colour is set.
        Dim newPgObjects As New List(Of PdfPathObject)
        Dim retCode As RC = CreateWatermarkObjects(pdfiumPage, action, mw, bgColor, pgi, pgWidth, pgHeight,
                                              newObjects, rotAngleGradInTotal, sLogFilePath)

        ' Nothing to do counts as success; any other failure becomes success with a warning when
        ' errors are to be ignored.
        Select Case retCode
            Case RC.NoErr_NothingToDo
                Return RC.Ok

            Case Is <> RC.Ok
                If action.bIgnoreAnyError Then
                    CLogging.WarningMsgToLog(sLogFilePath, "Watermark error was ignored")
                    Return RC.Ok
                Else
                    Return retCode
                End If
        End Select

        ' Line height is the larger of the requested font size and the tallest object. For images
        ' and barcodes GetFontSize gives 0, so the image height is used.
        Dim fontSize As Decimal = GetFontSize(action, pgWidth, pgHeight)

        Dim countNewObjects As Object = newObjects.Count
        For Each textObj In newObjects
            fontSize = Math.Max(fontSize, textObj.BoundingBox.Height)
        Next

        ' Extra line spacing is a percent of the line height, for text only.
        Dim ssumma As Decimal = 0.0
        Select Case action.GetType
            Case GetType(ITaskProc.CTextOnPageWatermark), GetType(ITaskProc.CTextOnPageAnnotation)
                With DirectCast(action, ITaskProc.CTextOnPageWatermarkBase)
                    ssumma = (fontSize * .lineSpacing) / 100
                End With
        End Select

        ' Total stack height. Example: three lines of height 20 with 50% spacing give a step of 30
        ' and a total of 90, so the lines land at y = 60, 30 and 0 with the first line on top.
        Dim summa As Decimal = (fontSize + ssumma) * countNewObjects

        For n As Object = 1 To countNewObjects
            Dim textObj = newObjects(n - 1)
            Dim ht As Decimal = (fontSize + ssumma) * n
            ' Each object is moved to x = 0 and to its row. Its background band, fontSize high and
            ' starting at the line's bottom, is created before rotation so it rotates with the
            ' text.
            Dim matrixText As FS_MATRIX = GetTranslationMatrix(-textObj.BoundingBox.left, summa - ht)
            textObj.Transform(matrixText)

            Dim rectObject As PdfPathObject = If(bgColor <> FS_COLOR.Transparent,
                                                 InsertRect(pdfiumPage, textObj.BoundingBox.left, textObj.BoundingBox.bottom + fontSize,
                                                            textObj.BoundingBox.right, textObj.BoundingBox.bottom, bgColor),
                                                 Nothing)

            If rectObject IsNot Nothing Then
                newPgObjects.Add(rectObject)

                ' Rectangle and text get the same total rotation about the origin.
                rectObject.Transform(matrixTotal)
            End If

            textObj.Transform(matrixTotal)
        Next
        ' Rotation about the origin can push text into negative coordinates; the most negative
        ' left and bottom among the text objects give the shift back into the positive quadrant.
        Dim dLeft As Decimal = 0.0
        Dim dBottom As Decimal = 0.0
        For Each r In newObjects
            If r.BoundingBox.left < 0 Then
                dLeft = Math.Min(dLeft, r.BoundingBox.left)
            End If
            If r.BoundingBox.bottom < 0 Then
                dBottom = Math.Min(dBottom, r.BoundingBox.bottom)
            End If
        Next

        Dim newIndentMatrix As FS_MATRIX = GetTranslationMatrix(-dLeft, -dBottom)
        For n As Object = 1 To countNewObjects
            Dim textObj = newObjects(n - 1)
            ' Rectangles are indexed like the objects, since either every object has one or none
            ' has.
            Dim rectObject As PdfPathObject = If(newPgObjects.Any, newPgObjects(n - 1), Nothing)
            textObj.Transform(newIndentMatrix)

            If rectObject IsNot Nothing Then
                rectObject.Transform(newIndentMatrix)
            End If
        Next

        ' The union of all object bounds gives the size of the watermark block used for alignment.
        Dim dLeftBack As Decimal = newObjects(0).BoundingBox.left
        Dim dRightBack As Decimal = newObjects(0).BoundingBox.Right
        Dim dBottomBack As Decimal = newObjects(0).BoundingBox.Bottom
        Dim dTopBack As Decimal = newObjects(0).BoundingBox.top

        For Each r In newObjects
            dLeftBack = Math.Min(dLeftBack, r.BoundingBox.left)
            dRightBack = Math.Max(dRightBack, r.BoundingBox.right)
            dBottomBack = Math.Min(dBottomBack, r.BoundingBox.bottom)
            dTopBack = Math.Max(dTopBack, r.BoundingBox.top)
        Next

        Dim dWidthTextArea As Decimal = dRightBack - dLeftBack
        Dim dHeightTextArea As Decimal = dTopBack - dBottomBack

        dLeft = 0.0
        dBottom = 0.0

        ' Bottom and left alignment keep 0. Example: a rotated page height of 800 and a block
        ' height of 100 give 350 for centre and 700 for top.
        Select Case sizeCalculator.vert
            Case ITaskProc.EVAlign.Center
                dBottom = (pgHeightAfterRot - dHeightTextArea) / 2
            Case ITaskProc.EVAlign.Top
                dBottom = pgHeightAfterRot - dHeightTextArea
            Case ITaskProc.EVAlign.Bottom
        End Select

        Select Case sizeCalculator.hor
            Case ITaskProc.EHAlign.Center
                dLeft = (pgWidthAfterRot - dWidthTextArea) / 2
            Case ITaskProc.EHAlign.Right
                dLeft = pgWidthAfterRot - dWidthTextArea
            Case ITaskProc.EHAlign.Left
        End Select

        ' The final move adds alignment, user offsets and the page origin, rounded to whole units
        ' by CInt.
        newIndentMatrix = GetTranslationMatrix(CInt(dLeft + horOffset + pgPosition.X),
                                               CInt(dBottom + verOffset + pgPosition.Y))
        For n As Object = 1 To countNewObjects
            Dim textObj = newObjects(n - 1)
            Dim rectObject As PdfPathObject = If(newPgObjects.Any, newPgObjects(n - 1), Nothing)
            textObj.Transform(newIndentMatrix)

            If rectObject IsNot Nothing Then
                rectObject.Transform(newIndentMatrix)
            End If
        Next

#End Region

#Region "Insert new objects to page"
        ' Foreground objects are appended so they draw after the existing content; background ones
        ' are inserted at index 0 so they draw first. GenerateContent rewrites the page content
        ' after each insertion.
        For Each PdfiumObject In newObjects

            Select Case action.GetType
                Case GetType(ITaskProc.CTextOnPageWatermark),
                     GetType(ITaskProc.CImageFileOnPageWatermark),
                     GetType(ITaskProc.CBarcodeOnPageWatermark)

                    If action.bZOrderForeground Then
                        pdfiumPage.PageObjects.Add(PdfiumObject)
                    Else
                        pdfiumPage.PageObjects.Insert(0, PdfiumObject)
                    End If
                    pdfiumPage.GenerateContent()
                ' Text annotations add an annotation over each line's bounds instead of page
                ' content.
                Case GetType(ITaskProc.CTextOnPageAnnotation)
                    If Not String.IsNullOrEmpty(DirectCast(action, ITaskProc.CTextOnPageAnnotation).sTemplate) Then
                        Dim bounds As New FS_RECTF With {.left = PdfiumObject.BoundingBox.Left,
                                                         .top = PdfiumObject.BoundingBox.Top,
                                                         .right = PdfiumObject.BoundingBox.Right,
                                                         .bottom = PdfiumObject.BoundingBox.Bottom}
                        CPDFiumCommon.AddTextAnnotation(pdfiumPage, PdfiumObject, bounds)
                    End If
            End Select
        Next

        ' When a URL is set, each object gets its own link annotation over its final bounds, so
        ' multi-line text yields one link per line.
        For Each PdfiumObject In newObjects
            If Not String.IsNullOrEmpty(action.sURL) Then
                Dim bounds As New FS_RECTF With {.left = PdfiumObject.BoundingBox.Left,
                                                 .top = PdfiumObject.BoundingBox.Top,
                                                 .right = PdfiumObject.BoundingBox.Right,
                                                 .bottom = PdfiumObject.BoundingBox.Bottom}
                CPDFiumCommon.AddLinkAnnotation(pdfiumPage, bounds, action.sURL)
            End If
        Next
#End Region

        Return RC.Ok
    End Function
End Class
