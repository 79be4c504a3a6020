Imports FCUtils

''' <summary>
''' Drives Word through late-bound COM. Each public operation stores its loading settings and hands
''' ProcessFile an operation to run. ProcessFile starts or reuses the Word instance, opens the file
''' (with a repair retry), runs that operation on the document and closes the document afterwards.
''' The Word instance lives in m_COMSrv across calls and is shut down only through Dispose.
''' </summary>
Friend Class CWordHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgID given to CreateObject when ProcessFile finds that m_COMSrv does not answer a ping.
    ''' </summary>
    Const m_sCOMServerID As String = "Word.Application"
    ''' <summary>
    ''' The Word Application object shared by every call. It is Nothing until the first ProcessFile,
    ''' filled by CreateCOMServer through its ByRef parameter, and quit and released by CloseApp.
    ''' </summary>
    Dim m_COMSrv As Object = Nothing

    ''' <summary>
    ''' Copied from the global settings. ActivateCOMServer and ActivateDocument divide it by 1000 to
    ''' get a number of one-second retries. For example, 30000 allows 31 attempts with 30 sleeps.
    ''' Any value up to 500 rounds to 0, which leaves a single attempt.
    ''' </summary>
    Dim m_nTimeoutInMilliseconds As Integer = 0

    Dim m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' Assigned by each public entry point just before ProcessFile. ProcessFile, OpenFile,
    ''' AddMessageHeader, ConvertFileInternal and PrintFileInternal all read keys from it, so it
    ''' must be set before ProcessFile runs.
    ''' </summary>
    Dim m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

    ''' <summary>
    ''' Folder where OpenFile writes the UTF-16 copy of an .xml input; Word opens that copy instead
    ''' of the source.
    ''' </summary>
    Dim m_sHelperFolder As String = Nothing

    ''' <summary>
    ''' PrintFileInternal asks it whether a given printer and requested orientation mean landscape.
    ''' </summary>
    Dim m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' Only stores configuration; Word is not started until the first ProcessFile.
    ''' </summary>
    Public Sub New(ByVal sHelperFolder As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal pa As CPrintersAbilities)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
        m_sLogFilePath = gs.m_sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_PrintersAbilities = pa
    End Sub

    ''' <summary>
    ''' Quits Word without saving and then releases the COM reference. Each step swallows its own
    ''' exception, so a Word that already exited or hangs on Quit is still released.
    ''' </summary>
    Private Sub CloseApp()

        CLogging.TraceMsgToLog(m_sLogFilePath, "CWordHelper.CloseApp() entry")

        ' When Word was never started, only the entry trace is written.
        If Not IsNothing(m_COMSrv) Then
            Try
                ' wdDoNotSaveChanges makes Quit discard any open document instead of prompting,
                ' which would block an invisible instance.
                m_COMSrv.Quit(wdDoNotSaveChanges)
            Catch
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch

            End Try

            CLogging.TraceMsgToLog(m_sLogFilePath, "CWordHelper.CloseApp() end")
        End If
    End Sub

    ''' <summary>
    ''' Disposing the helper is how the Word instance started by ProcessFile gets shut down.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseApp()
    End Sub

    ''' <summary>
    ''' Liveness test. Reading Visible is a real call into Word, so a dead process or a disconnected
    ''' proxy makes it throw, and the function returns False. A Nothing server also gives False
    ''' without any call.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If (IsNothing(appServer)) Then
            Ping = False
            Exit Function
        End If

        Try
            Dim b = appServer.Visible
        Catch ex As Exception
            Ping = False
            Exit Function
        End Try

        Ping = True
    End Function

    ''' <summary>
    ''' Takes the major number from Word's version string. "16.0" has its first '.' at index 2, so
    ''' the substring is "16" and the result is 16. A Nothing server gives -1; a string with neither
    ''' '.' nor ',' makes Substring throw.
    ''' </summary>
    Public Function GetAppVersionInternal(ByVal appServer As Object) As Integer
        If (IsNothing(appServer)) Then
            Return -1
        End If

        Dim index = appServer.Version.IndexOfAny(New Char() {","c, "."c})
        Return Convert.ToInt32(appServer.Version.Substring(0, index))
    End Function

    ''' <summary>
    ''' Builds the key from the major number; 16 becomes
    ''' "Software\Microsoft\Office\16.0\Word\Options". The DisableConvertPdfWarning value is written
    ''' only if that key already exists, and every registry error is swallowed. CreateCOMServer
    ''' calls this only for versions 15 and up.
    ''' </summary>
    Private Sub RemovePdfImportWarning(ByVal nVersion As Integer)
        Dim sVersion As String = nVersion.ToString + ".0"

        Try
            Using regKey As Microsoft.Win32.RegistryKey =
              Microsoft.Win32.Registry.CurrentUser.OpenSubKey(String.Format("Software\Microsoft\Office\{0}\Word\Options", sVersion), True)
                If (Not IsNothing(regKey)) Then
                    regKey.SetValue("DisableConvertPdfWarning", 1, Microsoft.Win32.RegistryValueKind.DWord)
                    regKey.Close()
                End If
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses the full Major.Minor of the version, so "16.0" gives "Office\16.0\Word\Security".
    ''' Returns False when the Security key is missing or the FileBlock subkey cannot be created.
    ''' Returns True once the three legacy-format values are set to 0.
    ''' </summary>
    Public Function UnblockWordFilesProcessing(ByVal appVer As Version) As Boolean

        Dim regKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" + appVer.Major.ToString + "." + appVer.Minor.ToString + "\Word\Security", True)
        If (IsNothing(regKey)) Then
            Return False
        End If

        ' CreateSubKey opens FileBlock when it exists and creates it otherwise.
        Dim regKey1 = regKey.CreateSubKey("FileBlock", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        If (IsNothing(regKey1)) Then
            regKey.Close()
            Return False
        End If

        regKey1.SetValue("Word2Files", 0)
        regKey1.SetValue("Word60Files", 0)
        regKey1.SetValue("Word95Files", 0)
        regKey1.Close()
        regKey.Close()

        Return True
    End Function

    ''' <summary>
    ''' Uses the same Security key as UnblockWordFilesProcessing. Creates or opens ProtectedView and
    ''' writes its three Disable…InPV values as 0. Returns False only when a key cannot be opened or
    ''' created.
    ''' </summary>
    Public Function EnableProtectedView(ByVal appVer As Version) As Boolean

        Dim regKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" + appVer.Major.ToString + "." + appVer.Minor.ToString + "\Word\Security", True)
        If (IsNothing(regKey)) Then
            Return False
        End If

        Dim regKey1 = regKey.CreateSubKey("ProtectedView", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        If (IsNothing(regKey1)) Then
            Return False
        End If
        regKey1.SetValue("DisableAttachmentsInPV", 0)
        regKey1.SetValue("DisableInternetFilesInPV", 0)
        regKey1.SetValue("DisableUnsafeLocationsInPV", 0)

        Return True
    End Function

    ''' <summary>
    ''' True writes VBAWarnings=1 under Word\Security. False removes the value, and a missing value
    ''' is ignored. The result is False only when the Security key does not exist.
    ''' </summary>
    Public Function EnableMacroses(ByVal appVer As Version, ByVal bEnableMacroses As Boolean) As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" + appVer.Major.ToString + "." + appVer.Minor.ToString + "\Word\Security", True)
        If (IsNothing(regKey)) Then
            Return False
        End If

        If bEnableMacroses Then
            regKey.SetValue("VBAWarnings", 1)
        Else
            Try
                regKey.DeleteValue("VBAWarnings")
            Catch ex As Exception

            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only two failures are returned: CreateObject throwing (COMServerCreationFailed) and
    ''' ActivateCOMServer timing out. Every configuration step after that has its own Try, so a
    ''' property Word rejects does not stop the later steps, and the result is still Ok.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String,
                                     ByRef appServer As Object) As Utils.RC
        ' ProcessFile passes m_COMSrv ByRef, so appServer and m_COMSrv are the same variable.
        ' Clearing it here leaves m_COMSrv Nothing after a failed CreateObject, and it lets
        ' ActivateCOMServer ping m_COMSrv to reach the new object.
        appServer = Nothing
        Dim nVersion As Integer = 0

        Dim objOptions As Object = Nothing

        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try

        ' Waits until Word answers property reads before any configuration is attempted.
        Dim rc = ActivateCOMServer(appServer)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If

        Try
            ' If any of these reads throws, nVersion stays 0 and the version-gated blocks for 12+
            ' and 15+ below are skipped.
            nVersion = GetAppVersionInternal(appServer)
            appServer.Visible = False
            ' With alerts off and feature installation disabled, the hidden instance is not
            ' blocked by dialogs that nobody could answer.
            appServer.DisplayAlerts = wdAlertsNone
            appServer.FeatureInstall = msoFeatureInstallNone
        Catch ex As Exception

        End Try

        Try
            ' objOptions is kept for the version-gated block below; if reading it throws, it stays
            ' Nothing and that block does nothing.
            objOptions = appServer.Options

            If (Not IsNothing(objOptions)) Then
                objOptions.WarnBeforeSavingPrintingSendingMarkup = False
                objOptions.BackgroundSave = True
                objOptions.SavePropertiesPrompt = False
                objOptions.PromptUpdateStyle = False
                objOptions.ConfirmConversions = False
            End If

        Catch ex As Exception

        End Try

        Try
            ' These options and DisplayDocumentInformationPanel are set only when Word reports a
            ' major version of 12 or later.
            If (Not IsNothing(objOptions) And nVersion >= 12) Then
                objOptions.DoNotPromptForConvert = True
                objOptions.UpdateFieldsAtPrint = False
                objOptions.UpdateLinksAtPrint = False
                appServer.DisplayDocumentInformationPanel = False
            End If
        Catch ex As Exception

        End Try

        Try
            ' Unloads the loaded add-ins. False leaves them in Word's add-in list rather than
            ' removing them.
            appServer.AddIns.Unload(False)
        Catch ex As Exception

        End Try

        Try
            ' The PDF-conversion warning value is written only for major version 15 and later.
            If (nVersion >= 15) Then
                RemovePdfImportWarning(nVersion)
            End If
        Catch ex As Exception

        End Try

        Try
            ' New Version parses the whole version string, for example "16.0"; a string it cannot
            ' parse throws and is swallowed here.
            Me.UnblockWordFilesProcessing(New Version(appServer.Version))
        Catch ex As Exception

        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Puts the message header at the very top of the document in a one-row, one-column table with
    ''' fixed formatting. Nothing happens for an empty header. Each step has its own Try and logs
    ''' its error, so a failed step does not prevent the later ones. Every insertion targets
    ''' position 0, so later steps land before earlier ones.
    ''' </summary>
    Private Sub AddMessageHeader(ByVal wordDoc As Object, ByVal sMessageHeader As String)
        If (Not String.IsNullOrEmpty(sMessageHeader)) Then
            Try
                ' Editing through Selection and Range is done with reading layout turned off.
                wordDoc.Application.ActiveWindow.View.ReadingLayout = False
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

            Try
                ' Repeats SplitTable while the selection still lies inside a table. If SplitTable
                ' throws, the loop ends and the error is logged.
                While (wordDoc.Application.Selection.Tables.Count > 0)
                    wordDoc.Application.Selection.SplitTable()
                End While
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

            ' CBool of a missing setting (Nothing) is False. Since the table and text are inserted
            ' at position 0 afterwards, this break ends up between the header and the original
            ' content.
            If (CBool(m_LoadingSettings.GetValue("MSG.PageBreakAfterMessageHeader"))) Then
                Try
                    wordDoc.Range(Start:=0, End:=0).Select()
                    wordDoc.Application.Selection.InsertBreak(Type:=7)
                Catch ex As Exception
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
                End Try
            End If

            Dim wrd As Object
            Try
                ' A collapsed range at the document start, where the single-cell table is
                ' inserted.
                wrd = wordDoc.Range(0, 0)
                wordDoc.Tables.Add(Range:=wrd, NumRows:=1, NumColumns:=1)
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

            Try
                With wordDoc.Range(Start:=0, End:=0)
                    ' Inserts a paragraph mark at position 0.
                    .Text = vbCrLf

                    'work around to set space after to 0 in the new empty paragraph
                    .ParagraphFormat.SpaceAfter = 0

                End With
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

            Try
                With wordDoc.Range(Start:=0, End:=0)
                    ' The header text is selected after insertion, so the paragraph and font
                    ' formatting below apply to it only.
                    .Text = sMessageHeader
                    .Select()
                End With
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

            Try

                ' Every paragraph of the selected header is made single-spaced and left-aligned.
                For Each oParagraph In wordDoc.Application.Selection.Paragraphs
                    oParagraph.LineSpacingRule = wdLineSpaceSingle
                    oParagraph.Alignment = wdAlignParagraphLeft
                Next

                ' A missing setting becomes Nothing, and the IsNullOrEmpty test on the next lines
                ' then keeps the selection's current font name.
                Dim sMsgFont As String = CType(m_LoadingSettings.GetValue("MSG.HeaderFontName"), String)
                Dim sel = wordDoc.Application.Selection
                sel.Font.Name = If(String.IsNullOrEmpty(sMsgFont), sel.Font.Name, sMsgFont)
                ' Size, colour, weight, shading and highlight are fixed to 10 pt black on white,
                ' so the header looks the same whatever the document's styles are.
                sel.Font.Size = 10
                sel.Font.Color = wdColorBlack
                sel.Font.Bold = 0
                sel.Font.Shading.BackgroundPatternColor = wdColorWhite
                sel.Range.HighlightColorIndex = wdNoHighlight
                sel = Nothing

            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

            Try
                ' Gives the selection's border the line style, width and colour from Word's
                ' default border options.
                With wordDoc.Application.Selection.Borders(-3) 'wdBorderVertical
                    .LineStyle = wordDoc.Application.Options.DefaultBorderLineStyle
                    .LineWidth = wordDoc.Application.Options.DefaultBorderLineWidth
                    .Color = wordDoc.Application.Options.DefaultBorderColor
                End With
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.AddMessageHeader() throws an exception: '" + ex.Message + "'")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Reports failure through the console rather than the log file; ActivateDocument decides
    ''' whether to retry.
    ''' </summary>
    Private Function TryActivateDOC(ByVal wordDoc As Object) As Boolean
        Try
            wordDoc.Activate()
        Catch ex As Exception
            Console.WriteLine("TryActivateDOC() failed. Exception message: " + ex.Message)
            Return False
        End Try

        Console.WriteLine("TryActivateDOC() succeed")
        Return True
    End Function

    ''' <summary>
    ''' Polls m_COMSrv once a second until it answers. With a 5000 ms timeout, nSleepTime is 5:
    ''' failures 1 to 5 each sleep, and the sixth failure returns PluginTimeout. A Nothing appServer
    ''' returns Ok without polling.
    ''' </summary>
    Private Function ActivateCOMServer(ByVal appServer As Object) As Utils.RC
        Dim nCounter As Integer = 0
        Dim nSleepTime As Integer = CInt(m_nTimeoutInMilliseconds / 1000)

        If (Not IsNothing(appServer)) Then
            While Not Ping(m_COMSrv)
                nCounter = nCounter + 1
                If (nCounter > nSleepTime) Then
                    Return Utils.RC.PluginTimeout
                End If

                Threading.Thread.Sleep(1000)
            End While
            Return Utils.RC.Ok
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Same retry scheme as ActivateCOMServer. After each failed activation it first checks the
    ''' timeout, then pings Word; a dead Word returns COMServerLost at once instead of waiting out
    ''' the remaining retries.
    ''' </summary>
    Private Function ActivateDocument(ByVal wordDoc As Object) As Utils.RC
        Dim nCounter As Integer = 0
        Dim nSleepTime As Integer = CInt(m_nTimeoutInMilliseconds / 1000)

        While Not TryActivateDOC(wordDoc)
            nCounter = nCounter + 1
            If (nCounter > nSleepTime) Then
                Return Utils.RC.PluginTimeout
            End If

            If (Not Ping(m_COMSrv)) Then
                Return Utils.RC.COMServerLost
            End If

            Threading.Thread.Sleep(1000)
        End While

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' The exception must be an ExternalException (COMException derives from it), otherwise
    ''' DirectCast throws. The codes are Word's HRESULT values, named in the comments beside them.
    ''' </summary>
    Private Function WordException2ERetCode(ByVal ex As Exception) As Utils.RC
        Select Case DirectCast(ex, Runtime.InteropServices.ExternalException).ErrorCode
            Case -2146823137 'wdErrorWordConversionInvalidFormat
                Return Utils.RC.UnsupportedFileType
            Case -2146822880, -2146822200 'wdErrorWrongPassword or wdErrorPasswordProtect
                Return Utils.RC.NeedsPassword
        End Select

        ' Any other code is reported as ArchiveFileError, which ProcessFile treats as a reason to
        ' retry with the repairing open.
        Return Utils.RC.ArchiveFileError
    End Function

    ''' <summary>
    ''' Opens with Documents.Open by position: FileName, ReadOnly as the third argument,
    ''' PasswordDocument as the fifth. Encoding is passed as the eleventh argument only when
    ''' nEncoding is not -1, that is, for MHT files. An error is mapped by WordException2ERetCode. A
    ''' returned object that fails ValidateObject gives ArchiveFileError.
    ''' </summary>
    Private Function OpenEncriptedFileHelper(ByVal sFile As String, ByVal sPassword As String, ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As Utils.RC
        Try
            If (-1 <> nEncoding) Then
                'Sub Open(FileName As Object, [ConfirmConversions As Object], [ReadOnly As Object], [AddToRecentFiles As Object], 
                '[PasswordDocument As Object], [PasswordTemplate As Object], [Revert As Object], [WritePasswordDocument As Object], 
                '[WritePasswordTemplate As Object], [Format As Object], [Encoding As Object], [Visible As Object], [OpenAndRepair As Object], 
                '[DocumentDirection As Object], [NoEncodingDialog As Object], [XMLTransform As Object])
                wordDoc = m_COMSrv.Documents.Open(sFile, , bReadOnly, , sPassword, , , , , , nEncoding)
            Else
                'Sub Open(FileName As Object, [ConfirmConversions As Object], [ReadOnly As Object], [AddToRecentFiles As Object], [PasswordDocument As Object], 
                '[PasswordTemplate As Object], [Revert As Object], [WritePasswordDocument As Object], [WritePasswordTemplate As Object], [Format As Object], 
                '[Encoding As Object], [Visible As Object], [OpenAndRepair As Object], [DocumentDirection As Object], [NoEncodingDialog As Object], [XMLTransform As Object])
                wordDoc = m_COMSrv.Documents.Open(sFile, , bReadOnly, , sPassword)
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.OpenEncriptedFile('" + sFile + "') throws an exception: '" + ex.Message + "'")
            Return WordException2ERetCode(ex)
        End Try

        If (CCOMHelper.ValidateObject(wordDoc)) Then
            Return Utils.RC.Ok
        End If

        Return Utils.RC.ArchiveFileError
    End Function

    ''' <summary>
    ''' Uses OpenNoRepairDialog, positionally: ConfirmConversions False, AddToRecentFiles False,
    ''' Encoding eleventh when known, Visible False, OpenAndRepair True and NoEncodingDialog True.
    ''' This lets Word repair a damaged file without showing a dialog. Results are mapped the same
    ''' way as in OpenEncriptedFileHelper.
    ''' </summary>
    Private Function OpenRepairEncriptedFileHelper(ByVal sFile As String, ByVal sPassword As String, ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As Utils.RC
        Try
            If (-1 <> nEncoding) Then
                wordDoc = m_COMSrv.Documents.OpenNoRepairDialog(sFile, False, bReadOnly, False, sPassword, , , , , , nEncoding, False, True, , True, )
            Else
                wordDoc = m_COMSrv.Documents.OpenNoRepairDialog(sFile, False, bReadOnly, False, sPassword, , , , , , , False, True, , True, )
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.OpenRepairEncriptedFileHelper('" + sFile + "') throws an exception: '" + ex.Message + "'")
            Return WordException2ERetCode(ex)
        End Try

        If (CCOMHelper.ValidateObject(wordDoc)) Then
            Return Utils.RC.Ok
        End If

        Return Utils.RC.ArchiveFileError
    End Function

    ''' <summary>
    ''' The repair variant of the password loop. Each password is tried until one gives anything
    ''' other than NeedsPassword. With {"a","b"}, "a" giving NeedsPassword and "b" giving Ok, the
    ''' result is Ok. If every password gives NeedsPassword, that is returned. Unlike
    ''' OpenEncriptedFile, empty entries are passed on unchanged.
    ''' </summary>
    Private Function OpenRepairEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As Utils.RC
        If (IsNothing(saPassword) OrElse Not saPassword.Any()) Then
            ' With no passwords supplied, a single attempt is made with a one-space password.
            Return OpenRepairEncriptedFileHelper(sFile, " ", wordDoc, nEncoding, bReadOnly)
        End If

        Dim rc As Utils.RC = Utils.RC.NeedsPassword
        For Each sPassword In saPassword
            rc = OpenRepairEncriptedFileHelper(sFile, sPassword, wordDoc, nEncoding, bReadOnly)

            If (Utils.RC.NeedsPassword <> rc) Then
                Return rc
            End If
        Next

        Return rc
    End Function

    ''' <summary>
    ''' The plain-open password loop. It stops at the first result other than NeedsPassword and
    ''' returns the last result when every password is rejected.
    ''' </summary>
    Private Function OpenEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object, ByVal nEncoding As Integer, ByVal bReadOnly As Boolean) As Utils.RC
        If (IsNothing(saPassword) OrElse Not saPassword.Any) Then
            Return OpenEncriptedFileHelper(sFile, " ", wordDoc, nEncoding, bReadOnly)
        End If

        Dim rc As Utils.RC = Utils.RC.NeedsPassword
        For Each sPassword In saPassword
            ' Null or empty entries are replaced by a single space, the same value used when no
            ' set is given.
            sPassword = If(String.IsNullOrEmpty(sPassword), " ", sPassword)
            rc = OpenEncriptedFileHelper(sFile, sPassword, wordDoc, nEncoding, bReadOnly)

            If (Utils.RC.NeedsPassword <> rc) Then
                Return rc
            End If
        Next

        Return rc
    End Function

    ''' <summary>
    ''' The signature shared by OpenEncriptedFile and OpenRepairEncriptedFile, so OpenFile can run
    ''' either open strategy with the same preparation and post-processing.
    ''' </summary>
    Public Delegate Function OpenFileFunc(ByVal sFile As String,
                                          ByVal saPassword As HashSet(Of String),
                                          ByRef wordDoc As Object,
                                          ByVal nEncoding As Integer,
                                          ByVal bReadOnly As Boolean) As Utils.RC

    ''' <summary>
    ''' Prepares the input path, opens through the given strategy, waits for the document to
    ''' activate, and then applies the view and content settings. A failure in that last settings
    ''' block is logged as a warning only, and the result is still Ok.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef wordDoc As Object,
                              ByVal bReadOnly As Boolean, ByVal openFileFuncAddress As OpenFileFunc) As Utils.RC
        wordDoc = Nothing
        Dim sLocalFile As String = sFile
        Dim nEncoding As Integer = -1

        ' The extension is compared in lower case, so "Report.XML" takes the .xml branch.
        ' Extensions not listed here open the source file with encoding -1.
        Select Case CFileTools.GetFileExt(sFile).ToLower
            Case ".mht", ".mhtml"
                ' For MHT the detected encoding is passed to Word, so it does not need to guess
                ' the text encoding itself.
                nEncoding = CMHTHelper.GetFileEncoding(sFile)

            Case ".xml"
                Dim sFilePath As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileNameExt(sFile))
                ' The copy's path is the helper folder plus the source file name, passed through
                ' CreateUnicueFileName with the maximum path length.
                sLocalFile = CFileTools.CreateUnicueFileName(sFilePath, False, CFileTools.m_nMaxPathLen)

                Dim sError As String = ""
                If (Not Utils.XmlHelpers.ConvertToUtf16(sFile, sLocalFile, sError)) Then
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "Utils.XmlHelpers.ConvertToUtf16() failed: " + sError)
                    Return Utils.RC.ArchiveFileError
                End If

        End Select

        ' The delegate receives the local path, which is the converted copy for .xml and the
        ' source path otherwise.
        Dim rci As Utils.RC = openFileFuncAddress(sLocalFile, saPassword, wordDoc, nEncoding, bReadOnly)

        Dim rc As Utils.RC = rci
        If (Utils.RC.Ok <> rc) Then
            Return rc
        End If

        ' On PluginTimeout the opened document is closed without saving and its COM object
        ' released before returning. Error is returned as it is. Every other result continues to
        ' the settings below.
        rc = ActivateDocument(wordDoc)
        Select Case rc
            Case Utils.RC.PluginTimeout
                Try
                    wordDoc.Saved = True
                    wordDoc.Close(wdDoNotSaveChanges)
                Catch ex1 As Exception
                End Try
                Try
                    Runtime.InteropServices.Marshal.FinalReleaseComObject(wordDoc)
                Catch ex1 As Exception

                End Try
                Return rc

            Case Utils.RC.Error
                Return rc
        End Select

        Try
            wordDoc.ShowGrammaticalErrors = False
            wordDoc.ShowSpellingErrors = False
            ' Turning off spelling and grammar marks and setting Saved=True keeps these display
            ' changes from counting as unsaved edits.
            wordDoc.Saved = True
        Catch ex As Exception

        End Try

        Try
            ' Hides the document window, keeping the instance invisible.
            wordDoc.ActiveWindow.Visible = False

        Catch ex As Exception

        End Try

        Try

            ' Each setting passes through CBool, so a missing key (Nothing) counts as False.
            If (CBool(m_LoadingSettings.GetValue("DOC.UpdateFields"))) Then
                wordDoc.Fields.Update
            End If

            If (CBool(m_LoadingSettings.GetValue("DOC.SkipComments"))) Then

                ' Deletes every comment of the document when the setting asks for it.
                For Each cmnt In wordDoc.Comments
                    cmnt.Delete
                Next

            End If

            ' A value other than AsIs is handed straight to Word's View.MarkupMode, so the
            ' setting's enum values are used as Word's own numbers.
            Dim eMarkupMode As Object = m_LoadingSettings.GetValue("DOC.MarkupMode")
            If (ITaskProc.EDOCMarkupMode.AsIs <> eMarkupMode) Then
                wordDoc.ActiveWindow.View.MarkupMode = eMarkupMode
            End If

            ' HideRevisions shows the final version without revision marks. Otherwise revisions
            ' and comments are turned on explicitly, whatever the document was saved with.
            If (CBool(m_LoadingSettings.GetValue("DOC.HideRevisions"))) Then
                With wordDoc.ActiveWindow.View
                    .RevisionsView = ITaskProc.EDOCRevisionsView.wdRevisionsViewFinal
                    .ShowRevisionsAndComments = False
                End With
            Else
                wordDoc.ActiveWindow.View.ShowRevisionsAndComments = True
            End If

        Catch ex As Exception
            CLogging.WarningMsgToLog(m_sLogFilePath, "CWordHelper.OpenFile('" + sFile + "') throws an exception: '" + ex.Message + "'")
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Closes the document without saving, drops every reference to its COM object, and forces a
    ''' garbage collection so the object is actually freed. A document that fails ValidateObject is
    ''' left alone. The caller's variable is set to Nothing only when the release succeeds.
    ''' </summary>
    Private Sub CloseDoc(ByRef wordDoc As Object)

        CLogging.TraceMsgToLog(m_sLogFilePath, "CWordHelper.CloseDoc() entry")

        If (CCOMHelper.ValidateObject(wordDoc)) Then
            Try
                wordDoc.Saved = True
                wordDoc.Close(wdDoNotSaveChanges)
            Catch ex As Exception
                CLogging.TraceMsgToLog(m_sLogFilePath, "CWordHelper.CloseDoc() exception: " + ex.Message)
            End Try
            Try
                Runtime.InteropServices.Marshal.FinalReleaseComObject(wordDoc)

                GC.Collect()
                GC.WaitForPendingFinalizers()

                wordDoc = Nothing
            Catch ex As Exception
                CLogging.TraceMsgToLog(m_sLogFilePath, "CWordHelper.CloseDoc() exception: " + ex.Message)
            End Try

            CLogging.TraceMsgToLog(m_sLogFilePath, "CWordHelper.CloseDoc() end")

        End If
    End Sub

    ''' <summary>
    ''' Returns the page count, or 0 for a Nothing document or any error. Repaginate runs first so
    ''' the count reflects the current layout, including header and page-size changes. A failed
    ''' re-activation only produces a warning.
    ''' </summary>
    Private Function GetPagesCount(ByVal wordDoc As Object) As Integer
        If (IsNothing(wordDoc)) Then
            Return 0
        End If

        Const wdStatisticPages As Int32 = 2
        Dim nPagesCount As Integer = 0
        Try
            wordDoc.Repaginate()
            Dim rc As Utils.RC = ActivateDocument(wordDoc)
            If (Utils.RC.Ok <> rc) Then
                CLogging.WarningMsgToLog(m_sLogFilePath, "GetPagesCount(): ActivateDocument failed")
            End If

            nPagesCount = wordDoc.ComputeStatistics(wdStatisticPages)
            Return nPagesCount

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.GetPagesCount() throws an exception: '" + ex.Message + "'")
        End Try

        Return 0
    End Function

    Private Function CalculateTotalPagesQuantity(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordHelper.CalculateTotalPagesQuantity() entry")

        ' The page count from Word is combined with the requested page range to give the stored
        ' page total; the function always returns Ok.
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(GetPagesCount(wordDoc), dataExchange.sPageRange, 1, False)
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Sets the page size in points. Each dimension above 0 is clamped to the range 7.2 to 1584, so
    ''' 2000 becomes 1584 and 5 becomes 7.2; 0 or less leaves that dimension unchanged. Any
    ''' exception is logged and the result is False.
    ''' </summary>
    Private Function ChangeCanwasSize(ByVal wordDoc As Object, ByVal w As Single, ByVal h As Single) As Boolean

        Try

            'page size limits in points
            If (w > 0) Then
                w = Math.Min(w, 1584)
                w = Math.Max(w, 7.2)

                ' When the margins do not fit, each is set to half the size. For w=30 with 72+72
                ' pt margins, 144 > 30, so both become 15.
                If (w < (wordDoc.PageSetup.LeftMargin + wordDoc.PageSetup.RightMargin)) Then
                    wordDoc.PageSetup.LeftMargin = w / 2
                    wordDoc.PageSetup.RightMargin = w / 2
                End If

                wordDoc.PageSetup.PageWidth = w
            End If

            If (h > 0) Then
                h = Math.Min(h, 1584)
                h = Math.Max(h, 7.2)

                If (h < (wordDoc.PageSetup.TopMargin + wordDoc.PageSetup.BottomMargin)) Then
                    wordDoc.PageSetup.TopMargin = h / 2
                    wordDoc.PageSetup.BottomMargin = h / 2
                End If
                wordDoc.PageSetup.PageHeight = h
            End If

            Return True

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.ChangeCanwasSize() throws an exception: '" + ex.Message + "'")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The pipeline behind every public operation: make sure Word is alive, set macro security,
    ''' open the file with plain open and then repair open, run fpf, and close the document. A
    ''' failure before fpf runs sets bCanTryAnotherHelper so the caller can use another helper.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC

        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordHelper.ProcessFile() entry")

        Dim rc As Utils.RC

        ' Word is started only when the stored instance does not answer. A failed start also marks
        ' the file as one that another helper may try.
        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If (Utils.RC.Ok <> rc) Then
                dataExchange.bCanTryAnotherHelper = True
                Return rc
            End If
        End If
        ' Evaluates to True only when no field update, no markup change, no comment removal and no
        ' revision hiding is requested. It is then passed to OpenFile in the bReadOnly position.
        Dim bEnableMacroses = Not m_LoadingSettings.GetValue("DOC.UpdateFields") And ITaskProc.EDOCMarkupMode.AsIs = m_LoadingSettings.GetValue("DOC.MarkupMode") _
                                    And Not m_LoadingSettings.GetValue("DOC.SkipComments") And Not m_LoadingSettings.GetValue("DOC.HideRevisions")
        ' Security is set on the shared instance on every call, because a previous call may have
        ' left it in the other state. EnableMacros also forces the flag above to False.
        If (CBool(m_LoadingSettings.GetValue("DOC.EnableMacros"))) Then
            m_COMSrv.AutomationSecurity = msoAutomationSecurityLow
            m_COMSrv.WordBasic.DisableAutoMacros(0)
            bEnableMacroses = False
        Else
            m_COMSrv.AutomationSecurity = msoAutomationSecurityForceDisable
            m_COMSrv.WordBasic.DisableAutoMacros(1)
        End If

        Dim wordDoc As Object = Nothing

        ' A first plain open that gives UnsupportedFileType or ArchiveFileError is retried once
        ' with the repairing open. Any other failure, such as NeedsPassword or PluginTimeout,
        ' returns at once.
        rc = OpenFile(dataExchange.sFile, dataExchange.saPassword, wordDoc, bEnableMacroses, AddressOf OpenEncriptedFile)
        Select Case rc
            Case Utils.RC.UnsupportedFileType, Utils.RC.ArchiveFileError
                rc = OpenFile(dataExchange.sFile, dataExchange.saPassword, wordDoc, bEnableMacroses, AddressOf OpenRepairEncriptedFile)
                If (rc <> Utils.RC.Ok) Then
                    dataExchange.bCanTryAnotherHelper = True
                    Return rc
                End If

            Case Utils.RC.Ok

            Case Else
                dataExchange.bCanTryAnotherHelper = True
                Return rc
        End Select


        ' Finally closes the document even when the operation throws; Word itself keeps running
        ' for the next file.
        Try
            rc = fpf(wordDoc, dataExchange)
        Finally
            CloseDoc(wordDoc)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Reads the SharePoint document ID from the document's Word XML. The text is narrowed to the
    ''' documentManagement element, then to the _dlc_DocId element, whose start marker ends with a
    ''' space to allow for attributes. Whatever follows the first '&gt;' is kept. Empty input gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetSharePointID(ByVal sXML As String) As String
        If String.IsNullOrEmpty(sXML) Then
            Return Nothing
        End If

        Dim sDocIdAdnNumber As String = CCommon.GetSubString(sXML, "<documentManagement", "</documentManagement>")
        sDocIdAdnNumber = CCommon.GetSubString(sDocIdAdnNumber, "<_dlc_DocId ", "</_dlc_DocId>")
        sDocIdAdnNumber = CCommon.GetSubString(sDocIdAdnNumber, ">", Nothing)
        Return sDocIdAdnNumber
    End Function

    ''' <summary>
    ''' ReadError means WordOpenXML could not be read. ItemNotFound means the XML holds no ID. On
    ''' success the metadata list is replaced by a single DOCX entry that holds the ID under
    ''' "SharePointID".
    ''' </summary>
    Private Function GetDocumentIdMetadataInternal(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordHelper.GetDocumentIdMetadataInternal() entry")

        Dim sSpIDAndNumber As String = Nothing

        Try
            sSpIDAndNumber = GetSharePointID(wordDoc.WordOpenXML)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "GetDocumentIdMetadata(): failed! Exception message: " + ex.Message)
            Return Utils.RC.ReadError
        End Try

        If (String.IsNullOrEmpty(sSpIDAndNumber)) Then
            Return Utils.RC.ItemNotFound
        End If

        dataExchange.metadataList = New List(Of ITaskProc.FileMetadataBase) From {
            New ITaskProc.FileMetadataDocX() With
            {.info = New Dictionary(Of String, String) From {{"SharePointID", sSpIDAndNumber}}}
        }

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Saves the document as the save settings ask: PDF (PDF/A on request) or XPS through
    ''' ExportAsFixedFormat (the first range of the page range), DOCX or Unicode text through SaveAs2.
    ''' A mail message's MHT gets its header on top and the page size set for mail first.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordHelper.ConvertFileInternal() entry")

        ' Save settings with no known output extension are rejected before anything is written.
        Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sOutFileExt) Then
            Return Utils.RC.InvalidConversion
        End If

        Dim sOutFile As String = Nothing
        ' When the path generator returns False, the path is still recorded with length 0 and Ok
        ' is returned, and no conversion runs.
        If Not CCommon.GenerateFilePath(New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, 0,
                                                               dataExchange.SaveSettings.sOutFolder, 0, ""), m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Return Utils.RC.Ok
        End If

        ' The header goes in before the page-size change and the export, so it appears in the
        ' output; an empty header changes nothing.
        AddMessageHeader(wordDoc, dataExchange._sMessageHeader)
        If TypeOf dataExchange.SaveSettings Is ITaskProc.CMultipageSaveSettings Then
            ' The page creation size is in inches, Word's page size in points.
            With DirectCast(dataExchange.SaveSettings, ITaskProc.CMultipageSaveSettings)
                If .pageCreationWidth > 0 OrElse .pageCreationHeight > 0 Then
                    ' Inches times 72 gives points, so 8.5 × 11 becomes 612 × 792. A zero
                    ' dimension stays 0, and ChangeCanwasSize leaves it as it is.
                    ChangeCanwasSize(wordDoc, CSng(.pageCreationWidth * 72), CSng(.pageCreationHeight * 72))
                End If
            End With
        End If

        Try
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CPDFSaveSettings), GetType(ITaskProc.CXPSSaveSettings)
                    Dim bPDF As Boolean = TypeOf dataExchange.SaveSettings Is ITaskProc.CPDFSaveSettings
                    Dim bPdfA As Boolean = bPDF AndAlso ITaskProc.PDFType.pdfa = dataExchange.SaveSettings.nPDFType
                    Dim nRange As Integer = wdExportAllDocument
                    Dim nFrom As Integer = 1
                    Dim nTo As Integer = 1
                    Dim sPageRange As String = dataExchange.SaveSettings.sPageRange
                    ' A missing range, or one equal to sAllPages ignoring case, exports the whole
                    ' document.
                    If Not String.IsNullOrEmpty(sPageRange) AndAlso String.Compare(sPageRange, sAllPages, True) <> 0 Then
                        Dim ranges As New CRangesCollection()
                        ranges.Add(CCommon.GetAdoptedPageRange(sPageRange, GetPagesCount(wordDoc), 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages"))))
                        If ranges.GetItemsQuantity() < 1 Then
                            Return Utils.RC.EmptyRange
                        End If
                        ' Only the first adopted range is exported. If the ranges come back as 2–3
                        ' and 7, From is 2 and To is 3, and page 7 is left out.
                        nRange = wdExportFromTo
                        nFrom = ranges.GeItem(0).m_nFirst
                        nTo = ranges.GeItem(0).m_nLast
                    End If
                    ' OutputFileName, ExportFormat, OpenAfterExport, OptimizeFor, Range, From, To, Item,
                    ' IncludeDocProps, KeepIRM, CreateBookmarks, DocStructureTags, BitmapMissingFonts, UseISO19005_1
                    wordDoc.ExportAsFixedFormat(sOutFile, If(bPDF, wdExportFormatPDF, wdExportFormatXPS), False, wdExportOptimizeForPrint,
                                                nRange, nFrom, nTo, wdExportDocumentContent, True, True,
                                                CInt(m_LoadingSettings.GetValue("DOC.ExportCreateBookmarks")), True, True, bPdfA)
                Case GetType(ITaskProc.CDOCXSaveSettings)
                    ' wdFormatDocumentDefault is Word's default document format, the DOCX format.
                    wordDoc.SaveAs2(sOutFile, wdFormatDocumentDefault)
                Case GetType(ITaskProc.CTEXTSaveSettings)
                    Const wdFormatUnicodeText As Integer = 7
                    wordDoc.SaveAs2(sOutFile, wdFormatUnicodeText)
                Case Else
                    Return Utils.RC.InvalidConversion
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.ConvertFileInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
            Return Utils.RC.FileConvertingFailed
        End Try

        ' The output length is read from disk after saving and recorded with the path.
        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Prints the pages of the print range (even/odd selection applied) on the requested printer,
    ''' which becomes Word's active printer, through the document's PrintOut.
    ''' </summary>
    Private Function PrintFileInternal(ByRef wordDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordHelper.PrintFileInternal() entry")
        ' Reset first, so any failure below reports zero printed pages.
        dataExchange.nPrintedPages = 0
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        If ps.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & ps.nCopies)
            Return Utils.RC.InvalidParameter
        End If
        If String.IsNullOrEmpty(ps.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: Invalid printer name")
            Return Utils.RC.InvalidParameter
        End If
        If String.IsNullOrEmpty(ps.sPageRange) Then
            Return Utils.RC.EmptyRange
        End If

        Try
            ' ActivePrinter belongs to the shared Word instance, so the printer chosen here stays
            ' selected for later calls.
            m_COMSrv.ActivePrinter = ps.sPrinterName
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.PrintFileInternal(): ActivePrinter = '" + ps.sPrinterName + "' failed: '" + ex.Message + "'")
            Return Utils.RC.InvalidPrinterName
        End Try

        Try
            If ps.nPageOrientation <> ITaskProc.EPageOrientation.AsInDocument Then
                ' Orientation is changed before the page list is built, so the page count used
                ' below reflects the new layout.
                wordDoc.PageSetup.Orientation = If(m_PrintersAbilities.GetLandscape(ps.sPrinterName, ps.nPageOrientation), wdOrientLandscape, wdOrientPortrait)
            End If
            ' PrintReverse is an instance-wide option and, like the printer, carries over to later
            ' calls.
            m_COMSrv.Options.PrintReverse = (ps.nReverseOrder <> ITaskProc.EPrintOrder.Direct)
        Catch ex As Exception
            CLogging.WarningMsgToLog(m_sLogFilePath, "CWordHelper.PrintFileInternal() page setup throws an exception: '" + ex.Message + "'")
        End Try

        Dim lstPages As List(Of Integer) = CCommon.GetPagesListFromRanges(GetPagesCount(wordDoc), ps.sPageRange, False, ps.nPageRangeSelection, 1,
                                                                          CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
        If IsNothing(lstPages) OrElse Not lstPages.Any() Then
            Return Utils.RC.EmptyRange
        End If

        Try
            ' Word takes the pages as its Pages text ("1,3,4,5"); only ByPages prints uncollated, as Word's own default is collated.
            wordDoc.PrintOut(Background:=False, Range:=wdPrintRangeOfPages, Copies:=ps.nCopies, Pages:=CCommon.ListToString(lstPages),
                             PageType:=wdPrintAllPages, Collate:=(ps.nCollate <> ITaskProc.ECollationMode.ByPages))
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CWordHelper.PrintFileInternal('" + dataExchange.sFile + "') throws an exception: '" + ex.Message + "'")
            dataExchange.bCanTryAnotherHelper = True
            Return Utils.RC.PrintError
        End Try

        ' Counts physical pages: 3 listed pages with 2 copies give 6.
        dataExchange.nPrintedPages = lstPages.Count * ps.nCopies
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Each of the four public operations stores its loading settings first, because ProcessFile
    ''' and the operation both read them, and then runs the shared pipeline with its own document
    ''' function.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    Public Function GetDocumentIdMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetDocumentIdMetadataInternal)
    End Function

    ''' <summary>
    ''' Reports what this helper can do without starting Word. With checkInstalledApps the formats
    ''' depend on the installed Word version. Version 12.0 with service pack 1 adds DocX in and out
    ''' but not PDF or XPS, 12.0 with SP2 adds PDF and XPS as well, and 14.0 gets all of them.
    ''' Without the check the full lists are reported.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintSelectSrcTray,
                ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, ITaskProc.EProcID.PrintPaperSizeID

                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.Word}
                If (dataExchange.checkInstalledApps) Then
                    Dim wordAppInfo = appInfo.GetAppInfo(Utils.AppId.Word)
                    If (IsNothing(wordAppInfo) OrElse wordAppInfo.status <> Utils.AppStatus.CanUsed) Then
                        ' Word that is missing, or whose status is not CanUsed, is reported as
                        ' COMServerLost.
                        Return Utils.RC.COMServerLost
                    End If

                    dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
                        ITaskProc.EFileType.Doc, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text, ITaskProc.EFileType.Wpd,
                        ITaskProc.EFileType.Mht, ITaskProc.EFileType.Xml, ITaskProc.EFileType.Odt, ITaskProc.EFileType.Html}
                    dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Text}

                    'MS Office 2007
                    If (New Version(12, 0) <= wordAppInfo.version) Then
                        dataExchange.srcFilesList.Add(ITaskProc.EFileType.DocX)
                        dataExchange.dstFilesList.Add(ITaskProc.EFileType.DocX)
                    End If

                    'MS Office 2007 SP2 and later
                    If (New Version(12, 0) < wordAppInfo.version Or (New Version(12, 0) = wordAppInfo.version AndAlso wordAppInfo.servicePack >= 2)) Then
                        dataExchange.dstFilesList.Add(ITaskProc.EFileType.Pdf)
                        dataExchange.dstFilesList.Add(ITaskProc.EFileType.Xps)
                    End If

                    'MS Office 2013
                    If (New Version(15, 0) <= wordAppInfo.version) Then
                    End If
                Else
                    dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
                        ITaskProc.EFileType.Doc, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text, ITaskProc.EFileType.Wpd,
                        ITaskProc.EFileType.Mht, ITaskProc.EFileType.Xml, ITaskProc.EFileType.Odt, ITaskProc.EFileType.Html, ITaskProc.EFileType.DocX}
                    dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Text, ITaskProc.EFileType.DocX, ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}
                End If

                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok

            ' Procedures not listed above are answered with UnsupportedFeature.
            Case Else
                Return Utils.RC.UnsupportedFeature

        End Select
    End Function

End Class
