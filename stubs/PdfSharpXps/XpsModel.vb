' Stand-in for PdfSharp.Xps (PdfSharp.Xps.XpsModel.XpsDocument and PdfSharp.Xps.XpsConverter): no
' registry serves that library. Only the members the engine calls. The XPS or OpenXPS package is
' read as a ZIP file (System.IO.Compression); the fixed pages' Canvas, Path (solid fills and
' strokes, image brushes) and Glyphs (as text in a machine font) are drawn with PDFsharp 6.2.4.
' Gradients, visual brushes, clipping, opacity masks and embedded fonts are not drawn.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Xml.Linq

Namespace PdfSharp.Xps.XpsModel

    ''' <summary>An XPS package: its fixed documents, in the order of the document sequence.</summary>
    Public Class XpsDocument
        Implements IDisposable

        Private m_zip As ZipArchive
        Private ReadOnly m_documents As New List(Of FixedDocument)

        Public ReadOnly Property Documents As List(Of FixedDocument)
            Get
                Return m_documents
            End Get
        End Property

        Public Shared Function Open(stream As Stream) As XpsDocument
            Dim doc As New XpsDocument With {.m_zip = New ZipArchive(stream, ZipArchiveMode.Read, True)}
            Dim seqPart As String = doc.FindStartPart()
            Dim seq As XElement = doc.LoadXml(seqPart)
            For Each reference In seq.Elements().Where(Function(e) e.Name.LocalName = "DocumentReference")
                Dim docPart As String = ResolvePart(seqPart, CStr(reference.Attribute("Source")))
                Dim fdoc As New FixedDocument
                For Each pc In doc.LoadXml(docPart).Elements().Where(Function(e) e.Name.LocalName = "PageContent")
                    fdoc.PageParts.Add(ResolvePart(docPart, CStr(pc.Attribute("Source"))))
                Next
                fdoc.Owner = doc
                doc.m_documents.Add(fdoc)
            Next
            Return doc
        End Function

        ''' <summary>The fixed document sequence named by the package's start relationship.</summary>
        Private Function FindStartPart() As String
            Dim rels As ZipArchiveEntry = m_zip.GetEntry("_rels/.rels")
            If rels IsNot Nothing Then
                Using s As Stream = rels.Open()
                    For Each r In XElement.Load(s).Elements().Where(Function(e) e.Name.LocalName = "Relationship")
                        If CStr(r.Attribute("Type")).EndsWith("/fixedrepresentation", StringComparison.OrdinalIgnoreCase) Then
                            Return ResolvePart("/", CStr(r.Attribute("Target")))
                        End If
                    Next
                End Using
            End If
            Dim fdseq As ZipArchiveEntry = m_zip.Entries.FirstOrDefault(Function(e) e.FullName.EndsWith(".fdseq", StringComparison.OrdinalIgnoreCase))
            If fdseq Is Nothing Then Throw New InvalidDataException("No fixed document sequence in the XPS package.")
            Return "/" & fdseq.FullName
        End Function

        Friend Function LoadXml(part As String) As XElement
            Using s As Stream = OpenPart(part)
                Return XElement.Load(s)
            End Using
        End Function

        ''' <summary>A part by its absolute name; ZIP names may be escaped or differ in case.</summary>
        Friend Function OpenPart(part As String) As Stream
            Dim name As String = Uri.UnescapeDataString(part.TrimStart("/"c))
            Dim entry As ZipArchiveEntry = m_zip.GetEntry(name)
            If entry Is Nothing Then
                entry = m_zip.Entries.FirstOrDefault(Function(e) String.Equals(Uri.UnescapeDataString(e.FullName), name, StringComparison.OrdinalIgnoreCase))
            End If
            If entry Is Nothing Then Throw New FileNotFoundException("XPS part not found: " & part)
            Dim ms As New MemoryStream()
            Using s As Stream = entry.Open()
                s.CopyTo(ms)
            End Using
            ms.Position = 0
            Return ms
        End Function

        ''' <summary>target taken relative to the folder of the part named basePart.</summary>
        Friend Shared Function ResolvePart(basePart As String, target As String) As String
            Dim baseUri As New Uri("pack://p" & If(basePart.StartsWith("/"), "", "/") & basePart)
            Return New Uri(baseUri, target).AbsolutePath
        End Function

        Public Sub Close()
            If m_zip IsNot Nothing Then
                m_zip.Dispose()
                m_zip = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class FixedDocument
        Friend Owner As XpsDocument
        Friend ReadOnly PageParts As New List(Of String)

        Public ReadOnly Property PageCount As Integer
            Get
                Return PageParts.Count
            End Get
        End Property

        Friend Function LoadPage(index As Integer) As XElement
            Return Owner.LoadXml(PageParts(index))
        End Function
    End Class

End Namespace

Namespace PdfSharp.Xps

    ''' <summary>Draws the pages of the first fixed document of an XPS package into a PDF document.</summary>
    Public Class XpsConverter
        Private ReadOnly m_pdf As PdfSharp.Pdf.PdfDocument
        Private ReadOnly m_xps As XpsModel.XpsDocument
        Private Const PtPerXpsUnit As Double = 72.0 / 96.0

        Public Sub New(pdfDocument As PdfSharp.Pdf.PdfDocument, xpsDocument As XpsModel.XpsDocument)
            m_pdf = pdfDocument
            m_xps = xpsDocument
            StandInFonts.Ensure()
        End Sub

        ''' <summary>Adds a page of the size of XPS page xpsPageIndex.</summary>
        Public Function CreatePage(xpsPageIndex As Integer) As PdfSharp.Pdf.PdfPage
            Dim fp As XElement = m_xps.Documents(0).LoadPage(xpsPageIndex)
            Dim page As PdfSharp.Pdf.PdfPage = m_pdf.AddPage()
            page.Width = PdfSharp.Drawing.XUnit.FromPoint(Num(fp.Attribute("Width"), 816) * PtPerXpsUnit)
            page.Height = PdfSharp.Drawing.XUnit.FromPoint(Num(fp.Attribute("Height"), 1056) * PtPerXpsUnit)
            Return page
        End Function

        Public Sub RenderPage(page As PdfSharp.Pdf.PdfPage, xpsPageIndex As Integer)
            Dim partName As String = m_xps.Documents(0).PageParts(xpsPageIndex)
            Dim fp As XElement = m_xps.Documents(0).LoadPage(xpsPageIndex)
            Using gfx As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(page)
                gfx.ScaleTransform(PtPerXpsUnit)
                DrawChildren(gfx, fp, partName)
            End Using
        End Sub

        Private Sub DrawChildren(gfx As PdfSharp.Drawing.XGraphics, parent As XElement, partName As String)
            For Each e As XElement In parent.Elements()
                Select Case e.Name.LocalName
                    Case "Canvas"
                        Dim state = gfx.Save()
                        ApplyTransform(gfx, e)
                        DrawChildren(gfx, e, partName)
                        gfx.Restore(state)
                    Case "Path"
                        Dim state = gfx.Save()
                        ApplyTransform(gfx, e)
                        DrawPath(gfx, e, partName)
                        gfx.Restore(state)
                    Case "Glyphs"
                        Dim state = gfx.Save()
                        ApplyTransform(gfx, e)
                        DrawGlyphs(gfx, e)
                        gfx.Restore(state)
                End Select
            Next
        End Sub

        Private Shared Sub ApplyTransform(gfx As PdfSharp.Drawing.XGraphics, e As XElement)
            Dim t As String = CStr(e.Attribute("RenderTransform"))
            If String.IsNullOrEmpty(t) Then
                Dim mt As XElement = Child(e, e.Name.LocalName & ".RenderTransform")?.Elements().FirstOrDefault()
                t = CStr(mt?.Attribute("Matrix"))
            End If
            If String.IsNullOrEmpty(t) Then Return
            Dim v As Double() = Numbers(t)
            If v.Length = 6 Then
                gfx.MultiplyTransform(New PdfSharp.Drawing.XMatrix(v(0), v(1), v(2), v(3), v(4), v(5)))
            End If
        End Sub

        Private Sub DrawPath(gfx As PdfSharp.Drawing.XGraphics, e As XElement, partName As String)
            Dim data As String = CStr(e.Attribute("Data"))
            If String.IsNullOrEmpty(data) Then
                Dim geo As XElement = Child(e, "Path.Data")?.Elements().FirstOrDefault()
                data = FiguresOf(geo)
            End If
            If String.IsNullOrEmpty(data) Then Return
            Dim path As PdfSharp.Drawing.XGraphicsPath = ParseGeometry(data)

            Dim fillImage As XElement = Child(e, "Path.Fill")?.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "ImageBrush")
            If fillImage IsNot Nothing Then
                DrawImageBrush(gfx, fillImage, partName)
            Else
                Dim fill As PdfSharp.Drawing.XBrush = BrushOf(CStr(e.Attribute("Fill")), Child(e, "Path.Fill"))
                If fill IsNot Nothing Then gfx.DrawPath(fill, path)
            End If
            Dim strokeBrush As PdfSharp.Drawing.XBrush = BrushOf(CStr(e.Attribute("Stroke")), Child(e, "Path.Stroke"))
            If TypeOf strokeBrush Is PdfSharp.Drawing.XSolidBrush Then
                Dim pen As New PdfSharp.Drawing.XPen(CType(strokeBrush, PdfSharp.Drawing.XSolidBrush).Color, Num(e.Attribute("StrokeThickness"), 1))
                gfx.DrawPath(pen, path)
            End If
        End Sub

        Private Sub DrawImageBrush(gfx As PdfSharp.Drawing.XGraphics, brush As XElement, partName As String)
            Dim src As String = CStr(brush.Attribute("ImageSource"))
            Dim viewport As Double() = Numbers(CStr(brush.Attribute("Viewport")))
            If String.IsNullOrEmpty(src) OrElse viewport.Length <> 4 Then Return
            Using s As Stream = m_xps.OpenPart(XpsModel.XpsDocument.ResolvePart(partName, src))
                Using img As PdfSharp.Drawing.XImage = PdfSharp.Drawing.XImage.FromStream(s)
                    Dim state = gfx.Save()
                    ApplyTransform(gfx, brush)
                    ' The image is drawn over its whole Viewport rectangle: it is not confined to
                    ' the path geometry, and the brush's Viewbox and TileMode are not read. In
                    ' XPS, an image brush used as a fill paints only inside the path, and the real
                    ' converter keeps to that area.
                    gfx.DrawImage(img, viewport(0), viewport(1), viewport(2), viewport(3))
                    gfx.Restore(state)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawGlyphs(gfx As PdfSharp.Drawing.XGraphics, e As XElement)
            Dim text As String = CStr(e.Attribute("UnicodeString"))
            If String.IsNullOrEmpty(text) Then Return
            If text.StartsWith("{}") Then text = text.Substring(2)
            Dim size As Double = Num(e.Attribute("FontRenderingEmSize"), 12)
            Dim brush As PdfSharp.Drawing.XBrush = If(BrushOf(CStr(e.Attribute("Fill")), Child(e, "Glyphs.Fill")), PdfSharp.Drawing.XBrushes.Black)
            Dim style As String = CStr(e.Attribute("StyleSimulations"))
            Dim fs As PdfSharp.Drawing.XFontStyleEx = If(style?.Contains("Bold"), PdfSharp.Drawing.XFontStyleEx.Bold, PdfSharp.Drawing.XFontStyleEx.Regular) Or
                If(style?.Contains("Italic"), PdfSharp.Drawing.XFontStyleEx.Italic, PdfSharp.Drawing.XFontStyleEx.Regular)
            Dim font As New PdfSharp.Drawing.XFont("Arial", size, fs)
            gfx.DrawString(text, font, brush, Num(e.Attribute("OriginX"), 0), Num(e.Attribute("OriginY"), 0), PdfSharp.Drawing.XStringFormats.BaseLineLeft)
        End Sub

