' Unpacks PKCS#7 signed-data (.p7m) files with Rebex and treats the content wrapped inside as the
' single embedded file. Both public entry points go through ProcessFile, which sets the license,
' parses the file and hands the content bytes to a callback. One callback only reports the file's
' name, and the other also writes it to the output folder. The file's type is detected from those
' bytes, and its extension is added to the source file name.
Imports System.Collections.Generic
Imports FCUtils


Public Class CP7MHelper
    Implements IDisposable
    Private m_FileInfo As Utils.FilesInfo = Nothing
    Private m_sLogFilePath As String = Nothing
    Private m_bInitialized As Boolean = False


    ''' <summary>
    ''' The Rebex key is applied only on the first call. The flag then stays True, so later calls do
    ''' nothing. ProcessFile calls this before any Rebex type is used.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            Rebex.Licensing.Key = CStr(CRebexHelper.m_sLicenseKey)
        End If
        m_bInitialized = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Sub New(sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
        m_FileInfo = New Utils.FilesInfo()
    End Sub

    Private Function ExtractEmbeddedFilesInternal(ByRef fileData() As Byte, ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
        Dim sSrcFileName As String = CFileTools.GetFileName(dataExchange.sFile)
        Dim nSrcFileType As Utils.FileType = Utils.FileType.unknown
        ' If type detection fails, its code is returned as is, and nothing is written or recorded.
        Dim rc As Utils.RC = m_FileInfo.GetFileType(fileData, nSrcFileType)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        Dim sSrcFileExt As String = m_FileInfo.GetFileExtensionByType(nSrcFileType, "ext")
        Dim sEmbeddedFileName As String = CFileTools.CombinePath(dataExchange.sOutFolder, sSrcFileName & "." & sSrcFileExt)
        ' The combined path goes through CreateUnicueFileName with the path length limit before
        ' the bytes are written there.
        Dim sEmbeddedFileName_u As String = CFileTools.CreateUnicueFileName(sEmbeddedFileName, False, CFileTools.m_nMaxPathLen)
        System.IO.File.WriteAllBytes(sEmbeddedFileName_u, fileData)
        ' The entry gets the content's byte count, DateTime.MinValue for both dates and its own
        ' clone of the exchange's mw.
        dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sEmbeddedFileName_u, fileData.Length, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
        Return Utils.RC.Ok
    End Function

    Private Function GetEmbeddedFilesListInternal(ByRef fileData() As Byte, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' The list is cleared first, so after success it holds exactly one entry, and after a
        ' failure it stays empty.
        dataExchange.saEmbeddedFilesList.Clear()

        Dim sSrcFileName As String = CFileTools.GetFileName(dataExchange.sFile)
        Dim nSrcFileType As Utils.FileType = Utils.FileType.unknown
        Dim rc As Utils.RC = m_FileInfo.GetFileType(fileData, nSrcFileType)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        Dim sSrcFileExt As String = m_FileInfo.GetFileExtensionByType(nSrcFileType, "ext")
        dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sSrcFileName & "." & sSrcFileExt, fileData.Length, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Any exception from opening, parsing or the callback is logged with the path and message, and
    ''' the method then returns RC.Error.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        SetLicense()
        Dim rc As Utils.RC = Utils.RC.Error

        Try
            Dim signedData As Rebex.Security.Cryptography.Pkcs.SignedData = New Rebex.Security.Cryptography.Pkcs.SignedData
            Using s As IO.Stream = System.IO.File.OpenRead(dataExchange.sFile)
                signedData.Load(s)
            End Using
            ' The callback receives the encapsulated content, not the signed file's own bytes.
            rc = fpf(signedData.ContentInfo.ToArray(), dataExchange)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CP7MHelper.ProcessFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        Return rc
    End Function

    Public Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
    End Function

    Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function

    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Dim rc As Utils.RC
        ' Only ExtractEmbeddedFiles is reported as supported, with p7m as its one source type;
        ' every other procedure yields UnsupportedFeature.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.ExtractEmbeddedFiles
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)
                dataExchange.srcFilesList.Add(ITaskProc.EFileType.p7m)

                rc = Utils.RC.Ok
            Case Else
                rc = Utils.RC.UnsupportedFeature
        End Select
        Return rc
    End Function

End Class
