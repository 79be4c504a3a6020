' Converts a .vcf file into a PDF. The file text is split into card blocks, and each block is
' parsed into property lines made of an optional group, a name, parameters and a value. For each
' card, chosen properties are rendered as HTML rows into the first cell of a borderless two-cell
' Aspose.Words table, and PHOTO and LOGO base64 images go into the second cell. ConvertFile drives
' the sequence: apply the license, run LoadVCF, run GenerateDOC, then save as PDF. Row labels come
' from the shared m_cardItemsDict, and any property missing from it is not rendered.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography


Imports FCUtils
Imports ITaskProc
Imports Utils
Imports Aspose.Words

''' <summary>
''' CVCardHelper
''' </summary>
Friend Class CVCardHelper
	Implements IDisposable
	''' <summary>
	''' Typed as Object, so the SetLicense call made on it is resolved late.
	''' </summary>
	Private m_AsposeWordsLicense As Object
	''' <summary>
	''' Set by SetLicense so that the license is applied only once per helper instance.
	''' </summary>
	Private m_bInitialized As Boolean = False
	Private m_sLogFilePath As String = Nothing

	''' <summary>
	''' Maps property names to row labels for ExportItemToHTMLString. The lookup uses the default
	''' case-sensitive comparer. NOTE has an empty label, so its row shows the value beside an empty
	''' bold cell and no colon.
	''' </summary>
	Private Shared m_cardItemsDict As New Dictionary(Of String, String) From
						{
							{"FN", "Full name"},
							{"TITLE", "Job title"},
							{"ORG", "Company"},
							{"TEL", "Phone"},
							{"ADR", "Address"},
							{"EMAIL", "Email"},
							{"BDAY", "Birthday"},
							{"PHOTO", "Photo"},
							{"LOGO", "Logo"},
							{"URL", "Web page"},
							{"NOTE", ""}
						}

#Region "Class CVCardItem"

	''' <summary>
	''' One unfolded property line of a card, split into group, name, parameter list and value.
	''' </summary>
	Public Class CVCardItem
		Implements IDisposable
		Public m_sGroup As String = Nothing
		Public m_sName As String = Nothing
		Public m_saParams As List(Of String) = Nothing
		Public m_sValue As String = Nothing

		Public Sub Dispose() Implements IDisposable.Dispose
			m_sGroup = Nothing
			m_sName = Nothing
			m_saParams = Nothing
			m_sValue = Nothing
		End Sub

		''' <summary>
		''' Example: "item1.TEL;TYPE=WORK:+1 555:12" splits on ":" into three pieces, and the pieces
		''' after the first are rejoined as "+1 555:12" so that colons inside the value survive. The
		''' result is group "item1", name "TEL" and params ["TYPE=WORK"]. A line with no colon
		''' leaves m_sValue as Nothing.
		''' </summary>
		Public Sub New(sVCardItem As String)
			If Not String.IsNullOrEmpty(sVCardItem) Then
				Dim saPair = sVCardItem.Split(New String() {":"}, StringSplitOptions.None)
				Dim sTemp As String = saPair(0)
				For i = 1 To saPair.Count - 1
					If i > 1 Then
						m_sValue &= ":"
					End If
					m_sValue &= saPair(i)
				Next
				' With two or more dotted pieces, the first is the group and the second holds the
				' name and parameters, and any later pieces are ignored.
				Dim saGroupNameParams = sTemp.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)

				Dim sNameParams As String = Nothing
				If (saGroupNameParams.Count > 1) Then
					m_sGroup = saGroupNameParams(0)
					sNameParams = saGroupNameParams(1)
				Else
					sNameParams = saGroupNameParams(0)
				End If

				Dim saNameParams = sNameParams.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
				m_sName = saNameParams(0)

				' m_saParams stays Nothing when there are no parameters. GetItemValues uses ?. and
				' IsArrayContains checks for Nothing, so both handle this case.
				If (saNameParams.Count - 1) >= 1 Then
					m_saParams = New List(Of String)()
					For i = 1 To saNameParams.Count - 1
						m_saParams.Add(New String(saNameParams(i)))
					Next
				End If
			End If
		End Sub
	End Class
#End Region

#Region "Class CVCardItemValue"

	''' <summary>
	''' Copy of one property's value and parameters handed out by GetItemValues.
	''' </summary>
	Public Class CVCardItemValue
		Public m_sValue As String = Nothing
		Public m_saParams As String() = Nothing

		Public Sub New(sValue As String, saParams As String())
			m_sValue = sValue
			' Cloning the array means later changes to the caller's array do not reach this
			' object.
			m_saParams = TryCast(saParams?.Clone(), String())
		End Sub
	End Class
