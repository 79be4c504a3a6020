' Converts worksheets to XPS through the late-bound COM server registered under m_sCOMServerID,
' and reports which procedure, source types and target type it supports. ConvertFile stores the
' loading settings and hands ConvertFileInternal to ProcessFile. ProcessFile makes sure a live
' server exists, opens the worksheet, runs the conversion and then closes the worksheet whatever
' happened. The server object in m_COMSrv is created lazily and reused across calls until Dispose
' closes its documents, quits it and releases it. The Marshal import supplies
' FinalReleaseComObject, which CloseDoc uses to release each worksheet.
Imports System.Runtime.InteropServices.Marshal


Friend Class CMCADHelper
	Implements IDisposable


#Region "Members"

	Private Const m_sCOMServerID As String = "MathcadPrime.Application"

	Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

	Private m_sLogFilePath As String = Nothing

	''' <summary>
	''' Nothing until ProcessFile first creates it, then kept between calls and replaced whenever
	''' Ping finds it no longer answers.
	''' </summary>
	Private m_COMSrv As Object = Nothing

#End Region


#Region "IDisposable"

	Public Sub Dispose() Implements IDisposable.Dispose
		' Closing, quitting and releasing sit in separate Try blocks, so the server is still
		' released when CloseAll or Quit throws, and no error escapes Dispose.
		If Not IsNothing(m_COMSrv) Then
			Try
				m_COMSrv.CloseAll(2)
				m_COMSrv.Quit(2)
			Catch ex As Exception
			End Try
			Try
				CCOMHelper.ReleaseCOMServer(m_COMSrv)
			Catch ex As Exception
			End Try
		End If
	End Sub

#End Region


#Region "Creators"

	Public Sub New(ByVal sLogFilePath As String)

		m_sLogFilePath = sLogFilePath
	End Sub

#End Region


