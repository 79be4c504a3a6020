Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports CaldaZa
Imports TaskProcessor.Communicator
Imports Utils
Imports Xunit

''' <summary>
''' The engine's extraction, transfer and mail jobs through CTaskProc, as TaskLauncher calls them.
''' The FTP, SFTP, IMAP, POP3, SMTP and HTTP tests run against the servers that `bash .ci/servers.sh`
''' starts on 127.0.0.1 (user rbxtest); a server that isn't up fails its test.
''' </summary>
Public Class TransferJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Every server test connects to this address, and so do RequireServer and ImapAppend; the
    ''' class summary says the CI servers listen on it.
    ''' </summary>
    Private Const Host As String = "127.0.0.1"
    Private Const User As String = "rbxtest"
    Private Const Pass As String = "rbx-pass1"
    ''' <summary>
    ''' Each test passes its port to RequireServer before using it, so a server that is down fails
    ''' with a clear message rather than a helper error.
    ''' </summary>
    Private Const FtpPort As Integer = 2121
    Private Const SftpPort As Integer = 2222
    Private Const ImapPort As Integer = 1143
    Private Const Pop3Port As Integer = 1110
    Private Const SmtpPort As Integer = 2525
    Private Const HttpPort As Integer = 8088
    ''' <summary>Where servers.sh keeps what the SMTP and HTTP receivers got.</summary>
    Private Shared ReadOnly ServersDir As String = If(Environment.GetEnvironmentVariable("CALDAZA_SERVERS"), "/tmp/caldaza-servers")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty folder, and
    ''' Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly m_dir As String = Path.Combine(Path.GetTempPath(), "caldaza-transfer-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The tag is "cz" plus 10 hex digits. It goes into subjects, file contents and remote folder
    ''' names, and the listings and receiver outputs are filtered by it, so a test on the shared
    ''' servers sees only its own messages and files.
    ''' </summary>
    Private ReadOnly m_tag As String = "cz" & Guid.NewGuid().ToString("N").Substring(0, 10)
    ''' <summary>
    ''' The processor is initialised in the constructor and released in Dispose; all helper calls in
    ''' a test go through it unless a test builds its own.
    ''' </summary>
    Private ReadOnly m_tp As New CTaskProc()

    Public Sub New()
        Directory.CreateDirectory(m_dir)
        ' The temp folder and the log file both point inside m_dir, so whatever the helpers write
        ' there is removed with the folder in Dispose.
        m_tp.Init(New ITaskProc.CGlobalSettings With {.m_sTempFolderPath = m_dir, .m_sLogFilePath = Path.Combine(m_dir, "helper.log")})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Release runs before the delete, so the folder that holds the helper log is removed only
        ' after the processor has been released.
        m_tp.Release()
        ' A failed delete is swallowed, so cleanup never turns a passed test into a failure.
        Try
            Directory.Delete(m_dir, True)
        Catch
        End Try
    End Sub

#Region "Extract content and attachments"

    <Fact>
    Public Sub ExtractContent_Archive()
        ' MakeFiles puts the two files alone in their own "-src" folder, so zipping that folder
        ' packs exactly these files.
        Dim files = MakeFiles("arc", 2)
        Dim sZip As String = Path.Combine(m_dir, "pack.zip")
        ' CreateFromDirectory without the base-directory flag stores the entries at the archive
        ' root, so the extracted names equal the source file names.
        System.IO.Compression.ZipFile.CreateFromDirectory(Path.GetDirectoryName(files(0)), sZip)

        ' The archive goes through the SharpCompress helper, the mail file below through Rebex and
        ' the PDF through Pdfium.
        AssertExtracted(Extract(sZip, ITaskProc.EHelperID.SharpCompress), files)
    End Sub

    <Fact>
    Public Sub ExtractContent_MailFile()
        Dim files = MakeFiles("eml", 2)
        Dim sEml As String = Path.Combine(m_dir, "letter.eml")
        ' The file is a full multipart MIME message whose attachments are the two files,
        ' base64-encoded.
        File.WriteAllText(sEml, MakeMime(m_tag, files))

        AssertExtracted(Extract(sEml, ITaskProc.EHelperID.Rebex), files)
    End Sub

    <Fact>
    Public Sub ExtractContent_PdfWithAttachments()
        Dim files = MakeFiles("pdf", 2)
        Dim sPdf As String = Path.Combine(m_dir, "report.pdf")
        ' The document has one blank page; the files are embedded under their file names, so
        ' AssertExtracted can match the outputs to the sources by name.
        Using doc As New PdfSharp.Pdf.PdfDocument()
            doc.AddPage()
            For Each f In files
                doc.AddEmbeddedFile(Path.GetFileName(f), New MemoryStream(File.ReadAllBytes(f)))
            Next
            doc.Save(sPdf)
        End Using

        AssertExtracted(Extract(sPdf, ITaskProc.EHelperID.PatagamesPdfium), files)
    End Sub

#End Region

