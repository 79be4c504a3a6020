' Converts plain-text and source-code files into PDF documents or into re-paginated text files.
' ConvertFile reads the loading settings, detects the file's encoding with
' GetPlainTextFileEncoding, and wraps the content by character count with Text2ListFast. It then
' lays those lines out on fixed-size PDF pages and records which lines landed on each page, so
' text output reuses the same pagination. The PDF library must be initialized through SetLicense
' before any PDF object is created, and ConvertFile does this after validating the font. Text2List
' and the CalculateLineLength overloads offer width-based wrapping as an alternative, and
' FillHelperInfo reports the supported source and destination types.
#Region "Imports"

Imports System.Drawing
Imports System.IO
Imports System.Text

Imports Patagames.Pdf
Imports Patagames.Pdf.Enums
Imports Patagames.Pdf.Net

Imports ImageHandler


#End Region 'Imports

Public Class CTEXTHelper
    Implements IDisposable

#Region "Members"

    ''' <summary>
    ''' Guards SetLicense so that PdfCommon.Initialize runs at most once per instance.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Receives error messages from ConvertFile and is also passed to output path generation.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing

#End Region 'Members

#Region "Constructor & destructor"

    ''' <summary>
    ''' Has nothing to release; the instance holds only a flag and a path string.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

#End Region 'Constructor & destructor

#Region "Protected functions"

    ''' <summary>
    ''' Initializes the PDF library with the key held by CPDFiumHelper on the first call only. It
    ''' must run before PdfDocument.CreateNew or any font or text object is used.
    ''' </summary>
    Private Sub SetLicense()
        If m_bInitialized = False Then
            Patagames.Pdf.Net.PdfCommon.Initialize(CPDFiumHelper.m_sLicenseKey)
        End If
        m_bInitialized = True
    End Sub

    Public Sub New(sLogFilePath As String)
        m_sLogFilePath = sLogFilePath
    End Sub

#End Region 'Protected functions

#Region "Public functions"

