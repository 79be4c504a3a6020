' Stand-in for Patagames Pdfium.Net: the PDF object types of namespace
' Patagames.Pdf.Net.BasicTypes (dictionary, array, name, string, number, stream, indirect
' reference). They wrap PDFsharp's objects (PdfSharp.Pdf.PdfItem), since PDFium's public API gives
' no access to the object tree. A change through an object read from a document marks that
' document's PDFsharp copy as changed, so PDFium loads it again before its next use.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.Advanced

Namespace Patagames.Pdf.Net.BasicTypes

    Public Class PdfTypeBase
        Friend ReadOnly Raw As PdfItem
        Friend ReadOnly Doc As Patagames.Pdf.Net.PdfDocument

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            Me.Raw = item
            Me.Doc = doc
        End Sub

        ''' <summary>The right wrapper for a PDFsharp item (references stay references).</summary>
        Friend Shared Function Wrap(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument) As PdfTypeBase
            If item Is Nothing Then Return Nothing
            If TypeOf item Is PdfReference Then Return New PdfTypeIndirect(item, doc)
            If TypeOf item Is PdfDictionary Then
                If DirectCast(item, PdfDictionary).Stream IsNot Nothing Then Return New PdfTypeStream(item, doc)
                Return New PdfTypeDictionary(item, doc)
            End If
            If TypeOf item Is PdfArray Then Return New PdfTypeArray(item, doc)
            If TypeOf item Is PdfName Then Return New PdfTypeName(item, doc)
            If TypeOf item Is PdfString Then Return New PdfTypeString(item, doc)
            If TypeOf item Is PdfNumber Then Return New PdfTypeNumber(item, doc)
            Return New PdfTypeBase(item, doc)
        End Function

        ''' <summary>The PDFsharp item to store in a container: indirect objects are stored by reference.</summary>
        Friend Shared Function ToStored(value As PdfTypeBase) As PdfItem
            If value Is Nothing Then Return PdfNull.Value
            Dim obj As PdfObject = TryCast(value.Raw, PdfObject)
            If obj IsNot Nothing AndAlso obj.IsIndirect Then Return obj.Reference
            Return value.Raw
        End Function

        Protected Sub Changed()
            If Doc IsNot Nothing Then Doc.MarkSharpChanged()
        End Sub

        ''' <summary>This object as T, an indirect reference followed to its object; Nothing if it is no T.</summary>
        Public Function [As](Of T As PdfTypeBase)() As T
            Dim target As PdfItem = Raw
            Dim r As PdfReference = TryCast(target, PdfReference)
            If r IsNot Nothing Then target = r.Value
            Return TryCast(Wrap(target, Doc), T)
        End Function

        Public ReadOnly Property Handle As IntPtr
            Get
                Return Patagames.Pdf.Net.HandleTable.HandleOf(Raw)
            End Get
        End Property
    End Class

    Public Class PdfTypeIndirect
        Inherits PdfTypeBase

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        ''' <summary>The object number referred to.</summary>
        Public ReadOnly Property Number As Integer
            Get
                Return DirectCast(Raw, PdfReference).ObjectNumber
            End Get
        End Property
    End Class

    Public Class PdfTypeName
        Inherits PdfTypeBase

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        Public Shared Function Create(value As String) As PdfTypeName
            Return New PdfTypeName(New PdfName("/" & value.TrimStart("/"c)), Nothing)
        End Function

        ''' <summary>The name without its leading slash.</summary>
        Public ReadOnly Property Value As String
            Get
                Return DirectCast(Raw, PdfName).Value.TrimStart("/"c)
            End Get
        End Property
    End Class

    Public Class PdfTypeString
        Inherits PdfTypeBase

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        ''' <summary>A string object; asUnicode writes it as UTF-16, asHex as a hexadecimal string.</summary>
        Public Shared Function Create(value As String, Optional asHex As Boolean = False, Optional asUnicode As Boolean = False) As PdfTypeString
            ' The asHex argument is ignored in this stub, so the string is never stored as
            ' hexadecimal; in Pdfium.Net, asHex asks for a hexadecimal string.
            Dim enc As PdfStringEncoding = If(asUnicode, PdfStringEncoding.Unicode, PdfStringEncoding.PDFDocEncoding)
            Return New PdfTypeString(New PdfString(value, enc), Nothing)
        End Function

        Public ReadOnly Property UnicodeString As String
            Get
                Return DirectCast(Raw, PdfString).Value
            End Get
        End Property

        Public ReadOnly Property AnsiString As String
            Get
                ' In this stub AnsiString returns the same decoded text as UnicodeString; in
                ' Pdfium.Net the two properties decode the string's bytes differently.
                Return DirectCast(Raw, PdfString).Value
            End Get
        End Property
    End Class

    Public Class PdfTypeNumber
        Inherits PdfTypeBase

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        Public Shared Function Create(value As Integer) As PdfTypeNumber
            Return New PdfTypeNumber(New PdfInteger(value), Nothing)
        End Function

        Public Shared Function Create(value As Single) As PdfTypeNumber
            Return New PdfTypeNumber(New PdfReal(value), Nothing)
        End Function

        Public ReadOnly Property IntValue As Integer
            Get
                If TypeOf Raw Is PdfInteger Then Return DirectCast(Raw, PdfInteger).Value
                If TypeOf Raw Is PdfReal Then Return CInt(Math.Truncate(DirectCast(Raw, PdfReal).Value))
                Return CInt(Convert.ToDouble(Raw.ToString(), Globalization.CultureInfo.InvariantCulture))
            End Get
        End Property
    End Class

    Public Class PdfTypeDictionary
        Inherits PdfTypeBase

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        Public Shared Function Create() As PdfTypeDictionary
            Return New PdfTypeDictionary(New PdfDictionary(), Nothing)
        End Function

        Private ReadOnly Property Dict As PdfDictionary
            Get
                Return DirectCast(Raw, PdfDictionary)
            End Get
        End Property

        Private Shared Function Key(name As String) As String
            Return "/" & name.TrimStart("/"c)
        End Function

        Public ReadOnly Property Keys As String()
            Get
                Return Dict.Elements.Keys.Select(Function(k) k.TrimStart("/"c)).ToArray()
            End Get
        End Property

        Public Function ContainsKey(name As String) As Boolean
            Return Dict.Elements.ContainsKey(Key(name))
        End Function

        ''' <summary>The value under name as stored (a reference stays a PdfTypeIndirect), or Nothing.</summary>
        Default Public Property Item(name As String) As PdfTypeBase
            Get
                Dim v As PdfItem = Nothing
                If Not Dict.Elements.TryGetValue(Key(name), v) Then Return Nothing
                Return Wrap(v, Doc)
            End Get
            Set(value As PdfTypeBase)
                Dict.Elements(Key(name)) = ToStored(value)
                Changed()
            End Set
        End Property

        Public Sub Remove(name As String)
            Dict.Elements.Remove(Key(name))
            Changed()
        End Sub

        ''' <summary>Stores the rectangle as [left bottom right top].</summary>
        Public Sub SetRectAt(name As String, rect As FS_RECTF)
            Dim arr As New PdfArray()
            For Each v As Single In {rect.left, rect.bottom, rect.right, rect.top}
                arr.Elements.Add(New PdfReal(v))
            Next
            Dict.Elements(Key(name)) = arr
            Changed()
        End Sub

        ''' <summary>Stores a reference to object number objectNumber of the list's document.</summary>
        Public Sub SetIndirectAt(name As String, list As Patagames.Pdf.Net.Specialized.PdfIndirectList, objectNumber As Integer)
            Dict.Elements(Key(name)) = list.GetObject(objectNumber).Reference
            Changed()
        End Sub
    End Class

    Public Class PdfTypeArray
        Inherits PdfTypeBase
        Implements IEnumerable(Of PdfTypeBase)

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        Public Shared Function Create() As PdfTypeArray
            Return New PdfTypeArray(New PdfArray(), Nothing)
        End Function

        Private ReadOnly Property Arr As PdfArray
            Get
                Return DirectCast(Raw, PdfArray)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Arr.Elements.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PdfTypeBase
            Get
                Return Wrap(Arr.Elements(index), Doc)
            End Get
        End Property

        Public Sub Add(value As PdfTypeBase)
            Arr.Elements.Add(ToStored(value))
            Changed()
        End Sub

        ''' <summary>Adds a reference to obj, which must be in the list's document.</summary>
        Public Sub AddIndirect(list As Patagames.Pdf.Net.Specialized.PdfIndirectList, obj As PdfTypeBase)
            Dim o As PdfObject = DirectCast(obj.Raw, PdfObject)
            If Not o.IsIndirect Then list.Add(obj)
            Arr.Elements.Add(o.Reference)
            Changed()
        End Sub

        Public Sub RemoveAt(index As Integer)
            Arr.Elements.RemoveAt(index)
            Changed()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of PdfTypeBase) Implements IEnumerable(Of PdfTypeBase).GetEnumerator
            Return Arr.Elements.Select(Function(e) Wrap(e, Doc)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class PdfTypeStream
        Inherits PdfTypeBase

        Friend Sub New(item As PdfItem, doc As Patagames.Pdf.Net.PdfDocument)
            MyBase.New(item, doc)
        End Sub

        Public Shared Function Create() As PdfTypeStream
            Return New PdfTypeStream(New PdfDictionary(), Nothing)
        End Function

        ''' <summary>Gives the stream empty data.</summary>
        Public Sub InitEmpty()
            SetData(New Byte() {})
        End Sub

        Friend Sub SetData(data As Byte())
            Dim d As PdfDictionary = DirectCast(Raw, PdfDictionary)
            If d.Stream Is Nothing Then d.CreateStream(data) Else d.Stream.Value = data
            Changed()
        End Sub

        ''' <summary>The stream dictionary.</summary>
        Public ReadOnly Property Dictionary As PdfTypeDictionary
            Get
                Return New PdfTypeDictionary(Raw, Doc)
            End Get
        End Property

        ''' <summary>The data with its filters undone.</summary>
        Public ReadOnly Property DecodedData As Byte()
            Get
                Dim s As PdfDictionary.PdfStream = DirectCast(Raw, PdfDictionary).Stream
                If s Is Nothing Then Return New Byte() {}
                Return If(s.UnfilteredValue, s.Value)
            End Get
        End Property
    End Class

End Namespace
