Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Image helper based on GDI+ (System.Drawing): colour and blank-page tests of rendered pages,
''' crop-by-content rectangles, frame dimensions and encoders for the other helpers, and the
''' colour/gray page count of image files (EMF, WMF, PNG, BMP, JPEG, TIFF, GIF).
''' </summary>
Friend Class CGDIImageHelper
    Inherits CHelperCallbackBase

    Private m_sLogFilePath As String = Nothing
    Private m_sHelperFolder As String = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    Public Sub New(sHelperFolder As String, gs As ITaskProc.CGlobalSettings, pa As CPrintersAbilities)
        m_sLogFilePath = gs.m_sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_Callback = gs.Callback
        m_PrintersAbilities = pa
    End Sub

    Public Overrides Sub Dispose()
    End Sub

    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
                    ITaskProc.EFileType.Wmf, ITaskProc.EFileType.Png, ITaskProc.EFileType.Bmp,
                    ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Gif}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetColorPages}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function

    ''' <summary>
    ''' Counts the colour and gray frames of an image file within dataExchange.sPageRange. Each
    ''' frame is tested with IsColorBitmap against the two thresholds of dataExchange.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        Try
            Using img As Image = Image.FromFile(dataExchange.sFile)
                Dim dimension As FrameDimension = GetFrameDimensionID(CFileTools.GetFileExt(dataExchange.sFile))
                Dim nFrames As Integer = If(TypeOf img Is Metafile, 1, img.GetFrameCount(dimension))
                Dim pages As List(Of Integer) = CCommon.GetPagesListFromRanges(nFrames, If(dataExchange.sPageRange, "all"), False,
                                                                               ITaskProc.EPageRangeSelection.All, 1,
                                                                               CBool(ls?.GetValue("SkipRepeatedPages")))
                If IsNothing(pages) OrElse Not pages.Any Then
                    Return Utils.RC.NoPagesInRange
                End If
                For Each nPage As Integer In pages
                    If Not TypeOf img Is Metafile Then
                        img.SelectActiveFrame(dimension, nPage - 1)
                    End If
                    Using bmp As New Bitmap(img)
                        If IsColorBitmap(bmp, dataExchange.minColorPixelsQtyPercentThreshold, dataExchange.minColorChannelsDifferencePercentThreshold) Then
                            dataExchange.nColorPages += 1
                        Else
                            dataExchange.nGrayPages += 1
                        End If
                    End Using
                Next
            End Using
            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGDIImageHelper.CalculateColorPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return Utils.RC.BadImageFile
    End Function

