' Stand-in for Microsoft Word's automation server (ProgId "Word.Application"), with the members that
' 006_CaldaZa's CWordHelper calls late-bound: settings, Documents.Open/OpenNoRepairDialog, activation,
' page statistics, WordOpenXML, the message-header edits (Range/Selection/Tables) and, for its convert
' and print paths, SaveAs/SaveAs2, ExportAsFixedFormat and PrintOut. A document is the text HostFile
' reads (pages of 50 lines, Chr(12) page breaks); formatting calls are kept and change nothing.
Imports System.Runtime.InteropServices

Namespace HostPrograms.Word

    <ProgId("Word.Application")>
    Public Class Application
        Public Const E_FILE_NOT_FOUND As Integer = &H800A1436

        Public Property Visible As Boolean
        ''' <summary>
        ''' Fixed here; Word's Version gives the version of the installed program.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property DisplayAlerts As Integer = -1
        Public Property FeatureInstall As Integer
        Public Property DisplayDocumentInformationPanel As Boolean
        Public Property AutomationSecurity As Integer = 1
        Public Property ActivePrinter As String = HostOutput.DefaultPrinter()
        Public ReadOnly Property Options As New Options()
        Public ReadOnly Property AddIns As New AddIns()
        Public ReadOnly Property WordBasic As New WordBasic()
        Public ReadOnly Property Documents As Documents
        Public Property Selection As Selection
        Public Property ActiveDocument As Document

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        Public ReadOnly Property ActiveWindow As Window
            Get
                If ActiveDocument Is Nothing Then Throw New COMException("This command is not available because no document is open.", HostFile.E_FAIL)
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            Documents.Close()
        End Sub
    End Class

    Public Class Options
        Public Property WarnBeforeSavingPrintingSendingMarkup As Boolean = True
        Public Property BackgroundSave As Boolean
        Public Property SavePropertiesPrompt As Boolean
        Public Property PromptUpdateStyle As Boolean = True
        Public Property ConfirmConversions As Boolean
        Public Property DoNotPromptForConvert As Boolean
        Public Property UpdateFieldsAtPrint As Boolean
        Public Property UpdateLinksAtPrint As Boolean
        Public Property DefaultBorderLineStyle As Integer = 1
        Public Property DefaultBorderLineWidth As Integer = 4
        Public Property DefaultBorderColor As Integer = -16777216
    End Class

    Public Class AddIns
        ''' <summary>
        ''' Does nothing here, where Word unloads its loaded add-ins.
        ''' </summary>
        Public Sub Unload(ByVal RemoveFromList As Object)
        End Sub
    End Class

    Public Class WordBasic
        Public Property AutoMacrosDisabled As Boolean
        Public Sub DisableAutoMacros(Optional ByVal Disable As Object = 1)
            AutoMacrosDisabled = CInt(Disable) <> 0
        End Sub
    End Class

    Public Class Documents
        Implements IEnumerable
        Private ReadOnly m_App As Application
        Private ReadOnly m_List As New List(Of Document)

        Friend Sub New(ByVal app As Application)
            m_App = app
        End Sub

        Public Function Open(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing,
                             Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing,
                             Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing,
                             Optional ByVal OpenAndRepair As Object = Nothing, Optional ByVal DocumentDirection As Object = Nothing,
                             Optional ByVal NoEncodingDialog As Object = Nothing, Optional ByVal XMLTransform As Object = Nothing) As Document
            ' Only FileName is used: ReadOnly, the passwords, Format and Visible are ignored. A
            ' file opened twice is added twice, where Word returns the copy already open.
            Dim doc As New Document(m_App, HostFile.Open(CStr(FileName), Application.E_FILE_NOT_FOUND))
            m_List.Add(doc)
            m_App.ActiveDocument = doc
            Return doc
        End Function

        Public Function OpenNoRepairDialog(ByVal FileName As Object, Optional ByVal ConfirmConversions As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing,
                             Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal PasswordDocument As Object = Nothing,
                             Optional ByVal PasswordTemplate As Object = Nothing, Optional ByVal Revert As Object = Nothing,
                             Optional ByVal WritePasswordDocument As Object = Nothing, Optional ByVal WritePasswordTemplate As Object = Nothing,
                             Optional ByVal Format As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal Visible As Object = Nothing,
                             Optional ByVal OpenAndRepair As Object = Nothing, Optional ByVal DocumentDirection As Object = Nothing,
                             Optional ByVal NoEncodingDialog As Object = Nothing, Optional ByVal XMLTransform As Object = Nothing) As Document
            Return Open(FileName)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Document
            Get
                ' Only a one-based number works here; Word's Documents.Item also takes a
                ' document's name.
                Return m_List(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            For Each d In m_List.ToList()
                d.Close(SaveChanges)
            Next
        End Sub

        Friend Sub Remove(ByVal doc As Document)
            m_List.Remove(doc)
            If m_App.ActiveDocument Is doc Then m_App.ActiveDocument = m_List.LastOrDefault()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Document
        Private ReadOnly m_File As HostFile
        Private m_bClosed As Boolean

        Public ReadOnly Property Application As Application
        Public Property Saved As Boolean = True
        Public Property ShowGrammaticalErrors As Boolean = True
        Public Property ShowSpellingErrors As Boolean = True
        Public ReadOnly Property ActiveWindow As New Window()
        Public ReadOnly Property Fields As New Fields()
        Public ReadOnly Property Comments As New List(Of Comment)
        Public ReadOnly Property Tables As New Tables(Me)
        Public ReadOnly Property PageSetup As New PageSetup()

        Friend Sub New(ByVal app As Application, ByVal f As HostFile)
            Application = app
            m_File = f
            If f.Extension.StartsWith("doc") OrElse f.Extension.StartsWith("dot") Then
                PageSetup.PageWidth = CSng(f.PageWidth)
                PageSetup.PageHeight = CSng(f.PageHeight)
            End If
        End Sub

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

        ''' <summary>The document's text as Word gives it: paragraphs end with vbCr, Chr(12) is a page break.</summary>
        Friend Property Text As String
            Get
                Return m_File.Text.Replace(vbLf, vbCr)
            End Get
            Set(ByVal value As String)
                m_File.Text = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
                m_File.Modified = True
                Saved = False
            End Set
        End Property

        Private Sub CheckOpen()
            If m_bClosed Then Throw New COMException("The object has been deleted.", HostFile.E_FAIL)
        End Sub

        Public Sub Activate()
            CheckOpen()
            Application.ActiveDocument = Me
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal OriginalFormat As Object = Nothing, Optional ByVal RouteDocument As Object = Nothing)
            CheckOpen()
            ' SaveChanges is ignored and nothing is written back, where Word saves the document
            ' when asked with wdSaveChanges.
            m_bClosed = True
            Application.Documents.Remove(Me)
        End Sub

        Public Sub Repaginate()
            CheckOpen()
        End Sub

        ''' <summary>wdStatisticWords 0, Lines 1, Pages 2, Characters 3, Paragraphs 4.</summary>
        Public Function ComputeStatistics(ByVal Statistic As Object, Optional ByVal IncludeFootnotesAndEndnotes As Object = Nothing) As Integer
            CheckOpen()
            Select Case CInt(Statistic)
                Case 0 : Return m_File.Text.Split(New Char() {" "c, ChrW(10), ChrW(12), ChrW(9)}, StringSplitOptions.RemoveEmptyEntries).Length
                Case 1 : Return m_File.GetPages().Sum(Function(p) p.Count)
                Case 2 : Return m_File.PageCount()
                Case 3 : Return m_File.Text.Count(Function(c) Not Char.IsWhiteSpace(c))
                Case 4 : Return m_File.Text.Split(ChrW(10)).Count(Function(p) p.Trim().Length > 0)
            End Select
            ' Statistics that Word also supports, such as 5 for characters with spaces, throw
            ' here.
            Throw New COMException("The requested member of the collection does not exist.", HostFile.E_FAIL)
        End Function

        ''' <summary>The document as flat OPC XML: a DOCX's own parts, or those of a plain DOCX of the text.</summary>
        Public ReadOnly Property WordOpenXML As String
            Get
                CheckOpen()
                Dim parts As IEnumerable(Of KeyValuePair(Of String, String))
                If m_File.XmlParts.ContainsKey("word/document.xml") AndAlso Not m_File.Modified Then
                    parts = m_File.XmlParts
                Else
                    parts = HostOutput.DocxParts(m_File.Text, PageSetup.PageWidth, PageSetup.PageHeight).
                        Select(Function(kv) New KeyValuePair(Of String, String)(kv.Key, CType(kv.Value, XElement).ToString()))
                End If
                Dim pkg As XNamespace = "http://schemas.microsoft.com/office/2006/xmlPackage"
                Return New XElement(pkg + "package", New XAttribute(XNamespace.Xmlns + "pkg", pkg.NamespaceName),
                    parts.Where(Function(kv) Not kv.Key.StartsWith("[")).Select(Function(kv) New XElement(pkg + "part",
                        New XAttribute(pkg + "name", "/" & kv.Key), New XElement(pkg + "xmlData", XElement.Parse(kv.Value))))).ToString()
            End Get
        End Property

        Public Function Range(Optional ByVal Start As Object = Nothing, Optional ByVal [End] As Object = Nothing) As Range
            CheckOpen()
            Dim nLen = Text.Length
            Dim s = If(Start Is Nothing, 0, Math.Min(nLen, CInt(Start)))
            Return New Range(Me, s, If([End] Is Nothing, nLen, Math.Max(s, Math.Min(nLen, CInt([End])))))
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return Range()
            End Get
        End Property

        ''' <summary>wdFormatDocument 0, Text 2, RTF 6, UnicodeText 7, HTML 8, FilteredHTML 10, XMLDocument 12, DocumentDefault 16, PDF 17, XPS 18.</summary>
        Public Sub SaveAs2(Optional ByVal FileName As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal LockComments As Object = Nothing,
                           Optional ByVal Password As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal WritePassword As Object = Nothing,
                           Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal EmbedTrueTypeFonts As Object = Nothing,
                           Optional ByVal SaveNativePictureFormat As Object = Nothing, Optional ByVal SaveFormsData As Object = Nothing,
                           Optional ByVal SaveAsAOCELetter As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal InsertLineBreaks As Object = Nothing,
                           Optional ByVal AllowSubstitutions As Object = Nothing, Optional ByVal LineEnding As Object = Nothing, Optional ByVal AddBiDiMarks As Object = Nothing,
                           Optional ByVal CompatibilityMode As Object = Nothing)
            CheckOpen()
            Dim sFile = If(FileName Is Nothing, m_File.Path, CStr(FileName))
            Dim sKind = HostOutput.KindOf(sFile)
            If FileFormat IsNot Nothing Then
                Select Case CInt(FileFormat)
                    Case 0 : sKind = "doc"
                    Case 2, 7 : sKind = "txt"
                    Case 6 : sKind = "rtf"
                    Case 8, 10 : sKind = "html"
                    Case 12, 16 : sKind = "docx"
                    Case 17 : sKind = "pdf"
                    Case 18 : sKind = "xps"
                End Select
            End If
            SaveKind(sFile, sKind, Nothing)
            ' The document keeps its Name and FullName here, where Word's SaveAs2 to a document
            ' format gives them the new file's name and path.
            Saved = True
        End Sub

        Public Sub SaveAs(Optional ByVal FileName As Object = Nothing, Optional ByVal FileFormat As Object = Nothing, Optional ByVal LockComments As Object = Nothing,
                          Optional ByVal Password As Object = Nothing, Optional ByVal AddToRecentFiles As Object = Nothing, Optional ByVal WritePassword As Object = Nothing,
                          Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal EmbedTrueTypeFonts As Object = Nothing,
                          Optional ByVal SaveNativePictureFormat As Object = Nothing, Optional ByVal SaveFormsData As Object = Nothing,
                          Optional ByVal SaveAsAOCELetter As Object = Nothing, Optional ByVal Encoding As Object = Nothing, Optional ByVal InsertLineBreaks As Object = Nothing,
                          Optional ByVal AllowSubstitutions As Object = Nothing, Optional ByVal LineEnding As Object = Nothing, Optional ByVal AddBiDiMarks As Object = Nothing)
            SaveAs2(FileName, FileFormat)
        End Sub

        ''' <summary>ExportFormat 17 PDF, 18 XPS; Range 0 all, 1 selection, 2 current page, 3 From..To.</summary>
        Public Sub ExportAsFixedFormat(ByVal OutputFileName As Object, ByVal ExportFormat As Object, Optional ByVal OpenAfterExport As Object = Nothing,
                                       Optional ByVal OptimizeFor As Object = Nothing, Optional ByVal Range As Object = Nothing, Optional ByVal From As Object = Nothing,
                                       Optional ByVal [To] As Object = Nothing, Optional ByVal Item As Object = Nothing, Optional ByVal IncludeDocProps As Object = Nothing,
                                       Optional ByVal KeepIRM As Object = Nothing, Optional ByVal CreateBookmarks As Object = Nothing, Optional ByVal DocStructureTags As Object = Nothing,
                                       Optional ByVal BitmapMissingFonts As Object = Nothing, Optional ByVal UseISO19005_1 As Object = Nothing, Optional ByVal FixedFormatExtClassPtr As Object = Nothing)
            CheckOpen()
            Dim nPages = m_File.PageCount()
            Dim numbers = Enumerable.Range(1, nPages).ToList()
            ' Range 1 (the selection) exports every page here, and 2 (the current page) always
            ' exports page 1. Word uses the selection and the page of the insertion point.
            Select Case If(Range Is Nothing, 0, CInt(Range))
                Case 2 : numbers = New List(Of Integer) From {1}
                Case 3 : numbers = HostFile.Range(numbers, CInt(If(From, 1)), CInt(If([To], nPages)))
            End Select
            SaveKind(CStr(OutputFileName), If(CInt(ExportFormat) = 18, "xps", "pdf"), numbers)
        End Sub

        Private Sub SaveKind(ByVal sFile As String, ByVal sKind As String, ByVal numbers As List(Of Integer))
            HostOutput.Save(m_File, m_File.GetPages(), numbers, sFile, sKind, PageSetup.PageWidth, PageSetup.PageHeight, "Word")
        End Sub

        ''' <summary>Range 0 whole document, 2 current page, 3 From..To, 4 the Pages text ("1-3,5"); the printer is Application.ActivePrinter.</summary>
        Public Sub PrintOut(Optional ByVal Background As Object = Nothing, Optional ByVal Append As Object = Nothing, Optional ByVal Range As Object = Nothing,
                            Optional ByVal OutputFileName As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing,
                            Optional ByVal Item As Object = Nothing, Optional ByVal Copies As Object = Nothing, Optional ByVal Pages As Object = Nothing,
                            Optional ByVal PageType As Object = Nothing, Optional ByVal PrintToFile As Object = Nothing, Optional ByVal Collate As Object = Nothing,
                            Optional ByVal FileName As Object = Nothing, Optional ByVal ActivePrinterMacGX As Object = Nothing, Optional ByVal ManualDuplexPrint As Object = Nothing,
                            Optional ByVal PrintZoomColumn As Object = Nothing, Optional ByVal PrintZoomRow As Object = Nothing,
                            Optional ByVal PrintZoomPaperWidth As Object = Nothing, Optional ByVal PrintZoomPaperHeight As Object = Nothing)
            CheckOpen()
            Dim all = m_File.GetPages()
            Dim numbers = Enumerable.Range(1, all.Count).ToList()
            ' wdPrintSelection (1) prints every page here. OutputFileName, PrintToFile and Item
            ' are ignored, so nothing is printed to a file as Word would.
            Select Case If(Range Is Nothing, 0, CInt(Range))
                Case 2 : numbers = New List(Of Integer) From {1}
                Case 3 : numbers = HostFile.Range(numbers, CInt(If(From, 1)), CInt(If([To], all.Count)))
                Case 4 : numbers = HostFile.ParseRange(CStr(Pages), all.Count)
            End Select
            HostOutput.PrintPages(HostOutput.Labelled(Name, all, numbers), Application.ActivePrinter, CInt(If(Copies, 1)), If(Collate Is Nothing, True, CBool(Collate)), Name)
        End Sub
    End Class

    ''' <summary>Page size and margins in points; the size is the size of the pages written.</summary>
    Public Class PageSetup
        Public Property PageWidth As Single = 612
        Public Property PageHeight As Single = 792
        Public Property LeftMargin As Single = 72
        Public Property RightMargin As Single = 72
        Public Property TopMargin As Single = 72
        Public Property BottomMargin As Single = 72
        Public Property Orientation As Integer
    End Class

    Public Class Window
        Public Property Visible As Boolean = True
        Public ReadOnly Property View As New View()
    End Class

    Public Class View
        Public Property ReadingLayout As Boolean
        Public Property MarkupMode As Integer
        Public Property RevisionsView As Integer
        Public Property ShowRevisionsAndComments As Boolean = True
    End Class

    Public Class Fields
        Public ReadOnly Property Count As Integer
        Public Function Update() As Integer
            Return 0
        End Function
    End Class

    Public Class Comment
        Public Sub Delete()
        End Sub
    End Class

    Public Class Tables
        Private ReadOnly m_Doc As Document
        Public Property Count As Integer

        Friend Sub New(ByVal doc As Document)
            m_Doc = doc
        End Sub

        Public Function Add(ByVal Range As Object, ByVal NumRows As Object, ByVal NumColumns As Object, Optional ByVal DefaultTableBehavior As Object = Nothing,
                            Optional ByVal AutoFitBehavior As Object = Nothing) As Object
            If m_Doc IsNot Nothing Then Count += 1
            ' Returns the Range it was given rather than a new Table object as Word does. On
            ' Selection.Tables, which has no document, Count stays 0.
            Return Range
        End Function
    End Class

    ''' <summary>A span of the document's text (character positions Start..End).</summary>
    Public Class Range
        Private ReadOnly m_Doc As Document
        Public ReadOnly Property Start As Integer
        Private m_nEnd As Integer
        Public ReadOnly Property ParagraphFormat As New ParagraphFormat()
        Public ReadOnly Property Font As New Font()
        Public Property HighlightColorIndex As Integer

        Friend Sub New(ByVal doc As Document, ByVal nStart As Integer, ByVal nEnd As Integer)
            m_Doc = doc
            Start = nStart
            m_nEnd = nEnd
        End Sub

        Public ReadOnly Property [End] As Integer
            Get
                Return m_nEnd
            End Get
        End Property

        Public Property Text As String
            Get
                Return m_Doc.Text.Substring(Start, [End] - Start)
            End Get
            Set(ByVal value As String)
                Dim s = m_Doc.Text
                m_Doc.Text = s.Substring(0, Start) & value & s.Substring([End])
                m_nEnd = Start + value.Replace(vbCrLf, vbCr).Length
            End Set
        End Property

        Public Sub [Select]()
            m_Doc.Application.Selection = New Selection(m_Doc, Me)
        End Sub
    End Class

    Public Class ParagraphFormat
        Public Property SpaceAfter As Single
    End Class

    Public Class Font
        Public Property Name As String = "Calibri"
        Public Property Size As Single = 11
        Public Property Color As Integer
        Public Property Bold As Integer
        Public ReadOnly Property Shading As New Shading()
    End Class

    Public Class Shading
        Public Property BackgroundPatternColor As Integer
    End Class

    Public Class Paragraph
        Public Property LineSpacingRule As Integer
        Public Property Alignment As Integer
    End Class

    Public Class Border
        Public Property LineStyle As Integer
        Public Property LineWidth As Integer
        Public Property Color As Integer
    End Class

    Public Class Selection
        Private ReadOnly m_Doc As Document
        Public ReadOnly Property Range As Range
        Public ReadOnly Property Font As New Font()
        Public ReadOnly Property Tables As New Tables(Nothing)
        Private ReadOnly m_Borders As New Dictionary(Of Integer, Border)

        Friend Sub New(ByVal doc As Document, ByVal r As Range)
            m_Doc = doc
            Range = r
        End Sub

        ''' <summary>One paragraph object per paragraph of the selected text.</summary>
        Public ReadOnly Property Paragraphs As List(Of Paragraph)
            Get
                Return Range.Text.Split(ChrW(13)).Select(Function(p) New Paragraph()).ToList()
            End Get
        End Property

        Public ReadOnly Property Borders(ByVal Index As Object) As Border
            Get
                If Not m_Borders.ContainsKey(CInt(Index)) Then m_Borders(CInt(Index)) = New Border()
                Return m_Borders(CInt(Index))
            End Get
        End Property

        ''' <summary>
        ''' Empty body; Word splits the table at the selection.
        ''' </summary>
        Public Sub SplitTable()
        End Sub

        ''' <summary>wdPageBreak 7 (and the section breaks 2..5) put a page break in place of the selection.</summary>
        Public Sub InsertBreak(Optional ByVal [Type] As Object = 7)
            ' wdLineBreak (6) becomes a paragraph mark here, where Word inserts a manual line
            ' break, Chr(11). Every other type, column break included, becomes a page break.
            Range.Text = If(CInt(If([Type], 7)) = 6, vbCr, ChrW(12))
        End Sub
    End Class

End Namespace
