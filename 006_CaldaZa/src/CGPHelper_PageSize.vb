' Reports the size of each selected page of an image, in pixels or inches, by running a worker
' through ProcessFile that seeks to each page and queries it. The embedded-file, color-page,
' combine and sign requests of the helper interface are answered with UnsupportedFeature.
Imports ITaskProc.CTaskProcessorHelper
Imports FCUtils
Imports System.Drawing

Partial Friend Class CGPHelper

#Region "Internals"

#Region "Page Size Information"
    ''' <summary>
    ''' The loading settings are stored first because the worker reads SkipRepeatedPages from them.
    ''' </summary>
    Public Overloads Function GetPageSizes(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetPageSizesInternal)
    End Function

    ''' <summary>
    ''' A size is read for each page number in pagesList and numbered with that page number.
    ''' SkipRepeatedPages from the loading settings can shorten the list. A Nothing list returns
    ''' the fixed range error.
    ''' </summary>
    Private Overloads Function GetPageSizesInternal(ByRef gpImage As IntPtr, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CGPHelper.GetPageSizesInternal() entry")
        Dim iinfo As New GPInterfaceNET.GPInterface.Data_GetInfo()

        ' The first query supplies the total page count used to resolve the range.
        Dim nRes As Utils.RC = GetInfo(gpImage, iinfo)
        If (nRes <> Utils.RC.Ok) Then
            Return nRes
        End If

        ' Page numbers in the list are 1-based and checked against the total count.
        Dim pagesList As List(Of Integer) = CCommon.GetPagesListFromRanges(iinfo.pages.ToInt32(), dataExchange.sPageRange,
                                                                           False, ITaskProc.EPageRangeSelection.All, 1,
                                                                           CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))


        If IsNothing(pagesList) Then
            Return Utils.RC.EmptyRange
        End If

        ' Each selected page is read in the loop below.
        dataExchange.pageSizesList = New List(Of Tuple(Of Integer, SizeF))()

        ' GetInfo reads the current page, so each page is sought first. A failing seek or
        ' GetInfo stops the loop and returns its code. An exception is ignored outside debug
        ' builds, and that page is left out.
        For Each i As Integer In pagesList
            Try

                ' The library uses 0-based indexes, so page 1 is sought as index 0.
                nRes = GPInterfaceNET.GPInterface.ProcessImage(gpImage, GPInterfaceNET.GPInterface.TaskId.SeekToPage, New GPInterfaceNET.GPInterface.Data_SeekToPage(i - 1), Nothing)
                If (nRes <> Utils.RC.Ok) Then
                    Return nRes
                End If
                nRes = GetInfo(gpImage, iinfo)
                If (nRes <> Utils.RC.Ok) Then
                    Return nRes
                End If

                ' The tuple keeps the requested page number, so skipped or failed pages leave
                ' gaps, not renumbered entries.
                dataExchange.pageSizesList.Add(New Tuple(Of Integer, SizeF)(i, GetSizeF(iinfo, dataExchange)))

            Catch ex As Exception
                Debug.Assert(False)
            End Try
        Next

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Inches are computed per axis with that axis's resolution; any other unit returns the raw
    ''' pixel width and height.
    ''' </summary>
    Private Function GetSizeF(iinfo As GPInterfaceNET.GPInterface.Data_GetInfo, dataExchange As ITaskProc.GetInfo_DataExchange) As SizeF
        Dim mySizeF As SizeF
        If (dataExchange.getPageSizeUnits = ITaskProc.EUnitMeasure.inches) Then
            mySizeF = New SizeF(Convert.ToSingle(CCommon.Pixels2Inches(iinfo.width.ToInt32(), iinfo.xres)),
                                Convert.ToSingle(CCommon.Pixels2Inches(iinfo.height.ToInt32(), iinfo.yres)))
        Else
            mySizeF = New SizeF(CType(iinfo.width, Single), CType(iinfo.height, Single))
        End If
        Return mySizeF
    End Function


#End Region

#Region "Embedded files list"

    ''' <summary>
    ''' Unlike the supported requests, these unsupported operations return without storing the
    ''' loading settings.
    ''' </summary>
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

#End Region

#Region "Extract embedded files"

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

#End Region

#Region "NEW Color Pages List"

    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

#End Region

#Region "INTERFACE IMPLEMENTATION: Combine Files List"

    ''' <summary>
    ''' Combining files is not offered by this image helper.
    ''' </summary>
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

#End Region

#Region "INTERFACE IMPLEMENTATION: Sign File"

    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

#End Region

#End Region

End Class
