' Stand-in for Patagames Pdfium.Net: the value types of namespace Patagames.Pdf (colour, rectangle,
' matrix, points) with the members 006_CaldaZa uses. Rectangles and matrices are in PDF user space;
' a matrix maps (x, y) to (a*x + c*y + e, b*x + d*y + f), as in the PDF reference.

Namespace Patagames.Pdf

    ''' <summary>An ARGB colour; the constructor takes alpha first.</summary>
    Public Structure FS_COLOR
        Public A As Integer
        Public R As Integer
        Public G As Integer
        Public B As Integer

        Public Sub New(a As Integer, r As Integer, g As Integer, b As Integer)
            Me.A = a And 255
            Me.R = r And 255
            Me.G = g And 255
            Me.B = b And 255
        End Sub

        Public Shared ReadOnly Property White As FS_COLOR
            Get
                Return New FS_COLOR(255, 255, 255, 255)
            End Get
        End Property

        ''' <summary>Fully transparent white, the same value as System.Drawing.Color.Transparent.</summary>
        Public Shared ReadOnly Property Transparent As FS_COLOR
            Get
                Return New FS_COLOR(0, 255, 255, 255)
            End Get
        End Property

        Friend Function ToArgb() As ULong
            Return (CULng(A) << 24) Or (CULng(R) << 16) Or (CULng(G) << 8) Or CULng(B)
        End Function

        Public Shared Operator =(x As FS_COLOR, y As FS_COLOR) As Boolean
            Return x.A = y.A AndAlso x.R = y.R AndAlso x.G = y.G AndAlso x.B = y.B
        End Operator

        Public Shared Operator <>(x As FS_COLOR, y As FS_COLOR) As Boolean
            Return Not (x = y)
        End Operator
    End Structure

    ''' <summary>A rectangle given as left, top, right, bottom; PDF y grows upward, so top is the larger y.</summary>
    Public Structure FS_RECTF
        Public left As Single
        Public top As Single
        Public right As Single
        Public bottom As Single

        Public Sub New(left As Single, top As Single, right As Single, bottom As Single)
            Me.left = left
            Me.top = top
            Me.right = right
            Me.bottom = bottom
        End Sub

        Public ReadOnly Property Width As Single
            Get
                Return right - left
            End Get
        End Property

        Public ReadOnly Property Height As Single
            Get
                Return top - bottom
            End Get
        End Property
    End Structure

    Public Structure FS_POINTF
        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    ''' <summary>One point of a path with the kind of segment that ends there.</summary>
    Public Structure FS_PATHPOINTF
        Public X As Single
        Public Y As Single
        Public Flags As Enums.PathPointFlags

        Public Sub New(x As Single, y As Single, flags As Enums.PathPointFlags)
            Me.X = x
            Me.Y = y
            Me.Flags = flags
        End Sub
    End Structure

    ''' <summary>A transformation matrix (a class, so that a variable of this type may be Nothing).</summary>
    Public Class FS_MATRIX
        Public a As Single
        Public b As Single
        Public c As Single
        Public d As Single
        Public e As Single
        Public f As Single

        Public Sub New()
        End Sub

        Public Sub New(a As Single, b As Single, c As Single, d As Single, e As Single, f As Single)
            Me.a = a
            Me.b = b
            Me.c = c
            Me.d = d
            Me.e = e
            Me.f = f
        End Sub

        Public Sub SetIdentity()
            a = 1 : b = 0 : c = 0 : d = 1 : e = 0 : f = 0
        End Sub

        ''' <summary>Rotates by angle (radians, counter-clockwise) about the point (x, y).</summary>
        Public Sub Rotate(angle As Single, x As Single, y As Single, prepended As Boolean)
            Dim cs As Single = CSng(Math.Cos(angle))
            Dim sn As Single = CSng(Math.Sin(angle))
            Dim r As New FS_MATRIX(cs, sn, -sn, cs, x - x * cs + y * sn, y - x * sn - y * cs)
            Concat(r, prepended)
        End Sub

        Public Sub Translate(x As Single, y As Single, prepended As Boolean)
            Concat(New FS_MATRIX(1, 0, 0, 1, x, y), prepended)
        End Sub

        ''' <summary>Appends m (applied after this matrix), or prepends it (applied before).</summary>
        Private Sub Concat(m As FS_MATRIX, prepended As Boolean)
            Dim p As FS_MATRIX = If(prepended, m, Me)
            Dim q As FS_MATRIX = If(prepended, Me, m)
            Dim na As Single = p.a * q.a + p.b * q.c
            Dim nb As Single = p.a * q.b + p.b * q.d
            Dim nc As Single = p.c * q.a + p.d * q.c
            Dim nd As Single = p.c * q.b + p.d * q.d
            Dim ne As Single = p.e * q.a + p.f * q.c + q.e
            Dim nf As Single = p.e * q.b + p.f * q.d + q.f
            a = na : b = nb : c = nc : d = nd : e = ne : f = nf
        End Sub

        Friend Function ToNative() As NativeMatrix
            Return New NativeMatrix With {.a = a, .b = b, .c = c, .d = d, .e = e, .f = f}
        End Function

        Friend Shared Function FromNative(m As NativeMatrix) As FS_MATRIX
            Return New FS_MATRIX(m.a, m.b, m.c, m.d, m.e, m.f)
        End Function
    End Class

End Namespace
