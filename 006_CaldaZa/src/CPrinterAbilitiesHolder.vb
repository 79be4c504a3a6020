' Abstract base for printer capability holders that matches requested page sizes to the papers a
' named printer offers. CreatePrintDocument lazily builds and validates one PrintDocument for
' m_sPrinterName, so the name must be set before any lookup. FillPaperSizeIDsDict copies the
' printer's paper list into m_PaperSizeIDsDict keyed by RawKind, and DeterminatePageFormat
' searches that dictionary for the best fit. GetPageSize and FindPageSize are the entry points
' that fill the dictionary first. Derived classes supply the default paper, trays, duplex,
' resolution and the printing itself.
Imports System.Drawing
Imports System.Drawing.Printing
Imports Utils

Friend MustInherit Class CPrinterAbilitiesHolder
  Implements IDisposable

#Region "Private members"
  ''' <summary>
  ''' Match cache keyed by the requested size as (shorter side, longer side); entries are only ever
  ''' added, never replaced or removed.
  ''' </summary>
  Private m_DeterminatedPageFormatDictionary As New Dictionary(Of System.Drawing.SizeF, PaperSize)

#End Region

#Region "Protected members"
  ''' <summary>
  ''' Filled once; a non-empty dictionary is taken to mean the printer's paper list has already been
  ''' read.
  ''' </summary>
  Protected m_PaperSizeIDsDict As New Dictionary(Of Integer, PaperSize)
  Protected m_PrintDocument As PrintDocument = Nothing
  Protected m_sPrinterName As String = Nothing
  Protected m_sLogFilePath As String = Nothing
#End Region

