' Converts an XPS or OpenXPS file to PDF with PdfSharp's XPS converter and records the finished
' file in the exchange object's output list. ConvertFile first derives the output path from the
' save settings. It then asks CXPSHelper for a converted copy of the source, falls back to the
' source itself, and renders the pages into a new PdfDocument. FillHelperInfo advertises the same
' pairing of Xps and OXps sources to a Pdf target for the ConvertFile procedure.
Option Explicit On
Option Infer Off

Imports PdfSharp.Xps
Imports Utils
Imports ITaskProc

''' <summary>
''' A class which is used for conversion files to PDF using PdfSharp library
''' </summary>
Public Class CPdfSharpHelper
    Implements IDisposable
    Private m_sLogFilePath As String = Nothing
    Dim m_sHelperFolder As String = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal sLogFilePath As String)
        m_sHelperFolder = sHelperFolder
        m_sLogFilePath = sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Returns BadData when no extension can be derived or the save settings are not
    ''' CPDFSaveSettings. Returns FileConvertingFailed when opening, rendering or saving throws, and
    ''' Ok otherwise; ls is not read.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPdfSharpHelper.ConvertFile() entry")

        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sFileExt) Then
            Return RC.BadData
        End If

        ' The test compares exact runtime types, so a class derived from CPDFSaveSettings does not
        ' match and ends at the final BadData.
        If dataExchange.SaveSettings.GetType Is GetType(CPDFSaveSettings) Then
            Dim pgi As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ExistingFileActions),
                                              dataExchange.sFile, sFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
            Dim sResultFile_PDF As String = Nothing
            ' When GenerateFilePath returns False, a zero-length entry for whatever path came back
            ' is still recorded, and Ok is returned without converting anything.
            If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sResultFile_PDF, CFileTools.m_nMaxPathLen) Then
                dataExchange.saOutFilesList.Add(New CFileData(sResultFile_PDF, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                Return RC.Ok
            End If

            ' If the helper gives back no file name, the original XPS file is converted as is.
            ' Where WPF's XPS classes can't be loaded (Mono), the call throws instead of returning Nothing.
            Dim sFile As String = Nothing
            Try
                sFile = CXPSHelper.XPS2MSXPS(dataExchange.sFile, m_sHelperFolder)
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sFile) Then
                sFile = dataExchange.sFile
            End If

            Try
                Using document As New PdfSharp.Pdf.PdfDocument()
                    Using fs As New IO.FileStream(sFile, IO.FileMode.Open, IO.FileAccess.Read)
                        Using xpsDoc As XpsModel.XpsDocument = XpsModel.XpsDocument.Open(fs)
                            Dim converter As XpsConverter = New XpsConverter(document, xpsDoc)
                            ' Only the first fixed document in the package is rendered, with
                            ' zero-based page indexes: a 3-page document renders indexes 0, 1 and
                            ' 2.
                            For x As Integer = 0 To xpsDoc.Documents(0).PageCount - 1
                                ' Create new page to clone orientation and size
                                Dim page As PdfSharp.Pdf.PdfPage = converter.CreatePage(x)

                                converter.RenderPage(page, x)
                                page.Close()
                            Next
                            document.Save(sResultFile_PDF)
                            document.Close()
                            xpsDoc.Close()
                        End Using
                    End Using
                End Using
                ' The length is read after Save has written the PDF, so the recorded size is that
                ' of the finished file.
                dataExchange.saOutFilesList.Add(New CFileData(sResultFile_PDF, CFileTools.GetFileLength(sResultFile_PDF), Nothing, dataExchange.mw.Clone, 0, Nothing))
                Return RC.Ok
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CPdfSharpHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
                Return RC.FileConvertingFailed
            End Try
        End If

        Return RC.BadData
    End Function

    Public Function FillHelperInfo(ByVal appInfo As AppsInfo, ByVal dataExchange As CHelperInfo, ByVal ls As CLoadingSettings) As RC
        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                ' XPS and OpenXPS are the only inputs and PDF the only output; any other procedure
                ' ID gets UnsupportedFeature.
                dataExchange.srcFilesList = New List(Of EFileType)({EFileType.Xps, EFileType.OXps})
                dataExchange.dstFilesList = New List(Of EFileType)({EFileType.Pdf})
                Return RC.Ok
            Case Else
                Return RC.UnsupportedFeature
        End Select
    End Function
End Class
