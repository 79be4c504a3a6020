' Stand-in for Microsoft Excel's automation server (ProgId "Excel.Application"), with the members that
' 006_CaldaZa's CExcelHelper calls late-bound: application settings, Workbooks.Open/OpenText/Item/Close,
' Worksheets (1-based and by name), ActiveSheet, Previous/Copy/Delete, PageSetup with Pages.Count,
' UsedRange and Cells(row, col).Value2, ExportAsFixedFormat, SaveAs and PrintOut. Sheets and cells come
' from .xlsx/.ods/.csv files (one empty sheet for other formats); a sheet prints 50 rows a page
' (35 in landscape, more or fewer by Zoom, at most FitToPagesTall pages when Zoom is False).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace HostPrograms.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        ''' <summary>The code Excel gives for a file it cannot open (and for a wrong password).</summary>
        Public Const E_EXCEL As Integer = &H800A03EC

        Public Property Visible As Boolean
        ''' <summary>
        ''' Always 0 in this stub, whereas Excel gives the handle of its main window.
        ''' </summary>
        Public ReadOnly Property Hwnd As Integer
        Public Property UserControl As Boolean
        Public Property Interactive As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property EnableLargeOperationAlert As Boolean = True
        Public Property AlertBeforeOverwriting As Boolean = True
        Public Property FeatureInstall As Integer
        Public ReadOnly Property Version As String = "16.0"
        Public Property AutomationSecurity As Integer = 1
        Public Property FileValidation As Integer
        Public Property PrintCommunication As Boolean = True
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' The last workbook opened that is still open, or Nothing when none is; Excel
                ' returns the workbook of the active window instead.
                Return Workbooks.Last()
            End Get
        End Property

        Public Sub Quit()
            Workbooks.Close()
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly m_App As Application
        Private ReadOnly m_List As New List(Of Workbook)

        Friend Sub New(ByVal app As Application)
            m_App = app
        End Sub

        Public Function Open(ByVal Filename As Object, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Password As Object = Nothing, Optional ByVal WriteResPassword As Object = Nothing,
                             Optional ByVal IgnoreReadOnlyRecommended As Object = Nothing, Optional ByVal Origin As Object = Nothing, Optional ByVal Delimiter As Object = Nothing,
                             Optional ByVal Editable As Object = Nothing, Optional ByVal Notify As Object = Nothing, Optional ByVal Converter As Object = Nothing,
                             Optional ByVal AddToMru As Object = Nothing, Optional ByVal Local As Object = Nothing, Optional ByVal CorruptLoad As Object = Nothing) As Workbook
            ' Only Filename is used, so Password, ReadOnly, Delimiter and the other arguments have
            ' no effect, unlike in Excel.
            Dim wb As New Workbook(m_App, HostFile.Open(CStr(Filename), Application.E_EXCEL))
            m_List.Add(wb)
            Return wb
        End Function

        ''' <summary>Opens a text file as a workbook; like Excel's it returns nothing (the workbook is the last one).</summary>
        Public Sub OpenText(ByVal Filename As Object, Optional ByVal Origin As Object = Nothing, Optional ByVal StartRow As Object = Nothing,
                            Optional ByVal DataType As Object = Nothing, Optional ByVal TextQualifier As Object = Nothing, Optional ByVal ConsecutiveDelimiter As Object = Nothing,
                            Optional ByVal Tab As Object = Nothing, Optional ByVal Semicolon As Object = Nothing, Optional ByVal Comma As Object = Nothing,
                            Optional ByVal Space As Object = Nothing, Optional ByVal Other As Object = Nothing, Optional ByVal OtherChar As Object = Nothing,
                            Optional ByVal FieldInfo As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal DecimalSeparator As Object = Nothing,
                            Optional ByVal ThousandsSeparator As Object = Nothing, Optional ByVal TrailingMinusNumbers As Object = Nothing, Optional ByVal Local As Object = Nothing)
            ' All parsing arguments are ignored and the text is read as Open reads it, whereas
            ' Excel splits it by the given delimiters and field types.
            Open(Filename)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                ' An unknown name makes First throw InvalidOperationException and a number out of
                ' range gives ArgumentOutOfRangeException, where Excel raises a COM "Subscript out
                ' of range" error.
                If TypeOf Index Is String Then Return m_List.First(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        Friend Function Last() As Workbook
            Return m_List.LastOrDefault()
        End Function

        Public Sub Close()
            For Each wb In m_List.ToList()
                wb.Close(False)
            Next
        End Sub

        Friend Sub Remove(ByVal wb As Workbook)
            m_List.Remove(wb)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly m_File As HostFile
        Private m_bClosed As Boolean
        Friend ReadOnly m_Sheets As New List(Of Worksheet)

        Public ReadOnly Property Application As Application
        Public Property Saved As Boolean = True
        Public ReadOnly Property Worksheets As Sheets
        Public Property ActiveSheet As Worksheet

        Friend Sub New(ByVal app As Application, ByVal f As HostFile)
            Application = app
            m_File = f
            If f.Sheets.Count = 0 Then
                Dim s As New HostSheet With {.Name = If(f.Text.Length > 0, IO.Path.GetFileNameWithoutExtension(f.Path), "Sheet1")}
                If f.Text.Length > 0 Then s.Rows.AddRange(f.Text.TrimEnd(ChrW(10)).Split(ChrW(10)).Select(Function(l) l.Split(ChrW(9)).Select(Function(c) CObj(If(c.Length = 0, Nothing, c))).ToArray()))
                f.Sheets.Add(s)
            End If
            For Each s In f.Sheets
                m_Sheets.Add(New Worksheet(Me, s))
            Next
            Worksheets = New Sheets(Me)
            ActiveSheet = m_Sheets(0)
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_File.Name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return m_File.Path
            End Get
        End Property

        Friend ReadOnly Property File As HostFile
            Get
                If m_bClosed Then Throw New COMException("The object invoked has disconnected from its clients.", HostFile.E_FAIL)
                Return m_File
            End Get
        End Property

        ''' <summary>The sheets changed (copied or deleted): the source file no longer holds them.</summary>
        Friend Sub SheetsChanged()
            m_File.Sheets.Clear()
            m_File.Sheets.AddRange(m_Sheets.Select(Function(w) w.Sheet))
            m_File.Modified = True
            Saved = False
        End Sub

        Public Sub Activate()
            ' Only checks that the workbook is still open; unlike Excel, it does not make it
            ' ActiveWorkbook.
            Dim f = File
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            ' SaveChanges and Filename are ignored and nothing is written, whereas Excel saves the
            ' workbook when SaveChanges is True.
            Dim f = File
            m_bClosed = True
            Application.Workbooks.Remove(Me)
        End Sub

        ''' <summary>The pages of the visible sheets, one after the other.</summary>
        Friend Function Pages() As List(Of List(Of String))
            Return m_Sheets.Where(Function(w) w.Visible = -1).SelectMany(Function(w) w.Pages()).ToList()
        End Function

        ''' <summary>Type 0 PDF, 1 XPS; From/To are page numbers over the visible sheets.</summary>
        Public Sub ExportAsFixedFormat(ByVal [Type] As Object, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing,
                                       Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing,
                                       Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing,
                                       Optional ByVal FixedFormatExtClassPtr As Object = Nothing)
            Export(File, Pages(), [Type], Filename, From, [To])
        End Sub

        Friend Shared Sub Export(ByVal f As HostFile, ByVal pages As List(Of List(Of String)), ByVal [Type] As Object, ByVal Filename As Object, ByVal From As Object, ByVal [To] As Object)
            Dim numbers = HostFile.Range(Enumerable.Range(1, pages.Count).ToList(), CInt(If(From, 1)), CInt(If([To], pages.Count)))
            If numbers.Count = 0 Then Throw New COMException("Document not saved. The document may be open, or an error may have been encountered when saving.", Application.E_EXCEL)
            Dim sFile = If(Filename Is Nothing, Path.ChangeExtension(f.Path, If(CInt([Type]) = 1, ".xps", ".pdf")), CStr(Filename))
            HostOutput.Save(f, pages, numbers, sFile, If(CInt([Type]) = 1, "xps", "pdf"), 595, 842, "Excel")
        End Sub

        ''' <summary>FileFormat 51/52 xlsx, 6/22/23/24/62 CSV, 42 Unicode text and 20/21/-4158 text of the active sheet, 44 HTML, 56/-4143 xls; else by extension.</summary>
        Public Sub SaveAs(Optional ByVal Filename As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal Password As Object = Nothing,
                          Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing,
                          Optional ByVal AccessMode As Object = Nothing, Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing,
                          Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal Local As Object = Nothing)
            ' Name and FullName keep the opened file after this, unlike Excel, where the workbook
            ' takes the new name; Password and ConflictResolution are ignored.
            Dim f = File
            Dim sFile = If(Filename Is Nothing, f.Path, CStr(Filename))
            Dim sKind = HostOutput.KindOf(sFile)
            If FileFormat IsNot Nothing Then
                Select Case CInt(FileFormat)
                    Case 51, 52 : sKind = "xlsx"
                    Case 6, 22, 23, 24, 62 : sKind = "csv"
                    Case 42, 20, 21, -4158 : sKind = "txt"
                    Case 44 : sKind = "html"
                    Case 56, -4143 : sKind = "xls"
                End Select
            End If
            Dim rows = ActiveSheet.Sheet.Rows.Select(Function(r) r.Select(Function(c) If(c Is Nothing, "", Convert.ToString(c, Globalization.CultureInfo.CurrentCulture))))
            Select Case sKind
                Case "csv"
                    IO.File.WriteAllLines(sFile, rows.Select(Function(r) String.Join(",", r.Select(Function(c) If(c.IndexOfAny({","c, """"c, ChrW(10)}) >= 0, """" & c.Replace("""", """""") & """", c)))))
                Case "txt"
                    IO.File.WriteAllLines(sFile, rows.Select(Function(r) String.Join(vbTab, r)), If(CInt(If(FileFormat, 42)) = 42, System.Text.Encoding.Unicode, System.Text.Encoding.UTF8))
                Case Else
                    HostOutput.Save(f, Pages(), Nothing, sFile, sKind, 595, 842, "Excel")
            End Select
            Saved = True
        End Sub

        Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing,
                            Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing,
                            Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing)
            ' Preview, PrintToFile and PrToFileName are not passed on.
            Print(Application, File, Pages(), From, [To], Copies, ActivePrinter, Collate)
        End Sub

        Friend Shared Sub Print(ByVal app As Application, ByVal f As HostFile, ByVal pages As List(Of List(Of String)), ByVal From As Object, ByVal [To] As Object,
                                ByVal Copies As Object, ByVal ActivePrinter As Object, ByVal Collate As Object)
            Dim numbers = HostFile.Range(Enumerable.Range(1, pages.Count).ToList(), CInt(If(From, 1)), CInt(If([To], pages.Count)))
            HostOutput.PrintPages(HostOutput.Labelled(f.Name, pages, numbers), CStr(If(ActivePrinter, app.ActivePrinter)), CInt(If(Copies, 1)),
                                  If(Collate Is Nothing, True, CBool(Collate)), f.Name)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly m_Book As Workbook

        Friend Sub New(ByVal wb As Workbook)
            m_Book = wb
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Book.m_Sheets.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                Dim ws As Worksheet
                If TypeOf Index Is String Then
                    ws = m_Book.m_Sheets.FirstOrDefault(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Else
                    Dim n = CInt(Index)
                    ws = If(n >= 1 AndAlso n <= m_Book.m_Sheets.Count, m_Book.m_Sheets(n - 1), Nothing)
                End If
                If ws Is Nothing Then Throw New COMException("Subscript out of range", &H8002000B)
                Return ws
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Book.m_Sheets.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Public ReadOnly Property Parent As Workbook
        Friend ReadOnly Property Sheet As HostSheet
        ''' <summary>-1 xlSheetVisible, 0 xlSheetHidden, 2 xlSheetVeryHidden.</summary>
        Public Property Visible As Integer = -1
        Public ReadOnly Property PageSetup As PageSetup

        Friend Sub New(ByVal wb As Workbook, ByVal s As HostSheet)
            Parent = wb
            Sheet = s
            PageSetup = New PageSetup(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Parent.Application
            End Get
        End Property

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(ByVal value As String)
                ' No check for an empty or duplicate name, which Excel rejects with an error.
                Sheet.Name = value
                Parent.SheetsChanged()
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Parent.m_Sheets.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Previous As Worksheet
            Get
                Return If(Index > 1, Parent.m_Sheets(Index - 2), Nothing)
            End Get
        End Property

        Public ReadOnly Property [Next] As Worksheet
            Get
                Return If(Index < Parent.m_Sheets.Count, Parent.m_Sheets(Index), Nothing)
            End Get
        End Property

        Public Sub Activate()
            Parent.ActiveSheet = Me
        End Sub

        Public Sub [Select](Optional ByVal Replace As Object = Nothing)
            Activate()
        End Sub

        ''' <summary>Puts a copy of this sheet before Before or after After (named like "Sheet1 (2)").</summary>
        Public Sub Copy(Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
            Dim names = Parent.m_Sheets.Select(Function(w) w.Name).ToList()
            Dim n = 2
            While names.Contains(Name & " (" & n & ")", StringComparer.OrdinalIgnoreCase) : n += 1 : End While
            Dim ws As New Worksheet(Parent, Sheet.Copy(Name & " (" & n & ")"))
            Dim target = TryCast(If(After, Before), Worksheet)
            ' With neither Before nor After the copy is appended to this workbook, whereas Excel
            ' puts it into a new workbook.
            Dim pos = If(target Is Nothing, Parent.m_Sheets.Count, Parent.m_Sheets.IndexOf(target) + If(After IsNot Nothing, 1, 0))
            Parent.m_Sheets.Insert(pos, ws)
            Parent.SheetsChanged()
        End Sub

        Public Sub Delete()
            ' The only sheet can be removed here, leaving ActiveSheet Nothing; Excel refuses to
            ' delete the last visible sheet.
            Parent.m_Sheets.Remove(Me)
            If Parent.ActiveSheet Is Me Then Parent.ActiveSheet = Parent.m_Sheets.FirstOrDefault()
            Parent.SheetsChanged()
        End Sub

        ''' <summary>The used cells: at least A1, like Excel's UsedRange of an empty sheet.</summary>
        Public ReadOnly Property UsedRange As CellRange
            Get
                ' Only a size counted from A1 with no address, so leading empty rows count, while
                ' Excel's UsedRange starts at the first used cell.
                Return New CellRange(Math.Max(1, Sheet.Rows.Count), Math.Max(1, Sheet.ColumnCount))
            End Get
        End Property

        Public ReadOnly Property Cells As Cells
            Get
                Return New Cells(Sheet)
            End Get
        End Property

        Friend Function Pages() As List(Of List(Of String))
            Dim res = HostFile.SheetPages(Sheet, PageSetup.RowsPerPage())
            Dim nTall = PageSetup.PagesTall()
            If nTall > 0 AndAlso res.Count > nTall Then
                res = HostFile.SheetPages(Sheet, CInt(Math.Ceiling(res.Sum(Function(p) p.Count) / nTall)))
            End If
            Return res
        End Function

        Public Sub ExportAsFixedFormat(ByVal [Type] As Object, Optional ByVal Filename As Object = Nothing, Optional ByVal Quality As Object = Nothing,
                                       Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing,
                                       Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing,
                                       Optional ByVal FixedFormatExtClassPtr As Object = Nothing)
            Workbook.Export(Parent.File, Pages(), [Type], Filename, From, [To])
        End Sub

        Public Sub PrintOut(Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal Copies As Object = Nothing,
                            Optional ByVal Preview As Object = Nothing, Optional ByVal ActivePrinter As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing,
                            Optional ByVal Collate As Object = Nothing, Optional ByVal PrToFileName As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing)
            Workbook.Print(Application, Parent.File, Pages(), From, [To], Copies, ActivePrinter, Collate)
        End Sub
    End Class

    Public Class PageSetup
        Private ReadOnly m_Sheet As Worksheet
        ''' <summary>
        ''' PaperSize, BlackAndWhite, PrintHeadings, PrintComments and FitToPagesWide are stored but
        ''' never read by this stub's paging.
        ''' </summary>
        Public Property PaperSize As Integer = 9
        ''' <summary>1 xlPortrait, 2 xlLandscape.</summary>
        Public Property Orientation As Integer = 1
        Public Property BlackAndWhite As Boolean
        Public Property PrintHeadings As Object = False
        Public Property PrintComments As Object = -4142
        ''' <summary>A percentage, or False when the FitToPages values apply.</summary>
        Public Property Zoom As Object = 100
        Public Property FitToPagesWide As Object = 1
        Public Property FitToPagesTall As Object = 1

        Friend Sub New(ByVal ws As Worksheet)
            m_Sheet = ws
        End Sub

        Friend Function RowsPerPage() As Integer
            ' Fixed counts from Orientation and Zoom alone, not paper size, margins or row heights
            ' as in Excel; landscape at Zoom 50 gives 35 * 100 \ 50 = 70 rows.
            Dim n = If(Orientation = 2, 35, 50)
            If Not TypeOf Zoom Is Boolean AndAlso CInt(Zoom) > 0 Then n = Math.Max(1, n * 100 \ CInt(Zoom))
            Return n
        End Function

        ''' <summary>The page limit in height: FitToPagesTall (True is 1) when Zoom is False, else 0 for none.</summary>
        Friend Function PagesTall() As Integer
            If Not (TypeOf Zoom Is Boolean AndAlso Not CBool(Zoom)) Then Return 0
            If TypeOf FitToPagesTall Is Boolean Then Return If(CBool(FitToPagesTall), 1, 0)
            Return Math.Max(0, CInt(FitToPagesTall))
        End Function

        Public ReadOnly Property Pages As Pages
            Get
                Return New Pages(m_Sheet.Pages().Count)
            End Get
        End Property
    End Class

    Public Class Pages
        Public ReadOnly Property Count As Integer

        Friend Sub New(ByVal n As Integer)
            Count = n
        End Sub
    End Class

    ''' <summary>A block of cells given by its size, as UsedRange returns it.</summary>
    Public Class CellRange
        Public ReadOnly Property Rows As Pages
        Public ReadOnly Property Columns As Pages

        Friend Sub New(ByVal nRows As Integer, ByVal nColumns As Integer)
            Rows = New Pages(nRows)
            Columns = New Pages(nColumns)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Rows.Count * Columns.Count
            End Get
        End Property
    End Class

    Public Class Cells
        Private ReadOnly m_Sheet As HostSheet

        Friend Sub New(ByVal s As HostSheet)
            m_Sheet = s
        End Sub

        Default Public ReadOnly Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Cell
            Get
                ' These cells can only be read, whereas Excel lets Value and Value2 be set.
                Return New Cell(m_Sheet, CInt(RowIndex), CInt(ColumnIndex))
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly m_Sheet As HostSheet
        Private ReadOnly m_nRow, m_nColumn As Integer

        Friend Sub New(ByVal s As HostSheet, ByVal nRow As Integer, ByVal nColumn As Integer)
            m_Sheet = s
            m_nRow = nRow
            m_nColumn = nColumn
        End Sub

        ''' <summary>The cell's value: a Double, String or Boolean, Nothing for an empty cell.</summary>
        Public ReadOnly Property Value2 As Object
            Get
                If m_nRow < 1 OrElse m_nRow > m_Sheet.Rows.Count Then Return Nothing
                Dim r = m_Sheet.Rows(m_nRow - 1)
                Return If(m_nColumn >= 1 AndAlso m_nColumn <= r.Length, r(m_nColumn - 1), Nothing)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                ' The same as Value2, while Excel's Value gives date and currency cells as Date
                ' and Decimal.
                Return Value2
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                ' The raw value turned into a string, not the formatted text Excel displays.
                Return If(Value2 Is Nothing, "", Convert.ToString(Value2))
            End Get
        End Property
    End Class

End Namespace
