' Shared helpers for a document-processing program. Page-range text is turned into concrete pages:
' GetAdoptedPageRange resolves "all" and "last" macros against the document's page numbering and
' clips each piece. The result is then fed to CRangesCollection, counted, expanded into a page
' list, or de-duplicated through SkipRepeatedPages and ListToPagesRange. Output paths and print
' job names are built by setting fields on a caller's MacrosWrapper, expanding a template, and
' then applying the existing-file policy in CheckExistingFile. The rest are unit conversions,
' pixel-type tests, and small process, registry, string and file utilities.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports Microsoft.Win32
Imports Patagames.Pdf
Imports Utils

''' <summary>
''' Every member is Shared and the class keeps no fields, so the only state the methods touch is
''' what callers pass in, chiefly the MacrosWrapper that the render methods modify.
''' </summary>
Public Class CCommon

	Public Shared Function Is32BitEnvironment() As Boolean
		' A pointer size of 4 bytes means the current process runs as 32-bit, whatever the
		' operating system is.
		Return IntPtr.Size = 4
	End Function

	Public Shared Function GetPrintJobName(dataExchange As ITaskProc.Print_DataExchange, Optional pagesGroupList As List(Of List(Of Integer)) = Nothing,
			Optional printRound As Integer = 0) As String
		' The template and the source path come from the job ini file's "Query" section when one
		' exists; otherwise the built-in template and dataExchange.sFile are used.
		Dim defaultPrintJobName As String
		Dim srcFilepath As String
		If (dataExchange.jobIniFile Is Nothing) Then
			defaultPrintJobName = "{srcfilename}{sppgroup("" - part {0} of {1}"")}.{srcfileext}"
			srcFilepath = dataExchange.sFile
		Else
			defaultPrintJobName = dataExchange.jobIniFile.GetString("Query", "FilePrintJobName", "{srcfilename}{sppgroup("" - part {0} of {1}"")}.{srcfileext}")
			srcFilepath = dataExchange.jobIniFile.GetString("Query", "OriginalFilepath", dataExchange.sFile)
		End If

		' The source path and the extra macro handler are set on the object returned by Clone, not
		' on dataExchange.mw itself.
		Dim mw As MacrosWrapper = dataExchange.mw.Clone()
		mw.srcFilepath = srcFilepath
		' Handles only the "sppgroup" macro and returns Nothing for any other macro name.
		mw.AdditionalMacroshandler = Function(macro As String, params As String()) As String
			Dim param As String = If(params?.Length > 0, params(0), Nothing)
			Select Case macro.ToLowerInvariant()
				Case "sppgroup"
					' With a format parameter " - part {0} of {1}", printRound 2 and three page
					' groups, this gives " - part 2 of 3". With zero or one group, an empty
					' parameter, or a bad format string, it gives "".
					If pagesGroupList?.Count > 1 AndAlso Not param.IsNullOrEmpty Then
						Try
							Return String.Format(param, printRound, pagesGroupList.Count)
						Catch
						End Try
					End If
					Return ""
			End Select
			Return Nothing
		End Function
		' Backslashes in the expanded name become forward slashes; if Expand returns Nothing, so
		' does this method.
		Return mw.Expand(defaultPrintJobName)?.Replace("\"c, "/"c)
	End Function

	'Returns tottalpages quantity in CPageRange range out of nTotalPages quantity 
	Public Shared Function CalculateTotalPagesQuantity(nTotalPages As Integer, sPageRange As String, Optional nFirstDocPageNo As Integer = 1,
					Optional bSkipRepeatedPages As Boolean = False) As Integer
		' Counts pages only; with bSkipRepeatedPages False, a page named in two ranges is counted
		' twice.
		Dim nTotalCount = 0

		Dim pageRange As New CRange(1, nTotalPages)

		If String.IsNullOrEmpty(sPageRange) Then sPageRange = "all"
		Dim ranges As New CRangesCollection
		' An empty range string is treated as "all", so the count then equals the document's page
		' span.
		ranges.Add(GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo, bSkipRepeatedPages))

		For i = 0 To ranges.GetItemsQuantity - 1
			Dim range As CRange = ranges.GeItem(i)

			' A range stored as first 0 and last -1 counts as the whole document; any other range
			' only adds its overlap with 1..nTotalPages.
			If range.m_nFirst = 0 And range.m_nLast = -1 Then
				nTotalCount += nTotalPages
			Else
				Dim isectedRange = range.IntersectionWith(pageRange)
				If Not IsNothing(isectedRange) Then
					nTotalCount += isectedRange.Length()
				End If
			End If
		Next

		Return nTotalCount
	End Function

	Public Shared Function GetPaperSheetsQuantity(nPages As Integer, nDuplexMode As ITaskProc.EDuplexMode, sPrinterName As String, pa As CPrintersAbilities) As Integer
		' -1 signals that no sheet count can be worked out because printer abilities or the
		' printer name are missing.
		If (IsNothing(pa) Or String.IsNullOrEmpty(sPrinterName)) Then Return -1


		Select Case pa.GetDuplex(sPrinterName, nDuplexMode)
			Case Printing.Duplex.Simplex
				Return nPages
			Case Else
				' Any duplex setting other than Simplex halves the count, rounding up: 5 pages
				' give 2.5, which becomes 3 sheets.
				Return CInt(Math.Ceiling(nPages / 2))
		End Select
	End Function

	Public Shared Function GetPagesListFromAdoptedRange(sAdoptedPageRange As String, nTotalPages As Integer, bReverseOrder As Boolean,
			nPageRangeSelection As ITaskProc.EPageRangeSelection) As List(Of Integer)
		' Expects text already adopted by GetAdoptedPageRange; an empty string gives Nothing
		' rather than an empty list.
		If (String.IsNullOrEmpty(sAdoptedPageRange)) Then Return Nothing

		Dim collection As New CRangesCollection
		collection.Add(sAdoptedPageRange)

		Dim nTotalNumberOfRanges As Integer = collection.GetItemsQuantity
		If (nTotalNumberOfRanges < 1) Then
			Return Nothing
		End If

		' loop through ranges collection to make pages list
		Dim lstPages As List(Of Integer) = New List(Of Integer)
		For i = 0 To nTotalNumberOfRanges - 1
			' Works on a copy of each range so that replacing -1 bounds by nTotalPages leaves the
			' collection's items unchanged.
			Dim range As CRange = New CRange(collection.GeItem(i))
			If (-1 = range.m_nFirst) Then
				range.m_nFirst = nTotalPages
			End If
			If (-1 = range.m_nLast) Then
				range.m_nLast = nTotalPages
			End If

			' Pages outside 1..nTotalPages are dropped here, so a zero-based page 0 never appears
			' in the list.
			Dim validRange As CRange = range.IntersectionWith(New CRange(1, nTotalPages))
			If (Not IsNothing(validRange)) Then
				For p As Integer = validRange.m_nFirst To validRange.m_nLast
					Select Case nPageRangeSelection
						Case ITaskProc.EPageRangeSelection.Even
							' DivRemainder can return -1 for odd numbers (3 gives -1), so odd and
							' even are told apart only by comparing with zero.
							If (DivRemainder(p, 2) <> 0) Then
								Continue For
							End If
							lstPages.Add(p)
						Case ITaskProc.EPageRangeSelection.Odd
							If (DivRemainder(p, 2) = 0) Then
								Continue For
							End If
							lstPages.Add(p)
						Case Else
							lstPages.Add(p)
					End Select
				Next
			End If
		Next

		' Nothing is returned when every page was filtered out, for example an Even selection on a
		' one-page range.
		If (lstPages.Count() < 1) Then
			Return Nothing
		End If

		' if we need reverse printing we reverse pages list in range
		If Not bReverseOrder Then
			Return lstPages
		End If
		' Reversal is applied to the whole list after even/odd filtering, so "1-4" with Even and
		' reverse gives 4,2.
		lstPages.Reverse()
		Return lstPages
	End Function

	Public Shared Function GetPagesListFromRanges(nTotalPages As Integer, sPageRange As String, bReverseOrder As Boolean, nPageRangeSelection As ITaskProc.EPageRangeSelection,
										nFirstDocPageNo As Integer, bSkipRepeatedPages As Boolean) As List(Of Integer)
		' Nothing stays Nothing, while an empty string becomes "all"; callers can tell "no range"
		' apart from "whole document".
		If (IsNothing(sPageRange)) Then Return Nothing
		If (sPageRange.Length = 0) Then sPageRange = "all"

		Dim sAdoptedPageRange As String = GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo, bSkipRepeatedPages)

		Dim res As List(Of Integer) = GetPagesListFromAdoptedRange(sAdoptedPageRange, nTotalPages, bReverseOrder, nPageRangeSelection)

		Return res
	End Function

	Public Shared Function ListToString(pagesList As List(Of Integer)) As String
		Dim sRes As String = ""
		For Each i As Integer In pagesList
			sRes &= i.ToString & ","
		Next

		' The trailing separator is trimmed, so {1,2,3} gives "1,2,3" and an empty list gives "".
		sRes = sRes.TrimEnd(",")
		Return sRes
	End Function

	Public Shared Function AddRangeToList(r As CRange, ByRef lstPages As List(Of Integer)) As Utils.RC
		If (IsNothing(r)) Then Return Utils.RC.InvalidParameter
		If (IsNothing(lstPages)) Then Return Utils.RC.InvalidParameter

		' Both bounds are inclusive; a range whose first bound is above its last adds nothing but
		' still returns Ok.
		For p As Int32 = r.m_nFirst To r.m_nLast
			lstPages.Add(p)
		Next

		Return Utils.RC.Ok
	End Function

	Public Shared Function HtmlEncode(ByVal s As String) As String
		If (IsNothing(s)) Then Return Nothing

		' The buffer is sized at 1.2 times the input plus 4 to leave room for entities without
		' repeated growth.
		Dim sb As New StringBuilder(CInt(s.Length * 1.2 + 4))

		' The text is wrapped in a UTF-8 page inside a pre block, so line breaks and spaces show
		' as in the source.
		sb.Append("<html><head><meta charset=""UTF-8""></head><body><pre>")
		Dim nLineLen As Int32 = 0
		For Each ch As Char In s
			Select Case ch
				Case "<"c
					sb.Append("&lt;")
					GoTo not_add_char
				Case ">"c
					sb.Append("&gt;")
					GoTo not_add_char
				Case """"c
					sb.Append("&quot;")
					GoTo not_add_char
				Case "'"c
					sb.Append("&#39;")
					GoTo not_add_char
				Case "&"c
					sb.Append("&amp;")
					GoTo not_add_char
				Case " "c
					' A space met after more than 85 counted characters on the current line is
					' written as a carriage return, which wraps long lines at word boundaries.
					If nLineLen > 85 Then
						sb.Append(Convert.ToChar(13))
						nLineLen = 0
						GoTo not_add_char
					End If
					sb.Append(" ")
					GoTo not_add_char
				Case Else
			End Select

			' Characters 160 to 255 are written as numeric entities, e.g. a no-break space becomes
			' "&#160;".
			If ch >= Convert.ToChar(160) And ch < Convert.ToChar(256) Then
				sb.Append("&#")
				sb.Append(Convert.ToInt16(ch).ToString(System.Globalization.CultureInfo.InvariantCulture))
				sb.Append(";")
			Else
				sb.Append(ch)
			End If
not_add_char:
			' Every input character, including an escaped one, counts as one toward the line
			' length; CR or LF resets it.
			If ch <> Convert.ToChar(13) AndAlso ch <> Convert.ToChar(10) Then
				nLineLen += 1
			Else
				nLineLen = 0
			End If
		Next

		sb.Append("</pre></body></html>")
		Return sb.ToString()
	End Function

	Public Shared Function SplitMask(sMask As String) As List(Of String)
		Dim lstMasks As New List(Of String)
		If (IsNothing(sMask)) Then Return lstMasks

		' Duplicate masks are dropped by letting Hashtable.Add throw on a repeated key. The list
		' comes back in hashtable enumeration order, not input order, and an empty piece such as
		' the one from "a;;b" is kept once as "".
		Dim saMasks As String() = sMask.Split(";")
		Dim htMasks As New Hashtable
		For Each sMask1 As String In saMasks
			sMask1 = sMask1.Trim(" ")
			Try
				htMasks.Add(sMask1, sMask1)
			Catch ex As Exception
			End Try
		Next

		Dim iterator As IDictionaryEnumerator = htMasks.GetEnumerator()
		Do While iterator.MoveNext()
			Dim pair As DictionaryEntry = CType(iterator.Current, DictionaryEntry)
			lstMasks.Add(pair.Value)
		Loop

		Return lstMasks
	End Function

	Public Shared Function CheckFileByMasks(sFile As String, saIncludeMasks As HashSet(Of String), saExcludeMasks As HashSet(Of String)) As Boolean
		If (String.IsNullOrEmpty(sFile)) Then Return False
		' With no include masks every non-empty file name passes and exclude masks are not
		' consulted.
		If (saIncludeMasks.IsNullOrEmpty) Then Return True
		' A single include mask that starts with "(_|_)<*>" is a path wildcard. The remainder is
		' matched against the full path, and exclude masks are ignored.
		If (saIncludeMasks.Count = 1 AndAlso saIncludeMasks.First.StartsWith("(_|_)<*>")) Then
			Dim sMask As String = saIncludeMasks.First.Substring("(_|_)<*>".Length)
			Return FSExtensions.IsPathWildcardMatch(sFile, sMask)
		End If

		' Ordinary masks are compared with the file name only, so directory parts of sFile never
		' affect the result.
		sFile = LongPath.GetFileNameOnly(sFile)

		For Each sIn As String In saIncludeMasks
			If (Utils.Func.IsMatchFilenameWithWildCards(sFile, sIn, False)) Then

				' Exclusion is checked only after some include mask matches; an exclude match then
				' rejects the file even though it was included.
				If (IsNothing(saExcludeMasks)) Then Return True

				For Each sOut In saExcludeMasks
					If (Utils.Func.IsMatchFilenameWithWildCards(sFile, sOut, False)) Then Return False
				Next

				Return True
			End If
		Next

		Return False
	End Function

	Public Shared Function RenderWatermarkString(sTemplate As String, pgi As CPathGeneratorInfo, sLogFilePath As String, mw As Utils.MacrosWrapper) As String
		' Watermark text uses the same macro expansion as file names, including the page and
		' worksheet fields set by RenderMacroString.
		Return RenderMacroString(sTemplate, pgi, sLogFilePath, mw)
	End Function


	Public Shared Function RenderOutputFilename(pgi As CPathGeneratorInfo, sLogFilePath As String, mw As Utils.MacrosWrapper) As String
		' Trailing whitespace is removed from the template before expansion, and invalid file name
		' characters in the result become "_".
		Dim sTmp As String = RenderMacroString(mw.outFileNameTemplate.TrimEnd, pgi, sLogFilePath, mw)
		Dim sFilepath As String = Logging.FileHelpers.ReplaceInvalidFileNameChars(sTmp, "_"c)

		Dim sFilename As String = CFileTools.GetFileName(sFilepath)
		Dim sFileExt As String = CFileTools.GetFileExt(sFilepath)

		' An expansion that leaves no name, such as a template made only of an empty macro, is
		' saved as "noname" plus whatever extension remains.
		If String.IsNullOrEmpty(sFilename) Then sFilename = "noname"
		Dim sRes As String = CFileTools.CombinePath(pgi.m_sOutFolderPath, sFilename & sFileExt)
		If (IsNothing(sRes)) Then Return Nothing

		' A "*" still present after expansion is logged and raised as an exception rather than
		' used as a path.
		If (sRes.Contains("*")) Then
			CLogging.ErrorMsgToLog(sLogFilePath, String.Format("Error expand outFilename macros '{0}'", sRes))
			Throw (New Exception("Error expand OutFilename macros"))
		End If

		Return sRes
	End Function


	Public Shared Function RenderMacroString(sTemplate As String, pgi As CPathGeneratorInfo, sLogFilePath As String, mw As Utils.MacrosWrapper) As String
		' The caller's MacrosWrapper is changed in place. The worksheet name is only overwritten
		' when pgi has one, so an earlier value can carry over.
		mw.dstFileExt = pgi.m_sDstFileExt
		If (Not String.IsNullOrEmpty(pgi.m_sWorksheetName)) Then mw.worksheetName = pgi.m_sWorksheetName
		' Page count and page number are set only when the source page count is at least 1;
		' otherwise the wrapper's previous values stay.
		If (pgi.m_nSrcPagesQty >= 1) Then
			mw.srcFilePages = pgi.m_nSrcPagesQty
			mw.srcFilePage = pgi.m_nSrcPageNumber
		End If

		Return mw.Expand(sTemplate)
	End Function

	Public Shared Function CheckExistingFile(ByRef sFilePath As String, nOverwriteExistingFile As ITaskProc.ExistingFileActions, Optional nMaxPathLen As Int32 = CFileTools.m_nMaxPathLen) As Boolean
		'overwrite file test:
		Select Case nOverwriteExistingFile
			Case ITaskProc.ExistingFileActions.CreateNewFile
				' With CreateNewFile, sFilePath is replaced by a unique name built from it, within
				' nMaxPathLen.
				sFilePath = CFileTools.CreateUnicueFileName(sFilePath, False, nMaxPathLen)
			Case ITaskProc.ExistingFileActions.Overwrite
			Case ITaskProc.ExistingFileActions.Skip
				' Skip returns False only when the file already exists. Overwrite and any unknown
				' action leave the path as it is and return True.
				If CFileTools.IsFileExists(sFilePath) Then
					Return False
				End If
			Case Else

		End Select

		Return True
	End Function

	Public Shared Function GenerateFilePath(pgi As CPathGeneratorInfo, sLogFilePath As String, mw As Utils.MacrosWrapper, ByRef sFilePath As String, Optional nMaxPathLen As Int32 = CFileTools.m_nMaxPathLen) As Boolean
		' The result is False only under the Skip policy with an existing file; sFilePath is set
		' in every case for the caller to log or use.
		sFilePath = RenderOutputFilename(pgi, sLogFilePath, mw)

		Return CheckExistingFile(sFilePath, pgi.m_nOverwriteExistingFile, nMaxPathLen)
	End Function

	Public Shared Function GenerateFilePath(sTemplate As String, pgi As CPathGeneratorInfo, sLogFilePath As String, mw As Utils.MacrosWrapper, ByRef sFilePath As String) As Boolean
		Dim sTmp As String = RenderMacroString(sTemplate, pgi, sLogFilePath, mw)
		' Only the file name and extension of the expanded template are kept and placed in the
		' output folder. Unlike the other overload, there is no invalid-character replacement and
		' no "*" check.
		sFilePath = CFileTools.CombinePath(pgi.m_sOutFolderPath, CFileTools.GetFileNameExt(sTmp))

		Return CheckExistingFile(sFilePath, pgi.m_nOverwriteExistingFile)
	End Function

	Public Shared Function PDF2Points(src As Decimal) As Decimal
		' "Points" in these helpers are hundredths of an inch and PDF units are 1/72 inch, so 72
		' PDF units give 100. The Double literal makes the arithmetic run in Double before CDec
		' converts it back.
		Return CDec(src * 100.0 / 72)
	End Function

	Public Shared Function RF2Points(src As Decimal) As Decimal
		' Converts 96-per-inch units to hundredths of an inch: 96 gives 100.
		Return CDec(src * 100.0 / 96)
	End Function

	Public Shared Function Inches2PDF(src As Decimal) As Decimal
		Return src * 72
	End Function

	Public Shared Function PDF2Inches(src As Decimal) As Decimal
		Return src / 72
	End Function


	Public Shared Function Points2PDF(src As Decimal) As Decimal
		Return CDec(src * 72.0 / 100)
	End Function

	Public Shared Function Pixels2PDF(src As Decimal, dpi As Decimal) As Decimal
		' A zero or negative dpi gives 0 instead of a division error.
		If dpi <= 0 Then Return 0
		Return CDec(src * 72.0 / dpi)
	End Function

	Public Shared Function PDF2Pixels(src As Decimal, dpi As Decimal) As Decimal
		' Unlike Pixels2PDF, there is no dpi guard; 72 PDF units at 300 dpi give 300 pixels.
		Return CDec(src * dpi / 72.0)
	End Function

	Public Shared Function MM2Pixels(src As Decimal, dpi As Decimal) As Decimal
		' Goes through hundredths of an inch: 25.4 mm gives 100 points, which at 300 dpi gives 300
		' pixels.
		Return Points2Pixels(MM2Points(src), dpi)
	End Function

	Public Shared Function CM2Pixels(src As Decimal, dpi As Decimal) As Decimal
		Return Points2Pixels(CM2Points(src), dpi)
	End Function

	Public Shared Function Inches2Pixels(src As Decimal, dpi As Decimal) As Decimal
		' An inch goes via millimetres and points, so 1 inch at 300 dpi gives 25.4 mm, 100 points
		' and 300 pixels.
		Return MM2Pixels(Inch2MM(src), dpi)
	End Function

	Public Shared Function Pixels2Inches(src As Decimal, dpi As Decimal) As Decimal
		If dpi <= 0 Then Return 0
		Return src / dpi
	End Function

	''' <summary>
	''' <b>Inches to Twips</b> <para/>
	''' </summary>
	Public Shared Function InchesToTwips(inches As Decimal) As Int32
		' 72 points per inch times 20 twips per point makes 1440 per inch; 0.5 inch gives 720,
		' with CInt rounding any fraction.
		Return CInt(inches * 72 * 20)
	End Function

	Public Shared Function Points2Pixels(src As Decimal, dpi As Decimal) As Decimal
		' Points are hundredths of an inch, so 100 points at 300 dpi give 300 pixels.
		Return CDec(src * dpi / 100.0)
	End Function

	Public Shared Function Pixels2Points(src As Decimal, dpi As Decimal) As Decimal
		' A zero or negative dpi gives 0, and Pixels2MM inherits that guard.
		If dpi <= 0 Then Return 0
		Return CDec(src * 100.0 / dpi)
	End Function

	Public Shared Function Gradus2Radian(src As Decimal) As Decimal
		' Degrees to radians: 180 gives pi, computed in Double.
		Return CDec(src * Math.PI / 180)
	End Function

	Public Shared Function MM2Inch(mm As Decimal) As Decimal
		Return CDec(mm / 25.4)
	End Function

	Public Shared Function CM2Inch(cm As Decimal) As Decimal
		Return CDec(cm / 2.54)
	End Function

	Public Shared Function MM2PDF(mm As Decimal) As Decimal
		Return Inches2PDF(MM2Inch(mm))
	End Function

	Public Shared Function CM2PDF(mm As Decimal) As Decimal
		' Converts the value as centimetres: 2.54 gives 1 inch, which is 72 PDF units.
		Return Inches2PDF(CM2Inch(mm))
	End Function

	Public Shared Function MM2Points(src As Decimal) As Decimal
		' One point is 0.254 mm, so 25.4 mm gives 100 points.
		Return CDec(src / 0.254)
	End Function

	Public Shared Function CM2Points(src As Decimal) As Decimal
		Return CDec(src / 0.0254)
	End Function

	Public Shared Function Inch2MM(inch As Decimal) As Decimal
		Return CDec(inch * 25.4)
	End Function


	Public Shared Function Points2MM(src As Decimal) As Decimal
		' 100 points give 25.4 mm.
		Return CDec(src * 0.254)
	End Function

	Public Shared Function Pixels2MM(src As Decimal, dpi As Decimal) As Decimal
		Return Points2MM(Pixels2Points(src, dpi))
	End Function

	Public Shared Function DivRemainder(a As Integer, b As Integer) As Integer

		' A zero divisor gives 0 instead of an exception.
		If (b = 0) Then Return 0

		' The quotient is rounded to the nearest integer, not truncated, so the result can be
		' negative. For 7 and 3, 2.33 rounds to 2 and gives 1; for 3 and 2, 1.5 rounds to 2 and
		' gives -1.
		Dim dd As Decimal = CDec(a / b)
		Dim i1 As Integer = CInt(dd)
		Return CInt((dd - i1) * b)
	End Function


	Public Shared Function AngleTo360(src As Integer) As Integer

		' 370 gives 10. 200 gives 200/360 = 0.56, which rounds to 1 and leaves -160, so 360 is
		' added back to give 200.
		Dim i1 As Int32 = DivRemainder(src, 360)

		If i1 < 0 Then
			Return 360 + i1
		Else
			Return i1
		End If
	End Function

	Public Shared Function IsPageInRange(nPage As Int32, sPageRange As String, nTotalPages As Int32, Optional nFirstDocPageNo As Int32 = 1) As Boolean
		Dim ranges As New CRangesCollection
		' Repeated pages are never skipped here; membership is tested against the adopted range,
		' so "last" and "all" are resolved first.
		ranges.Add(GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo, False))
		Return ranges.IsItemInCollection(nPage)
	End Function


	Public Shared Function GetFileExt(ss As Object) As String
		If (IsNothing(ss)) Then Return Nothing

		' Matches the exact runtime type, so a class derived from one of these settings types gets
		' Nothing.
		Select Case ss.GetType
			Case GetType(ITaskProc.CPDFSaveSettings) : Return ".pdf"
			Case GetType(ITaskProc.CXPSSaveSettings) : Return ".xps"
			Case GetType(ITaskProc.CJPEGSaveSettings) : Return ".jpg"
			Case GetType(ITaskProc.CBMPSaveSettings) : Return ".bmp"
			Case GetType(ITaskProc.CPNGSaveSettings) : Return ".png"
			Case GetType(ITaskProc.CTEXTSaveSettings) : Return ".txt"
			Case GetType(ITaskProc.CGIFSaveSettings) : Return ".gif"
			Case GetType(ITaskProc.CTIFFSaveSettings) : Return ".tif"
			Case GetType(ITaskProc.CXLSXSaveSettings) : Return ".xlsx"
			Case GetType(ITaskProc.CDOCXSaveSettings) : Return ".docx"
			Case GetType(ITaskProc.CMSGSaveSettings) : Return ".msg"
			Case GetType(ITaskProc.CPPTXSaveSettings) : Return ".pptx"
			Case GetType(ITaskProc.CRTFSaveSettings) : Return ".rtf"
			Case GetType(ITaskProc.CXMLSaveSettings) : Return ".xml"
			Case Else : Return Nothing
		End Select
	End Function


	Public Shared Function IsGrayscaleCS(pt As ITaskProc.EPixelType) As Boolean
		Select Case pt
			' Mono and every gray type, with or without alpha, count as grayscale.
			Case ITaskProc.EPixelType.PT_MONO,
				  ITaskProc.EPixelType.PT_GRAYA_16, ITaskProc.EPixelType.PT_GRAYA_32, ITaskProc.EPixelType.PT_GRAYA_64F,
				  ITaskProc.EPixelType.PT_GRAY_2, ITaskProc.EPixelType.PT_GRAY_3, ITaskProc.EPixelType.PT_GRAY_4, ITaskProc.EPixelType.PT_GRAY_5, ITaskProc.EPixelType.PT_GRAY_6, ITaskProc.EPixelType.PT_GRAY_7,
				  ITaskProc.EPixelType.PT_GRAY_8, ITaskProc.EPixelType.PT_GRAY_12, ITaskProc.EPixelType.PT_GRAY_16, ITaskProc.EPixelType.PT_GRAY_32F
				Return True
			Case Else
				Return False
		End Select
	End Function

	Public Shared Function HasAlphaChannel(pt As ITaskProc.EPixelType) As Boolean
		Select Case pt
			Case ITaskProc.EPixelType.PT_RGBA_32, ITaskProc.EPixelType.PT_RGBA_64, ITaskProc.EPixelType.PT_RGBA_128F,
				 ITaskProc.EPixelType.PT_RGBA_16, ITaskProc.EPixelType.PT_RGBA_48, ITaskProc.EPixelType.PT_RGBA_64H,
				 ITaskProc.EPixelType.PT_GRAYA_16, ITaskProc.EPixelType.PT_GRAYA_32, ITaskProc.EPixelType.PT_GRAYA_64F,
				 ITaskProc.EPixelType.PT_CMYA_32, ITaskProc.EPixelType.PT_CMYA_64,
				 ITaskProc.EPixelType.PT_CMYKA_40, ITaskProc.EPixelType.PT_CMYKA_80,
				 ITaskProc.EPixelType.PT_YCbCrA_32, ITaskProc.EPixelType.PT_YCbCrA_128F
				Return True
			Case Else
				Return False
		End Select
	End Function

	Public Shared Function GetPixelType(pf As Imaging.PixelFormat) As ITaskProc.EPixelType
		Select Case pf
			Case Imaging.PixelFormat.Format1bppIndexed : Return ITaskProc.EPixelType.PT_MONO
			Case Imaging.PixelFormat.Format4bppIndexed : Return ITaskProc.EPixelType.PT_INDEXED_4
			Case Imaging.PixelFormat.Format8bppIndexed : Return ITaskProc.EPixelType.PT_INDEXED_8
			Case Imaging.PixelFormat.Format24bppRgb : Return ITaskProc.EPixelType.PT_RGB_24
			' Any pixel format not listed, such as 32bpp ARGB or 48bpp, is reported as 32-bit
			' RGBA.
			Case Else : Return ITaskProc.EPixelType.PT_RGBA_32
		End Select
	End Function

	''' <summary>
	''' <b>Executes any process (i.e. lpdveiw.exe, notepad.exe) using call by path via Process.Start</b> <para/>
	''' Returns exitcode or (0) by error or (-1) by cancel
	''' </summary>
	Public Shared Function CallExecutable(sExecutablePath As String, sArguments As String, bWaitForExit As Boolean, nTimeoutInMilliseconds As Integer) As Integer
		Dim psi As New ProcessStartInfo()
		psi.FileName = sExecutablePath
		psi.Arguments = sArguments
		psi.UseShellExecute = True
		psi.WindowStyle = ProcessWindowStyle.Hidden
		psi.CreateNoWindow = True
		psi.ErrorDialog = False

		Try
			' Windows finds a bare program name in the program's own folder too; Mono looks only in the
			' current folder and PATH.
			Dim sBeside As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sExecutablePath)
			' Only a bare name such as "notepad.exe" is redirected, and only when a file with that
			' name sits in the application's base folder.
			If Path.GetFileName(sExecutablePath) = sExecutablePath AndAlso File.Exists(sBeside) Then psi.FileName = sBeside
			Using p As Process = Process.Start(psi)
				' Process.Start can return Nothing with shell execute, for example when no new
				' process is started; that is reported as -1.
				If IsNothing(p) Then Return -1
				' WaitForInputIdle throws for a process without a message loop, and that is
				' ignored. Reading ExitCode throws if the process has not exited within the
				' timeout, which ends in the catch and returns 0.
				Try
					p.WaitForInputIdle(nTimeoutInMilliseconds)
				Catch
				End Try
				' Without bWaitForExit the method returns 0 after the idle wait; the exit code is
				' only read when waiting is requested.
				If bWaitForExit Then
					p.WaitForExit(nTimeoutInMilliseconds)
					Return p.ExitCode
				End If
			End Using
		Catch ex As Exception 'for catching "Access denied" errors
		End Try
		Return 0
	End Function

	''' <summary>
	''' <b>Registry: HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\sAppExecuteable</b> -> Get path (executable name is needed, install path or any DLL's don't works) <para/>
	''' i.e. GetAppPath("AcroRd32.exe") -> returns full path to AdobeReader
	''' </summary>
	Public Shared Function GetAppPath(sAppExecutable As String, bIs64bit As Boolean) As String
		Try
			Dim regView As RegistryView = RegistryView.Registry32
			' bIs64bit picks the 64-bit or 32-bit registry view, so the same App Paths key can
			' give different results per view.
			If (bIs64bit) Then regView = RegistryView.Registry64

			Using hklm_root As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView)
				Using hklm As RegistryKey = hklm_root.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths", False)
					Dim sa As String() = hklm.GetSubKeyNames()
					Using hklmApp As RegistryKey = hklm_root.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" + sAppExecutable, False)
						' The key's default value holds the path. A missing key makes OpenSubKey
						' return Nothing, the next call throws, and the catch turns that into
						' Nothing.
						Dim obDefaultValue As Object = hklmApp.GetValue("")

						' A registered path is returned only when the file actually exists.
						If CFileTools.IsFileExists(CStr(obDefaultValue)) Then
							Return CStr(obDefaultValue)
						End If
					End Using
				End Using
			End Using
		Catch ex As Exception

		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Reads register "HKEY_LOCAL_MACHINE\Windows\CurrentVersion\Uninstall" and returns 'UninstallString'
	''' from subkey which have biggest version (as part of the name). <para/>
	''' Possibly can be buged becouse I use simpe version extracting -> i.e. "Studio12 v.3.2.2" -> "3.2.2" -> "3.2.2.0"
	''' </summary>
	''' <param name="sAppNamePart">i.e. "Bostb" returns identisty for Bostb1.12 version (if is only one Bostb version was installed</param>
	''' <returns></returns>
	Public Shared Function GetAppUninstallString(sAppNamePart As String, bIs64bit As Boolean) As String
		Dim sUninstallString As String = Nothing

		Try
			Dim regView As RegistryView = RegistryView.Registry32
			If (bIs64bit) Then regView = RegistryView.Registry64

			Using regAdress As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView)
				Using hklm As RegistryKey = regAdress.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", False)
					Dim sa As String() = hklm.GetSubKeyNames()
					Dim versMax As New Version
					For Each sSubkeyName As String In sa
						' The subkey name is matched case-insensitively anywhere in the name, and
						' one of the following lines reads the version after the first
						' sAppNamePart.Length characters.
						If sSubkeyName.IndexOf(sAppNamePart, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
							' The version is taken from the text after the first
							' sAppNamePart.Length characters, e.g. "Bostb1.12" gives "1.12". A
							' subkey whose remainder isn't a version is skipped.
							Dim sVer As String = sSubkeyName.Substring(sAppNamePart.Length)
							sVer = sVer.Trim(" ")
							Dim ver1 As Version = Nothing
							' Version.TryParse needs at least major and minor, so "1.12" parses
							' but "12" or "v1.2" does not and the subkey is skipped.
							If Not Version.TryParse(sVer, ver1) Then Continue For
							' versMax starts at 0.0 and only a strictly higher version replaces
							' it, so among equal versions the first subkey seen wins.
							If ver1 > versMax Then
								versMax = ver1

								Using hklmApp As RegistryKey = regAdress.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" + sSubkeyName, False)
									sUninstallString = CStr(hklmApp.GetValue("UninstallString"))
								End Using
							End If
						End If
					Next
				End Using
			End Using
		Catch ex As Exception

		End Try

		Return sUninstallString
	End Function


	Public Shared Function GetRange(sPageRange As String, nTotalPages As Integer, nFirstDocPageNo As Integer, bSkipRepeatedPages As Boolean) As CRangesCollection
		Dim rc As New CRangesCollection
		Dim s As String = GetAdoptedPageRange(sPageRange, nTotalPages, nFirstDocPageNo, bSkipRepeatedPages)
		rc.Add(s)
		Return rc
	End Function

	Public Shared Function AdoptRangeMacros(sRange As String, nMaxDocPageNo As Integer, nFirstDocPageNo As Integer) As String
		' An empty piece or a zero last page number gives "", which the caller drops.
		If (String.IsNullOrEmpty(sRange) Or nMaxDocPageNo = 0) Then Return ""
		Dim sTargetRange As String = ""

		' Each pass replaces the first "last" (lowercase, case-sensitive) until none remain. With
		' page 10 as the last page, "last2-last" becomes "8-last" and then "8-10".
		While (True)
			Dim sRes As String = ""

			Dim nLast As Integer = sRange.IndexOf("last")
			If (-1 = nLast) Then Exit While

			sRes = sRange.Substring(0, nLast)

			Dim nLen As Int32 = nLast + "last".Length
			Dim sPostRange As String = sRange.Substring(nLen)
			' A bare "last" at the end of the text stands for nMaxDocPageNo itself.
			If (Not sPostRange.Any) Then
				sRange = sRes & nMaxDocPageNo.ToString
				Continue While
			End If

			Dim nComma As Integer = sPostRange.IndexOfAny({","c, "-"c})
			If (-1 = nComma) Then nComma = sPostRange.Length
			' The digits after "last", up to the next comma or hyphen, are the offset back from
			' the last page.
			Dim nDif As Int32 = Convert.ToInt32(sPostRange.Substring(0, nComma))

			' An offset that reaches past the start is clamped: "last20" with 10 pages and first
			' page 1 gives 1.
			Dim nRes As Int32 = Math.Max(nMaxDocPageNo - nDif, nFirstDocPageNo)

			sRange = sRes & nRes.ToString() & sPostRange.Substring(nComma)
		End While

		Dim targetRange As New CRange(nFirstDocPageNo, nMaxDocPageNo)
		Dim ranges As New CRangesCollection
		ranges.Add(sRange)
		' Each resulting range is clipped to nFirstDocPageNo..nMaxDocPageNo. Ranges entirely
		' outside it vanish, and the survivors are joined with commas.
		For i = 0 To ranges.GetItemsQuantity - 1
			Dim range2 As CRange = ranges.GeItem(i)
			Dim isectedRange As CRange = targetRange.IntersectionWith(range2)

			If Not IsNothing(isectedRange) Then
				If sTargetRange.Any Then sTargetRange &= ","
				sTargetRange &= isectedRange.ToString()
			End If
		Next


		Return sTargetRange
	End Function

	''' <summary>
	''' Convers i.e. {1,2,4,5,6,7} list to "1,2,4-7"
	''' </summary>
	Public Shared Function ListToPagesRange(lst As List(Of Integer)) As String
		' Empty or Nothing input gives Nothing.
		If (IsNothing(lst) OrElse Not lst.Any) Then Return Nothing
		Dim nFirst As Integer = lst(0)
		Dim sRange As String = nFirst.ToString() & ","
		Dim nLast As Integer = lst(0)
		Dim nLastPrinted As Integer = -1
		Dim nDiff As Integer
		For Each nPage As Integer In lst
			nDiff = nPage - nLast
			' A run continues while each page equals or follows the previous one, so repeats are
			' absorbed; a gap or a step backwards closes the run.
			If (nDiff >= 0 AndAlso nDiff < 2) Then
				nLast = nPage
			Else
				sRange = sRange.TrimEnd(",")
				'print first page
				If (nLastPrinted <> nLast) Then sRange &= "-" & nLast.ToString()

				sRange &= "," & nPage.ToString() & ","

				nLast = nPage
				nLastPrinted = nPage
			End If
		Next

		sRange = sRange.TrimEnd(",")
		'print last page
		If (nLastPrinted <> nLast) Then sRange &= "-" & nLast.ToString()
		Return sRange
	End Function

	''' <summary>
	''' Skip repeated pages and sets ranges by incremental order
	''' </summary>
	Public Shared Function SkipRepeatedPages(sSrcAdoptedPageRange As String, nTotalPages As Int32, nFirstDocPageNo As Int32) As String
		If (String.IsNullOrEmpty(sSrcAdoptedPageRange)) Then Return Nothing

		' The adopted range is first expanded into pages clipped to 1..nTotalPages, with
		' duplicates still present.
		Dim lstPages As List(Of Integer) = GetPagesListFromAdoptedRange(sSrcAdoptedPageRange, nTotalPages, False, ITaskProc.EPageRangeSelection.All)

		If IsNothing(lstPages) Then Return Nothing

		' Distinct keeps each page at its first appearance: "5-7,6-9" becomes 5,6,7,8,9 and then
		' "5-9", while "8-9,1-2" stays in that order.
		Dim q As IEnumerable(Of Integer) = lstPages.Distinct()
		If IsNothing(q) Then Return Nothing
		lstPages = q.ToList()

		Return ListToPagesRange(lstPages)
	End Function

	Public Shared Function GetAdoptedPageRange(sRawRange As String, nTotalPages As Int32, nFirstDocPageNo As Int32, bSkipRepeatedPages As Boolean) As String
		' An empty range or a zero page count gives "", which callers treat as no pages.
		If (String.IsNullOrEmpty(sRawRange) Or nTotalPages = 0) Then Return ""
		Dim sTargetRange As String = ""

		Dim nLastDocPageNo As Int32 = 0
		' Zero-based numbering shifts the last page down: 10 pages give 0-9 instead of 1-10.
		If nFirstDocPageNo = 0 Then
			nLastDocPageNo = nTotalPages - 1
		Else
			nLastDocPageNo = nTotalPages
		End If

		Dim sa As String() = sRawRange.Split(","c)
		For Each sRange As String In sa
			Dim sTmp As String = ""
			' Only an exact "all" piece, in any case, is expanded here; every other
			' comma-separated piece goes through AdoptRangeMacros. With 10 pages, "1-3,last" gives
			' "1-3,10".
			Select Case sRange.ToLower()
				Case "all"
					If (nFirstDocPageNo = nLastDocPageNo) Then
						sTmp = nFirstDocPageNo.ToString()
					Else
						sTmp = nFirstDocPageNo.ToString() & "-" & nLastDocPageNo.ToString()
					End If
				Case Else
					sTmp = AdoptRangeMacros(sRange, nLastDocPageNo, nFirstDocPageNo)
			End Select
			' Pieces that resolve to nothing, such as ranges entirely past the last page, are left
			' out without leaving an empty comma slot.
			If (Not String.IsNullOrEmpty(sTmp)) Then sTargetRange &= If(sTargetRange.Any, "," & sTmp, sTmp)
		Next

		If bSkipRepeatedPages Then
			sTargetRange = SkipRepeatedPages(sTargetRange, nTotalPages, nFirstDocPageNo)
		End If

		Return sTargetRange
	End Function


	Public Shared Function Color2FSColor(c As Color) As FS_COLOR
		' FS_COLOR takes alpha first, then red, green and blue.
		Return New FS_COLOR(c.A, c.R, c.G, c.B)
	End Function

	Public Shared Function WaitForOutputFileCreation(sFile As String, nTimeoutInMilliseconds As Integer) As Boolean
		If (String.IsNullOrEmpty(sFile)) Then Return False

		Dim nSteps As Integer = 0

		' Polls every 200 ms; a 1000 ms timeout allows up to five sleeps before the final check
		' decides the result.
		While (nSteps < nTimeoutInMilliseconds And Not CFileTools.CanOpenFile(sFile, 1))
			System.Threading.Thread.Sleep(200)
			nSteps += 200
		End While

		Return CFileTools.CanOpenFile(sFile, 1)
	End Function


	Public Shared Function GetPageFormatTolerance(size As SizeF) As Int32
		Dim max As Single = Math.Max(size.Width, size.Height)
		If max < 590 Then
			Return 6
		ElseIf max >= 590 AndAlso max <= 2360 Then
			Return 8
		ElseIf max > 2360 Then
			Return 12
		End If
		' Reached only when no comparison holds, such as a NaN size.
		Return 0
	End Function

	Public Shared Function ReplaceAllSurrogates(sPath As String, Optional rep As Char = "_"c) As String
		Dim sFilename As String = Path.GetFileName(sPath)
		Dim sDirectory As String = Path.GetDirectoryName(sPath)

		Dim sb As String = ""

		For i As Int32 = 0 To sFilename.Length - 1
			' Each surrogate pair in the file name becomes one rep character ("a", emoji, "b"
			' gives "a_b"); the extra increment skips the pair's second half. The directory part
			' is not scanned.
			If (Char.IsSurrogate(sFilename(i))) Then
				i += 1
				sb &= rep
			Else
				sb &= sFilename(i)
			End If
		Next

		Return Path.Combine(sDirectory, sb)
	End Function

	Public Shared Sub RegisterDLL(sFilePath As String)
		Using process As New Process()
			process.StartInfo.FileName = "regsvr32"
			' The path is quoted for spaces and /s keeps regsvr32 silent; WaitForExit then blocks
			' with no timeout.
			process.StartInfo.Arguments = """" & sFilePath & """ /s"
			process.StartInfo.UseShellExecute = False
			process.StartInfo.RedirectStandardOutput = True
			process.Start()
			process.WaitForExit()
		End Using
	End Sub

	Public Shared Function GetSubString(sSrc As String, sLeftSign As String, sRightSign As String) As String
		If String.IsNullOrEmpty(sSrc) Then Return Nothing

		' The search is case-insensitive. An empty left marker starts at the beginning and an
		' empty right marker runs to the end.
		Dim nLeft As Integer = If(String.IsNullOrEmpty(sLeftSign), 0, sSrc.IndexOf(sLeftSign, StringComparison.InvariantCultureIgnoreCase))
		If nLeft < 0 Then Return Nothing

		Dim nRight = If(String.IsNullOrEmpty(sRightSign), sSrc.Length, sSrc.IndexOf(sRightSign, nLeft + Len(sLeftSign), StringComparison.InvariantCultureIgnoreCase))
		If nRight < 0 Then Return Nothing

		' Returns only the text between the markers: "Name=[x]" with "[" and "]" gives "x", and a
		' missing marker gives Nothing.
		Return sSrc.Substring(nLeft + sLeftSign.Length, nRight - nLeft - sLeftSign.Length)
	End Function

	Public Shared Function ReadEmbeddedResource(sResourceName As String) As Stream
		' The resource is looked up in the assembly that called this method, not necessarily this
		' class's assembly.
		Dim assembly = System.Reflection.Assembly.GetCallingAssembly()
		Dim stream As Stream
		Try
			' Per the framework, a resource that isn't found gives Nothing without throwing; only
			' exceptions reach the catch.
			stream = assembly.GetManifestResourceStream(sResourceName)
		Catch
			Return Nothing
		End Try
		Return stream
	End Function

	Public Shared Function GetAdoptedFont(userSelectedLFont As CLogFont, sMyStringWithPossibleCyrilicArabicThaiLetters As String) As CLogFont
		Language.CheckFontName(userSelectedLFont.sFaceName, sMyStringWithPossibleCyrilicArabicThaiLetters)
		' The charset is forced to Unicode whatever Language.CheckFontName does with the face name
		' and text.
		userSelectedLFont.nCharSet = CLogFont.FontCharSet.UNICODE_CHARSET
		Return userSelectedLFont
	End Function

	Public Shared Function GetSizeFromPercentOfPageSize(percentSize As Decimal, pageWidth As Decimal, pageHeight As Decimal) As Decimal
		' The percent applies to the shorter page side: 10 on a 600 by 800 page gives 60.
		Return CDec(Math.Min(pageWidth, pageHeight) * percentSize / 100.0)
	End Function

	Public Shared Function IsURL(sFilePath As String) As Boolean
		If (String.IsNullOrEmpty(sFilePath)) Then Return False
		' Any path starting with "http" in any case counts, which covers "https" but also a local
		' name like "httpdocs".
		If (sFilePath.StartsWith("http", StringComparison.InvariantCultureIgnoreCase)) Then Return True
		Return False
	End Function

	Public Shared Function IContains(source As String, toCheck As String) As Boolean
		' Nothing on either side gives False rather than an exception; the comparison ignores
		' case.
		Return toCheck IsNot Nothing AndAlso source IsNot Nothing AndAlso source.IndexOf(toCheck, StringComparison.InvariantCultureIgnoreCase) >= 0
	End Function

	''' <summary>
	''' Sets DPI to a valid value.
	''' </summary>
	''' <param name="dpi">The DPI source value.</param>
	''' <returns>Valid DPI in the range from 54 to 16384.</returns>
	Public Shared Function DPItoValidValue(dpi As Decimal) As Int32
		' GdiPlus requires the image DPI value to be in the range [54, 16384]
		' But sometimes the images may have 0 or negative DPI value set.
		If dpi < 54 Then
			dpi = 54
		ElseIf dpi > 16384 Then
			dpi = 16384
		End If
		' CInt rounds half to even, so 96.5 gives 96 and 97.5 gives 98.
		Return CInt(dpi)
	End Function
End Class
