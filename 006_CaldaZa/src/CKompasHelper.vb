' Converts KOMPAS drawings (Cdw, Spw, Kdw) to PDF by driving the KOMPAS application through
' late-bound COM automation. One instance keeps the COM server and the converter object obtained
' from it across ConvertFile calls. Each call pings the server and starts a new one if the ping
' fails. The converter is then created lazily from Pdf2d.dll, found next to the configured
' executable. FillHelperInfo tells the caller which source and target types and which external
' application this conversion needs. Dispose releases the converter, quits the server and releases
' it.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class CKompasHelper
    Implements IDisposable

#Region "COM Helper functions"

    ''' <summary>
    ''' ProgID handed to CreateObject when a server has to be started.
    ''' </summary>
    Const m_sCOMServerID As String = "Kompas.Application.7"
    ''' <summary>
    ''' Nothing until the first conversion that needs a server; kept alive between calls so KOMPAS
    ''' is not restarted per file.
    ''' </summary>
    Private m_COMSrv As Object = Nothing

    ''' <summary>
    ''' The converter came from the server, so it is released before the server quits. Each step
    ''' swallows its own exception, so a server that has already died cannot stop the rest of the
    ''' cleanup.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not (IsNothing(m_Converter)) Then
            Try
                Marshal.ReleaseComObject(m_Converter)
            Catch ex As Exception
            End Try
            m_Converter = Nothing
        End If
        If Not (IsNothing(m_COMSrv)) Then
            Try
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

    'log support
    Dim m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' Created by the server's Converter method and reused for as long as the server answers a
    ''' ping.
    ''' </summary>
    Dim m_Converter As Object = Nothing

    Public Sub New(ByVal sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
    End Sub

#Region "Private Functions"

    ''' <summary>
    ''' Reading Visible is a cheap round trip. Any exception, such as a call to a server process
    ''' that has exited, counts as dead. A server that is Nothing is also reported dead.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False

        Try
            Dim oRes As Object = appServer.Visible
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The caller's variable is cleared first, so a failed CreateObject leaves it Nothing. A
    ''' configuration failure returns an error but leaves the created object in appServer.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing

        'create COM server
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try

        'disable all windows
        Try
            ' Hiding the window and messages keeps automation from stopping on dialogs that no
            ' user would see.
            appServer.Visible = False
            appServer.HideMessage = 1 'ksHideMessageNo
        Catch ex As Exception
            Return Utils.RC.COMServerConfigurationFailed
        End Try

        Return Utils.RC.Ok
    End Function

#End Region


#Region "KOMPAS - PDF conversion"
    ''' <summary>
    ''' Order matters here. Installation is checked only when a converter must be built. The output
    ''' extension is validated before any server is started. A dead server is replaced, and the
    ''' converter is created only once an output path has been approved.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Dim RetCode As Utils.RC = Utils.RC.Ok

        Dim sPdf2dDllPath As String = Nothing

        ' sPdf2dDllPath is set only in this branch, and it is used only while m_Converter is
        ' Nothing, which is also the case after a dead server is replaced, so the conditions must
        ' stay matched.
        Dim bSrvAlive As Boolean = Ping(m_COMSrv)
        ' For example, on the first call both the converter and the server are Nothing, so the
        ' ping fails and Pdf2d.dll is located. On a later call with a live server and an existing
        ' converter, this block is skipped and sPdf2dDllPath stays Nothing.
        If IsNothing(m_Converter) OrElse Not bSrvAlive Then
            'check kompas installation
            Dim sExecutablePath As String = ls.GetValue("KOMPAS.ExecutablePath")
            If String.IsNullOrEmpty(sExecutablePath) Then Return Utils.RC.ApplicationIsNotInstalled
            Dim sExecutableDir As String = CFileTools.GetFileDirectory(sExecutablePath)
            If String.IsNullOrEmpty(sExecutableDir) Then Return Utils.RC.ApplicationIsNotInstalled

            sPdf2dDllPath = CFileTools.CombinePath(sExecutableDir, "Pdf2d.dll")
            If CFileTools.IsFileExists(sPdf2dDllPath) = False Then Return Utils.RC.ApplicationIsNotInstalled
        End If

        'convert
        Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        ' GetFileExt gives Nothing for save settings it does not know, and the call ends before
        ' any COM work is done.
        If IsNothing(sOutFileExt) Then
            Return Utils.RC.InvalidParameter
        End If

        'ping com server
        If Not bSrvAlive Then
            ' A converter from a dead server cannot be used, so it is dropped here. It is then
            ' rebuilt further down from the dll path found above.
            If Not IsNothing(m_Converter) Then
                Try
                    Marshal.ReleaseComObject(m_Converter)
                Catch ex As Exception
                End Try
                m_Converter = Nothing
            End If
            'create COM server
            RetCode = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If RetCode <> Utils.RC.Ok Then Return RetCode
        End If

        Try
            Dim save_settings As Object = dataExchange.SaveSettings

            'Pdf save settings
            If (save_settings.GetType() Is GetType(ITaskProc.CPDFSaveSettings)) Then

                'Check output file existing and prepare the output file path
                Dim folderInfo As New CPathGeneratorInfo(save_settings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, 0, save_settings.sOutFolder, 0, "")

                Dim sOutFilePath As String = Nothing
                ' GenerateFilePath fills sOutFilePath and returns False when no new PDF is to be
                ' written. In that case the path is still reported, with a length of 0.
                Dim bCreatePDF As Boolean = CCommon.GenerateFilePath(folderInfo, m_sLogFilePath, dataExchange.mw, sOutFilePath, CFileTools.m_nMaxPathLen)

                If bCreatePDF Then
                    If IsNothing(m_Converter) Then
                        ' The dll is registered before the server is asked to load a converter
                        ' from it.
                        CCommon.RegisterDLL(sPdf2dDllPath)
                        m_Converter = m_COMSrv.Converter(sPdf2dDllPath)
                        If IsNothing(m_Converter) Then
                            Return Utils.RC.COMServerCreationFailed
                        End If
                    End If

                    m_Converter.Convert(dataExchange.sFile, sOutFilePath, 0, False)

                    'add new file to list
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, CFileTools.GetFileLength(sOutFilePath), Nothing, dataExchange.mw.Clone, 0, Nothing))

                Else
                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
                End If

                Return Utils.RC.Ok
            End If

            Return Utils.RC.InvalidParameter
        Catch ex As Exception
            ' Any COM or file failure is logged and mapped to InternalError. The server and
            ' converter are kept, and the next call's ping decides whether to rebuild them.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CCorelHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.InternalError
        End Try
    End Function
#End Region

#Region "Fill Helper Info"
    ''' <summary>
    ''' Only ConvertFile is described. It names KOMPAS as the required external application, Cdw,
    ''' Spw and Kdw as inputs and Pdf as the only output.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID

            Case ITaskProc.EProcID.ConvertFile
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)({ITaskProc.EAppID.KOMPAS})
                ' The installation check is optional. When requested, the application must be
                ' known and have CanUsed status, or no file lists are filled in.
                If dataExchange.checkInstalledApps Then
                    Dim appItem As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.KOMPAS)
                    If IsNothing(appItem) OrElse appItem.status <> Utils.AppStatus.CanUsed Then
                        Return Utils.RC.ApplicationIsNotInstalled
                    End If
                End If

                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Cdw, ITaskProc.EFileType.Spw, ITaskProc.EFileType.Kdw})
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)({ITaskProc.EFileType.Pdf})
                Return Utils.RC.Ok


            Case Else
                ' Every other procedure ID is reported as not supported, and dataExchange is left
                ' untouched.
                Return Utils.RC.UndefinedAction

        End Select
    End Function
#End Region
End Class
