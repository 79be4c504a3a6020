' Drives Solid Edge through late-bound COM to open draft documents read-only and save them as PDF,
' either as a requested conversion output or as a helper-folder PDF whose pages a separate PDF
' helper counts. Both public entry points store the loading settings in a field, then hand a
' per-document callback to ProcessFile. ProcessFile reuses or creates the application object,
' opens the document, runs the callback and closes the document in a Finally block. Export reads
' the application-wide sheet option, sets it from the settings and restores it after saving.
' Dispose quits Solid Edge only when this instance launched it, then releases the COM object.
Imports System.Runtime.InteropServices

Class CSolidEdgeHelper
    Implements IDisposable

    ''' <summary>
    ''' Идентификатор точки COM, под которой зарегистрирован доступ к SolidEdge
    ''' </summary>
    Public Const m_sCOMServerID As String = "SolidEdge.Application"

    ''' <summary>
    ''' Папка для вспомогательных файлов
    ''' </summary>
    Private m_sHelperFolder As String = Nothing

    ''' <summary>
    ''' Файл для сообщений об ощибках
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' Объект доступа к SolidEdge
    ''' </summary>
    Private m_COMSrv As Object = Nothing

    ''' <summary>
    ''' Объект-помощник для работы с PDF
    ''' </summary>
    Private m_PDFHelper As CHelperBase = Nothing

    ''' <summary>
    ''' Переменная-признак, о необходимости закрывать запущенное приложение
    ''' </summary>
    Private m_bAutoCloseApp = True

    ''' <summary>
    ''' Объект, описывающий текущие настройки загрузки пользователя из конфигуратора
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

    ''' <summary>
    ''' Закрываем объект доступа к SolidEdge
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        ' The double negation reduces to m_bAutoCloseApp, so Quit runs only when a server object
        ' exists and it was not attached from an already running instance; a user's own session
        ' stays open.
        If Not CBool(Not m_bAutoCloseApp) AndAlso
            Not IsNothing(m_COMSrv) = True Then
            Try
                ' Quit errors are swallowed so that the release below still runs.
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
        End If
        Try
            ' The release runs whether or not Quit was attempted.
            CCOMHelper.ReleaseCOMServer(m_COMSrv)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Проверяет, не закрыли ли нам из под доступ к интерфейсу
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If (IsNothing(appServer)) Then Return False
        Try
            ' Reading Version only checks that the COM server still answers; the value is
            ' discarded, and any failure means the connection is dead.
            Dim osBuildVersion = appServer.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Создаем объект доступа к SolidEdge
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing
        Try
            ' Attaching to a running instance comes first; that instance was not started here, so
            ' Dispose must not quit it.
            appServer = Marshal.GetActiveObject(sCOMServerID)
            m_bAutoCloseApp = False
        Catch ex As Exception
            Try
                ' Fallback starts a new instance from the ProgID, which Dispose will later quit.
                Dim typ = System.Type.GetTypeFromProgID(sCOMServerID)
                appServer = Activator.CreateInstance(typ)
                m_bAutoCloseApp = True
            Catch ex1 As Exception
                Return Utils.RC.COMServerCreationFailed
            End Try
        End Try
        Try
            ' If activation or the alert switch fails, the half-initialised server is torn down;
            ' in ProcessFile appServer is passed ByRef as m_COMSrv, so Dispose acts on this same
            ' object.
            appServer.Activate()
            appServer.DisplayAlerts = False
        Catch ex As Exception
            Dispose()
            Return Utils.RC.COMExcept
        End Try
        Return Utils.RC.Ok
    End Function

    Public Sub New(sHelperFolder As String, pdfHelper As CHelperBase, sLogFilePath As String)
        Me.m_sLogFilePath = sLogFilePath
        Me.m_sHelperFolder = sHelperFolder
        Me.m_PDFHelper = pdfHelper
    End Sub

    ''' <summary>
    ''' Открываем SED документ
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef seDoc As Object) As Utils.RC
        seDoc = Nothing
        Dim sUserName = ""
        Dim sPassword = ""
        Dim bReadOnly = True
        Dim nType = 0
        Dim bVisible = True
        Try
            ' Arguments are an empty user name and password, read-only True, type 0 and visible
            ' True.
            seDoc = m_COMSrv.Documents.Open(sFile, sUserName, sPassword, bReadOnly, nType, bVisible)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.BadOpen
        End Try

        'Проверить результат
        If Not CCOMHelper.ValidateObject(seDoc) Then
            Return Utils.RC.BadOpen
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Экспортируем документ в PDF
    ''' </summary>
    Private Function Export(ByVal seDoc As Object, ByVal sOutFile As String) As Utils.RC

        Try
            Dim varCurrentPrintSheetSelection As Object = Nothing
            ' The current sheet option is saved first because it is a global application setting;
            ' without the restore in Finally it would carry over into later exports and the user's
            ' session.
            m_COMSrv.GetGlobalParameter(Constants.seApplicationGlobalDraftSaveAsPDFSheetOptions, varCurrentPrintSheetSelection)

            ' The setting is compared as text: "*all*" exports every sheet, "*default*" only the
            ' active sheet, and any other value keeps whatever option Solid Edge already had.
            ' m_LoadingSettings must have been set by a public entry point before this runs.
            Dim nSheets = m_LoadingSettings.GetValue("CAD.WorksheetName")
            If nSheets = "*all*" Then
                m_COMSrv.SetGlobalParameter(Constants.seApplicationGlobalDraftSaveAsPDFSheetOptions, Constants.SEDraftSaveAsPDFSheetOptionsConstants.seDraftSaveAsPDFSheetOptionsConstantsAllSheets)
            ElseIf nSheets = "*default*" Then
                m_COMSrv.SetGlobalParameter(Constants.seApplicationGlobalDraftSaveAsPDFSheetOptions, Constants.SEDraftSaveAsPDFSheetOptionsConstants.seDraftSaveAsPDFSheetOptionsConstantsActiveSheet)
            End If


            Try
                seDoc.SaveAs(sOutFile)
            Finally
                ' Restored even when SaveAs throws.
                m_COMSrv.SetGlobalParameter(Constants.seApplicationGlobalDraftSaveAsPDFSheetOptions, varCurrentPrintSheetSelection)
            End Try
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper.Export() throws an exception: '" & ex.Message & "'")
            ' Any failure here, including in the restore, is reported as FileConvertingFailed.
            Return Utils.RC.FileConvertingFailed
        End Try
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Закрыть объект
    ''' </summary>
    Private Sub CloseDoc(ByRef seDoc As Object)
        ' Skips documents that never opened or were already released.
        If Not CCOMHelper.ValidateObject(seDoc) Then
            Return
        End If
        Try
            ' A failed Close is only logged so that the COM reference is still released.
            seDoc.Close(False)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
        Try
            ' FinalReleaseComObject drops every runtime reference, and the forced collection lets
            ' Solid Edge see the release at once; clearing the ByRef variable stops the caller
            ' reusing it.
            Marshal.FinalReleaseComObject(seDoc)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            seDoc = Nothing
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub

    ''' <summary>
    ''' Подсчитываем количество страниц у документа
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef seDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim nRC = Utils.RC.UndefinedError
        Try
            ' The PDF goes to the helper folder under a name derived from the source file plus
            ' ".pdf", made unique and kept within the maximum path length.
            Dim sOutFile = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".pdf"), False, CFileTools.m_nMaxPathLen)
            nRC = Export(seDoc, sOutFile)
            If nRC <> Utils.RC.Ok Then
                Return nRC
            End If
            ' A copy carries the PDF path, so the PDF helper counts pages of the exported file
            ' while the caller's object keeps the original path; only nPages is copied back, and
            ' only on success.
            Dim pdfData = New ITaskProc.GetInfo_DataExchange(dataExchange)
            pdfData.sFile = sOutFile
            nRC = m_PDFHelper.CalculateTotalPagesQuantity(pdfData, m_LoadingSettings)
            If nRC = Utils.RC.Ok Then
                dataExchange.nPages = pdfData.nPages
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            nRC = Utils.RC.UndefinedError
        End Try

        Return nRC
    End Function

    ''' <summary>
    ''' Конвертируем
    ''' </summary>
    Private Function ConvertFileInternal(ByRef seDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        Dim nRC = Utils.RC.UndefinedError
        ' An output format with no known extension cannot be produced.
        Dim sResultFileExt = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sResultFileExt) Then
            Return Utils.RC.InvalidConversion
        End If
        Dim pgi = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sResultFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sOutFilePath As String = Nothing
        ' When path generation returns False, the path it produced is still recorded with length 0
        ' and Ok is returned without exporting anything.
        If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFilePath, CFileTools.m_nMaxPathLen) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
            Return Utils.RC.Ok
        End If
        Try
            ' Exact type equality: only CPDFSaveSettings itself is exported, and any other
            ' settings type gives InvalidConversion.
            If dataExchange.SaveSettings.GetType = GetType(ITaskProc.CPDFSaveSettings) Then
                nRC = Export(seDoc, sOutFilePath)
            Else
                nRC = Utils.RC.InvalidConversion
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CSolidEdgeHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            nRC = Utils.RC.FileConvertingFailed
        End Try

        If nRC = Utils.RC.Ok Then
            ' On success the output is recorded with its real file length.
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, CFileTools.GetFileLength(sOutFilePath), Nothing, dataExchange.mw.Clone, 0, Nothing))
        End If

        Return nRC
    End Function

    ''' <summary>
    ''' Процедура процессинга файла
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim nRC = Utils.RC.UndefinedError
        ' A live server is reused between files; only a dead or missing one is recreated.
        If Not Ping(m_COMSrv) Then
            nRC = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If nRC <> Utils.RC.Ok Then
                ' Setting this lets the caller fall back to another helper when Solid Edge cannot
                ' start.
                dataExchange.bCanTryAnotherHelper = True
                Return nRC
            End If
        End If
        Dim seDoc As Object = Nothing
        nRC = OpenFile(dataExchange.sFile, seDoc)
        If nRC <> Utils.RC.Ok Then
            ' A file Solid Edge cannot open is also left to another helper.
            dataExchange.bCanTryAnotherHelper = True
            Return nRC
        End If

        Try
            nRC = fpf(seDoc, dataExchange)
        Finally
            ' The document is closed even if the callback throws; the exception still reaches the
            ' caller.
            CloseDoc(seDoc)
        End Try

        Return nRC
    End Function

    ''' <summary>
    ''' Подсчитываем количество страниц
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Stored before processing because Export reads it from the field rather than receiving it
        ' as an argument.
        m_LoadingSettings = ls
        ' AddressOf picks the private overload that takes the open document as its first argument.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    ''' <summary>
    ''' Конвертируем
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        ' Same flow as page counting, with the conversion callback.
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    ''' <summary>
    ''' Заполняем инфо по хелперу
    ''' </summary>
    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Only document info and conversion are supported; every other procedure gives
        ' UndefinedAction.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile

                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.SolidEdge}
                ' Installation is checked only on request, and Solid Edge must report the CanUsed
                ' status.
                If dataExchange.checkInstalledApps Then
                    Dim ai = appInfo.GetAppInfo(Utils.AppId.SolidEdge)
                    If IsNothing(ai) OrElse ai.status <> Utils.AppStatus.CanUsed Then
                        Return Utils.RC.ApplicationIsNotInstalled
                    End If
                End If
                ' Declares Dft input, Pdf output and page counting as the only info mode.
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Dft}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.UndefinedAction
        End Select
    End Function

End Class
