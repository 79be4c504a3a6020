' Stand-in for Patagames Pdfium.Net: the indirect objects of a document (the list of indirect
' objects, the cross-reference table and who refers to which object), over PDFsharp's object table.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced
Imports Patagames.Pdf.Net.BasicTypes

Namespace Patagames.Pdf.Net.Specialized

    ''' <summary>The indirect objects of a document, by object number.</summary>
    Public Class PdfIndirectList
        Private ReadOnly _doc As Patagames.Pdf.Net.PdfDocument

        Private Sub New(doc As Patagames.Pdf.Net.PdfDocument)
            _doc = doc
            doc.EnsureSharp()
        End Sub

        Public Shared Function FromPdfDocument(doc As Patagames.Pdf.Net.PdfDocument) As PdfIndirectList
            Return New PdfIndirectList(doc)
        End Function

        Friend Function GetObject(number As Integer) As PdfObject
            Return _doc.EnsureSharp().Internals.GetObject(New PdfObjectID(number))
        End Function

        ''' <summary>Makes obj an indirect object of the document and returns its object number.</summary>
        Public Function Add(obj As PdfTypeBase) As Integer
            Dim o As PdfObject = DirectCast(obj.Raw, PdfObject)
            If Not o.IsIndirect Then
                _doc.EnsureSharp().Internals.AddObject(o)
                _doc.MarkSharpChanged()
            End If
            Return PdfInternals.GetObjectNumber(o)
        End Function

        Public Sub Remove(number As Integer)
            Dim o As PdfObject = GetObject(number)
            If o Is Nothing Then Return
            _doc.EnsureSharp().Internals.RemoveObject(o)
            _doc.MarkSharpChanged()
        End Sub
    End Class

    Public Class PdfCrossRefItem
        Private ReadOnly _number As Integer

        Friend Sub New(number As Integer)
            _number = number
        End Sub

        Public ReadOnly Property ObjectNumber As Integer
            Get
                Return _number
            End Get
        End Property
    End Class

    ''' <summary>The cross-reference table: one item per indirect object (a snapshot, so items may be removed while enumerating).</summary>
    Public Class PdfCrossReferenceTable
        Implements IEnumerable(Of PdfCrossRefItem)

        Private ReadOnly _list As PdfIndirectList
        Private ReadOnly _doc As Patagames.Pdf.Net.PdfDocument

        Private Sub New(doc As Patagames.Pdf.Net.PdfDocument)
            _doc = doc
            _list = PdfIndirectList.FromPdfDocument(doc)
        End Sub

        Public Shared Function FromPdfDocument(doc As Patagames.Pdf.Net.PdfDocument) As PdfCrossReferenceTable
            Return New PdfCrossReferenceTable(doc)
        End Function

        Public Sub Remove(number As Integer)
            _list.Remove(number)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of PdfCrossRefItem) Implements IEnumerable(Of PdfCrossRefItem).GetEnumerator
            Return _doc.EnsureSharp().Internals.GetAllObjects().Select(Function(o) New PdfCrossRefItem(PdfInternals.GetObjectNumber(o))).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>One referred-to object number: the object (Nothing if it does not exist) and the containers that refer to it.</summary>
    Public Class REFOBJ
        Private ReadOnly _number As Integer
        Private ReadOnly _referTo As PdfTypeBase
        Friend ReadOnly Containers As New List(Of PdfTypeBase)

        Friend Sub New(number As Integer, referTo As PdfTypeBase)
            _number = number
            _referTo = referTo
        End Sub

        Public ReadOnly Property ObjectNumber As Integer
            Get
                Return _number
            End Get
        End Property

        Public ReadOnly Property ReferTo As PdfTypeBase
            Get
                Return _referTo
            End Get
        End Property

        ''' <summary>The dictionaries and arrays that hold a reference to the object (the trailer's are not listed).</summary>
        Public ReadOnly Property ReferredBy As IEnumerable(Of PdfTypeBase)
            Get
                Return Containers
            End Get
        End Property
    End Class

    ''' <summary>Every object number that something refers to, found by walking all indirect objects and the trailer.</summary>
    Public Class PdfRefObjectsCollection
        Implements IEnumerable(Of REFOBJ)

        Private ReadOnly _refs As New Dictionary(Of Integer, REFOBJ)
        Private ReadOnly _doc As Patagames.Pdf.Net.PdfDocument

        Private Sub New(doc As Patagames.Pdf.Net.PdfDocument)
            _doc = doc
            Dim sharp As PdfSharp.Pdf.PdfDocument = doc.EnsureSharp()
            Note(sharp.Internals.Catalog.Reference, Nothing)
            Note(sharp.Info.Reference, Nothing)
            For Each o As PdfObject In sharp.Internals.GetAllObjects()
                Visit(o)
            Next
        End Sub

        Public Shared Function FromPdfDocument(doc As Patagames.Pdf.Net.PdfDocument) As PdfRefObjectsCollection
            Return New PdfRefObjectsCollection(doc)
        End Function

        Public Function GetBy(number As Integer) As REFOBJ
            Dim r As REFOBJ = Nothing
            _refs.TryGetValue(number, r)
            Return r
        End Function

        Private Sub Note(r As PdfReference, container As PdfItem)
            If r Is Nothing Then Return
            Dim entry As REFOBJ = Nothing
            If Not _refs.TryGetValue(r.ObjectNumber, entry) Then
                Dim target As PdfObject = _doc.EnsureSharp().Internals.GetObject(r.ObjectID)
                entry = New REFOBJ(r.ObjectNumber, If(target Is Nothing, Nothing, PdfTypeBase.Wrap(target, _doc)))
                _refs.Add(r.ObjectNumber, entry)
            End If
            If container IsNot Nothing Then entry.Containers.Add(PdfTypeBase.Wrap(container, _doc))
        End Sub

        ' Walks the direct contents of item; references are noted, not followed.
        Private Sub Visit(item As PdfItem)
            Dim values As IEnumerable(Of PdfItem) = Nothing
            If TypeOf item Is PdfDictionary Then values = DirectCast(item, PdfDictionary).Elements.Values
            If TypeOf item Is PdfArray Then values = DirectCast(item, PdfArray).Elements
            If values Is Nothing Then Return
            For Each v As PdfItem In values.ToList()
                If TypeOf v Is PdfReference Then
                    Note(DirectCast(v, PdfReference), item)
                ElseIf v IsNot Nothing AndAlso Not (TypeOf v Is PdfObject AndAlso DirectCast(v, PdfObject).IsIndirect) Then
                    Visit(v)
                End If
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of REFOBJ) Implements IEnumerable(Of REFOBJ).GetEnumerator
            Return _refs.Values.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
