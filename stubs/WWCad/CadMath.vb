' Stand-in for the geometry types of CadLib (namespaces WW.Math, WW.Math.Geometry, WW.Drawing),
' holding only the members that 006_CaldaZa's CCadLibHelper calls: points, vectors, sizes,
' bounds and 4x4 transforms (column vectors: (A * B) applies B first, then A), and ARGB colours.

Namespace WW.Math

    Public Structure Vector2D
        Public X As Double, Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared Operator /(ByVal v As Vector2D, ByVal d As Double) As Vector2D
            Return New Vector2D(v.X / d, v.Y / d)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Vector2D) As Vector3D
            Return New Vector3D(v.X, v.Y, 0)
        End Operator
    End Structure

    Public Structure Vector3D
        Public X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared Operator *(ByVal v As Vector3D, ByVal d As Double) As Vector3D
            Return New Vector3D(v.X * d, v.Y * d, v.Z * d)
        End Operator
        Public Shared Widening Operator CType(ByVal v As Vector3D) As Point3D
            Return New Point3D(v.X, v.Y, v.Z)
        End Operator
    End Structure

    Public Structure Point2D
        Public X As Double, Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared Narrowing Operator CType(ByVal p As Point2D) As Vector2D
            Return New Vector2D(p.X, p.Y)
        End Operator
    End Structure

    Public Structure Point3D
        Public X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(ByVal v As Vector3D)
            Me.New(v.X, v.Y, v.Z)
        End Sub
        Public Shared Operator =(ByVal a As Point3D, ByVal b As Point3D) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(ByVal a As Point3D, ByVal b As Point3D) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Size2D
        Public X As Double, Y As Double
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Class Matrix4D
        Friend ReadOnly M(3, 3) As Double

        Public Sub New()
            For i As Integer = 0 To 3
                M(i, i) = 1
            Next
        End Sub

        Public Shared ReadOnly Property Identity As Matrix4D
            Get
                Return New Matrix4D()
            End Get
        End Property

        Friend Shared Function Scaling(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double) As Matrix4D
            Dim r As New Matrix4D()
            r.M(0, 0) = sx : r.M(1, 1) = sy : r.M(2, 2) = sz
            Return r
        End Function

        Friend Shared Function Translation(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double) As Matrix4D
            Dim r As New Matrix4D()
            r.M(0, 3) = dx : r.M(1, 3) = dy : r.M(2, 3) = dz
            Return r
        End Function

        Friend Shared Function RotationZ(ByVal radians As Double) As Matrix4D
            Dim r As New Matrix4D()
            r.M(0, 0) = System.Math.Cos(radians) : r.M(0, 1) = -System.Math.Sin(radians)
            r.M(1, 0) = System.Math.Sin(radians) : r.M(1, 1) = System.Math.Cos(radians)
            Return r
        End Function

        Public Shared Operator *(ByVal a As Matrix4D, ByVal b As Matrix4D) As Matrix4D
            Dim r As New Matrix4D()
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim s As Double = 0
                    For k As Integer = 0 To 3
                        s += a.M(i, k) * b.M(k, j)
                    Next
                    r.M(i, j) = s
                Next
            Next
            Return r
        End Operator

        Public Function Transform(ByVal p As Point3D) As Point3D
            Return New Point3D(M(0, 0) * p.X + M(0, 1) * p.Y + M(0, 2) * p.Z + M(0, 3),
                               M(1, 0) * p.X + M(1, 1) * p.Y + M(1, 2) * p.Z + M(1, 3),
                               M(2, 0) * p.X + M(2, 1) * p.Y + M(2, 2) * p.Z + M(2, 3))
        End Function
    End Class

    Public Class Bounds2D
        Private m_min As Point2D, m_max As Point2D
        Public ReadOnly Property Initialized As Boolean
        Public Sub Update(ByVal p As Point2D)
            If Not Initialized Then
                m_min = p : m_max = p : _Initialized = True
            Else
                m_min = New Point2D(System.Math.Min(m_min.X, p.X), System.Math.Min(m_min.Y, p.Y))
                m_max = New Point2D(System.Math.Max(m_max.X, p.X), System.Math.Max(m_max.Y, p.Y))
            End If
        End Sub
        Public ReadOnly Property Min As Point2D
            Get
                Return m_min
            End Get
        End Property
        Public ReadOnly Property Max As Point2D
            Get
                Return m_max
            End Get
        End Property
        Public ReadOnly Property Delta As Vector2D
            Get
                Return New Vector2D(m_max.X - m_min.X, m_max.Y - m_min.Y)
            End Get
        End Property
    End Class

    Public Class Bounds3D
        Private m_min As Point3D, m_max As Point3D
        Public ReadOnly Property Initialized As Boolean
        Public Sub Update(ByVal p As Point3D)
            If Not Initialized Then
                m_min = p : m_max = p : _Initialized = True
            Else
                m_min = New Point3D(System.Math.Min(m_min.X, p.X), System.Math.Min(m_min.Y, p.Y), System.Math.Min(m_min.Z, p.Z))
                m_max = New Point3D(System.Math.Max(m_max.X, p.X), System.Math.Max(m_max.Y, p.Y), System.Math.Max(m_max.Z, p.Z))
            End If
        End Sub
        Public ReadOnly Property Corner1 As Point3D
            Get
                Return m_min
            End Get
        End Property
        Public ReadOnly Property Corner2 As Point3D
            Get
                Return m_max
            End Get
        End Property
        Public ReadOnly Property Delta As Vector3D
            Get
                Return New Vector3D(m_max.X - m_min.X, m_max.Y - m_min.Y, m_max.Z - m_min.Z)
            End Get
        End Property
        Public ReadOnly Property Center As Point3D
            Get
                Return New Point3D((m_min.X + m_max.X) / 2, (m_min.Y + m_max.Y) / 2, (m_min.Z + m_max.Z) / 2)
            End Get
        End Property
    End Class
End Namespace

Namespace WW.Math.Geometry
    Public Class Rectangle2D
        Public Sub New(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double)
            Me.MinX = minX : Me.MinY = minY : Me.MaxX = maxX : Me.MaxY = maxY
        End Sub
        Public ReadOnly Property MinX As Double
        Public ReadOnly Property MinY As Double
        Public ReadOnly Property MaxX As Double
        Public ReadOnly Property MaxY As Double
    End Class
End Namespace

Namespace WW.Drawing
    Public Structure ArgbColor
        Public ReadOnly Argb As Integer
        Public Sub New(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
            Argb = System.Drawing.Color.FromArgb(255, r, g, b).ToArgb()
        End Sub
    End Structure
End Namespace
