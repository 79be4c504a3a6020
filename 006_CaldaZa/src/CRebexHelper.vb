' Wraps the Rebex mail library to open a mail file and run one of four tasks on it: conversion,
' listing its attachments and linked resources, extracting them to a folder, or reading sender,
' recipient, subject and date metadata. Each public entry point stores the loading settings and
' hands ProcessFile a delegate. ProcessFile sets the license, fetches a secondary converter
' through the CDIHelper, loads the message, runs the delegate and then drops the message. PDF, XPS
' and DOCX output is produced by writing an intermediate MHT file to the helper folder and handing
' it to that converter, with header text passed along in the exchange object; MSG output is saved
' directly. Results flow back through the dataExchange objects, and failures are logged and
' reported as Utils.RC codes.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading

Imports FCUtils

''' <summary>
''' Each public call overwrites m_LoadingSettings and m_WordHelper, and later steps read them back,
''' so calls on one instance must not overlap.
''' </summary>
Public Class CRebexHelper
  Implements IDisposable

  Private m_sLogFilePath As String = Nothing ' Fully qualified name of log file (if present)
  ''' <summary>
  ''' Becomes True after the first SetLicense call, so the key is assigned once per instance.
  ''' </summary>
  Private m_bInitialized As Boolean = False ' Current license state
  ''' <summary>
  ''' Holds intermediate files: the MHT copy built for conversion and the probe copies saved by
  ''' GetDisplayFileName.
  ''' </summary>
  Private m_sHelperFolder As String = Nothing ' path to foldern to save temporary files
  ''' <summary>
  ''' Late-bound converter that ProcessFile fetches from m_cdiHelper using the RebexMHT2PDFHelperId
  ''' setting; ExportMessage calls its ConvertFile on the MHT file.
  ''' </summary>
  Private m_WordHelper As Object = Nothing
  ''' <summary>
  ''' Every public entry point replaces this before ProcessFile runs, because ProcessFile,
  ''' ReadMessageHeader and ExportMessage all read settings from it.
  ''' </summary>
  Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
  ''' <summary>
  ''' May be Nothing; ProcessFile's null-conditional call then leaves m_WordHelper as Nothing.
  ''' </summary>
  Private m_cdiHelper As CDIHelper = Nothing ' reference to the another helper to convert attached/embedded files

  ''' <summary>
  ''' Shared by all instances; SetLicense copies it into Rebex.Licensing.Key on each instance's
  ''' first task.
  ''' </summary>
  Public Shared m_sLicenseKey = "YOUR_REBEX_LICENSE_KEY"

  Private Sub SetLicense()
    If Not m_bInitialized Then
      ' Set license key
      Rebex.Licensing.Key = m_sLicenseKey
    End If
    m_bInitialized = True
  End Sub

  ''' <summary>
  ''' Only stores its arguments; the license, settings and converter are all set up later, when a
  ''' task method runs.
  ''' </summary>
  Public Sub New(ByVal sHelperFolder As String, ByVal sLogFilePath As String, ByVal cdi As CDIHelper)
    m_sLogFilePath = sLogFilePath
    m_sHelperFolder = sHelperFolder    ' path to foldern to save temporary files
    m_cdiHelper = cdi
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
  End Sub

  ''' <summary>
  ''' Clears the caller's variable, which is why the parameter is ByRef, then forces a collection
  ''' and finalizer pass so the message's resources are released; any exception here is swallowed.
  ''' </summary>
  Private Sub CloseDoc(ByRef rebexMailDoc As Rebex.Mail.MailMessage)
    Try
      rebexMailDoc = Nothing

      GC.Collect()
      GC.WaitForPendingFinalizers()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Loads the whole message into a new MailMessage returned through the ByRef argument. On any
  ''' load error it logs and returns BadOpen, and ProcessFile then marks the task as one another
  ''' helper may try.
  ''' </summary>
  Private Function OpenFile(ByVal sFile As String, ByRef rebexMailDoc As Rebex.Mail.MailMessage) As Utils.RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper.OpenFile() entry")
    Try
      rebexMailDoc = New Rebex.Mail.MailMessage()

      rebexMailDoc.Load(sFile)
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
      Return Utils.RC.BadOpen ' This error isn't continuable - need another handler to open the file
    End Try

    Return Utils.RC.Ok
  End Function

  ''' <summary>
  ''' Rebuilds the list from scratch. Attachments come first, named by GetDisplayFileName, which may
  ''' add an extension; linked resources follow under their raw FileName. Nameless entries are
  ''' skipped. An exception keeps the entries added so far and returns BadFileList.
  ''' </summary>
  Private Function GetEmbeddedFilesList(ByRef rebexMailDoc As Rebex.Mail.MailMessage, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
    Dim rc As Utils.RC = Utils.RC.BadFileList

    dataExchange.saEmbeddedFilesList.Clear()

    Try
      For Each attFile As Rebex.Mail.Attachment In rebexMailDoc.Attachments
        Dim sFileName As String = GetDisplayFileName(attFile)
        If String.IsNullOrEmpty(sFileName) = False Then
          dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sFileName,
                                                                      attFile.GetContentLength,
                                                                      Nothing,
                                                                      dataExchange.mw.Clone,
                                                                      0,
                                                                      DateTime.MinValue))
        End If
      Next

      For Each rcFile As Rebex.Mail.LinkedResource In rebexMailDoc.Resources
        Dim sFileName As String = rcFile.FileName
        If String.IsNullOrEmpty(sFileName) = False Then
          dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sFileName,
                                                                      rcFile.GetContentLength,
                                                                      Nothing,
                                                                      dataExchange.mw.Clone,
                                                                      0,
                                                                      DateTime.MinValue))
        End If
      Next

      Return Utils.RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.GetEmbeddedFilesList('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
    End Try

    Return rc
  End Function

  ''' <summary>
  ''' Escapes the five HTML-special characters and writes characters 160 to 255 as decimal entities,
  ''' leaving all others as they are; "a&lt;é" becomes "a&amp;lt;&amp;#233;". A Nothing input
  ''' returns Nothing.
  ''' </summary>
  Private Function HtmlEncode(ByVal s As String) As String
    If IsNothing(s) Then
      Return Nothing
    End If

    ' The initial capacity allows about 20% growth plus 4, so a 10-character input reserves 16
    ' characters.
    Dim sb As New System.Text.StringBuilder(Convert.ToInt32((s.Length * 1.2) + 4))
    For Each c As Char In s
      Select Case c
        Case "<"c : sb.Append("&lt;")
        Case ">"c : sb.Append("&gt;")
        Case """"c : sb.Append("&quot;")
        Case "'"c : sb.Append("&#39;")
        Case "&"c : sb.Append("&amp;")
        Case Else
          If (c >= Convert.ToChar(160) And c < Convert.ToChar(256)) Then
            sb.Append("&#")
            sb.Append(Convert.ToInt16(c).ToString(Globalization.CultureInfo.InvariantCulture))
            sb.Append(";")
          Else
            sb.Append(c)
          End If
      End Select
    Next

    Return sb.ToString
  End Function

  ''' <summary>
  ''' Save mail message as MHT-file
  ''' </summary>
  ''' <param name="rebexMailDoc">Mail message object</param>
  ''' <param name="sMHTFile">Full path/filename into which the message will be saved</param>
  Private Function SaveMesssageAsMHT(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByVal sMHTFile As String) As Utils.RC
    Try
      ' Works on a clone, so the caller's message keeps its attachments and headers for
      ' ReadMessageHeader, which runs afterwards.
      Dim doc As Rebex.Mail.MailMessage = rebexMailDoc.Clone()

      If doc.IsSigned Then
        doc.RemoveSignature()
      End If

      ' A message that can't be decrypted stops here with NeedsPassword, before anything is
      ' written.
      If doc.IsEncrypted AndAlso doc.CanDecrypt = False Then
        Return Utils.RC.NeedsPassword
      ElseIf doc.IsEncrypted Then
        doc.Decrypt()
      End If

      ' Attachments are dropped so that only the body and its linked resources reach the MHT;
      ' attachment names still reach the output through the header text.
      While (doc.Attachments.Count > 0)
        doc.Attachments.RemoveAt(0)
      End While

      ' A text-only message gets an HTML body that wraps the encoded text in pre tags, which keeps
      ' its line breaks and spacing.
      If doc.HasBodyHtml = False AndAlso doc.HasBodyText Then
        doc.BodyHtml = "<pre>" & HtmlEncode(doc.BodyText) & "</pre>"
      End If

      Dim n As Integer = 0
      ' Only text/html views are kept. n advances only when a view is kept, because RemoveAt
      ' shifts the next view into slot n. For views [text/plain, text/html], the first pass
      ' removes the plain view and the second keeps the HTML view at index 0.
      While n <= doc.AlternateViews.Count - 1
        If doc.AlternateViews(n).ContentType.MediaType = "text/html" Then
          n = n + 1
        Else
          doc.AlternateViews.RemoveAt(n)
        End If
      End While

      ' If no HTML view is left, a one-space HTML body is set so the saved file still has an HTML
      ' part for the converter.
      If doc.AlternateViews.Count = 0 Then
        doc.BodyHtml = " " ' Add fake buit nessessary HTML body
      End If

      ' Clearing the headers keeps sender and routing lines out of the MHT body; ReadMessageHeader
      ' supplies them separately from the original message.
      doc.Headers.Clear()

      ' Save message to MHT-file
      doc.Save(sMHTFile)
      Return Utils.RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.SaveMesssageAsPDF('" & sMHTFile & "') throws an exception: '" & ex.Message & "'")
    End Try

    ' Any exception, including a failed decrypt or save, ends up here as IncompatibleAppVersion
    ' after logging.
    Return Utils.RC.IncompatibleAppVersion
  End Function

  ''' <summary>
  ''' Relies on late binding: item must expose Count and Item(i). The items are joined with "; " and
  ''' no trailing separator, so two items give "a; b". Nothing or an empty collection gives an empty
  ''' string.
  ''' </summary>
  Public Function MsgItem2String(ByRef item As Object) As String
    Dim s As String = ""

    If IsNothing(item) = False Then
      Dim nMsgItems As Object = item.Count

      For i As Object = 0 To nMsgItems - 1
        s += item.Item(i).ToString
        If i < nMsgItems - 1 Then
          s += "; "
        End If
      Next
    End If

    Return s
  End Function

  ''' <summary>
  ''' Read header from mail document
  ''' </summary>
  ''' <param name="rebexMailDoc">Mail message object</param>
  ''' <param name="sHeaderText">OUT Header text</param>
  ''' <returns>Completion code</returns>
  Private Function ReadMessageHeader(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByRef sHeaderText As String) As Utils.RC
    ' Lines are added in a fixed order (From, Sent, To, Cc, Bcc, Subject, Attachments), each
    ' ending in CRLF and each left out when its value is empty.
    sHeaderText = ""

    Try
      Dim sFromAddress As String = MsgItem2String(rebexMailDoc.From)
      If sFromAddress.Length > 0 Then
        sHeaderText += "From: " & sFromAddress & vbCrLf
      End If

      If IsNothing(rebexMailDoc.Date) = False Then
        ' The date is converted to local time and formatted as long date plus short time under the
        ' culture named by MSG.DateCulture, when that setting is present. The thread culture is
        ' restored right away so later formatting on this thread is unaffected.
        Dim dtSent As DateTime = rebexMailDoc.Date.LocalTime
        Dim oldCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Dim sDateCulture As String = m_LoadingSettings.GetValue("MSG.DateCulture")
        If String.IsNullOrEmpty(sDateCulture) = False Then
          Thread.CurrentThread.CurrentCulture = New CultureInfo(sDateCulture)
        End If
        Dim sSent As String = dtSent.ToLongDateString() & ", " & dtSent.ToShortTimeString()
        Thread.CurrentThread.CurrentCulture = oldCulture
        If sSent.Length > 0 Then
          sHeaderText += "Sent: " & sSent & vbCrLf
        End If
      End If

      Dim sToAddress As String = MsgItem2String(rebexMailDoc.To)
      If sToAddress.Length > 0 Then
        sHeaderText += "To: " & sToAddress & vbCrLf
      End If

      Dim sCcAddress As String = MsgItem2String(rebexMailDoc.CC)
      If sCcAddress.Length > 0 Then
        sHeaderText += "Cc: " & sCcAddress & vbCrLf
      End If

      Dim sBccAddress As String = MsgItem2String(rebexMailDoc.Bcc)
      If sBccAddress.Length > 0 Then
        sHeaderText += "Bcc: " & sBccAddress & vbCrLf
      End If

      If IsNothing(rebexMailDoc.Subject) = False AndAlso rebexMailDoc.Subject.Length > 0 Then
        sHeaderText += "Subject: " & rebexMailDoc.Subject & vbCrLf
      End If

      ' Attachment display names share one line, separated by "; ", so three files give
      ' "Attachments: a; b; c" followed by CRLF.
      Dim nFilesCount As Integer = rebexMailDoc.Attachments.Count
      If nFilesCount > 0 Then
        sHeaderText += "Attachments: "
      End If
      For i As Integer = 0 To nFilesCount - 1
        Dim attFile As Rebex.Mail.Attachment = rebexMailDoc.Attachments(i)
        sHeaderText += attFile.DisplayName
        If i < nFilesCount - 1 Then
          sHeaderText += "; "
        Else
          sHeaderText += vbCrLf
        End If
      Next
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.ReadMessageHeader() throws an exception: '" & ex.Message & "'")
      Return Utils.RC.BadOpen ' This error is continuable - need to try to view file
    End Try

    Return Utils.RC.Ok
  End Function

  ''' <summary>
  ''' Export MSG-file into any format which supports Report Print function
  ''' </summary>
  ''' <param name="rebexMailDoc">Mail message object</param>
  ''' <param name="dataExchange">Conversion task specification</param>
  ''' <returns>Completion code</returns>
  Private Function ExportMessage(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByVal dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper.ExportMessage() entry")

    If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
      Return Utils.RC.InvalidConversion 'This error is unrecoverable - incorrect/unsupported task
    End If

    ' The intermediate file is named after the source file plus .mht, placed in the helper folder
    ' and passed through CreateUnicueFileName with the maximum path length.
    Dim sMHTFile As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".mht")
    sMHTFile = CFileTools.CreateUnicueFileName(sMHTFile, False, CFileTools.m_nMaxPathLen)
    CLogging.SpannedMsgToLog(m_sLogFilePath, "sMHTFile = " & sMHTFile)

    ' Save message to MHT-file
    Dim rc As Utils.RC = SaveMesssageAsMHT(rebexMailDoc, sMHTFile)
    If rc <> Utils.RC.Ok Then
      Return rc
    End If
    ' Copy dataExchange to exchangeData and update input file name
    Dim exchangeData As New ITaskProc.Convert_DataExchange(dataExchange)
    ' The copy takes the MHT path as its input while the caller's dataExchange keeps the mail
    ' path; only the output list is copied back below.
    exchangeData.sFile = sMHTFile
    ' Read message header into exchangeData._sMessageHeader
    rc = ReadMessageHeader(rebexMailDoc, exchangeData._sMessageHeader)
    If rc <> Utils.RC.Ok Then
      Return rc
    End If
    ' Read page size from settings
    Dim pageSize As ITaskProc.CPageSize = m_LoadingSettings.GetValue("PDF.FromMailPageSize")
    ' Set page size from settings if not specified in dataExchange.saSaveSettings
    exchangeData.SaveSettings.pageCreationWidth = If(exchangeData.SaveSettings.pageCreationWidth > 0,
      exchangeData.SaveSettings.pageCreationWidth, pageSize.width)
    ' A positive page width or height from the task is kept; zero or less takes the value from the
    ' PDF.FromMailPageSize setting. So width 0 with height 842 uses the setting's width and keeps
    ' 842.
    exchangeData.SaveSettings.pageCreationHeight = If(exchangeData.SaveSettings.pageCreationHeight > 0,
      exchangeData.SaveSettings.pageCreationHeight, pageSize.height)
    ' Convert MHT-file with the selected helper
    rc = m_WordHelper.ConvertFile(exchangeData, m_LoadingSettings)
    ' The call on m_WordHelper is late-bound. If ProcessFile found no helper, it throws, and
    ' ConvertFileInternal reports IncompatibleAppVersion.
    If rc <> Utils.RC.Ok Then
      Return rc
    End If

    ' The results were recorded on the copy, so each entry is copied into the caller's list as a
    ' new CFileData.
    For Each fd As ITaskProc.CFileData In exchangeData.saOutFilesList
      dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(fd))
    Next

    Return rc
  End Function

  ''' <summary>
  ''' Save mail message as MSG-file
  ''' </summary>
  ''' <param name="rebexMailDoc">Mail message object</param>
  ''' <param name="dataExchange">Conversion task specification</param>
  ''' <returns>Completion code</returns>
  Private Function SaveMesssageAsMSG(ByVal rebexMailDoc As Rebex.Mail.MailMessage, ByVal dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
    ' Check if destination file format is defined
    If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
      Return Utils.RC.InvalidConversion 'This error is unrecoverable - incorrect/unsupported task
    End If
    ' The .msg file goes to the output folder under the source file's name. The same extension
    ' check as in ExportMessage runs first, even though this output format is fixed.
    Dim sOutFileName As String = CFileTools.CombinePath(dataExchange.SaveSettings.sOutFolder, CFileTools.GetFileName(dataExchange.sFile) & ".msg")
    sOutFileName = CFileTools.CreateUnicueFileName(sOutFileName, False, CFileTools.m_nMaxPathLen)

    ' The list entry records the saved file's length as read back from disk.
    Try
      ' Save message to MSG-file
      rebexMailDoc.Save(sOutFileName, Rebex.Mail.MailFormat.OutlookMsg)
      ' Add file to list of output files
      dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFileName, CFileTools.GetFileLength(sOutFileName), DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

      Return Utils.RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.SaveMesssageAsMSG('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
    End Try

    Return Utils.RC.IncompatibleAppVersion
  End Function

  ''' <summary>
  ''' Get display file name with extention for attached file
  ''' </summary>
  ''' <param name="attFile">Attached file</param>
  ''' <returns>Display name for attached file or empty string or Nothing if fails</returns>
  Private Function GetDisplayFileName(ByVal attFile As Rebex.Mail.Attachment) As String
    ' A null attachment returns Nothing, and an empty display name is returned unchanged; callers
    ' treat both as "skip this file".
    If IsNothing(attFile) Then
      Return Nothing
    End If

    Dim sFileName As String = attFile.DisplayName
    If String.IsNullOrEmpty(sFileName) Then
      Return sFileName
    End If

    ' If the file has no extension try to add extension based on content
    Dim sFileExt As String = CFileTools.GetFileExt(sFileName)
    ' Only a name without an extension is changed. The media type image/png maps straight to .png;
    ' any other type falls through to content detection.
    If String.IsNullOrEmpty(sFileExt) Then
      If (String.IsNullOrEmpty(attFile.MediaType) = False) Then
        Select Case attFile.MediaType.ToLower()
          Case "image/png" : sFileExt = ".png"
        End Select
      End If

      If String.IsNullOrEmpty(sFileExt) Then
        ' For detection, the attachment is saved under a cleaned name in the helper folder and its
        ' detected file type supplies the extension. If detection fails, sFileExt stays empty and
        ' the name comes back unchanged.
        Dim sTmpName As String = CFileTools.CombinePath(m_sHelperFolder, CFileTools.ClearFileName(sFileName))
        sTmpName = CFileTools.CreateUnicueFileName(sTmpName, False, CFileTools.m_nMaxPathLen)
        attFile.Save(sTmpName)

        Dim ft As Utils.FileType = Utils.FileType.Unknown
        If CHelperBase.m_FileInfo.GetFileType(sTmpName, ft, True) = Utils.RC.Ok Then
          sFileExt = "." & CHelperBase.m_FileInfo.GetFileExtensionByType(ft, "ext")
        End If
      End If

      sFileName &= sFileExt
    End If

    Return sFileName
  End Function

  ''' <summary>
  ''' Extract attached file from message
  ''' </summary>
  ''' <param name="attFile">Attached file object</param>
  ''' <param name="dataExchange">Task specification</param>
  Private Function ExtractAttachedFile(ByVal attFile As Rebex.Mail.Attachment, 'Embedded file object
                                       ByVal dataExchange As ITaskProc.Extract_DataExchange) As Boolean
    ' Returns True only when the attachment passed the masks and was saved; ExtractEmbeddedFiles
    ' ignores the result.
    If IsNothing(attFile) Then
      Return False
    End If

    Dim sFileName As String = GetDisplayFileName(attFile)
    If String.IsNullOrEmpty(sFileName) Then
      Return False
    End If

    ' Masks are tested against the display name, which may already carry an extension from
    ' GetDisplayFileName, so an extensionless PNG attachment named "logo" is matched as
    ' "logo.png".
    If CCommon.CheckFileByMasks(sFileName, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
      ' The final name comes from dataExchange.mw.GetExtractedFilename, given the source path and
      ' the cleaned name, and is then combined with the output folder and passed through
      ' CreateUnicueFileName.
      sFileName = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, CFileTools.ClearFileName(sFileName))

      Dim sTmp As String = CFileTools.CombinePath(dataExchange.sOutFolder, sFileName)
      Dim sUniqueFileName As String = CFileTools.CreateUnicueFileName(sTmp, False, CFileTools.m_nMaxPathLen)
      CLogging.SpannedMsgToLog(m_sLogFilePath, "sFileName = " & sUniqueFileName)

      ' Save file to folder
      attFile.Save(sUniqueFileName)
      dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sUniqueFileName,
                                          attFile.GetContentLength, Nothing,
                                          dataExchange.mw.Clone, 0, DateTime.MinValue))
      Return True
    End If

    Return False
  End Function

  ''' <summary>
  ''' Extract embedded file from message
  ''' </summary>
  ''' <param name="rcFile">Embedded file object</param>
  ''' <param name="dataExchange">Task specification</param>
  Private Function ExtractRCFile(ByVal rcFile As Rebex.Mail.LinkedResource, 'Embedded file object
                                       ByVal dataExchange As ITaskProc.Extract_DataExchange) As Boolean
    If IsNothing(rcFile) Then
      Return False
    End If

    ' Resources are matched by their raw FileName, without the extension inference used for
    ' attachments.
    Dim sFileName As String = rcFile.FileName
    If String.IsNullOrEmpty(sFileName) Then
      Return False
    End If

    ' Linked resources always have *.png, *.jpg, *.jpeg and *.gif added to the caller's exclude
    ' masks; the HashSet drops any of these the caller already lists.
    Dim saFilesExcludeMasks As New HashSet(Of String) From {"*.png", "*.jpg", "*.jpeg", "*.gif"}
    If IsNothing(dataExchange.saAttachmentFilesExcludeMasks) = False Then
      For Each sMask As String In dataExchange.saAttachmentFilesExcludeMasks
        saFilesExcludeMasks.Add(sMask)
      Next
    End If
    If CCommon.CheckFileByMasks(sFileName, dataExchange.saAttachmentFilesIncludeMasks, saFilesExcludeMasks) Then
      sFileName = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, CFileTools.ClearFileName(sFileName))

      Dim sTmp As String = CFileTools.CombinePath(dataExchange.sOutFolder, sFileName)
      Dim sUniqueFileName As String = CFileTools.CreateUnicueFileName(sTmp, False, CFileTools.m_nMaxPathLen)
      CLogging.SpannedMsgToLog(m_sLogFilePath, "sFileName = " & sUniqueFileName)

      ' Save file to folder
      rcFile.Save(sUniqueFileName)
      dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sUniqueFileName,
                                          rcFile.GetContentLength, Nothing,
                                          dataExchange.mw.Clone, 0, DateTime.MinValue))
      Return True
    End If

    Return False
  End Function


  Private Function ExtractEmbeddedFiles(ByRef rebexMailDoc As Rebex.Mail.MailMessage,
                                        ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper.ExtractEmbeddedFiles() entry")
    ' Per-file results are ignored. An exception from any file ends both loops and returns
    ' IncompatibleAppVersion, and files already saved stay in saExtractedFilesList.
    Try
      For Each attachedFile As Rebex.Mail.Attachment In rebexMailDoc.Attachments
        ExtractAttachedFile(attachedFile, dataExchange)
      Next
      For Each rcFile As Rebex.Mail.LinkedResource In rebexMailDoc.Resources
        ExtractRCFile(rcFile, dataExchange)
      Next
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.ExtractEmbeddedFiles('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      Return Utils.RC.IncompatibleAppVersion
    End Try

    Return Utils.RC.Ok
  End Function

  ''' <summary>
  ''' Internal wrap function for ConvertFile function of helper
  ''' </summary>
  ''' <param name="rebexMailDoc">Mail message object</param>
  ''' <param name="dataExchange">OUT Specification of task and returned information about result on exit</param>
  ''' <returns>Completion code</returns>
  Private Function ConvertFileInternal(ByRef rebexMailDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
    ' A missing output folder is rejected as CantCreateFolder before any work on the message.
    If IsNothing(dataExchange.SaveSettings.sOutFolder) Then
      Return Utils.RC.CantCreateFolder
    End If

    Dim rc As Utils.RC = Utils.RC.BadFileList

    Try
      ' Dispatch compares the exact runtime type of SaveSettings. PDF, XPS and DOCX go through the
      ' MHT export, MSG is saved directly, and any other type, subclasses included, yields
      ' InvalidConversion.
      Select Case dataExchange.SaveSettings.GetType()
        Case GetType(ITaskProc.CPDFSaveSettings), GetType(ITaskProc.CXPSSaveSettings), GetType(ITaskProc.CDOCXSaveSettings)
          rc = ExportMessage(rebexMailDoc, dataExchange)
        Case GetType(ITaskProc.CMSGSaveSettings)
          rc = SaveMesssageAsMSG(rebexMailDoc, dataExchange)
        Case Else
          rc = Utils.RC.InvalidConversion
      End Select
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      rc = Utils.RC.IncompatibleAppVersion ' This error is continuable - need to try to view file
    End Try

    Return rc
  End Function

  ''' <summary>
  ''' Wrap function for X function of helper
  ''' </summary>
  ''' <param name="dataExchange">OUT Specification of task and returned information about result on exit</param>
  ''' <param name="fpf">External/internal function of helper</param>
  ''' <returns>Completion code</returns>
  Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange,
                              fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
    ' The license is set before the library loads the file, and the helper id is read from
    ' settings that the public caller has just stored.
    SetLicense()

    Dim sHelperID = m_LoadingSettings.GetValue("RebexMHT2PDFHelperId")
    ' m_WordHelper is fetched again for every task, including those that never convert.
    m_WordHelper = m_cdiHelper?.GetHelper(sHelperID)

    ' Load document
    Dim rc As Utils.RC = Utils.RC.BadFileList
    Dim rebexMailDoc As Rebex.Mail.MailMessage = Nothing
    rc = OpenFile(dataExchange.sFile, rebexMailDoc)
    If rc <> Utils.RC.Ok Then
      ' Only an open failure marks the task as one another helper may retry; results from fpf are
      ' returned unchanged.
      dataExchange.bCanTryAnotherHelper = True
      Return rc
    End If

    rc = fpf(rebexMailDoc, dataExchange)

    ' Close rebexMailDoc
    CloseDoc(rebexMailDoc)

    Return rc
  End Function

  ''' <summary>
  ''' Convert file procedure - wrap ConvertFileInternal() procedure
  ''' </summary>
  ''' <param name="dataExchange">OUT Specification of task and returned information about result on exit</param>
  ''' <param name="ls">Loading settings</param>
  ''' <returns>Completion code</returns>
  Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange,
                              ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
    ' The settings must be stored before ProcessFile runs, because every later step reads them
    ' from the field.
    m_LoadingSettings = ls
    Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
  End Function

  ''' <summary>
  ''' Get list of embedded files
  ''' </summary>
  ''' <param name="dataExchange">OUT Specification of task and returned list of files</param>
  ''' <param name="ls">Loading settings</param>
  ''' <returns>Completion code</returns>
  Public Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
    m_LoadingSettings = ls
    ' AddressOf picks the private GetEmbeddedFilesList overload, the one that takes the loaded
    ' message and fits the delegate.
    Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesList)
  End Function

  ''' <summary>
  ''' Extract embedded files - wrap ExtractEmbededFiles() procedure
  ''' </summary>
  ''' <param name="dataExchange">OUT Specification of task and returned information about result on exit</param>
  ''' <param name="ls">Loading settings</param>
  ''' <returns>Completion code</returns>
  Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
    m_LoadingSettings = ls
    ' AddressOf resolves to the private overload that takes the loaded message, not to this public
    ' method.
    Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFiles)
  End Function

  ''' <summary>
  ''' Fill metadata information
  ''' </summary>
  ''' <param name="rebexMailDoc">Mail message object</param>
  ''' <param name="dataExchange">OUT Specification of task and returned information about result on exit</param>
  ''' <returns>Completion code</returns>
  ''' <remarks>Do not change the order or value of the elements of drgPropValue or drgPropGroup arrays</remarks>
  Private Function GetFileMetadataInternal(ByRef rebexMailDoc As Rebex.Mail.MailMessage,
                                           ByRef dataExchange As ITaskProc.GetInfo_DataExchange
                                          ) As Utils.RC
    CLogging.SpannedMsgToLog(m_sLogFilePath, "CRebexHelper.GetMessageFileInfoInternal() entry")

    If IsNothing(rebexMailDoc) Then
      Return Utils.RC.GetEMailFailed ' This error is continuable - need to try to view file
    End If

    Dim sDateTime As String = Nothing
    Dim sFromAddress As String = Nothing
    Dim sFromName As String = Nothing
    Dim sToAddress As String = Nothing
    Dim sToName As String = Nothing
    Dim sSubject As String = Nothing

    ' Addresses and display names are collected into parallel strings joined by "; ", and the
    ' trailing separator is trimmed, so "a@x; b@y; " becomes "a@x; b@y". With no addresses the
    ' strings stay Nothing. TrimEnd also strips semicolons or spaces at the end of the last real
    ' value.
    For Each objAddress As Rebex.Mime.Headers.MailAddress In rebexMailDoc.From
      sFromAddress &= objAddress.Address & "; "
      sFromName &= objAddress.DisplayName & "; "
    Next
    sFromAddress = sFromAddress?.TrimEnd(";"c, " "c)
    sFromName = sFromName?.TrimEnd(";"c, " "c)

    For Each objAddress As Rebex.Mime.Headers.MailAddress In rebexMailDoc.To
      sToAddress &= objAddress.Address & "; "
      sToName &= objAddress.DisplayName & "; "
    Next
    sToAddress = sToAddress?.TrimEnd(";"c, " "c)
    sToName = sToName?.TrimEnd(";"c, " "c)

    sSubject = rebexMailDoc.Subject

    ' Headers are late-bound and scanned in message order. The first match wins: either
    ' X-Outlook-MessageDeliveryDate, when its raw text parses, or Date. The UTC time is stored as
    ' the text of its ToBinary value. A header that throws is logged and the scan goes on.
    For Each prop As Object In rebexMailDoc.Headers
      Try
        Dim dt As DateTime
        If String.Compare(prop.Name, "X-Outlook-MessageDeliveryDate", True) = 0 AndAlso
            DateTime.TryParse(prop.Raw, dt) Then 'Mon, 8 May 2017 10:34:49 +0300
          sDateTime = dt.ToUniversalTime.ToBinary.ToString
          Exit For
        ElseIf String.Compare(prop.Name, "Date", True) = 0 Then 'Mon, 8 May 2017 07:34:49 UT
          sDateTime = CDate(prop.Value.UniversalTime).ToBinary().ToString()
          Exit For
        End If
      Catch ex As Exception
        CLogging.ErrorMsgToLog(m_sLogFilePath, "CRebexHelper.GetFileMetadataInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
      End Try
    Next

    ' Fill metadata
    dataExchange.metadataList = New List(Of ITaskProc.FileMetadataBase) From
        {
          New ITaskProc.FileMetadataMSG() With
          {
            .info = New Dictionary(Of String, String) From
            {
              {"MSG.MessageDeliveryTime", sDateTime}, {"MSG.FromAddress", sFromAddress},
              {"MSG.FromName", sFromName}, {"MSG.ToAddress", sToAddress},
              {"MSG.ToName", sToName}, {"MSG.Subject", sSubject}
            }
          }
        }

    ' Reaching this point always returns Ok, with one FileMetadataMSG holding all six keys, even
    ' when some values are Nothing.
    Return Utils.RC.Ok
  End Function

  Public Function GetFileMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
    m_LoadingSettings = ls
    Return ProcessFile(dataExchange, AddressOf GetFileMetadataInternal)
  End Function

  ''' <summary>
  ''' Check Helper's ability to perform the task
  ''' </summary>
  Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
    ' When the RebexMHT2PDFHelperId setting equals EHelperID.Word, the Word application is
    ' declared as a dependency and, if checkInstalledApps is set, its installation is checked.
    Dim isWordUsed As Boolean = ls.GetValue("RebexMHT2PDFHelperId") = ITaskProc.EHelperID.Word

    Select Case dataExchange.procedureID
      Case ITaskProc.EProcID.ConvertFile
        dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)
        If isWordUsed Then
          dataExchange.externalAppsIDs.Add(ITaskProc.EAppID.Word)
        End If
        If dataExchange.checkInstalledApps And isWordUsed Then
          Dim iaiWord As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Word)
          If IsNothing(iaiWord) OrElse iaiWord.status <> Utils.AppStatus.CanUsed Then
            Return Utils.RC.ApplicationIsNotInstalled ' Nessesary MS Word application is not installed
          ElseIf (iaiWord.version > New Version(12, 0)) Or ((iaiWord.version = New Version(12, 0)) AndAlso (iaiWord.servicePack >= 2)) Then
            dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Msg, ITaskProc.EFileType.Eml, ITaskProc.EFileType.EmlX}
            dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.DocX, ITaskProc.EFileType.Msg}
          End If
        Else
          ' With no Word dependency, or no installation check, the source and destination lists
          ' are filled unconditionally.
          dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Msg, ITaskProc.EFileType.Eml, ITaskProc.EFileType.EmlX}
          dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.DocX, ITaskProc.EFileType.Msg}
        End If
        Return Utils.RC.Ok
      ' Extraction reports only source types; it applies the same dependency and version rules as
      ' conversion.
      Case ITaskProc.EProcID.ExtractEmbeddedFiles
        dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID)
        If isWordUsed Then
          dataExchange.externalAppsIDs.Add(ITaskProc.EAppID.Word)
        End If
        If dataExchange.checkInstalledApps And isWordUsed Then
          Dim iaiWord As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Word)
          If IsNothing(iaiWord) OrElse iaiWord.status <> Utils.AppStatus.CanUsed Then
            Return Utils.RC.ApplicationIsNotInstalled ' Nessesary MS Word application is not installed
          ElseIf (iaiWord.version > New Version(12, 0)) Or ((iaiWord.version = New Version(12, 0)) AndAlso (iaiWord.servicePack >= 2)) Then
            dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Msg, ITaskProc.EFileType.Eml, ITaskProc.EFileType.EmlX}
          End If
        Else
          dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Msg, ITaskProc.EFileType.Eml, ITaskProc.EFileType.EmlX}
        End If
        Return Utils.RC.Ok
      Case Else
        Return Utils.RC.UnsupportedFeature 'Bad/unsupported task
    End Select
  End Function

End Class