#Region "Protected methods"
  ''' <summary>
  ''' Creates instance of printdoc
  ''' </summary>
  Protected Function CreatePrintDocument() As Boolean
    If String.IsNullOrEmpty(m_sPrinterName) Then
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder::CreatePrintDocument() failed. Invalid printer name.")
      Return False
    End If
    Try

      ' An existing document is reused with the printer name it was created with; a new name only
      ' applies after DeletePrintDocument.
      If IsNothing(m_PrintDocument) Then
        m_PrintDocument = New PrintDocument
        m_PrintDocument.PrinterSettings.PrinterName = m_sPrinterName
        ' StandardPrintController prints without the status dialog of PrintDocument's default
        ' controller.
        m_PrintDocument.PrintController = New StandardPrintController()
      End If
      ' Both a new and a reused document are rechecked against the printer on each call.
      Return IsValid()
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder::CreatePrintDocument() failed. Exception message = " & ex.Message)
      Return False
    End Try

  End Function

  Protected Sub DeletePrintDocument()
    Try
      If Not IsNothing(m_PrintDocument) Then
        m_PrintDocument.Dispose()
        ' Clearing the field makes the next CreatePrintDocument build a fresh document.
        m_PrintDocument = Nothing
      End If
    Catch ex As Exception

    End Try
  End Sub

  Protected Function FillPaperSizeIDsDict() As Boolean
    ' If the printer reports no papers the dictionary stays empty, so the list is read again on
    ' every call.
    If m_PaperSizeIDsDict.Any Then
      Return True
    End If

    If Not CreatePrintDocument() Then
      Return False
    End If

    Try

      For Each SinglePaperSize As PaperSize In m_PrintDocument.PrinterSettings.PaperSizes
        ' For a duplicate RawKind the last size reported is kept, as in the print settings' paper list.
        m_PaperSizeIDsDict(SinglePaperSize.RawKind) = SinglePaperSize
      Next
      Return True

    Catch ex As Exception
      Return False
    End Try

  End Function
#End Region

#Region "Public methods"


  Public Function FindPageSize(size As System.Drawing.SizeF) As PaperSize
    ' The fill result is ignored; on failure the search below still runs, with only the default
    ' paper as candidate.
    FillPaperSizeIDsDict()
    Return DeterminatePageFormat(size)
  End Function


  Public Function GetPageSize(sizeID As ITaskProc.EPaperSizeId) As PaperSize

    Select Case sizeID
      Case ITaskProc.EPaperSizeId.AsInPrinter
        Return GetDefaultPaperSize()
      ' Non-negative IDs are used directly as RawKind keys; an unknown key throws, is caught, and
      ' Nothing is returned, as for any other negative ID.
      Case Is >= 0
        Try
          FillPaperSizeIDsDict()
          Return m_PaperSizeIDsDict.Item(sizeID)
        Catch ex As Exception
        End Try
    End Select
    Return Nothing
  End Function

  Public Function ValidatePrinter() As Boolean
    Return CreatePrintDocument()
  End Function

  Private Function IsValid() As Boolean
    If IsNothing(m_PrintDocument) Then
      Return False
    End If

    Try
      If m_PrintDocument.PrinterSettings.IsValid = True Then
        Return True
      Else
        CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder::IsValid() failed.")
      End If
    Catch ex As Exception
      CLogging.ErrorMsgToLog(m_sLogFilePath, "CPrinterAbilitiesHolder::IsValid() failed. Exception message = " & ex.Message)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Determinates one of standart print page format by it size
  ''' </summary>
  Public Function DeterminatePageFormat(size As System.Drawing.SizeF) As PaperSize
    Dim DeterminatedPaperSize As PaperSize
    Try
      ' Results are cached by the shorter and longer side, so both orientations share one entry.
      ' A missing key throws and falls through to a fresh search.
      Return m_DeterminatedPageFormatDictionary(GetPageFormatKey(size))
    Catch ex As Exception
    End Try
    ' Sorting the sides makes portrait and landscape requests compare alike.
    Dim NewMinDimension As Single = System.Math.Min(size.Width, size.Height)
    Dim NewMaxDimension As Single = System.Math.Max(size.Width, size.Height)

    DeterminatedPaperSize = GetDefaultPaperSize()
    Dim PageFormatTolerance As Integer = CCommon.GetPageFormatTolerance(New SizeF(NewMinDimension, NewMaxDimension))
    Dim MinDimension As Integer = System.Math.Min(DeterminatedPaperSize.Width, DeterminatedPaperSize.Height)
    Dim MaxDimension As Integer = System.Math.Max(DeterminatedPaperSize.Width, DeterminatedPaperSize.Height)
    ' Euclidean distance between sorted sides, seeded with the default paper so a result exists
    ' even with an empty dictionary; PaperSize sizes are in hundredths of an inch, so the request
    ' must use the same units.
    Dim MinSS As Decimal = System.Math.Sqrt((MinDimension - NewMinDimension) * (MinDimension - NewMinDimension) + (MaxDimension - NewMaxDimension) * (MaxDimension - NewMaxDimension))
    Dim bIsBigFormat As Boolean = False
    ' First pass, in dictionary order: stops at the first paper strictly larger on both sides,
    ' otherwise keeps the nearest one.
    For Each CurrentPSize As KeyValuePair(Of Integer, PaperSize) In m_PaperSizeIDsDict
      MinDimension = System.Math.Min(CurrentPSize.Value.Width, CurrentPSize.Value.Height)
      MaxDimension = System.Math.Max(CurrentPSize.Value.Width, CurrentPSize.Value.Height)
      Dim CurrentSS As System.Double = System.Math.Sqrt((MinDimension - NewMinDimension) * (MinDimension - NewMinDimension) + (MaxDimension - NewMaxDimension) * (MaxDimension - NewMaxDimension))
      If MinDimension > NewMinDimension And MaxDimension > NewMaxDimension Then
        DeterminatedPaperSize = CurrentPSize.Value
        MinSS = CurrentSS
        bIsBigFormat = True
        Exit For
      Else
        If CurrentSS < MinSS Then
          DeterminatedPaperSize = CurrentPSize.Value
          MinSS = CurrentSS
        End If
      End If
    Next
    ' With no paper covering the request, the nearest one is returned here without being added to
    ' the cache.
    If Not bIsBigFormat Then Return DeterminatedPaperSize
    For Each CurrentPSize As KeyValuePair(Of Integer, PaperSize) In m_PaperSizeIDsDict
      MinDimension = System.Math.Min(CurrentPSize.Value.Width, CurrentPSize.Value.Height)
      MaxDimension = System.Math.Max(CurrentPSize.Value.Width, CurrentPSize.Value.Height)
      ' A paper within tolerance on both sides wins at once; e.g. tolerance 10, request 820x1160
      ' and paper 827x1169 differ by 7 and 9, so it is chosen.
      If System.Math.Abs(NewMinDimension - MinDimension) <= PageFormatTolerance And System.Math.Abs(NewMaxDimension - MaxDimension) <= PageFormatTolerance Then
        DeterminatedPaperSize = CurrentPSize.Value
        Exit For
      End If
      Dim CurrentSS As Decimal = System.Math.Sqrt((MinDimension - NewMinDimension) * (MinDimension - NewMinDimension) + (MaxDimension - NewMaxDimension) * (MaxDimension - NewMaxDimension))
      ' Otherwise a paper may replace the current choice only if it is at most the tolerance
      ' smaller on each side and closer than the covering paper found in the first pass.
      Dim bIsBigger As Boolean = ((MinDimension + PageFormatTolerance > NewMinDimension) And (MaxDimension + PageFormatTolerance > NewMaxDimension))
      If CurrentSS < MinSS And bIsBigger Then
        DeterminatedPaperSize = CurrentPSize.Value
        MinSS = CurrentSS
      End If
    Next
    m_DeterminatedPageFormatDictionary.Add(GetPageFormatKey(size), DeterminatedPaperSize)
    Return DeterminatedPaperSize
  End Function

  Private Shared Function GetPageFormatKey(size As System.Drawing.SizeF) As System.Drawing.SizeF
    ' E.g. 1169x827 and 827x1169 both give the key 827x1169.
    Return New System.Drawing.SizeF(System.Math.Min(size.Width, size.Height), System.Math.Max(size.Width, size.Height))
  End Function
