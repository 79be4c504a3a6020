' Adapts requests from a document-processing host to a CDIHelper instance and remaps a stamp's
' placement when its page is rotated. CStampAlignCalculator takes a horizontal and vertical
' alignment plus a rotation angle and rewrites them once, in its constructor, into the public
' fields. CTaskProc implements ITaskProc as a thin guard layer: Init must create the helper before
' any task call, each task method checks the helper and its exchange object, then forwards the
' call together with the shared LoadingSettings. Release disposes the helper, after which calls
' report NotInitialized until Init runs again.
Imports FCUtils

''' <summary>
''' Holds a stamp alignment already translated for a page rotation, so callers read hor and vert
''' instead of the values they passed in.
''' </summary>
Public Class CStampAlignCalculator
    ''' <summary>
    ''' Result fields: they start as the passed alignments and are overwritten only in the rotation
    ''' cases that change them, so any pair not matched below keeps its input values.
    ''' </summary>
    Public vert As ITaskProc.EVAlign
    Public hor As ITaskProc.EHAlign

    ''' <summary>
    ''' Remaps the requested corner or edge through nested Select Case on angle, then vertical, then
    ''' horizontal alignment. Angles other than exactly 90, 180 and 270 (for example 0, -90 or 450)
    ''' match no case and leave the alignment unchanged, as does Center/Center for every angle.
    ''' </summary>
    Public Sub New(ByVal ha As ITaskProc.EHAlign, ByVal va As ITaskProc.EVAlign, pageRotAngle As Integer)
        hor = ha
        vert = va
        ' There is no normalising of the angle, so a caller must pass one of the three literal
        ' values for any remapping to happen.
        Select Case pageRotAngle
            ' At 90 the corners move in a cycle: Top/Left becomes Bottom/Left, Bottom/Left becomes
            ' Bottom/Right, Bottom/Right becomes Top/Right and Top/Right becomes Top/Left. Edge
            ' midpoints follow the same turn, for example Top/Center becomes Center/Left.
            Case 90
                Select Case va
                    Case ITaskProc.EVAlign.Top
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                ' Only the vertical part changes here, so hor keeps Left from the
                                ' constructor's first assignment.
                                vert = ITaskProc.EVAlign.Bottom
                            Case ITaskProc.EHAlign.Right
                                hor = ITaskProc.EHAlign.Left
                            Case ITaskProc.EHAlign.Center
                                hor = ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Center
                        End Select
                    Case ITaskProc.EVAlign.Bottom
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                hor = ITaskProc.EHAlign.Right
                            Case ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Top
                            Case ITaskProc.EHAlign.Center
                                hor = ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Center
                        End Select
                    ' Center/Left turns into Bottom/Center and Center/Right into Top/Center;
                    ' Center/Center has no case and stays centred.
                    Case ITaskProc.EVAlign.Center
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Bottom
                                hor = ITaskProc.EHAlign.Center
                            Case ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Top
                                hor = ITaskProc.EHAlign.Center
                        End Select
                End Select
            ' At 180 every position maps to its opposite: both axes flip, for example Bottom/Left
            ' becomes Top/Right and Top/Center becomes Bottom/Center.
            Case 180
                Select Case va
                    Case ITaskProc.EVAlign.Bottom
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Top
                                hor = ITaskProc.EHAlign.Right
                            Case ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Top
                                hor = ITaskProc.EHAlign.Left
                            Case ITaskProc.EHAlign.Center
                                vert = ITaskProc.EVAlign.Top
                                hor = ITaskProc.EHAlign.Center
                        End Select
                    Case ITaskProc.EVAlign.Top
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Bottom
                                hor = ITaskProc.EHAlign.Right
                            Case ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Bottom
                                hor = ITaskProc.EHAlign.Left
                            Case ITaskProc.EHAlign.Center
                                vert = ITaskProc.EVAlign.Bottom
                                hor = ITaskProc.EHAlign.Center
                        End Select
                    ' A vertically centred stamp only swaps sides: Center/Left becomes
                    ' Center/Right and the reverse, while Center/Center is left as given.
                    Case ITaskProc.EVAlign.Center
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Center
                                hor = ITaskProc.EHAlign.Right
                            Case ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Center
                                hor = ITaskProc.EHAlign.Left
                        End Select
                End Select
            ' The 270 table reverses the 90 table: Bottom/Left goes back to Top/Left, Top/Left to
            ' Top/Right, and Top/Center to Center/Right.
            Case 270
                Select Case va
                    Case ITaskProc.EVAlign.Top
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                hor = ITaskProc.EHAlign.Right
                            Case ITaskProc.EHAlign.Right
                                ' Only the vertical part changes, so Top/Right becomes
                                ' Bottom/Right.
                                vert = ITaskProc.EVAlign.Bottom
                            Case ITaskProc.EHAlign.Center
                                vert = ITaskProc.EVAlign.Center
                                hor = ITaskProc.EHAlign.Right
                        End Select
                    Case ITaskProc.EVAlign.Bottom
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Top
                            Case ITaskProc.EHAlign.Right
                                hor = ITaskProc.EHAlign.Left
                            Case ITaskProc.EHAlign.Center
                                hor = ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Center
                        End Select
                    Case ITaskProc.EVAlign.Center
                        Select Case ha
                            Case ITaskProc.EHAlign.Left
                                vert = ITaskProc.EVAlign.Top
                                hor = ITaskProc.EHAlign.Center
                            Case ITaskProc.EHAlign.Right
                                vert = ITaskProc.EVAlign.Bottom
                                hor = ITaskProc.EHAlign.Center
                        End Select
                End Select
        End Select
    End Sub

End Class

''' <summary>
''' Implements ITaskProc by forwarding every task to one CDIHelper, adding the same NotInitialized,
''' InvalidParameter and, for some tasks, NoErr_NothingToDo early returns in front of each call.
''' </summary>
Public Class CTaskProc
    Implements ITaskProc

    ''' <summary>
    ''' The single helper shared by all task methods; Nothing before Init and after Release, which
    ''' is what the NotInitialized checks test.
    ''' </summary>
    Public m_DIHelper As CDIHelper = Nothing

    ''' <summary>
    ''' Gives LoadingSettings a default object so the task methods have settings to pass even if the
    ''' host never assigns its own.
    ''' </summary>
    Public Sub New()
        LoadingSettings = New ITaskProc.CLoadingSettings()
    End Sub

    ''' <summary>
    ''' Creates the helper only when none exists, so a second Init with different global settings
    ''' keeps the first helper and ignores gs; call Release first to apply new settings.
    ''' </summary>
    Public Sub Init(Optional ByVal gs As ITaskProc.CGlobalSettings = Nothing) Implements ITaskProc.Init
        If IsNothing(m_DIHelper) Then
            m_DIHelper = New CDIHelper(gs)
        End If
    End Sub

    ''' <summary>
    ''' Passed unchanged as the last argument of every helper call, so a change here affects the
    ''' next task without reinitialising.
    ''' </summary>
    Public Property LoadingSettings As ITaskProc.CLoadingSettings Implements ITaskProc.LoadingSettings
    ''' <summary>
    ''' The host's expander of file-name templates (007 adds its Exif macros to MacrosWrapper's);
    ''' Nothing where the host has none.
    ''' </summary>
    Public Property ExpandMacro As Func(Of String, Utils.MacrosWrapper, String)

    ''' <summary>
    ''' Disposes the helper and clears the field, so repeated calls do nothing and later task calls
    ''' return NotInitialized instead of touching a disposed object.
    ''' </summary>
    Public Sub Release() Implements ITaskProc.Release
        If Not IsNothing(m_DIHelper) Then
            m_DIHelper.Dispose()
            m_DIHelper = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The guard order matters: a missing helper is reported before a missing exchange object, so
    ''' an uninitialised instance returns NotInitialized even when dataExchange is Nothing.
    ''' </summary>
    Public Function GetDocInfo(ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC Implements ITaskProc.GetDocInfo
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetDocInfo(dataExchange, LoadingSettings)
    End Function

    Public Function GetFileInfo(ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC Implements ITaskProc.GetFileInfo
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetFileInfo(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' A conversion with no mw in the exchange returns NoErr_NothingToDo, a success code, without
    ''' reaching the helper.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC Implements ITaskProc.ConvertFile
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        If IsNothing(dataExchange.mw) Then
            Return Utils.RC.NoErr_NothingToDo
        End If
        Return m_DIHelper.ConvertFile(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Unlike ConvertFile, there is no mw check here, so the helper receives the exchange whatever
    ''' its mw holds.
    ''' </summary>
    Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC Implements ITaskProc.ExtractEmbeddedFiles
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.ExtractEmbeddedFiles(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' The helper id is forwarded with the exchange; only the exchange object is checked for
    ''' Nothing.
    ''' </summary>
    Public Function GetHelperInfo(ByVal id As ITaskProc.EHelperID, ByRef dataExchange As ITaskProc.CHelperInfo) As Utils.RC Implements ITaskProc.GetHelperInfo
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetHelperInfo(id, dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Same three guards as ConvertFile: helper, exchange object, then mw, where a missing mw
    ''' counts as nothing to do rather than an error.
    ''' </summary>
    Public Function OCRFile(ByRef dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC Implements ITaskProc.OCRFile
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        If IsNothing(dataExchange.mw) Then
            Return Utils.RC.NoErr_NothingToDo
        End If
        Return m_DIHelper.OCRFile(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Clears bCanTryAnotherHelper before any other check, so whenever the exchange exists the flag
    ''' is False on return, including the NotInitialized and NothingToDo early exits.
    ''' </summary>
    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC Implements ITaskProc.PrintFile
        If Not IsNothing(dataExchange) Then
            dataExchange.bCanTryAnotherHelper = False
        End If
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        If IsNothing(dataExchange.mw) Then
            Return Utils.RC.NoErr_NothingToDo
        End If
        Return m_DIHelper.PrintFile(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Combining needs mw; without it the method reports NothingToDo and the helper is not called.
    ''' </summary>
    Public Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange) As Utils.RC Implements ITaskProc.CombineFilesList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        If IsNothing(dataExchange.mw) Then
            Return Utils.RC.NoErr_NothingToDo
        End If
        Return m_DIHelper.CombineFilesList(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Collage and list queries skip the mw test and leave any such check to the helper.
    ''' </summary>
    Public Function CollageFilesList(ByRef dataExchange As ITaskProc.Collage_DataExchange) As Utils.RC Implements ITaskProc.CollageFilesList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.CollageFilesList(dataExchange, LoadingSettings)
    End Function

    Public Function GetFilesList(ByRef dataExchange As ITaskProc.GetList_DataExchange) As Utils.RC Implements ITaskProc.GetFilesList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetFilesList(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Interface entry for printing a list; the overload below builds a PrintList_DataExchange and
    ''' comes back through this method.
    ''' </summary>
    Public Function PrintFiles(ByRef dataExchange As ITaskProc.PrintList_DataExchange) As Utils.RC Implements ITaskProc.PrintFiles
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.PrintFiles(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Prints the list as one print list whose common settings carry the collage.
    ''' </summary>
    Public Function PrintFiles(ByRef dataExchange As ITaskProc.CombineAndPrintList_DataExchange) As Utils.RC
        ' This overload checks the exchange before the helper, so Nothing returns InvalidParameter
        ' even when Init has not run; the helper check happens in the inner call.
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        ' Copies the combine request into a print list: its PrintSettings become
        ' CommonPrintSettings, and the item list, passwords and mw are carried over as they are.
        Dim list As New ITaskProc.PrintList_DataExchange With {
            .helperID = dataExchange.helperID,
            .mw = dataExchange.mw,
            .sPrintJobName = dataExchange.sPrintJobName,
            .CommonPrintSettings = dataExchange.PrintSettings,
            .bStartNewPrintSession = dataExchange.bStartNewPrintSession,
            .itemsList = dataExchange.itemsList,
            .saPasswords = dataExchange.saPasswords}
        ' Overload resolution picks the interface PrintFiles because list is a
        ' PrintList_DataExchange, so the usual NotInitialized check applies here.
        Dim rc As Utils.RC = PrintFiles(list)
        ' The page and file counts are copied back whatever rc holds, so a failed or uninitialised
        ' call still overwrites the caller's counts with the list's values.
        dataExchange.nPrintedPages = list.nPrintedPages
        dataExchange.nPrintedFiles = list.nPrintedFiles
        Return rc
    End Function

    ''' <summary>
    ''' The IMAP methods that follow share the same two guards and pass the exchange straight to the
    ''' helper; none of them checks mw.
    ''' </summary>
    Public Function CheckIMAPConnection(ByRef dataExchange As ITaskProc.IMAP_CheckConnection_DataExchange) As Utils.RC Implements ITaskProc.CheckIMAPConnection
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.CheckIMAPConnection(dataExchange, LoadingSettings)
    End Function

    Public Function GetIMAPFoldersList(ByRef dataExchange As ITaskProc.IMAP_FoldersList_DataExchange) As Utils.RC Implements ITaskProc.GetIMAPFoldersList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetIMAPFoldersList(dataExchange, LoadingSettings)
    End Function

    Public Function GetIMAPMessagesList(ByRef dataExchange As ITaskProc.IMAP_MessagesList_DataExchange) As Utils.RC Implements ITaskProc.GetIMAPMessagesList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetIMAPMessagesList(dataExchange, LoadingSettings)
    End Function

    Public Function GetIMAPMessages(ByRef dataExchange As ITaskProc.IMAP_Messages_DataExchange) As Utils.RC Implements ITaskProc.GetIMAPMessages
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetIMAPMessages(dataExchange, LoadingSettings)
    End Function

    Public Function DoIMAPMessageActions(ByRef dataExchange As ITaskProc.IMAP_MessagesActions_DataExchange) As Utils.RC Implements ITaskProc.DoIMAPMessageActions
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.DoIMAPMessageActions(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Signing forwards after the helper and exchange checks; any validation of the file or
    ''' signature data rests with the helper.
    ''' </summary>
    Public Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange) As Utils.RC Implements ITaskProc.SignFile
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.SignFile(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Returns NotInitialized or InvalidParameter before the helper is asked what a document would
    ''' print.
    ''' </summary>
    Public Function GetDocToBePrintedInfo(ByRef dataExchange As ITaskProc.GetToBePrintedInfo_DataExchange) As Utils.RC Implements ITaskProc.GetDocToBePrintedInfo
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetDocToBePrintedInfo(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' The POP3 methods mirror the IMAP ones: two guards, then a direct forward with
    ''' LoadingSettings.
    ''' </summary>
    Public Function GetPOP3MessageInfoList(ByRef dataExchange As ITaskProc.POP3_MessageInfoList_DataExchange) As Utils.RC Implements ITaskProc.GetPOP3MessageInfoList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetPOP3MessageInfoList(dataExchange, LoadingSettings)
    End Function

    Public Function CheckPOP3MailBoxSettings(ByRef dataExchange As ITaskProc.POP3_CheckMailBoxSettings_DataExchange) As Utils.RC Implements ITaskProc.CheckPOP3MailBoxSettings
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.CheckPOP3MailBoxSettings(dataExchange, LoadingSettings)
    End Function

    Public Function GetPOP3Messages(ByRef dataExchange As ITaskProc.POP3_Messages_DataExchange) As Utils.RC Implements ITaskProc.GetPOP3Messages
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetPOP3Messages(dataExchange, LoadingSettings)
    End Function

    Public Function DeletePOP3Messages(ByRef dataExchange As ITaskProc.POP3_MessagesDelete_DataExchange) As Utils.RC Implements ITaskProc.DeletePOP3Messages
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.DeletePOP3Messages(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' FTP and SFTP listing, download and upload below all use the same guard pattern and differ
    ''' only in exchange type and helper method.
    ''' </summary>
    Public Function GetFTPItemsList(ByRef dataExchange As ITaskProc.FTP_ItemsList_DataExchange) As Utils.RC Implements ITaskProc.GetFTPItemsList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetFTPItemsList(dataExchange, LoadingSettings)
    End Function

    Public Function GetFTPItems(ByRef dataExchange As ITaskProc.FTP_Items_DataExchange) As Utils.RC Implements ITaskProc.GetFTPItems
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetFTPItems(dataExchange, LoadingSettings)
    End Function

    Public Function GetSFTPItemsList(ByRef dataExchange As ITaskProc.SFTP_ItemsList_DataExchange) As Utils.RC Implements ITaskProc.GetSFTPItemsList
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetSFTPItemsList(dataExchange, LoadingSettings)
    End Function

    Public Function GetSFTPItems(ByRef dataExchange As ITaskProc.SFTP_Items_DataExchange) As Utils.RC Implements ITaskProc.GetSFTPItems
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.GetSFTPItems(dataExchange, LoadingSettings)
    End Function

    Public Function UploadFTPItems(ByRef dataExchange As ITaskProc.FTP_UploadItems_DataExchange) As Utils.RC Implements ITaskProc.UploadFTPItems
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.UploadFTPItems(dataExchange, LoadingSettings)
    End Function

    Public Function UploadSFTPItems(ByRef dataExchange As ITaskProc.SFTP_UploadItems_DataExchange) As Utils.RC Implements ITaskProc.UploadSFTPItems
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.UploadSFTPItems(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Sending mail goes through the same two guards; an empty message list is passed on to the
    ''' helper unchanged.
    ''' </summary>
    Public Function SendSMTPMessages(ByRef dataExchange As ITaskProc.SMTP_SendMessages_DataExchange) As Utils.RC Implements ITaskProc.SendSMTPMessages
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.SendSMTPMessages(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Takes the same exchange type as SendSMTPMessages, so a caller can fill one object and use it
    ''' for both the connection check and the send.
    ''' </summary>
    Public Function CheckSMTPConnection(ByRef dataExchange As ITaskProc.SMTP_SendMessages_DataExchange) As Utils.RC Implements ITaskProc.CheckSMTPConnection
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.CheckSMTPConnection(dataExchange, LoadingSettings)
    End Function

    ''' <summary>
    ''' Last of the forwarding methods: HTTP uploads get the helper and exchange checks and then go
    ''' to the helper with LoadingSettings.
    ''' </summary>
    Public Function UploadHTTPItems(ByRef dataExchange As ITaskProc.HTTP_Upload_DataExchange) As Utils.RC Implements ITaskProc.UploadHTTPItems
        If IsNothing(m_DIHelper) Then
            Return Utils.RC.NotInitialized
        End If
        If IsNothing(dataExchange) Then
            Return Utils.RC.InvalidParameter
        End If
        Return m_DIHelper.UploadHTTPItems(dataExchange, LoadingSettings)
    End Function

End Class
