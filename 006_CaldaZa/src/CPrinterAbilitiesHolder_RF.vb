Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Printing
Imports Utils

''' <summary>
''' Printer abilities through the print queue of System.Printing (EPDFPrintAPI.eRichFramework):
''' the job's settings become a print ticket, validated by the queue, and an XPS file is printed
''' under it. Paper sizes, trays and page handler printing are those of the PrintDocument holder.
''' </summary>
Friend Class CPrinterAbilitiesHolder_RF
  Inherits CPrinterAbilitiesHolder_PD

  ''' <summary>
  ''' The queue and the job's ticket live in a class of their own, so the holder's fields name no
  ''' System.Printing type: Mono, which has none, can then still load the code that creates
  ''' either holder.
  ''' </summary>
  Private Class CQueueSession
    Public m_PrintServer As PrintServer = Nothing
    Public m_PrintQueue As PrintQueue = Nothing
    Public m_PrintTicket As PrintTicket = Nothing
    Public m_PrintCapabilities As PrintCapabilities = Nothing
  End Class

  Private m_Session As CQueueSession = Nothing

  Public Sub New(sPrinterName As String, sLogFilePath As String)
    MyBase.New(sPrinterName, sLogFilePath)
  End Sub

  Public Overrides Sub Dispose()
    ReleaseSession()
  End Sub

  ''' <summary>
  ''' A name "\\server\printer" is a queue of that print server; any other name is a local queue.
  ''' </summary>
  Private Function GetPrintQueue() As PrintQueue
    If IsNothing(m_Session) Then m_Session = New CQueueSession()
    If IsNothing(m_Session.m_PrintQueue) Then
      If m_sPrinterName.StartsWith("\\") AndAlso m_sPrinterName.IndexOf("\"c, 2) > 2 Then
        Dim nSep As Integer = m_sPrinterName.IndexOf("\"c, 2)
        m_Session.m_PrintServer = New PrintServer(m_sPrinterName.Substring(0, nSep))
        m_Session.m_PrintQueue = m_Session.m_PrintServer.GetPrintQueue(m_sPrinterName.Substring(nSep + 1))
      Else
        m_Session.m_PrintServer = New LocalPrintServer()
        m_Session.m_PrintQueue = m_Session.m_PrintServer.GetPrintQueue(m_sPrinterName)
      End If
    End If
    Return m_Session.m_PrintQueue
  End Function

  ''' <summary>
  ''' The queue's media size nearest to size (hundredths of an inch); without the queue's
  ''' capabilities, the one the PrintDocument holder makes from the nearest paper.
  ''' </summary>
  Public Overrides Function FindPageMediaSize(size As SizeF) As Object
    Try
      Dim pc As PrintCapabilities = If(m_Session?.m_PrintCapabilities, GetPrintQueue().GetPrintCapabilities())
      Dim w As Double = Math.Min(size.Width, size.Height) * 0.96
      Dim h As Double = Math.Max(size.Width, size.Height) * 0.96
      Dim best As PageMediaSize = Nothing
      Dim bestDist As Double = Double.MaxValue
      For Each pms As PageMediaSize In pc.PageMediaSizeCapability
        If Not pms.Width.HasValue OrElse Not pms.Height.HasValue Then Continue For
        Dim pw As Double = Math.Min(pms.Width.Value, pms.Height.Value)
        Dim ph As Double = Math.Max(pms.Width.Value, pms.Height.Value)
        Dim dist As Double = Math.Sqrt((pw - w) * (pw - w) + (ph - h) * (ph - h))
        If dist < bestDist Then
          best = pms
          bestDist = dist
        End If
      Next
      If Not IsNothing(best) Then Return best
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_RF::FindPageMediaSize() failed. Exception message = " & ex.Message)
    End Try
    Return MyBase.FindPageMediaSize(size)
  End Function

  Public Overrides Sub ReleaseSession()
    If Not IsNothing(m_Session) Then
      Try
        m_Session.m_PrintQueue?.Dispose()
        m_Session.m_PrintServer?.Dispose()
      Catch ex As Exception
      End Try
      m_Session = Nothing
    End If
    MyBase.ReleaseSession()
  End Sub

  ''' <summary>
  ''' Builds the job's ticket from the queue's user ticket, lets the queue validate it, then hands
  ''' ticket, capabilities and queue to setPageSourceHandlers, which may replace the first two.
  ''' </summary>
  Public Overrides Sub ChangePrinterSettings(prnSettings As ITaskProc.CPrintSettings, sPrintJobName As String, setPageSourceHandlers As SetPageSourceDelegate)
    MyBase.ChangePrinterSettings(prnSettings, sPrintJobName, Nothing)
    Dim pq As PrintQueue = GetPrintQueue()
    Dim pt As PrintTicket = pq.UserPrintTicket.Clone()
    pt.CopyCount = Math.Max(1, prnSettings.nCopies)
    Select Case prnSettings.nCollate
      Case ITaskProc.ECollationMode.ByDocuments
        pt.Collation = Collation.Collated
      Case ITaskProc.ECollationMode.ByPages
        pt.Collation = Collation.Uncollated
    End Select
    ' Horizontal binds on the long edge and Vertical on the short one, as in CXPSHelper.
    Select Case prnSettings.nDuplexMode
      Case ITaskProc.EDuplexMode.Simplex
        pt.Duplexing = Duplexing.OneSided
      Case ITaskProc.EDuplexMode.Horizontal
        pt.Duplexing = Duplexing.TwoSidedLongEdge
      Case ITaskProc.EDuplexMode.Vertical
        pt.Duplexing = Duplexing.TwoSidedShortEdge
    End Select
    Select Case prnSettings.nPageOrientation
      Case ITaskProc.EPageOrientation.Portrait
        pt.PageOrientation = System.Printing.PageOrientation.Portrait
      Case ITaskProc.EPageOrientation.Landscape
        pt.PageOrientation = System.Printing.PageOrientation.Landscape
    End Select
    Select Case prnSettings.nColorMode
      Case ITaskProc.EPrinterColorMode.Grayscale
        pt.OutputColor = OutputColor.Grayscale
      Case ITaskProc.EPrinterColorMode.Color
        pt.OutputColor = OutputColor.Color
    End Select
    If prnSettings.nPaperSizeID >= 0 Then
      Dim paper As PaperSize = GetPageSize(CType(prnSettings.nPaperSizeID, ITaskProc.EPaperSizeId))
      If Not IsNothing(paper) Then pt.PageMediaSize = FindPageMediaSize(New SizeF(paper.Width, paper.Height))
    End If
    Select Case prnSettings.nResolutionID
      Case ITaskProc.EPrinterResolution.AsInPrinter
      Case ITaskProc.EPrinterResolution.Draft, ITaskProc.EPrinterResolution.Low
        pt.PageResolution = New PageResolution(PageQualitativeResolution.Draft)
      Case ITaskProc.EPrinterResolution.Medium
        pt.PageResolution = New PageResolution(PageQualitativeResolution.Normal)
      Case ITaskProc.EPrinterResolution.High
        pt.PageResolution = New PageResolution(PageQualitativeResolution.High)
      Case Is > 0
        pt.PageResolution = New PageResolution(prnSettings.nResolutionID, prnSettings.nResolutionID)
    End Select
    ' EStapling and EPageMediaType hold the values of System.Printing's Stapling and
    ' PageMediaType.
    If prnSettings.m_nStaplingMode <> ITaskProc.EStapling.AsInPrinter Then
      pt.Stapling = CType(prnSettings.m_nStaplingMode, Stapling)
    End If
    If prnSettings.m_nPageMediaType <> ITaskProc.EPageMediaType.AsInPrinter Then
      pt.PageMediaType = CType(prnSettings.m_nPageMediaType, PageMediaType)
    End If

    m_Session.m_PrintTicket = pq.MergeAndValidatePrintTicket(pq.UserPrintTicket, pt).ValidatedPrintTicket
    m_Session.m_PrintCapabilities = pq.GetPrintCapabilities(m_Session.m_PrintTicket)
    If Not IsNothing(setPageSourceHandlers) Then
      setPageSourceHandlers(m_Session.m_PrintTicket, m_Session.m_PrintCapabilities, pq)
    End If
  End Sub

  ''' <summary>
  ''' Sends the XPS file to the queue under the job's ticket.
  ''' </summary>
  Public Overrides Function Print(sPrintJobName As String, sTempXpsFile As String) As RC
    Try
      GetPrintQueue().AddJob(sPrintJobName, sTempXpsFile, False, m_Session.m_PrintTicket)
      Return RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_RF::Print() failed. Exception message = " & ex.Message)
    End Try
    Return RC.PrintError
  End Function

  Public Overrides Function GetPrintTicket() As Object
    Return m_Session?.m_PrintTicket
  End Function

  Public Overrides Function GetPrintCapabilities() As Object
    Return m_Session?.m_PrintCapabilities
  End Function

End Class
