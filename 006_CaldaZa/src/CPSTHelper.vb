' Lets the helper framework treat a PST or OST mailbox as a container of files: it can list the
' items inside and extract them to disk. Each public entry stores its settings and hands a worker
' to ProcessFile, which sets up one progress grain, opens the PstFile and runs the worker. Both
' workers walk every folder, map folder ids to cleaned relative paths, build a file name for each
' item from its subject and message class, and skip items whose path is already taken. Extraction
' writes contacts as vCard text, appointments as iCalendar text and all other items through the
' library's own Save. The other operations return RC.NotImplemented.
Option Explicit On

Imports System.IO

Imports GalleNor.Utils
Imports GalleNor.Common
Imports GalleNor.Logging

Imports CaldaZa.CCOMHelper

Imports Independentsoft.Pst

''' <summary>
''' Only the embedded-file list and extract paths do real work; callers learn which source types
''' this helper serves from FillHelperInfo.
''' </summary>
Friend Class CPSTHelper
    Inherits CHelperCallbackBase
    ''' <summary>
    ''' Assigned by each public entry point before processing starts.
    ''' </summary>
    Private m_LoadingSettings As CLoadingSettings = Nothing
    ''' <summary>
    ''' Copied from the global settings in the constructor and used by every log call in this class.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' Page counting, conversion, printing, combining and signing each return RC.NotImplemented at
    ''' once, so callers must not expect output from them.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, _
                                                          ByVal ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, _
                                                          ByVal ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As Convert_DataExchange, _
                                          ByVal ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As Print_DataExchange, _
                                        ByVal ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, _
                                               ByVal ls As CLoadingSettings) As RC
        Return RC.NotImplemented
    End Function

    Public Overrides Function SignFile(ByRef dataExchange As PDFSign_DataExchange, _
                                       ByVal ls As CLoadingSettings) As Utils.RC
        Return RC.NotImplemented
    End Function

#Region "Initialization & termination"
    ''' <summary>
    ''' Takes the log path and the progress callback from the global settings; m_Callback is the
    ''' inherited field that ProcessFile and the progress calls use.
    ''' </summary>
    Public Sub New(ByVal gs As CGlobalSettings)
        m_sLogFilePath = gs.m_sLogFilePath
        m_Callback = gs.Callback
    End Sub

    ''' <summary>
    ''' There is nothing to release here because ProcessFile opens and disposes the PstFile within
    ''' each call.
    ''' </summary>
    Public Overrides Sub Dispose()
    End Sub

#End Region

