''' <summary>
''' One document that CAcrobatHelper holds open in Acrobat: the AVDoc ("AcroExch.AVDoc", which
''' opens PDF files and, converting them as Acrobat does, images and text), its PDDoc and the
''' JavaScript object the processing functions work through.
''' </summary>
Friend Class CAcrobatDocument
    Private Const m_sAVDocID As String = "AcroExch.AVDoc"

    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private m_AVDoc As Object = Nothing
    Private m_PDDoc As Object = Nothing

    Public Sub New(ByVal ls As ITaskProc.CLoadingSettings)
        m_LoadingSettings = ls
    End Sub

    ''' <summary>
    ''' A file Acrobat refuses (AVDoc.Open returns False) or that gives no PDDoc is BadOpen, so the
    ''' caller may try another helper. A failed CreateObject throws to the caller.
    ''' </summary>
    Public Function OpenFile(ByVal sFile As String) As Utils.RC
        CloseDoc()
        m_AVDoc = CreateObject(m_sAVDocID)
        If Not CBool(m_AVDoc.Open(sFile, "")) Then
            CloseDoc()
            Return Utils.RC.BadOpen
        End If
        m_PDDoc = m_AVDoc.GetPDDoc()
        If Not CCOMHelper.ValidateObject(m_PDDoc) Then
            CloseDoc()
            Return Utils.RC.BadOpen
        End If
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Closes the view without saving; the document is never written back.
    ''' </summary>
    Public Sub CloseDoc()
        Try
            If Not IsNothing(m_AVDoc) Then
                m_AVDoc.Close(True)
            End If
        Catch ex As Exception
        End Try
        CCOMHelper.ReleaseCOMServer(m_PDDoc)
        CCOMHelper.ReleaseCOMServer(m_AVDoc)
        m_PDDoc = Nothing
        m_AVDoc = Nothing
    End Sub

    Public Function GetPagesQuantity(ByRef nPages As Integer) As Utils.RC
        nPages = 0
        If IsNothing(m_PDDoc) Then
            Return Utils.RC.NotInitialized
        End If
        Try
            nPages = CInt(m_PDDoc.GetNumPages())
        Catch ex As Exception
            Return Utils.RC.GetPageInfoFailed
        End Try
        ' GetNumPages answers -1 when the document can't be read.
        Return If(nPages > 0, Utils.RC.Ok, Utils.RC.GetPageInfoFailed)
    End Function

    Public Function GetJSObject(ByRef jsObject As Object) As Utils.RC
        jsObject = Nothing
        If IsNothing(m_PDDoc) Then
            Return Utils.RC.NotInitialized
        End If
        Try
            jsObject = m_PDDoc.GetJSObject()
        Catch ex As Exception
            Return Utils.RC.COMExcept
        End Try
        Return If(IsNothing(jsObject), Utils.RC.COMExcept, Utils.RC.Ok)
    End Function

    ''' <summary>
    ''' Stamps the watermark's text (its macros expanded per page) on each page that both the
    ''' printed range (sAdoptedPageRange with nPageRangeSelection) and the watermark's own range
    ''' hold, through the document's addWatermarkFromText.
    ''' </summary>
    Public Function DrawTextWatermark(ByVal watermark As ITaskProc.CTextOnPageWatermark, ByVal mw As Utils.MacrosWrapper,
                                      ByVal nPageRangeSelection As ITaskProc.EPageRangeSelection, ByVal sAdoptedPageRange As String) As Utils.RC
        If IsNothing(watermark) OrElse String.IsNullOrEmpty(watermark.sTemplate) Then
            Return Utils.RC.NoErr_NothingToDo
        End If
        Dim jsObject As Object = Nothing
        Dim nTotalPages As Integer = 0
        Dim rc As Utils.RC = GetJSObject(jsObject)
        If Utils.RC.Ok = rc Then
            rc = GetPagesQuantity(nTotalPages)
        End If
        If Utils.RC.Ok <> rc Then
            Return rc
        End If

        Dim bSkipRepeatedPages As Boolean = CBool(m_LoadingSettings.GetValue("SkipRepeatedPages"))
        Dim printedPages As List(Of Integer) = CCommon.GetPagesListFromAdoptedRange(sAdoptedPageRange, nTotalPages, False, nPageRangeSelection)
        Dim watermarkPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, watermark.sPageRange, False, watermark.nPageRangeSelection, 1, bSkipRepeatedPages)
        If IsNothing(printedPages) OrElse IsNothing(watermarkPages) Then
            Return Utils.RC.EmptyRange
        End If

        ' Acrobat's align constants: left 0, center 1, right 2, top 3, bottom 4.
        Dim nHorizAlign As Integer = If(watermark.nHorPosition = ITaskProc.EHAlign.Left, 0, If(watermark.nHorPosition = ITaskProc.EHAlign.Right, 2, 1))
        Dim nVertAlign As Integer = If(watermark.nVertPosition = ITaskProc.EVAlign.Top, 3, If(watermark.nVertPosition = ITaskProc.EVAlign.Bottom, 4, 1))
        Dim bPercentage As Boolean = (watermark.offsetSizeUnit = ITaskProc.EUnitMeasure.percents)
        ' Acrobat turns the text counterclockwise.
        Dim nRotation As Integer = If(watermark.rotDirection = ITaskProc.ERotationDirection.Clockwise, -watermark.nRotAngleGrad, watermark.nRotAngleGrad)
        Dim fontColor As Color = CType(watermark.fontColor, Color)
        Dim aColor As Object() = {"RGB", fontColor.R / 255.0, fontColor.G / 255.0, fontColor.B / 255.0}

        For Each nPage As Integer In printedPages.Distinct()
            If Not watermarkPages.Contains(nPage) Then
                Continue For
            End If
            Dim pgi As New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile, mw.srcFilepath, "pdf", nPage, "", nTotalPages)
            Dim sText As String = CCommon.RenderWatermarkString(watermark.sTemplate, pgi, Nothing, mw)
            If bPercentage OrElse watermark.fontSizeUnit = ITaskProc.EUnitMeasure.percents Then
                ' A size in percent of the page is Acrobat's scale (1.0 is the page).
                jsObject.addWatermarkFromText(cText:=sText, cFont:=watermark.sFontName, aColor:=aColor,
                                              nStart:=nPage - 1, nEnd:=nPage - 1, bOnTop:=watermark.bZOrderForeground,
                                              nHorizAlign:=nHorizAlign, nVertAlign:=nVertAlign,
                                              nHorizValue:=watermark.horOffset, nVertValue:=watermark.verOffset, bPercentage:=bPercentage,
                                              nScale:=If(watermark.fontSizeUnit = ITaskProc.EUnitMeasure.percents, watermark.fontSize / 100, 1.0),
                                              nRotation:=nRotation)
            Else
                jsObject.addWatermarkFromText(cText:=sText, cFont:=watermark.sFontName, nFontSize:=watermark.fontSize, aColor:=aColor,
                                              nStart:=nPage - 1, nEnd:=nPage - 1, bOnTop:=watermark.bZOrderForeground,
                                              nHorizAlign:=nHorizAlign, nVertAlign:=nVertAlign,
                                              nHorizValue:=watermark.horOffset, nVertValue:=watermark.verOffset,
                                              nRotation:=nRotation)
            End If
        Next
        Return Utils.RC.Ok
    End Function

End Class
