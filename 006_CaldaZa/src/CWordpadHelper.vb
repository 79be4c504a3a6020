' Prints a document by launching WordPad once per requested copy and reports which source types
' that printing accepts. PrintFile builds a single command line from the exchange data and reruns
' it for each copy, stopping at the first failed launch; FillHelperInfo declares Print as the only
' supported procedure. The process timeout and log path come from the global settings given to the
' constructor and stay fixed for the helper's lifetime.
Imports FCUtils
Imports ITaskProc
Imports Utils

Public Class CWordpadHelper
    Implements IDisposable

    Private m_LoadingSettings As CLoadingSettings = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Applies to each WordPad launch separately, so a three-copy job may take up to three times
    ''' this value.
    ''' </summary>
    Private m_nTimeoutInMilliseconds As Integer = 0

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Sub New(gs As CGlobalSettings)
        m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds

        m_sLogFilePath = gs.m_sLogFilePath
    End Sub

    Public Function PrintFile(ByRef dataExchange As Print_DataExchange _
                              , ByVal ls As CLoadingSettings _
                              ) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CWordpadHelper.PrintFile() entry")
        ' Kept in a field that PrintFile itself does not read again.
        m_LoadingSettings = ls

        Dim sAppPath As String = "wordpad.exe"
        ' Both the file path and the printer name are quoted so that spaces stay inside one
        ' argument; for example, file C:\a b.txt and printer Office P give /pt "C:\a b.txt"
        ' "Office P".
        Dim sCmdLineArgs As String = "/pt """ & dataExchange.sFile & """ """ & dataExchange.PrintSettings.sPrinterName & """"
        For i As Integer = 1 To dataExchange.PrintSettings.nCopies
            Dim nRes As Integer = CCommon.CallExecutable(sAppPath, sCmdLineArgs, True, m_nTimeoutInMilliseconds)
            ' Each copy waits for WordPad's exit code; a nonzero one is logged and fails the call.
            If (nRes <> 0) Then
                CLogging.SpannedMsgToLog(m_sLogFilePath, "CallExecutable() exit code value is: " & nRes.ToString())
                Return RC.PrintError
            End If
        Next

        ' Holds the copy count rather than a page count; with nCopies of zero or less the loop
        ' never runs, so no launch happens and the call still returns Ok.
        dataExchange.nPrintedPages = dataExchange.PrintSettings.nCopies

        Return RC.Ok
    End Function

    ' Source file list: WORDPAD reads TEXT and DOCX files
    Public Function FillHelperInfo(
                                appInfo As AppsInfo _
                                , dataExchange As CHelperInfo _
                                , ByVal ls As CLoadingSettings _
                                ) As RC

        Select Case dataExchange.procedureID

            Case EProcID.Print
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Text, EFileType.DocX}

                Return RC.Ok

            ' Any procedure other than Print reports NotImplemented and leaves the file lists
            ' untouched.
            Case Else
                Return RC.NotImplemented

        End Select
    End Function

End Class