#End Region

#Region "Public must implement methods"
  Public MustOverride Sub Dispose() Implements IDisposable.Dispose
  ''' <summary>
  ''' This and GetPrintTicket/GetPrintCapabilities give the System.Printing objects as Object: Mono
  ''' has no System.Printing, and an override naming its types there stops the holder from loading,
  ''' System.Drawing printing included.
  ''' </summary>
  Public MustOverride Function FindPageMediaSize(size As System.Drawing.SizeF) As Object
  ''' <summary>
  ''' Returns PaperSource object by Task spesified EPaperSourceID
  ''' </summary>
  Public MustOverride Function GetPaperSource(nSourceTrayID As ITaskProc.ESourceTrayId) As PaperSource
  Public MustOverride Function GetLandscape(nPageOrientation As ITaskProc.EPageOrientation) As Boolean
  Public MustOverride Function GetDuplex(nDuplexMode As ITaskProc.EDuplexMode) As Duplex
  Public MustOverride Function GetResolution(nResolutionID As Integer) As System.Drawing.Printing.PrinterResolution
  Public MustOverride Function GetPageSettingsStorage(ev As QueryPageSettingsEventArgs) As CPageSettingsStorage
  Public MustOverride Function GetPageSettingsStorage(pageSize As PaperSize) As CPageSettingsStorage
  ''' <summary>
  ''' Releases spooler process
  ''' </summary>
  Public MustOverride Sub ReleaseSession()
  Public MustOverride Sub ChangePrinterSettings(prnSettings As ITaskProc.CPrintSettings, sPrintJobName As String, setPageSourceHandlers As SetPageSourceDelegate)
  Public MustOverride Function Print(qpsHanhler As System.Drawing.Printing.QueryPageSettingsEventHandler, ppeHanhler As System.Drawing.Printing.PrintPageEventHandler) As RC
  Public MustOverride Function Print(sPrintJobName As String, sTempXpsFile As String) As RC
  Public MustOverride Function GetPrintTicket() As Object
  Public MustOverride Function GetPrintCapabilities() As Object
  ''' <summary>
  ''' Used for ITaskProc.EPaperSizeId.AsInPrinter and as the search baseline in
  ''' DeterminatePageFormat, which reads its Width and Height, so it must not return Nothing.
  ''' </summary>
  Public MustOverride Function GetDefaultPaperSize() As PaperSize

#End Region

End Class
