''' <summary>
''' Appends log messages to a text file and creates its folder on demand. The level methods wrap
''' each message in an R element, with an encoded local timestamp and a level letter, then pass it
''' to TextMsgToLog. Errors from creating the folder or writing the file are swallowed. Other
''' helpers decide whether logging is on, build an old-style log path and move an old log's text
''' into the new format.
''' </summary>
Public Class CLogging
#Region "Private Funtions"
    ''' <summary>
    ''' Writes one line per call, indented by two spaces.
    ''' </summary>
    Public Shared Sub _Log(ByVal logMessage As String, ByVal w As System.IO.TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub
#End Region

#Region "Public Funtions"

    Public Shared Sub MsgToConsole(ByVal msg As String)
        System.Console.WriteLine(msg)
    End Sub

    ''' <summary>
    ''' Nothing is written when the path is null, empty or has no directory part. The file is opened
    ''' in append mode for each message and closed again, so entries are flushed immediately.
    ''' </summary>
    Public Shared Sub TextMsgToLog(ByVal sLogFilePath As String, ByVal msg As String)
        If String.IsNullOrEmpty(sLogFilePath) Then
            Exit Sub
        End If

        Dim sDir As String = CFileTools.GetFileDirectory(sLogFilePath)
        If String.IsNullOrEmpty(sDir) Then
            Exit Sub
        End If

        'Create folder
        Try
            CFileTools.CreateFolder(sDir)
        Catch ex As Exception
            Exit Sub
        End Try

        'Write message
        Try
            ' Encoding.UTF8 writes a byte order mark only when the file is new or empty. Appends
            ' to an existing file add none.
            Using w As New System.IO.StreamWriter(sLogFilePath, True, System.Text.Encoding.UTF8)
                _Log(msg, w)
            End Using
        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub SpannedMsgToLog(ByVal sLogFilePath As String, ByVal msg As String)
        ' Each entry is an R element. T is the local time as DateTime.ToBinary in hex, as the XML log writes it,
        ' and A is the level: i info, e error, w warning, r trace. The message is escaped for XML
        ' content.
        Dim sMessage As String = "<R T=""" & Logging.BinaryTimeEncoder.EncodeLong(Now.ToLocalTime.ToBinary) & """ A=""i"">" & Logging.XmlEscaping.XmlEscape(msg) & "</R>"
        TextMsgToLog(sLogFilePath, sMessage)
    End Sub

    ''' <summary>
    ''' Same as SpannedMsgToLog except for the level letter e.
    ''' </summary>
    Public Shared Sub ErrorMsgToLog(ByVal sLogFilePath As String, ByVal msg As String)
        Dim sMessage As String = "<R T=""" & Logging.BinaryTimeEncoder.EncodeLong(Now.ToLocalTime.ToBinary) & """ A=""e"">" & Logging.XmlEscaping.XmlEscape(msg) & "</R>"
        TextMsgToLog(sLogFilePath, sMessage)
    End Sub

    ''' <summary>
    ''' Same layout with the level letter w.
    ''' </summary>
    Public Shared Sub WarningMsgToLog(ByVal sLogFilePath As String, ByVal msg As String)
        Dim sMessage As String = "<R T=""" & Logging.BinaryTimeEncoder.EncodeLong(Now.ToLocalTime.ToBinary) & """ A=""w"">" & Logging.XmlEscaping.XmlEscape(msg) & "</R>"
        TextMsgToLog(sLogFilePath, sMessage)
    End Sub

    ''' <summary>
    ''' Same layout with the level letter r.
    ''' </summary>
    Public Shared Sub TraceMsgToLog(ByVal sLogFilePath As String, ByVal msg As String)
        Dim sMessage As String = "<R T=""" & Logging.BinaryTimeEncoder.EncodeLong(Now.ToLocalTime.ToBinary) & """ A=""r"">" & Logging.XmlEscaping.XmlEscape(msg) & "</R>"
        TextMsgToLog(sLogFilePath, sMessage)
    End Sub

    ''' <summary>
    ''' "no" and "*" switch logging off, as does Nothing. Otherwise success depends on creating
    ''' sLogDir, which is a separate argument and not derived from sLogFilePath.
    ''' </summary>
    Public Shared Function MakeLoggingReady(ByVal sLogFilePath As String, ByVal sLogDir As String) As Boolean
        If IsNothing(sLogFilePath) Then
            Return False
        End If

        If (sLogFilePath = "no") Or (sLogFilePath = "*") Then
            Return False
        End If


        Try
            'Create folder
            CFileTools.CreateFolder(sLogDir)
            Return True
        Catch ex As Exception
        End Try

        Return False
    End Function

    Public Shared Function GetOldStyleLogPath(ByVal sHelperFolder As String) As String
        ' Returning "no" makes MakeLoggingReady treat logging as switched off.
        If String.IsNullOrEmpty(sHelperFolder) Then Return "no"

        'Create log file
        Return CFileTools.CreateUnicueFileName(CFileTools.CombinePath(sHelperFolder, "LogFile.html"), True, CFileTools.m_nMaxPathLen)
    End Function

    ''' <summary>
    ''' The whole old log becomes one escaped R entry in the new log, at error level when bError is
    ''' set and at info level otherwise. Read and write failures are swallowed.
    ''' </summary>
    Public Shared Sub CopyOldLog2New(ByVal sOldLogPath As String, ByVal sNewLogPath As String, ByVal bError As Boolean)
        If String.IsNullOrEmpty(sOldLogPath) Or String.IsNullOrEmpty(sNewLogPath) Then Exit Sub
        Try
            Dim S As String = System.IO.File.ReadAllText(sOldLogPath)
            If String.IsNullOrEmpty(S) Then Exit Sub

            ' Only leading and trailing line feeds and carriage returns are removed. For example,
            ' "a" CR LF "b" CR LF becomes "a" CR LF "b", so inner breaks stay.
            S = S.Trim(Chr(10), Chr(13))

            If bError Then
                CLogging.ErrorMsgToLog(sNewLogPath, S)
            Else
                CLogging.SpannedMsgToLog(sNewLogPath, S)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
