Imports ITaskProcPathsHandler.CFilePathsHandler
Imports FCUtils
Imports CaldaZa.CaldaZaFilesTools

Partial Friend Class CGPHelper

#Region "Paths"

    ''' <summary>
    ''' Reports which file types each procedure accepts. Procedures 0 and 1 take the full list
    ''' of raster sources, can write the five formats listed and support page counting.
    ''' </summary>
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo,
                                             ls As ITaskProc.CLoadingSettings) As Utils.RC

        ' Dispatch is keyed only on dataExchange.procedureID; appInfo and ls are not read, and the
        ' answer comes back through the fields of dataExchange plus the return code.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile
                ' GetDocInfo and ConvertFile share one list of fifteen source types, and each call
                ' builds a fresh list object instead of reusing one.
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
                   ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff,
                   ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Wmf, ITaskProc.EFileType.Dcx,
                   ITaskProc.EFileType.Pcx, ITaskProc.EFileType.Tga, ITaskProc.EFileType.Snp, ITaskProc.EFileType.Psd, ITaskProc.EFileType.Jbig,
                   ITaskProc.EFileType.Dicom, ITaskProc.EFileType.CalsRaster, ITaskProc.EFileType.Heif
                    }

                ' All five output formats also appear in the source list above, so each output of
                ' a conversion has a type these two procedures accept as input.
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {
                    ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Png, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Gif
                }

                ' Page counting is the only info mode offered; no other EGetInfoMode value is
                ' added for these two procedures.
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {
                   ITaskProc.EGetInfoMode.GetPages
                }

                ' Ok is returned only after the source list, the destination list and the
                ' info-mode list have all been assigned.
                Return Utils.RC.Ok

            ' Page operations accept only these five source formats and set no destination
            ' list.
            Case ITaskProc.EProcID.PageResize,
                ITaskProc.EProcID.PageRotate,
                ITaskProc.EProcID.PageGrayscale,
                ITaskProc.EProcID.PageBinaryThreshold,
                ITaskProc.EProcID.PageAutoRotate,
                ITaskProc.EProcID.AddTextAnnotation,
                ITaskProc.EProcID.AddTextWatermark,
                ITaskProc.EProcID.AddImageWatermark,
                ITaskProc.EProcID.PagePainter,
                ITaskProc.EProcID.PageAutoCrop,
                ITaskProc.EProcID.PageMirror,
                ITaskProc.EProcID.PageSharpen,
                ITaskProc.EProcID.PageLevels,
                ITaskProc.EProcID.PageContrast,
                ITaskProc.EProcID.PageGamma,
                ITaskProc.EProcID.PageBrightness,
                ITaskProc.EProcID.PageSmoothingNoise,
                ITaskProc.EProcID.AddBarcode,
                ITaskProc.EProcID.PageCropMargins,
                ITaskProc.EProcID.PageCanvasRectangle
                ' These five types are the first five entries of the conversion source list, and
                ' only srcFilesList is assigned here.
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
                   ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Tiff,
                   ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg
                    }

                ' dstFilesList and getInfoMode keep whatever dataExchange held before the call.
                Return Utils.RC.Ok

            ' Any other procedure gets the same fixed code that PrintFile and the other
            ' refused operations return.
            Case Else
                ' No field of dataExchange is written on this path, so the caller must check the
                ' code before reading any list.
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function

#End Region

End Class
