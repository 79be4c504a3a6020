Imports ZXing

''' <summary>
''' Barcodes on pages: Encode draws the barcode of a watermark (CBarcodeGenData) into a bitmap
''' sized to a share of the page, GetBarcodes reads the barcodes of a rendered page. Both work
''' through ZXing.Net, whose BarcodeFormat numbers ITaskProc.EBarcodeFormat repeats.
''' </summary>
Public Class CBarcoder

    ''' <summary>
    ''' Resolution of a barcode drawn for a page measured in points (PDF or printer units).
    ''' </summary>
    Private Const BarcodeDpi As Integer = 300

    ''' <summary>
    ''' Draws bcGenData.sContents (macros expanded with mw and pgi) as a barcode. With
    ''' imageSizePercentOfPageSize -1 the barcode gets bcGenData.width x height pixels (0 gives the
    ''' smallest size the format allows); otherwise it fills that percentage of the page
    ''' (pageWidth x pageHeight in unitMeasure), keeping the aspect of width x height where both
    ''' are set. The bitmap's resolution tells its size in points.
    ''' </summary>
    Public Shared Function Encode(bcGenData As ITaskProc.CBarcodeGenData, sLogFilePath As String, ByRef bmp As Bitmap,
                                  pageWidth As Decimal, pageHeight As Decimal, imageSizePercentOfPageSize As Decimal,
                                  mw As Utils.MacrosWrapper, pgi As CPathGeneratorInfo, unitMeasure As ITaskProc.EUnitMeasure) As Utils.RC
        bmp = Nothing
        If IsNothing(bcGenData) Then
            Return Utils.RC.InvalidParameter
        End If
        Try
            Dim sContents As String = bcGenData.sContents
            If Not IsNothing(mw) AndAlso Not IsNothing(pgi) AndAlso Not String.IsNullOrEmpty(sContents) Then
                sContents = CCommon.RenderWatermarkString(sContents, pgi, sLogFilePath, mw)
            End If
            If String.IsNullOrEmpty(sContents) Then
                Return Utils.RC.BarcodeContentEmpty
            End If

            Dim dpi As Integer = If(unitMeasure = ITaskProc.EUnitMeasure.pixels, 96, BarcodeDpi)
            Dim nWidth As Integer = CInt(bcGenData.width)
            Dim nHeight As Integer = CInt(bcGenData.height)
            If imageSizePercentOfPageSize <> -1 Then
                Dim boxWidth As Decimal = ToPixels(pageWidth * imageSizePercentOfPageSize / 100, unitMeasure, dpi)
                Dim boxHeight As Decimal = ToPixels(pageHeight * imageSizePercentOfPageSize / 100, unitMeasure, dpi)
                If bcGenData.width > 0 AndAlso bcGenData.height > 0 Then
                    Dim k As Decimal = Math.Min(boxWidth / bcGenData.width, boxHeight / bcGenData.height)
                    boxWidth = bcGenData.width * k
                    boxHeight = bcGenData.height * k
                End If
                nWidth = Math.Max(1, CInt(boxWidth))
                nHeight = Math.Max(1, CInt(boxHeight))
            End If

            Dim writer As New BarcodeWriter With {
                .Format = CType(bcGenData.fmt, BarcodeFormat),
                .Options = New Common.EncodingOptions With {
                    .Width = nWidth,
                    .Height = nHeight,
                    .Margin = CInt(bcGenData.margin),
                    .PureBarcode = bcGenData.bPureBarcode,
                    .GS1Format = bcGenData.bGS1Format
                },
                .Renderer = New Rendering.BitmapRenderer With {
                    .Foreground = bcGenData.clrForeground,
                    .Background = bcGenData.clrBackground,
                    .TextFont = New Font(bcGenData.sFontName, CSng(If(bcGenData.fontSize > 0, bcGenData.fontSize, 12D)), bcGenData.fontStyle, GraphicsUnit.Point)
                }
            }
            bmp = writer.Write(sContents)
            bmp.SetResolution(dpi, dpi)
            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(sLogFilePath, "CBarcoder.Encode() throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.InvalidWatermark
    End Function

    ''' <summary>
    ''' The texts of every barcode found on the bitmap, limited to the formats listed (each item an
    ''' EBarcodeFormat value or a sum of them); no list means every format. Never Nothing.
    ''' </summary>
    Public Shared Function GetBarcodes(bmp As Bitmap, naAcceptableBarcodeFormats As List(Of Integer)) As List(Of String)
        Dim texts As New List(Of String)
        Dim reader As New BarcodeReader With {.AutoRotate = True}
        reader.Options.TryHarder = True
        If Not IsNothing(naAcceptableBarcodeFormats) AndAlso naAcceptableBarcodeFormats.Any Then
            Dim formats As New List(Of BarcodeFormat)
            For Each f As BarcodeFormat In [Enum].GetValues(GetType(BarcodeFormat))
                ' Single formats only: one bit set.
                If f <> 0 AndAlso (f And (f - 1)) = 0 AndAlso naAcceptableBarcodeFormats.Any(Function(n) (n And f) <> 0) Then
                    formats.Add(f)
                End If
            Next
            reader.Options.PossibleFormats = formats
        End If
        Dim results As Result() = reader.DecodeMultiple(bmp)
        If Not IsNothing(results) Then
            For Each r As Result In results
                texts.Add(r.Text)
            Next
        End If
        Return texts
    End Function

    Private Shared Function ToPixels(value As Decimal, unitMeasure As ITaskProc.EUnitMeasure, dpi As Integer) As Decimal
        Select Case unitMeasure
            Case ITaskProc.EUnitMeasure.points72
                Return CCommon.PDF2Pixels(value, dpi)
            Case ITaskProc.EUnitMeasure.points100
                Return CCommon.Points2Pixels(value, dpi)
            Case ITaskProc.EUnitMeasure.inches
                Return value * dpi
            Case ITaskProc.EUnitMeasure.millimeters
                Return CCommon.MM2Pixels(value, dpi)
            Case ITaskProc.EUnitMeasure.centimeter
                Return CCommon.CM2Pixels(value, dpi)
        End Select
        Return value
    End Function

End Class
