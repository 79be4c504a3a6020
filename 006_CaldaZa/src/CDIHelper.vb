' Creates, caches and hands out one helper object per ITaskProc.EHelperID, and also answers
' metadata requests by routing them to the helper for the detected file type. Many helpers are
' built with the same global settings, the same per-process working folder and the same
' printer-capabilities object. Callers get helpers through GetHelper, and the metadata functions
' call it for them. The settings are fixed in the constructor, while the working folder, printer
' abilities, file-type detector and helper cache are each built on first use and then reused.
' Dispose releases the cached helpers first, then the printer abilities, and last removes the
' working folder.
Imports ABCHelper2
Imports CaldaZa.Common
Imports Patagames.Pdf.Net
Imports TaskProc.Common
Imports TaskProc.Dialogs
Imports CaldaZa.Common.Printing
Imports TaskProc.Common.Printing
Imports Utils

Partial Public Class CDIHelper
    Implements IDisposable

    ''' <summary>
    ''' Cached working folder path; Nothing means GetHelperFolder has not resolved it yet.
    ''' </summary>
    Private m_sHelperFolder0 As String = Nothing
    Private m_AppInfo0 As AppsInfo = Nothing
    Private m_FileInfo0 As FilesInfo = Nothing
    ''' <summary>
    ''' Built once by GetPrintersAbilities and passed to many helpers, so they all hold this one
    ''' instance; Dispose releases it after the helpers that use it.
    ''' </summary>
    Private m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Set in the constructor to the given settings, or to a default instance when none is given.
    ''' </summary>
    Private m_gs As ITaskProc.CGlobalSettings = Nothing

