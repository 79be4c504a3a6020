' Builds a multipart/form-data request body in memory from a list of string fields and files, then
' posts it with the Rebex web client and stores the server's reply in the data-exchange object.
' UploadHTTPItems sets the Rebex license key first. It then writes each item as a
' boundary-delimited part, closes the body with the final boundary and sends it in one call.
' Failures are logged, copied into the exchange's error details and reported as RC.Error.
Imports System.IO

Public Class CHTTPHelper
    Private m_sLogFilePath As String = Nothing
    Private m_bInitialized As Boolean = False

    ''' <summary>
    ''' Sets the Rebex license key at most once per instance, and must run before any Rebex client
    ''' is created.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            Rebex.Licensing.Key = CStr(CRebexHelper.m_sLicenseKey)
        End If
        m_bInitialized = True
    End Sub

    Public Sub New(gs As ITaskProc.CGlobalSettings)
        ' A null settings object leaves the log path as Nothing.
        m_sLogFilePath = gs?.m_sLogFilePath
    End Sub

    ''' <summary>
    ''' Always returns Ok without reading or changing its arguments.
    ''' </summary>
    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.Ok
    End Function

    Public Function UploadHTTPItems(ByRef dataExchange As ITaskProc.HTTP_Upload_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CHTTPHelper.UploadHTTPItems() entry")
        SetLicense()

        Dim client As Rebex.Net.WebClient = Nothing
        Try

            client = New Rebex.Net.WebClient()

            ' The header carries the bare boundary. Parts are separated by the boundary with a
            ' leading "--", and the body ends with it plus a trailing "--".
            Dim boundary As String = "00000-00000-" & System.Guid.NewGuid().ToString()
            client.Headers("Content-Type") = "multipart/form-data; boundary=" & boundary
            boundary = "--" & boundary
            Using stream = New MemoryStream()

                ' Multipart lines end in CRLF on every system.
                Using writer = New StreamWriter(stream) With {.NewLine = vbCrLf}

                    For Each item As ITaskProc.CItemTobeUploaded In dataExchange.itemsList

                        Dim itemType As Type = item.GetType
                        ' Matches the exact runtime type, so an object derived from either item
                        ' class falls through to the unsupported branch and is skipped after
                        ' logging.
                        If itemType = GetType(ITaskProc.CStringTobeUploaded) Then
                            Dim stringToBeUploaded As ITaskProc.CStringTobeUploaded = DirectCast(item, ITaskProc.CStringTobeUploaded)
                            writer.WriteLine(boundary)
                            writer.WriteLine("Content-Disposition: form-data; name=""{0}""", stringToBeUploaded.sName)
                            writer.WriteLine()
                            writer.WriteLine(stringToBeUploaded.sValue)
                        ElseIf itemType = GetType(ITaskProc.CFileTobeUploaded) Then
                            Dim fileToBeUploaded As ITaskProc.CFileTobeUploaded = DirectCast(item, ITaskProc.CFileTobeUploaded)
                            writer.WriteLine(boundary)
                            writer.WriteLine("Content-Disposition: form-data; name=""{0}""; filename=""{1}""", fileToBeUploaded.sName, CFileTools.GetFileNameExt(fileToBeUploaded.sFilePath))
                            writer.WriteLine("Content-Type: {0}", fileToBeUploaded.sContentType)
                            writer.WriteLine()
                            ' Flushes the part headers into the stream before the raw file bytes
                            ' go to the base stream, so the two stay in order.
                            writer.Flush()

                            ' The whole file is read into memory, and the body grows by the file's
                            ' size.
                            Dim fileBytes As Byte() = File.ReadAllBytes(fileToBeUploaded.sFilePath)
                            writer.BaseStream.Write(fileBytes, 0, fileBytes.Length)
                            writer.BaseStream.Flush()
                            ' The file's bytes end with a line break before the next boundary line.
                            writer.WriteLine()
                        Else
                            CLogging.SpannedMsgToLog(m_sLogFilePath, "Unsupported data type!")
                        End If
                    Next

                    writer.WriteLine(boundary & "--")
                    writer.Flush()

                    ' Returning here still runs the Finally block, which disposes the client.
                    ' Return RC.Error below is reached only after an exception.
                    dataExchange.serverReturn = client.UploadData(dataExchange.sURL, stream.ToArray())
                    Return Utils.RC.Ok
                End Using
            End Using

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "Exception message: " & ex.Message)
            dataExchange.errorDetails = ex.Message
        Finally
            client?.Dispose()
        End Try

        Return Utils.RC.Error

    End Function

End Class