#Region "Static functions"

    ''' <summary>
    ''' Picks the encoding in three stages. A byte-order mark wins first, then a UTF-8 validity
    ''' scan, and finally the requested code page. The buffer is declared with five bytes and
    ''' receives up to four; a file shorter than four bytes leaves the rest as zeros.
    ''' </summary>
    Public Shared Function GetPlainTextFileEncoding(sFile As String, defaultCodePage As Integer) As Encoding
        Dim buf(4) As Byte
        Using sr As FileStream = New FileStream(sFile, FileMode.Open, FileAccess.Read)
            sr.Read(buf, 0, 4)
        End Using

        ' Marks are tested in order and the first match wins: 2B 2F 76 for UTF-7, EF BB BF for
        ' UTF-8, FF FE for UTF-16 little-endian, and FE FF for UTF-16 big-endian.
        If buf(0) = &H2B And buf(1) = &H2F And buf(2) = &H76 Then
            Return System.Text.Encoding.UTF7
        ElseIf buf(0) = &HEF And buf(1) = &HBB And buf(2) = &HBF Then
            Return System.Text.Encoding.UTF8
        ElseIf buf(0) = &HFF And buf(1) = &HFE Then
            Return System.Text.Encoding.Unicode
        ElseIf buf(0) = &HFE And buf(1) = &HFF Then
            Return System.Text.Encoding.BigEndianUnicode
        ElseIf buf(0) = 0 And buf(1) = 0 And buf(2) = &HFE And buf(3) = &HFF Then
            Return System.Text.Encoding.UTF32
        Else
            ' Without a mark, the whole file is read again and validated as UTF-8 sequence by
            ' sequence.
            Dim arrBuff() As Byte = System.IO.File.ReadAllBytes(sFile)
            Dim lLen = (New FileInfo(sFile)).Length
            Dim nPos As Integer = 0
            Dim bUTF8 As Boolean = False

            ' Each lead byte selects a sequence length: up to 7F is one byte, C2 to DF needs one
            ' continuation byte (80 to BF), E0 to EF needs two, and F0 to F4 needs three. For
            ' example, bytes 41 C3 A9 42 step to 1, then to 3 with bUTF8 set, and then stop
            ' because 3 is not below 4 - 1, so UTF-8 is returned.
            While nPos < (lLen - 1)
                If arrBuff(nPos) <= &H7F Then
                    nPos += 1
                ElseIf arrBuff(nPos) >= &HC2 And arrBuff(nPos) <= &HDF And arrBuff(nPos + 1) >= &H80 And arrBuff(nPos + 1) < &HC0 Then
                    nPos += 2
                    bUTF8 = True
                ElseIf nPos + 2 < lLen AndAlso (arrBuff(nPos) >= &HE0 And arrBuff(nPos) <= &HEF And arrBuff(nPos + 1) >= &H80 And arrBuff(nPos + 1) < &HC0 And arrBuff(nPos + 2) >= &H80 And arrBuff(nPos + 2) < &HC0) Then
                    nPos += 3
                    bUTF8 = True
                ElseIf nPos + 3 < lLen AndAlso (arrBuff(nPos) >= &HF0 And arrBuff(nPos) <= &HF4 And arrBuff(nPos + 1) >= &H80 And arrBuff(nPos + 1) < &HC0 And arrBuff(nPos + 2) >= &H80 And arrBuff(nPos + 2) < &HC0 And arrBuff(nPos + 3) >= &H80 And arrBuff(nPos + 3) < &HC0) Then
                    nPos += 4
                    bUTF8 = True
                Else
                    ' One invalid sequence clears the flag even after earlier valid ones, so a
                    ' mostly UTF-8 file with a stray byte falls back to the code page. A pure
                    ' ASCII file also ends here, since bUTF8 is only set by multi-byte sequences.
                    bUTF8 = False
                    Exit While
                End If
            End While

            If bUTF8 Then
                Return System.Text.Encoding.UTF8
            Else
                '/////////////////////////////////////////////////////////////////
                ' Default encoding

                If -1 = defaultCodePage Then
                    '/////////////////////////////////////////////////////////////////
                    ' Default encoding

                    Return System.Text.Encoding.Default
                Else
                    '/////////////////////////////////////////////////////////////////
                    ' Exhibition defined encoding

                    Try
                        ' GetEncoding throws for an unknown or unsupported code page, and the
                        ' catch then falls back to the system default.
                        Return System.Text.Encoding.GetEncoding(defaultCodePage)
                    Catch ex As Exception
                        Return System.Text.Encoding.Default
                    End Try
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Used by both wrappers after a rewind to decide whether the character at the break point is
    ''' consumed by the break or re-read on the next line.
    ''' </summary>
    Public Shared Function IsSpaceOrEndline(ch As Char) As Boolean
        Select Case ch
            Case ControlChars.Cr, ControlChars.Lf, " "c
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Wraps text by measured width. A line is cut once it reaches 95% of pgWidth, at the last
    ''' space when there is one. It returns Nothing for empty input or a non-positive width. Because
    ''' fnt is typed Object, the CalculateLineLength overload is chosen at run time from fnt's
    ''' actual type.
    ''' </summary>
    Public Shared Function Text2List(sBuff As String, pgWidth As Decimal, bSkipEndLines As Boolean, fnt As Object, fontSize As Decimal, Optional gr As Graphics = Nothing) As List(Of String)
        If String.IsNullOrEmpty(sBuff) Then
            Return Nothing
        End If
        If pgWidth <= 0 Then
            Return Nothing
        End If

        Dim nSrcLineLen As Integer = sBuff.Length
        Dim saLines As New List(Of String)
        Dim sbCurLine As New System.Text.StringBuilder(sBuff.Length)
        Dim lineLength As Decimal = 0.0
        ' Holds the index within sbCurLine of the most recent space, or -1 when the current line
        ' has none.
        Dim pos As Integer = -1

        For i As Integer = 0 To nSrcLineLen - 1
            ' The check runs before the next character is read, so the cut happens one character
            ' after the width limit is passed.
            If lineLength >= pgWidth * 0.95 Then
                If pos < 0 Then pos = sbCurLine.Length
                Dim lenToRewind As Integer = sbCurLine.Length - pos

                Dim s As String = sbCurLine.ToString
                s = s.Substring(0, pos)
                saLines.Add(s)
                lineLength = 0.0
                sbCurLine.Clear()
                pos = -1

                ' Moves i back to the source position of the remembered space. For example, with
                ' the line "ab c" and pos 2, i goes from 4 to 2 (the space), and Continue For
                ' resumes at "c", so "ab" is emitted and the space is dropped. Without a space,
                ' lenToRewind is 0 and the extra decrement makes the current character be read
                ' again on the new line.
                i -= lenToRewind
                If Not IsSpaceOrEndline(sBuff(i)) Then i -= 1
                Continue For
            End If

            Dim ch As Char = sBuff(i)
            Select Case ch
                ' A carriage return is ignored here, and only a line feed ends a line.
                Case ControlChars.Cr
                    Continue For

                Case ControlChars.Lf
                    If sbCurLine.Length > 0 Then
                        saLines.Add(sbCurLine.ToString)
                    Else
                        ' An empty line is stored as a single space rather than an empty string.
                        saLines.Add(" ")
                    End If
                    lineLength = 0.0
                    sbCurLine.Clear()
                    pos = -1
                    Continue For

                Case Else
                    If ch = " "c Then
                        pos = sbCurLine.Length
                    End If

                    sbCurLine.Append(ch)
                    ' Measures the whole current line again after each character, not just the
                    ' added glyph.
                    lineLength = CTEXTHelper.CalculateLineLength(sbCurLine.ToString, fnt, fontSize, gr)
                    Continue For
            End Select
        Next
        ' bSkipEndLines drops a trailing empty remainder. Otherwise the last line is always added,
        ' even when it is empty.
        If bSkipEndLines Then
            If sbCurLine.Length > 0 Then
                saLines.Add(sbCurLine.ToString)
            End If
        Else
            saLines.Add(sbCurLine.ToString)
        End If

        Return saLines
    End Function

    ''' <summary>
    ''' Measures by creating a PDF text object at the origin and taking its bounding box width; gr
    ''' is not used.
    ''' </summary>
    Public Shared Function CalculateLineLength(str As String, fnt As PdfFont, fontSize As Decimal, gr As Graphics) As Single
        Dim result As Single = 0

        '/////////////////////////////////////////////////////////////////
        ' Get width for each line

        Dim pdfText As PdfTextObject = PdfTextObject.Create(str, 0, 0, fnt, fontSize)
        result = pdfText.BoundingBox.Width
        Return result
    End Function

    ''' <summary>
    ''' Measures with GDI, where the size comes from the Font itself and fontSize is ignored.
    ''' Without a Graphics it returns 0, so Text2List given a Font and no gr never wraps by width.
    ''' </summary>
    Public Shared Function CalculateLineLength(str As String, fnt As Font, fontSize As Decimal, gr As Graphics) As Single
        Dim result As Single = 0.0
        If IsNothing(gr) Then
            Return result
        End If

        '/////////////////////////////////////////////////////////////////
        ' Get width for each line

        Dim sizeF As SizeF = gr.MeasureString(str, fnt)
        result = sizeF.Width
        Return result
    End Function

    ''' <summary>
    ''' Wraps by character count. A line may reach nMaxLineLength + 1 characters before the check
    ''' fires. For example, with a limit of 3, "abcdef" yields "abcd", then i is rewound so "e"
    ''' starts the next line. It returns Nothing for empty input or a limit below 1.
    ''' </summary>
    Public Shared Function Text2ListFast(sBuff As String, nMaxLineLength As Integer, bSkipEndLines As Boolean) As List(Of String)
        If String.IsNullOrEmpty(sBuff) Then
            Return Nothing
        End If
        If nMaxLineLength < 1 Then
            Return Nothing
        End If

        Dim nSrcLineLen As Integer = sBuff.Length
        Dim saLines As New List(Of String)
        Dim sbCurLine As New System.Text.StringBuilder(nMaxLineLength)
        Dim lineLength As Integer = 0
        Dim pos As Integer = -1

        For i As Integer = 0 To nSrcLineLen - 1
            If lineLength > nMaxLineLength Then
                If pos < 0 Then pos = sbCurLine.Length
                Dim lenToRewind As Integer = sbCurLine.Length - pos

                Dim s As String = sbCurLine.ToString
                s = s.Substring(0, pos)
                saLines.Add(s)
                lineLength = 0
                sbCurLine.Clear()
                pos = -1

                i -= lenToRewind
                If Not IsSpaceOrEndline(sBuff(i)) Then i -= 1
                Continue For
            End If

            Dim ch As Char = sBuff(i)
            Select Case ch
                ' Each CR and each LF ends a line, even an empty one, so a CR LF pair would add a
                ' blank line; ConvertFile collapses CR LF to CR before calling.
                Case ControlChars.Cr, ControlChars.Lf
                    saLines.Add(sbCurLine.ToString)
                    lineLength = 0
                    sbCurLine.Clear()
                    pos = -1
                    Continue For

                ' A form feed ends any pending line and is then emitted as a line of its own.
                ' ConvertFile treats that line as a page break.
                Case ControlChars.FormFeed
                    If sbCurLine.Length > 0 Then saLines.Add(sbCurLine.ToString)
                    saLines.Add(vbFormFeed)
                    lineLength = 0
                    sbCurLine.Clear()
                    pos = -1
                    Continue For

                ' A vertical tab is appended like an ordinary character but is never recorded as a
                ' break point.
                Case ControlChars.VerticalTab

                Case Else
                    If ch = " "c Then
                        pos = sbCurLine.Length
                    End If
            End Select

            sbCurLine.Append(ch)
            lineLength += 1
        Next
        If bSkipEndLines Then
            If sbCurLine.Length > 0 Then
                saLines.Add(sbCurLine.ToString)
            End If
        Else
            saLines.Add(sbCurLine.ToString)
        End If

        Return saLines
    End Function