#End Region

#Region "Class CVCard"
	''' <summary>
	''' One parsed card. m_VCItems stays Nothing when the card text is empty.
	''' </summary>
	Public Class CVCard
		Implements IDisposable
		Public m_VCItems As List(Of CVCardItem) = Nothing

		Public Sub New(sVCard As String)
			If Not String.IsNullOrEmpty(sVCard) Then
				' Line ends are made LF, then folded lines (a line break followed by a space or
				' tab) are joined before splitting, so each entry is one whole property line.
				Dim saVCard As String() = sVCard.Replace(vbCrLf, vbLf).Replace(vbLf & " ", "").Replace(vbLf & vbTab, "").Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
				m_VCItems = New List(Of CVCardItem)()
				For Each sVCardItem As String In saVCard
					m_VCItems.Add(New CVCardItem(sVCardItem))
				Next
			End If
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If (Not IsNothing(m_VCItems)) Then
				For Each item As CVCardItem In m_VCItems
					item.Dispose()
				Next
			End If
		End Sub


		''' <summary>
		''' Compares whole elements without regard to case. A parameter such as "TYPE=WORK,VOICE"
		''' therefore matches neither "WORK" nor "Type=WORK".
		''' </summary>
		Private Function IsArrayContains(ByVal sArray As String(), ByVal sTemplate As String) As Boolean
			If (IsNothing(sArray) Or IsNothing(sTemplate)) Then
				Return False
			End If

			For Each sElement As String In sArray
				If String.Compare(sElement, sTemplate, True) = 0 Then
					Return True
				End If
			Next
			Return False
		End Function

		''' <summary>
		''' Get list of values for requested item
		''' </summary>
		''' <param name="sItemName"></param>
		''' <returns>List of CVCardItemValue</returns>
		Public Function GetItemValues(ByVal sItemName As String) As List(Of CVCardItemValue)
			' Names match without regard to case, and card order is kept. Repeated properties,
			' such as several TEL lines, each give one entry. The result is an empty list when
			' nothing matches and Nothing only for an empty name.
			If String.IsNullOrEmpty(sItemName) Then
				Return Nothing
			End If

			Dim retVals = New List(Of CVCardItemValue)()
			For Each item As CVCardItem In m_VCItems
				If String.Compare(item.m_sName, sItemName, True) = 0 Then
					retVals.Add((New CVCardItemValue(item.m_sValue, item.m_saParams?.ToArray())))
				End If
			Next

			Return retVals
		End Function

		''' <summary>
		''' Builds one table row for each matching value of the property, with the label in bold in
		''' the first cell.
		''' </summary>
		Public Function ExportItemToHTMLString(ByVal sItemName As String) As String
			Dim sHTMLString As String = ""
			Dim retVals = GetItemValues(sItemName)
			If Not IsNothing(retVals) AndAlso retVals.Count > 0 Then
				For Each item As CVCardItemValue In retVals

					Dim sValue As String = item.m_sValue
					If String.IsNullOrEmpty(sValue) Then
						sValue = ""
					End If

					Dim sItemDesc As String = Nothing
					Dim sParamsHTML As String = ""
					' The dictionary lookup is case-sensitive while GetItemValues is not, so a
					' name passed as "tel" finds items but gets no label and produces no rows.
					If m_cardItemsDict.TryGetValue(sItemName, sItemDesc) Then
						Select Case sItemName
							Case "BDAY"
								Try
									' Dashes are removed, so "1990-05-17" becomes "19900517",
									' parses with "yyyyMMdd" and is shown as a long date in the
									' current culture. If parsing fails, the raw value is kept.
									sValue = DateTime.ParseExact(sValue.Replace("-", ""), New String() {"yyyyMMdd", "yyyyMMddz"}, DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None).ToLongDateString()
								Catch ex As Exception
								End Try
								Exit Select
							' Example: params HOME and Type=PREF build "home, primary, ". This is
							' later trimmed to "(home, primary)", giving the label "Phone (home,
							' primary):".
							Case "TEL"
								If (IsArrayContains(item.m_saParams, "HOME") Or IsArrayContains(item.m_saParams, "Type=HOME")) Then
									sParamsHTML &= "home, "
								End If
								If (IsArrayContains(item.m_saParams, "WORK") Or IsArrayContains(item.m_saParams, "Type=WORK")) Then
									sParamsHTML &= "office, "
								End If
								If (IsArrayContains(item.m_saParams, "CELL") Or IsArrayContains(item.m_saParams, "Type=CELL")) Then
									sParamsHTML &= "mobile, "
								End If
								If (IsArrayContains(item.m_saParams, "PREF") Or IsArrayContains(item.m_saParams, "Type=PREF")) Then
									sParamsHTML &= "primary, "
								End If
								Exit Select
							Case "ADR"
								If (IsArrayContains(item.m_saParams, "HOME") Or IsArrayContains(item.m_saParams, "Type=HOME")) Then
									sParamsHTML &= "home, "
								End If
								If (IsArrayContains(item.m_saParams, "WORK") Or IsArrayContains(item.m_saParams, "Type=WORK")) Then
									sParamsHTML &= "office, "
								End If
								Exit Select
							Case "EMAIL"
								If (IsArrayContains(item.m_saParams, "HOME") Or IsArrayContains(item.m_saParams, "Type=HOME")) Then
									sParamsHTML &= "home, "
								End If
								If (IsArrayContains(item.m_saParams, "WORK") Or IsArrayContains(item.m_saParams, "Type=WORK")) Then
									sParamsHTML &= "office, "
								End If
								If (IsArrayContains(item.m_saParams, "PREF") Or IsArrayContains(item.m_saParams, "Type=PREF")) Then
									sParamsHTML &= "primary, "
								End If
								Exit Select
							Case "URL"
								' Removes vCard backslash escapes, so "\," becomes ",".
								sValue = sValue.Replace("\", "")
								If (IsArrayContains(item.m_saParams, "HOME") Or IsArrayContains(item.m_saParams, "Type=HOME")) Then
									sParamsHTML &= "homepage, "
								End If
								If (IsArrayContains(item.m_saParams, "WORK") Or IsArrayContains(item.m_saParams, "Type=WORK")) Then
									sParamsHTML &= "work, "
								End If
								If (IsArrayContains(item.m_saParams, "PREF") Or IsArrayContains(item.m_saParams, "Type=PREF")) Then
									sParamsHTML &= "primary, "
								End If
								Exit Select
							Case "NOTE"
								sValue = sValue.Replace("\", "")
								Exit Select

						End Select
						' Any works over the string's characters and is true for any non-empty
						' text. The trailing ", " left by the qualifier steps is trimmed here.
						If sParamsHTML.Any() Then
							sParamsHTML = sParamsHTML.TrimEnd(New Char() {","c, " "c})
							sParamsHTML = "(" + sParamsHTML + ")"
							sItemDesc = sItemDesc & " " & sParamsHTML
						End If
						If sItemDesc.Any Then
							sItemDesc &= ":"
						End If

						' Values that are empty after the BDAY and backslash handling produce no
						' row.
						If Not String.IsNullOrEmpty(sValue) Then
							sValue = sValue.TrimAffix(";", True, StringComparison.OrdinalIgnoreCase)
							' Only the value is HTML-encoded. Spaces become &nbsp; after
							' encoding so labels and values do not wrap inside the cell.
							sHTMLString &= "<tr><td><b>" & sItemDesc.Replace(" ", "&nbsp;") & "</b></td><td>" & System.Net.WebUtility.HtmlEncode(sValue).Replace(" ", "&nbsp;") & "</td></tr>"
						End If
					End If
				Next
			End If
			' An empty string means no value matched or the name has no label.
			Return sHTMLString
		End Function

	End Class

#End Region

	''' <summary>
	''' Reads the license from an embedded resource. It must run before the document is built, which
	''' ConvertFile ensures.
	''' </summary>
	Private Sub SetLicense()
		If (Not m_bInitialized) Then
			m_AsposeWordsLicense = New Aspose.Words.License()
			m_AsposeWordsLicense.SetLicense(CCommon.ReadEmbeddedResource("CaldaZa." & CAsposeWordsHelper.m_sLicenseFileName))
		End If
		m_bInitialized = True
	End Sub
	''' <summary>
	''' The log path is used for entry logging and passed on to output path generation.
	''' </summary>
	Public Sub New(sLogFilePath As String)
		m_sLogFilePath = sLogFilePath
	End Sub

#Region "IDisposable Support"
	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub
#End Region

	''' <summary>
	''' Returns Nothing for an empty path, a missing file or empty content; otherwise it returns a
	''' list that may be empty. Blocks are split on the case-sensitive "BEGIN:VCARD", while
	''' "END:VCARD" is searched without regard to case. A block with no end marker, such as text
	''' before the first BEGIN, is dropped, and so is a block whose text starts with the end marker
	''' (nIndex 0).
	''' </summary>
	Private Function LoadVCF(ByVal sFilePath As String) As List(Of CVCard)
		If String.IsNullOrEmpty(sFilePath) OrElse Not File.Exists(sFilePath) Then
			Return Nothing
		End If

		Dim sFileContent = File.ReadAllText(sFilePath)

		If String.IsNullOrEmpty(sFileContent) Then
			Return Nothing
		End If

		'split one file on separate cards
		Dim saCards = sFileContent.Split(New String() {"BEGIN:VCARD"}, StringSplitOptions.RemoveEmptyEntries)

		Dim sEndVCARD = "END:VCARD"

		Dim VCards = New List(Of CVCard)()
		For Each sCard As String In saCards
			Dim nIndex As Integer = sCard.LastIndexOf(sEndVCARD, StringComparison.InvariantCultureIgnoreCase)
			If nIndex > 0 Then
				sCard = sCard.Substring(0, nIndex)
				VCards.Add(New CVCard(sCard))
			End If
		Next
		Return VCards
	End Function


	''' <summary>
	''' Export selected values from vCard to html-formated string
	''' </summary>
	''' <param name="saVarNames">List what values need to export</param>
	''' <param name="vCard">vCard</param>
	''' <returns>vCard with selected values in string</returns>
	Private Function ExportCardToHTML(ByVal saVarNames As String(), ByVal vCard As CVCard) As String
		' Returns Nothing when either argument is missing. Rows are appended in the order of
		' saVarNames, so that array sets the display order.
		If IsNothing(saVarNames) Or IsNothing(vCard) Then
			Return Nothing
		End If

		' The table wrapper is always emitted, so the result is never empty. GenerateDOC therefore
		' inserts an empty table when no rows matched.
		Dim sAllItemsHTML = "<table width=100% style='font-family:""Segoe UI""'>"

		For Each sName As String In saVarNames
			sAllItemsHTML &= vCard.ExportItemToHTMLString(sName)
		Next

		sAllItemsHTML &= "</table>"

		Return sAllItemsHTML
	End Function

	''' <summary>
	''' Treats the value as base64 image data. Any decode or image error yields Nothing, which
	''' InsertImage then skips.
	''' </summary>
	Private Function LoadImage(ByVal item As CVCardItemValue) As System.Drawing.Image
		If IsNothing(item) OrElse String.IsNullOrEmpty(item.m_sValue) Then
			Return Nothing
		End If

		Try
			Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(item.m_sValue)))
		Catch ex As Exception

		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Scale Image and insert into the page
	''' </summary>
	''' <param name="img"></param>
	''' <param name="builder"></param>
	Private Function InsertImage(ByVal img As System.Drawing.Image, ByVal builder As Aspose.Words.DocumentBuilder) As Boolean
		If IsNothing(img) Or IsNothing(builder) Then
			Return False
		End If

		' Fits the image into a 200-by-200 box and keeps its aspect ratio. For 400x100, the scales
		' are 0.5 and 2; the smaller, 0.5, gives 200x50. Small images are enlarged, so 50x50
		' becomes 200x200.
		Dim nScaleXPercent As Double = 200 / img.Width
		Dim nScaleYPercent As Double = 200 / img.Height

		Dim nScalePercent As Double = Math.Min(nScaleXPercent, nScaleYPercent)

		Dim nNewImgWidth As Double = (CDbl(img.Width) * nScalePercent)
		Dim nNewImgHeight As Double = (img.Height * nScalePercent)

		builder.InsertImage(img, nNewImgWidth, nNewImgHeight)

		Return True
	End Function


	''' <summary>
	''' Answers only the ConvertFile procedure, declaring vcf input and PDF output; every other
	''' procedure gets NotImplemented.
	''' </summary>
	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As CHelperInfo, ByVal ls As CLoadingSettings) As Utils.RC
		Dim taskID As EProcID = dataExchange.procedureID

		Select Case taskID
			Case EProcID.ConvertFile
				dataExchange.srcFilesList = New List(Of EFileType)() From {EFileType.vcf}
				dataExchange.dstFilesList = New List(Of EFileType)() From {EFileType.Pdf}
				Return RC.Ok
			Case Else
		End Select

		Return RC.NotImplemented
	End Function

	''' <summary>
	''' Each card gets its own one-row, two-cell table with page breaks between cards.
	''' </summary>
	Private Function GenerateDOC(ByVal vCards As List(Of CVCard)) As Aspose.Words.Document
		Dim doc = New Aspose.Words.Document()
		Dim builder = New Aspose.Words.DocumentBuilder(doc)

		Dim pageSetup = builder.PageSetup
		pageSetup.Orientation = Aspose.Words.Orientation.Portrait
		pageSetup.PaperSize = Aspose.Words.PaperSize.A4
		pageSetup.LeftMargin = 30
		pageSetup.TopMargin = 50
		pageSetup.RightMargin = 30
		pageSetup.BottomMargin = 30


		'Table border lines
		builder.RowFormat.Borders.LineStyle = LineStyle.None

		Dim nCardNum As Integer = 1

		For Each vCard As CVCard In vCards

			builder.StartTable()
			builder.InsertCell()

			'Export text data to the first cell
			Dim sTextHTML As String = ExportCardToHTML(New String() {"FN", "TITLE", "ORG", "TEL", "EMAIL", "ADR", "BDAY", "URL"}, vCard)
			If Not String.IsNullOrEmpty(sTextHTML) Then
				builder.InsertHtml(sTextHTML)
			End If

			' NOTE is rendered as a separate table after a line break, so it sits below the
			' contact rows.
			sTextHTML = ExportCardToHTML(New String() {"NOTE"}, vCard)
			If Not String.IsNullOrEmpty(sTextHTML) Then
				builder.InsertHtml("<br>" & sTextHTML)
			End If


			builder.InsertCell()
			Dim photo = vCard.GetItemValues("PHOTO")
			If Not IsNothing(photo) Then
				For Each item As CVCardItemValue In photo
					' Using disposes each image after it is inserted and accepts the Nothing that
					' LoadImage returns on failure. PHOTO images come first and LOGO images follow
					' in the same cell.
					Using img = LoadImage(item)
						InsertImage(img, builder)
					End Using
				Next
			End If

			Dim logo = vCard.GetItemValues("LOGO")
			If Not IsNothing(logo) Then
				For Each item As CVCardItemValue In logo
					Using img = LoadImage(item)
						InsertImage(img, builder)
					End Using
				Next
			End If


			builder.EndRow()
			builder.EndTable()

			' With 3 cards, the count becomes 2 and then 3 after the first two cards, and each of
			' those is at most 3, so a break follows. After the last card it becomes 4 and no
			' break is added.
			nCardNum += 1
			If nCardNum <= vCards.Count Then
				builder.InsertBreak(BreakType.PageBreak)
			End If
		Next

		Return doc
	End Function


	Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As Utils.RC
		Const funcName As String = "CVCardHelper.ConvertFile()"
		CLogging.SpannedMsgToLog(m_sLogFilePath, funcName & " entry")

		' The license must be applied before GenerateDOC creates the document.
		SetLicense()

		Dim vCards = LoadVCF(dataExchange.sFile)

		' Both a missing or empty file and a file with no complete card block are reported as
		' ReadError.
		If IsNothing(vCards) OrElse vCards.Count < 1 Then
			Return RC.ReadError
		End If

		Dim doc = GenerateDOC(vCards)

		'Export in target format
		Dim targetFormat = CCommon.GetFileExt(dataExchange.SaveSettings)
		If IsNothing(targetFormat) Then
			Return RC.FileConvertingFailed
		End If


		' Exact type equality, so a subclass of CPDFSaveSettings is rejected with
		' FileFormatNotSupported.
		If dataExchange.SaveSettings.GetType() = GetType(CPDFSaveSettings) Then
			Dim pathGeneratorInfo = New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, targetFormat, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
			Dim sDstFilePath As String = Nothing

			Dim saveOptions As Aspose.Words.Saving.PdfSaveOptions = Aspose.Words.Saving.SaveOptions.CreateSaveOptions(Aspose.Words.SaveFormat.Pdf)

			' Uses PDF/A-1a when nPDFType is pdfa, and PDF 1.7 otherwise.
			saveOptions.Compliance = If(PDFType.pdfa = dataExchange.SaveSettings.nPDFType, Aspose.Words.Saving.PdfCompliance.PdfA1a, Aspose.Words.Saving.PdfCompliance.Pdf17)

			saveOptions.PreserveFormFields = True
			Dim pdfSaveSettings = DirectCast(dataExchange.SaveSettings, CPDFSaveSettings)
			If Not String.IsNullOrEmpty(pdfSaveSettings.sDstPassword) Then
				' The password becomes the user password, with no owner password given.
				saveOptions.EncryptionDetails = New Aspose.Words.Saving.PdfEncryptionDetails(pdfSaveSettings.sDstPassword, Nothing)
			End If
			saveOptions.PageSet = Aspose.Words.Saving.PageSet.All

			saveOptions.UseHighQualityRendering = True
			saveOptions.UseAntiAliasing = True
			'Save to File
			If CCommon.GenerateFilePath(pathGeneratorInfo, m_sLogFilePath, dataExchange.mw, sDstFilePath, CFileTools.m_nMaxPathLen) Then
				doc.Save(sDstFilePath, saveOptions)
				dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, CFileTools.GetFileLength(sDstFilePath), Nothing, dataExchange.mw.Clone(), 0, Nothing))
			Else
				dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
			End If
		Else
			Return RC.FileFormatNotSupported
		End If

		Return RC.Ok
	End Function
End Class
