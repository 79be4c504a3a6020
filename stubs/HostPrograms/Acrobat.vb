' Stand-in for Adobe Acrobat's automation objects (ProgIds "AcroExch.App", "AcroExch.AVDoc",
' "AcroExch.PDDoc") and the JavaScript object that PDDoc.GetJSObject hands out. 006_CaldaZa's
' CAcrobatHelper calls App.Hide and, through its document class, the JavaScript members numPages,
' SaveAs, dataobjects, openDataObject, getPrintParams, print and closeDoc. The PDF work goes through
' PDFsharp: a PDF is kept as bytes and saved as is, embedded files come from the /EmbeddedFiles name
' tree, addWatermarkFromText stamps text in Helvetica. Other sources open as a PDF of their text, as
' Acrobat converts them on opening. As in Acrobat, AVDoc.Open and PDDoc.Open return False for a file
' they cannot open.
Imports System.IO
Imports System.Runtime.InteropServices
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace HostPrograms.Acrobat

    <ProgId("AcroExch.App")>
    Public Class App
        Public Property Visible As Boolean = True

        Public Function Hide() As Boolean
            Visible = False
            Return True
        End Function

        Public Function Show() As Boolean
            Visible = True
            Return True
        End Function

        ''' <summary>
        ''' Returns True but closes no document, whereas Acrobat's CloseAllDocs closes the documents
        ''' it has open.
        ''' </summary>
        Public Function CloseAllDocs() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Returns True and ends nothing here, whereas Acrobat's Exit quits the application.
        ''' </summary>
        Public Function [Exit]() As Boolean
            Return True
        End Function
    End Class

    <ProgId("AcroExch.AVDoc")>
    Public Class AVDoc
        Private m_PDDoc As PDDoc

        ''' <summary>
        ''' szTempTitle is ignored here, whereas Acrobat uses it as the title of the document
        ''' window.
        ''' </summary>
        Public Function Open(ByVal szFullPath As String, ByVal szTempTitle As String) As Boolean
            Dim d As New PDDoc()
            If Not d.Open(szFullPath) Then Return False
            m_PDDoc = d
            Return True
        End Function

        Public Function IsValid() As Boolean
            Return m_PDDoc IsNot Nothing
        End Function

        Public Function GetPDDoc() As PDDoc
            Return m_PDDoc
        End Function

        Public Function Close(ByVal bNoSave As Object) As Boolean
            If m_PDDoc Is Nothing Then Return False
            m_PDDoc.Close()
            m_PDDoc = Nothing
            Return True
        End Function

        ''' <summary>Prints pages nFirstPage..nLastPage (0-based) on the default printer.</summary>
        Public Function PrintPagesSilent(ByVal nFirstPage As Integer, ByVal nLastPage As Integer, ByVal nPSLevel As Integer, ByVal bBinaryOk As Integer, ByVal bShrinkToFit As Integer) As Boolean
            ' nPSLevel, bBinaryOk and bShrinkToFit are ignored here, and each printed page carries
            ' a label naming the file and page instead of the PDF page's own content, which
            ' Acrobat prints.
            If m_PDDoc Is Nothing Then Return False
            Dim pp As New PrintParams() With {.firstPage = nFirstPage, .lastPage = nLastPage}
            m_PDDoc.GetJSObject().print(pp)
            Return True
        End Function
    End Class

    <ProgId("AcroExch.PDDoc")>
    Public Class PDDoc
        Friend Document As JSDoc

        ''' <summary>Opens a PDF (or converts another readable file to one); False where it cannot.</summary>
        Public Function Open(ByVal szFullPath As String) As Boolean
            Try
                Document = JSDoc.Load(szFullPath)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function Close() As Boolean
            Document = Nothing
            Return True
        End Function

        Public Function GetNumPages() As Integer
            Return If(Document Is Nothing, -1, Document.numPages)
        End Function

        Public Function GetFileName() As String
            Return If(Document Is Nothing, "", Path.GetFileName(Document.path))
        End Function

        Public Function GetJSObject() As JSDoc
            Return Document
        End Function

        ''' <summary>Saves the document to szFullPath (the flags change nothing).</summary>
        Public Function Save(ByVal nType As Integer, ByVal szFullPath As String) As Boolean
            If Document Is Nothing Then Return False
            Document.SaveAs(szFullPath)
            Return True
        End Function
    End Class

    ''' <summary>The JavaScript Doc object: a PDF held as bytes, or an embedded data object's bytes.</summary>
    Public Class JSDoc
        Private m_Bytes As Byte()
        Private ReadOnly m_bIsPdf As Boolean
        Public ReadOnly Property path As String

        Private Sub New(ByVal sPath As String, ByVal bytes As Byte(), ByVal bIsPdf As Boolean)
            path = sPath
            m_Bytes = bytes
            m_bIsPdf = bIsPdf
        End Sub

        Friend Shared Function Load(ByVal sPath As String) As JSDoc
            If Not File.Exists(sPath) Then Throw New FileNotFoundException(sPath)
            If HostOutput.KindOf(sPath) = "pdf" Then
                Dim bytes = File.ReadAllBytes(sPath)
                Using doc = PdfReader.Open(New MemoryStream(bytes), PdfDocumentOpenMode.Import)
                End Using
                Return New JSDoc(sPath, bytes, True)
            End If
            Dim f = HostFile.Open(sPath, HostFile.E_FAIL)
            Dim pages = f.GetPages()
            Return New JSDoc(sPath, HostOutput.PdfBytes(HostOutput.Labelled(f.Name, pages, Enumerable.Range(1, pages.Count)), f.PageWidth, f.PageHeight, f.Name, "Acrobat"), True)
        End Function

        Private Function Open(ByVal mode As PdfDocumentOpenMode) As PdfDocument
            If Not m_bIsPdf Then Throw New COMException("NotAllowedError: the data object is not a PDF", HostFile.E_FAIL)
            Return PdfReader.Open(New MemoryStream(m_Bytes), mode)
        End Function

        Public ReadOnly Property numPages As Integer
            Get
                Using doc = Open(PdfDocumentOpenMode.Import)
                    Return doc.PageCount
                End Using
            End Get
        End Property

        ''' <summary>
        ''' cConvID "" (or a com.callas.preflight.* profile) saves the PDF; com.adobe.acrobat.docx/.xlsx/.rtf/.plain-text/.png/.jpeg/.tiff
        ''' write a page of each PDF page naming the source. A data object's bytes are saved as they are.
        ''' </summary>
        Public Sub SaveAs(ByVal cPath As String, Optional ByVal cConvID As Object = Nothing, Optional ByVal cFS As Object = Nothing,
                          Optional ByVal bCopy As Object = Nothing, Optional ByVal bPromptToOverwrite As Object = Nothing)
            Dim sConv = CStr(If(cConvID, ""))
            If Not m_bIsPdf OrElse sConv = "" OrElse sConv.StartsWith("com.callas.preflight.") Then
                File.WriteAllBytes(cPath, m_Bytes)
                Return
            End If
            Dim sKind = sConv.Substring(sConv.LastIndexOf("."c) + 1)
            If sKind = "plain-text" OrElse sKind = "accesstext" Then sKind = "txt"
            Dim tmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
            File.WriteAllBytes(tmp, m_Bytes)
            Try
                Dim f = HostFile.Open(tmp, HostFile.E_FAIL)
                Dim sName = System.IO.Path.GetFileName(path)
                Dim pages = f.GetPages().Select(Function(p, i) New List(Of String) From {sName & ", page " & (i + 1)}).ToList()
                HostOutput.Save(f, pages, Nothing, cPath, sKind, f.PageWidth, f.PageHeight, "Acrobat")
            Finally
                File.Delete(tmp)
            End Try
        End Sub

        ''' <summary>The embedded files; like Acrobat's property it fails when the document has none.</summary>
        Public ReadOnly Property dataobjects As DataObject()
            Get
                Dim res = EmbeddedFiles().Select(Function(kv) New DataObject(kv.Key, kv.Value.Length)).ToArray()
                If res.Length = 0 Then Throw New COMException("TypeError: dataobjects is null", HostFile.E_FAIL)
                Return res
            End Get
        End Property

        Public Function openDataObject(ByVal cName As String) As JSDoc
            Dim bytes As Byte() = Nothing
            If Not EmbeddedFiles().TryGetValue(cName, bytes) Then Throw New COMException("RangeError: no data object " & cName, HostFile.E_FAIL)
            Dim bIsPdf = bytes.Length > 4 AndAlso System.Text.Encoding.ASCII.GetString(bytes, 0, 5) = "%PDF-"
            Return New JSDoc(cName, bytes, bIsPdf)
        End Function

        ''' <summary>
        ''' The body is empty, so the document stays loaded, whereas Acrobat's closeDoc closes it.
        ''' </summary>
        Public Sub closeDoc(Optional ByVal bNoSave As Object = Nothing)
        End Sub

        ''' <summary>Name and unpacked bytes of each file in the /Names /EmbeddedFiles tree.</summary>
        Private Function EmbeddedFiles() As Dictionary(Of String, Byte())
            Dim res As New Dictionary(Of String, Byte())
            If Not m_bIsPdf Then Return res
            Using doc = Open(PdfDocumentOpenMode.Import)
                Dim names = doc.Internals.Catalog.Elements.GetDictionary("/Names")
                If names IsNot Nothing Then Collect(names.Elements.GetDictionary("/EmbeddedFiles"), res)
            End Using
            Return res
        End Function

        Private Shared Sub Collect(ByVal node As PdfDictionary, ByVal res As Dictionary(Of String, Byte()))
            If node Is Nothing Then Return
            Dim arr = node.Elements.GetArray("/Names")
            If arr IsNot Nothing Then
                For i = 0 To arr.Elements.Count - 2 Step 2
                    Dim spec = arr.Elements.GetDictionary(i + 1)
                    Dim ef = spec?.Elements.GetDictionary("/EF")
                    Dim stream = If(ef?.Elements.GetDictionary("/UF"), ef?.Elements.GetDictionary("/F"))
                    If stream?.Stream IsNot Nothing Then res(TryCast(arr.Elements(i), PdfString)?.Value) = stream.Stream.UnfilteredValue
                Next
            End If
            Dim kids = node.Elements.GetArray("/Kids")
            If kids IsNot Nothing Then
                For i = 0 To kids.Elements.Count - 1
                    Collect(kids.Elements.GetDictionary(i), res)
                Next
            End If
        End Sub

        Public Function getPrintParams() As PrintParams
            Return New PrintParams() With {.lastPage = numPages - 1}
        End Function

        ''' <summary>print(printParams), or print(bUI, nStart, nEnd, ...) with 0-based pages; it prints the pages' labels.</summary>
        Public Sub print(Optional ByVal bUI As Object = Nothing, Optional ByVal nStart As Object = Nothing, Optional ByVal nEnd As Object = Nothing,
                         Optional ByVal bSilent As Object = Nothing, Optional ByVal bShrinkToFit As Object = Nothing, Optional ByVal bPrintAsImage As Object = Nothing,
                         Optional ByVal bReverse As Object = Nothing, Optional ByVal bAnnotations As Object = Nothing, Optional ByVal printParams As Object = Nothing)
            ' bSilent, bShrinkToFit, bPrintAsImage, bReverse, bAnnotations and the PrintParams'
            ' interactive level are ignored here, so no print dialog ever appears, whereas Acrobat
            ' shows one when bUI is true or the interaction level asks for it.
            Dim pp = TryCast(If(TryCast(bUI, PrintParams), printParams), PrintParams)
            If pp Is Nothing Then pp = New PrintParams() With {.firstPage = CInt(If(nStart, 0)), .lastPage = CInt(If(nEnd, If(nStart, numPages - 1)))}
            Dim n = numPages
            Dim sName = System.IO.Path.GetFileName(path)
            Dim pages = Enumerable.Range(1, n).Select(Function(i) New List(Of String)).ToList()
            Dim numbers = HostFile.Range(Enumerable.Range(1, n).ToList(), pp.firstPage + 1, Math.Min(n, pp.lastPage + 1))
            HostOutput.PrintPages(HostOutput.Labelled(sName, pages, numbers), If(String.IsNullOrEmpty(pp.printerName), HostOutput.DefaultPrinter(), pp.printerName),
                                  pp.NumCopies, True, sName)
        End Sub

        ''' <summary>Stamps cText on pages nStart..nEnd (0-based; all pages when neither is given) at the page's centre, turned by nRotation degrees.</summary>
        Public Sub addWatermarkFromText(ByVal cText As String, Optional ByVal nTextAlign As Object = Nothing, Optional ByVal cFont As Object = Nothing,
                                        Optional ByVal nFontSize As Object = Nothing, Optional ByVal aColor As Object = Nothing, Optional ByVal nStart As Object = Nothing,
                                        Optional ByVal nEnd As Object = Nothing, Optional ByVal bOnTop As Object = Nothing, Optional ByVal bOnScreen As Object = Nothing,
                                        Optional ByVal bOnPrint As Object = Nothing, Optional ByVal nHorizAlign As Object = Nothing, Optional ByVal nVertAlign As Object = Nothing,
                                        Optional ByVal nHorizValue As Object = Nothing, Optional ByVal nVertValue As Object = Nothing, Optional ByVal bPercentage As Object = Nothing,
                                        Optional ByVal nScale As Object = Nothing, Optional ByVal bFixedPrint As Object = Nothing, Optional ByVal nRotation As Object = Nothing,
                                        Optional ByVal nOpacity As Object = Nothing)
            Using doc = Open(PdfDocumentOpenMode.Modify)
                Dim nFirst = CInt(If(nStart, 0)), nLast = CInt(If(nEnd, If(nStart Is Nothing, doc.PageCount - 1, nStart)))
                ' cFont, nTextAlign, bOnTop, bOnScreen, bOnPrint, the horizontal and vertical
                ' alignment and offset values, bPercentage, nScale, bFixedPrint and nOpacity are
                ' ignored here, so the text is always opaque Helvetica centred on the page,
                ' whereas Acrobat honours these arguments.
                Dim font = HostOutput.BaseFont(doc, "/Helvetica")
                Dim size = CDbl(If(nFontSize, 24))
                Dim a = CDbl(If(nRotation, 0)) * Math.PI / 180
                Dim rgb = "0 0 0"
                Dim col = TryCast(aColor, Object())
                If col IsNot Nothing AndAlso col.Length = 4 Then rgb = String.Join(" ", col.Skip(1).Select(Function(c) CDbl(c).ToString("0.###", Globalization.CultureInfo.InvariantCulture)))
                For i = Math.Max(0, nFirst) To Math.Min(doc.PageCount - 1, nLast)
                    Dim page = doc.Pages(i)
                    Dim fonts = page.Resources.Elements.GetDictionary("/Font")
                    If fonts Is Nothing Then
                        fonts = New PdfDictionary(doc)
                        page.Resources.Elements("/Font") = fonts
                    End If
                    fonts.Elements("/FWm") = font.Reference
                    Dim w = cText.Length * size * 0.5
                    Dim x = page.Width.Point / 2 - Math.Cos(a) * w / 2, y = page.Height.Point / 2 - Math.Sin(a) * w / 2
                    Dim s = String.Format(Globalization.CultureInfo.InvariantCulture, "q {0} rg BT /FWm {1} Tf {2:0.####} {3:0.####} {4:0.####} {2:0.####} {5:0.##} {6:0.##} Tm {7} Tj ET Q",
                                          rgb, size, Math.Cos(a), Math.Sin(a), -Math.Sin(a), x, y, HostOutput.PdfText(cText))
                    page.Contents.AppendContent().CreateStream(HostOutput.Latin1.GetBytes(s))
                Next
                Using ms As New MemoryStream()
                    doc.Save(ms, False)
                    m_Bytes = ms.ToArray()
                End Using
            End Using
        End Sub
    End Class

    Public Class DataObject
        Public ReadOnly Property name As String
        Public ReadOnly Property size As Integer
        Public ReadOnly Property path As String

        Friend Sub New(ByVal sName As String, ByVal nSize As Integer)
            name = sName
            path = sName
            size = nSize
        End Sub
    End Class

    ''' <summary>The JavaScript PrintParams object; firstPage/lastPage are 0-based.</summary>
    Public Class PrintParams
        Public Property printerName As String = ""
        Public Property interactive As Integer = 1
        Public Property pageHandling As Integer = 1
        Public Property printAsImage As Boolean
        Public Property bitmapDPI As Integer = 300
        Public Property flags As Integer
        Public Property nUpAutoRotate As Boolean
        Public Property NumCopies As Integer = 1
        Public Property firstPage As Integer
        Public Property lastPage As Integer
        Public ReadOnly Property constants As New PrintConstants()
    End Class

    Public Class PrintConstants
        Public ReadOnly Property interactionLevel As New InteractionLevel()
        Public ReadOnly Property flagValues As New FlagValues()
    End Class

    Public Class InteractionLevel
        Public ReadOnly Property automatic As Integer = 0
        Public ReadOnly Property full As Integer = 1
        Public ReadOnly Property silent As Integer = 2
    End Class

    Public Class FlagValues
        Public ReadOnly Property applyOverPrint As Integer = &H1
        Public ReadOnly Property applySoftProofSettings As Integer = &H2
        Public ReadOnly Property applyWorkingColorSpaces As Integer = &H4
        Public ReadOnly Property emitHalftones As Integer = &H8
        Public ReadOnly Property emitPostScriptXObjects As Integer = &H10
        Public ReadOnly Property emitFormsAsPSForms As Integer = &H20
        Public ReadOnly Property maxJP2KRes As Integer = &H40
        Public ReadOnly Property setPageSize As Integer = &H80
        Public ReadOnly Property suppressBG As Integer = &H100
        Public ReadOnly Property suppressCenter As Integer = &H200
        Public ReadOnly Property suppressCJKFontSubst As Integer = &H400
        Public ReadOnly Property suppressCropClip As Integer = &H800
        Public ReadOnly Property suppressRotate As Integer = &H1000
        Public ReadOnly Property suppressTransfer As Integer = &H2000
        Public ReadOnly Property suppressUCR As Integer = &H4000
        Public ReadOnly Property useTrapAnnots As Integer = &H8000
        Public ReadOnly Property usePrintersMarks As Integer = &H10000
    End Class

End Namespace