#End Region 'Static functions

    ''' <summary>
    ''' Validates input, reads the TEXT.* settings, and checks the font before initializing the PDF
    ''' library. Each failure returns its own RC code. PDF output and text output share one layout
    ''' pass over PDF pages.
    ''' </summary>
    Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ls As CLoadingSettings) As Utils.RC
        If IsNothing(ls) Then Return Utils.RC.InvalidParameter

        If CFileTools.GetFileLength(dataExchange.sFile) = 0 Then Return Utils.RC.FileHasZeroLength

        Dim paperSize As Printing.PaperSize = ls.GetValue("TEXT.PaperSize")
        Dim margins As CPageMargins = ls.GetValue("TEXT.PageMargins")
        Dim fontSize As Decimal = ls.GetValue("TEXT.FontSize")
        Dim color As Color = ls.GetValue("TEXT.Color")
        Dim fontColor As FS_COLOR = CCommon.Color2FSColor(color)
        ' The setting is a factor of the font size. For example, 0.5 at size 12 adds 6 units
        ' between lines.
        Dim lineSpacing As Decimal = ls.GetValue("TEXT.LineSpacing") * fontSize
        Dim logFnt As CLogFont = ls.GetValue("TEXT.LogFont")
        Dim bItalic As Boolean = (logFnt.nFlags And CLogFont.FontFlags.PDFFONT_ITALIC) = CLogFont.FontFlags.PDFFONT_ITALIC
        Dim bBold As Boolean = logFnt.nWeight > CLogFont.FontWeight.FW_NORMAL
        Dim codePage As Integer = ls.GetValue("TEXT.CodePage")

        If IsNothing(logFnt) OrElse String.IsNullOrEmpty(logFnt.sFaceName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CTEXTHelper.ConvertFile() error: Invalid font data!")
            Return Utils.RC.InvalidParameter
        End If
        SetLicense()

        ' Only these extensions are converted; any other returns InvalidConversion.
        Select Case CFileTools.GetFileExt(dataExchange.sFile).ToLower
            Case ".txt", ".vbs", ".php", ".vb", ".cmd",
                    ".bat", ".cpp", ".h", ".java", ".xml"
                Dim stEncoding As Encoding = CTEXTHelper.GetPlainTextFileEncoding(dataExchange.sFile, codePage)
                Using sr As New StreamReader(dataExchange.sFile, stEncoding)
                    Dim buff As String = sr.ReadToEnd

                    ' An empty file becomes one space, because Text2ListFast returns Nothing for
                    ' empty input, and that would surface as BadData.
                    If buff.Length = 0 Then buff = " "

                    Dim ext As String = CCommon.GetFileExt(dataExchange.SaveSettings)
                    If IsNothing(ext) Then Return Utils.RC.InvalidConversion

                    ' Collapsed to one CR so that each line break yields one line from
                    ' Text2ListFast instead of a line plus a blank one.
                    buff = buff.Replace(vbCrLf, vbCr)
                    ' Only PDF output drops a trailing empty line; text output keeps it.
                    Dim bSkipEndLines As Boolean = (dataExchange.SaveSettings.GetType Is GetType(CPDFSaveSettings))
                    Select Case dataExchange.SaveSettings.GetType
                        Case GetType(CPDFSaveSettings), GetType(CTEXTSaveSettings)

                            ' Holds one list of lines per page. Text output writes these lists, so
                            ' its pagination matches the PDF layout.
                            Dim saResultLines As New List(Of List(Of String))()
                            Using pdfDoc As PdfDocument = PdfDocument.CreateNew()
                                Dim pgHeight As Decimal = CCommon.Points2PDF(paperSize.Height)
                                Dim pgWidth As Decimal = CCommon.Points2PDF(paperSize.Width)
                                Dim saCurPageLines As List(Of String) = Nothing
                                Dim nLineIndex As Integer = 0
                                ' Each pass adds one page and fills it from nLineIndex until the
                                ' bottom margin or a form feed is reached. The loop repeats while
                                ' lines remain.
                                Do
                                    pdfDoc.Pages.InsertPageAt(pdfDoc.Pages.Count, pgWidth, pgHeight)
                                    saResultLines.Add(New List(Of String))
                                    Dim saCur As List(Of String) = saResultLines(saResultLines.Count - 1)
                                    Using pdfPage As PdfPage = pdfDoc.Pages(pdfDoc.Pages.Count - 1)
                                        pdfPage.MediaBox = New FS_RECTF(0, pgHeight, pgWidth, 0)
                                        pdfPage.CropBox = New FS_RECTF(0, pgHeight, pgWidth, 0)

                                        Dim fnt As PdfFont = PdfFont.CreateFont(pdfDoc, logFnt.sFaceName, logFnt.nCharSet, bBold, bItalic, logFnt.bVertical)
                                        Dim y As Decimal

                                        '/////////////////////////////////////////////////////////////////
                                        ' Try to fill each line with text

                                        If IsNothing(saCurPageLines) Then
                                            ' Estimate characters in line
                                            Dim pdfText = PdfTextObject.Create(buff, 0, 0, fnt, fontSize)
                                            Dim maxLineWidth As Decimal = pgWidth - CCommon.Points2PDF(margins.left + margins.right)
                                            Dim nMaxLineLength As Integer = maxLineWidth * buff.Length / pdfText.BoundingBox.Width
                                            saCurPageLines = CTEXTHelper.Text2ListFast(buff, nMaxLineLength, bSkipEndLines)
                                        End If

                                        ' This is reached when the estimated limit rounds below 1,
                                        ' which makes Text2ListFast return Nothing.
                                        If IsNothing(saCurPageLines) Then Return Utils.RC.BadData

                                        ' The first baseline sits one font size below the top
                                        ' margin.
                                        y = pgHeight - CCommon.Points2PDF(margins.top) - fontSize

                                        For j As Integer = nLineIndex To saCurPageLines.Count - 1
                                            Dim sLine As String = saCurPageLines(j)
                                            nLineIndex = j
                                            saCur.Add(sLine)

                                            ' The form-feed line is already stored in saCur, so
                                            ' text output keeps the marker. The next page starts
                                            ' after it.
                                            If vbFormFeed = sLine Then
                                                nLineIndex += 1
                                                Exit For
                                            End If

                                            Dim text As PdfTextObject = Nothing
                                            ' Non-empty lines are drawn and advance by the larger
                                            ' of the font size and the glyph box height. Empty
                                            ' lines advance by the font size alone; both add the
                                            ' spacing.
                                            If sLine.Any Then
                                                text = PdfTextObject.Create(sLine, CCommon.Points2PDF(margins.left), y, fnt, fontSize)
                                                text.FillColor = fontColor

                                                pdfPage.PageObjects.Add(text)
                                                y = y - (Math.Max(fontSize, text.BoundingBox.Height) + lineSpacing)
                                            Else
                                                y = y - (fontSize + lineSpacing)
                                            End If

                                            ' The line that crossed the bottom margin is already
                                            ' drawn, so the next page starts after it.
                                            If y <= CCommon.Points2PDF(margins.bottom) Then
                                                nLineIndex += 1
                                                Exit For
                                            End If
                                            ' When the loop runs to the end, this leaves
                                            ' nLineIndex equal to Count, which ends the page loop.
                                            nLineIndex = j + 1
                                        Next

                                        ' Writes the added text objects into the page content so
                                        ' that they appear in the saved document.
                                        pdfPage.GenerateContent()
                                    End Using
                                Loop While nLineIndex < saCurPageLines.Count

                                Select Case dataExchange.SaveSettings.GetType
                                    Case GetType(CPDFSaveSettings)
                                        ' Page number and page count 0 request a single output
                                        ' path.
                                        Dim pgNumSett As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, ext,
                                                                                0, dataExchange.SaveSettings.sOutFolder, 0, "")

                                        Dim sOutFile As String = Nothing
                                        ' When no path is produced, nothing is written. A
                                        ' zero-length entry is recorded and Ok is still returned.
                                        If Not CCommon.GenerateFilePath(pgNumSett, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
                                            dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                                            Return Utils.RC.Ok
                                        End If

                                        ' Saved as a full, non-incremental document.
                                        pdfDoc.Save(sOutFile, SaveFlags.NoIncremental, 0)
                                        dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                                    Case GetType(CTEXTSaveSettings)
                                        ' AsIs writes every page's lines to one file, and Split
                                        ' writes one file per page. Any other mode returns
                                        ' UnsupportedFeature.
                                        Select Case dataExchange.SaveSettings.nMultipageMode
                                            Case EMultipageMode.AsIs
                                                Dim pgNumSett As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, ext,
                                                                                        0, dataExchange.SaveSettings.sOutFolder, 0, "")

                                                Dim sOutFile As String = Nothing
                                                If Not CCommon.GenerateFilePath(pgNumSett, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
                                                    dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                                                    Return Utils.RC.Ok
                                                End If

                                                ' The writer opens in append mode, so content
                                                ' already at that path is kept and the new lines
                                                ' follow it.
                                                Using fs As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(sOutFile, True)
                                                    For Each yal In saResultLines ' ya = yet another :-)
                                                        For Each item As String In yal
                                                            fs.WriteLine(item)
                                                        Next
                                                    Next
                                                End Using

                                                dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                                            Case EMultipageMode.Split
                                                Dim nPgNbr As Integer = 0
                                                Dim nPgCount As Integer = saResultLines.Count
                                                For Each yal In saResultLines ' ya = yet another :-)
                                                    nPgNbr += 1

                                                    ' Passes the page number and total count to the path
                                                    ' generator so that each page gets its own file
                                                    ' name.
                                                    Dim pgNumSett As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, ext,
                                                                                        nPgNbr, dataExchange.SaveSettings.sOutFolder, nPgCount, "")

                                                    Dim sOutFile As String = Nothing
                                                    ' A page without a path is recorded with zero length
                                                    ' and skipped, and the remaining pages are still
                                                    ' written.
                                                    If Not CCommon.GenerateFilePath(pgNumSett, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
                                                        dataExchange.saOutFilesList.Add(New CFileData(sOutFile, 0, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                                                        Continue For
                                                    End If

                                                    Using fs As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(sOutFile, True)
                                                        For Each item As String In yal
                                                            fs.WriteLine(item)
                                                        Next
                                                    End Using

                                                    dataExchange.saOutFilesList.Add(New CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                                                Next

                                            Case Else
                                                Return Utils.RC.UnsupportedFeature
                                        End Select
                                End Select
                            End Using
                            ' Reached for both PDF and text output, after the document has been
                            ' disposed.
                            Return Utils.RC.Ok

                        Case Else
                            ' Save settings of any other type are rejected.
                            Return Utils.RC.UnsupportedFileType
                    End Select
                End Using

            Case Else
                Return Utils.RC.InvalidConversion
        End Select
    End Function

    ''' <summary>
    ''' Fills source and destination types only for ConvertFile, as Text and Xml to Pdf and Text;
    ''' appInfo and ls are not used.
    ''' </summary>
    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As CLoadingSettings) As Utils.RC
        Dim rc As Utils.RC

        Select Case dataExchange.procedureID
            Case EProcID.ConvertFile
                dataExchange.srcFilesList = New List(Of EFileType) From {EFileType.Text, EFileType.Xml}
                dataExchange.dstFilesList = New List(Of EFileType) From {EFileType.Pdf, EFileType.Text}
                rc = Utils.RC.Ok

            Case Else
                rc = Utils.RC.UnsupportedFeature

        End Select

        Return rc
    End Function

#End Region 'Public functions

End Class
