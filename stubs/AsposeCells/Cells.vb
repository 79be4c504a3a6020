' Stand-in for Aspose.Cells (namespaces Aspose.Cells and Aspose.Cells.Rendering), holding only the
' members that 006_CaldaZa's CAsposeCellsHelper calls. Workbooks are read with ExcelDataReader
' (.xls, .xlsx, .xlsb, password-protected ones too, and .csv); other formats (.ods) are refused
' with a CellsException. There is no spreadsheet renderer here: a sheet's used cells are laid
' out as a plain table on pages of the sheet's paper size and orientation (PDFsharp for PDF
' output, System.Drawing.Printing for printers). Formulas, styles, charts and pictures are not
' shown. License.SetLicense unlocks nothing and needs no key.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace Aspose.Cells

    ''' <summary>
    ''' Loading fills a Workbook with one Worksheet for each sheet the reader returns. Each sheet
    ''' keeps its non-empty values, with their number formats, in sorted row and column
    ''' dictionaries. For .xlsx and .xlsm files the active tab is also read from the archive. Save
    ''' and WorkbookRender lay out the pages of the visible sheets, and SheetRender lays out one
    ''' sheet whatever its visibility. All three cut the page list to the PageIndex and PageCount
    ''' window before handing it to StandInLayout, which writes PDF or prints.
    ''' </summary>
    Public NotInheritable Class CellsHelper
        Public Shared Property DPI As Integer = 96
    End Class

    Public Class License
        ''' <summary>Accepts the licence stream and unlocks nothing: the stand-in has no licensing.</summary>
        Public Sub SetLicense(ByVal stream As Stream)
        End Sub
    End Class

    Public Enum ExceptionType
        FileFormat = 1
        IncorrectPassword = 2
        InvalidData = 3
    End Enum

    Public Class CellsException
        Inherits Exception
        Public Sub New(ByVal code As ExceptionType, ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
            Me.Code = code
        End Sub
        Public ReadOnly Property Code As ExceptionType
    End Class

    Public Enum LoadFormat
        Auto = 0
        Csv = 1
        Xlsx = 6
        Excel97To2003 = 5
    End Enum

    Public Enum LoadDataFilterOptions
        All = &H7FFFFFFF
    End Enum

    Public Class LoadFilter
        Public Sub New(ByVal options As LoadDataFilterOptions)
            LoadDataFilterOptions = options
        End Sub
        Public Property LoadDataFilterOptions As LoadDataFilterOptions
    End Class

    Public Class LoadOptions
        Public Sub New()
            Me.New(LoadFormat.Auto)
        End Sub
        Public Sub New(ByVal format As LoadFormat)
            LoadFormat = format
        End Sub
        Public Property LoadFormat As LoadFormat
        Public Property Password As String
        Public Property LoadFilter As LoadFilter
    End Class

    Public Class TxtLoadOptions
        Inherits LoadOptions
        Public Sub New()
            MyBase.New(LoadFormat.Csv)
        End Sub
        Public Property Separator As Char = ","c
    End Class

    Public Enum PdfOptimizationType
        Standard = 0
        MinimumSize = 1
    End Enum

    Public Enum PdfCompliance
        None = 0
        PdfA1a = 1
        PdfA1b = 2
    End Enum

    Public Class SaveOptions
        Public Property PageIndex As Integer = 0
        Public Property PageCount As Integer = Integer.MaxValue
    End Class

    Public Class PdfSaveOptions
        Inherits SaveOptions
        Public Property OptimizationType As PdfOptimizationType
        Public Property Compliance As PdfCompliance
    End Class

    Public Enum VisibilityType
        Visible = 0
        Hidden = 1
        VeryHidden = 2
    End Enum

    Public Enum PageOrientationType
        Landscape = 0
        Portrait = 1
    End Enum

    Public Enum PrintCommentsType
        PrintInPlace = 0
        PrintNoComments = 1
        PrintSheetEnd = 2
    End Enum

    ''' <summary>Paper kinds numbered as the printers' raw paper kinds (1 Letter, 9 A4, ...).</summary>
    Public Enum PaperSizeType
        Custom = 0
        PaperLetter = 1
        PaperTabloid = 3
        PaperLedger = 4
        PaperLegal = 5
        PaperExecutive = 7
        PaperA3 = 8
        PaperA4 = 9
        PaperA5 = 11
        PaperB4 = 12
        PaperB5 = 13
    End Enum

    Public Class PageSetup
        Public Property PaperSize As PaperSizeType = PaperSizeType.PaperA4
        Public Property Orientation As PageOrientationType = PageOrientationType.Portrait
        Public Property BlackAndWhite As Boolean
        Public Property PrintHeadings As Boolean
        Public Property PrintComments As PrintCommentsType = PrintCommentsType.PrintNoComments
        Public Property FitToPagesWide As Integer
        Public Property FitToPagesTall As Integer
        Public Property Zoom As Integer = 100

        Friend Sub CopyFrom(ByVal o As PageSetup)
            PaperSize = o.PaperSize : Orientation = o.Orientation : BlackAndWhite = o.BlackAndWhite
            PrintHeadings = o.PrintHeadings : PrintComments = o.PrintComments
            FitToPagesWide = o.FitToPagesWide : FitToPagesTall = o.FitToPagesTall : Zoom = o.Zoom
        End Sub

        ''' <summary>Paper width and height in points, turned for landscape.</summary>
        Friend Function PaperPoints() As Drawing.SizeF
            Dim inch As Drawing.SizeF
            Select Case PaperSize
                Case PaperSizeType.PaperLetter : inch = New Drawing.SizeF(8.5F, 11.0F)
                Case PaperSizeType.PaperTabloid : inch = New Drawing.SizeF(11.0F, 17.0F)
                Case PaperSizeType.PaperLedger : inch = New Drawing.SizeF(17.0F, 11.0F)
                Case PaperSizeType.PaperLegal : inch = New Drawing.SizeF(8.5F, 14.0F)
                Case PaperSizeType.PaperExecutive : inch = New Drawing.SizeF(7.25F, 10.5F)
                Case PaperSizeType.PaperA3 : inch = New Drawing.SizeF(11.69F, 16.54F)
                Case PaperSizeType.PaperA5 : inch = New Drawing.SizeF(5.83F, 8.27F)
                Case PaperSizeType.PaperB4 : inch = New Drawing.SizeF(9.84F, 13.9F)
                Case PaperSizeType.PaperB5 : inch = New Drawing.SizeF(6.93F, 9.84F)
                Case Else : inch = New Drawing.SizeF(8.27F, 11.69F)
            End Select
            Dim w As Single = inch.Width * 72, h As Single = inch.Height * 72
            If (Orientation = PageOrientationType.Landscape) <> (w > h) Then Return New Drawing.SizeF(h, w)
            Return New Drawing.SizeF(w, h)
        End Function
    End Class

    Public Class Cell
        Friend Sub New(ByVal value As Object, ByVal format As String)
            Me.Value = value
            Me.NumberFormat = format
        End Sub
        Public ReadOnly Property Value As Object
        Friend ReadOnly NumberFormat As String

        ''' <summary>The value as text: dates by the culture's date (and time) pattern, numbers with
        ''' up to 15 significant digits, percent formats as percent.</summary>
        Public ReadOnly Property DisplayStringValue As String
            Get
                If Value Is Nothing Then Return ""
                If TypeOf Value Is Date Then
                    Dim d As Date = CDate(Value)
                    Return If(d.TimeOfDay = TimeSpan.Zero, d.ToShortDateString(), d.ToString(CultureInfo.CurrentCulture))
                End If
                If TypeOf Value Is Double Then
                    Dim v As Double = CDbl(Value)
                    If NumberFormat IsNot Nothing AndAlso NumberFormat.Contains("%") Then Return (v * 100).ToString("0.##", CultureInfo.CurrentCulture) & "%"
                    Return v.ToString("G15", CultureInfo.CurrentCulture)
                End If
                If TypeOf Value Is Boolean Then Return If(CBool(Value), "TRUE", "FALSE")
                Return Convert.ToString(Value, CultureInfo.CurrentCulture)
            End Get
        End Property
    End Class

    Public Class Cells
        Friend ReadOnly m_rows As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, Cell))

        Friend Sub SetCell(ByVal row As Integer, ByVal col As Integer, ByVal c As Cell)
            Dim r As SortedDictionary(Of Integer, Cell) = Nothing
            If Not m_rows.TryGetValue(row, r) Then
                r = New SortedDictionary(Of Integer, Cell)
                m_rows.Add(row, r)
            End If
            r(col) = c
        End Sub

        ''' <summary>The cell, or Nothing where the sheet holds no value.</summary>
        Public Function GetCell(ByVal row As Integer, ByVal column As Integer) As Cell
            Dim r As SortedDictionary(Of Integer, Cell) = Nothing
            Dim c As Cell = Nothing
            If m_rows.TryGetValue(row, r) AndAlso r.TryGetValue(column, c) Then Return c
            Return Nothing
        End Function

        ''' <summary>Zero-based index of the last row holding a value; -1 for an empty sheet.</summary>
        Public ReadOnly Property MaxDataRow As Integer
            Get
                Return If(m_rows.Count = 0, -1, m_rows.Keys.Max())
            End Get
        End Property

        Public ReadOnly Property MaxDataColumn As Integer
            Get
                Return If(m_rows.Count = 0, -1, m_rows.Values.Max(Function(r) r.Keys.Max()))
            End Get
        End Property
    End Class

    Public Class Worksheet
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public Property Name As String
        Public Property VisibilityType As VisibilityType = VisibilityType.Visible
        Public ReadOnly Property PageSetup As New PageSetup()
        Public Property Cells As New Cells()

        ''' <summary>Makes this sheet a copy of source: name, visibility, page setup and values.</summary>
        Public Sub Copy(ByVal source As Worksheet)
            Name = source.Name
            VisibilityType = source.VisibilityType
            PageSetup.CopyFrom(source.PageSetup)
            Cells = New Cells()
            For Each r In source.Cells.m_rows
                For Each c In r.Value
                    Cells.SetCell(r.Key, c.Key, c.Value)
                Next
            Next
        End Sub
    End Class

    Public Class WorksheetCollection
        Implements IEnumerable(Of Worksheet)
        Friend ReadOnly m_list As New List(Of Worksheet)

        Default Public ReadOnly Property Item(ByVal index As Integer) As Worksheet
            Get
                Return m_list(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property
        Public Property ActiveSheetIndex As Integer

        Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
            Return m_list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_list.GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Implements IDisposable

        Public ReadOnly Property Worksheets As New WorksheetCollection()

        ''' <summary>A new workbook with one empty sheet.</summary>
        Public Sub New()
            Worksheets.m_list.Add(New Worksheet("Sheet1"))
        End Sub

        Public Sub New(ByVal sFile As String)
            Me.New(sFile, New LoadOptions(LoadFormat.Auto))
        End Sub

        Public Sub New(ByVal sFile As String, ByVal options As LoadOptions)
            Dim txt As TxtLoadOptions = TryCast(options, TxtLoadOptions)
            Dim ext As String = Path.GetExtension(sFile).ToLowerInvariant()
            Try
                Using fs As New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim cfg As New ExcelDataReader.ExcelReaderConfiguration With {.Password = options?.Password}
                    Dim reader As ExcelDataReader.IExcelDataReader
                    If txt IsNot Nothing OrElse ext = ".csv" OrElse ext = ".txt" Then
                        cfg.AutodetectSeparators = New Char() {If(txt Is Nothing, ","c, txt.Separator)}
                        reader = ExcelDataReader.ExcelReaderFactory.CreateCsvReader(fs, cfg)
                    Else
                        reader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs, cfg)
                    End If
                    Using reader
                        Do
                            Dim ws As New Worksheet(If(String.IsNullOrEmpty(reader.Name), "Sheet" & (Worksheets.Count + 1), reader.Name))
                            Select Case If(reader.VisibleState, "").ToLowerInvariant()
                                Case "hidden" : ws.VisibilityType = VisibilityType.Hidden
                                Case "veryhidden" : ws.VisibilityType = VisibilityType.VeryHidden
                            End Select
                            Dim row As Integer = 0
                            While reader.Read()
                                For col As Integer = 0 To reader.FieldCount - 1
                                    Dim v As Object = reader.GetValue(col)
                                    If v IsNot Nothing AndAlso Not (TypeOf v Is String AndAlso CStr(v).Length = 0) Then
                                        ws.Cells.SetCell(row, col, New Cell(v, reader.GetNumberFormatString(col)))
                                    End If
                                Next
                                row += 1
                            End While
                            Worksheets.m_list.Add(ws)
                        Loop While reader.NextResult()
                    End Using
                End Using
            Catch ex As ExcelDataReader.Exceptions.InvalidPasswordException
                Throw New CellsException(ExceptionType.IncorrectPassword, ex.Message, ex)
            Catch ex As CellsException
                Throw
            Catch ex As Exception
                Throw New CellsException(ExceptionType.FileFormat, ex.Message, ex)
            End Try
            If Worksheets.Count = 0 Then Worksheets.m_list.Add(New Worksheet("Sheet1"))
            ' Only .xlsx and .xlsm files get their active tab read here. Every other format leaves
            ' ActiveSheetIndex at 0, whereas Aspose.Cells takes the active sheet from the file for
            ' the formats it loads.
            If ext = ".xlsx" OrElse ext = ".xlsm" Then Worksheets.ActiveSheetIndex = XlsxActiveTab(sFile, Worksheets.Count)
        End Sub

        ' The active tab that an .xlsx names in its workbook view (an encrypted file gives 0).
        Private Shared Function XlsxActiveTab(ByVal sFile As String, ByVal nSheets As Integer) As Integer
            Try
                Using z As ZipArchive = ZipFile.OpenRead(sFile)
                    Dim e As ZipArchiveEntry = z.GetEntry("xl/workbook.xml")
                    If e Is Nothing Then Return 0
                    Using sr As New StreamReader(e.Open())
                        Dim m As Match = Regex.Match(sr.ReadToEnd(), "<(?:\w+:)?workbookView\b[^>]*\bactiveTab=""(\d+)""")
                        If m.Success Then Return Math.Min(nSheets - 1, Integer.Parse(m.Groups(1).Value))
                    End Using
                End Using
            Catch
            End Try
            Return 0
        End Function

        ''' <summary>Writes the visible sheets' pages (in the options' page window) as PDF.</summary>
        Public Sub Save(ByVal sFile As String, ByVal options As SaveOptions)
            Dim pdf As PdfSaveOptions = TryCast(options, PdfSaveOptions)
            If pdf Is Nothing AndAlso Not sFile.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The stand-in writes PDF only.")
            End If
            Dim pages As List(Of StandInPage) = SheetPages.Window(SheetPages.OfWorkbook(Me), options?.PageIndex, options?.PageCount)
            If pages.Count = 0 Then Throw New CellsException(ExceptionType.InvalidData, "There is nothing to print in the workbook.")
            StandInLayout.SavePdf(pages, sFile, pdfA:=pdf IsNot Nothing AndAlso pdf.Compliance <> PdfCompliance.None)
        End Sub

        ''' <summary>
        ''' This is empty in the stub, unlike Aspose.Cells, whose Workbook.Dispose releases the
        ''' workbook's resources. The file stream used for loading is already closed when the
        ''' constructor returns.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Enum PrintingPageType
        [Default] = 0
        IgnoreBlank = 1
        IgnoreStyle = 2
    End Enum

    ''' <summary>Lays out sheets as plain tables (not part of the vendor's API).</summary>
    Friend Module SheetPages
        Private Const Margin As Double = 36
        Private Const FontSize As Double = 9

        Public Function OfWorkbook(ByVal wb As Workbook) As List(Of StandInPage)
            Dim res As New List(Of StandInPage)
            For Each ws As Worksheet In wb.Worksheets
                If ws.VisibilityType = VisibilityType.Visible Then res.AddRange(OfSheet(ws))
            Next
            Return res
        End Function

        Public Function Window(ByVal pages As List(Of StandInPage), ByVal index As Integer?, ByVal count As Integer?) As List(Of StandInPage)
            Dim first As Integer = Math.Max(0, If(index, 0))
            Dim n As Long = If(count, Integer.MaxValue)
            Return pages.Skip(first).Take(CInt(Math.Min(n, Integer.MaxValue))).ToList()
        End Function

        Private Function ColumnName(ByVal col As Integer) As String
            Dim s As String = ""
            col += 1
            While col > 0
                Dim m As Integer = (col - 1) Mod 26
                s = ChrW(65 + m) & s
                col = (col - m) \ 26
            End While
            Return s
        End Function

        ''' <summary>Pages of one sheet: columns as wide as their longest text (at most 3 inches),
        ''' split down then across; fit-to-one-page and zoom scale the table.</summary>
        Public Function OfSheet(ByVal ws As Worksheet) As List(Of StandInPage)
            Dim pages As New List(Of StandInPage)
            Dim maxRow As Integer = ws.Cells.MaxDataRow, maxCol As Integer = ws.Cells.MaxDataColumn
            If maxRow < 0 Then Return pages
            Dim ps As PageSetup = ws.PageSetup
            Dim paper As Drawing.SizeF = ps.PaperPoints()
            Dim font = StandInLayout.MakeFont("Arial", FontSize, False)
            Dim heads As Integer = If(ps.PrintHeadings, 1, 0)
            ' Column widths (index 0 holds the row headings when they are printed).
            Dim widths As New List(Of Double)
            If heads = 1 Then widths.Add(StandInLayout.MeasureWidth((maxRow + 1).ToString(), font) + 6)
            For c As Integer = 0 To maxCol
                Dim w As Double = If(heads = 1, StandInLayout.MeasureWidth(ColumnName(c), font), 20)
                For r As Integer = 0 To maxRow
                    Dim cell As Cell = ws.Cells.GetCell(r, c)
                    If cell IsNot Nothing Then w = Math.Max(w, StandInLayout.MeasureWidth(cell.DisplayStringValue, font))
                Next
                widths.Add(Math.Min(216, w + 6))
            Next
            Dim rowH As Double = FontSize * 1.5
            Dim areaW As Double = paper.Width - 2 * Margin, areaH As Double = paper.Height - 2 * Margin
            Dim scale As Double = If(ps.Zoom > 0, ps.Zoom / 100.0, 1.0)
            If ps.FitToPagesWide = 1 AndAlso ps.FitToPagesTall = 1 Then
                scale = Math.Min(1.0, Math.Min(areaW / widths.Sum(), areaH / ((maxRow + 1 + heads) * rowH)))
            End If
            ' Column bands that fit the page width, and row bands that fit its height.
            Dim bands As New List(Of Tuple(Of Integer, Integer))
            Dim start As Integer = heads
            While start < widths.Count
                Dim sum As Double = If(heads = 1, widths(0), 0), e As Integer = start
                While e < widths.Count AndAlso (e = start OrElse (sum + widths(e)) * scale <= areaW)
                    sum += widths(e)
                    e += 1
                End While
                bands.Add(Tuple.Create(start, e - 1))
                start = e
            End While
            Dim rowsPerPage As Integer = Math.Max(1, CInt(Math.Floor(areaH / (rowH * scale))) - heads)
            For Each band In bands
                For r0 As Integer = 0 To maxRow Step rowsPerPage
                    Dim page As New StandInPage With {.Width = paper.Width, .Height = paper.Height}
                    Dim y As Double = Margin
                    Dim rows As New List(Of Integer)
                    If heads = 1 Then rows.Add(-1)
                    For r As Integer = r0 To Math.Min(maxRow, r0 + rowsPerPage - 1)
                        rows.Add(r)
                    Next
                    For Each r As Integer In rows
                        Dim x As Double = Margin
                        Dim cols As New List(Of Integer)
                        If heads = 1 Then cols.Add(-1)
                        For c As Integer = band.Item1 To band.Item2
                            cols.Add(c - heads)
                        Next
                        For Each c As Integer In cols
                            Dim w As Double = widths(c + heads) * scale
                            Dim text As String = Nothing
                            If r < 0 AndAlso c >= 0 Then
                                text = ColumnName(c)
                            ElseIf c < 0 AndAlso r >= 0 Then
                                text = (r + 1).ToString()
                            ElseIf r >= 0 AndAlso c >= 0 Then
                                text = ws.Cells.GetCell(r, c)?.DisplayStringValue
                            End If
                            If Not String.IsNullOrEmpty(text) Then
                                page.Items.Add(New StandInItem With {.Kind = "text", .X = x + 2 * scale, .Y = y + 2 * scale, .Text = text, .FontSize = FontSize * scale, .Bold = r < 0 OrElse c < 0})
                            End If
                            page.Items.Add(New StandInItem With {.Kind = "line", .X = x, .Y = y + rowH * scale, .W = w, .H = 0, .Color = Drawing.Color.Gray})
                            x += w
                        Next
                        y += rowH * scale
                    Next
                    pages.Add(page)
                Next
            Next
            Return pages
        End Function
    End Module
End Namespace

Namespace Aspose.Cells.Rendering

    ''' <summary>
    ''' The stub reads only PageIndex and PageCount from these options. PrintingPage and
    ''' PrintWithStatusDialog, which Aspose.Cells applies when rendering and printing, change
    ''' nothing here.
    ''' </summary>
    Public Class ImageOrPrintOptions
        Public Property PrintingPage As PrintingPageType = PrintingPageType.Default
        Public Property PrintWithStatusDialog As Boolean = True
        Public Property PageIndex As Integer = 0
        Public Property PageCount As Integer = Integer.MaxValue
    End Class

    ''' <summary>Pages of the workbook's visible sheets, in the options' page window.</summary>
    Public Class WorkbookRender
        Private ReadOnly m_pages As List(Of StandInPage)
        Public Sub New(ByVal wb As Workbook, ByVal options As ImageOrPrintOptions)
            m_pages = SheetPages.Window(SheetPages.OfWorkbook(wb), options?.PageIndex, options?.PageCount)
        End Sub
        Public ReadOnly Property PageCount As Integer
            Get
                Return m_pages.Count
            End Get
        End Property
        Public Sub ToPrinter(ByVal ps As System.Drawing.Printing.PrinterSettings, ByVal jobName As String)
            StandInLayout.PrintPages(m_pages, ps, Nothing, jobName, 1, m_pages.Count)
        End Sub
    End Class

    Public Class SheetRender
        Private ReadOnly m_pages As List(Of StandInPage)
        Public Sub New(ByVal ws As Worksheet, ByVal options As ImageOrPrintOptions)
            m_pages = SheetPages.Window(SheetPages.OfSheet(ws), options?.PageIndex, options?.PageCount)
        End Sub
        Public ReadOnly Property PageCount As Integer
            Get
                Return m_pages.Count
            End Get
        End Property
        Public Sub ToPrinter(ByVal ps As System.Drawing.Printing.PrinterSettings, ByVal jobName As String)
            StandInLayout.PrintPages(m_pages, ps, Nothing, jobName, 1, m_pages.Count)
        End Sub
    End Class
End Namespace