#Region "PST files"
    ''' <summary>
    ''' The extension rests on an exact MessageClass match, so a class such as "IPM.Note" or one
    ''' with a suffix gets ".msg". For example, an empty subject with class "IPM.Appointment" gives
    ''' "NoSubject.ics". ExtractFile picks its writer with the same three cases, so the extension
    ''' always matches the format that is written.
    ''' </summary>
    Private Function GetFileName(ByVal itm As Item) As String
        Dim sName As String = Nothing
        Dim sExt As String = Nothing

        If String.IsNullOrEmpty(itm.Subject) Then
            sName = "NoSubject"
        Else
            sName = CFileTools.ClearFileName(itm.Subject)
        End If

        Select Case itm.MessageClass
            Case "IPM.Contact"
                sExt = ".vcf"
            Case "IPM.Appointment"
                sExt = ".ics"
            Case Else
                sExt = ".msg"
        End Select

        Return sName + sExt
    End Function

    Private Function GetFilePath(ByVal fileName As String, _
                                 ByVal parentFolder As String) As String
        ' The limit applies to the folder plus the name before the extension is added back. A
        ' 250-character prefix is cut to 244, and then ".msg" makes it 248. If the parent path
        ' alone is longer than 244, the cut also removes the rest of the folder part.
        Const nMaxPathLength As Integer = 244

        Dim sName As String = CFileTools.GetFileName(fileName)
        Dim sExt As String = CFileTools.GetFileExt(fileName)
        ' The result is relative, because parentFolder starts with the root's cleaned name rather
        ' than a drive or output folder.
        Dim sResult = parentFolder + "\" + sName

        If (sResult.Length > nMaxPathLength) Then
            sResult = sResult.Substring(0, nMaxPathLength)
        End If

        Return sResult + sExt
    End Function

    ''' <summary>
    ''' Turns a folder display name into one path segment. Names that clean to empty or to only dots
    ''' and spaces, such as "..", become "NoName", so a segment is never blank, "." or "..".
    ''' </summary>
    Private Function GetFolderPathPart(ByVal sDisplayName As String) As String
        Dim sName As String = ""

        If Not String.IsNullOrEmpty(sDisplayName) Then
            sName = CFileTools.ClearFileName(sDisplayName)
        End If

        If String.IsNullOrEmpty(sName) OrElse sName.Trim("."c, " "c).Length = 0 Then
            sName = "NoName"
        End If

        Return sName
    End Function

    ''' <summary>
    ''' Seeds the map with the root and then extends each folder's parent path by one segment. With
    ''' a root "Top" and a child "Inbox", the child maps to "Top\Inbox". Each parent must come
    ''' before its children in the list, or d(f.ParentId) throws; a repeated id makes Add throw.
    ''' Either exception reaches the caller's catch and ends as RC.Error.
    ''' </summary>
    Private Function GetParentFoldersDict(ByVal pst As PstFile, _
                                          ByVal folders As IList(Of Folder)) As Dictionary(Of Long, CPSTFolderInfo)

        Dim d As New Dictionary(Of Long, CPSTFolderInfo) From {{pst.Root.Id, _
                                                                New CPSTFolderInfo(pst.Root.DisplayName, _
                                                                                   GetFolderPathPart(pst.Root.DisplayName))}}
        For Each f As Folder In folders
            Dim sName As String = f.DisplayName
            Dim sPath As String = d(f.ParentId).m_sPath + "\" + GetFolderPathPart(sName)
            d.Add(f.Id, New CPSTFolderInfo(sName, sPath))
        Next

        Return d
    End Function

    ''' <summary>
    ''' Fills saEmbeddedFilesList with relative paths and item metadata and writes nothing to disk.
    ''' </summary>
    Private Function GetEmbeddedFilesListInternal(ByRef pst As PstFile, _
                                                  ByRef dataExchange As GetInfo_DataExchange) As RC
        SpannedMsgToLog(m_sLogFilePath, "CPSTHelper.GetEmbeddedFilesListInternal() entry")
        ' Cleared first so results from an earlier call on the same exchange object do not mix in.
        dataExchange.saEmbeddedFilesList.Clear()
        Try
            Dim folders As IList(Of Folder) = pst.Root.GetFolders(True)
            Dim dict As Dictionary(Of Long, CPSTFolderInfo) = GetParentFoldersDict(pst, folders)
            ' Two items that resolve to the same path are listed once. For example, two messages
            ' with the subject "Hello" in Inbox both give "Top\Inbox\Hello.msg", and only the
            ' first is kept.
            Dim diddAlreadyAdded As New HashSet(Of String)

            ' Progress uses one grain sized by the folder count, and each folder counts as one
            ' page. A False from the callback stops at once with RC.Cancel and leaves the entries
            ' gathered so far in the list.
            If Not StartGrainCallback(m_Callback, m_cbData, folders.Count) Then
                Return RC.Cancel
            End If

            For Each fldr As Folder In folders
                If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                    Return RC.Cancel
                End If
                Dim items As IList(Of Item) = fldr.GetItems
                For Each itm As Item In items
                    ' An item whose ParentId is not in the map throws here, and the whole listing
                    ' ends as RC.Error.
                    Dim oParent As CPSTFolderInfo = dict(itm.ParentId)
                    Dim sFileName As String = GetFileName(itm)
                    Dim sPath As String = GetFilePath(sFileName, oParent.m_sPath)

                    If diddAlreadyAdded.Add(sPath) Then
                        ' Each entry gets its own clone of dataExchange.mw, so later changes to
                        ' one entry do not reach the others.
                        dataExchange.saEmbeddedFilesList.Add( _
                            New CFileData(sPath, _
                                          itm.Size, _
                                          itm.LastModificationTime, _
                                          dataExchange.mw.Clone, _
                                          0, _
                                          itm.MessageDeliveryTime))
                    End If
                Next
            Next
            Return RC.OK
        Catch ex As Exception
            ' Any failure after the list was cleared is logged, and RC.Error is returned with
            ' whatever entries were already added.
            ErrorMsgToLog(m_sLogFilePath, "CPSTHelper.GetEmbeddedFilesListInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
        End Try
        Return RC.Error
    End Function

#Region "Extract embedded files"
    ' Returns string with vCard line included into passed sVCard string
    ' sItemName - Name of vCard item (TEL, EMAIL etc)
    ' sValue - Value of vCard item
    ' sVCard - current vCard resulting string

    Private Sub AddLineToVCard(ByVal sItemName As String, _
                               ByVal sValue As String, _
                               ByRef sVCard As String)
        ' A line is added only when the name, the value and the vCard built so far are all
        ' non-empty. A value that holds only separators and encoded line breaks is also dropped,
        ' such as ";;" from an address whose three parts are all empty.
        If Not (String.IsNullOrEmpty(sItemName) Or String.IsNullOrEmpty(sValue) Or String.IsNullOrEmpty(sVCard)) Then
            If Not sValue.Replace(";", "").Replace("=0D=0A", "").IsEmpty Then
                sVCard = sVCard + sItemName + sValue + vbCrLf
            End If
        End If
    End Sub

    ' Saves passed contact item to new file in VCF format
    Private Function SaveAsVCF(ByVal oContact As Contact, _
                               ByVal sFilePath As String) As Boolean
        ' Any exception while building or writing the text gives False, and ExtractFile then
        ' reports the item as not extracted.
        Try
            ' Add beginning VCARD & VERSION properties
            Dim sVCard As String = "BEGIN:VCARD" + vbCrLf
            sVCard += "VERSION:2.1" + vbCrLf

            ' Fill in all other properties
            AddLineToVCard("FN:", oContact.GivenName, sVCard)
            ' Appending "" turns Nothing into an empty string, and embedded CRLFs become "=0D=0A"
            ' so each property stays on one line. For example, "1 Main" + CRLF + "Apt 2" with an
            ' empty city and country gives "1 Main=0D=0AApt 2;;".
            AddLineToVCard("ADR;HOME:", _
                           Replace(oContact.HomeAddress & "", vbCrLf, "=0D=0A") _
                                                                + ";" + Replace(oContact.HomeAddressCity & "", vbCrLf, "=0D=0A") _
                                                                + ";" + Replace(oContact.HomeAddressCountry & "", vbCrLf, "=0D=0A"), sVCard)
            AddLineToVCard("ADR;WORK:", _
                           Replace(oContact.BusinessAddress & "", vbCrLf, "=0D=0A") _
                                                                + ";" + Replace(oContact.BusinessAddressCity & "", vbCrLf, "=0D=0A") _
                                                                + ";" + Replace(oContact.BusinessAddressCountry & "", vbCrLf, "=0D=0A"), sVCard)
            AddLineToVCard("EMAIL;PREF:", oContact.Email1Address, sVCard)
            AddLineToVCard("EMAIL:", oContact.Email2Address, sVCard)
            ' When both the company and the department are empty the value is ";", and
            ' AddLineToVCard drops it.
            AddLineToVCard("ORG:", oContact.CompanyName + ";" + oContact.DepartmentName, sVCard)
            AddLineToVCard("TEL;CELL;VOICE:", oContact.CellularPhone, sVCard)
            AddLineToVCard("TEL;HOME;FAX:", oContact.HomeFax, sVCard)
            AddLineToVCard("TEL;HOME;VOICE:", oContact.HomePhone, sVCard)
            AddLineToVCard("TEL;WORK;FAX:", oContact.BusinessFax, sVCard)
            AddLineToVCard("TEL;WORK;VOICE:", oContact.BusinessPhone, sVCard)
            AddLineToVCard("TITLE:", oContact.Title, sVCard)
            AddLineToVCard("URL;HOME:", oContact.PersonalHomePage, sVCard)
            AddLineToVCard("URL;WORK:", oContact.BusinessHomePage, sVCard)
            ' Body is read through the Item base type.
            AddLineToVCard("NOTE:", CType(oContact, Item).Body, sVCard)

            ' The formatted date is built first, but it is only added when the check below passes.
            Dim sDate As String = Format(oContact.Birthday, "yyyyMMdd")

            ' BDAY is written only when a birthday is set.
            If oContact.Birthday <> Date.MinValue Then
                AddLineToVCard("BDAY:", sDate, sVCard)
            End If

            ' Add ending VCARD property: 
            sVCard += "End:VCARD" + vbCrLf

            ' create and save file
            File.WriteAllText(sFilePath, sVCard, System.Text.Encoding.UTF8)
            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one date-time property line. The "T" in the format string is not a format specifier,
    ''' so it is copied as-is and gives fifteen characters such as eight date digits, T, then six
    ''' time digits.
    ''' </summary>
    Private Sub AddDateTimeLineToCalendar(ByVal sSignature As String, _
                                          ByVal strTZ As String, _
                                          ByVal srcTime As DateTime, _
                                          ByRef sVCal As String)
        If Not String.IsNullOrEmpty(srcTime) Then
            If String.IsNullOrEmpty(strTZ) Then
                sVCal += sSignature + ":" + Format(srcTime, "yyyyMMddTHHmmss") + vbCrLf
            Else
                ' With a zone the time is written in the zone's local form with the TZID quoted;
                ' without one the same form is written with no TZID.
                sVCal += sSignature + ";TZID=" + Chr(34) + strTZ + Chr(34) + ":" + Format(srcTime, "yyyyMMddTHHmmss") + vbCrLf
            End If
        End If
    End Sub

    ' Saves passed calendar item to new file in ICS format
    Private Function SaveAsICS(ByVal oCalendar As Appointment, _
                               ByVal sFilePath As String) As Boolean
        ' A Nothing appointment gives False, and ExtractFile then treats the item as failed.
        If IsNothing(oCalendar) Then Return False

        'Add beginning VCALENDAR & other properties
        Dim sVCal As String = "BEGIN:VCALENDAR" + vbCrLf
        sVCal += "VERSION:2.0" + vbCrLf
        sVCal += "BEGIN:VEVENT" + vbCrLf

        ' These two calls sit outside the Try below, so an exception here passes up to
        ' ExtractFile's catch, which returns Nothing.
        AddDateTimeLineToCalendar("DTSTART", oCalendar.TimeZone, oCalendar.StartTime, sVCal)
        AddDateTimeLineToCalendar("DTEND", oCalendar.TimeZone, oCalendar.EndTime, sVCal)

        ' LOCATION
        Try
            ' Location and subject lines are added only when they are non-empty. The closing lines
            ' are always written.
            If Not String.IsNullOrEmpty(oCalendar.Location) Then
                sVCal += "LOCATION:" + oCalendar.Location + vbCrLf
            End If

            ' SUMMARY
            If Not String.IsNullOrEmpty(oCalendar.Subject) Then
                ' The subject is carried in SUMMARY.
                sVCal += "SUMMARY" + ":" + oCalendar.Subject + vbCrLf
            End If

            ' Add ending VCALENDAR property: 
            sVCal += "END:VEVENT" + vbCrLf + "END:VCALENDAR" + vbCrLf

            ' create and save file
            File.WriteAllText(sFilePath, sVCal, System.Text.Encoding.UTF8)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the target path when CheckExistingFile lets the item be written, or when it declines
    ''' to write. It returns Nothing when a writer reports failure or any exception occurs,
    ''' including a failure to create the directory.
    ''' </summary>
    Private Function ExtractFile(ByVal itm As Item, _
                                 ByVal sFilePath As String, _
                                 ByVal nOverwriteExistingFile As ExistingFileActions) As String
        Try
            ' Create file directory if it does not exist
            CFileTools.CreateFolder(CFileTools.GetFileDirectory(sFilePath))

            ' The existing-file rule and CFileTools.m_nMaxPathLen decide whether the writers below
            ' run at all.
            If CCommon.CheckExistingFile(sFilePath, nOverwriteExistingFile, CFileTools.m_nMaxPathLen) Then
                Select Case itm.MessageClass
                    Case "IPM.Contact"
                        ' The Item is narrowed to Contact or Appointment by implicit conversion.
                        ' An item that is not that type throws, and the catch below turns it into
                        ' Nothing.
                        If Not SaveAsVCF(itm, sFilePath) Then Return Nothing
                    Case "IPM.Appointment"
                        If Not SaveAsICS(itm, sFilePath) Then Return Nothing
                    Case Else
                        ' Other classes are saved in the library's own format, which matches the
                        ' ".msg" extension chosen by GetFileName.
                        itm.Save(sFilePath)
                End Select
            End If
            Return sFilePath
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same walk as GetEmbeddedFilesListInternal, with three differences. Names pass
    ''' through mw.GetExtractedFilename, the include and exclude masks filter the relative path, and
    ''' matching items are written under sOutFolder with ExistingFileActions.CreateNewFile.
    ''' </summary>
    Private Function ExtractEmbeddedFilesInternal(ByRef pst As PstFile, _
                                                  ByRef dataExchange As Extract_DataExchange) As RC

        SpannedMsgToLog(m_sLogFilePath, "CPSTHelper.ExtractEmbeddedFilesInternal() entry")
        dataExchange.saExtractedFilesList.Clear()
        Try
            Dim folders As IList(Of Folder) = pst.Root.GetFolders(True)
            Dim dict As Dictionary(Of Long, CPSTFolderInfo) = GetParentFoldersDict(pst, folders)
            Dim diddAlreadyAdded As New HashSet(Of String)

            If Not StartGrainCallback(m_Callback, m_cbData, folders.Count) Then
                Return RC.Cancel
            End If
            For Each fldr As Folder In folders
                If Not StartPageCallback(m_Callback, m_cbData, 1) Then
                    Return RC.Cancel
                End If
                Dim items As IList(Of Item) = fldr.GetItems
                For Each itm As Item In items
                    Dim oParent As CPSTFolderInfo = dict(itm.ParentId)
                    Dim sFileName As String = GetFileName(itm)
                    Dim sExtractedFilename As String = dataExchange.mw.GetExtractedFilename( _
                        dataExchange.sFile, _
                        sFileName)
                    Dim sPath As String = GetFilePath(sExtractedFilename, oParent.m_sPath)

                    ' Duplicates are removed before the mask check. A repeated path gives the same
                    ' mask result anyway, so the check runs once for each distinct path.
                    If diddAlreadyAdded.Add(sPath) Then
                        If CCommon.CheckFileByMasks(sPath, _
                                                    dataExchange.saAttachmentFilesIncludeMasks, _
                                                    dataExchange.saAttachmentFilesExcludeMasks) Then
                            Dim sTargetPath As String = CFileTools.CombinePath(dataExchange.sOutFolder, _
                                                                               sPath)
                            Dim sExtractedFile As String = ExtractFile(itm, sTargetPath, ExistingFileActions.CreateNewFile)

                            ' A failed item is logged and left out of the result, and the loop
                            ' carries on, so one bad item does not stop extraction of the rest.
                            If String.IsNullOrEmpty(sExtractedFile) Then
                                ErrorMsgToLog(m_sLogFilePath, "CPSTHelper.ExtractEmbeddedFilesInternal() is unable to extract file '" + sTargetPath + "'")
                            Else
                                dataExchange.
                                    saExtractedFilesList.Add(New CFileData(sExtractedFile,
                                                                           itm.Size,
                                                                           itm.LastModificationTime,
                                                                           dataExchange.mw.Clone,
                                                                           0,
                                                                           itm.MessageDeliveryTime))
                            End If
                        End If
                    End If
                Next
            Next
            Return RC.OK
        Catch ex As Exception
            ErrorMsgToLog(m_sLogFilePath, "CPSTHelper.ExtractEmbeddedFilesInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
        End Try
        Return RC.Error
    End Function

#End Region

    ''' <summary>
    ''' Runs a worker against the opened file. Each call builds fresh callback data with one grain
    ''' of duration 1, tagged as ExtractEmbeddedFiles for both listing and extraction. The Using
    ''' blocks dispose the PstFile and then the callback holder even when the worker throws. This
    ''' catch covers failures the workers do not catch themselves, such as a file that cannot be
    ''' opened.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As CDataExchange, _
                                 ByVal fpf As FileProcessingFunc) As RC
        Dim nResult As RC = RC.Error

        Try
            m_cbData = New CDataCallback
            m_cbData.grains.Add( _
                New CDataCallback.CGrain With {.pid = EProcID.ExtractEmbeddedFiles, _
                                               .duration = Decimal.One})
            Using cb_holder As New CDocumentCallbackHolder(m_Callback, m_cbData)
                Using oPst As New PstFile(dataExchange.sFile)
                    nResult = fpf(oPst, dataExchange)
                End Using
            End Using
        Catch ex As Exception
            nResult = RC.Error
            ErrorMsgToLog(m_sLogFilePath, "CPSTHelper.ProcessFile('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
        End Try

        Return nResult
    End Function

    ''' <summary>
    ''' Lists the items without writing them. The result comes back in
    ''' dataExchange.saEmbeddedFilesList.
    ''' </summary>
    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, _
                                                   ByVal ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
    End Function

    ''' <summary>
    ''' Extracts the items. Paths of the files written are returned in
    ''' dataExchange.saExtractedFilesList.
    ''' </summary>
    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, _
                                                   ByVal ls As CLoadingSettings) As RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function

#End Region

    ''' <summary>
    ''' Only ExtractEmbeddedFiles reports supported sources, Pst and Ost. Every other procedure id
    ''' returns RC.NotImplemented and leaves srcFilesList unchanged.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As AppsInfo, _
                                             ByVal dataExchange As CHelperInfo, _
                                             ByVal ls As CLoadingSettings) As RC
        Select Case dataExchange.procedureID
            Case EProcID.ExtractEmbeddedFiles
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Pst, _
                                                                         EFileType.Ost}
            Case Else
                Return RC.NotImplemented
        End Select
        Return RC.OK
    End Function
End Class
