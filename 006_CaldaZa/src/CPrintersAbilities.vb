' Resolves printer capabilities and page placement for print jobs, handing per-printer work to
' holder objects chosen by the configured PDF print API. Each public query looks the printer up
' through FindTheAbility, which creates, validates and caches a holder on first use, and then
' forwards the call. An unknown or invalid printer yields Nothing, False or a default.
' GetPrnPageMetrix computes where a source page lands on the printable area, using GetSrcPageSize
' for scaling and GetLeftTopPos for alignment, and memoizes each result by its arguments. The two
' Print overloads apply settings to the holder and then either drive event-based printing or spool
' an XPS file produced by a caller-supplied callback.
Imports System.Drawing.Printing
Imports FCUtils

Public Class CPrintersAbilities
    Implements IDisposable

#Region "CLASS MEMBERS"
    ''' <summary>
    ''' Holders keyed by printer name as given, with the default comparer, so the lookup is
    ''' case-sensitive; a Nothing value records a printer that failed validation, so it is not
    ''' probed again.
    ''' </summary>
    Private m_PrintersDictionary As New Dictionary(Of String, CPrinterAbilitiesHolder)
    ''' <summary>
    ''' Stays Nothing when the print mode matches neither known API; the default-printer and
    ''' installed-printer methods check for that before using it.
    ''' </summary>
    Private m_IntalledPrinters As CIntalledPrinters = Nothing
    ''' <summary>
    ''' Decides which holder and installed-printer implementations are created; it is copied from
    ''' the global settings in the constructor.
    ''' </summary>
    Private m_nPDFPrintMode As ITaskProc.EPDFPrintAPI = ITaskProc.EPDFPrintAPI.ePrintDocument
    ''' <summary>
    ''' Results of GetPrnPageMetrix, keyed by the joined string of all of its arguments.
    ''' </summary>
    Private m_PrnPageMetrixDictionary As New Dictionary(Of String, CPageMetrix)

    ''' <summary>
    ''' Passed to each new holder and used for error logging in both Print overloads.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Folder in which the XPS overload of Print builds its .xps file path.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
#End Region

#Region "CLASS CONSTRUCTOR"
    Public Sub New(ByVal gs As ITaskProc.CGlobalSettings, _
                   ByVal sHelperFolder As String)
        m_nPDFPrintMode = gs.m_nPDFPrintMode
        ' Only these two modes are handled, and FillPrinterData makes the same choice when it
        ' creates holders.
        Select Case m_nPDFPrintMode
            Case ITaskProc.EPDFPrintAPI.ePrintDocument
                m_IntalledPrinters = New CIntalledPrinters_PD
            Case ITaskProc.EPDFPrintAPI.eRichFramework
                m_IntalledPrinters = New CIntalledPrinters_RF
        End Select

        m_sHelperFolder = sHelperFolder
        m_sLogFilePath = gs.m_sLogFilePath
    End Sub
#End Region

