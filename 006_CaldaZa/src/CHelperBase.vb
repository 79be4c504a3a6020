' Defines the abstract base for document helpers. Each subclass must supply Dispose and
' FillHelperInfo, and it may override any of the processing operations. The defaults of those
' operations return RC.NotImplemented, so a caller can tell an unsupported operation from a failed
' one. The two settings fields are not set here and are left for subclasses to fill.
Imports ITaskProc
Imports Utils

Public MustInherit Class CHelperBase
    Implements IDisposable

    Protected globalSettings As CGlobalSettings
    Protected loadingSettings As CLoadingSettings

    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

    Public MustOverride Function FillHelperInfo(appInfo As AppsInfo, dataExchange As CHelperInfo, ls As CLoadingSettings) As RC

    ''' <summary>
    ''' Shared, so all helper instances and subclasses use one FilesInfo object.
    ''' </summary>
    Public Shared m_FileInfo As New FilesInfo

    ''' <summary>
    ''' Each overridable operation below has the same default: it ignores its arguments and returns
    ''' RC.NotImplemented. Some take the exchange object ByRef, so an override can replace the
    ''' caller's instance.
    ''' </summary>
    Public Overridable Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function CalculateColorPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function GetPageSizes(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function GetNotEmptyPages(dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function GetBarcodes(dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function PrintFile(ByRef dataExchange As Print_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overridable Function SignFile(ByRef dataExchange As PDFSign_DataExchange, ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

End Class
