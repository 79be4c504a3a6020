' Stand-in for Patagames Pdfium.Net: PdfCommon (library start and end), PdfForms, the load
' exceptions and PdfDocument. A document is a real PDFium document (libpdfium.so). Where a caller
' works on the PDF object tree (Root, page dictionaries, indirect objects), which PDFium's public API
' does not expose, the document is handed to PDFsharp: PDFium saves it to memory and PDFsharp opens
' that copy; after PDFsharp has changed it, PDFsharp saves it and PDFium loads it again before the
' next PDFium call. Password protection on save and new bookmarks are written through PDFsharp too.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net.BasicTypes

Namespace Patagames.Pdf.Net

    Public NotInheritable Class PdfCommon
        Private Shared s_initialized As Boolean
        Private Shared s_users As Integer

        ''' <summary>Starts PDFium. The licence key and the two further arguments are accepted and not used (no key is checked).</summary>
        Public Shared Sub Initialize(Optional licenseKey As String = Nothing, Optional reserved1 As Object = Nothing, Optional reserved2 As Object = Nothing)
            s_users += 1
            EnsureInit()
        End Sub

        ''' <summary>Ends PDFium once every Initialize has been released and no document is open.</summary>
        Public Shared Sub Release()
            If s_users > 0 Then s_users -= 1
            If s_users = 0 AndAlso s_initialized AndAlso PdfDocument.OpenCount = 0 Then
                Native.FPDF_DestroyLibrary()
                s_initialized = False
            End If
        End Sub

        Friend Shared Sub EnsureInit()
            If Not s_initialized Then
                Native.FPDF_InitLibrary()
                s_initialized = True
            End If
        End Sub
    End Class

    ''' <summary>Asks for PDFium's form-fill environment, so that RenderForms draws the form fields.</summary>
    Public Class PdfForms
        Friend FormHandle As IntPtr
        Private _info As IntPtr

        Friend Sub Attach(docHandle As IntPtr)
            If _info = IntPtr.Zero Then
                ' FPDF_FORMFILLINFO, version 1, with no callbacks: PDFium checks each callback before use.
                _info = Marshal.AllocHGlobal(1024)
                For i As Integer = 0 To 1023 Step 8
                    Marshal.WriteInt64(_info, i, 0)
                Next
                Marshal.WriteInt32(_info, 0, 1)
            End If
            FormHandle = Native.FPDFDOC_InitFormFillEnvironment(docHandle, _info)
        End Sub

        Friend Sub Detach()
            If FormHandle <> IntPtr.Zero Then Native.FPDFDOC_ExitFormFillEnvironment(FormHandle)
            FormHandle = IntPtr.Zero
        End Sub
    End Class

    ''' <summary>Handles the stand-in gives out for objects that live in managed code.</summary>
    Friend NotInheritable Class HandleTable
        Private Shared ReadOnly s_byObject As New Dictionary(Of Object, IntPtr)(New RefComparer())
        Private Shared ReadOnly s_byHandle As New Dictionary(Of IntPtr, Object)
        Private Shared s_next As Long = &H7F000000L

        Friend Shared Function HandleOf(obj As Object) As IntPtr
            If obj Is Nothing Then Return IntPtr.Zero
            Dim h As IntPtr
            If Not s_byObject.TryGetValue(obj, h) Then
                s_next += 16
                h = New IntPtr(s_next)
                s_byObject(obj) = h
                s_byHandle(h) = obj
            End If
            Return h
        End Function

        Friend Shared Function Lookup(h As IntPtr) As Object
            Dim obj As Object = Nothing
            s_byHandle.TryGetValue(h, obj)
            Return obj
        End Function

        Private Class RefComparer
            Implements IEqualityComparer(Of Object)
            Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return x Is y
            End Function
            Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
            End Function
        End Class
    End Class

    Public Class PdfDocument
        Implements IDisposable

        Private Enum SyncState
            PdfiumAhead   ' PDFsharp's copy is missing or older than the PDFium document
            InSync
            SharpAhead    ' PDFsharp's copy has changes PDFium has not loaded yet
        End Enum

        Private Shared ReadOnly s_open As New Dictionary(Of IntPtr, PdfDocument)

        Private _handle As IntPtr
        Private _mem As IntPtr
        Private ReadOnly _retired As New List(Of IntPtr)
        Private _forms As PdfForms
        Private _ownedStream As Stream
        Private _sharp As PdfSharp.Pdf.PdfDocument
        Private _state As SyncState = SyncState.PdfiumAhead
        Private _pages As PdfPageCollection
        Private _security As Tuple(Of String, String, PdfUserAccessPermission)
        Friend ReadOnly LivePages As New List(Of PdfPage)
        Friend ReadOnly FontCache As New Dictionary(Of String, PdfFont)

        Public Property Tag As Object

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property OpenCount As Integer
            Get
                Return s_open.Values.Distinct().Count()
            End Get
        End Property

        Friend Shared Function FromHandle(h As IntPtr) As PdfDocument
            Dim d As PdfDocument = Nothing
            s_open.TryGetValue(h, d)
            Return d
        End Function