#Region "FTP and SFTP"

    <Fact>
    Public Sub Ftp_UploadListDownload()
        RequireServer(FtpPort, "FTP")
        Dim files = MakeFiles("ftp", 2)
        ' The remote folder name carries the tag, so runs against the same server use different
        ' folders.
        Dim sRemote As String = "ftp-" & m_tag

        Dim up As New ITaskProc.FTP_UploadItems_DataExchange With {.sHostName = Host, .nServerPort = FtpPort, .sUserName = User, .sPassword = Pass,
            .bSslAcceptAllCertificates = False, .itemsList = UploadItems(files, sRemote)}
        ' Upload, list and download run in this order because each later step uses the result of
        ' the one before: the listing reads the uploaded folder, and the download masks are built
        ' from the listing.
        Assert.Equal(RC.Ok, m_tp.UploadFTPItems(up))

        Dim lst As New ITaskProc.FTP_ItemsList_DataExchange With {.sHostName = Host, .nServerPort = FtpPort, .sUserName = User, .sPassword = Pass,
            .sActualDir = sRemote}
        Assert.Equal(RC.Ok, m_tp.GetFTPItemsList(lst))
        ' The listing must hold exactly the two uploaded names, each as a file with its local
        ' size.
        AssertListed(lst.itemsList, files)

        ' DownloadItems turns each listed name into a "remote/name" mask, so only what the listing
        ' found is fetched.
        Dim down As New ITaskProc.FTP_Items_DataExchange With {.sHostName = Host, .nServerPort = FtpPort, .sUserName = User, .sPassword = Pass,
            .sOutFolder = NewFolder("ftp-in"), .itemsList = DownloadItems(lst.itemsList, sRemote)}
        Assert.Equal(RC.Ok, m_tp.GetFTPItems(down))
        ' The downloaded files must match the sources by name and by every byte.
        AssertExtracted(down.saOutFilesList, files)
    End Sub

    <Fact>
    Public Sub Sftp_UploadListDownload()
        RequireServer(SftpPort, "SFTP")
        Dim files = MakeFiles("sftp", 2)
        Dim sRemote As String = "sftp-" & m_tag
        ' The SFTP settings repeat the host, port and credentials of the exchange objects and are
        ' passed to all three SFTP calls.
        Dim fts As New Tp_FtpSettings With {.type = Tp_FtpSettings.ServerType.SFTP, .hostName = Host, .port = SftpPort, .userName = User, .password = Pass}

        Dim up As New ITaskProc.SFTP_UploadItems_DataExchange With {.sHostName = Host, .nServerPort = SftpPort, .sUserName = User, .sPassword = Pass,
            .fts = fts, .itemsList = UploadItems(files, sRemote)}
        Assert.Equal(RC.Ok, m_tp.UploadSFTPItems(up))
        ' The upload reports one output entry for each uploaded file.
        Assert.Equal(files.Count, up.saOutFilesList.Count)

        Dim lst As New ITaskProc.SFTP_ItemsList_DataExchange With {.sHostName = Host, .nServerPort = SftpPort, .sUserName = User, .sPassword = Pass,
            .fts = fts, .sActualDir = sRemote}
        Assert.Equal(RC.Ok, m_tp.GetSFTPItemsList(lst))
        AssertListed(lst.itemsList, files)

        Dim down As New ITaskProc.SFTP_Items_DataExchange With {.sHostName = Host, .nServerPort = SftpPort, .sUserName = User, .sPassword = Pass,
            .fts = fts, .sOutFolder = NewFolder("sftp-in"), .itemsList = DownloadItems(lst.itemsList, sRemote)}
        Assert.Equal(RC.Ok, m_tp.GetSFTPItems(down))
        AssertExtracted(down.saOutFilesList, files)
    End Sub

    <Fact>
    Public Sub Sftp_ListOfAMissingFolder_ClosesTheSession()
        RequireServer(SftpPort, "SFTP")
        ' The connections that already exist, for example those of other runs, are recorded first,
        ' so only those opened by this listing are checked.
        Dim before = OpenConnections(SftpPort)
        Dim lst As New ITaskProc.SFTP_ItemsList_DataExchange With {.sHostName = Host, .nServerPort = SftpPort, .sUserName = User, .sPassword = Pass,
            .fts = New Tp_FtpSettings With {.type = Tp_FtpSettings.ServerType.SFTP}, .sActualDir = "missing-" & m_tag}
        ' Listing a folder that does not exist must return FtpError, not another code.
        Assert.Equal(RC.FtpError, m_tp.GetSFTPItemsList(lst))
        ' A session that another test run holds closes within moments; the leaked one stays.
        Dim deadline = Date.Now.AddSeconds(5)
        ' Polls every 100 ms for up to 5 seconds and stops early once no connection beyond the
        ' recorded ones is left.
        While OpenConnections(SftpPort).Except(before).Any() AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        ' After the wait, any remaining established connection that is not in the snapshot fails
        ' the test.
        Assert.Empty(OpenConnections(SftpPort).Except(before))
    End Sub

#End Region

