' Stand-in for CadLib (namespaces WW.Cad.Base, WW.Cad.Drawing, WW.Cad.IO, WW.Cad.Model and its
' Entities, Objects and Tables), holding only the members that 006_CaldaZa's CCadLibHelper calls.
' There is no CAD engine here. CadReader reads ASCII DXF files only (a DWG or binary DXF is
' refused): header flags, the active viewport, text styles, block definitions, layouts with their
' plot settings, and the LINE, LWPOLYLINE, POLYLINE, CIRCLE, ARC, POINT, TEXT, MTEXT and INSERT
' entities of model and paper space. PdfExporter draws those entities as thin lines and plain
' text on PDF pages with PDFsharp. Hatches, dimensions, viewports into model space, line types,
' line weights and SHX fonts are not drawn.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports WW.Math

Namespace WW.Cad.Base
    Public Class ProgressEventArgs
        Inherits EventArgs
        Public ReadOnly Property Canceled As Boolean
        Public Sub Cancel()
            _Canceled = True
        End Sub
    End Class
End Namespace

Namespace WW.Cad.Model.Entities
    ''' <summary>A drawable entity: its outline as points (a polygon for circles and arcs) or a text.</summary>
    Public Class DxfEntity
        Friend Kind As String
        Friend Points As New List(Of Point3D)
        Friend Closed As Boolean
        Friend Text As String
        Friend TextHeight As Double
        Friend Color As Integer = 256
        Friend BlockName As String
        Friend Insert As Matrix4D
        Friend InPaperSpace As Boolean
    End Class

    Public Class DxfPolyline2D
        Inherits DxfEntity
    End Class
End Namespace

Namespace WW.Cad.Model.Tables
    Public Class DxfVPort
        Friend Center As New Point3D(0, 0, 0)
        Friend Name As String
        ''' <summary>The view transform of the viewport: its centre moved to the origin.</summary>
        Public Function GetTransform(ByVal size As Size2D, ByVal z As Double, ByVal perspective As Boolean) As Matrix4D
            ' In this stub the size, z and perspective arguments are ignored: the viewport centre
            ' moves to the origin with no scaling. CadLib's viewport transform fits the view into
            ' the given target size.
            Return Matrix4D.Translation(-Center.X, -Center.Y, 0)
        End Function
    End Class

    Public Class DxfVPortCollection
        Inherits List(Of DxfVPort)
        Public Function GetActiveVPort() As DxfVPort
            Return Me.FirstOrDefault(Function(v) String.Equals(v.Name, "*Active", StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class DxfTextStyle
        Public Property Name As String
        Public Property FontFilename As String
        Public Property FontFamily As String = "Arial"
        Public Property FontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
    End Class

    ''' <summary>A named view; maps the model's extents into a rectangle.</summary>
    Public Class DxfView
        Friend Model As DxfModel
        Public Function GetMappingTransform(ByVal target As WW.Math.Geometry.Rectangle2D, ByVal keepAspect As Boolean) As Matrix4D
            Dim bc As New WW.Cad.Drawing.BoundsCalculator()
            bc.GetBounds(Model, Matrix4D.Identity)
            Dim scale As Double = 0
            Return DxfUtil.GetScaleTransform(bc.Bounds.Corner1, bc.Bounds.Corner2, bc.Bounds.Center,
                                             New Point3D(target.MinX, target.MinY, 0), New Point3D(target.MaxX, target.MaxY, 0),
                                             New Point3D((target.MinX + target.MaxX) / 2, (target.MinY + target.MaxY) / 2, 0), scale)
        End Function
    End Class
End Namespace

Namespace WW.Cad.Model.Objects
    ''' <summary>Plot areas as numbered in DXF (group code 74 of a layout).</summary>
    Public Enum PlotArea
        LastScreenDisplay = 0
        Extents = 1
        Limits = 2
        View = 3
        Window = 4
        Layout = 5
    End Enum

    Public Enum PlotPaperUnits
        Inches = 0
        Millimeters = 1
        Pixels = 2
    End Enum

    <Flags>
    Public Enum PlotLayoutFlags
        None = 0
        UseStandardScale = 16
    End Enum

    Public Class DxfLayout
        Public Property Name As String
        Friend TabOrder As Integer
        Friend BlockHandle As String
        Friend Entities As New List(Of WW.Cad.Model.Entities.DxfEntity)
        Public Property PlotLayoutFlags As PlotLayoutFlags
        Public Property PlotArea As PlotArea = PlotArea.Layout
        Public Property PlotPaperUnits As PlotPaperUnits = PlotPaperUnits.Millimeters
        Public Property CustomPrintScaleNumerator As Double = 1
        Public Property CustomPrintScaleDenominator As Double = 1
        Friend PaperWidth As Double, PaperHeight As Double
        Friend Margins(3) As Double ' left, bottom, right, top
        Friend WindowMin As Point2D, WindowMax As Point2D
        Friend ExtMin As Point2D, ExtMax As Point2D

        Public ReadOnly Property PaperSpace As Boolean
            Get
                Return Not String.Equals(Name, "Model", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public Shared Function DefaultGetEffectivePlotArea(ByVal area As PlotArea) As PlotArea
            Return If(area = PlotArea.View OrElse area = PlotArea.LastScreenDisplay, PlotArea.Extents, area)
        End Function

        ''' <summary>The plotted area in paper units: the printable paper for Layout, the window,
        ''' or the layout's extents.</summary>
        Public Function GetPlotAreaBounds(ByVal effective As Func(Of PlotArea, PlotArea)) As Bounds2D
            Dim b As New Bounds2D()
            Select Case effective(PlotArea)
                Case PlotArea.Layout
                    If PaperWidth > 0 AndAlso PaperHeight > 0 Then
                        Dim k As Double = If(PlotPaperUnits = PlotPaperUnits.Inches, 1 / 25.4, 1)
                        b.Update(New Point2D(0, 0))
                        b.Update(New Point2D((PaperWidth - Margins(0) - Margins(2)) * k, (PaperHeight - Margins(1) - Margins(3)) * k))
                    End If
                Case PlotArea.Window
                    b.Update(WindowMin) : b.Update(WindowMax)
                Case Else
                    If ExtMax.X > ExtMin.X Then
                        b.Update(ExtMin) : b.Update(ExtMax)
                    End If
            End Select
            Return b
        End Function
    End Class
End Namespace

Namespace WW.Cad.Model
    Public Class DxfHeader
        Public Property DisplayLineWeight As Boolean
        Public Property ShowModelSpace As Boolean = True
    End Class

    Public Class DxfModel
        Implements IDisposable

        Private Shared ReadOnly s_shxFolders As New List(Of String)
        Friend ReadOnly Blocks As New Dictionary(Of String, List(Of WW.Cad.Model.Entities.DxfEntity))(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Header As New DxfHeader()
        Public ReadOnly Property VPorts As New WW.Cad.Model.Tables.DxfVPortCollection()
        Public ReadOnly Property TextStyles As New List(Of WW.Cad.Model.Tables.DxfTextStyle)
        Public ReadOnly Property Entities As New List(Of WW.Cad.Model.Entities.DxfEntity)
        Public ReadOnly Property OrderedLayouts As New List(Of WW.Cad.Model.Objects.DxfLayout)

        Public ReadOnly Property ModelLayout As WW.Cad.Model.Objects.DxfLayout
            Get
                Return OrderedLayouts.FirstOrDefault(Function(l) Not l.PaperSpace)
            End Get
        End Property

        ''' <summary>The first paper-space layout in tab order.</summary>
        Public ReadOnly Property ActiveLayout As WW.Cad.Model.Objects.DxfLayout
            Get
                Return OrderedLayouts.FirstOrDefault(Function(l) l.PaperSpace)
            End Get
        End Property

        Public Shared Sub ClearShxFontFileLoaders()
            SyncLock s_shxFolders
                s_shxFolders.Clear()
            End SyncLock
        End Sub

        Public Shared Sub AddShxLookupDirectories(ByVal folders As String())
            SyncLock s_shxFolders
                ' The folders are only stored; nothing in this stub reads them, since SHX fonts
                ' are not drawn. CadLib searches these directories for SHX font files when it
                ' renders text.
                s_shxFolders.AddRange(folders)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Entities.Clear()
            Blocks.Clear()
        End Sub
    End Class

    Public NotInheritable Class DxfUtil
        ''' <summary>Uniform scale that fits from1..from2 into to1..to2, moving fromRef onto toRef.</summary>
        Public Shared Function GetScaleTransform(ByVal from1 As Point3D, ByVal from2 As Point3D, ByVal fromRef As Point3D,
                                                 ByVal to1 As Point3D, ByVal to2 As Point3D, ByVal toRef As Point3D, ByRef scale As Double) As Matrix4D
            Dim sx As Double = If(from2.X <> from1.X, System.Math.Abs((to2.X - to1.X) / (from2.X - from1.X)), Double.MaxValue)
            Dim sy As Double = If(from2.Y <> from1.Y, System.Math.Abs((to2.Y - to1.Y) / (from2.Y - from1.Y)), Double.MaxValue)
            scale = System.Math.Min(sx, sy)
            If scale = Double.MaxValue Then scale = 1
            Return Matrix4D.Translation(toRef.X, toRef.Y, toRef.Z) * Matrix4D.Scaling(scale, scale, scale) * Matrix4D.Translation(-fromRef.X, -fromRef.Y, -fromRef.Z)
        End Function
    End Class
End Namespace

Namespace WW.Cad.Drawing
    Public NotInheritable Class ShxFile
        ''' <summary>
        ''' Nothing in this stub reads this resolver, so setting it has no effect. CadLib consults
        ''' it to pick the encoding for SHX big fonts.
        ''' </summary>
        Public Shared Property BigFontEncodingResolver As Func(Of String, Encoding)
    End Class

    Public Class GraphicsConfig
        Implements ICloneable

        Public Shared ReadOnly Property WhiteBackgroundCorrectForBackColor As GraphicsConfig
            Get
                Return New GraphicsConfig()
            End Get
        End Property

        ''' <summary>
        ''' Draw reads only FixedForegroundColor from a GraphicsConfig. Line-type shapes,
        ''' text-as-text, back colour, default line weight and plot mode set here change nothing in
        ''' this stub: every line is 0.25 pt wide and every background stays the page's own.
        ''' CadLib's renderer applies these settings.
        ''' </summary>
        Public Property DisplayLineTypeElementShapes As Boolean
        Public Property TryDrawingTextAsText As Boolean
        Public Property FixedForegroundColor As WW.Drawing.ArgbColor?
        Public Property BackColor As New WW.Drawing.ArgbColor(255, 255, 255)
        Public Property DefaultLineWeight As Short = 25
        Public Property Plot As Boolean

        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function
    End Class

    Public Class BoundsCalculator
        Public ReadOnly Property Bounds As New Bounds3D()

        ''' <summary>Bounds of the model-space entities (blocks inserted included) under the transform.</summary>
        Public Sub GetBounds(ByVal model As WW.Cad.Model.DxfModel, ByVal transform As Matrix4D)
            For Each e In CadGeometry.Flatten(model, model.Entities, transform, 0)
                For Each p As Point3D In e.Item2
                    Bounds.Update(p)
                Next
            Next
        End Sub

        Public Sub GetBounds(ByVal model As WW.Cad.Model.DxfModel, ByVal entity As WW.Cad.Model.Entities.DxfEntity)
            For Each e In CadGeometry.Flatten(model, New WW.Cad.Model.Entities.DxfEntity() {entity}, Matrix4D.Identity, 0)
                For Each p As Point3D In e.Item2
                    Bounds.Update(p)
                Next
            Next
        End Sub
    End Class

    ''' <summary>Entities flattened to point lists with block inserts resolved (not part of the vendor's API).</summary>
    Friend Module CadGeometry
        Public Function Flatten(ByVal model As WW.Cad.Model.DxfModel, ByVal ents As IEnumerable(Of WW.Cad.Model.Entities.DxfEntity), ByVal m As Matrix4D, ByVal depth As Integer) As List(Of Tuple(Of WW.Cad.Model.Entities.DxfEntity, List(Of Point3D)))
            Dim res As New List(Of Tuple(Of WW.Cad.Model.Entities.DxfEntity, List(Of Point3D)))
            For Each e In ents
                If e.Kind = "INSERT" Then
                    Dim blk As List(Of WW.Cad.Model.Entities.DxfEntity) = Nothing
                    If depth < 16 AndAlso model.Blocks.TryGetValue(e.BlockName, blk) Then res.AddRange(Flatten(model, blk, m * e.Insert, depth + 1))
                Else
                    res.Add(Tuple.Create(e, e.Points.Select(Function(p) m.Transform(p)).ToList()))
                End If
            Next
            Return res
        End Function
    End Module
End Namespace

Namespace WW.Cad.IO
    ''' <summary>Reads ASCII DXF files into a model.</summary>
    Public NotInheritable Class CadReader
        Public Shared Function Read(ByVal sFile As String, ByVal loadUnknownObjects As Boolean) As WW.Cad.Model.DxfModel
            Dim head(21) As Byte
            Using fs As FileStream = File.OpenRead(sFile)
                fs.Read(head, 0, head.Length)
            End Using
            Dim sHead As String = Encoding.ASCII.GetString(head)
            If sHead.StartsWith("AC10") OrElse sHead.StartsWith("AutoCAD Binary DXF") Then
                Throw New NotSupportedException("'" & sFile & "' is a DWG or binary DXF drawing, which the stand-in does not read.")
            End If
            Return New DxfParser(File.ReadAllLines(sFile, Encoding.Default)).Parse()
        End Function
    End Class

    Friend Class DxfParser
        Private ReadOnly m_lines As String()
        Private m_pos As Integer
        Private m_code As Integer
        Private m_value As String
        Private ReadOnly m_model As New WW.Cad.Model.DxfModel()
        Private ReadOnly m_blockRecords As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) ' handle -> name

        Public Sub New(ByVal lines As String())
            m_lines = lines
        End Sub

        Private Function NextPair() As Boolean
            If m_pos + 1 >= m_lines.Length Then Return False
            If Not Integer.TryParse(m_lines(m_pos).Trim(), m_code) Then Throw New InvalidDataException("Not a DXF file: bad group code at line " & (m_pos + 1))
            m_value = m_lines(m_pos + 1).Trim()
            m_pos += 2
            Return True
        End Function

        Private Sub Back()
            m_pos -= 2
        End Sub

        Private Function Num() As Double
            Return Double.Parse(m_value, CultureInfo.InvariantCulture)
        End Function

        ' The group codes of one record up to the next code 0.
        Private Function Record() As List(Of KeyValuePair(Of Integer, String))
            Dim res As New List(Of KeyValuePair(Of Integer, String))
            While NextPair()
                If m_code = 0 Then
                    Back()
                    Exit While
                End If
                res.Add(New KeyValuePair(Of Integer, String)(m_code, m_value))
            End While
            Return res
        End Function

        Public Function Parse() As WW.Cad.Model.DxfModel
            Dim seenSection As Boolean = False
            While NextPair()
                If m_code = 0 AndAlso m_value = "SECTION" AndAlso NextPair() AndAlso m_code = 2 Then
                    seenSection = True
                    Select Case m_value
                        Case "HEADER" : ParseHeader()
                        Case "TABLES" : ParseTables()
                        Case "BLOCKS" : ParseBlocks()
                        Case "ENTITIES" : ParseEntities(m_model.Entities, True)
                        Case "OBJECTS" : ParseObjects()
                    End Select
                End If
            End While
            If Not seenSection Then Throw New InvalidDataException("Not a DXF file: no section found.")
            If m_model.ModelLayout Is Nothing Then m_model.OrderedLayouts.Insert(0, New WW.Cad.Model.Objects.DxfLayout With {.Name = "Model", .PlotArea = WW.Cad.Model.Objects.PlotArea.Extents})
            ' Paper-space entities of the ENTITIES section belong to the active layout; the other
            ' layouts draw their own *Paper_Space blocks.
            Dim paper As List(Of WW.Cad.Model.Entities.DxfEntity) = m_model.Entities.Where(Function(e) e.InPaperSpace).ToList()
            m_model.Entities.RemoveAll(Function(e) e.InPaperSpace)
            Dim active As WW.Cad.Model.Objects.DxfLayout = m_model.ActiveLayout
            For Each l In m_model.OrderedLayouts.Where(Function(x) x.PaperSpace)
                Dim name As String = Nothing
                Dim blk As List(Of WW.Cad.Model.Entities.DxfEntity) = Nothing
                If l.BlockHandle IsNot Nothing AndAlso m_blockRecords.TryGetValue(l.BlockHandle, name) AndAlso m_model.Blocks.TryGetValue(name, blk) Then l.Entities.AddRange(blk)
                If l Is active Then l.Entities.AddRange(paper)
            Next
            Return m_model
        End Function

        Private Sub ParseHeader()
            Dim variable As String = Nothing
            While NextPair()
                If m_code = 0 AndAlso m_value = "ENDSEC" Then Return
                If m_code = 9 Then
                    variable = m_value
                ElseIf variable = "$TILEMODE" AndAlso m_code = 70 Then
                    m_model.Header.ShowModelSpace = m_value = "1"
                ElseIf variable = "$LWDISPLAY" AndAlso m_code = 290 Then
                    m_model.Header.DisplayLineWeight = m_value = "1"
                End If
            End While
        End Sub

        Private Sub ParseTables()
            While NextPair()
                If m_code = 0 AndAlso m_value = "ENDSEC" Then Return
                If m_code <> 0 Then Continue While
                Select Case m_value
                    Case "VPORT"
                        Dim r = Record()
                        Dim vp As New WW.Cad.Model.Tables.DxfVPort With {.Name = Value(r, 2)}
                        vp.Center = New Point3D(NumOf(r, 12), NumOf(r, 22), 0)
                        m_model.VPorts.Add(vp)
                    Case "STYLE"
                        Dim r = Record()
                        Dim st As New WW.Cad.Model.Tables.DxfTextStyle With {.Name = Value(r, 2), .FontFilename = Value(r, 3)}
                        Dim family As String = Value(r, 1000)
                        If String.IsNullOrEmpty(family) AndAlso Not String.IsNullOrEmpty(st.FontFilename) Then family = Path.GetFileNameWithoutExtension(st.FontFilename)
                        If Not String.IsNullOrEmpty(family) Then st.FontFamily = family
                        Dim flags As Integer = CInt(NumOf(r, 1071))
                        If (flags And &H2000000) <> 0 Then st.FontStyle = st.FontStyle Or System.Drawing.FontStyle.Bold
                        If (flags And &H1000000) <> 0 Then st.FontStyle = st.FontStyle Or System.Drawing.FontStyle.Italic
                        m_model.TextStyles.Add(st)
                    Case "BLOCK_RECORD"
                        Dim r = Record()
                        Dim h As String = Value(r, 5)
                        If h IsNot Nothing Then m_blockRecords(h) = Value(r, 2)
                End Select
            End While
        End Sub

        Private Sub ParseBlocks()
            While NextPair()
                If m_code = 0 AndAlso m_value = "ENDSEC" Then Return
                If m_code = 0 AndAlso m_value = "BLOCK" Then
                    Dim r = Record()
                    Dim ents As New List(Of WW.Cad.Model.Entities.DxfEntity)
                    ParseEntities(ents, False)
                    Dim name As String = Value(r, 2)
                    If name IsNot Nothing Then m_model.Blocks(name) = ents
                End If
            End While
        End Sub

        ' Reads entities up to ENDSEC or ENDBLK.
        Private Sub ParseEntities(ByVal target As List(Of WW.Cad.Model.Entities.DxfEntity), ByVal topLevel As Boolean)
            Dim poly As WW.Cad.Model.Entities.DxfEntity = Nothing
            While NextPair()
                If m_code <> 0 Then Continue While
                If m_value = "ENDSEC" OrElse m_value = "ENDBLK" Then
                    Record()
                    Return
                End If
                Dim kind As String = m_value
                Dim r = Record()
                Dim e As WW.Cad.Model.Entities.DxfEntity = If(kind = "LWPOLYLINE" OrElse kind = "POLYLINE", New WW.Cad.Model.Entities.DxfPolyline2D(), New WW.Cad.Model.Entities.DxfEntity())
                e.Kind = kind
                e.InPaperSpace = topLevel AndAlso Value(r, 67) = "1"
                e.Color = CInt(NumOf(r, 62, 256))
                Dim p1 As New Point3D(NumOf(r, 10), NumOf(r, 20), NumOf(r, 30))
                Select Case kind
                    Case "LINE"
                        e.Points.Add(p1)
                        e.Points.Add(New Point3D(NumOf(r, 11), NumOf(r, 21), NumOf(r, 31)))
                    Case "POINT"
                        e.Points.Add(p1)
                        e.Points.Add(p1)
                    Case "LWPOLYLINE"
                        Dim xs = r.Where(Function(kv) kv.Key = 10).Select(Function(kv) Double.Parse(kv.Value, CultureInfo.InvariantCulture)).ToList()
                        Dim ys = r.Where(Function(kv) kv.Key = 20).Select(Function(kv) Double.Parse(kv.Value, CultureInfo.InvariantCulture)).ToList()
                        For i As Integer = 0 To System.Math.Min(xs.Count, ys.Count) - 1
                            e.Points.Add(New Point3D(xs(i), ys(i), 0))
                        Next
                        e.Closed = (CInt(NumOf(r, 70)) And 1) = 1
                    Case "POLYLINE"
                        e.Closed = (CInt(NumOf(r, 70)) And 1) = 1
                        poly = e
                    Case "VERTEX"
                        If poly IsNot Nothing Then poly.Points.Add(p1)
                        Continue While
                    Case "SEQEND"
                        poly = Nothing
                        Continue While
                    Case "CIRCLE", "ARC"
                        Dim rad As Double = NumOf(r, 40)
                        Dim a0 As Double = If(kind = "ARC", NumOf(r, 50), 0), a1 As Double = If(kind = "ARC", NumOf(r, 51), 360)
                        If a1 <= a0 Then a1 += 360
                        Dim n As Integer = System.Math.Max(8, CInt((a1 - a0) / 5))
                        For i As Integer = 0 To n
                            Dim a As Double = (a0 + (a1 - a0) * i / n) * System.Math.PI / 180
                            e.Points.Add(New Point3D(p1.X + rad * System.Math.Cos(a), p1.Y + rad * System.Math.Sin(a), p1.Z))
                        Next
                    Case "TEXT", "MTEXT"
                        e.Points.Add(p1)
                        e.TextHeight = NumOf(r, 40, 1)
                        Dim t As String = String.Concat(r.Where(Function(kv) kv.Key = 3).Select(Function(kv) kv.Value)) & Value(r, 1)
                        t = System.Text.RegularExpressions.Regex.Replace(t, "\\[A-Za-z][^;\\{}]*;|\\P|[{}]", " ")
                        e.Text = t.Trim()
                        e.Points.Add(New Point3D(p1.X + e.TextHeight * 0.6 * e.Text.Length, p1.Y + e.TextHeight, p1.Z))
                    Case "INSERT"
                        e.BlockName = Value(r, 2)
                        e.Insert = Matrix4D.Translation(p1.X, p1.Y, p1.Z) * Matrix4D.RotationZ(NumOf(r, 50) * System.Math.PI / 180) *
                                   Matrix4D.Scaling(NumOf(r, 41, 1), NumOf(r, 42, 1), NumOf(r, 43, 1))
                    Case Else
                        Continue While
                End Select
                target.Add(e)
            End While
        End Sub

        Private Sub ParseObjects()
            While NextPair()
                If m_code = 0 AndAlso m_value = "ENDSEC" Then Exit While
                If m_code = 0 AndAlso m_value = "LAYOUT" Then
                    Dim r = Record()
                    Dim l As New WW.Cad.Model.Objects.DxfLayout With {
                        .Name = Value(r, 1),
                        .TabOrder = CInt(NumOf(r, 71)),
                        .BlockHandle = r.Where(Function(kv) kv.Key = 330).Select(Function(kv) kv.Value).LastOrDefault(),
                        .PlotLayoutFlags = CType(CInt(NumOf(r, 70)), WW.Cad.Model.Objects.PlotLayoutFlags),
                        .PlotPaperUnits = CType(CInt(NumOf(r, 72, 1)), WW.Cad.Model.Objects.PlotPaperUnits),
                        .PlotArea = CType(CInt(NumOf(r, 74, 5)), WW.Cad.Model.Objects.PlotArea),
                        .CustomPrintScaleNumerator = NumOf(r, 142, 1),
                        .CustomPrintScaleDenominator = NumOf(r, 143, 1),
                        .PaperWidth = NumOf(r, 44), .PaperHeight = NumOf(r, 45),
                        .WindowMin = New Point2D(NumOf(r, 48), NumOf(r, 49)),
                        .WindowMax = New Point2D(NumOf(r, 140), NumOf(r, 141)),
                        .ExtMin = New Point2D(NumOf(r, 14), NumOf(r, 24)),
                        .ExtMax = New Point2D(NumOf(r, 15), NumOf(r, 25))}
                    l.Margins = New Double() {NumOf(r, 40), NumOf(r, 41), NumOf(r, 42), NumOf(r, 43)}
                    If l.Name IsNot Nothing Then m_model.OrderedLayouts.Add(l)
                End If
            End While
            Dim sorted = m_model.OrderedLayouts.OrderBy(Function(x) If(x.PaperSpace, 1, 0)).ThenBy(Function(x) x.TabOrder).ToList()
            m_model.OrderedLayouts.Clear()
            m_model.OrderedLayouts.AddRange(sorted)
        End Sub

        ' The first value of a group code (Nothing when absent).
        Private Shared Function Value(ByVal r As List(Of KeyValuePair(Of Integer, String)), ByVal code As Integer) As String
            For Each kv In r
                If kv.Key = code Then Return kv.Value
            Next
            Return Nothing
        End Function

        Private Shared Function NumOf(ByVal r As List(Of KeyValuePair(Of Integer, String)), ByVal code As Integer, Optional ByVal dflt As Double = 0) As Double
            Dim v As String = Value(r, code)
            Dim d As Double
            Return If(v IsNot Nothing AndAlso Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, d), d, dflt)
        End Function
    End Class

    ''' <summary>Draws model or layout content on PDF pages (PDFsharp) written to the stream.</summary>
    Public Class PdfExporter
        Private ReadOnly m_stream As Stream
        Private ReadOnly m_doc As New PdfDocument()

        Public Sub New(ByVal stream As Stream)
            m_stream = stream
            StandInFonts.Ensure()
        End Sub

        ''' <summary>
        ''' Never read in this stub: fonts are handled by whatever PDFsharp does for the font made
        ''' in StandInLayout, whether this is true or false. CadLib's exporter decides font
        ''' embedding by this flag.
        ''' </summary>
        Public Property EmbedFonts As Boolean = True

        ''' <summary>A model-space page: the transform maps drawing units to page points (y up).</summary>
        Public Sub DrawPage(ByVal model As WW.Cad.Model.DxfModel, ByVal cfg As WW.Cad.Drawing.GraphicsConfig, ByVal transform As Matrix4D,
                            ByVal paper As System.Drawing.Printing.PaperSize, ByVal progress As EventHandler(Of WW.Cad.Base.ProgressEventArgs))
            Draw(model, model.Entities, cfg, transform, paper, progress)
        End Sub

        ''' <summary>A paper-space page of the layout's own entities.</summary>
        Public Sub DrawPage(ByVal model As WW.Cad.Model.DxfModel, ByVal cfg As WW.Cad.Drawing.GraphicsConfig, ByVal transform As Matrix4D, ByVal scale As Double,
                            ByVal layout As WW.Cad.Model.Objects.DxfLayout, ByVal viewports As Object, ByVal paper As System.Drawing.Printing.PaperSize,
                            ByVal progress As EventHandler(Of WW.Cad.Base.ProgressEventArgs))
            Draw(model, layout.Entities, cfg, transform, paper, progress)
        End Sub

        Private Sub Draw(ByVal model As WW.Cad.Model.DxfModel, ByVal ents As IEnumerable(Of WW.Cad.Model.Entities.DxfEntity), ByVal cfg As WW.Cad.Drawing.GraphicsConfig,
                         ByVal transform As Matrix4D, ByVal paper As System.Drawing.Printing.PaperSize, ByVal progress As EventHandler(Of WW.Cad.Base.ProgressEventArgs))
            Dim page As PdfPage = m_doc.AddPage()
            page.Width = XUnit.FromPoint(paper.Width * 0.72)
            page.Height = XUnit.FromPoint(paper.Height * 0.72)
            Dim h As Double = page.Height.Point
            Dim items = WW.Cad.Drawing.CadGeometry.Flatten(model, ents, transform, 0)
            Try
                Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                    Dim n As Integer = 0
                    For Each it In items
                        n += 1
                        If progress IsNot Nothing AndAlso n Mod 500 = 1 Then
                            Dim args As New WW.Cad.Base.ProgressEventArgs()
                            progress(Me, args)
                            If args.Canceled Then Throw New OperationCanceledException("Drawing was cancelled.")
                        End If
                        Dim e = it.Item1, pts = it.Item2
                        Dim color As XColor = If(cfg IsNot Nothing AndAlso cfg.FixedForegroundColor.HasValue, XColor.FromArgb(cfg.FixedForegroundColor.Value.Argb), AciColor(e.Color))
                        If e.Text IsNot Nothing Then
                            Dim size As Double = System.Math.Abs(pts(1).Y - pts(0).Y)
                            If size >= 0.5 AndAlso e.Text.Length > 0 Then
                                ' Text is always set in Arial, at the height spanned by the
                                ' entity's two outline points. The family and bold or italic flags
                                ' read into the model's TextStyles are not applied here, whereas
                                ' CadLib draws text in its style's font.
                                gfx.DrawString(e.Text, StandInLayout.MakeFont("Arial", size, False), New XSolidBrush(color), pts(0).X, h - pts(0).Y)
                            End If
                        ElseIf pts.Count >= 2 Then
                            Dim pen As New XPen(color, 0.25)
                            For i As Integer = 1 To pts.Count - 1
                                gfx.DrawLine(pen, pts(i - 1).X, h - pts(i - 1).Y, pts(i).X, h - pts(i).Y)
                            Next
                            If e.Closed Then gfx.DrawLine(pen, pts(pts.Count - 1).X, h - pts(pts.Count - 1).Y, pts(0).X, h - pts(0).Y)
                        End If
                    Next
                End Using
            Catch
                m_doc.Pages.Remove(page)
                Throw
            End Try
        End Sub

        ' AutoCAD colour index: the first seven colours, anything else (and 7, white) drawn black.
        Private Shared Function AciColor(ByVal aci As Integer) As XColor
            Select Case aci
                Case 1 : Return XColors.Red
                Case 2 : Return XColors.Goldenrod
                Case 3 : Return XColors.Green
                Case 4 : Return XColors.DarkCyan
                Case 5 : Return XColors.Blue
                Case 6 : Return XColors.Magenta
                Case 8, 9 : Return XColors.Gray
                Case Else : Return XColors.Black
            End Select
        End Function

        ''' <summary>Writes the document to the stream; with no page drawn nothing is written.</summary>
        Public Sub EndDocument()
            If m_doc.PageCount > 0 Then m_doc.Save(m_stream, False)
            m_stream.Flush()
        End Sub
    End Class
End Namespace