#Region "Support Functions"

    ''' <summary>
    ''' The base is the configured m_sTempFolderPath if there is one, else the system temp path;
    ''' CFileTools.GetProcessableFolder then derives the returned folder from that base and
    ''' sHelperID.
    ''' </summary>
    Private Function GetTempFolderPath(sHelperID As String) As String

        Dim sRetFolder As String = Nothing

        ' A missing settings object and an empty configured path both fall back to the system temp
        ' path.
        If (IsNothing(m_gs) OrElse String.IsNullOrEmpty(m_gs.m_sTempFolderPath)) Then
            sRetFolder = System.IO.Path.GetTempPath()
        Else
            sRetFolder = m_gs.m_sTempFolderPath
        End If

        sRetFolder = CFileTools.GetProcessableFolder(sRetFolder, sHelperID)

        Return sRetFolder
    End Function

    ''' <summary>
    ''' The only difference from GetFileTypeBySignature is the False passed as the last argument to
    ''' FilesInfo.GetFileType. The detected type is written back into dataExchange.nFileType. A null
    ''' detector gives RC.BadData, and any code other than Ok is logged with its description and
    ''' returned unchanged.
    ''' </summary>
    Private Function GetFileTypeByExt(ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As RC

        Dim rc As RC = If(GetFileInfo()?.GetFileType(dataExchange.sFile, dataExchange.nFileType, False), RC.BadData)
        If (rc = RC.Ok) Then

            Return rc
        End If

        CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileTypeByExt() error: '" _
                         & rc.GetDescription() & "'.")
        Return rc
    End Function

    ''' <summary>
    ''' Same as GetFileTypeByExt, but it passes True as the last argument to FilesInfo.GetFileType.
    ''' </summary>
    Private Function GetFileTypeBySignature(ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As RC

        Dim rc As RC = If(GetFileInfo()?.GetFileType(dataExchange.sFile, dataExchange.nFileType, True), RC.BadData)
        If (rc = RC.Ok) Then

            Return rc
        End If

        CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileTypeBySignature() error: '" & rc.GetDescription() & "'.")
        Return rc
    End Function

#End Region

    ''' <summary>
    ''' Resolved once with the id "CaldaZa"; later calls return the cached path, so helpers,
    ''' ClearHelperFolder and Dispose all work on the same folder.
    ''' </summary>
    Private Function GetHelperFolder() As String

        If (String.IsNullOrEmpty(m_sHelperFolder0)) Then

            m_sHelperFolder0 = GetTempFolderPath("CaldaZa")
        End If

        Return m_sHelperFolder0
    End Function

    ''' <summary>
    ''' The first call also resolves the helper folder, because the constructor needs it.
    ''' </summary>
    Private Function GetPrintersAbilities() As CPrintersAbilities

        If (IsNothing(m_PrintersAbilities)) Then

            m_PrintersAbilities = New CPrintersAbilities(m_gs, GetHelperFolder())
        End If

        Return m_PrintersAbilities
    End Function

    ''' <summary>
    ''' Holds at most one helper per id until Dispose clears it.
    ''' </summary>
    Private m_HelpersDict As Dictionary(Of ITaskProc.EHelperID, Object) = Nothing
    ''' <summary>
    ''' Returns the cached helper for id, or builds one, caches it and returns it. The result is
    ''' Object, so callers invoke its methods late-bound. An id with no case returns Nothing and is
    ''' not cached.
    ''' </summary>
    Public Function GetHelper(id As ITaskProc.EHelperID) As Object

        If (IsNothing(m_HelpersDict)) Then

            m_HelpersDict = New Dictionary(Of ITaskProc.EHelperID, Object)
        End If

        If (m_HelpersDict.ContainsKey(id)) Then

            Return m_HelpersDict.Item(id)
        End If

        Dim h As Object = Nothing
        Select Case id
            Case ITaskProc.EHelperID.ABCPDF
                ' When m_bUseABC is off, Nothing is cached for this id, so later calls keep
                ' returning Nothing even if the setting changes.
                h = If(m_gs.m_bUseABC, New CABCHelper(GetHelperFolder(), m_gs, GetPrintersAbilities()), Nothing)
            Case ITaskProc.EHelperID.PatagamesPdfium
                h = New CPDFiumHelper(GetHelperFolder(), m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Acrobat
                ' Gets a back-reference to this object, as the Outlook and Rebex helpers also do.
                h = New CAcrobatHelper(GetHelperFolder(), m_gs?.m_sLogFilePath, Me)
            Case ITaskProc.EHelperID.CorelDraw
                h = New CCorelDrawHelper(m_gs?.m_sLogFilePath, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Excel
                ' Helpers that need PDF rendering get the cached Pdfium helper through a recursive
                ' call. That call creates and caches Pdfium first if it is missing. The Pdfium
                ' case itself makes no recursive call, so this cannot loop.
                h = New CExcelHelper(m_gs, GetHelper(ITaskProc.EHelperID.PatagamesPdfium), GetPrintersAbilities())
            Case ITaskProc.EHelperID.GDIImage
                h = New CGDIImageHelper(GetHelperFolder(), m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.OpenOffice
                h = New COpenOfficeHelper(GetHelperFolder(), GetHelper(ITaskProc.EHelperID.PatagamesPdfium), m_gs?.m_sLogFilePath, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Word
                h = New CWordHelper(GetHelperFolder(), m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Outlook
                h = New COutlookHelper(GetHelperFolder(), GetHelper(ITaskProc.EHelperID.PatagamesPdfium), m_gs?.m_sLogFilePath, Me)
            Case ITaskProc.EHelperID.PatagamesOCR
                ' Like the ABC case, Nothing is cached when m_bUseTesseract is off.
                h = If(m_gs.m_bUseTesseract, New CPatagamesOCRHelper(
                                                                 GetHelperFolder(),
                                                                 GetHelper(ITaskProc.EHelperID.PatagamesPdfium),
                                                                 m_gs), Nothing)
            Case ITaskProc.EHelperID.PowerPoint
                h = New CPowerPointHelper(m_gs?.m_sLogFilePath, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Project
                h = New CProjectHelper(GetHelperFolder(), GetHelper(ITaskProc.EHelperID.PatagamesPdfium), m_gs)
            Case ITaskProc.EHelperID.Publisher
                h = New CPublisherHelper(m_gs?.m_sLogFilePath, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Rebex
                h = New CRebexHelper(GetHelperFolder(), m_gs?.m_sLogFilePath, Me)
            Case ITaskProc.EHelperID.SharpCompress
                h = New CSharpCompressHelper(m_gs)
            Case ITaskProc.EHelperID.SolidEdge
                h = New CSolidEdgeHelper(GetHelperFolder(), GetHelper(ITaskProc.EHelperID.PatagamesPdfium), m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.SolidWorks
                h = New CSolidWorksHelper(m_gs?.m_sLogFilePath, GetPrintersAbilities())
            Case ITaskProc.EHelperID.Visio
                h = New CVisioHelper(m_gs?.m_sLogFilePath, GetPrintersAbilities())
            Case ITaskProc.EHelperID.ZebraHelper
                h = New CZebraHelper(
                            GetHelperFolder(),
                            GetHelper(ITaskProc.EHelperID.PatagamesPdfium),
                            m_gs?.m_sLogFilePath,
                            GetPrintersAbilities())
            Case ITaskProc.EHelperID.GhostScript
                h = New CGhostHelper(m_gs)
            Case ITaskProc.EHelperID.GPHelper
                h = New CGPHelper(GetHelperFolder(), m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.ChromeHelper
                h = New CChromeHelper(m_gs)
            Case ITaskProc.EHelperID.CCadLibHelper
                h = New CCadLibHelper(m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.ABCImageHelper
                h = New CABCImageHelper(GetPrintersAbilities())
            Case ITaskProc.EHelperID.GhostPCL
                h = New CGhostPCLHelper(m_gs)
            Case ITaskProc.EHelperID.XPSHelper
                h = New CXPSHelper(m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.EDrawingsHelper
                h = New CEDrawingsHelper(m_gs, GetHelperFolder())
            Case ITaskProc.EHelperID.MCad
                h = New CMCADHelper(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.XML
                h = New CXMLHelper(GetHelperFolder(), m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.TEXT
                h = New CTEXTHelper(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.Notepad
                h = New CNotepadHelper(m_gs)
            Case ITaskProc.EHelperID.PST
                h = New CPSTHelper(m_gs)
            Case ITaskProc.EHelperID.InventorViewHelper
                h = New CInventorViewHelper(m_gs, GetHelperFolder())
            Case ITaskProc.EHelperID.Wordpad
                h = New CWordpadHelper(m_gs)
            Case ITaskProc.EHelperID.P7M
                h = New CP7MHelper(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.PatagamesPdfiumList
                h = New CPDFiumHelperList(GetHelperFolder(), m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.EOPdf
                h = New CEOPdfHelper(GetHelperFolder(), m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.DirectPrintHelper
                h = New CDirectPrintHelper(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.PdfSharpHelper
                h = New CPdfSharpHelper(GetHelperFolder(), m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.imapHelper
                h = New CIMAPHelper(m_gs)
            Case ITaskProc.EHelperID.pop3Helper
                h = New CPOP3Helper(m_gs)
            Case ITaskProc.EHelperID.WBHelper
                h = New CWBHelper(m_gs, GetHelperFolder())
            Case ITaskProc.EHelperID.InDesign
                h = New CInDesignHelper(m_gs)
            Case ITaskProc.EHelperID.QT
                h = New CQTHelper(m_gs?.m_sLogFilePath, m_gs)
            Case ITaskProc.EHelperID.KOMPAS
                h = New CKompasHelper(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.DesignReviewHelper
                h = New CDesignReviewHelper(m_gs, GetHelperFolder())
            Case ITaskProc.EHelperID.ftpHelper
                h = New CFTPHelper(m_gs)
            Case ITaskProc.EHelperID.sftpHelper
                h = New CSFTPHelper(m_gs)
            Case ITaskProc.EHelperID.AsposeWords
                h = New CAsposeWordsHelper(m_gs, GetPrintersAbilities())
            Case ITaskProc.EHelperID.smtpHelper
                h = New CSMTPHelper(m_gs)
            Case ITaskProc.EHelperID.VCardHelper
                h = New CVCardHelper(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.VCalHelper
                h = New CVCalendar(m_gs?.m_sLogFilePath)
            Case ITaskProc.EHelperID.AsposeCells
                h = New CAsposeCellsHelper(
                                   m_gs?.m_sLogFilePath,
                                   GetHelper(ITaskProc.EHelperID.PatagamesPdfium),
                                   GetPrintersAbilities())
            Case ITaskProc.EHelperID.httpHelper
                h = New CHTTPHelper(m_gs)
            ' Leaves before the Add below, so unknown ids leave the cache unchanged.
            Case Else
                Return Nothing
        End Select

        ' Not reached if a helper constructor throws; the exception goes to the caller, and the
        ' next request for that id tries to build it again.
        m_HelpersDict.Add(id, h)

        Return h
    End Function

    ''' <summary>
    ''' Builds the AppsInfo on first call and returns the same instance afterwards.
    ''' </summary>
    Private Function GetAppInfo() As AppsInfo

        If (IsNothing(m_AppInfo0)) Then

            m_AppInfo0 = New AppsInfo()
        End If

        Return m_AppInfo0
    End Function

    ''' <summary>
    ''' Shared by every file-type detection call; built on first call.
    ''' </summary>
    Private Function GetFileInfo() As FilesInfo

        If (IsNothing(m_FileInfo0)) Then

            m_FileInfo0 = New FilesInfo()
        End If

        Return m_FileInfo0
    End Function

#Region "constructor"

    Public Sub New(gs As ITaskProc.CGlobalSettings)
        MyBase.New()

        ' Replacing a null argument with default settings keeps m_gs set for every later use.
        m_gs = If(IsNothing(gs), New ITaskProc.CGlobalSettings(), gs)

        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.New() entry point. gs.m_bUseABC = " & m_gs.m_bUseABC.ToString())
    End Sub

#End Region

    ''' <summary>
    ''' The Dispose call is late-bound on Object, and any exception it throws is ignored so one
    ''' failing helper does not stop the rest. Setting h to Nothing only clears the caller's
    ''' variable.
    ''' </summary>
    Private Sub DisposeHelper(ByRef h As Object)

        If (IsNothing(h)) Then

            Return
        End If

        Try
            h.Dispose()
        Catch ex As Exception
        End Try

        h = Nothing
    End Sub

    ''' <summary>
    ''' Empties the shared working folder; both metadata functions call this after routing a
    ''' request.
    ''' </summary>
    Public Sub ClearHelperFolder()

        CFileTools.ClearFolder(GetHelperFolder())
    End Sub

    ''' <summary>
    ''' Helpers are released before the printer abilities they were given. Folder removal sits
    ''' outside the Try, so it runs even when releasing something threw.
    ''' </summary>
    Public Sub Dispose() _
        Implements IDisposable.Dispose

        Try
            If (Not IsNothing(m_HelpersDict)) Then

                ' Each value is copied into a local first, so DisposeHelper's ByRef reset clears
                ' the local, not the dictionary entry; Clear then drops all entries.
                For Each pair As KeyValuePair(Of ITaskProc.EHelperID, Object) In m_HelpersDict
                    Dim h As Object = pair.Value
                    DisposeHelper(h)
                Next pair

                m_HelpersDict.Clear()
                m_HelpersDict = Nothing
            End If

            m_PrintersAbilities?.Dispose()
            m_PrintersAbilities = Nothing
        Catch ex As Exception

            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "Error in CDIHelper.Dispose(). Exception message: " & ex.Message)
        End Try

        ' If no helper folder was ever resolved, GetHelperFolder resolves one here so there is a
        ' path to remove.
        CLogging.SpannedMsgToLog(m_gs?.m_sLogFilePath, "Attempt to remove folder: " & GetHelperFolder())
        CFileTools.RemoveFolder(GetHelperFolder())
    End Sub

