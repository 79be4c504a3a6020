' Counts pages in image files through the ABCpdf XImage class and tells the task processor which
' requests and source formats it handles. CalculateTotalPagesQuantity first installs the library
' license once per instance through SetLicense, then loads the file and turns its frame count and
' the requested page range into a page total. FillHelperInfo only reads the procedure ID and fills
' the request's format and info-mode lists.
Imports Utils
Imports WebSupergoo.ABCpdf10
Imports ITaskProc

Class CABCImageHelper
    Implements IDisposable

    ''' <summary>
    ''' Makes SetLicense try the install at most once per instance; it is set even when the install
    ''' fails, so a failure is not retried.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    Public m_PrintersAbilities As CPrintersAbilities = Nothing


    '---------------------------------------------------------------------------

    Public Sub New(ByVal pa As CPrintersAbilities)
        m_PrintersAbilities = pa
    End Sub

    '===========================================================================
    ' DESCRIPTION: IDisposable implementation

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub


    Private Sub SetLicense()
        If Not m_bInitialized Then
            If Not XSettings.InstallLicense(CABCHelper.m_sLicenseKey) Then
                System.Console.WriteLine("Sub New(): XSettings.InstallLicense() failed!")
            End If
            m_bInitialized = True
        End If
    End Sub 'SetLicense


    '---------------------------------------------------------------------------
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, sLogFilePath As String) As RC
        SetLicense()

        ' Reset first so the caller sees zero pages if loading or counting throws.
        dataExchange.nPages = 0

        Try
            Using theDoc As New XImage
                theDoc.SetFile(dataExchange.sFile)
                ' The image's frame count serves as its page count, and the requested range is
                ' applied against it.
                dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(theDoc.FrameCount, dataExchange.sPageRange, 1, False)
                Return RC.Ok
            End Using
        Catch ex As System.Exception
            CLogging.ErrorMsgToLog(sLogFilePath, "CABCImageHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        ' Reached only after an exception has been caught and logged, so any load failure is
        ' reported as an invalid page range.
        Return (RC.InvalidPageRange)
    End Function


    Public Function FillHelperInfo(appInfo As AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As RC
        Select Case dataExchange.procedureID
            Case EProcID.GetDocInfo, EProcID.ConvertFile
                ' For info and conversion requests, SWF and PostScript are listed as source types,
                ' and only page information is requested.
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Swf, EFileType.Ps}
                dataExchange.getInfoMode = New List(Of EGetInfoMode) From {EGetInfoMode.GetPages}
                Return (RC.Ok)

            ' Every procedure except GetDocInfo and ConvertFile is reported as having nothing to process.
            Case Else
                Return (RC.NoErr_NothingToDo)
        End Select
    End Function

End Class
