' Sets a PDF page's crop and media boxes in three ways: from a rectangle measured from the page's
' top edge, by trimming margins off the current box, or from the content found in a rendered image
' of the page. Each public routine first converts its input to 72-per-inch PDF units. Percents are
' scaled against the page size, and every other unit goes through Units2PDF. The routine then
' writes the same rectangle into both the crop box and the media box, and reloads the page so the
' new boxes take effect. The routines are shared and keep no state between calls.
Imports FCUtils

Public Class CPDFiumCrops
	''' <summary>
	''' Maps a length in the given unit to PDF units by calling the CCommon converter for that unit.
	''' points72 values are already PDF units and pass through unchanged. Any unit not listed,
	''' percents included, yields -1, so callers must handle percents themselves.
	''' </summary>
	Public Shared Function Units2PDF(x As Decimal, u As ITaskProc.EUnitMeasure, dpi As Decimal) As Decimal
		Select Case u
			Case ITaskProc.EUnitMeasure.inches
				Return CCommon.Inches2PDF(x)
			Case ITaskProc.EUnitMeasure.millimeters
				Return CCommon.MM2PDF(x)
			Case ITaskProc.EUnitMeasure.pixels
				Return CCommon.Pixels2PDF(x, dpi)
			Case ITaskProc.EUnitMeasure.points72
				Return x
			Case ITaskProc.EUnitMeasure.points100
				Return CCommon.Points2PDF(x)
			Case ITaskProc.EUnitMeasure.centimeter
				Return CCommon.CM2PDF(x)
		End Select
		Return -1
	End Function

	''' <summary>
	''' Crops to a rectangle whose Top and Bottom are measured down from the page's top edge. A
	''' missing rectangle returns RC.Error without touching the page.
	''' </summary>
	Public Shared Function DoPageCanvasRectangle(ByRef pdfiumPage As Patagames.Pdf.Net.PdfPage, action As ITaskProc.CPageCanvasRectangle, cbData As ITaskProc.CDataCallback) As RC
		If IsNothing(action.rect) Then
			Return RC.Error
		End If
		Dim originalWidth As Decimal = CPDFiumCommon.GetPageWidth(pdfiumPage)
		Dim originalHeight As Decimal = CPDFiumCommon.GetPageHeight(pdfiumPage)
		Dim radianRotate As Decimal = CCommon.Gradus2Radian(pdfiumPage.Rotation * 90)
		' Width and Height are as displayed, so for a 90° or 270° page this swaps them back to the
		' unrotated size, e.g. 792 x 612 becomes 612 x 792. The Abs keeps the sizes positive.
		Dim realPageWidth As Decimal = Math.Abs(CDbl(originalWidth) * Math.Cos(CDbl(radianRotate)) + CDbl(originalHeight) * Math.Sin(CDbl(radianRotate)))
		Dim realPageHeight As Decimal = Math.Abs(CDbl(originalWidth) * Math.Sin(CDbl(radianRotate)) + CDbl(originalHeight) * Math.Cos(CDbl(radianRotate)))

		Dim l As Decimal = 0
		Dim t As Decimal = 0
		Dim r As Decimal = 0
		Dim b As Decimal = 0
		Select Case action.units
			Case ITaskProc.EUnitMeasure.percents
				' Percents scale the unrotated page size. For example, on a 612 x 792 page, a Left
				' of 10 gives l = 61.2 and a Bottom of 90 gives b = 712.8.
				l = CSng(realPageWidth) * action.rect.Left / 100.0F
				t = CSng(realPageHeight) * action.rect.Top / 100.0F
				r = CSng(realPageWidth) * action.rect.Right / 100.0F
				b = CSng(realPageHeight) * action.rect.Bottom / 100.0F
			Case Else
				' Pixels are converted at 72 dpi, so one pixel equals one PDF unit.
				l = Units2PDF(action.rect.Left, action.units, 72)
				t = Units2PDF(action.rect.Top, action.units, 72)
				r = Units2PDF(action.rect.Right, action.units, 72)
				b = Units2PDF(action.rect.Bottom, action.units, 72)
		End Select
		' PDF y grows upward, so the distances from the top are flipped. With the values above and
		' a Top of 10 (t = 79.2), the box spans y from 792 - 712.8 = 79.2 up to 792 - 79.2 =
		' 712.8.
		Patagames.Pdf.Pdfium.FPDFPage_SetCropBox(pdfiumPage.Handle, l, realPageHeight - b, r, realPageHeight - t)
		Patagames.Pdf.Pdfium.FPDFPage_SetMediaBox(pdfiumPage.Handle, l, realPageHeight - b, r, realPageHeight - t)
		CPDFiumCommon.ReloadPageToApplyChanges(pdfiumPage)
		Return RC.Ok
	End Function

	''' <summary>
	''' Shrinks the current box inward by four margins, with each side measured in the page's
	''' unrotated axes.
	''' </summary>
	Public Shared Function DoPageCropMargins(ByRef pdfiumPage As Patagames.Pdf.Net.PdfPage, action As ITaskProc.CPageCropMargins, cbData As ITaskProc.CDataCallback) As RC
		Dim originalWidth As Decimal = CPDFiumCommon.GetPageWidth(pdfiumPage)
		Dim originalHeight As Decimal = CPDFiumCommon.GetPageHeight(pdfiumPage)
		Dim radianRotate As Decimal = CCommon.Gradus2Radian(pdfiumPage.Rotation * 90)
		Dim realPageWidth As Decimal = Math.Abs(CDbl(originalWidth) * Math.Cos(CDbl(radianRotate)) + CDbl(originalHeight) * Math.Sin(CDbl(radianRotate)))
		Dim realPageHeight As Decimal = Math.Abs(CDbl(originalWidth) * Math.Sin(CDbl(radianRotate)) + CDbl(originalHeight) * Math.Cos(CDbl(radianRotate)))

		Dim l As Decimal = 0
		Dim t As Decimal = 0
		Dim r As Decimal = 0
		Dim b As Decimal = 0
		Dim tmpL, tmpT, tmpR, tmpB As Single
		Select Case action.units
			Case ITaskProc.EUnitMeasure.percents
				l = realPageWidth * action.left / 100
				t = realPageHeight * action.top / 100
				r = realPageWidth * action.right / 100
				b = realPageHeight * action.bottom / 100
			Case Else
				l = Units2PDF(action.left, action.units, 72)
				t = Units2PDF(action.top, action.units, 72)
				r = Units2PDF(action.right, action.units, 72)
				b = Units2PDF(action.bottom, action.units, 72)
		End Select
		' The existing crop box is the starting point, and if it cannot be read the media box is
		' used instead.
		If Not Patagames.Pdf.Pdfium.FPDFPage_GetCropBox(pdfiumPage.Handle, tmpL, tmpB, tmpR, tmpT) Then
			Patagames.Pdf.Pdfium.FPDFPage_GetMediaBox(pdfiumPage.Handle, tmpL, tmpB, tmpR, tmpT)
		End If
		' Left and bottom move inward by adding, while right and top move back by subtracting. For
		' example, a box of 0,0,612,792 with 36-point margins becomes 36,36,576,756.
		Patagames.Pdf.Pdfium.FPDFPage_SetCropBox(pdfiumPage.Handle, tmpL + l, tmpB + b, tmpR - r, tmpT - t)
		Patagames.Pdf.Pdfium.FPDFPage_SetMediaBox(pdfiumPage.Handle, tmpL + l, tmpB + b, tmpR - r, tmpT - t)
		CPDFiumCommon.ReloadPageToApplyChanges(pdfiumPage)
		Return RC.Ok
	End Function

	Public Shared Function DoPageAutocrop(ByRef pdfiumPage As Patagames.Pdf.Net.PdfPage,
	action As ITaskProc.CPageAutoCrop,
	cbData As ITaskProc.CDataCallback, ls As ITaskProc.CLoadingSettings) As RC

		If IsNothing(pdfiumPage) Then
			Return RC.Error
		End If

		Dim resolution As Integer = action.nPDFPageRenderResolution
		Dim tolerance As Decimal = action.tolerance
		Dim renderFlags As Patagames.Pdf.Enums.RenderFlags = Patagames.Pdf.Enums.RenderFlags.FPDF_LCD_TEXT Or
			Patagames.Pdf.Enums.RenderFlags.FPDF_RENDER_FORCEHALFTONE
		' When ls is Nothing the lookup yields Nothing, which CBool turns into False, so
		' annotations are drawn only when the setting is on.
		If CBool(ls?.GetValue("PDF.DrawAnnotations")) Then
			renderFlags = renderFlags Or Patagames.Pdf.Enums.RenderFlags.FPDF_ANNOT
		End If

		Dim originalWidth As Decimal = CPDFiumCommon.GetPageWidth(pdfiumPage)
		Dim originalHeight As Decimal = CPDFiumCommon.GetPageHeight(pdfiumPage)

		' The bitmap covers the displayed page size at the requested resolution, rounded up to
		' whole pixels.
		Dim canvasWidth As Integer = Math.Ceiling(CCommon.PDF2Pixels(originalWidth, resolution))
		Dim canvasHeight As Integer = Math.Ceiling(CCommon.PDF2Pixels(originalHeight, resolution))
		Using pageBitmap As New Patagames.Pdf.Net.PdfBitmap(canvasWidth, canvasHeight, Patagames.Pdf.Enums.BitmapFormats.FXDIB_Rgb)
			' The white fill forms the background the content search compares against. Render then
			' draws the page, and RenderForms draws form fields over it.
			pageBitmap.FillRect(0, 0, canvasWidth, canvasHeight, Patagames.Pdf.FS_COLOR.White)
			pdfiumPage.Render(pageBitmap, 0, 0, canvasWidth, canvasHeight, Patagames.Pdf.Enums.PageRotate.Normal, renderFlags)
			pdfiumPage.RenderForms(pageBitmap, 0, 0, canvasWidth, canvasHeight, Patagames.Pdf.Enums.PageRotate.Normal, renderFlags)
			Dim pix = DirectCast(pageBitmap.Image, Drawing.Bitmap)
			' The bitmap carries the render resolution, and the helper is asked for the rectangle
			' in 72-per-inch points.
			pix.SetResolution(resolution, resolution)
			Dim ret As RC
			Dim rect As Drawing.RectangleF = Nothing
			ret = CGDIImageHelper.GetCropRectByContent(pix, tolerance, ITaskProc.EUnitMeasure.points72, rect)
			' On failure the helper's code is returned before any box changes, and Using still
			' disposes the bitmap.
			If ret <> RC.Ok Then
				Return ret
			End If
			' Detection works top-down on the page as displayed (Render applies the page's own
			' rotation), so the rectangle is mapped back to unrotated page space.
			Dim l As Single = rect.Left, t As Single = originalHeight - rect.Top, r As Single = rect.Right, b As Single = originalHeight - rect.Bottom
			Select Case pdfiumPage.Rotation
				Case Patagames.Pdf.Enums.PageRotate.Rotate90
					l = rect.Top : t = rect.Right : r = rect.Bottom : b = rect.Left
				Case Patagames.Pdf.Enums.PageRotate.Rotate180
					' At 180 degrees both axes reverse. On a 612 x 792 page, a rect from 50,100 to
					' 500,700 becomes l 112, r 562, t 700, b 100.
					l = originalWidth - rect.Right : t = rect.Bottom : r = originalWidth - rect.Left : b = rect.Top
				Case Patagames.Pdf.Enums.PageRotate.Rotate270
					l = originalHeight - rect.Bottom : t = originalWidth - rect.Left : r = originalHeight - rect.Top : b = originalWidth - rect.Right
			End Select
			' Both boxes get the same rectangle, and the reload makes the page reflect it.
			CPDFiumCommon.SetCropBox(pdfiumPage, l, t, r, b)
			CPDFiumCommon.SetMediaBox(pdfiumPage, l, t, r, b)
			CPDFiumCommon.ReloadPageToApplyChanges(pdfiumPage)
		End Using
		Return RC.Ok
	End Function

End Class