#Region "CLASS DESTRUCTOR"
    ''' <summary>
    ''' Disposes each cached holder that is not Nothing and then empties the cache; Nothing entries
    ''' stand for printers that failed validation.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim prAb As KeyValuePair(Of String, CPrinterAbilitiesHolder)
        For Each prAb In m_PrintersDictionary
            If prAb.Value IsNot Nothing Then prAb.Value.Dispose()
        Next

        m_PrintersDictionary.Clear()
    End Sub
#End Region

#Region "CLASS METHODS"
    ''' <summary>
    ''' Ensures the cache has an entry for the printer and reports whether that entry is a usable
    ''' holder. For a name seen before, this returns the cached verdict; for a new name, Item throws
    ''' KeyNotFoundException, which is swallowed so control falls through to creating a holder.
    ''' </summary>
    Private Function FillPrinterData(ByVal sPrinterName As String) As Boolean
        Try
            Return Not Information.IsNothing(m_PrintersDictionary.Item(sPrinterName))
        Catch ex As Exception
        End Try

        ' A new holder is validated once; a failed one is disposed and stored as Nothing, so later
        ' calls return False without probing the printer again.
        Select Case m_nPDFPrintMode
            Case ITaskProc.EPDFPrintAPI.ePrintDocument
                Dim v As New CPrinterAbilitiesHolder_PD(sPrinterName, m_sLogFilePath)
                Dim bValid As Boolean = v.ValidatePrinter
                If Not bValid Then v.Dispose()
                m_PrintersDictionary.Add(key:=sPrinterName, value:=If(bValid, v, Nothing))
            Case ITaskProc.EPDFPrintAPI.eRichFramework
                Dim v As New CPrinterAbilitiesHolder_RF(sPrinterName, m_sLogFilePath)
                Dim bValid As Boolean = v.ValidatePrinter
                If Not bValid Then v.Dispose()
                m_PrintersDictionary.Add(key:=sPrinterName, value:=If(bValid, v, Nothing))
            ' An unrecognised print mode creates and caches nothing, so every call with it takes
            ' this path again and returns False.
            Case Else
                Return False
        End Select

        ' Reads back the entry just added to turn it into the Boolean result.
        Try
            Return Not Information.IsNothing(m_PrintersDictionary.Item(sPrinterName))
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the cached, validated holder for a name, or Nothing for an empty name, an invalid
    ''' printer or an unhandled print mode. Because it goes through FillPrinterData, the first call
    ''' with any new name probes and caches that printer, whichever public method made the call.
    ''' </summary>
    Private Function FindTheAbility(ByVal sPrinterName As String) As CPrinterAbilitiesHolder
        ' Checked first because FillPrinterData calls Add outside any Try, and Add throws
        ' ArgumentNullException for a Nothing key.
        If String.IsNullOrEmpty(sPrinterName) Then Return Nothing

        If Not FillPrinterData(sPrinterName) Then Return Nothing

        Try
            Return m_PrintersDictionary.Item(sPrinterName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Like the other forwarding queries below, returns Nothing when the printer cannot be
    ''' resolved, and otherwise the holder's answer for the requested paper size id.
    ''' </summary>
    Public Function GetPageSize(ByVal sPrinterName As String,
                                ByVal sizeID As ITaskProc.EPaperSizeId) As PaperSize
        GetPageSize = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        GetPageSize = v.GetPageSize(sizeID)
        If Information.IsNothing(GetPageSize) Then GetPageSize = Nothing
    End Function

    ''' <summary>
    ''' Asks the holder for the paper size that matches the given dimensions; the units and the
    ''' matching rule belong to the holder.
    ''' </summary>
    Public Function FindPageSize(ByVal sPrinterName As String,
                                 ByVal size As SizeF) As PaperSize
        FindPageSize = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        FindPageSize = v.FindPageSize(size)
        If Information.IsNothing(FindPageSize) Then FindPageSize = Nothing
    End Function

    ''' <summary>
    ''' Same lookup as FindPageSize, but it returns the System.Printing media size type instead of a
    ''' PaperSize.
    ''' </summary>
    Public Function FindPageMediaSize(ByVal sPrinterName As String,
                                      ByVal size As SizeF) As System.Printing.PageMediaSize
        FindPageMediaSize = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        FindPageMediaSize = v.FindPageMediaSize(size)
        If IsNothing(FindPageMediaSize) Then Return Nothing
    End Function

    ''' <summary>
    ''' Maps the tray id to one of the printer's PaperSource entries through the holder.
    ''' </summary>
    Public Function GetPaperSource(ByVal sPrinterName As String,
                                   ByVal sourceID As ITaskProc.ESourceTrayId) As PaperSource
        GetPaperSource = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        GetPaperSource = v.GetPaperSource(sourceID)
        If Information.IsNothing(GetPaperSource) Then GetPaperSource = Nothing
    End Function

    Public Function GetLandscape(ByVal sPrinterName As String,
                                 ByVal nPageOrientation As ITaskProc.EPageOrientation) As Boolean
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        ' Return Nothing in a Boolean function yields False, so an unresolved printer reads as not
        ' landscape.
        If Information.IsNothing(v) Then Return Nothing

        Return v.GetLandscape(nPageOrientation)
    End Function

    Public Function GetDuplex(ByVal sPrinterName As String,
                              ByVal nDuplexMode As ITaskProc.EDuplexMode) As Drawing.Printing.Duplex
        ' Duplex.Default is the fallback when the printer cannot be resolved.
        GetDuplex = Drawing.Printing.Duplex.Default
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        GetDuplex = v.GetDuplex(nDuplexMode)
    End Function

    Public Function GetResolution(ByVal sPrinterName As String,
                                  ByVal nResolutionID As Integer) As PrinterResolution
        GetResolution = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        GetResolution = v.GetResolution(nResolutionID)
        If Information.IsNothing(GetResolution) Then GetResolution = Nothing
    End Function

    ''' <summary>
    ''' Builds the settings storage from a QueryPageSettings event; the overload below builds it
    ''' from a paper size instead.
    ''' </summary>
    Public Function GetPageSettingsStorage(ByVal sPrinterName As String,
                                           ByVal ev As QueryPageSettingsEventArgs) As CPageSettingsStorage
        GetPageSettingsStorage = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        GetPageSettingsStorage = v.GetPageSettingsStorage(ev)
        If Information.IsNothing(GetPageSettingsStorage) Then GetPageSettingsStorage = Nothing
    End Function

    Public Function GetPageSettingsStorage(ByVal sPrinterName As String,
                                           ByVal pageSize As PaperSize) As CPageSettingsStorage
        GetPageSettingsStorage = Nothing
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Exit Function

        GetPageSettingsStorage = v.GetPageSettingsStorage(pageSize)
        If Information.IsNothing(GetPageSettingsStorage) Then GetPageSettingsStorage = Nothing
    End Function

    ''' <summary>
    ''' Naming a printer not seen before still probes and caches it before its session is released.
    ''' </summary>
    Public Sub ReleaseSession(ByVal sPrinterName As String)
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Return

        v.ReleaseSession()
    End Sub

    ''' <summary>
    ''' Scales the source page size in place, always by one factor for both sides. The destination
    ''' height comes before the width in the parameter list. When auto-rotation is None and the page
    ''' is turned by 90 or 270 degrees, the source width is measured against the destination height
    ''' and the height against the width, because the page will lie sideways. AsIs and any unlisted
    ''' mode leave the size unchanged. In Fit and Fill, a zero source side makes the Decimal
    ''' division throw DivideByZeroException.
    ''' </summary>
    Private Sub GetSrcPageSize(ByVal nScaleMode As ITaskProc.EScaleMode,
                               ByRef srcPageWidth As Decimal,
                               ByRef srcPageHeight As Decimal,
                               ByVal dstHeight As Decimal,
                               ByVal dstWidth As Decimal,
                               ByVal nAutoRotate As ITaskProc.EAutoRotation,
                               ByVal bRotAngle90_270 As Boolean,
                               ByVal nZoomPercent As Integer)
        Select Case nScaleMode
            Case ITaskProc.EScaleMode.ZoomLevel
                ' Example: 200 x 100 at 150 percent becomes 300 x 150; the destination sizes are
                ' ignored in this mode.
                Dim zoomPercent As Double = nZoomPercent / 100
                srcPageWidth = Convert.ToDecimal(Convert.ToDouble(srcPageWidth) * zoomPercent)
                srcPageHeight = Convert.ToDecimal(Convert.ToDouble(srcPageHeight) * zoomPercent)
                Exit Sub

            ' Shrink only reduces: the smaller ratio makes both sides fit, and a page already
            ' inside is left alone. Example: 800 x 600 into 400 x 400 gives ratios 0.5 and 0.667,
            ' so the result is 400 x 300.
            Case ITaskProc.EScaleMode.Shrink
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    If srcPageWidth > dstHeight Or srcPageHeight > dstWidth Then
                        Dim ratio1 As Decimal = dstHeight / srcPageWidth
                        Dim ratio2 As Decimal = dstWidth / srcPageHeight
                        Dim ratio As Decimal = Math.Min(ratio1, ratio2)
                        srcPageWidth = srcPageWidth * ratio
                        srcPageHeight = srcPageHeight * ratio
                    End If
                Else
                    If srcPageWidth > dstWidth Or srcPageHeight > dstHeight Then
                        Dim ratio1 As Decimal = dstWidth / srcPageWidth
                        Dim ratio2 As Decimal = dstHeight / srcPageHeight
                        Dim ratio As Decimal = Math.Min(ratio1, ratio2)
                        srcPageWidth = srcPageWidth * ratio
                        srcPageHeight = srcPageHeight * ratio
                    End If
                End If
                Exit Sub

            ' Fit scales up or down by the smaller ratio, so the page touches the destination on
            ' one axis; 200 x 100 into 400 x 400 gives ratio 2, so 400 x 200.
            Case ITaskProc.EScaleMode.Fit
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    Dim ratio1 As Decimal = dstHeight / srcPageWidth
                    Dim ratio2 As Decimal = dstWidth / srcPageHeight
                    Dim ratio As Decimal = Math.Min(ratio1, ratio2)
                    srcPageWidth = srcPageWidth * ratio
                    srcPageHeight = srcPageHeight * ratio
                Else
                    Dim ratio1 As Decimal = dstWidth / srcPageWidth
                    Dim ratio2 As Decimal = dstHeight / srcPageHeight
                    Dim ratio As Decimal = Math.Min(ratio1, ratio2)
                    srcPageWidth = srcPageWidth * ratio
                    srcPageHeight = srcPageHeight * ratio
                End If
                Exit Sub

            ' Fill takes the larger ratio, so the page covers the destination and overflows on one
            ' axis: 800 x 600 into 400 x 400 gives 0.667, about 533 x 400.
            Case ITaskProc.EScaleMode.Fill
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    Dim ratio1 As Decimal = dstHeight / srcPageWidth
                    Dim ratio2 As Decimal = dstWidth / srcPageHeight
                    Dim ratio As Decimal = Math.Max(ratio1, ratio2)
                    srcPageWidth = srcPageWidth * ratio
                    srcPageHeight = srcPageHeight * ratio
                Else
                    Dim ratio1 As Decimal = dstWidth / srcPageWidth
                    Dim ratio2 As Decimal = dstHeight / srcPageHeight
                    Dim ratio As Decimal = Math.Max(ratio1, ratio2)
                    srcPageWidth = srcPageWidth * ratio
                    srcPageHeight = srcPageHeight * ratio
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds the alignment shift to x and y, which arrive holding the user offsets, so offsets and
    ''' alignment combine. Left and Top add nothing. Center, Right and Bottom place the page within
    ''' the printable span, which is the page size minus both margins on that axis. Example: page
    ''' width 600, margins 20 and 40, source width 400; Center adds 100 - 30 = 70, which equals (540
    ''' - 400) / 2. A source larger than the printable span gives a negative shift.
    ''' </summary>
    Private Sub GetLeftTopPos(ByVal nHorAlign As ITaskProc.EHAlign,
                              ByVal nVerAlign As ITaskProc.EVAlign,
                              ByRef x As Decimal,
                              ByRef y As Decimal,
                              ByVal prnPageHeight As Decimal,
                              ByVal prnPageWidth As Decimal,
                              ByVal srcPageWidth As Decimal,
                              ByVal srcPageHeight As Decimal,
                              ByVal nAutoRotate As ITaskProc.EAutoRotation,
                              ByVal bRotAngle90_270 As Boolean,
                              ByVal prnPageMarginYTop As Decimal,
                              ByVal prnPageMarginXLeft As Decimal,
                              ByVal prnPageMarginYBottom As Decimal,
                              ByVal prnPageMarginXRight As Decimal)
        Select Case nHorAlign
            Case ITaskProc.EHAlign.Center
                ' For a page turned 90 or 270 degrees with no auto-rotation, the horizontal span
                ' is taken from the page height and the top and bottom margins.
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    x += ((prnPageHeight - srcPageWidth) / 2)
                    x -= ((prnPageMarginYTop + prnPageMarginYBottom) / 2)
                Else
                    x += ((prnPageWidth - srcPageWidth) / 2)
                    x -= ((prnPageMarginXLeft + prnPageMarginXRight) / 2)
                End If
            Case ITaskProc.EHAlign.Right
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    x += (prnPageHeight - srcPageWidth)
                    x -= (prnPageMarginYTop + prnPageMarginYBottom)
                Else
                    x += (prnPageWidth - srcPageWidth)
                    x -= (prnPageMarginXLeft + prnPageMarginXRight)
                End If
        End Select

        ' Vertical placement mirrors the horizontal one, switching to the page width and the left
        ' and right margins for a sideways page.
        Select Case nVerAlign
            Case ITaskProc.EVAlign.Center
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    y += ((prnPageWidth - srcPageHeight) / 2)
                    y -= ((prnPageMarginXLeft + prnPageMarginXRight) / 2)
                Else
                    y += ((prnPageHeight - srcPageHeight) / 2)
                    y -= ((prnPageMarginYTop + prnPageMarginYBottom) / 2)
                End If
            Case ITaskProc.EVAlign.Bottom
                If nAutoRotate = ITaskProc.EAutoRotation.None And bRotAngle90_270 Then
                    y += (prnPageWidth - srcPageHeight)
                    y -= (prnPageMarginXLeft + prnPageMarginXRight)
                Else
                    y += (prnPageHeight - srcPageHeight)
                    y -= (prnPageMarginYTop + prnPageMarginYBottom)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Computes and caches the placement of a source page on the printable area: the rotation angle
    ''' to use, the source rectangle with its position and scaled size, and the printable rectangle
    ''' at the origin. Margins are subtracted from the page size, and auto-rotation may swap the
    ''' printer axes. Scaling and alignment follow, and AsIs or ZoomLevel pages that would run past
    ''' the printable area are then shrunk into the space that remains.
    ''' </summary>
    Public Function GetPrnPageMetrix(ByVal srcPageWidth As Decimal,
                                     ByVal srcPageHeight As Decimal,
                                     ByVal prnPageMarginXLeft As Decimal,
                                     ByVal prnPageMarginYTop As Decimal,
                                     ByVal prnPageMarginXRight As Decimal,
                                     ByVal prnPageMarginYBottom As Decimal,
                                     ByVal prnPageWidth As Decimal,
                                     ByVal prnPageHeight As Decimal,
                                     ByVal nAutoRotate As ITaskProc.EAutoRotation,
                                     ByVal nScaleMode As ITaskProc.EScaleMode,
                                     ByVal nHorAlign As ITaskProc.EHAlign,
                                     ByVal nVerAlign As ITaskProc.EVAlign,
                                     ByVal rotAngle As Integer,
                                     ByVal horOffset As Decimal,
                                     ByVal verOffset As Decimal,
                                     ByVal nZoomPercent As Integer) As CPageMetrix
        ' Every parameter goes into the key. A hit returns the same cached
        ' CPageMetrix instance to every caller.
        Dim sFuncParamKey As String = srcPageWidth.ToString + "|" + srcPageHeight.ToString + "|" + prnPageMarginXLeft.ToString + "|" + prnPageMarginYTop.ToString + "|" + _
                                        prnPageMarginXRight.ToString + "|" + prnPageMarginYBottom.ToString + "|" + prnPageWidth.ToString + "|" + prnPageHeight.ToString + "|" + _
                                        nAutoRotate.ToString + "|" + nScaleMode.ToString + "|" + nHorAlign.ToString + "|" + nVerAlign.ToString + "|" + _
                                        rotAngle.ToString + "|" + horOffset.ToString + "|" + verOffset.ToString + "|" + nZoomPercent.ToString
        ' Item throws on a miss, and the swallowed exception leads to the computation below.
        Try
            Return m_PrnPageMetrixDictionary.Item(sFuncParamKey)
        Catch ex As Exception
        End Try

        ' Printable area. Example: a 600 x 800 page with left 20, top 30, right 40 and bottom 50
        ' margins gives 540 x 720.
        Dim prnWidth As Decimal = prnPageWidth - (prnPageMarginXLeft + prnPageMarginXRight)
        Dim prnHeight As Decimal = prnPageHeight - (prnPageMarginYTop + prnPageMarginYBottom)
        Dim horPos As Decimal = horOffset
        Dim verPos As Decimal = verOffset
        ' Taken from the requested angle before auto-rotation can change rotAngle; the helpers
        ' only use it when auto-rotation is None, and in that case rotAngle is never changed.
        Dim rotValue As Boolean = (rotAngle = 90 Or rotAngle = -90 Or rotAngle = 270 Or rotAngle = -270)

        ' Turns the printer frame when auto-rotation is on, neither the source nor the printable
        ' area is square, and their orientations differ. Example: an 800 x 600 source on a 500 x
        ' 700 printable area swaps the area to 700 x 500.
        If nAutoRotate <> ITaskProc.EAutoRotation.None And Not (srcPageWidth = srcPageHeight) And Not (prnWidth = prnHeight) And
           Not ((srcPageWidth > srcPageHeight) = (prnWidth > prnHeight)) Then
            ' Page size, margins and printable size are all swapped so later steps work in the
            ' turned frame; left pairs with top and right pairs with bottom.
            Dim tempD As Decimal = prnPageWidth
            prnPageWidth = prnPageHeight
            prnPageHeight = tempD

            tempD = prnPageMarginXLeft
            prnPageMarginXLeft = prnPageMarginYTop
            prnPageMarginYTop = tempD

            tempD = prnWidth
            prnWidth = prnHeight
            prnHeight = tempD

            tempD = prnPageMarginXRight
            prnPageMarginXRight = prnPageMarginYBottom
            prnPageMarginYBottom = tempD

            ' Normalises the angle into (-180, 180], so 270 becomes -90; the clockwise and
            ' counter-clockwise modes then replace it with a fixed 90 or -90.
            If rotAngle <= -180 Then
                rotAngle += 360
            ElseIf rotAngle > 180 Then
                rotAngle -= 360
            End If

            Select Case nAutoRotate
                Case ITaskProc.EAutoRotation.Clockwise : rotAngle = 90
                Case ITaskProc.EAutoRotation.CounterClockwise : rotAngle = -90
            End Select
        ElseIf nAutoRotate <> ITaskProc.EAutoRotation.None Then
            ' Auto-rotation is on but no turn is needed, so any requested angle is dropped.
            rotAngle = 0
        End If

        ' The printable size is the destination, and its height is passed before its width to
        ' match GetSrcPageSize's parameter order.
        GetSrcPageSize(nScaleMode, srcPageWidth, srcPageHeight, prnHeight, prnWidth, _
                       nAutoRotate, rotValue, nZoomPercent)
        ' horPos and verPos start at the offsets and receive the alignment shift; the full page
        ' size and margins are passed so the shift lands within the printable area.
        GetLeftTopPos(nHorAlign, nVerAlign, horPos, verPos, prnPageHeight, prnPageWidth, _
                      srcPageWidth, srcPageHeight, nAutoRotate, rotValue, _
                      prnPageMarginYTop, prnPageMarginXLeft, prnPageMarginYBottom, prnPageMarginXRight)

        Select Case nScaleMode
            Case ITaskProc.EScaleMode.AsIs, ITaskProc.EScaleMode.ZoomLevel
                ' Tests whether the positioned page runs past the printable area on either axis.
                If (verPos + srcPageHeight > prnHeight) Or (horPos + srcPageWidth > prnWidth) Then
                    ' The new size is the space left below and to the right of the offsets, where
                    ' the page is aligned again. When an offset is already beyond the edge, the
                    ' full printable size is used instead.
                    horPos = horOffset
                    verPos = verOffset
                    ' Example: printable height 700, offset 100 and source height 900 give 900 -
                    ' 300 = 400, the room below the offset; an offset of 800 gives -100, so 700 is
                    ' used.
                    Dim newSrcPageHeight As Decimal = srcPageHeight - (verPos + srcPageHeight - prnHeight)
                    newSrcPageHeight = If(newSrcPageHeight > 0, newSrcPageHeight, prnHeight)
                    Dim newSrcPageWidth As Decimal = srcPageWidth - (horPos + srcPageWidth - prnWidth)
                    newSrcPageWidth = If(newSrcPageWidth > 0, newSrcPageWidth, prnWidth)
                    ' reduce area of source page if it is NOT complianced by printable area
                    GetSrcPageSize(ITaskProc.EScaleMode.Shrink, srcPageWidth, srcPageHeight, newSrcPageHeight, newSrcPageWidth, _
                                   ITaskProc.EAutoRotation.None, False, nZoomPercent)
                    ' Aligns within the remaining area with zero margins and adds the shift to the
                    ' offsets.
                    GetLeftTopPos(nHorAlign, nVerAlign, horPos, verPos, newSrcPageHeight, newSrcPageWidth, _
                                  srcPageWidth, srcPageHeight, ITaskProc.EAutoRotation.None, False, _
                                  0, 0, 0, 0)
                End If
        End Select

        ' Decimals are narrowed to Single for the RectangleF values; the printable rectangle uses
        ' the possibly swapped printable size.
        Dim pm As New CPageMetrix(rotAngle, _
                                  New RectangleF(Convert.ToSingle(horPos), _
                                                 Convert.ToSingle(verPos), _
                                                 Convert.ToSingle(srcPageWidth), _
                                                 Convert.ToSingle(srcPageHeight)), _
                                  New RectangleF(0, 0, _
                                                 Convert.ToSingle(prnWidth), _
                                                 Convert.ToSingle(prnHeight)))
        ' Stored only after a miss, so Add cannot meet a duplicate key.
        m_PrnPageMetrixDictionary.Add(sFuncParamKey, pm)
        Return pm
    End Function

    ''' <summary>
    ''' Applies the settings to the printer's holder without a page-source callback and prints
    ''' through the given event handlers, returning the holder's result. Missing settings, an empty
    ''' name or an unusable printer give InvalidParameter. If an exception is thrown, it is logged,
    ''' the holder's session is released and InternalError is returned.
    ''' </summary>
    Public Function Print(ByVal prnSettings As ITaskProc.CPrintSettings,
                          ByVal sPrintJobName As String,
                          qpsHanhler As QueryPageSettingsEventHandler,
                          ppeHanhler As PrintPageEventHandler) As Utils.RC
        Dim sPrinterName As String = If(prnSettings IsNot Nothing, prnSettings.sPrinterName, Nothing)
        If Information.IsNothing(sPrinterName) Then sPrinterName = Nothing

        ' VB string equality treats Nothing and the empty string as equal, so either value matches
        ' here.
        Select Case sPrinterName
            Case Is = Nothing, String.Empty : Return Utils.RC.InvalidParameter
        End Select

        Dim ab As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(ab) Then Return Utils.RC.InvalidParameter

        Try
            ab.ChangePrinterSettings(prnSettings, sPrintJobName, Nothing)
            Return ab.Print(qpsHanhler, ppeHanhler)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrintersAbilities() throws an exception: '" + ex.Message + "'")
            ab.ReleaseSession()
        End Try
        Return Utils.RC.InternalError
    End Function

    ''' <summary>
    ''' Makes the same checks as the other overload, but here the caller's callback renders an XPS
    ''' file that the holder then prints; a Nothing callback throws inside the Try and ends as
    ''' InternalError.
    ''' </summary>
    Public Function Print(ByVal prnSettings As ITaskProc.CPrintSettings,
                          ByVal sPrintJobName As String,
                          createXPSHanhler As CreatXPSForPrintingDelegate,
                          setPageSourceHandlers As SetPageSourceDelegate) As Utils.RC
        Dim sPrinterName As String = If(prnSettings IsNot Nothing, prnSettings.sPrinterName, Nothing)
        If Information.IsNothing(sPrinterName) Then sPrinterName = Nothing

        Select Case sPrinterName
            Case Is = Nothing, String.Empty : Return Utils.RC.InvalidParameter
        End Select

        Dim ab As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(ab) Then Return Utils.RC.InvalidParameter

        Try
            ab.ChangePrinterSettings(prnSettings, sPrintJobName, setPageSourceHandlers)
            ' The path is the job name's file name plus .xps inside the helper folder, passed
            ' through CreateUnicueFileName with the maximum path length.
            Dim file As String = CFileTools.CombinePath(m_sHelperFolder,
                                                        CFileTools.GetFileName(sPrintJobName) & ".xps")
            Dim sXpsFile As String = CFileTools.CreateUnicueFileName(file, False, CFileTools.m_nMaxPathLen)
            ' The path goes in ByRef, so if the callback changes it, the holder prints the changed
            ' path.
            Dim frc As Utils.RC = createXPSHanhler.Invoke(sXpsFile, ab.GetPrintTicket, ab.GetPrintCapabilities)
            ' RC converts to Boolean, so any nonzero code from the callback is returned as is and
            ' nothing is printed.
            If frc Then Return frc
            Return ab.Print(sPrintJobName, sXpsFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrintersAbilities() throws an exception: '" + ex.Message + "'")
            ab.ReleaseSession()
        End Try
        Return Utils.RC.InternalError
    End Function

    Public Function GetDefaultPrinterName(ByVal bStartNewSession As Boolean) As String
        ' The null-conditional call gives Nothing when no installed-printer helper exists for the
        ' print mode.
        Dim sName As String = m_IntalledPrinters?.GetDefaultPrinterName(bStartNewSession)
        If Information.IsNothing(sName) Then sName = Nothing
        Return sName
    End Function

    Public Function GetInstalledPrinters(ByVal bStartNewSession As Boolean) As List(Of String)
        Dim prnList As List(Of String) = m_IntalledPrinters?.GetInstalledPrinters(bStartNewSession)
        If Information.IsNothing(prnList) Then prnList = Nothing
        Return prnList
    End Function

    Public Function SetDefaultPrinter(ByVal sPrinter As String) As Boolean
        If m_IntalledPrinters Is Nothing Then Return False
        Return m_IntalledPrinters.SetDefaultPrinter(sPrinter)
    End Function

    ''' <summary>
    ''' FindTheAbility only hands back holders that passed validation when first cached; this runs
    ''' the holder's check again. An unusable printer returns False, because Nothing in a Boolean
    ''' function is False.
    ''' </summary>
    Public Function ValidatePrinter(ByVal sPrinterName As String) As Boolean
        Dim v As CPrinterAbilitiesHolder = FindTheAbility(sPrinterName)
        If Information.IsNothing(v) Then Return Nothing

        Return v.ValidatePrinter
    End Function
#End Region
End Class