#Region "Create, load, save"
        Public Shared Function CreateNew(Optional forms As PdfForms = Nothing) As PdfDocument
            PdfCommon.EnsureInit()
            Dim doc As New PdfDocument()
            doc.Attach(Native.FPDF_CreateNewDocument(), IntPtr.Zero, forms)
            Return doc
        End Function

        Public Shared Function Load(path As String, Optional forms As PdfForms = Nothing, Optional password As String = Nothing) As PdfDocument
            Return FromBytes(File.ReadAllBytes(path), forms, password)
        End Function

        ''' <summary>Reads the stream from its current position; unless leaveOpen, the document closes it on Dispose.</summary>
        Public Shared Function Load(stream As Stream, Optional forms As PdfForms = Nothing, Optional password As String = Nothing, Optional leaveOpen As Boolean = False) As PdfDocument
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                Dim doc As PdfDocument = FromBytes(ms.ToArray(), forms, password)
                If Not leaveOpen Then doc._ownedStream = stream
                Return doc
            End Using
        End Function

        Private Shared Function FromBytes(data As Byte(), forms As PdfForms, password As String) As PdfDocument
            PdfCommon.EnsureInit()
            Dim mem As IntPtr = Marshal.AllocHGlobal(Math.Max(1, data.Length))
            Marshal.Copy(data, 0, mem, data.Length)
            Dim h As IntPtr = Native.FPDF_LoadMemDocument64(mem, New UIntPtr(CULng(data.Length)), password)
            If h = IntPtr.Zero Then
                Dim err As ULong = Native.FPDF_GetLastError()
                Marshal.FreeHGlobal(mem)
                Select Case err
                    Case 4UL : Throw New Exceptions.InvalidPasswordException()
                    Case 3UL : Throw New Exceptions.BadFormatException()
                    Case 2UL : Throw New IOException("PDFium could not open the file.")
                    Case Else : Throw New Exception("PDFium could not load the document (error " & err.ToString() & ").")
                End Select
            End If
            Dim doc As New PdfDocument()
            doc.Attach(h, mem, forms)
            Return doc
        End Function

        Private Sub Attach(h As IntPtr, mem As IntPtr, forms As PdfForms)
            _handle = h
            _mem = mem
            _forms = forms
            s_open(h) = Me
            If _forms IsNot Nothing Then _forms.Attach(h)
        End Sub

        Public Sub SetPasswordProtection(userPassword As String, ownerPassword As String, permissions As PdfUserAccessPermission, encryptMetadata As Boolean, algorithm As EncriptionAlgorithm)
            ' The encryptMetadata and algorithm arguments are not used in this stub, so a
            ' protected Save always encrypts the same way whatever they say; the Patagames SDK
            ' takes both arguments into account.
            _security = Tuple.Create(userPassword, ownerPassword, permissions)
        End Sub

        ''' <summary>Writes the document; version is 14 for PDF 1.4 and so on, 0 keeps the document's own.</summary>
        Public Sub Save(path As String, flags As SaveFlags, Optional version As Integer = 0)
            EnsurePdfium()
            If _security Is Nothing Then
                File.WriteAllBytes(path, Native.SaveToBytes(_handle, CULng(flags), version))
                Return
            End If
            ' PDFium writes no new encryption: PDFsharp encrypts a decrypted copy (RC4, 128 bits).
            Pull()
            With _sharp.SecuritySettings
                .UserPassword = _security.Item1
                .OwnerPassword = _security.Item2
                Dim p As PdfUserAccessPermission = _security.Item3
                .PermitPrint = (p And PdfUserAccessPermission.PermitPrint) <> 0
                .PermitModifyDocument = (p And PdfUserAccessPermission.PermitModifyDocument) <> 0
                .PermitExtractContent = (p And PdfUserAccessPermission.PermitExtractContent) <> 0
                .PermitAnnotations = (p And PdfUserAccessPermission.PermitAnnotations) <> 0
                .PermitFormsFill = (p And PdfUserAccessPermission.PermitFormsFill) <> 0
                .PermitAssembleDocument = (p And PdfUserAccessPermission.PermitAssembleDocument) <> 0
                .PermitFullQualityPrint = (p And PdfUserAccessPermission.PermitFullQualityPrint) <> 0
            End With
            _sharp.SecurityHandler.SetEncryptionToV2With128Bits()
            If version >= 14 Then _sharp.Version = version
            _sharp.Save(path)
            _sharp = Nothing
            _state = SyncState.PdfiumAhead
        End Sub
