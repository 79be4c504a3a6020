' Stand-in for ABCpdf 10's object layer (namespaces WebSupergoo.ABCpdf10.Objects and
' .Operations) and the ABCAnnotations form helper that goes with it, holding only the members
' that 006_CaldaZa's CABCHelper calls. Objects are views of the PDFsharp document behind a Doc:
' pages with their annotations (stamped by drawing their normal appearance into the page),
' the catalog's embedded files (read from the EmbeddedFiles name tree) and form fields.
' A conformity save writes PDF/A with PDFsharp; InteractiveForm adds a digital signature that
' PDFsharp makes when the document is saved.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced

Namespace WebSupergoo.ABCpdf10.Objects

    Public Class IndirectObject
    End Class

    Public Class Page
        Inherits IndirectObject
        Private ReadOnly m_doc As Doc
        Friend ReadOnly m_page As PdfPage

        Friend Sub New(ByVal doc As Doc, ByVal page As PdfPage)
            m_doc = doc
            m_page = page
        End Sub

        Public Function GetAnnotations() As Annotation()
            Dim res As New List(Of Annotation)
            Dim annots As PdfArray = m_page.Elements.GetArray("/Annots")
            If annots IsNot Nothing Then
                For i As Integer = 0 To annots.Elements.Count - 1
                    Dim d As PdfDictionary = annots.Elements.GetDictionary(i)
                    If d IsNot Nothing Then res.Add(New Annotation(m_doc, m_page, d))
                Next
            End If
            Return res.ToArray()
        End Function

        ''' <summary>Turning text into outlines needs a PDF content rewriter that the stand-in does not have.</summary>
        Public Sub VectorizeText()
            Throw New NotSupportedException("The stand-in cannot turn text into outlines.")
        End Sub
    End Class

    Public Class Annotation
        Inherits IndirectObject
        Private Shared s_count As Integer = 0
        Private ReadOnly m_doc As Doc
        Private ReadOnly m_page As PdfPage
        Private ReadOnly m_annot As PdfDictionary

        Friend Sub New(ByVal doc As Doc, ByVal page As PdfPage, ByVal annot As PdfDictionary)
            m_doc = doc
            m_page = page
            m_annot = annot
        End Sub

        ''' <summary>Draws the annotation's normal appearance into the page content and removes the
        ''' annotation; one without an appearance stays as it is.</summary>
        Public Sub Stamp()
            Dim ap As PdfDictionary = m_annot.Elements.GetDictionary("/AP")
            If ap Is Nothing Then Return
            Dim item As PdfItem = ap.Elements("/N")
            Dim ref As PdfReference = TryCast(item, PdfReference)
            Dim form As PdfDictionary = If(ref IsNot Nothing, TryCast(ref.Value, PdfDictionary), TryCast(item, PdfDictionary))
            If form IsNot Nothing AndAlso form.Stream Is Nothing Then
                ' Appearance states: the one that /AS names.
                Dim state As String = m_annot.Elements.GetName("/AS")
                If String.IsNullOrEmpty(state) Then Return
                ref = TryCast(form.Elements(state), PdfReference)
                form = If(ref Is Nothing, Nothing, TryCast(ref.Value, PdfDictionary))
            End If
            If form Is Nothing OrElse form.Stream Is Nothing OrElse ref Is Nothing Then Return
            Dim rect As PdfRectangle = m_annot.Elements.GetRectangle("/Rect")
            Dim bbox As PdfRectangle = form.Elements.GetRectangle("/BBox")
            If bbox.Width = 0 OrElse bbox.Height = 0 Then Return
            Dim sx As Double = rect.Width / bbox.Width, sy As Double = rect.Height / bbox.Height
            Dim res As PdfDictionary = m_page.Resources
            Dim xobjects As PdfDictionary = res.Elements.GetDictionary("/XObject")
            If xobjects Is Nothing Then
                xobjects = New PdfDictionary(m_doc.m_pdf)
                res.Elements("/XObject") = xobjects
            End If
            s_count += 1
            Dim name As String = "/StandInAP" & s_count
            xobjects.Elements(name) = ref
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            m_page.Contents.PrependContent().CreateStream(Encoding.ASCII.GetBytes("q" & vbLf))
            m_page.Contents.AppendContent().CreateStream(Encoding.ASCII.GetBytes(String.Format(inv, vbLf & "Q q {0:0.#####} 0 0 {1:0.#####} {2:0.####} {3:0.####} cm {4} Do Q" & vbLf,
                                                                                      sx, sy, rect.X1 - bbox.X1 * sx, rect.Y1 - bbox.Y1 * sy, name)))
            Dim annots As PdfArray = m_page.Elements.GetArray("/Annots")
            For i As Integer = annots.Elements.Count - 1 To 0 Step -1
                If annots.Elements.GetDictionary(i) Is m_annot Then annots.Elements.RemoveAt(i)
            Next
            m_doc.Changed()
        End Sub
    End Class

    Public Class Pages
        Inherits IndirectObject
        Private ReadOnly m_doc As Doc
        Friend Sub New(ByVal doc As Doc)
            m_doc = doc
        End Sub
        Public Function GetPageArrayAll() As Page()
            Return m_doc.m_pdf.Pages.Cast(Of PdfPage).Select(Function(p) New Page(m_doc, p)).ToArray()
        End Function
    End Class

    Public Class Catalog
        Inherits IndirectObject
        Private ReadOnly m_doc As Doc
        Friend Sub New(ByVal doc As Doc)
            m_doc = doc
        End Sub

        Public ReadOnly Property Pages As Pages
            Get
                Return New Pages(m_doc)
            End Get
        End Property

        ''' <summary>The embedded files by their names in the EmbeddedFiles name tree.</summary>
        Public Function GetEmbeddedFiles() As Dictionary(Of String, FileSpecification)
            Dim res As New Dictionary(Of String, FileSpecification)
            Dim names As PdfDictionary = m_doc.m_pdf.Internals.Catalog.Elements.GetDictionary("/Names")
            Dim tree As PdfDictionary = names?.Elements.GetDictionary("/EmbeddedFiles")
            If tree IsNot Nothing Then Walk(tree, res, 0)
            Return res
        End Function

        Private Shared Sub Walk(ByVal node As PdfDictionary, ByVal res As Dictionary(Of String, FileSpecification), ByVal depth As Integer)
            Dim arr As PdfArray = node.Elements.GetArray("/Names")
            If arr IsNot Nothing Then
                For i As Integer = 0 To arr.Elements.Count - 2 Step 2
                    Dim key As String = arr.Elements.GetString(i)
                    Dim spec As PdfDictionary = arr.Elements.GetDictionary(i + 1)
                    If spec IsNot Nothing AndAlso Not res.ContainsKey(key) Then res.Add(key, New FileSpecification(spec))
                Next
            End If
            Dim kids As PdfArray = node.Elements.GetArray("/Kids")
            If kids IsNot Nothing AndAlso depth < 32 Then
                For i As Integer = 0 To kids.Elements.Count - 1
                    Dim kid As PdfDictionary = kids.Elements.GetDictionary(i)
                    If kid IsNot Nothing Then Walk(kid, res, depth + 1)
                Next
            End If
        End Sub
    End Class

    Public Class FileSpecification
        Inherits IndirectObject
        Private ReadOnly m_spec As PdfDictionary
        Friend Sub New(ByVal spec As PdfDictionary)
            m_spec = spec
        End Sub

        ''' <summary>The file's name (/UF, else /F).</summary>
        Public ReadOnly Property Uri As String
            Get
                Dim s As String = m_spec.Elements.GetString("/UF")
                Return If(String.IsNullOrEmpty(s), m_spec.Elements.GetString("/F"), s)
            End Get
        End Property

        Public ReadOnly Property EmbeddedFile As EmbeddedFile
            Get
                Dim ef As PdfDictionary = m_spec.Elements.GetDictionary("/EF")
                Dim f As PdfDictionary = If(ef?.Elements.GetDictionary("/F"), ef?.Elements.GetDictionary("/UF"))
                Return If(f Is Nothing OrElse f.Stream Is Nothing, Nothing, New EmbeddedFile(f))
            End Get
        End Property
    End Class

    Public Class EmbeddedFile
        Inherits IndirectObject
        Private ReadOnly m_stream As PdfDictionary
        Friend Sub New(ByVal stream As PdfDictionary)
            m_stream = stream
        End Sub

        ''' <summary>Removes the stream's filters; False when they cannot be undone.</summary>
        Public Function Decompress() As Boolean
            If Not m_stream.Stream.IsFiltered() Then Return True
            Return m_stream.Stream.TryUnfilter()
        End Function

        Public Function GetData() As Byte()
            Return m_stream.Stream.Value
        End Function
    End Class

    Public Class Field
        Inherits IndirectObject
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    Public Class Signature
        Inherits Field
        Friend Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub
        Public Property TimestampServiceUrl As Uri
    End Class
End Namespace

Namespace WebSupergoo.ABCpdf10.Operations
    Public Enum PdfConformance
        None = 0
        Pdfa1b = 1
        Pdfa2b = 2
    End Enum

    ''' <summary>Saves a document as PDF/A (PDFsharp's PDF/A output).</summary>
    Public Class PdfConformityOperation
        Implements IDisposable
        Public Property Conformance As PdfConformance
        Public Sub Save(ByVal doc As Doc, ByVal sFile As String)
            ' Pdfa1b and Pdfa2b both lead to the same SetPdfA call, so this stub does not tell the
            ' two PDF/A levels apart. ABCpdf's conformity operation produces output for the level
            ' that Conformance names.
            If Conformance <> PdfConformance.None Then doc.m_pdf.SetPdfA()
            doc.Encryption.Type = 0
            doc.Save(sFile)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace ABCAnnotations
    ''' <summary>Adds a signature field to a Doc; the signature is made when the Doc is saved.</summary>
    Public Class InteractiveForm
        Private ReadOnly m_doc As WebSupergoo.ABCpdf10.Doc
        Public Sub New(ByVal doc As WebSupergoo.ABCpdf10.Doc)
            m_doc = doc
        End Sub

        Public Property Certify As Boolean
        Public Property ShowSignatureValidity As Boolean

        Public Sub AddSignature(ByVal rect As String, ByVal name As String, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate2,
                                ByVal visible As Boolean, ByVal image As WebSupergoo.ABCpdf10.XImage, ByVal lockDocument As Boolean)
            Add(rect, name, cert, visible, Nothing, Nothing, If(image Is Nothing, Nothing, image.FramePng()))
        End Sub

        Public Sub AddSignature(ByVal rect As String, ByVal name As String, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate2,
                                ByVal visible As Boolean, ByVal reason As String, ByVal location As String, ByVal lockDocument As Boolean)
            Add(rect, name, cert, visible, reason, location, Nothing)
        End Sub

        Private Sub Add(ByVal rect As String, ByVal name As String, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate2,
                        ByVal visible As Boolean, ByVal reason As String, ByVal location As String, ByVal png As Byte())
            If cert Is Nothing Then Throw New ArgumentNullException(NameOf(cert))
            m_doc.AddSignature(New WebSupergoo.ABCpdf10.PendingSignature With {
                .Field = New WebSupergoo.ABCpdf10.Objects.Signature(name), .Rect = New WebSupergoo.ABCpdf10.XRect(rect),
                .Certificate = cert, .Visible = visible, .Reason = reason, .Location = location, .ImagePng = png})
        End Sub

        ''' <summary>Nothing more to do: the signature is made when the document is saved.</summary>
        Public Sub CommitSignature()
        End Sub
    End Class
End Namespace