#Region "Geometry and colours"
        ''' <summary>The abbreviated geometry syntax of a PathGeometry element's figures.</summary>
        Private Shared Function FiguresOf(geo As XElement) As String
            If geo Is Nothing Then Return Nothing
            Dim figures As String = CStr(geo.Attribute("Figures"))
            If Not String.IsNullOrEmpty(figures) Then Return figures
            Dim sb As New Text.StringBuilder()
            For Each fig In geo.Elements().Where(Function(x) x.Name.LocalName = "PathFigure")
                sb.Append("M ").Append(CStr(fig.Attribute("StartPoint"))).Append(" "c)
                For Each seg In fig.Elements()
                    Select Case seg.Name.LocalName
                        Case "PolyLineSegment" : sb.Append("L ").Append(CStr(seg.Attribute("Points"))).Append(" "c)
                        Case "PolyBezierSegment" : sb.Append("C ").Append(CStr(seg.Attribute("Points"))).Append(" "c)
                        Case "PolyQuadraticBezierSegment" : sb.Append("Q ").Append(CStr(seg.Attribute("Points"))).Append(" "c)
                        Case "ArcSegment" : sb.Append("L ").Append(CStr(seg.Attribute("Point"))).Append(" "c)
                    End Select
                Next
                If CStr(fig.Attribute("IsClosed")) = "true" Then sb.Append("Z ")
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Moves, lines (L, H, V), cubic (C, S) and quadratic (Q) curves and closes, absolute and
        ''' relative; an arc (A) is drawn as a line to its end point.
        ''' </summary>
        Private Shared Function ParseGeometry(data As String) As PdfSharp.Drawing.XGraphicsPath
            Dim path As New PdfSharp.Drawing.XGraphicsPath()
            Dim tokens As List(Of String) = Tokenize(data)
            Dim i As Integer = 0
            Dim cmd As Char = "M"c
            Dim cur As New PdfSharp.Drawing.XPoint(0, 0), start As New PdfSharp.Drawing.XPoint(0, 0), lastCtrl As New PdfSharp.Drawing.XPoint(0, 0)
            Dim nextNum = Function() As Double
                              i += 1
                              Return Double.Parse(tokens(i - 1), CultureInfo.InvariantCulture)
                          End Function
            While i < tokens.Count
                If Char.IsLetter(tokens(i)(0)) Then
                    cmd = tokens(i)(0)
                    i += 1
                    If cmd = "F"c Then
                        path.FillMode = If(tokens(i) = "1", PdfSharp.Drawing.XFillMode.Winding, PdfSharp.Drawing.XFillMode.Alternate)
                        i += 1
                        Continue While
                    End If
                    If cmd = "Z"c OrElse cmd = "z"c Then
                        path.CloseFigure()
                        cur = start
                        Continue While
                    End If
                End If
                Dim rel As Boolean = Char.IsLower(cmd)
                Dim ox As Double = If(rel, cur.X, 0), oy As Double = If(rel, cur.Y, 0)
                Select Case Char.ToUpperInvariant(cmd)
                    Case "M"c
                        cur = New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        path.StartFigure()
                        start = cur
                        cmd = If(rel, "l"c, "L"c)
                    Case "L"c
                        Dim p As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        path.AddLine(cur, p) : cur = p
                    Case "H"c
                        Dim p As New PdfSharp.Drawing.XPoint(ox + nextNum(), cur.Y)
                        path.AddLine(cur, p) : cur = p
                    Case "V"c
                        Dim p As New PdfSharp.Drawing.XPoint(cur.X, oy + nextNum())
                        path.AddLine(cur, p) : cur = p
                    Case "C"c
                        Dim c1 As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        Dim c2 As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        Dim p As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        path.AddBezier(cur, c1, c2, p) : lastCtrl = c2 : cur = p
                    Case "S"c
                        Dim c1 As New PdfSharp.Drawing.XPoint(2 * cur.X - lastCtrl.X, 2 * cur.Y - lastCtrl.Y)
                        Dim c2 As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        Dim p As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        path.AddBezier(cur, c1, c2, p) : lastCtrl = c2 : cur = p
                    Case "Q"c
                        Dim q As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        Dim p As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        Dim c1 As New PdfSharp.Drawing.XPoint(cur.X + 2 / 3.0 * (q.X - cur.X), cur.Y + 2 / 3.0 * (q.Y - cur.Y))
                        Dim c2 As New PdfSharp.Drawing.XPoint(p.X + 2 / 3.0 * (q.X - p.X), p.Y + 2 / 3.0 * (q.Y - p.Y))
                        path.AddBezier(cur, c1, c2, p) : cur = p
                    Case "A"c
                        i += 5
                        Dim p As New PdfSharp.Drawing.XPoint(ox + nextNum(), oy + nextNum())
                        path.AddLine(cur, p) : cur = p
                    Case Else
                        i += 1
                End Select
            End While
            Return path
        End Function

        Private Shared Function Tokenize(data As String) As List(Of String)
            Dim list As New List(Of String)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(data, "[A-Za-z]|[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?")
                list.Add(m.Value)
            Next
            Return list
        End Function

        ''' <summary>A solid brush from "#RRGGBB", "#AARRGGBB", "sc#..." or a SolidColorBrush child; else Nothing.</summary>
        Private Shared Function BrushOf(attr As String, prop As XElement) As PdfSharp.Drawing.XBrush
            If String.IsNullOrEmpty(attr) Then
                Dim scb As XElement = prop?.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "SolidColorBrush")
                attr = CStr(scb?.Attribute("Color"))
            End If
            If String.IsNullOrEmpty(attr) Then Return Nothing
            If attr.StartsWith("sc#", StringComparison.OrdinalIgnoreCase) Then
                Dim v As Double() = Numbers(attr.Substring(3))
                If v.Length = 3 Then v = {1.0, v(0), v(1), v(2)}
                If v.Length <> 4 Then Return Nothing
                Return New PdfSharp.Drawing.XSolidBrush(PdfSharp.Drawing.XColor.FromArgb(Level(v(0)), Level(v(1)), Level(v(2)), Level(v(3))))
            End If
            If Not attr.StartsWith("#") Then Return Nothing
            Dim hex As String = attr.Substring(1)
            If hex.Length = 6 Then hex = "FF" & hex
            Dim argb As UInteger = UInteger.Parse(hex, NumberStyles.HexNumber)
            Return New PdfSharp.Drawing.XSolidBrush(PdfSharp.Drawing.XColor.FromArgb(CInt(argb >> 24), CInt((argb >> 16) And &HFFUI), CInt((argb >> 8) And &HFFUI), CInt(argb And &HFFUI)))
        End Function

        Private Shared Function Level(v As Double) As Integer
            Return CInt(Math.Max(0, Math.Min(255, Math.Round(v * 255))))
        End Function

        Private Shared Function Child(e As XElement, localName As String) As XElement
            Return e.Elements().FirstOrDefault(Function(x) x.Name.LocalName = localName)
        End Function

        Private Shared Function Numbers(s As String) As Double()
            If String.IsNullOrEmpty(s) Then Return New Double() {}
            Return s.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) Double.Parse(t, CultureInfo.InvariantCulture)).ToArray()
        End Function

        Private Shared Function Num(a As XAttribute, defaultValue As Double) As Double
            Dim v As Double
            If a IsNot Nothing AndAlso Double.TryParse(a.Value, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return defaultValue
        End Function
#End Region

    End Class

End Namespace