#Region "Metadata"

    ''' <summary>
    ''' Detects the type by passing False to FilesInfo.GetFileType, writing it into a local rather
    ''' than dataExchange, then routes by type. PDF goes to Pdfium; the CAD and 3D types listed
    ''' below go to GPHelper; Doc, Ppt, Xls and Rtf go to Rebex; any other type gives BadData. For
    ''' example, a file detected as Dwg goes to GPHelper. An exception is logged and turned into
    ''' InternalError.
    ''' </summary>
    Private Function GetFileMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As RC

        Dim rc As RC = RC.BadData
        Dim nFileType As FileType = FileType.Unknown

        rc = If(GetFileInfo()?.GetFileType(dataExchange.sFile, nFileType, False), RC.BadData)
        If (rc = RC.Ok) Then

            Try

                Select Case nFileType
                    Case FileType.Pdf
                        ' If the helper is Nothing, for instance because it was disabled, the
                        ' null-conditional call gives RC.BadData.
                        rc = If(GetHelper(ITaskProc.EHelperID.PatagamesPdfium)?.GetFileMetadata(dataExchange, ls),
                                RC.BadData)
                    Case _
                        FileType.Dwg,
                        FileType.Stp,
                        FileType.Jt,
                        FileType.Prc,
                        FileType.CatPart,
                        FileType.CatProduct,
                        FileType.CatShape,
                        FileType.Cgr,
                        FileType.Dgn,
                        FileType.Ipt,
                        FileType.Ofd,
                        FileType.Asm,
                        FileType.Model,
                        FileType.Drw,
                        FileType.ThreeDm
                        rc = If(GetHelper(ITaskProc.EHelperID.GPHelper)?.GetFileMetadata(dataExchange, ls),
                                RC.BadData)
                    Case _
                        FileType.Doc,
                        FileType.Ppt,
                        FileType.Xls,
                        FileType.Rtf
                        rc = If(GetHelper(ITaskProc.EHelperID.Rebex)?.GetFileMetadata(dataExchange, ls),
                                RC.BadData)
                    Case Else
                        rc = RC.BadData
                End Select
            Catch ex As Exception

                CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetFileMetadata() exception: " & ex.Message)
                rc = RC.InternalError
            End Try

            ' Runs only after detection succeeded, including after a caught exception; a failed
            ' detection returns before the folder is touched.
            ClearHelperFolder()
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Only DocX is handled. The helper defaults to AsposeWords, but when loading settings are
    ''' given, the id comes from their "SharePointIDReaderHelper" value.
    ''' </summary>
    Private Function GetDocumentIdMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As RC

        Dim nFileType As FileType = FileType.Unknown
        Dim rc As RC = If(GetFileInfo()?.GetFileType(dataExchange.sFile, nFileType, False), RC.BadData)
        ' A failed detection returns its own code at once and skips the folder cleanup.
        If (rc <> RC.Ok) Then

            Return rc
        End If

        ' Reset so that every type other than DocX ends as BadData.
        rc = RC.BadData

        Try
            Select Case nFileType
                Case FileType.DocX
                    Dim nHelperID As ITaskProc.EHelperID = ITaskProc.EHelperID.AsposeWords
                    If (Not IsNothing(ls)) Then

                        ' If this value cannot be converted to an EHelperID, the exception is
                        ' caught below and InternalError is returned; an id that GetHelper does
                        ' not know yields Nothing and so BadData.
                        nHelperID = CType(ls.GetValue("SharePointIDReaderHelper"), ITaskProc.EHelperID)
                    End If

                    rc = If(GetHelper(nHelperID)?.GetDocumentIdMetadata(dataExchange, ls),
                            RC.BadData)
            End Select
        Catch ex As Exception

            CLogging.ErrorMsgToLog(m_gs?.m_sLogFilePath, "CDIHelper.GetDocumentIdMetadata() exception: " & ex.Message)
            rc = RC.InternalError
        End Try

        ' Runs for every detected type, including after a caught exception.
        ClearHelperFolder()

        Return rc
    End Function

#End Region

End Class
