' Stand-in for OpenOffice's automation bridge (ProgId "com.sun.star.ServiceManager"), with the members
' that 006_CaldaZa's COpenOfficeHelper calls late-bound: createInstance("com.sun.star.frame.Desktop"),
' Bridge_GetStruct("com.sun.star.beans.PropertyValue"), Desktop.loadComponentFromURL/terminate, and on a
' document storeToURL (FilterName *_pdf_Export, "Rich Text Format", "Text", or by the target's
' extension), setPrinter/Print, close, and for text documents CurrentController.getViewCursor and
' Text.createTextCursorByRange. Spreadsheets, presentations and drawings have no view cursor, as in
' OpenOffice. Documents are classed by extension as OpenOffice loads them.
Imports System.Runtime.InteropServices

Namespace HostPrograms.OpenOffice

    <ProgId("com.sun.star.ServiceManager")>
    Public Class ServiceManager
        Public Function createInstance(ByVal aServiceSpecifier As String) As Object
            ' Only the Desktop service is provided, and any other name throws here, whereas
            ' OpenOffice's service manager creates its many registered services by name.
            If aServiceSpecifier = "com.sun.star.frame.Desktop" Then Return New Desktop()
            Throw New COMException("No service " & aServiceSpecifier & " in this stand-in", HostFile.E_FAIL)
        End Function

        Public Function Bridge_GetStruct(ByVal sStructName As String) As Object
            ' Only a PropertyValue can be made here, while the real bridge builds any UNO struct
            ' by name.
            If sStructName = "com.sun.star.beans.PropertyValue" Then Return New PropertyValue()
            Throw New COMException("Unknown struct " & sStructName, HostFile.E_FAIL)
        End Function
    End Class

    Public Class PropertyValue
        Public Property Name As String
        Public Property Handle As Integer
        Public Property Value As Object
        Public Property State As Integer
    End Class

    Public Class Desktop
        Friend Const DISP_E_EXCEPTION As Integer = &H80020009
        Public ReadOnly Property Components As New List(Of Component)

        ''' <summary>Loads a file: URL; a missing or unreadable file throws, as the bridge reports an UNO exception.</summary>
        Public Function loadComponentFromURL(ByVal URL As String, ByVal TargetFrameName As String, ByVal SearchFlags As Integer, ByVal Arguments As Object()) As Component
            Dim f = HostFile.Open(New Uri(URL).LocalPath, DISP_E_EXCEPTION)
            Dim c As Component
            Select Case f.Extension
                Case "ods", "ots", "xls", "xlsx", "csv", "odp", "otp", "ppt", "pptx", "pps", "odg", "otg", "png", "tif", "tiff", "jpg", "jpeg", "wmf", "emf", "pcx", "tga", "bmp", "gif", "svg"
                    c = New Component(Me, f)
                Case Else
                    c = New TextDocument(Me, f)
            End Select
            Components.Add(c)
            Return c
        End Function

        Public Function terminate() As Boolean
            For Each c In Components.ToList()
                c.close(True)
            Next
            Return True
        End Function
    End Class

    ''' <summary>A loaded document.</summary>
    Public Class Component
        Private ReadOnly m_Desktop As Desktop
        Private m_bClosed As Boolean
        Private m_sPrinter As String = HostOutput.DefaultPrinter()

        Friend Sub New(ByVal d As Desktop, ByVal f As HostFile)
            m_Desktop = d
            File = f
        End Sub

        Friend ReadOnly Property File As HostFile

        Friend Function Doc() As HostFile
            If m_bClosed Then Throw New COMException("com.sun.star.lang.DisposedException", Desktop.DISP_E_EXCEPTION)
            Return File
        End Function

        Public Overridable ReadOnly Property CurrentController As Object
            Get
                Doc()
                Return New Controller()
            End Get
        End Property

        Public Function getCurrentController() As Object
            Return CurrentController
        End Function

        Public Sub close(ByVal DeliverOwnership As Boolean)
            Doc()
            m_bClosed = True
            m_Desktop.Components.Remove(Me)
        End Sub

        ''' <summary>Writes by FilterName (*_pdf_Export PDF, "Rich Text Format", "Text", *_png_Export PNG), else by the URL's extension; Overwrite False keeps an existing file.</summary>
        Public Sub storeToURL(ByVal URL As String, ByVal Arguments As Object())
            Dim f = Doc()
            Dim sPath = New Uri(URL).LocalPath
            Dim sFilter = CStr(Arg(Arguments, "FilterName"))
            If IO.File.Exists(sPath) AndAlso Arg(Arguments, "Overwrite") IsNot Nothing AndAlso Not CBool(Arg(Arguments, "Overwrite")) Then
                Throw New COMException("com.sun.star.task.ErrorCodeIOException: the file exists", Desktop.DISP_E_EXCEPTION)
            End If
            ' When no FilterName is given, the output kind comes from the target's extension,
            ' whereas OpenOffice's storeToURL then stores in the document's own format.
            Dim sKind = HostOutput.KindOf(sPath)
            If sFilter IsNot Nothing Then
                If sFilter.EndsWith("_pdf_Export") Then
                    sKind = "pdf"
                ElseIf sFilter.EndsWith("_png_Export") Then
                    sKind = "png"
                ElseIf sFilter = "Rich Text Format" Then
                    sKind = "rtf"
                ElseIf sFilter.StartsWith("Text") Then
                    sKind = "txt"
                End If
            End If
            HostOutput.Save(f, f.GetPages(), Nothing, sPath, sKind, f.PageWidth, f.PageHeight, "OpenOffice")
        End Sub

        ''' <summary>The "Name" argument chooses the printer.</summary>
        Public Sub setPrinter(ByVal Printer As Object())
            Doc()
            Dim sName = Arg(Printer, "Name")
            If sName IsNot Nothing Then m_sPrinter = CStr(sName)
        End Sub

        ''' <summary>Arguments CopyCount, Collate and Pages ("1-3;5"); Wait changes nothing (printing is synchronous).</summary>
        Public Sub print(ByVal Options As Object())
            Dim f = Doc()
            Dim pages = f.GetPages()
            HostOutput.PrintPages(HostOutput.Labelled(f.Name, pages, HostFile.ParseRange(CStr(Arg(Options, "Pages")), pages.Count)), m_sPrinter,
                                  CInt(If(Arg(Options, "CopyCount"), 1)), CBool(If(Arg(Options, "Collate"), True)), f.Name)
        End Sub

        ''' <summary>The value of the named PropertyValue in an argument array (slots may be Nothing).</summary>
        Friend Shared Function Arg(ByVal args As Object(), ByVal sName As String) As Object
            Dim pv = If(args, New Object() {}).OfType(Of PropertyValue)().FirstOrDefault(Function(p) p.Name = sName)
            Return If(pv Is Nothing, Nothing, pv.Value)
        End Function
    End Class

    Public Class Controller
    End Class

    ''' <summary>A Writer document: it has a view cursor and a text.</summary>
    Public Class TextDocument
        Inherits Component

        Friend Sub New(ByVal d As Desktop, ByVal f As HostFile)
            MyBase.New(d, f)
        End Sub

        Public Overrides ReadOnly Property CurrentController As Object
            Get
                Doc()
                Return New TextController(Me)
            End Get
        End Property

        Public ReadOnly Property Text As Text
            Get
                Doc()
                Return New Text(Me)
            End Get
        End Property

        Public Function getText() As Text
            Return Text
        End Function

        ''' <summary>The text of each page (lines ended by vbLf) as the view cursor walks it.</summary>
        Friend Function PageTexts() As List(Of String)
            Return Doc().GetPages().Select(Function(p) String.Concat(p.Select(Function(l) l & vbLf))).ToList()
        End Function
    End Class

    Public Class TextController
        Private ReadOnly m_Doc As TextDocument

        Friend Sub New(ByVal d As TextDocument)
            m_Doc = d
        End Sub

        ''' <summary>
        ''' Each call here gives a new cursor on page 1 at position 0, whereas OpenOffice has one
        ''' view cursor per controller that keeps wherever it was last moved.
        ''' </summary>
        Public Function getViewCursor() As ViewCursor
            Return New ViewCursor(m_Doc)
        End Function

        Public ReadOnly Property ViewCursor As ViewCursor
            Get
                Return getViewCursor()
            End Get
        End Property
    End Class

    ''' <summary>The visible cursor: a page (1-based) and a character position in the text.</summary>
    Public Class ViewCursor
        Private ReadOnly m_Pages As List(Of String)
        Private m_nPage As Integer = 1
        Friend Position As Integer

        Friend Sub New(ByVal d As TextDocument)
            m_Pages = d.PageTexts()
        End Sub

        Private Function PageStart(ByVal nPage As Integer) As Integer
            Return m_Pages.Take(nPage - 1).Sum(Function(p) p.Length)
        End Function

        Public Function getPage() As Short
            Return CShort(m_nPage)
        End Function

        Public Function jumpToFirstPage() As Boolean
            Return jumpToPage(1)
        End Function

        Public Function jumpToLastPage() As Boolean
            Return jumpToPage(CShort(m_Pages.Count))
        End Function

        Public Function jumpToPage(ByVal nPage As Short) As Boolean
            If nPage < 1 OrElse nPage > m_Pages.Count Then Return False
            m_nPage = nPage
            Position = PageStart(nPage)
            Return True
        End Function

        Public Function jumpToNextPage() As Boolean
            Return m_nPage < m_Pages.Count AndAlso jumpToPage(CShort(m_nPage + 1))
        End Function

        Public Function jumpToPreviousPage() As Boolean
            Return m_nPage > 1 AndAlso jumpToPage(CShort(m_nPage - 1))
        End Function

        Public Function jumpToStartOfPage() As Boolean
            Position = PageStart(m_nPage)
            Return True
        End Function

        Public Function jumpToEndOfPage() As Boolean
            Position = PageStart(m_nPage) + m_Pages(m_nPage - 1).Length
            Return True
        End Function

        ''' <summary>
        ''' bExpand is ignored here and in gotoEnd, so no selection is ever made, unlike OpenOffice,
        ''' where True extends the selection to the new position.
        ''' </summary>
        Public Sub gotoStart(ByVal bExpand As Boolean)
            jumpToPage(1)
        End Sub

        Public Sub gotoEnd(ByVal bExpand As Boolean)
            m_nPage = m_Pages.Count
            jumpToEndOfPage()
        End Sub
    End Class

    Public Class Text
        Private ReadOnly m_Doc As TextDocument

        Friend Sub New(ByVal d As TextDocument)
            m_Doc = d
        End Sub

        Public Function createTextCursorByRange(ByVal aTextPosition As Object) As TextCursor
            ' Only a ViewCursor is accepted as the range here, whereas OpenOffice takes any text
            ' range.
            Dim n = CType(aTextPosition, ViewCursor).Position
            Return New TextCursor(String.Concat(m_Doc.PageTexts()), n)
        End Function

        Public ReadOnly Property [String] As String
            Get
                Return String.Concat(m_Doc.PageTexts())
            End Get
        End Property
    End Class

    ''' <summary>A text span between a fixed and a moving end.</summary>
    Public Class TextCursor
        Private ReadOnly m_sText As String
        Private m_nAnchor, m_nEnd As Integer

        Friend Sub New(ByVal sText As String, ByVal nPos As Integer)
            m_sText = sText
            m_nAnchor = nPos
            m_nEnd = nPos
        End Sub

        Public Sub gotoRange(ByVal xRange As Object, ByVal bExpand As Boolean)
            m_nEnd = CType(xRange, ViewCursor).Position
            If Not bExpand Then m_nAnchor = m_nEnd
        End Sub

        Public ReadOnly Property [String] As String
            Get
                Return m_sText.Substring(Math.Min(m_nAnchor, m_nEnd), Math.Abs(m_nEnd - m_nAnchor))
            End Get
        End Property

        Public Function getString() As String
            Return [String]
        End Function
    End Class

End Namespace