#Region "Private functions"

	''' <summary>
	''' Late-bound creation by ProgID; any exception maps to COMServerCreationFailed and leaves
	''' appServer as Nothing.
	''' </summary>
	Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
		appServer = Nothing
		Dim rc As Utils.RC

		Try
			appServer = CreateObject(sCOMServerID)
		Catch ex As Exception
			Return Utils.RC.COMServerCreationFailed
		End Try

		rc = Utils.RC.Ok
		Return rc
	End Function

	''' <summary>
	''' The server counts as alive only if a late-bound GetVersion call succeeds; the returned value
	''' is discarded.
	''' </summary>
	Private Function Ping(ByVal appServer As Object) As Boolean
		If IsNothing(appServer) Then
			Return False
		End If

		Try
			Dim sVersion As Object = appServer.GetVersion
		Catch ex As Exception
			Return False
		End Try

		Return True
	End Function

	Private Function ConvertFileInternal(ByRef mcadWorksheet As Object, ByRef _
	 dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC

		Dim rc As Utils.RC = Utils.RC.UndefinedError
		Dim sExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
		' GetFileExt gives Nothing for save settings it has no extension for, so the call ends
		' before any path is generated.
		If IsNothing(sExt) Then
			Return Utils.RC.UnsupportedFeature
		End If

		Dim pgi As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), _
		 dataExchange.sFile, sExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
		Dim sOutFilePath As String = Nothing
		' When GenerateFilePath returns False, the target path is recorded with length 0 and Ok is
		' returned without calling SaveAs, so the output list gets an entry although nothing was
		' saved here.
		If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFilePath, CFileTools.m_nMaxPathLen) Then
			dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, 0, _
			 System.DateTime.MinValue, dataExchange.mw.Clone, 0, System.DateTime.MinValue))
			Return Utils.RC.Ok
		End If

		Try
			' The runtime type must be exactly CXPSSaveSettings, because Is compares the Type
			' objects and a derived type fails the test. Every other settings type returns
			' UnsupportedFeature, which matches Xps being the only target listed in
			' FillHelperInfo.
			If dataExchange.SaveSettings.GetType Is GetType(ITaskProc.CXPSSaveSettings) Then
				mcadWorksheet.SaveAs(sOutFilePath)

				' The file length is read only after this one-second pause.
				Threading.Thread.Sleep(1000)

				dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFilePath, _
				 CFileTools.GetFileLength(sOutFilePath), System.DateTime.MinValue, dataExchange.mw.Clone, 0, System.DateTime.MinValue))
				rc = Utils.RC.Ok
			Else
				Return Utils.RC.UnsupportedFeature
			End If
		Catch ex As Exception
			' An exception from SaveAs or from the length read is logged and becomes
			' FileSavingFailed, and no output entry is added.
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CMCADHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
			rc = Utils.RC.FileSavingFailed
		End Try

		Return rc
	End Function

	Private Function OpenFile(ByVal sFile As String, ByRef mcadWorksheet As Object) As Utils.RC
		mcadWorksheet = Nothing

		Try
			mcadWorksheet = m_COMSrv.Open(sFile)
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CMCADHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
			Return Utils.RC.BadOpen
		End Try

		' A result that ValidateObject rejects is treated like an exception from Open, so the
		' processing function never receives it.
		If Not CCOMHelper.ValidateObject(mcadWorksheet) Then
			Return Utils.RC.BadOpen
		End If
		Return Utils.RC.Ok
	End Function

	Private Sub CloseDoc(ByRef mcadWorksheet As Object)
		If Not CCOMHelper.ValidateObject(mcadWorksheet) Then
			Exit Sub
		End If
		Try
			mcadWorksheet.Close(2)
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
		End Try
		Try
			' After the wrapper is released, the forced collection and the finalizer wait run
			' before returning. Setting the ByRef argument to Nothing clears the caller's variable
			' as well.
			FinalReleaseComObject(mcadWorksheet)
			' Force garbage collector start:
			GC.Collect()
			GC.WaitForPendingFinalizers()
			mcadWorksheet = Nothing
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
		End Try
	End Sub

	Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
		Dim rc As Utils.RC = Utils.RC.UndefinedError
		' The server is created on the first call and created again whenever the cached one stops
		' answering Ping.
		If Not Ping(m_COMSrv) Then
			rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
			If rc <> Utils.RC.Ok Then
				Return rc
			End If
		End If

		Dim mcadWorksheet As Object = Nothing
		rc = OpenFile(dataExchange.sFile, mcadWorksheet)
		If rc <> Utils.RC.Ok Then
			Return rc
		End If

		' The Finally block closes and releases the worksheet even when the processing function
		' throws; the exception still reaches the caller.
		Try
			rc = fpf(mcadWorksheet, dataExchange)
		Finally
			CloseDoc(mcadWorksheet)
		End Try

		Return rc
	End Function

#End Region


#Region "Public functions"

	Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, _
	 ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

		m_LoadingSettings = ls

		' Passing ConvertFileInternal as the delegate means the conversion always runs between
		' OpenFile and CloseDoc.
		Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
	End Function

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As _
	 ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC

		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.ConvertFile
				dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)
				dataExchange.externalAppsIDs.Add(ITaskProc.EAppID.MathCADPrime)

				' With checkInstalledApps set, a missing entry or any status other than CanUsed
				' ends the call before the file lists are filled, although externalAppsIDs has
				' already been assigned.
				If dataExchange.checkInstalledApps Then
					Dim appItemInfo As Utils.AppsInfo.AppItemInfo = _
					 appInfo.GetAppInfo(Utils.AppId.MathCADPrime)
					If IsNothing(appItemInfo) OrElse appItemInfo.status <> Utils.AppStatus.CanUsed Then
						Return Utils.RC.ApplicationIsNotInstalled
					End If
				End If

				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)
				dataExchange.srcFilesList.Add(ITaskProc.EFileType.Mcdx)
				dataExchange.srcFilesList.Add(ITaskProc.EFileType.Mctx)

				dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)
				dataExchange.dstFilesList.Add(ITaskProc.EFileType.Xps)

			' Every other procedure is refused and leaves the info object unchanged.
			Case Else
				Return Utils.RC.UnsupportedFeature
		End Select

		Return Utils.RC.Ok
	End Function

#End Region

End Class
