' Converts an XML source into UTF-16 XML or plain Unicode text and describes that capability to
' the caller. ConvertFile first turns the save settings into a target extension and a generated
' output path, then chooses the conversion from the concrete save-settings type. Each produced
' file is appended to the exchange's output list with its size and a clone of mw. FillHelperInfo
' advertises XML as the only input and Text or XML as outputs. A standalone ConvertToPlainText
' wraps the same text conversion and logs its error message.
Imports System.Text
Imports ITaskProc
Imports FCUtils
Imports Utils

Public Class CXMLHelper
    Implements IDisposable

    Private m_LoadingSettings As CLoadingSettings = Nothing
    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing

    Public Sub New(ByVal sHelperFolder As String, _
                   ByVal sLogFilePath As String _
                   )
        m_sHelperFolder = sHelperFolder
        m_sLogFilePath = sLogFilePath
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Function ConvertToPlainText( _
                                ByVal sSrcFile As String _
                                , ByVal sDstFile As String _
                                ) As Boolean
        Dim sOutErrMsg As String = ""
        ' Encoding.Unicode is UTF-16 little-endian, the same encoding ConvertFile uses for its
        ' text output.
        If (Utils.XmlHelpers.ConvertToPlainText(sSrcFile, sDstFile, sOutErrMsg, Encoding.Unicode)) Then
            Return True
        Else
            CLogging.ErrorMsgToLog(m_sLogFilePath, "ConvertToPlainText() failed: " & sOutErrMsg)
            Return False
        End If
    End Function

    Public Function ConvertFile( _
                       ByRef dataExchange As Convert_DataExchange _
                       , ByVal ls As CLoadingSettings _
                       ) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CXMLHelper.ConvertFile() entry")
        m_LoadingSettings = ls

        Dim sErr As String = ""
        Dim ext As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        ' If the settings give no extension, nothing is generated or written.
        If IsNothing(ext) Then Return RC.NotImplemented

        ' The overwrite setting is cast to ExistingFileActions so that the path generator decides
        ' how an already existing target file is handled.
        Dim pgi = New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions) _
                                         , dataExchange.sFile, ext, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim dstFileName As String = Nothing
        ' A False result is not treated as an error: the generated name is recorded with length 0
        ' and Ok is returned, without any conversion running.
        If Not (CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, dstFileName, CFileTools.m_nMaxPathLen)) Then
            dataExchange.saOutFilesList.Add(New CFileData(dstFileName, 0L, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
            Return RC.Ok
        End If

        ' Matching is on the exact runtime type, so a class derived from one of these settings
        ' types falls through to Case Else.
        Select Case (dataExchange.SaveSettings.GetType())

            Case GetType(ITaskProc.CXMLSaveSettings)
                If Utils.XmlHelpers.ConvertToUtf16(dataExchange.sFile, dstFileName, sErr) Then
                    ' The length is read back from disk after the conversion has written the file.
                    dataExchange.saOutFilesList.Add(New CFileData(dstFileName, CFileTools.GetFileLength(dstFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                Else
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "Utils.XmlHelpers.ConvertToUtf16() failed: " & sErr)
                    Return RC.FileSavingFailed
                End If

            Case GetType(ITaskProc.CTEXTSaveSettings)
                If Utils.XmlHelpers.ConvertToPlainText(dataExchange.sFile, dstFileName, sErr, Encoding.Unicode) Then
                    dataExchange.saOutFilesList.Add(New CFileData(dstFileName, CFileTools.GetFileLength(dstFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                Else
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "Utils.XmlHelpers.ConvertToPlainText() failed: " & sErr)
                    Return RC.FileSavingFailed
                End If

            ' This case is reached only after a target path has been generated, yet it still
            ' returns NotImplemented and adds nothing to the output list.
            Case Else
                Return RC.NotImplemented

        End Select

        Return RC.Ok
    End Function

    Public Function FillHelperInfo(
                                appInfo As AppsInfo _
                                , dataExchange As CHelperInfo _
                                , ByVal ls As CLoadingSettings _
                                ) As RC
        Select Case dataExchange.procedureID

            Case EProcID.ConvertFile
                ' These lists are filled only for ConvertFile; every other procedure returns
                ' NotImplemented before reaching the final Ok.
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Xml}

                dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.Text, EFileType.Xml}

            Case Else
                Return RC.NotImplemented

        End Select

        Return RC.Ok
    End Function

End Class
