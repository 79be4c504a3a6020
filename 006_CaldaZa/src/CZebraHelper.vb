Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text
Imports System.Net
Imports ITaskProc

''' <summary>
''' The helper for processing ZPL/ZPLZ files
''' </summary>
Friend Class CZebraHelper : Implements IDisposable
    Private m_LoadingSettings As CLoadingSettings = Nothing   'Current BPH loading settings
    Private m_sLogFilePath As String = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_PDFHelper As CHelperBase = Nothing
    Public m_PrintersAbilities As CPrintersAbilities = Nothing  'Printers abilities database
    '---------------------------------------------------------------------------
    ' Constructor
    '---------------------------------------------------------------------------
    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
        MyBase.New
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        m_PrintersAbilities = pa
    End Sub

    '---------------------------------------------------------------------------
    ' Public interface
    '---------------------------------------------------------------------------
    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub
    '---------------------------------------------------------------
    ' Get next pack of labels to process
    ' Returned values: 
    ' strings pack (0 length means end of file)
    '---------------------------------------------------------------
    Private Function GetNextLabelsPack(ByVal srcStr As String, ByVal nStartPos As Integer, ByVal nMaxLabelsQty As Integer) As String
        Dim nEndPos As Integer = 0
        Dim nNextStartPos As Integer = 0
        Dim nLabels As Integer = 0

        ' The loop body always runs at least once, so a MaxLabelsPerRequest of zero or less
        ' still yields one label per pack.
        Do
            'Search next ^XZ
            If (nNextStartPos > 0) Then
                nEndPos = srcStr.IndexOf("^XZ", nNextStartPos)
            Else
                nEndPos = srcStr.IndexOf("^XZ", nStartPos)
            End If

            ' IndexOf returns -1 when there is no further ^XZ, which fails this test and ends
            ' the pack. A match at index 3 or lower is treated the same way.
            If (nEndPos > "^XZ".Length) Then
                nNextStartPos = nEndPos + "^XZ".Length
                nLabels += 1
            Else
                Exit Do
            End If
        Loop While nLabels < nMaxLabelsQty

        ' A zero here means no ^XZ was found after nStartPos, and the caller treats the empty
        ' string as the end of the file.
        If (nNextStartPos = 0) Then
            Return ""
        Else
            ' The pack runs from nStartPos through the last ^XZ it counted, including any text
            ' between labels. For example, with nStartPos 0 and a second ^XZ at index 25, this
            ' returns 28 characters.
            Return srcStr.Substring(nStartPos, nNextStartPos - nStartPos)
        End If
    End Function

    '---------------------------------------------------------------
    ' Request Labelary server for PDF
    ' Returned value - success/failure
    '---------------------------------------------------------------
    Private Function LabelsPackToPDF(ByVal srcStr As String,
                                     ByVal sOurFile As String) As Boolean
        Dim postData As Byte() = Encoding.UTF8.GetBytes(srcStr)
        ' This default, 8 dpmm with a 4x6 inch label, is used only when no loading settings
        ' are set.
        Dim sBaseAddress As String = "http://api.labelary.com/v1/printers/8dpmm/labels/4x6/"
        Dim httpRequest As HttpWebRequest

        If (Not IsNothing(m_LoadingSettings)) Then
            Dim nDpmm As Integer = CInt(m_LoadingSettings.GetValue("ZPL.dpmm"))
            Dim width As Object = m_LoadingSettings.GetValue("ZPL.Width")
            Dim height As Object = m_LoadingSettings.GetValue("ZPL.Height")

            ' The invariant culture keeps a dot as the decimal separator, so the inch sizes in
            ' the URL do not depend on the machine locale.
            sBaseAddress = "http://api.labelary.com/v1/printers/" & nDpmm.ToString() & "dpmm/labels/" &
                           CCommon.MM2Inch(CDec(width)).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x" &
                           CCommon.MM2Inch(CDec(height)).ToString(System.Globalization.CultureInfo.InvariantCulture) & "/"
        End If


        httpRequest = CType(WebRequest.Create(sBaseAddress), HttpWebRequest)
        httpRequest.Method = "POST"
        httpRequest.Accept = "application/pdf" 'Force response in PDF format
        httpRequest.ContentType = "application/x-www-form-urlencoded"
        ' This must be the UTF-8 byte count, not the string length, because the bytes are what
        ' get written.
        httpRequest.ContentLength = postData.Length

        'Define proxy
        Dim sProxyHost As String = CStr(m_LoadingSettings.GetValue("ZPL.ProxyHost"))
        Dim nProxyPort As Integer = CInt(m_LoadingSettings.GetValue("ZPL.ProxyPort"))
        ' A proxy is set only when a host is configured. Otherwise the request keeps its
        ' default proxy.
        If (Not String.IsNullOrEmpty(sProxyHost)) Then
            httpRequest.Proxy = New WebProxy(sProxyHost, nProxyPort)
        End If

        'Upload request content
        Using requestStream As Stream = httpRequest.GetRequestStream()
            requestStream.Write(postData, 0, postData.Length)
        End Using

        'Download response
        Try
            ' GetResponse throws a WebException for HTTP error statuses, and that exception
            ' makes this function return False.
            Using response As HttpWebResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    Using fileStream As Stream = File.Create(sOurFile)
                        responseStream.CopyTo(fileStream) 'Copy from url to store stream
                    End Using
                End Using
            End Using
        Catch ex As WebException
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CZebraHelper.LabelsPackToPDF() failed. Exception message = " & ex.Message)
            Return False
        End Try

        Return True
    End Function
    '---------------------------------------------------------------
    ' Convert ZPL file to PDF
    ' Returned value - list of PDF filenames
    '---------------------------------------------------------------
    Private Function ConvertZPL2PDF(ByVal sZPLFile As String,
                                    ByVal sOutFolder As String,
                                    ByVal mw As Utils.MacrosWrapper) As List(Of String)
        Dim rv As New List(Of String)
        ' This sets how many ^XZ-terminated labels go into one request.
        Dim nMaxLabelsPerRequest As Integer = CInt(m_LoadingSettings.GetValue("ZPL.MaxLabelsPerRequest"))

        '################################################################################
        ' 1. Create the big string from ZPL file
        '################################################################################
        'Read labels from ZPL file
        Dim nReadPos As Integer = 0
        Dim labelsStrPack As String = ""
        Dim result As Boolean = True
        Dim fileStr As String = ""
        Dim prevTime As DateTime = Nothing
        Dim nWaitMS As Double = 250
        Using srcReader As New StreamReader(sZPLFile, Encoding.UTF8)
            fileStr = srcReader.ReadToEnd()
            ' Leading blank text is removed so the first pack does not begin with it.
            fileStr = fileStr.Trim(" "c, vbCr, vbLf, vbCr)

            Do While True
                labelsStrPack = GetNextLabelsPack(fileStr, nReadPos, nMaxLabelsPerRequest)
                If (labelsStrPack.Length = 0) Then Exit Do

                '################################################################################
                '2. Convert ZPL file pack by pack and save labels as pdf
                '################################################################################
                If (Not IsNothing(prevTime)) Then
                    ' On the first pack prevTime still holds DateTime.MinValue, since a Date
                    ' is never Nothing, so the elapsed time is huge and the first request is
                    ' sent without waiting.
                    nWaitMS = (Now.ToLocalTime() - prevTime).TotalMilliseconds
                End If
                Dim sPDFForFile As String = CFileTools.CombinePath(sOutFolder, CFileTools.GetFileName(sZPLFile) & ".pdf")
                Dim sOurFile As String = CFileTools.CreateUnicueFileName(sPDFForFile, False, CFileTools.m_nMaxPathLen)
                ' Requests are kept at least 250 ms apart, which allows at most 4 per second.
                ' For example, if the last response came back 100 ms ago, this sleeps 150 ms.
                If (nWaitMS < 250) Then Threading.Thread.Sleep(CInt(250 - nWaitMS)) 'Delay is not more 4 requests per second

                result = LabelsPackToPDF(labelsStrPack, sOurFile)
                ' On a failed request the conversion fails as a whole.
                If (result = False) Then Throw New InvalidOperationException("Labels pack request failed")

                rv.Add(sOurFile)
                ' The time is taken after the response is saved, so the gap is measured from
                ' the end of one request to the start of the next.
                prevTime = Now.ToLocalTime()

                ' The pack ends right after its last ^XZ, so the next search starts exactly
                ' where this pack stopped.
                nReadPos += labelsStrPack.Length
            Loop
        End Using

        '################################################################################
        '3. If we have more than 1 PDF we must combine them to the single PDF
        '################################################################################
        If (rv.Count > 1) Then
            Dim sPDFForFile As String = CFileTools.CombinePath(sOutFolder, CFileTools.GetFileName(sZPLFile) & ".pdf")
            CFileTools.CreateUnicueFileName(sPDFForFile, False, CFileTools.m_nMaxPathLen)
            Dim combParams As New Combine_DataExchange With {
                .helperID = ITaskProc.EHelperID.PatagamesPdfium,
                .saFilesList = rv.ToArray(),
                .SaveSettings = New CPDFSaveSettings With {
                    .sPageRange = "all",
                    .sOutFolder = sOutFolder,
                    .nOverwriteExistingFile = ITaskProc.ExistingFileActions.CreateNewFile
                },
                .mw = mw
            }
            Dim rc As Utils.RC = m_PDFHelper.CombineFilesList(combParams, m_LoadingSettings)
            ' If combining fails, the failure is logged and the conversion fails.
            rv.Clear()
            If (rc = Utils.RC.Ok) Then
                ' Only the first output file of the combine is kept as the result.
                rv.Add(combParams.saOutFilesList(0).m_sFileName)
            Else
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CZebraHelper.ConvertZPL2PDF('" & sZPLFile & "') failed. Retcode = " & rc.ToString())
                Throw New InvalidOperationException("Combining labels failed. Retcode = " & rc.ToString())
            End If
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Download each label from ZPL file by self as PDF and return filenames after conversion (as a list)
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="pdfsList"></param>
    ''' <returns></returns>
    Private Function DownloadPDFFiles(ByVal sFile As String,
                                      ByRef pdfsList As List(Of String),
                                      ByVal mw As Utils.MacrosWrapper) As Utils.RC
        Try
            ' PDFs are written to the helper folder. ConvertFileInternal later moves them to
            ' the job output folder.
            pdfsList = ConvertZPL2PDF(sFile, m_sHelperFolder, mw)
            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGDIImageHelper.DownloadPDFFiles('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        ' Any exception, including one from reading the ZPL file, is reported as
        ' rcFileLoadFailed.
        Return Utils.RC.FileLoadingFailed
    End Function

    ''' <summary>
    ''' Convert ZPL file into PDF file and pass it to PDF helper for processing
    ''' </summary>
    ''' <param name="dataExchange">In/Out data</param>
    ''' <param name="fpf">Pointer to file processing function</param>
    ''' <returns>Return code</returns>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange,
                                 ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim pdfsList As List(Of String) = Nothing
        Dim rc As Utils.RC = DownloadPDFFiles(dataExchange.sFile, pdfsList, dataExchange.mw)

        ' pdfsList is passed on only on success, and it may be empty when the file holds no
        ' ^XZ.
        If (rc <> Utils.RC.Ok) Then
            Return rc
        Else
            'Go to process the downloaded files
            Return fpf(pdfsList, dataExchange)
        End If
    End Function

    ''' <summary>
    ''' Count pages in each pdf file with PDF HELPER and calculate summary pages quantity
    ''' </summary>
    ''' <param name="pdfsList"></param>
    ''' <param name="dataExchange"></param>
    ''' <returns></returns>
    Private Function CalculateTotalPagesQuantity(ByRef pdfsList As List(Of String),
                                                 ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' This is reset first so that an exception leaves the page count at zero.
        dataExchange.nPages = 0

        Try
            Dim nPages As Integer = 0
            For Each sFile As String In pdfsList
                'pdf files may be different, so pass these function to originating helpers for processing
                Dim pdfInfo As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sPageRange = "all", .sFile = sFile}
                Dim rc As Utils.RC = m_PDFHelper.CalculateTotalPagesQuantity(pdfInfo, m_LoadingSettings)
                ' Files whose page count fails are skipped. The total then omits their pages,
                ' but the call still reports success.
                If (rc = Utils.RC.Ok) Then
                    nPages += pdfInfo.nPages
                End If
            Next

            ' The requested page range is applied to the total across all PDFs, not to each
            ' file separately.
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(nPages, dataExchange.sPageRange, 1, False)

            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CGDIImageHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.InternalError
        End Try
    End Function

    ''' <summary>
    ''' Convert ZPL file into (a list of single pages) PDF file and set the resulting PDF file inside dataExchange object
    ''' </summary>
    ''' <param name="pdfsList">ZPL file into (a list of single pages) splitted PDF file</param>
    ''' <param name="dataExchange">In/Out data</param>
    ''' <returns>Return code</returns>
    Private Function ConvertFileInternal(ByRef pdfsList As List(Of String),
                                         ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        Dim rc As Utils.RC = Utils.RC.InternalError
        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)

        If (IsNothing(sFileExt)) Then Return Utils.RC.UnsupportedFileType

        ' This compares the exact type, so a class derived from CPDFSaveSettings is rejected.
        If (dataExchange.SaveSettings.GetType() = GetType(ITaskProc.CPDFSaveSettings)) Then
            'Set output file path
            'Move processed files to job folder
            For Each sFile As String In pdfsList
                'check earlier did we decide to overwrite existing file
                Dim sOutFile As String = Nothing
                Dim pg As New CPathGeneratorInfo(ExistingFileActions.CreateNewFile, dataExchange.sFile, sFileExt,
                                                 0, CStr(dataExchange.SaveSettings.sOutFolder),
                                                 0, "")
                ' When no path is generated, the entry is recorded with zero length and the
                ' PDF is not moved.
                If (Not CCommon.GenerateFilePath(pg, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen)) Then
                    'User does not want to overwrite anything, so, nothing more we can do with this file...
                    dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
                ElseIf (CFileTools.MoveFile(sFile, sOutFile)) Then
                    dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                End If
            Next

            rc = Utils.RC.Ok
        Else
            rc = Utils.RC.UnsupportedFileType
        End If

        Return rc
    End Function

    '---------------------------------------------------------------------------
    ' Public interface
    '---------------------------------------------------------------------------
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        ' The settings must be stored before processing, because the conversion steps read
        ' m_LoadingSettings. Each call replaces the settings for the whole chain.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    '-------------------------------------------------------------------------------------------
    ' Convert file
    '-------------------------------------------------------------------------------------------
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function
    '---------------------------------------------------------------------------
    ' Public interface
    '---------------------------------------------------------------------------
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As CLoadingSettings) As Utils.RC
        ' Only page counting and conversion to PDF are served by this helper.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Zpl}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok

            Case Else
                Return Utils.RC.UndefinedAction
        End Select

    End Function
End Class
