Imports System.Drawing
Imports System.Drawing.Printing
Imports Utils

''' <summary>
''' Printer abilities through System.Drawing.Printing (EPDFPrintAPI.ePrintDocument): the job's
''' settings go into the holder's PrintDocument, which prints by the helper's page handlers.
''' Print tickets and XPS printing belong to the RichFramework holder; here they give Nothing and
''' UnsupportedFeature.
''' </summary>
Friend Class CPrinterAbilitiesHolder_PD
  Inherits CPrinterAbilitiesHolder

  Public Sub New(sPrinterName As String, sLogFilePath As String)
    m_sPrinterName = sPrinterName
    m_sLogFilePath = sLogFilePath
  End Sub

  Public Overrides Sub Dispose()
    DeletePrintDocument()
  End Sub

  ''' <summary>
  ''' The printer's paper nearest to size (hundredths of an inch), as a media size in 1/96 inch.
  ''' </summary>
  Public Overrides Function FindPageMediaSize(size As SizeF) As Object
    Dim ps As PaperSize = FindPageSize(size)
    If IsNothing(ps) Then Return Nothing
    Return New System.Printing.PageMediaSize(ps.Width * 0.96, ps.Height * 0.96)
  End Function

  ''' <summary>
  ''' A tray id of 0 or more is the RawKind of one of the printer's paper sources; AsInPrinter is
  ''' the default source. PageSizeBased, AsInDocument and an unknown id give Nothing, which keeps
  ''' the source the page settings have.
  ''' </summary>
  Public Overrides Function GetPaperSource(nSourceTrayID As ITaskProc.ESourceTrayId) As PaperSource
    If Not CreatePrintDocument() Then Return Nothing
    Try
      If nSourceTrayID = ITaskProc.ESourceTrayId.AsInPrinter Then
        Return m_PrintDocument.DefaultPageSettings.PaperSource
      End If
      If nSourceTrayID >= 0 Then
        For Each src As PaperSource In m_PrintDocument.PrinterSettings.PaperSources
          If src.RawKind = nSourceTrayID Then Return src
        Next
      End If
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::GetPaperSource() failed. Exception message = " & ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Portrait and Landscape say it; any other value gives the printer's default orientation.
  ''' </summary>
  Public Overrides Function GetLandscape(nPageOrientation As ITaskProc.EPageOrientation) As Boolean
    Select Case nPageOrientation
      Case ITaskProc.EPageOrientation.Portrait
        Return False
      Case ITaskProc.EPageOrientation.Landscape
        Return True
    End Select
    If Not CreatePrintDocument() Then Return False
    Try
      Return m_PrintDocument.DefaultPageSettings.Landscape
    Catch ex As Exception
    End Try
    Return False
  End Function

  ''' <summary>
  ''' AsInPrinter gives the printer's own setting. A two-sided mode on a printer that can't print
  ''' both sides gives Simplex.
  ''' </summary>
  Public Overrides Function GetDuplex(nDuplexMode As ITaskProc.EDuplexMode) As Duplex
    If Not CreatePrintDocument() Then Return Duplex.Default
    Try
      Select Case nDuplexMode
        Case ITaskProc.EDuplexMode.Simplex
          Return Duplex.Simplex
        Case ITaskProc.EDuplexMode.Vertical, ITaskProc.EDuplexMode.Horizontal
          Return If(m_PrintDocument.PrinterSettings.CanDuplex, CType(nDuplexMode, Duplex), Duplex.Simplex)
        Case Else
          Return m_PrintDocument.PrinterSettings.Duplex
      End Select
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::GetDuplex() failed. Exception message = " & ex.Message)
    End Try
    Return Duplex.Default
  End Function

  ''' <summary>
  ''' AsInPrinter gives the default resolution, Draft to High (-1 to -4) the printer's resolution of
  ''' that kind, and a positive id the resolution of that many dots per inch.
  ''' </summary>
  Public Overrides Function GetResolution(nResolutionID As Integer) As System.Drawing.Printing.PrinterResolution
    If Not CreatePrintDocument() Then Return Nothing
    Try
      If nResolutionID = ITaskProc.EPrinterResolution.AsInPrinter Then
        Return m_PrintDocument.DefaultPageSettings.PrinterResolution
      End If
      For Each res As System.Drawing.Printing.PrinterResolution In m_PrintDocument.PrinterSettings.PrinterResolutions
        If (nResolutionID < 0 AndAlso res.Kind = CType(nResolutionID, PrinterResolutionKind)) OrElse
           (nResolutionID > 0 AndAlso res.Kind = PrinterResolutionKind.Custom AndAlso res.X = nResolutionID) Then
          Return res
        End If
      Next
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::GetResolution() failed. Exception message = " & ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' The page's paper size, printable area and hard margins, in hundredths of an inch.
  ''' </summary>
  Public Overrides Function GetPageSettingsStorage(ev As QueryPageSettingsEventArgs) As CPageSettingsStorage
    If IsNothing(ev) Then Return Nothing
    Return ReadPageSettings(ev.PageSettings)
  End Function

  ''' <summary>
  ''' The same for the printer's default page settings on the given paper.
  ''' </summary>
  Public Overrides Function GetPageSettingsStorage(pageSize As PaperSize) As CPageSettingsStorage
    If Not CreatePrintDocument() Then Return Nothing
    Try
      Dim pgs As PageSettings = CType(m_PrintDocument.DefaultPageSettings.Clone(), PageSettings)
      If Not IsNothing(pageSize) Then pgs.PaperSize = pageSize
      Return ReadPageSettings(pgs)
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::GetPageSettingsStorage() failed. Exception message = " & ex.Message)
    End Try
    Return Nothing
  End Function

  Private Function ReadPageSettings(pgs As PageSettings) As CPageSettingsStorage
    Try
      ' A printer that reports no printable area (libgdiplus under Mono reports none) is taken to
      ' print the whole paper.
      Dim area As RectangleF = pgs.PrintableArea
      If area.Width <= 0 OrElse area.Height <= 0 Then area = New RectangleF(0, 0, pgs.PaperSize.Width, pgs.PaperSize.Height)
      Return New CPageSettingsStorage() With {
        .HardMarginX = pgs.HardMarginX,
        .HardMarginY = pgs.HardMarginY,
        .PrintableArea = area,
        .PaperSize = New Size(pgs.PaperSize.Width, pgs.PaperSize.Height)}
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::ReadPageSettings() failed. Exception message = " & ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' The PrintDocument is let go, so the next job opens the printer afresh.
  ''' </summary>
  Public Overrides Sub ReleaseSession()
    DeletePrintDocument()
  End Sub

  ''' <summary>
  ''' Copies, collation, duplex, paper, tray, orientation, colour and resolution of the job go into
  ''' the PrintDocument; the "as in printer" values leave the printer's own. The ticket handler is
  ''' for the RichFramework holder and is not called here.
  ''' </summary>
  Public Overrides Sub ChangePrinterSettings(prnSettings As ITaskProc.CPrintSettings, sPrintJobName As String, setPageSourceHandlers As SetPageSourceDelegate)
    If Not CreatePrintDocument() Then
      Throw New Exception("CPrinterAbilitiesHolder_PD::ChangePrinterSettings() failed. Invalid printer '" & m_sPrinterName & "'")
    End If
    m_PrintDocument.DocumentName = If(sPrintJobName, "")
    Dim ps As PrinterSettings = m_PrintDocument.PrinterSettings
    Dim pgs As PageSettings = m_PrintDocument.DefaultPageSettings
    ps.Copies = CShort(Math.Max(1, prnSettings.nCopies))
    Select Case prnSettings.nCollate
      Case ITaskProc.ECollationMode.ByDocuments
        ps.Collate = True
      Case ITaskProc.ECollationMode.ByPages
        ps.Collate = False
    End Select
    If prnSettings.nDuplexMode <> ITaskProc.EDuplexMode.AsInPrinter Then
      ps.Duplex = GetDuplex(prnSettings.nDuplexMode)
    End If
    If prnSettings.nPaperSizeID >= 0 Then
      Dim paper As PaperSize = GetPageSize(CType(prnSettings.nPaperSizeID, ITaskProc.EPaperSizeId))
      If Not IsNothing(paper) Then pgs.PaperSize = paper
    End If
    If prnSettings.nSourceTrayID >= 0 Then
      Dim src As PaperSource = GetPaperSource(CType(prnSettings.nSourceTrayID, ITaskProc.ESourceTrayId))
      If Not IsNothing(src) Then pgs.PaperSource = src
    End If
    Select Case prnSettings.nPageOrientation
      Case ITaskProc.EPageOrientation.Portrait, ITaskProc.EPageOrientation.Landscape
        pgs.Landscape = GetLandscape(prnSettings.nPageOrientation)
    End Select
    Select Case prnSettings.nColorMode
      Case ITaskProc.EPrinterColorMode.Grayscale
        pgs.Color = False
      Case ITaskProc.EPrinterColorMode.Color
        pgs.Color = True
    End Select
    If prnSettings.nResolutionID <> ITaskProc.EPrinterResolution.AsInPrinter Then
      Dim res As System.Drawing.Printing.PrinterResolution = GetResolution(prnSettings.nResolutionID)
      If Not IsNothing(res) Then pgs.PrinterResolution = res
    End If
  End Sub

  ''' <summary>
  ''' Prints the PrintDocument; qpsHanhler sets up each page and ppeHanhler draws it.
  ''' </summary>
  Public Overrides Function Print(qpsHanhler As QueryPageSettingsEventHandler, ppeHanhler As PrintPageEventHandler) As RC
    If Not CreatePrintDocument() Then Return RC.InvalidPrinterName
    If Not IsNothing(qpsHanhler) Then AddHandler m_PrintDocument.QueryPageSettings, qpsHanhler
    If Not IsNothing(ppeHanhler) Then AddHandler m_PrintDocument.PrintPage, ppeHanhler
    Try
      m_PrintDocument.Print()
      Return RC.Ok
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::Print() failed. Exception message = " & ex.Message)
      Return RC.PrintError
    Finally
      If Not IsNothing(qpsHanhler) Then RemoveHandler m_PrintDocument.QueryPageSettings, qpsHanhler
      If Not IsNothing(ppeHanhler) Then RemoveHandler m_PrintDocument.PrintPage, ppeHanhler
    End Try
  End Function

  Public Overrides Function Print(sPrintJobName As String, sTempXpsFile As String) As RC
    Return RC.UnsupportedFeature
  End Function

  Public Overrides Function GetPrintTicket() As Object
    Return Nothing
  End Function

  Public Overrides Function GetPrintCapabilities() As Object
    Return Nothing
  End Function

  Public Overrides Function GetDefaultPaperSize() As PaperSize
    If Not CreatePrintDocument() Then Return Nothing
    Try
      Return m_PrintDocument.DefaultPageSettings.PaperSize
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder_PD::GetDefaultPaperSize() failed. Exception message = " & ex.Message)
    End Try
    Return Nothing
  End Function

End Class
