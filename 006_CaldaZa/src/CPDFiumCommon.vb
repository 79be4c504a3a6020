' Shared helpers built on the Patagames Pdfium .NET wrapper: they convert GDI+ and GPInterfaceNET
' images into PdfBitmap objects, prune cross-reference entries, build link and watermark
' annotations with generated appearance streams, draw rectangles, convert rotations and matrices,
' and read or set page boxes. CreateBitmap and CreateBitmap_GP first map the pixel format through
' GetPdfFormat or GetPdfFormat_GP, convert to 24-bit only when that mapping fails, and then wrap
' the pixels. AddTextAnnotation chains CreateEmptyAppearance,
' AppearanceStreamToPageObjectsCollection and GenerateAppearance, which uses CalcBBox and
' RectToArray. PDFPage2Image renders through RengderPageGDI, whose path depends on
' GetMaxImageHeight, and then reuses CreateBitmap. No state is kept between calls.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports Patagames.Pdf
Imports Patagames.Pdf.Net
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net.Annotations
Imports Patagames.Pdf.Net.Specialized
Imports Patagames.Pdf.Net.Specialized.Html
Imports Patagames.Pdf.Net.BasicTypes
Imports System.Windows.Media

Public Class CPDFiumCommon

  ''' <summary>
  ''' Returns how many rows fit in a budget of three quarters of 1 GiB at the row size for this
  ''' width and format; RengderPageGDI compares it with the real height to choose a render path.
  ''' </summary>
  Public Shared Function GetMaxImageHeight(w As Integer, h As Integer, fmt As BitmapFormats) As Integer
    If w <= 0 Or h <= 0 Then
      Return 0
    End If

    ' Row bytes come from the usual 32-bit-aligned formula, with the low 8 bits of fmt as bits per
    ' pixel, but the division is in floating point and then rounded. For w=1000 and a low byte of
    ' 32: (32000+31)*4/32 = 4003.875, plus 0.5 gives 4004. The next line then gives
    ' 0.75*1073741824/4004 ≈ 201125 rows.
    Dim stride As Integer = CInt(0.5 + (w * (fmt And 255) + 31) * 4.0 / 32)
    Return CInt(0.75 * (1024 * 1024 * 1024 / stride))
  End Function


  ''' <summary>
  ''' Copies the GDI+ palette into ARGB integers in entry order. A bitmap with no palette entries
  ''' gives an empty array.
  ''' </summary>
  Public Shared Function GetPalette(image As System.Drawing.Bitmap) As Integer()
    Dim nColors As Integer = image.Palette.Entries.Length
    Dim palette As Integer() = New Integer(nColors - 1) {}
    For i = 0 To nColors - 1
      Dim c As System.Drawing.Color = CType(image.Palette.Entries.GetValue(i), System.Drawing.Color)
      palette(i) = c.ToArgb()
    Next i
    Return palette
  End Function


  Public Shared Function GetPalette_GP(gpImg As GPInterfaceNET.GPImageWrapper) As Integer()
    ' The entry count is fixed by pixel type rather than read from the image: 256 for 8-bit
    ' indexed, otherwise 2. The 2-entry case covers the MONO and INDEXED_1 images that
    ' GetPdfFormat_GP sends here.
    Dim nColors As Integer = If((gpImg.Info.pixelType = Utils.PixelType.INDEXED_8), 256, 2)
    Dim palette As Integer() = New Integer(nColors - 1) {}
    For i = 0 To nColors - 1
      palette(i) = CMath.Uint2Int(gpImg.Info.pal(i))
    Next i
    Return palette
  End Function


  ''' <summary>
  ''' Maps a GDI+ pixel format to the matching Pdfium bitmap format and fills palette only for the
  ''' indexed formats. Any unmapped format yields FXDIB_Invalid, which CreateBitmap treats as the
  ''' signal to convert to 24-bit first.
  ''' </summary>
  Public Shared Sub GetPdfFormat(image As System.Drawing.Bitmap, ByRef pdfFormat As BitmapFormats, ByRef palette As Integer())
    palette = Nothing
    Select Case image.PixelFormat
      Case System.Drawing.Imaging.PixelFormat.Format1bppIndexed
        pdfFormat = BitmapFormats.FXDIB_1bppRgb
        palette = GetPalette(image)
      Case System.Drawing.Imaging.PixelFormat.Format8bppIndexed
        pdfFormat = BitmapFormats.FXDIB_8bppRgb
        palette = GetPalette(image)
      Case System.Drawing.Imaging.PixelFormat.Format24bppRgb
        pdfFormat = BitmapFormats.FXDIB_Rgb
      ' Premultiplied and straight ARGB both map to FXDIB_Argb.
      Case System.Drawing.Imaging.PixelFormat.Format32bppArgb, System.Drawing.Imaging.PixelFormat.Format32bppPArgb
        pdfFormat = BitmapFormats.FXDIB_Argb
      Case System.Drawing.Imaging.PixelFormat.Format32bppRgb
        pdfFormat = BitmapFormats.FXDIB_Rgb32
      Case Else
        pdfFormat = BitmapFormats.FXDIB_Invalid
    End Select
  End Sub


  ''' <summary>
  ''' The GPInterfaceNET counterpart of GetPdfFormat. Both MONO and INDEXED_1 become 1-bit with a
  ''' 2-entry palette, and unmapped types yield FXDIB_Invalid for CreateBitmap_GP to act on.
  ''' </summary>
  Public Shared Sub GetPdfFormat_GP(gpImg As GPInterfaceNET.GPImageWrapper, ByRef pdfFormat As BitmapFormats, ByRef palette As Integer())
    palette = Nothing
    Select Case gpImg.Info.pixelType
      Case Utils.PixelType.MONO, Utils.PixelType.INDEXED_1
        pdfFormat = BitmapFormats.FXDIB_1bppRgb
        palette = GetPalette_GP(gpImg)
      Case Utils.PixelType.INDEXED_8
        pdfFormat = BitmapFormats.FXDIB_8bppRgb
        palette = GetPalette_GP(gpImg)
      Case Utils.PixelType.RGB_24
        pdfFormat = BitmapFormats.FXDIB_Rgb
      Case Utils.PixelType.RGBA_32
        pdfFormat = BitmapFormats.FXDIB_Argb
      Case Utils.PixelType.RGBX_32
        pdfFormat = BitmapFormats.FXDIB_Rgb32
      Case Else
        pdfFormat = BitmapFormats.FXDIB_Invalid
    End Select
  End Sub


  Public Shared Function GDIBitmap2PDFBitmap(gdiImg As System.Drawing.Bitmap, pdfFormat As BitmapFormats, pal As Integer()) As PdfBitmap
    ' The whole image is locked in its own pixel format, so Scan0 and Stride describe rows exactly
    ' as GetPdfFormat assumed them.
    Dim bmpData As System.Drawing.Imaging.BitmapData = gdiImg.LockBits(New System.Drawing.Rectangle(0, 0, gdiImg.Width, gdiImg.Height), System.Drawing.Imaging.ImageLockMode.[ReadOnly], gdiImg.PixelFormat)
    Dim pdfBmp As New PdfBitmap(gdiImg.Width, gdiImg.Height, pdfFormat, bmpData.Scan0, bmpData.Stride)
    gdiImg.UnlockBits(bmpData)
    ' A null palette leaves the PdfBitmap's palette untouched, which is the case for every
    ' non-indexed format GetPdfFormat maps.
    If Not IsNothing(pal) Then
      pdfBmp.Palette = pal
    End If

    Return pdfBmp
  End Function


  Public Shared Function GDIBitmap2PDFBitmap_GP(gpImg As GPInterfaceNET.GPImageWrapper, ByRef rc As Utils.RC, pdfFormat As BitmapFormats, pal As Integer()) As PdfBitmap
    Dim pdfBmp As PdfBitmap = Nothing
    Dim bmpData As GPInterfaceNET.GpBitmapData = Nothing
    rc = Utils.RC.InternalError
    ' rc is overwritten here by the real result. On failure the caller gets Nothing and this code
    ' through the ByRef parameter.
    rc = gpImg.GetPageBitmapData(bmpData)
    ' bmpData is disposed at End Using on both the failure return and the success path.
    Using bmpData
      If rc <> Utils.RC.Ok Then
        Return Nothing
      End If
      pdfBmp = New PdfBitmap(bmpData.Width, bmpData.Height, pdfFormat, bmpData.Scan0, bmpData.Stride)
      If Not IsNothing(pal) Then
        pdfBmp.Palette = pal
      End If
    End Using

    Return pdfBmp
  End Function


  ''' <summary>
  ''' On success rc ends as the result of GetPageBitmapData. After a failed colorspace conversion it
  ''' holds that failure, and the return value is Nothing.
  ''' </summary>
  Public Shared Function CreateBitmap_GP(gpImg As GPInterfaceNET.GPImageWrapper, ByRef rc As Utils.RC) As PdfBitmap
    Dim pdfFmt As BitmapFormats = BitmapFormats.FXDIB_Invalid
    Dim palette As Integer() = Nothing
    GetPdfFormat_GP(gpImg, pdfFmt, palette)
    If pdfFmt = BitmapFormats.FXDIB_Invalid Then
      ' The conversion changes gpImg itself to 24-bit RGB, so the caller's image is altered. No
      ' palette is needed after this, and palette is still Nothing from GetPdfFormat_GP.
      rc = gpImg.ConvertColorspace(System.Drawing.Imaging.PixelFormat.Format24bppRgb)
      If rc <> Utils.RC.Ok Then
        Return Nothing
      End If
      pdfFmt = BitmapFormats.FXDIB_Rgb
    End If

    Return GDIBitmap2PDFBitmap_GP(gpImg, rc, pdfFmt, palette)
  End Function


  ''' <summary>
  ''' Returns Nothing only when the fallback colorspace conversion fails; supported formats are
  ''' wrapped directly by GDIBitmap2PDFBitmap.
  ''' </summary>
  Public Shared Function CreateBitmap(gdiImg As System.Drawing.Bitmap) As PdfBitmap
    Dim pdfFmt As BitmapFormats = BitmapFormats.FXDIB_Invalid
    Dim palette As Integer() = Nothing
    GetPdfFormat(gdiImg, pdfFmt, palette)
    If pdfFmt = BitmapFormats.FXDIB_Invalid Then
      Dim res As Utils.RC = Utils.RC.UndefinedError
      ' The converted copy is disposed at End Using, so its pixels are drawn into a 32-bit
      ' bitmap that owns its buffer.
      Using gdiImg24 As System.Drawing.Bitmap = GPInterfaceNET.GPInterface.ConvertColorspaceViaGP(gdiImg, res, System.Drawing.Imaging.PixelFormat.Format24bppRgb, Nothing, Nothing, Nothing)
        If res <> Utils.RC.Ok Then
          Return Nothing
        End If
        ' The PdfBitmap is created with its own buffer, and drawing onto its Image copies the
        ' converted pixels into it.
        Dim pdfBmp As New PdfBitmap(gdiImg24.Width, gdiImg24.Height, False, False)
        Using gr As Graphics = Graphics.FromImage(pdfBmp.Image)
          gr.DrawImage(gdiImg24, New Rectangle(0, 0, gdiImg24.Width, gdiImg24.Height))
        End Using
        Return pdfBmp
      End Using
    End If

    Return GDIBitmap2PDFBitmap(gdiImg, pdfFmt, palette)
  End Function


  ''' <summary>
  ''' Removes references to object number referTo from one referrer: array items, dictionary values
  ''' or an indirect object. The type test is an exact runtime-type match, so subclasses of these
  ''' types fall through and nothing happens. Exceptions are written to the console and swallowed,
  ''' so the caller can't tell whether removal happened.
  ''' </summary>
  Public Shared Sub RemoveRefs(lst As PdfIndirectList, cross As PdfCrossReferenceTable, referredBy As PdfTypeBase, referTo As Integer)
    Try
      Select Case referredBy.[GetType]()
        Case GetType(PdfTypeArray)
          Dim arr As PdfTypeArray = TryCast(referredBy, PdfTypeArray)
          ' Walks backwards so RemoveAt doesn't shift the indices still to be visited.
          For i As Integer = arr.Count - 1 To 0 Step -1
            If arr(i).[GetType]() Is GetType(PdfTypeIndirect) AndAlso (TryCast(arr(i), PdfTypeIndirect)).Number = referTo Then
              arr.RemoveAt(i)
            End If
          Next

        Case GetType(PdfTypeDictionary)
          Dim dic As PdfTypeDictionary = TryCast(referredBy, PdfTypeDictionary)
          For Each key As [String] In dic.Keys
            If dic(key).[GetType]() Is GetType(PdfTypeIndirect) AndAlso (TryCast(dic(key), PdfTypeIndirect)).Number = referTo Then
              dic.Remove(key)
            End If
          Next

        ' For an indirect referrer, its own object number is dropped from both the indirect list
        ' and the cross-reference table, not referTo.
        Case GetType(PdfTypeIndirect)
          Dim ind As Integer = (TryCast(referredBy, PdfTypeIndirect)).Number
          lst.Remove(ind)
          cross.Remove(ind)
      End Select
    Catch ex As System.Exception
      Console.WriteLine(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' Returns False if any of the three document views can't be built or any exception occurs. On an
  ''' exception, nRemovedObjectsQty still counts the removals made before it.
  ''' </summary>
  Public Shared Function RemoveUnusedObjects(pdfDoc As PdfDocument, ByRef nRemovedObjectsQty As Integer) As Boolean
    nRemovedObjectsQty = 0
    Try
      Dim cross As PdfCrossReferenceTable = PdfCrossReferenceTable.FromPdfDocument(pdfDoc)
      Dim lst As PdfIndirectList = PdfIndirectList.FromPdfDocument(pdfDoc)
      Dim refs As PdfRefObjectsCollection = PdfRefObjectsCollection.FromPdfDocument(pdfDoc)
      If IsNothing(cross) Or IsNothing(lst) Or IsNothing(refs) Then
        Return False
      End If
      For Each item As PdfCrossRefItem In cross
        ' An object counts as unused when the reference collection has no entry for its number. It
        ' is then dropped from both the indirect list and the cross-reference table, keeping the
        ' two in step.
        If IsNothing(refs.GetBy(item.ObjectNumber)) Then
          lst.Remove(item.ObjectNumber)
          cross.Remove(item.ObjectNumber)
          nRemovedObjectsQty += 1
        End If
      Next item
    Catch ex As System.Exception
      Return False
    End Try

    Return True
  End Function


  ''' <summary>
  ''' Targets references whose target object is gone. Each referrer of such an entry is handed to
  ''' RemoveRefs. Returns True unless an exception escapes.
  ''' </summary>
  Public Shared Function RemovingLostReferences(pdfDoc As PdfDocument, ByRef nRemovedRefsQty As Integer) As Boolean
    nRemovedRefsQty = 0
    Try
      Dim cross As PdfCrossReferenceTable = PdfCrossReferenceTable.FromPdfDocument(pdfDoc)
      Dim lst As PdfIndirectList = PdfIndirectList.FromPdfDocument(pdfDoc)
      Dim refs As PdfRefObjectsCollection = PdfRefObjectsCollection.FromPdfDocument(pdfDoc)

      For Each rf As REFOBJ In refs
        ' A missing ReferTo means the number is referenced but resolves to no object.
        If IsNothing(rf.ReferTo) Then
          Dim objNum As Integer = rf.ObjectNumber
          For Each rb As PdfTypeBase In rf.ReferredBy
            RemoveRefs(lst, cross, rb, objNum)
          Next rb
        End If
      Next rf
    Catch ex As System.Exception
      Return False
    End Try

    Return True
  End Function


  ''' <summary>
  ''' Matches case-insensitively and ignores spaces, so "Courier Bold Oblique" becomes
  ''' "courierboldoblique" and maps to CourierBoldOblique. A null name, plain "Arial" and any
  ''' unknown name all return Arial.
  ''' </summary>
  Public Shared Function FontNameToPdfiulID(sFontName As String) As FontStockNames
    Dim ret As FontStockNames = FontStockNames.Arial
    If IsNothing(sFontName) Then
      Return ret
    End If


    Select Case sFontName.Replace(" ", "").ToLower()
      Case "arialbold"
        Return FontStockNames.ArialBold
      Case "arialboldoblique"
        Return FontStockNames.ArialBoldItalic
      Case "arialoblique"
        Return FontStockNames.ArialItalic
      Case "courier"
        Return FontStockNames.Courier
      Case "courierbold"
        Return FontStockNames.CourierBold
      Case "courierboldoblique"
        Return FontStockNames.CourierBoldOblique
      Case "courieroblique"
        Return FontStockNames.CourierOblique
      Case "helvetica"
        Return FontStockNames.Helvetica
      Case "helveticabold"
        Return FontStockNames.HelveticaBold
      Case "helveticaboldoblique"
        Return FontStockNames.HelveticaBoldOblique
      Case "helveticaoblique"
        Return FontStockNames.HelveticaOblique
      Case "timesroman"
        Return FontStockNames.TimesRoman
      Case "timesbold"
        Return FontStockNames.TimesBold
      Case "timesbolditalic"
        Return FontStockNames.TimesBoldItalic
      Case "timesitalic"
        Return FontStockNames.TimesItalic
      Case "symbol"
        Return FontStockNames.Symbol
      Case "zapfdingbats"
        Return FontStockNames.ZapfDingbats
    End Select

    Return ret
  End Function


  ''' <summary>
  ''' Creates an empty Annots array on the page when missing, so callers can always append to the
  ''' returned array.
  ''' </summary>
  Public Shared Function GetAnnotsArray(pg As PdfPage) As PdfTypeArray
    If Not pg.Dictionary.ContainsKey("Annots") Then
      pg.Dictionary("Annots") = PdfTypeArray.Create()
    End If

    Return pg.Dictionary("Annots").[As](Of PdfTypeArray)()
  End Function


  Public Shared Function BoundingBox(pageObject As PdfPageObject) As FS_RECTF
    Dim left As [Single]
    Dim right As [Single]
    Dim bottom As [Single]
    Dim top As [Single]
    ' Passing Nothing for the matrix argument. The native call fills left, bottom, right, top in
    ' that order, and the constructor takes left, top, right, bottom.
    Pdfium.FPDFPageObj_GetBBox(pageObject.Handle, Nothing, left, bottom, right, top)
    Return New FS_RECTF(left, top, right, bottom)
  End Function


  ''' <summary>
  ''' Starts from inverted extremes so the first object sets every edge, then widens to the union of
  ''' all bounding boxes. An empty collection returns the inverted rectangle unchanged.
  ''' </summary>
  Public Shared Function CalcBBox(collection As System.Collections.IEnumerable) As FS_RECTF
    Dim left As [Single] = [Single].MaxValue
    Dim right As [Single] = [Single].MinValue
    Dim bottom As [Single] = [Single].MaxValue
    Dim top As [Single] = [Single].MinValue
    For Each item As Object In collection
      ' Each item is expected to be a PdfPageObject; BoundingBox reads its Handle.
      Dim bound As FS_RECTF = BoundingBox(TryCast(item, PdfPageObject))
      left = Math.Min(left, bound.left)
      right = Math.Max(right, bound.right)
      top = Math.Max(top, bound.top)
      bottom = Math.Min(bottom, bound.bottom)
    Next

    Return New FS_RECTF(left, top, right, bottom)
  End Function


  ''' <summary>
  ''' Writes the rectangle in PDF order [left bottom right top].
  ''' </summary>
  Public Shared Function RectToArray(rc As FS_RECTF) As PdfTypeArray
    Dim arr As PdfTypeArray = PdfTypeArray.Create()
    arr.Add(PdfTypeNumber.Create(rc.left))
    arr.Add(PdfTypeNumber.Create(rc.bottom))
    arr.Add(PdfTypeNumber.Create(rc.right))
    arr.Add(PdfTypeNumber.Create(rc.top))
    Return arr
  End Function


  ''' <summary>
  ''' Writes the six matrix coefficients in PDF order [a b c d e f].
  ''' </summary>
  Public Shared Function MatrixToArray(mx As FS_MATRIX) As PdfTypeArray
    Dim arr As PdfTypeArray = PdfTypeArray.Create()
    arr.Add(PdfTypeNumber.Create(mx.a))
    arr.Add(PdfTypeNumber.Create(mx.b))
    arr.Add(PdfTypeNumber.Create(mx.c))
    arr.Add(PdfTypeNumber.Create(mx.d))
    arr.Add(PdfTypeNumber.Create(mx.e))
    arr.Add(PdfTypeNumber.Create(mx.f))
    Return arr
  End Function


  'This function generates a content stream for appearance
  Public Shared Sub GenerateAppearance(mode As AppearanceStreamModes, objColl As PdfPageObjectsCollection, strm As PdfTypeStream, pdfDoc As PdfDocument, widget As PdfTypeDictionary, _
   mx As FS_MATRIX)
    ' The content is written first. BBox is then taken from the same objects, so the stream's BBox
    ' and the widget's "Rect" entry always match.
    Pdfium.FPDF_GenerateContentToStream(pdfDoc.Handle, objColl.Handle, strm.Handle, IntPtr.Zero)
    ' The bounding box is taken from the same objects that were just serialized into the stream.
    Dim rc As FS_RECTF = CalcBBox(objColl)

    strm.Dictionary("BBox") = RectToArray(rc)
    strm.Dictionary("Type") = PdfTypeName.Create("XObject")
    strm.Dictionary("Subtype") = PdfTypeName.Create("Form")
    strm.Dictionary("FormType") = PdfTypeNumber.Create(1)
    strm.Dictionary("Matrix") = MatrixToArray(mx)

    ' The widget's Rect is overwritten with the computed box, so any Rect set earlier by the
    ' caller is replaced.
    widget("Rect") = RectToArray(rc)
  End Sub


  ''' <summary>
  ''' Any mode other than Normal, Down or Rollover throws ArgumentException. The new empty stream is
  ''' registered in the indirect list and linked from the widget's AP dictionary under N, R or D as
  ''' an indirect reference. An existing entry for that key is replaced. The stream is returned so
  ''' its content can be generated next.
  ''' </summary>
  Public Shared Function CreateEmptyAppearance(mode As AppearanceStreamModes, widget As PdfTypeDictionary, list As PdfIndirectList) As PdfTypeStream
    If mode <> AppearanceStreamModes.Normal And mode <> AppearanceStreamModes.Down And mode <> AppearanceStreamModes.Rollover Then
      Throw New ArgumentException()
    End If
    If Not widget.ContainsKey("AP") Then
      widget("AP") = PdfTypeDictionary.Create()
    End If

    Dim ap As PdfTypeDictionary = widget("AP").[As](Of PdfTypeDictionary)()
    Dim strm As PdfTypeStream = PdfTypeStream.Create()
    strm.InitEmpty()
    ' list.Add returns the object number that SetIndirectAt uses to build the reference.
    Dim createdAt As Integer = list.Add(strm)
    Select Case mode
      Case AppearanceStreamModes.Normal
        ap.SetIndirectAt("N", list, createdAt)
        Exit Select
      Case AppearanceStreamModes.Rollover
        ap.SetIndirectAt("R", list, createdAt)
        Exit Select
      Case AppearanceStreamModes.Down
        ap.SetIndirectAt("D", list, createdAt)
        Exit Select
    End Select

    Return strm
  End Function


  Public Shared Function CreatePdfPageObjectsCollection(pdfDoc As PdfDocument, resDict As IntPtr, strm As IntPtr) As PdfPageObjectsCollection
    ' Creates the collection through a non-public instance constructor that takes the document, a
    ' resource dictionary handle and a stream handle. Activator throws if no such constructor
    ' exists on the wrapper type.
    Return CType(Activator.CreateInstance(GetType(PdfPageObjectsCollection), Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, New Object() {pdfDoc, resDict, strm}, System.Globalization.CultureInfo.InvariantCulture), PdfPageObjectsCollection)
  End Function


  ''' <summary>
  ''' Binds the appearance stream to the page's Resources handle, or to IntPtr.Zero when the page
  ''' has none, so objects added to the collection resolve resources against the page.
  ''' </summary>
  Public Shared Function AppearanceStreamToPageObjectsCollection(pg As PdfPage, strm As PdfTypeStream) As PdfPageObjectsCollection
    Dim res As IntPtr = IntPtr.Zero
    If pg.Dictionary.ContainsKey("Resources") Then
      res = pg.Dictionary("Resources").Handle
    End If

    Return CreatePdfPageObjectsCollection(pg.Document, res, strm.Handle)
  End Function


  ''' <summary>
  ''' Builds a Link annotation whose action opens url, registers it as an indirect object and
  ''' appends a reference to the page's Annots array.
  ''' </summary>
  Public Shared Sub AddLinkAnnotation(pg As PdfPage, rect As FS_RECTF, url As [String])
    Dim lst As PdfIndirectList = PdfIndirectList.FromPdfDocument(pg.Document)
    Dim annots As PdfTypeArray = GetAnnotsArray(pg)
    Dim widget As PdfTypeDictionary = PdfTypeDictionary.Create()
    widget("Type") = PdfTypeName.Create("Annot")
    widget("Subtype") = PdfTypeName.Create("Link")
    widget.SetRectAt("Rect", rect)
    Dim color As PdfTypeArray = PdfTypeArray.Create()
    color.Add(PdfTypeNumber.Create(0))
    color.Add(PdfTypeNumber.Create(0))
    color.Add(PdfTypeNumber.Create(0))
    ' A Border array of three zeros means zero corner radii and zero width, so no border is drawn
    ' around the link.
    widget("Border") = color

    Dim action As PdfTypeDictionary = PdfTypeDictionary.Create()
    action("S") = PdfTypeName.Create("URI")
    action("URI") = PdfTypeString.Create(url, False, False)
    widget("A") = action

    ' The widget must be in the indirect list before AddIndirect so the Annots array holds a
    ' reference rather than an inline copy.
    lst.Add(widget)
    annots.AddIndirect(lst, widget)
  End Sub

  ' This function adds a new text annotation to specified Page
  Public Shared Sub AddTextAnnotation(pg As PdfPage, txtObject As PdfTextObject, rect As FS_RECTF, Optional mx As FS_MATRIX = Nothing)
    ' When no matrix is passed, an identity matrix is used so the appearance is placed without
    ' transformation.
    If IsNothing(mx) Then
      mx = New FS_MATRIX()
      mx.SetIdentity()
    End If
    Dim lst As PdfIndirectList = PdfIndirectList.FromPdfDocument(pg.Document)
    Dim annots As PdfTypeArray = GetAnnotsArray(pg)
    Dim widget As PdfTypeDictionary = PdfTypeDictionary.Create()
    widget("Type") = PdfTypeName.Create("Annot")
    widget("Subtype") = PdfTypeName.Create("Watermark")
    widget.SetRectAt("Rect", rect)
    ' PDF annotation flags 4, 64 and 128 are Print, ReadOnly and Locked.
    widget("F") = PdfTypeNumber.Create(CSng(4 Or 64 Or 128))

    ' Order matters: the empty stream is created and linked first, then wrapped as an object
    ' collection, filled with the text object, and only then generated. Rect set above is replaced
    ' by the text object's bounding box inside GenerateAppearance.
    Dim strm As PdfTypeStream = CreateEmptyAppearance(AppearanceStreamModes.Normal, widget, lst)
    Dim objColl As PdfPageObjectsCollection = AppearanceStreamToPageObjectsCollection(pg, strm)
    objColl.Add(txtObject)
    GenerateAppearance(AppearanceStreamModes.Normal, objColl, strm, pg.Document, widget, mx)
    lst.Add(widget)
    annots.AddIndirect(lst, widget)
  End Sub


  Public Shared Function Drawing2DMatrixToWindowsMediaMatrix(src As System.Drawing.Drawing2D.Matrix) As System.Windows.Media.Matrix
    Dim mxDst As New System.Windows.Media.Matrix()
    ' Drawing2D.Matrix.Elements is [m11, m12, m21, m22, dx, dy], so the six values map one to one.
    mxDst.M11 = CDbl(src.Elements(0))
    mxDst.M12 = CDbl(src.Elements(1))
    mxDst.M21 = CDbl(src.Elements(2))
    mxDst.M22 = CDbl(src.Elements(3))
    mxDst.OffsetX = CDbl(src.Elements(4))
    mxDst.OffsetY = CDbl(src.Elements(5))
    Return mxDst
  End Function

  ''' <summary>
  ''' Treats each negative angle as its positive equivalent, so -90 gives Rotate270. Any other
  ''' value, including 360 or 45, falls to Normal.
  ''' </summary>
  Public Shared Function RotAngle2Enum(nRotAngle As Integer) As PageRotate
    Select Case nRotAngle
      Case 90, -270
        Return PageRotate.Rotate90
      Case 180, -180
        Return PageRotate.Rotate180
      Case 270, -90
        Return PageRotate.Rotate270
      Case Else
        Return PageRotate.[Normal]
    End Select
  End Function

  ''' <summary>
  ''' Always returns 0, 90, 180 or 270, never a negative angle.
  ''' </summary>
  Public Shared Function Enum2RotAngle(pr As PageRotate) As Integer
    Select Case pr
      Case PageRotate.Rotate90
        Return 90
      Case PageRotate.Rotate180
        Return 180
      Case PageRotate.Rotate270
        Return 270
      Case Else
        Return 0
    End Select
  End Function


  ''' <summary>
  ''' Returns the rotation that undoes pr: 90 and 270 swap, while 180 and Normal map to themselves.
  ''' </summary>
  Public Shared Function InvertRotation(pr As PageRotate) As PageRotate
    Select Case pr
      Case PageRotate.Rotate90
        Return PageRotate.Rotate270
      Case PageRotate.Rotate180
        Return PageRotate.Rotate180
      Case PageRotate.Rotate270
        Return PageRotate.Rotate90
      Case Else
        Return PageRotate.[Normal]
    End Select
  End Function

  ''' <summary>
  ''' Returns False on any exception. Both paths paint a white background before rendering, since
  ''' Pdfium draws only the page content.
  ''' </summary>
  Public Shared Function RengderPageGDI(pg As PdfPage, rndFlags As RenderFlags, winBmp As System.Drawing.Bitmap) As Boolean
    Try
      Using gr As Graphics = Graphics.FromImage(winBmp)
        Dim w As Integer = winBmp.Width
        Dim h As Integer = winBmp.Height
        ' With an ARGB row budget at least the bitmap height, the page renders into an
        ' intermediate PdfBitmap and is copied over. Otherwise it renders straight into the
        ' Graphics. For width 1000 that threshold is about 201125 rows.
        If GetMaxImageHeight(w, h, BitmapFormats.FXDIB_Argb) >= h Then
          Using win As New PdfBitmap(w, h, False, False)
            win.FillRect(0, 0, w, h, FS_COLOR.White)
            pg.Render(win, 0, 0, w, h, Patagames.Pdf.Enums.PageRotate.Normal, rndFlags)
            gr.DrawImage(win.Image, New Point(0, 0))
          End Using
        Else
          gr.FillRectangle(System.Drawing.Brushes.White, New Rectangle(0, 0, w, h))
          pg.Render(gr, New Point(0, 0), New Size(w, h), Patagames.Pdf.Enums.PageRotate.Normal, rndFlags)
        End If

        Return True
      End Using
    Catch ex As System.Exception
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Renders the page at nResolution into a 24-bit GDI+ bitmap with annotations, LCD text and
  ''' forced halftone. It then wraps the result as a PdfBitmap, returning Nothing if rendering
  ''' fails.
  ''' </summary>
  Public Shared Function PDFPage2Image(pdfiumPage As PdfPage, nResolution As Integer, thmbPageWidth As [Decimal], thmbPageHeight As [Decimal]) As PdfBitmap
    Dim destBmp As PdfBitmap = Nothing
    ' Page size comes from GetPageWidth and GetPageHeight converted by CCommon.PDF2Pixels at the
    ' given resolution.
    Dim pageW As Integer = Convert.ToInt32(CCommon.PDF2Pixels(GetPageWidth(pdfiumPage), nResolution))
    Dim pageH As Integer = Convert.ToInt32(CCommon.PDF2Pixels(GetPageHeight(pdfiumPage), nResolution))
    Dim winBmp As New System.Drawing.Bitmap(pageW, pageH, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    If RengderPageGDI(pdfiumPage, RenderFlags.FPDF_ANNOT Or RenderFlags.FPDF_LCD_TEXT Or RenderFlags.FPDF_RENDER_FORCEHALFTONE, winBmp) Then
      winBmp.SetResolution(CSng(nResolution), CSng(nResolution))
      ' Format24bppRgb maps directly to FXDIB_Rgb in GetPdfFormat, so no colorspace conversion
      ' happens here.
      destBmp = CreateBitmap(winBmp)
    End If

    Return destBmp
  End Function


  ''' <summary>
  ''' Adds a filled, unstroked closed rectangle path through the two corners and appends it on top
  ''' of the page's existing objects. The path is returned so callers can adjust it.
  ''' </summary>
  Public Shared Function InsertRect(pdfiumPage As PdfPage, x1 As [Single], y1 As [Single], x2 As [Single], y2 As [Single], clr As FS_COLOR) As PdfPathObject
    Dim path As PdfPathObject = PdfPathObject.Create(FillModes.Alternate, False)
    path.FillColor = clr

    path.Path.Add(New FS_PATHPOINTF(x1, y1, PathPointFlags.MoveTo))
    path.Path.Add(New FS_PATHPOINTF(x2, y1, PathPointFlags.LineTo))
    path.Path.Add(New FS_PATHPOINTF(x2, y2, PathPointFlags.LineTo))
    path.Path.Add(New FS_PATHPOINTF(x1, y2, PathPointFlags.LineTo))
    path.Path.Add(New FS_PATHPOINTF(x1, y1, PathPointFlags.LineTo Or PathPointFlags.CloseFigure))

    pdfiumPage.PageObjects.Add(path)

    Return path
  End Function


  Public Shared Sub InsertFrameRect(pdfiumPage As PdfPage, x1 As [Single], y1 As [Single], x2 As [Single], y2 As [Single], clr As FS_COLOR, _
   borderWeight As [Single])
    ' Corners are normalized so either order works: t is the smaller y and b the larger.
    Dim l As [Single] = Math.Min(x1, x2)
    Dim r As [Single] = Math.Max(x1, x2)
    Dim t As [Single] = Math.Min(y1, y2)
    Dim b As [Single] = Math.Max(y1, y2)

    ' Draws the frame as four filled strips inside the box edges. For l=10, r=110, t=20, b=70 and
    ' weight 2, the left strip spans x 10 to 12 and the bottom strip spans y 68 to 70.
    InsertRect(pdfiumPage, l, t, l + borderWeight, b, clr)
    InsertRect(pdfiumPage, l, b, r, b - borderWeight, clr)
    InsertRect(pdfiumPage, r, b, r - borderWeight, t, clr)
    InsertRect(pdfiumPage, r, t, l, t + borderWeight, clr)
  End Sub



  ''' <summary>
  ''' All four coordinates are shifted by half the border width, which moves the shape without
  ''' resizing it. Each side is a LineTo segment, and each corner is a cubic Bezier: its first
  ''' control point repeats the segment end, its second is the sharp corner, and it ends on the next
  ''' side. That gives 17 points, with the last closing the figure at the start point.
  ''' </summary>
  Public Shared Function GetRoundedRectanglePoints(x1 As [Single], y1 As [Single], x2 As [Single], y2 As [Single], radius As [Single], nBorderWidth As [Single]) As List(Of FS_PATHPOINTF)
    x1 += nBorderWidth / 2.0F
    x2 += nBorderWidth / 2.0F
    y1 += nBorderWidth / 2.0F
    y2 += nBorderWidth / 2.0F

    Dim oLst As New List(Of FS_PATHPOINTF)()
    oLst.Add(New FS_PATHPOINTF(x1 + radius, y1, PathPointFlags.MoveTo))
    oLst.Add(New FS_PATHPOINTF(x2 - radius, y1, PathPointFlags.LineTo))
    oLst.Add(New FS_PATHPOINTF(x2 - radius, y1, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x2, y1, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x2, y1 + radius, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x2, y2 - radius, PathPointFlags.LineTo))
    oLst.Add(New FS_PATHPOINTF(x2, y2 - radius, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x2, y2, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x2 - radius, y2, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x1 + radius, y2, PathPointFlags.LineTo))
    oLst.Add(New FS_PATHPOINTF(x1 + radius, y2, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x1, y2, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x1, y2 - radius, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x1, y1 + radius, PathPointFlags.LineTo))
    oLst.Add(New FS_PATHPOINTF(x1, y1 + radius, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x1, y1, PathPointFlags.BezierTo))
    oLst.Add(New FS_PATHPOINTF(x1 + radius, y1, PathPointFlags.BezierTo Or PathPointFlags.CloseFigure))
    Return oLst
  End Function

  Public Shared Sub InsertRoundRect(pdfiumPage As PdfPage, l As [Single], b As [Single], r As [Single], t As [Single], _
    fillColor As FS_COLOR, nBorderWidth As [Single], borderColor As FS_COLOR, roundRadius As [Single], bZOrderForeground As Boolean)

    ' Stroking is enabled only for a positive border width; the fill is always applied.
    Dim path As PdfPathObject = PdfPathObject.Create(FillModes.Alternate, nBorderWidth > 0)
    path.FillColor = fillColor

    path.StrokeColor = borderColor

    Pdfium.FPDFPageObj_SetLineWidth(path.Handle, nBorderWidth)

    ' The argument order (l, b, r, t) means y1 is the bottom edge, so the path runs along the
    ' bottom first.
    Dim pathPoints = GetRoundedRectanglePoints(l, b, r, t, roundRadius, nBorderWidth)
    For Each pt As FS_PATHPOINTF In pathPoints
      path.Path.Add(pt)
    Next


    ' A foreground shape is appended last. Otherwise inserting at index 0 places it behind every
    ' existing page object.
    If bZOrderForeground Then
      pdfiumPage.PageObjects.Add(path)
    Else
      pdfiumPage.PageObjects.Insert(0, path)
    End If
  End Sub

  ''' <summary>
  ''' A null page gives 0 rather than throwing.
  ''' </summary>
  Public Shared Function GetPageWidth(pdfiumPage As PdfPage) As [Decimal]
    If IsNothing(pdfiumPage) Then
      Return 0D
    End If

    Return Convert.ToDecimal(pdfiumPage.Width)
  End Function


  Public Shared Function GetPageHeight(pdfiumPage As PdfPage) As [Decimal]
    If IsNothing(pdfiumPage) Then
      Return 0D
    End If

    Return Convert.ToDecimal(pdfiumPage.Height)
  End Function


  ''' <summary>
  ''' Removes every annotation whose Print flag is clear and logs how many were removed. A null page
  ''' or annotation collection ends quietly, and exceptions are logged instead of rethrown.
  ''' </summary>
  Public Shared Sub RemoveNonPrintedAnnotations(pdfiumPage As PdfPage, Optional sLogFilePath As String = Nothing)
    CLogging.SpannedMsgToLog(sLogFilePath, "CPDFiumCommon::RemoveNonPrintedAnnotations() entry")
    If IsNothing(pdfiumPage) Then
      Return
    End If

    Dim nRes As Integer = 0
    Dim lstToRemove As List(Of PdfAnnotation) = New List(Of PdfAnnotation)()
    Dim annCollect As Patagames.Pdf.Net.Annotations.PdfAnnotationCollection
    Try
      annCollect = pdfiumPage.Annots
      If IsNothing(annCollect) Then
        Return
      End If
      ' Candidates are collected first and removed afterwards, so the collection isn't changed
      ' while it is enumerated.
      For Each annot As PdfAnnotation In annCollect
        If (annot.Flags And AnnotationFlags.Print) = 0 Then
          lstToRemove.Add(annot)
        End If
      Next annot

      For Each ann As PdfAnnotation In lstToRemove
        annCollect.Remove(ann)
        nRes += 1
      Next ann
      Select Case nRes
        Case 0
          CLogging.SpannedMsgToLog(sLogFilePath, "No annotations are removed.")
        Case 1
          CLogging.SpannedMsgToLog(sLogFilePath, "One annotation is removed.")
        Case Else
          CLogging.SpannedMsgToLog(sLogFilePath, nRes.ToString & " annotations are removed.")
      End Select
    Catch ex As System.Exception
      CLogging.ErrorMsgToLog(sLogFilePath, "CPDFiumCommon::RemoveNonPrintedAnnotations() failed. Exception message: " & ex.Message)
    End Try
  End Sub


  Public Shared Function GetRotationMatrix(rotAngleGrad As Integer) As Patagames.Pdf.FS_MATRIX
    Dim angleRad As Decimal = CCommon.Gradus2Radian(rotAngleGrad)
    ' With coefficients (cos, -sin, sin, cos), PDF's x' = a·x + c·y and y' = b·x + d·y rotate
    ' points clockwise in y-up page space by the converted angle.
    Dim ret As New Patagames.Pdf.FS_MATRIX(Math.Cos(angleRad), -Math.Sin(angleRad), Math.Sin(angleRad), Math.Cos(angleRad), 0.0, 0.0)
    Return ret
  End Function


  Public Shared Function GetTranslationMatrix(dx As Integer, dy As Integer) As Patagames.Pdf.FS_MATRIX
    ' Identity matrix with dx and dy as the e and f translation terms.
    Return New Patagames.Pdf.FS_MATRIX(1.0F, 0.0F, 0.0F, 1.0F, CType(dx, Single), CType(dy, Single))
  End Function

  ''' <summary>
  ''' Arguments arrive as l, t, r, b and are reordered to the native left, bottom, right, top. True
  ''' means only that the page was non-null.
  ''' </summary>
  Public Shared Function SetCropBox(pdfiumPage As PdfPage, l As [Single], t As [Single], r As [Single], b As [Single]) As Boolean
    If IsNothing(pdfiumPage) Then
      Return False
    End If

    Pdfium.FPDFPage_SetCropBox(pdfiumPage.Handle, l, b, r, t)
    Return True
  End Function

  Public Shared Function GetMediaBox(pdfiumPage As PdfPage, ByRef l As [Single], ByRef t As [Single], ByRef r As [Single], ByRef b As [Single]) As Boolean
    If IsNothing(pdfiumPage) Then
      Return False
    End If

    ' Unlike the setters, this returns the native call's own result, so False also covers a page
    ' with no readable MediaBox.
    Return Pdfium.FPDFPage_GetMediaBox(pdfiumPage.Handle, l, b, r, t)
  End Function

  Public Shared Function SetMediaBox(pdfiumPage As PdfPage, l As [Single], t As [Single], r As [Single], b As [Single]) As Boolean
    If IsNothing(pdfiumPage) Then
      Return False
    End If

    Pdfium.FPDFPage_SetMediaBox(pdfiumPage.Handle, l, b, r, t)
    Return True
  End Function

  ''' <summary>
  ''' Disposes the page and fetches the same index again from its document, so the caller's variable
  ''' holds a fresh object. Other references to the old page now point at a disposed object.
  ''' </summary>
  Public Shared Function ReloadPageToApplyChanges(ByRef pdfiumPage As PdfPage) As Boolean
    If IsNothing(pdfiumPage) Then
      Return False
    End If

    Dim pgIdx As Integer = pdfiumPage.PageIndex
    Dim pdfDoc As PdfDocument = pdfiumPage.Document
    pdfiumPage.Dispose()
    pdfiumPage = pdfDoc.Pages(pgIdx)

    Return Not (IsNothing(pdfiumPage))
  End Function

  ''' <summary>
  ''' Returns the MediaBox's lower-left corner (left, bottom). When that box can't be read, Nothing
  ''' becomes a default PointF at (0, 0).
  ''' </summary>
  Public Shared Function GetPagePosition(pdfiumPage As PdfPage) As System.Drawing.PointF
    Dim l As [Single] = 0.0F
    Dim t As [Single] = 0.0F
    Dim r As [Single] = 0.0F
    Dim b As [Single] = 0.0F

    If Not GetMediaBox(pdfiumPage, l, t, r, b) Then
      Return Nothing
    End If

    Return New System.Drawing.PointF(l, b)
  End Function

End Class