#Region "IMAP and POP3"

    <Fact>
    Public Sub Imap_CheckListFetchAttachments()
        RequireServer(ImapPort, "IMAP")
        Dim files = MakeFiles("imap", 2)
        ' Both messages are put into INBOX over raw IMAP; their subjects are the tag plus " one"
        ' and " two", and each carries both files.
        ImapAppend("INBOX", MakeMime(m_tag & " one", files))
        ImapAppend("INBOX", MakeMime(m_tag & " two", files))

        Dim chk As New ITaskProc.IMAP_CheckConnection_DataExchange With {.sImapSrv = Host, .nServerPort = ImapPort, .sUserName = User, .sPassword = Pass,
            .sImapStartFolder = "INBOX", .ims = New Tp_IncomingEMailSettings With {.arrivedSince = TimeSpan.FromDays(1).Ticks}}
        Assert.Equal(RC.Ok, m_tp.CheckIMAPConnection(chk))
        ' The check counts the whole INBOX, not only this test's messages, so it can only assert a
        ' lower bound.
        Assert.True(chk.messageCount >= 2, "messages in INBOX: " & chk.messageCount)

        ' ImapList filters by the tag, so exactly the two appended messages are expected, each
        ' with an attachment.
        Dim lst = ImapList("INBOX", False)
        Assert.Equal(2, lst.Count)
        Assert.All(lst, Sub(m) Assert.True(m.bHasAttachment))

        Dim fetch As New ITaskProc.IMAP_Messages_DataExchange With {.sImapSrv = Host, .nServerPort = ImapPort, .sUserName = User, .sPassword = Pass,
            .sImapStartFolder = "INBOX", .sOutFolder = NewFolder("imap-in")}
        ' The output name template is set on the exchange's mw object before the fetch.
        fetch.mw.outFileNameTemplate = "{SrcFileName}.{DstFileExt}"
        For Each m In lst
            ' The unique IDs from the listing select which messages are fetched.
            fetch.saMessageUniqueIDs.Add(m.sUniqueID)
        Next
        Assert.Equal(RC.Ok, m_tp.GetIMAPMessages(fetch))
        Assert.Equal(2, fetch.saOutFilesList.Count)
        For Each msg In fetch.saOutFilesList
            ' Each fetched message file is fed back through the Rebex extraction, so the round
            ' trip proves that both attachments survived intact.
            AssertExtracted(Extract(msg.m_sFileName, ITaskProc.EHelperID.Rebex), files)
        Next
    End Sub

    <Fact>
    Public Sub Imap_FlagMoveDelete()
        RequireServer(ImapPort, "IMAP")
        Dim files = MakeFiles("imapact", 1)
        ImapAppend("INBOX", MakeMime(m_tag & " one", files))
        ImapAppend("INBOX", MakeMime(m_tag & " two", files))
        ' Only unread messages are listed; both new messages count as unread at this point.
        Dim lst = ImapList("INBOX", True)
        Assert.Equal(2, lst.Count)
        ' The subjects from MakeMime end in "one" and "two", which tells the two IDs apart.
        Dim sOne As String = lst.Single(Function(m) m.sSubject.EndsWith("one")).sUniqueID
        Dim sTwo As String = lst.Single(Function(m) m.sSubject.EndsWith("two")).sUniqueID

        ' Marking the first message read must take it out of the unread listing, leaving only the
        ' second.
        Assert.Equal(RC.Ok, ImapActions(New Dictionary(Of String, ITaskProc.EMessageAction) From {{sOne, ITaskProc.EMessageAction.eMarkAsRead}}))
        Assert.Equal({sTwo}, ImapList("INBOX", True).Select(Function(m) m.sUniqueID).ToArray())

        ' In one call the first message is moved (ImapActions gives "Archive" as the target) and
        ' the second is removed.
        Assert.Equal(RC.Ok, ImapActions(New Dictionary(Of String, ITaskProc.EMessageAction) From {
            {sOne, ITaskProc.EMessageAction.eMoveToServersFolder}, {sTwo, ITaskProc.EMessageAction.eRemove}}))
        ' After the move and the removal, INBOX holds none of this test's messages.
        Assert.Empty(ImapList("INBOX", False))
        Dim archived = ImapList("Archive", False)
        Assert.Equal(1, archived.Count)
        Assert.EndsWith("one", archived(0).sSubject)
        ' The read flag set earlier must still be on the message after the move.
        Assert.True(archived(0).bIsSeen)

        ' A start folder that the server lacks fails the actions without an exception.
        Assert.Equal(RC.GetEMailFailed, ImapActions(New Dictionary(Of String, ITaskProc.EMessageAction) From {{sOne, ITaskProc.EMessageAction.eMarkAsRead}}, "missing-" & m_tag))
    End Sub

    <Fact>
    Public Sub Pop3_CheckListFetchAttachmentsDelete()
        RequireServer(Pop3Port, "POP3")
        ' The messages are placed through IMAP APPEND, and the test expects POP3 to find them in
        ' the same mailbox, so both servers must be up.
        RequireServer(ImapPort, "IMAP")
        Dim files = MakeFiles("pop", 2)
        ImapAppend("INBOX", MakeMime(m_tag & " one", files))
        ImapAppend("INBOX", MakeMime(m_tag & " two", files))

        Dim chk As New ITaskProc.POP3_CheckMailBoxSettings_DataExchange With {.sHostName = Host, .nServerPort = Pop3Port, .sUserName = User, .sPassword = Pass}
        Assert.Equal(RC.Ok, m_tp.CheckPOP3MailBoxSettings(chk))
        ' The count covers the whole mailbox, so again only a lower bound is asserted.
        Assert.True(chk.totalMessageCount >= 2, "messages in the mailbox: " & chk.totalMessageCount)

        Dim lst = Pop3List()
        Assert.Equal(2, lst.Count)

        Dim fetch As New ITaskProc.POP3_Messages_DataExchange With {.sHostName = Host, .nServerPort = Pop3Port, .sUserName = User, .sPassword = Pass,
            .sOutFolder = NewFolder("pop-in"), .filters = New ITaskProc.MailInputFilters With {.hasAttachment = True}}
        fetch.mw.outFileNameTemplate = "{SrcFileName}.{DstFileExt}"
        For Each m In lst
            fetch.saMessageUniqueIDs.Add(m.sUniqueID)
        Next
        Assert.Equal(RC.Ok, m_tp.GetPOP3Messages(fetch))
        Assert.Equal(2, fetch.saOutFilesList.Count)
        For Each msg In fetch.saOutFilesList
            AssertExtracted(Extract(msg.m_sFileName, ITaskProc.EHelperID.Rebex), files)
        Next

        ' The messages listed before are deleted by ID, and a later listing must then find none of
        ' them.
        Dim del As New ITaskProc.POP3_MessagesDelete_DataExchange With {.sHostName = Host, .nServerPort = Pop3Port, .sUserName = User, .sPassword = Pass}
        For Each m In lst
            del.saMessageUniqueIDs.Add(m.sUniqueID)
        Next
        Assert.Equal(RC.Ok, m_tp.DeletePOP3Messages(del))
        Assert.Empty(Pop3List())
    End Sub

    ''' <summary>
    ''' The callback returns True in every stage other than InProcess. During InProcess it returns
    ''' False once the current grain's nActual reaches 2: nActual 1 gives True and nActual 2 gives
    ''' False. The test below expects False to stop the job.
    ''' </summary>
    Private Shared Function CancelAtTheSecondMessage(ByRef cb As ITaskProc.CDataCallback) As Boolean
        Return cb.ps <> ITaskProc.CDataCallback.EProcStage.InProcess OrElse cb.grains(cb.nActualGrain).nActual < 2
    End Function

    <Fact>
    Public Sub Pop3_DeleteCancelledAtTheSecondMessage_DeletesTheFirst()
        RequireServer(Pop3Port, "POP3")
        RequireServer(ImapPort, "IMAP")
        Dim files = MakeFiles("popcancel", 1)
        ImapAppend("INBOX", MakeMime(m_tag & " one", files))
        ImapAppend("INBOX", MakeMime(m_tag & " two", files))
        Dim lst = Pop3List()
        Assert.Equal(2, lst.Count)

        ' A separate processor is needed because m_tp has no callback. It is released in Finally
        ' so that a failed assert still releases it.
        Dim tp As New CTaskProc()
        ' It writes to its own log file, cancel.log, inside m_dir.
        tp.Init(New ITaskProc.CGlobalSettings With {.m_sTempFolderPath = m_dir, .m_sLogFilePath = Path.Combine(m_dir, "cancel.log"), .Callback = AddressOf CancelAtTheSecondMessage})
        Try
            Dim del As New ITaskProc.POP3_MessagesDelete_DataExchange With {.sHostName = Host, .nServerPort = Pop3Port, .sUserName = User, .sPassword = Pass}
            For Each m In lst
                del.saMessageUniqueIDs.Add(m.sUniqueID)
            Next
            ' Stopping through the callback must make the delete return Cancel.
            Assert.Equal(RC.Cancel, tp.DeletePOP3Messages(del))
        Finally
            tp.Release()
        End Try
        ' Only the second listed message may remain: the first was deleted before the callback
        ' stopped the job. This relies on the delete handling the IDs in listing order.
        Assert.Equal({lst(1).sUniqueID}, Pop3List().Select(Function(m) m.sUniqueID).ToArray())
    End Sub

#End Region

#Region "SMTP and HTTP"

    <Fact>
    Public Sub Smtp_CheckAndSendWithAttachments()
        RequireServer(SmtpPort, "SMTP")
        Dim files = MakeFiles("smtp", 2)
        ' The second message takes its body from this file, and the tag in the text lets the
        ' received copy be checked.
        Dim sBody As String = Path.Combine(m_dir, "body.txt")
        File.WriteAllText(sBody, "body from a file " & m_tag)
        ' The same exchange object is first used for the connection check and then, once the
        ' sender and messages are added, for the send.
        Dim dx = SmtpExchange(Pass)
        Assert.Equal(RC.Ok, m_tp.CheckSMTPConnection(dx))

        dx.from = New ITaskProc.CMailMSGAddress With {.sEmail = "sender@example.org", .sPersonName = "Sender"}
        Dim toList As New List(Of ITaskProc.CMailMSGAddress) From {New ITaskProc.CMailMSGAddress With {.sEmail = "rbxtest@localhost"}}
        ' The first message has a text body and both files as attachments; the second gets its
        ' body from sMessageFilePath.
        dx.messagesList = New List(Of ITaskProc.CMSGItemData) From {
            New ITaskProc.CMSGItemData With {.targets = toList, .sSubject = m_tag & " one", .sMessageTXTBody = "see the files", .saAttachments = files},
            New ITaskProc.CMSGItemData With {.targets = toList, .sSubject = m_tag & " two", .sMessageFilePath = sBody}}
        Assert.Equal(RC.Ok, m_tp.SendSMTPMessages(dx))

        ' The SMTP receiver stores each message it gets under smtp-out; other runs may leave files
        ' there too, so only those containing the tag are counted.
        Dim received = Directory.GetFiles(Path.Combine(ServersDir, "smtp-out")).Where(Function(f) File.ReadAllText(f).Contains(m_tag)).ToList()
        Assert.Equal(2, received.Count)
        Dim sOne As String = received.Single(Function(f) File.ReadAllText(f).Contains(m_tag & " one"))
        ' Of the two received files, the one that is not sOne is the second message.
        Dim sTwo As String = received.Single(Function(f) f <> sOne)
        Assert.Contains("body from a file " & m_tag, File.ReadAllText(sTwo))
        ' The received copy is saved as an .eml in m_dir and extracted like the mail-file test, to
        ' prove that the attachments arrived unchanged.
        Dim sEml As String = Path.Combine(m_dir, "received.eml")
        File.Copy(sOne, sEml)
        AssertExtracted(Extract(sEml, ITaskProc.EHelperID.Rebex), files)
    End Sub

    <Fact>
    Public Sub Http_CheckAndUploadFiles()
        RequireServer(HttpPort, "HTTP")
        Dim sUrl As String = "http://" & Host & ":" & HttpPort & "/upload"
        ' An upload with no items is used as a check: the receiver answers with text that starts
        ' with "received ".
        Dim chk As New ITaskProc.HTTP_Upload_DataExchange With {.sURL = sUrl, .itemsList = New List(Of ITaskProc.CItemTobeUploaded)}
        Assert.Equal(RC.Ok, m_tp.UploadHTTPItems(chk))
        Assert.StartsWith("received ", Encoding.ASCII.GetString(chk.serverReturn))

        Dim files = MakeFiles("http", 2)
        ' One string field named "tag" comes first, then one file field per file; the part order
        ' is checked below.
        Dim up As New ITaskProc.HTTP_Upload_DataExchange With {.sURL = sUrl, .itemsList = New List(Of ITaskProc.CItemTobeUploaded) From {
            New ITaskProc.CStringTobeUploaded With {.sName = "tag", .sValue = m_tag}}}
        For Each f In files
            up.itemsList.Add(New ITaskProc.CFileTobeUploaded With {.sName = "file", .sContentType = "text/plain", .sFilePath = f})
        Next
        Assert.Equal(RC.Ok, m_tp.UploadHTTPItems(up))

        ' Exactly one stored request body may contain this test's tag.
        Dim body As String = Directory.GetFiles(Path.Combine(ServersDir, "http-out")).Select(Function(f) File.ReadAllText(f)).Single(Function(s) s.Contains(m_tag))
        ' The receiver replies with the body's UTF-8 byte count; for example, a 1234-byte body
        ' gives "received 1234 bytes".
        Assert.Equal("received " & Encoding.UTF8.GetByteCount(body) & " bytes", Encoding.ASCII.GetString(up.serverReturn))
        ' Every line ends in CRLF, and a multipart parser reads each part whole.
        Assert.DoesNotContain(vbLf, body.Replace(vbCrLf, ""))
        ' The body starts with "--" and the boundary and ends that line with CR. For "--abc"
        ' followed by CRLF, IndexOf(vbCr) is 5 and Substring(2, 3) gives "abc".
        Dim sBoundary As String = body.Substring(2, body.IndexOf(vbCr) - 2)
        Using ms As New MemoryStream(Encoding.UTF8.GetBytes(body))
            ' The stored body has no headers, so the content type is built from the boundary found
            ' above and MimeKit parses the body as form-data.
            Dim parts = DirectCast(MimeKit.MimeEntity.Load(MimeKit.ContentType.Parse("multipart/form-data; boundary=" & sBoundary), ms), MimeKit.Multipart)
            ' One part for the tag field plus one part per file.
            Assert.Equal(1 + files.Count, parts.Count)
            Assert.Equal(m_tag, DirectCast(parts(0), MimeKit.TextPart).Text)
            For i As Integer = 0 To files.Count - 1
                Dim part = DirectCast(parts(i + 1), MimeKit.MimePart)
                ' Each file part keeps its file name and its position in the upload order.
                Assert.Equal(Path.GetFileName(files(i)), part.FileName)
                Using content As New MemoryStream()
                    ' DecodeTo undoes any transfer encoding, so the compare sees the original
                    ' text.
                    part.Content.DecodeTo(content)
                    Assert.Equal(File.ReadAllText(files(i)), Encoding.UTF8.GetString(content.ToArray()))
                End Using
            Next
        End Using
    End Sub

#End Region

    <Fact>
    Public Sub WrongPassword_IsRefusedWithTheHelpersCode()
        ' All five servers are checked first; HTTP is not part of this test.
        For Each port In {FtpPort, SftpPort, ImapPort, Pop3Port, SmtpPort}
            RequireServer(port, "port " & port)
        Next
        Const Wrong As String = "not-the-password"

        ' Each protocol reports the refused login with its own code (FtpError, ConnectFailed,
        ' GetEMailFailed, BadData, ConnectFailed), and each must also fill in its error details.
        Dim ftp As New ITaskProc.FTP_ItemsList_DataExchange With {.sHostName = Host, .nServerPort = FtpPort, .sUserName = User, .sPassword = Wrong}
        Assert.Equal(RC.FtpError, m_tp.GetFTPItemsList(ftp))
        Assert.False(String.IsNullOrEmpty(ftp.loginErrorDetails))

        Dim sftp As New ITaskProc.SFTP_ItemsList_DataExchange With {.sHostName = Host, .nServerPort = SftpPort, .sUserName = User, .sPassword = Wrong,
            .fts = New Tp_FtpSettings With {.type = Tp_FtpSettings.ServerType.SFTP}}
        Assert.Equal(RC.ConnectFailed, m_tp.GetSFTPItemsList(sftp))
        Assert.False(String.IsNullOrEmpty(sftp.loginErrorDetails))

        Dim imap As New ITaskProc.IMAP_CheckConnection_DataExchange With {.sImapSrv = Host, .nServerPort = ImapPort, .sUserName = User, .sPassword = Wrong,
            .sImapStartFolder = "INBOX", .ims = New Tp_IncomingEMailSettings()}
        Assert.Equal(RC.GetEMailFailed, m_tp.CheckIMAPConnection(imap))
        Assert.False(String.IsNullOrEmpty(imap.errorDetails))

        Dim pop As New ITaskProc.POP3_CheckMailBoxSettings_DataExchange With {.sHostName = Host, .nServerPort = Pop3Port, .sUserName = User, .sPassword = Wrong}
        Assert.Equal(RC.BadData, m_tp.CheckPOP3MailBoxSettings(pop))
        Assert.False(String.IsNullOrEmpty(pop.errorDetails))

        Dim smtp = SmtpExchange(Wrong)
        Assert.Equal(RC.ConnectFailed, m_tp.CheckSMTPConnection(smtp))
        Assert.False(String.IsNullOrEmpty(smtp.loginErrorDetails))
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' A connect that finishes within 3 seconds returns. A refused connect throws from Wait and is
    ''' swallowed, and a timeout falls through; both end in Assert.Fail.
    ''' </summary>
    Private Shared Sub RequireServer(port As Integer, name As String)
        Try
            Using tcp As New TcpClient()
                If tcp.ConnectAsync(Host, port).Wait(3000) Then Return
            End Using
        Catch
        End Try
        Assert.Fail(name & " server is not listening on " & Host & ":" & port & "; start the test servers with `bash .ci/servers.sh`")
    End Sub

    ''' <summary>The client ends (address:port, hex) of the connections that a server on 127.0.0.1 holds open.</summary>
    Private Shared Function OpenConnections(port As Integer) As HashSet(Of String)
        Return New HashSet(Of String)(File.ReadAllLines("/proc/net/tcp").Skip(1).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).
            Where(Function(f) f(1) = "0100007F:" & port.ToString("X4") AndAlso f(3) = "01").Select(Function(f) f(2)))
    End Function

    ''' <summary>
    ''' Creates the folder under m_dir if it does not exist and returns its path.
    ''' </summary>
    Private Function NewFolder(sName As String) As String
        Dim s As String = Path.Combine(m_dir, sName)
        Directory.CreateDirectory(s)
        Return s
    End Function

    ''' <summary>n small text files with distinct names and contents.</summary>
    Private Function MakeFiles(sPrefix As String, n As Integer) As List(Of String)
        ' Each prefix gets its own "-src" folder, so the folder holds only these files.
        Dim folder As String = NewFolder(sPrefix & "-src")
        Dim result As New List(Of String)
        For i As Integer = 1 To n
            Dim f As String = Path.Combine(folder, sPrefix & "-file" & i & ".txt")
            ' File i holds 100 times i "x" characters after its header text, so file 2 has 200;
            ' the files differ in size and bytes, which lets AssertListed and AssertExtracted tell
            ' them apart.
            File.WriteAllText(f, "content " & i & " of " & sPrefix & " " & m_tag & " " & New String("x"c, 100 * i))
            result.Add(f)
        Next
        Return result
    End Function

    ''' <summary>A MIME message with a text body and the files as base64 attachments.</summary>
    Private Shared Function MakeMime(sSubject As String, files As IEnumerable(Of String)) As String
        Dim sb As New StringBuilder()
        ' Header lines end in CRLF, as MIME requires.
        sb.Append("From: Sender <sender@example.org>" & vbCrLf & "To: rbxtest@localhost" & vbCrLf)
        sb.Append("Subject: " & sSubject & vbCrLf)
        ' The invariant culture keeps the day and month names in English whatever the machine's
        ' culture.
        sb.Append("Date: " & DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss +0000", CultureInfo.InvariantCulture) & vbCrLf)
        ' A new Message-ID for each call makes two messages with the same files distinct.
        sb.Append("Message-ID: <" & Guid.NewGuid().ToString("N") & "@localhost>" & vbCrLf)
        ' The boundary is fixed; base64 text contains no "-", so the boundary line cannot occur
        ' inside an attachment.
        sb.Append("MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""b-b-b""" & vbCrLf & vbCrLf)
        sb.Append("--b-b-b" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & "Body of " & sSubject & vbCrLf)
        For Each f In files
            Dim sName As String = Path.GetFileName(f)
            sb.Append("--b-b-b" & vbCrLf & "Content-Type: text/plain; name=""" & sName & """" & vbCrLf)
            sb.Append("Content-Disposition: attachment; filename=""" & sName & """" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
            ' InsertLineBreaks wraps the base64 text at 76 characters per line.
            sb.Append(Convert.ToBase64String(File.ReadAllBytes(f), Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
        Next
        ' The closing boundary, followed by "--", ends the multipart body.
        sb.Append("--b-b-b--" & vbCrLf)
        Return sb.ToString()
    End Function

    ''' <summary>Puts a message into a folder of the test mailbox (IMAP APPEND), as a mail server delivers it.</summary>
    Private Shared Sub ImapAppend(sFolder As String, sMime As String)
        ' A plain TCP connection with no TLS, matching the local test server.
        Using tcp As New TcpClient(Host, ImapPort)
            Dim s As NetworkStream = tcp.GetStream()
            Dim r As New StreamReader(s, Encoding.ASCII)
            Dim data As Byte() = Encoding.UTF8.GetBytes(sMime)
            ' The server greeting is read and discarded before the first command.
            r.ReadLine()
            ImapCommand(s, r, "a1", "LOGIN " & User & " " & Pass)
            ' The literal size is the UTF-8 byte count, not the character count. The "+" marks a
            ' non-synchronising literal, so the data is sent right after the command line without
            ' waiting for a continuation reply.
            ImapCommand(s, r, "a2", "APPEND " & sFolder & " {" & data.Length & "+}", data)
            ImapCommand(s, r, "a3", "LOGOUT")
        End Using
    End Sub

    Private Shared Sub ImapCommand(s As Stream, r As StreamReader, sTag As String, sCommand As String, Optional literal As Byte() = Nothing)
        ' Each command is its tag, a space and the command text, ended by CRLF.
        Dim line As Byte() = Encoding.ASCII.GetBytes(sTag & " " & sCommand & vbCrLf)
        s.Write(line, 0, line.Length)
        If literal IsNot Nothing Then
            s.Write(literal, 0, literal.Length)
            ' The CRLF after the literal ends the APPEND command.
            s.Write({13, 10}, 0, 2)
        End If
        Dim sReply As String
        ' Untagged lines are skipped until the line that carries this command's tag, or until the
        ' stream ends.
        Do
            sReply = r.ReadLine()
        Loop Until sReply Is Nothing OrElse sReply.StartsWith(sTag & " ")
        ' A missing reply or anything other than a tagged OK fails, and the message names the
        ' command word and the reply.
        Assert.True(sReply IsNot Nothing AndAlso sReply.StartsWith(sTag & " OK"), "IMAP " & sCommand.Split(" "c)(0) & ": " & sReply)
    End Sub

    ''' <summary>This test's messages in a folder, listed as TaskLauncher lists them.</summary>
    Private Function ImapList(sFolder As String, bOnlyUnread As Boolean) As List(Of ITaskProc.CMessageData)
        ' The listing is limited to subjects containing the tag and to arrivals from yesterday up
        ' to two days ahead, so messages from other runs are left out.
        Dim dx As New ITaskProc.IMAP_MessagesList_DataExchange With {.sImapSrv = Host, .nServerPort = ImapPort, .sUserName = User, .sPassword = Pass,
            .sImapStartFolder = sFolder, .bOnlyUnreadMessages = bOnlyUnread, .sSubjectContains = m_tag,
            .arrivedSince = Date.Today.AddDays(-1), .arrivedBefore = Date.Today.AddDays(2)}
        Assert.Equal(RC.Ok, m_tp.GetIMAPMessagesList(dx))
        Return dx.messagesList
    End Function

    ''' <summary>
    ''' Each dictionary entry becomes one action on one message; a move gets "Archive" as its target
    ''' and every other action gets an empty string.
    ''' </summary>
    Private Function ImapActions(acts As Dictionary(Of String, ITaskProc.EMessageAction), Optional sFolder As String = "INBOX") As RC
        Dim dx As New ITaskProc.IMAP_MessagesActions_DataExchange With {.sImapSrv = Host, .nServerPort = ImapPort, .sUserName = User, .sPassword = Pass,
            .sImapStartFolder = sFolder}
        For Each a In acts
            dx.msgsActions.Add(New ITaskProc.CMessageAction With {.sUniqueID = a.Key,
                .acts = New Dictionary(Of ITaskProc.EMessageAction, String) From {{a.Value, If(a.Value = ITaskProc.EMessageAction.eMoveToServersFolder, "Archive", "")}}})
        Next
        ' The result is returned without an assert, so callers can also check for failure codes.
        Return m_tp.DoIMAPMessageActions(dx)
    End Function

    Private Function Pop3List() As List(Of ITaskProc.CMessageData)
        ' The filter covers arrivals from a day ago to one minute ahead and subjects containing
        ' the tag.
        Dim dx As New ITaskProc.POP3_MessageInfoList_DataExchange With {.sHostName = Host, .nServerPort = Pop3Port, .sUserName = User, .sPassword = Pass,
            .filters = New ITaskProc.MailInputFilters With {.arrivedSince = Date.Now.AddDays(-1), .arrivedBefore = Date.Now.AddMinutes(1), .subject = m_tag}}
        Assert.Equal(RC.Ok, m_tp.GetPOP3MessageInfoList(dx))
        Return dx.messageInfoList
    End Function

    Private Shared Function SmtpExchange(sPassword As String) As ITaskProc.SMTP_SendMessages_DataExchange
        ' Plain SMTP with LOGIN authentication; only the password varies, so the wrong-password
        ' test can reuse this.
        Return New ITaskProc.SMTP_SendMessages_DataExchange With {.sServerName = Host, .nServerPort = SmtpPort, .ssl = ITaskProc.SslMode.None,
            .authentication = ITaskProc.ESmtpAuthentication.Login, .sUserName = User, .sPassword = sPassword}
    End Function

    Private Shared Function UploadItems(files As List(Of String), sRemote As String) As List(Of ITaskProc.CFTPUploadItem)
        ' Each file's full path is used as its own local mask, so every file becomes one
        ' non-recursive upload item into the remote folder, with overwrite set.
        Return files.Select(Function(f) New ITaskProc.CFTPUploadItem With {.sMaskToFindLocalItems = f, .sDirOnServer = sRemote,
            .nOverwriteExistingFile = ITaskProc.ExistingFileActions.Overwrite, .nTraversalMode = ITaskProc.ETraversalMode.NonRecursive}).ToList()
    End Function

    Private Shared Function DownloadItems(listed As List(Of ITaskProc.CFTPItemData), sRemote As String) As List(Of ITaskProc.CFTPItem)
        ' The remote folder and the listed name are joined with "/" to form each download mask.
        Return listed.Select(Function(i) New ITaskProc.CFTPItem With {.sMaskToFindItems = sRemote & "/" & i.sName,
            .nTraversalMode = ITaskProc.ETraversalMode.NonRecursive}).ToList()
    End Function

    ''' <summary>The listing holds exactly the uploaded files, as files of their sizes.</summary>
    Private Shared Sub AssertListed(listed As List(Of ITaskProc.CFTPItemData), files As List(Of String))
        ' Both name lists are sorted before comparing, so the order of the listing does not
        ' matter.
        Assert.Equal(files.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(s) s), listed.Select(Function(i) i.sName).OrderBy(Function(s) s))
        For Each i In listed
            Assert.Equal(ITaskProc.EFTPItemType.isFile, i.nType)
            ' Single matches the listed name to its source, so a listed name with no source file
            ' fails here.
            Assert.Equal(New FileInfo(files.Single(Function(f) Path.GetFileName(f) = i.sName)).Length, i.nLength)
        Next
    End Sub

    Private Function Extract(sFile As String, helper As ITaskProc.EHelperID) As List(Of ITaskProc.CFileData)
        ' A new output folder for each call keeps the results of several extractions in one test
        ' apart; the include and exclude mask sets are left empty.
        Dim dx As New ITaskProc.Extract_DataExchange(Nothing) With {.sFile = sFile, .helperID = helper, .sOutFolder = NewFolder("out-" & Guid.NewGuid().ToString("N")),
            .saAttachmentFilesIncludeMasks = New HashSet(Of String), .saAttachmentFilesExcludeMasks = New HashSet(Of String)}
        dx.mw.srcFilepath = sFile
        ' The output name template is set on the exchange's mw object, together with the source
        ' path.
        dx.mw.outFileNameTemplate = "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}"
        Assert.Equal(RC.Ok, m_tp.ExtractEmbeddedFiles(dx))
        Return dx.saExtractedFilesList
    End Function

    ''' <summary>The output files are the source files: same names and same bytes.</summary>
    Private Shared Sub AssertExtracted(outFiles As List(Of ITaskProc.CFileData), files As List(Of String))
        ' Names are compared as sorted lists, so an extra, missing or renamed output fails
        ' whatever the output order.
        Assert.Equal(files.Select(Function(f) Path.GetFileName(f)).OrderBy(Function(s) s), outFiles.Select(Function(o) Path.GetFileName(o.m_sFileName)).OrderBy(Function(s) s))
        For Each o In outFiles
            ' Each output is matched to its source by file name and must be the same byte for
            ' byte.
            Assert.Equal(File.ReadAllBytes(files.Single(Function(f) Path.GetFileName(f) = Path.GetFileName(o.m_sFileName))), File.ReadAllBytes(o.m_sFileName))
        Next
    End Sub

#End Region

End Class
