' Converts HTML files to PDF by running html2pdf.exe from the folder of the executing assembly and
' then waiting for the output file. The converter gets the input path, the output path and the
' page width and height in inches. FillHelperInfo offers only ConvertFile and only when that
' executable is present, and ConvertFile checks for it again before each run. One timeout from the
' global settings bounds both the process call and the wait for the file. The class holds no
' external resources, so Dispose does nothing.
Imports System
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports System.Drawing.Printing

Imports ITaskProc
Imports Utils

Public Class CQTHelper
       Implements IDisposable

       Private m_sLogFilePath As String = Nothing
       Private m_nTimeoutInMilliseconds As Integer = 0
       Private Const m_HTM2PDF_exe As String = "html2pdf.exe"

       ''' <summary>
       ''' A4 in inches, used as the last fallback for page size; it is declared As Object, so its
       ''' width and height are read late-bound.
       ''' </summary>
       Dim a4PageSize As Object = New CPageSize With {.width = 8.27D, .height = 11.69D}

       Sub New(ByVal sLogFilePath As String, ByVal gs As CGlobalSettings)
           m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
           m_sLogFilePath = sLogFilePath
       End Sub

       Public Sub Dispose() Implements System.IDisposable.Dispose
       End Sub


       ''' <summary>
       ''' Reports HTML to PDF only, with the QT app ID. A missing html2pdf.exe makes the helper
       ''' unavailable through InvalidParameter.
       ''' </summary>
       Public Function FillHelperInfo(appInfo As AppsInfo, _
                                      dataExchange As CHelperInfo, _
                                      ls As CLoadingSettings) As RC
           Dim procId As EProcID = dataExchange.procedureID

           Select Case procId
               Case EProcID.ConvertFile
                   dataExchange.externalAppsIDs = New List(Of EAppID) From {EAppID.QT}

                   Dim sHtm2PdfPath As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), m_HTM2PDF_exe)
                   If (String.IsNullOrEmpty(sHtm2PdfPath)) Then
                       Return RC.InvalidParameter
                   Else
                       If CFileTools.IsFileExists(sHtm2PdfPath) = False Then
                           Return RC.InvalidParameter
                       End If
                   End If

                   dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Html}
                   dataExchange.dstFilesList = New List(Of EFileType) From {
                                                                             EFileType.Pdf
                                                                            }

                   Return RC.OK


               Case Else
                   Return RC.UnsupportedFeature
           End Select
       End Function


       Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
           CLogging.SpannedMsgToLog(m_sLogFilePath, "CQTHelper.ConvertFile() entry")

           ' The executable is resolved beside the running assembly on every call, so removing it
           ' between calls makes this return InvalidParameter.
           Dim sHtm2PdfPath As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), m_HTM2PDF_exe)
           If (String.IsNullOrEmpty(sHtm2PdfPath)) Then
               Return RC.InvalidParameter
           Else
               If CFileTools.IsFileExists(sHtm2PdfPath) = False Then
                   Return RC.InvalidParameter
               End If
           End If
           CLogging.SpannedMsgToLog(m_sLogFilePath, "sHtml2PdfPath = '" & sHtm2PdfPath & "'")

           Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
           If (IsNothing(sOutFileExt)) Then
               Return RC.InvalidParameter
           End If

           Dim cpgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, _
                                              dataExchange.sFile, _
                                              sOutFileExt, _
                                              0, _
                                              dataExchange.SaveSettings.sOutFolder, _
                                              0, _
                                              "")

           Dim sOutFilePath As String = Nothing
           ' If no output path is generated, the path is recorded with length 0 and OK is returned
           ' without running the converter.
           If (CCommon.GenerateFilePath(cpgi, _
                                        m_sLogFilePath, _
                                        dataExchange.mw, _
                                        sOutFilePath, _
                                        CFileTools.m_nMaxPathLen) = False) Then
               dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath, _
                                                             0, _
                                                             Nothing, _
                                                             dataExchange.mw.Clone, _
                                                             0, _
                                                             Nothing))
               Return RC.OK
           End If

           ' Each dimension falls back on its own: a value above zero in SaveSettings wins, then
           ' PDF.FromHtmlPageSize if above zero, then A4. Example: width 0 with a setting of 0
           ' gives 8.27, and height 0 with a setting of 11 gives 11.
           Dim pageCreationWidth = dataExchange.SaveSettings.pageCreationWidth
           Dim pageCreationHeight = dataExchange.SaveSettings.pageCreationHeight
           Dim htmlPageSize = CType(ls.GetValue("PDF.FromHtmlPageSize"), CPageSize)
           If (pageCreationWidth <= 0) Then
               pageCreationWidth = If(htmlPageSize.width <= 0, a4PageSize.width, htmlPageSize.width)
           End If
           If (pageCreationHeight <= 0) Then
               pageCreationHeight = If(htmlPageSize.height <= 0, a4PageSize.height, htmlPageSize.height)
           End If

           ' Paths are quoted so spaces survive, and decimal commas become dots, so a
           ' comma-decimal culture still passes 8.27 rather than 8,27. The result looks like
           ' "a.html" "a.pdf" 8.27 11.69.
           Dim sCmd As String = """" & dataExchange.sFile & """" & " """ & sOutFilePath & """" & " " & pageCreationWidth.ToString().Replace(",", ".") & " " & pageCreationHeight.ToString().Replace(","c, "."c)

           Dim rcode As Integer = CCommon.CallExecutable(sHtm2PdfPath, sCmd, True, m_nTimeoutInMilliseconds)
           ' A nonzero exit code is logged and reported as InternalError without checking for the
           ' output file.
           If (rcode <> 0) Then
               CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & rcode.ToString)
               Return RC.InternalError
           End If

           ' A zero exit code is not enough on its own; the file must appear within the timeout
           ' before it is recorded with its length.
           If (CCommon.WaitForOutputFileCreation(sOutFilePath, m_nTimeoutInMilliseconds) = True) Then
               dataExchange.saOutFilesList.Add(New CFileData(sOutFilePath, _
                                                             CFileTools.GetFileLength(sOutFilePath), _
                                                             Nothing, _
                                                             dataExchange.mw.Clone, _
                                                             0, _
                                                             Nothing))

               Return RC.OK
           End If

           Return RC.InternalError
       End Function

   End Class