#Region "Shared"
    ''' <summary>
    ''' TIFF (and every other multi-page format) keeps its frames as pages, GIF as time frames.
    ''' sFileExt may come with or without the dot.
    ''' </summary>
    Public Shared Function GetFrameDimensionID(sFileExt As String) As FrameDimension
        Select Case If(sFileExt, "").TrimStart("."c).ToLowerInvariant()
            Case "gif"
                Return FrameDimension.Time
            Case Else
                Return FrameDimension.Page
        End Select
    End Function

    ''' <summary>
    ''' The installed GDI+ encoder of the format, or Nothing.
    ''' </summary>
    Public Shared Function GetEncoder(format As ImageFormat) As ImageCodecInfo
        For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A page is colour when more than minColorPixelsQtyPercent percent of its pixels are colour
    ''' pixels, a pixel being colour when its largest channel difference exceeds
    ''' minColorChannelsDifferencePercent percent of the full scale. Transparent parts count as
    ''' white.
    ''' </summary>
    Public Shared Function IsColorBitmap(bmp As Bitmap, minColorPixelsQtyPercent As Decimal, minColorChannelsDifferencePercent As Decimal) As Boolean
        Dim nLimit As Integer = CInt(Math.Floor(255 * minColorChannelsDifferencePercent / 100))
        Dim nTotal As Long = 0
        Dim nColor As Long = CountPixels(bmp, nTotal, Function(r, g, b) Math.Max(r, Math.Max(g, b)) - Math.Min(r, Math.Min(g, b)) > nLimit)
        Return nColor > 0 AndAlso nColor * 100D > minColorPixelsQtyPercent * nTotal
    End Function

    ''' <summary>
    ''' A page is not empty when more than minEmptyPagePixelsQtyPercent percent of its pixels
    ''' differ from white by more than minColorChannelsDifferencePercent percent of the full scale
    ''' in some channel.
    ''' </summary>
    Public Shared Function IsNotEmptyBitmap(bmp As Bitmap, minEmptyPagePixelsQtyPercent As Decimal, minColorChannelsDifferencePercent As Decimal) As Boolean
        Dim nLimit As Integer = CInt(Math.Floor(255 * minColorChannelsDifferencePercent / 100))
        Dim nTotal As Long = 0
        Dim nInk As Long = CountPixels(bmp, nTotal, Function(r, g, b) 255 - Math.Min(r, Math.Min(g, b)) > nLimit)
        Return nInk > 0 AndAlso nInk * 100D > minEmptyPagePixelsQtyPercent * nTotal
    End Function

    ''' <summary>
    ''' The smallest rectangle holding every pixel that differs from white by more than tolerance
    ''' percent, in unitMeasure (from the bitmap's resolution), measured from the top-left corner.
    ''' A page with no content gives the whole page.
    ''' </summary>
    Public Shared Function GetCropRectByContent(bmp As Bitmap, tolerance As Decimal, unitMeasure As ITaskProc.EUnitMeasure, ByRef rect As RectangleF) As Utils.RC
        If IsNothing(bmp) Then
            Return Utils.RC.InvalidParameter
        End If
        Dim nLimit As Integer = CInt(Math.Floor(255 * tolerance / 100))
        Dim x0 As Integer = Integer.MaxValue, y0 As Integer = Integer.MaxValue, x1 As Integer = -1, y1 As Integer = -1
        Using bmp24 As Bitmap = ToRgb24OnWhite(bmp)
            Dim data As BitmapData = bmp24.LockBits(New Rectangle(0, 0, bmp24.Width, bmp24.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Try
                Dim line(data.Stride - 1) As Byte
                For y As Integer = 0 To data.Height - 1
                    Marshal.Copy(data.Scan0 + y * data.Stride, line, 0, data.Stride)
                    For x As Integer = 0 To data.Width - 1
                        Dim i As Integer = x * 3
                        If 255 - Math.Min(line(i), Math.Min(line(i + 1), line(i + 2))) > nLimit Then
                            x0 = Math.Min(x0, x) : x1 = Math.Max(x1, x)
                            y0 = Math.Min(y0, y) : y1 = Math.Max(y1, y)
                        End If
                    Next
                Next
            Finally
                bmp24.UnlockBits(data)
            End Try
        End Using
        If x1 < 0 Then
            x0 = 0 : y0 = 0 : x1 = bmp.Width - 1 : y1 = bmp.Height - 1
        End If
        Dim dpiX As Decimal = CCommon.DPItoValidValue(bmp.HorizontalResolution)
        Dim dpiY As Decimal = CCommon.DPItoValidValue(bmp.VerticalResolution)
        Dim left As Decimal = FromPixels(x0, dpiX, bmp.Width, unitMeasure)
        Dim top As Decimal = FromPixels(y0, dpiY, bmp.Height, unitMeasure)
        Dim right As Decimal = FromPixels(x1 + 1, dpiX, bmp.Width, unitMeasure)
        Dim bottom As Decimal = FromPixels(y1 + 1, dpiY, bmp.Height, unitMeasure)
        rect = RectangleF.FromLTRB(CSng(left), CSng(top), CSng(right), CSng(bottom))
        Return Utils.RC.Ok
    End Function
#End Region

#Region "Internals"
    Private Shared Function FromPixels(n As Integer, dpi As Decimal, nFull As Integer, unitMeasure As ITaskProc.EUnitMeasure) As Decimal
        Select Case unitMeasure
            Case ITaskProc.EUnitMeasure.percents
                Return If(nFull > 0, n * 100D / nFull, 0D)
            Case ITaskProc.EUnitMeasure.inches
                Return CCommon.Pixels2Inches(n, dpi)
            Case ITaskProc.EUnitMeasure.millimeters
                Return CCommon.Pixels2MM(n, dpi)
            Case ITaskProc.EUnitMeasure.centimeter
                Return CCommon.Pixels2MM(n, dpi) / 10
            Case ITaskProc.EUnitMeasure.points72
                Return CCommon.Pixels2PDF(n, dpi)
            Case ITaskProc.EUnitMeasure.points100
                Return CCommon.Pixels2Points(n, dpi)
        End Select
        Return n
    End Function

    ''' <summary>
    ''' A 24-bit copy of the bitmap drawn over white, so indexed, gray and alpha formats all read
    ''' the same way.
    ''' </summary>
    Private Shared Function ToRgb24OnWhite(bmp As Bitmap) As Bitmap
        Dim bmp24 As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format24bppRgb)
        bmp24.SetResolution(CCommon.DPItoValidValue(bmp.HorizontalResolution), CCommon.DPItoValidValue(bmp.VerticalResolution))
        Using g As Graphics = Graphics.FromImage(bmp24)
            g.Clear(Color.White)
            g.DrawImage(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        End Using
        Return bmp24
    End Function

    Private Shared Function CountPixels(bmp As Bitmap, ByRef nTotal As Long, test As Func(Of Integer, Integer, Integer, Boolean)) As Long
        Dim nFound As Long = 0
        Using bmp24 As Bitmap = ToRgb24OnWhite(bmp)
            Dim data As BitmapData = bmp24.LockBits(New Rectangle(0, 0, bmp24.Width, bmp24.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Try
                Dim line(data.Stride - 1) As Byte
                For y As Integer = 0 To data.Height - 1
                    Marshal.Copy(data.Scan0 + y * data.Stride, line, 0, data.Stride)
                    For x As Integer = 0 To data.Width - 1
                        Dim i As Integer = x * 3
                        If test(line(i + 2), line(i + 1), line(i)) Then
                            nFound += 1
                        End If
                    Next
                Next
                nTotal = CLng(data.Width) * data.Height
            Finally
                bmp24.UnlockBits(data)
            End Try
        End Using
        Return nFound
    End Function
#End Region

End Class