#End Region

#Region "PDFium and PDFsharp copies"
        ''' <summary>The current PDFium handle, as it is (no reload).</summary>
        Public ReadOnly Property Handle As IntPtr
            Get
                Return _handle
            End Get
        End Property

        Friend ReadOnly Property FormHandle As IntPtr
            Get
                Return If(_forms Is Nothing, IntPtr.Zero, _forms.FormHandle)
            End Get
        End Property

        ''' <summary>Makes the PDFium document current and returns its handle.</summary>
        Friend Function EnsurePdfium() As IntPtr
            If _handle = IntPtr.Zero Then Throw New ObjectDisposedException("PdfDocument")
            If _state = SyncState.SharpAhead Then Push()
            Return _handle
        End Function

        ''' <summary>Makes the PDFsharp copy current and returns it.</summary>
        Friend Function EnsureSharp() As PdfSharp.Pdf.PdfDocument
            If _handle = IntPtr.Zero Then Throw New ObjectDisposedException("PdfDocument")
            If _sharp Is Nothing OrElse _state = SyncState.PdfiumAhead Then Pull()
            Return _sharp
        End Function

        ''' <summary>True when PDFsharp's copy is current, so reading it needs no reload.</summary>
        Friend ReadOnly Property SharpIsCurrent As Boolean
            Get
                Return _sharp IsNot Nothing AndAlso _state <> SyncState.PdfiumAhead
            End Get
        End Property

        Friend Sub MarkPdfiumChanged()
            _state = SyncState.PdfiumAhead
        End Sub

        Friend Sub MarkSharpChanged()
            If _sharp Is Nothing OrElse _state = SyncState.PdfiumAhead Then
                Throw New InvalidOperationException("The PDF objects were read before the document last changed; read them again.")
            End If
            _state = SyncState.SharpAhead
        End Sub

        Private Sub Pull()
            Dim data As Byte() = Native.SaveToBytes(_handle, 2UL Or 4UL, 0)
            _sharp = PdfSharp.Pdf.IO.PdfReader.Open(New MemoryStream(data), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
            _state = SyncState.InSync
        End Sub

        Private Sub Push()
            Dim data As Byte()
            Using ms As New MemoryStream()
                _sharp.Save(ms, False)
                data = ms.ToArray()
            End Using
            For Each p As PdfPage In LivePages
                p.ReleaseHandle()
            Next
            If _forms IsNot Nothing Then _forms.Detach()
            ' The old PDFium document stays open until Dispose: page objects made from it may still be in use.
            _retired.Add(_handle)
            _retired.Add(_mem)
            _mem = Marshal.AllocHGlobal(data.Length)
            Marshal.Copy(data, 0, _mem, data.Length)
            _handle = Native.FPDF_LoadMemDocument64(_mem, New UIntPtr(CULng(data.Length)), Nothing)
            If _handle = IntPtr.Zero Then Throw New Exceptions.BadFormatException()
            s_open(_handle) = Me
            If _forms IsNot Nothing Then _forms.Attach(_handle)
            _sharp = Nothing
            _state = SyncState.PdfiumAhead
        End Sub
#End Region

#Region "Contents"
        Public ReadOnly Property Pages As PdfPageCollection
            Get
                If _pages Is Nothing Then _pages = New PdfPageCollection(Me)
                Return _pages
            End Get
        End Property

        Public ReadOnly Property Bookmarks As PdfBookmarkCollections
            Get
                Return New PdfBookmarkCollections(Me, Nothing)
            End Get
        End Property

        ''' <summary>The document catalog.</summary>
        Public ReadOnly Property Root As PdfTypeDictionary
            Get
                Return New PdfTypeDictionary(EnsureSharp().Internals.Catalog, Me)
            End Get
        End Property

        ''' <summary>The file version, e.g. 17 for PDF 1.7; 0 for a new document.</summary>
        Public ReadOnly Property Version As Integer
            Get
                Dim v As Integer = 0
                Native.FPDF_GetFileVersion(EnsurePdfium(), v)
                Return v
            End Get
        End Property

        Private Function MetaText(tag As String) As String
            Dim h As IntPtr = EnsurePdfium()
            Dim n As ULong = Native.FPDF_GetMetaText(h, tag, Nothing, 0UL)
            If n <= 2UL Then Return ""
            Dim buf(CInt(n) - 1) As Byte
            Native.FPDF_GetMetaText(h, tag, buf, n)
            Return Native.Utf16(buf, CLng(n))
        End Function

        Public ReadOnly Property Author As String
            Get
                Return MetaText("Author")
            End Get
        End Property
        Public ReadOnly Property CreationDate As String
            Get
                Return MetaText("CreationDate")
            End Get
        End Property
        Public ReadOnly Property Creator As String
            Get
                Return MetaText("Creator")
            End Get
        End Property
        Public ReadOnly Property Keywords As String
            Get
                Return MetaText("Keywords")
            End Get
        End Property
        Public ReadOnly Property ModificationDate As String
            Get
                Return MetaText("ModDate")
            End Get
        End Property
        Public ReadOnly Property Producer As String
            Get
                Return MetaText("Producer")
            End Get
        End Property
        Public ReadOnly Property Subject As String
            Get
                Return MetaText("Subject")
            End Get
        End Property
        Public ReadOnly Property Title As String
            Get
                Return MetaText("Title")
            End Get
        End Property
        Public ReadOnly Property Trapped As String
            Get
                Return MetaText("Trapped")
            End Get
        End Property
#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            If _handle = IntPtr.Zero Then Return
            For Each p As PdfPage In LivePages
                p.ReleaseHandle()
            Next
            If _forms IsNot Nothing Then _forms.Detach()
            Native.FPDF_CloseDocument(_handle)
            s_open.Remove(_handle)
            For i As Integer = 0 To _retired.Count - 1 Step 2
                Native.FPDF_CloseDocument(_retired(i))
                s_open.Remove(_retired(i))
                Marshal.FreeHGlobal(_retired(i + 1))
            Next
            _retired.Clear()
            If _mem <> IntPtr.Zero Then Marshal.FreeHGlobal(_mem)
            _mem = IntPtr.Zero
            _handle = IntPtr.Zero
            _sharp = Nothing
            If _ownedStream IsNot Nothing Then _ownedStream.Dispose()
            _ownedStream = Nothing
        End Sub
    End Class

End Namespace

Namespace Patagames.Pdf.Net.Exceptions

    Public Class InvalidPasswordException
        Inherits Exception
        Public Sub New()
            MyBase.New("The password is missing or wrong.")
        End Sub
    End Class

    Public Class BadFormatException
        Inherits Exception
        Public Sub New()
            MyBase.New("The file is not a PDF document or is damaged.")
        End Sub
    End Class

End Namespace
