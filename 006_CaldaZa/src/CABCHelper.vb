' Wraps the ABCpdf library as a per-call document helper that opens one source file, runs one task
' on it and closes it again. The tasks are page counting, color and blank-page detection, barcode
' reading, listing or extracting attachments, conversion to PDF, XPS, TIFF, PNG, JPEG or text,
' signing, and printing. Each public entry point stores the loading settings and hands a
' processing function to ProcessFile. ProcessFile installs the license, sets up progress grains
' and opens the file through OpenFile and ReadFile, which pick an HTML, image, text or
' password-trying loader by extension; it then runs the function and disposes the document. Page
' edits rebuild a page by drawing it into a temporary Doc and back at the same index. The two
' print paths share the m_PRN_* fields and m_PRNpagesList with printer callbacks, so those must be
' filled before the print framework calls back.
#Region " Imports "

Imports System.IO
Imports System.Drawing
Imports WebSupergoo.ABCpdf10
Imports ITaskProc
#End Region

Friend Class CABCHelper : Inherits CPrintingBase

#Region " declaration "
    ''' <summary>
    ''' License key handed to XSettings.InstallLicense by SetLicense; being Shared, one value serves
    ''' every instance of the helper.
    ''' </summary>
    Public Shared m_sLicenseKey = "[ABCPDF-LICENSE-KEY]"
    ''' <summary>
    ''' Folder where ReadFile writes the temporary HTML file built from plain-text sources before
    ''' that file is loaded by the HTML engine.
    ''' </summary>
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Timeout copied from the global settings, whose field name says milliseconds; it is written
    ''' into HtmlOptions.Timeout and XReadOptions.Timeout on every load, including the ExtraChecks
    ''' retry.
    ''' </summary>
    Private m_nABCTimeout As Integer = 0
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Set by SetLicense after the first install attempt, whether or not it succeeded, so later
    ''' calls skip the install; Dispose clears it, so the next ProcessFile installs the license
    ''' again.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Assigned by every public entry point before ProcessFile runs; the loaders, renderers and
    ''' page-range code read keys such as PDF.DrawAnnotations, SkipRepeatedPages and TEXT.CodePage
    ''' from it, so it must be set before any document work starts.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    ''' <summary>
    ''' Document being printed, shared with QueryPageSettings, PrintPage, SetPageSource and
    ''' CreateXPSForPrinting; the print paths assign it only after the collage step, which may
    ''' replace the document, so the callbacks always see the final pages.
    ''' </summary>
    Private m_PRN_abcDoc = Nothing
    ''' <summary>
    ''' Password that opened the current source, or Nothing when it opened without one; OpenFile
    ''' clears it for every file, and a destination password of "{*SrcPwd}" in conversion or signing
    ''' resolves to this value.
    ''' </summary>
    Private m_sSrcPwdValue As String = Nothing
    ''' <summary>
    ''' Macro wrapper taken from the data exchange object by the public entry points and passed to
    ''' the watermark drawing in PrintPage.
    ''' </summary>
    Private m_MacrosWrapper = Nothing

    ' Printing...
    Private m_nPDFPrintMode As EPDFPrintAPI = EPDFPrintAPI.ePrintDocument
#End Region

#Region " new "
    ''' <summary>
    ''' Initializes a new instance of the <see cref="CABCHelper"/> class.
    ''' </summary>
    ''' <param name="sHelperFolder">The s helper folder.</param>
    ''' <param name="gs">The gs.</param>
    ''' <param name="pa">The pa.</param>
    Public Sub New(sHelperFolder As String, gs As ITaskProc.CGlobalSettings, pa As CPrintersAbilities)
        ' Copies log path, timeout, print mode and progress callback out of the global settings
        ' and keeps the printer abilities object in the inherited field used by both print paths
        ' and SetPageSource; no document is opened and no license is installed here.
        m_sLogFilePath = gs.m_sLogFilePath
        m_nABCTimeout = gs.nTimeoutInMilliseconds
        m_sHelperFolder = sHelperFolder
        m_PrintersAbilities = pa
        m_nPDFPrintMode = gs.m_nPDFPrintMode
        m_Callback = gs.Callback
    End Sub
#End Region

#Region " Dispose "
    Public Overrides Sub Dispose()
        ' Only marks the license as not installed; documents are disposed per call by ProcessFile
        ' through CloseDoc and are not held between calls.
        m_bInitialized = False
    End Sub
#End Region

#Region " LoadHTML "
    ''' <summary>
    ''' Loads the HTML.
    ''' </summary>
    ''' <param name="abcDoc">ABCpdf Doc reference.</param>
    ''' <param name="sFile">Source HTML file name.</param>
    ''' <param name="nEngineType">Type of ABCpdf engine.</param>
    ''' <returns>Return code.</returns>
    Private Function LoadHTML(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, sFile As String, nEngineType As Integer) As Utils.RC
        ' The Doc is created before the Try, and on failure it is disposed but left in the ByRef
        ' parameter, so a caller may use abcDoc only when Ok comes back.
        abcDoc = New WebSupergoo.ABCpdf10.Doc
        Try
            ' The drawing rectangle is set to the whole media box so the rendered HTML fills the
            ' page area.
            abcDoc.Rect.SetRect(abcDoc.MediaBox)

            Dim uri As New Uri(sFile)
            ' nEngineType goes straight into the HTML engine option; every call in this file
            ' passes 0.
            abcDoc.HtmlOptions.Engine = nEngineType
            abcDoc.HtmlOptions.Timeout = m_nABCTimeout
            ' AddImageUrl renders the first page of the HTML; while Chainable reports remaining
            ' content, a new page is added and the rest is chained onto it, so long content flows
            ' over several pages. Example: content three pages long gives the first render plus
            ' two loop passes, three pages in all.
            Dim nTheID As Integer = abcDoc.AddImageUrl(uri.ToString())
            Do While abcDoc.Chainable(nTheID)
                abcDoc.Page = abcDoc.AddPage
                nTheID = abcDoc.AddImageToChain(nTheID)
            Loop
            Return Utils.RC.Ok
        Catch ex As Exception
            ' Any failure, such as a malformed URI, an engine timeout or a render error, is logged
            ' here and falls through to disposal and BadOpen.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.LoadHTML('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try
        ' Disposal happens only on the failure path; on success the Doc belongs to the caller,
        ' which closes it through CloseDoc.
        abcDoc.Dispose()

        Return Utils.RC.BadOpen
    End Function

#End Region

#Region " MyDoc, LoadDoc, ReadFile "
    ''' <summary>
    ''' Loads the doc.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <param name="sFile">The s file.</param>
    ''' <param name="xr">The xr.</param>
    ''' <returns></returns>
    Private Function LoadDoc(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, sFile As String, xr As WebSupergoo.ABCpdf10.XReadOptions) As Utils.RC
        ' The timeout is written into the caller's options object, so it also applies to the
        ' ExtraChecks retry below and stays set on xr for later password attempts.
        xr.Timeout = m_nABCTimeout
        abcDoc = New WebSupergoo.ABCpdf10.Doc
        Try
            abcDoc.Read(sFile, xr)
            Return Utils.RC.Ok
        Catch ex As Exception
            ' The error kind is recognised only from the lower-cased exception message; a library
            ' message with any other wording lands in Case Else and is retried with ExtraChecks.
            Select Case ex.Message.ToLower
                Case "pdf password is incorrect."
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.LoadDoc('" & sFile & "') throws an exception: '" & ex.Message & "'")
                    ' IncorrectPassword makes OpenEncriptedFile try the next password instead of
                    ' giving up on the file.
                    Return Utils.RC.IncorrectPassword
                Case "application did not respond within timeout."
                    CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.LoadDoc('" & sFile & "') throws an exception: '" & ex.Message & "'")
                    ' A timeout is reported as PluginTimeout and not retried, since a second read
                    ' would likely hit the same limit.
                    Return Utils.RC.PluginTimeout
                Case Else
                    ' Only one retry is made: when the first read already had ExtraChecks on, the
                    ' code goes straight to BadOpen. The flag is put back to False on both
                    ' outcomes so the shared options object returns to its default before the next
                    ' password is tried.
                    If False = xr.ExtraChecks Then
                        ' Try to read additionally with ExtraChecks property
                        xr.ExtraChecks = True
                        Try
                            ' The retry reads into the same Doc object that the failed first read
                            ' used.
                            abcDoc.Read(sFile, xr)
                            xr.ExtraChecks = False
                            Return Utils.RC.Ok
                        Catch ex1 As Exception
                            xr.ExtraChecks = False
                            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.LoadDoc('" & sFile & "') throws an exception: '" & ex1.Message & "'")
                        End Try
                    End If
            End Select
        End Try
        ' As in LoadHTML, the disposed Doc stays in the ByRef parameter on failure; callers must
        ' check the return code first.
        abcDoc.Dispose()

        Return Utils.RC.BadOpen
    End Function

    ''' <summary>
    ''' Reads the file.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <param name="sFile">The s file.</param>
    ''' <param name="saPassword">The sa password.</param>
    ''' <returns></returns>
    Private Function ReadFile(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, sFile As String, saPassword As HashSet(Of String)) As Utils.RC
        ' A missing file gives FileNotFound and a zero-length file gives BadData before any Doc is
        ' created, so abcDoc stays Nothing, as OpenFile left it.
        If False = CFileTools.IsFileExists(sFile) Then Return Utils.RC.FileNotFound
        If 0 = CFileTools.GetFileLength(sFile) Then Return Utils.RC.BadData
        ' The loader is chosen from the lower-cased extension alone, so ".PDF" and ".pdf" take the
        ' same path; file contents are never inspected to pick a loader.
        Dim sFileExt As String = CFileTools.GetFileExt(sFile).ToLower
        Select Case sFileExt
            Case ".htm", ".html", ".mht", ".mhtml"
                ' HTML and MHT files go straight to the HTML engine with engine type 0 and no
                ' password handling.
                Return LoadHTML(abcDoc, sFile, 0)
            Case ".psd", ".pdd", ".emf", ".wmf", ".png", ".gif", ".tif", ".tiff", ".bmp", _
                 ".swf", ".jpg", ".jpeg", ".jpe"
                Using xImage As New WebSupergoo.ABCpdf10.XImage
                    xImage.SetFile(sFile)
                    abcDoc = New WebSupergoo.ABCpdf10.Doc
                    ' For PSD only the first frame is used; other formats give one page per frame,
                    ' with frames numbered from 1. Example: a TIFF with three frames becomes a
                    ' three-page document.
                    Dim nFrameCount As Integer = If(".psd" = sFileExt, 1, xImage.FrameCount)   ' 1-means the first image.
                    For nFrame As Integer = 1 To nFrameCount
                        xImage.Frame = nFrame
                        ' Page size in points is pixels times 72 divided by the DPI, per axis.
                        ' Example: 2480 by 3508 pixels at 300 DPI gives 595.2 by 841.9 points. The
                        ' media box is set before AddPage and Rect is reset to it, so each image
                        ' exactly fills its own page.
                        abcDoc.MediaBox.Height = xImage.Height * 72 / xImage.VRes ' Uses a VRes value
                        abcDoc.MediaBox.Width = xImage.Width * 72 / xImage.HRes  ' Uses a HRes value
                        abcDoc.Page = abcDoc.AddPage()
                        abcDoc.Rect.SetRect(abcDoc.MediaBox)
                        abcDoc.AddImageObject(xImage, True)
                    Next

                End Using
                Return Utils.RC.Ok
            Case ".txt", ".php", ".vbs", ".vb", ".cmd", ".bat", ".cpp", ".h", ".java"
                ' The code page from TEXT.CodePage is passed with the file to the encoding
                ' detector, which chooses the encoding used to read the text.
                Dim nCodePage As Integer = CType(m_LoadingSettings.GetValue("TEXT.CodePage"), Integer)
                Dim sTxt As String = Nothing
                Using sr As New StreamReader(sFile, CTEXTHelper.GetPlainTextFileEncoding(sFile, nCodePage))
                    sTxt = sr.ReadToEnd
                    ' An empty text file becomes a single space so the generated HTML has content
                    ' to render; the text is then HTML-encoded so characters such as < and & show
                    ' literally instead of being read as markup.
                    If 0 = sTxt.Length Then sTxt = " "

                    ' Comvert to html
                    Dim sHTML As String = CCommon.HtmlEncode(sTxt)

                    ' Save to file
                    Dim sTmpFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName("temp") & ".html"), False, CFileTools.m_nMaxPathLen)
                    ' The temporary HTML file, named through CreateUnicueFileName inside the
                    ' helper folder, is written and closed before LoadHTML opens it by URI.
                    Using sw As New StreamWriter(sTmpFile)
                        sw.Write(sHTML)
                    End Using

                    ' The Return sits inside the reader's Using, so the source text file stays
                    ' open until LoadHTML has finished.
                    Return LoadHTML(abcDoc, sTmpFile, 0)
                End Using
            Case ".ppt", ".pptx"
                Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
                ' PowerPoint files are read through LoadDoc with default options and no password
                ' attempts.
                Return LoadDoc(abcDoc, sFile, xr)
            Case Else
                ' Every other extension, .pdf included, goes through the loader that tries the
                ' supplied passwords.
                Return OpenEncriptedFile(sFile, saPassword, abcDoc)
        End Select
    End Function
#End Region

#Region " OpenEncriptedFile "
    ''' <summary>
    ''' Opens the file with password.
    ''' </summary>
    ''' <param name="sFile">The file.</param>
    ''' <param name="saPassword">Array of the passwords.</param>
    ''' <returns>Return code.</returns>
    Private Function OpenEncriptedFile(sFile As String, saPassword As HashSet(Of String), ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As Utils.RC
        ' Try to open without password
        Dim xr As New WebSupergoo.ABCpdf10.XReadOptions()
        ' Portfolio opening is switched off on this options object, which is reused for every
        ' password attempt below.
        xr.OpenPortfolios = False
        ' With an empty password set the file is read once with an empty password, and that result
        ' is returned as it is, including IncorrectPassword.
        If False = saPassword.Any Then
            xr.Password = ""
            Return LoadDoc(abcDoc, sFile, xr)

        End If

        ' Try to open with the passwords from lisrt
        Dim nRC = Utils.RC.UndefinedError

        ' Passwords are tried in the set's enumeration order; the first result other than
        ' IncorrectPassword ends the loop. Example: with "a" wrong and "b" right, "b" opens the
        ' file, Ok is returned and "b" is remembered. Any other failure, such as BadOpen or
        ' PluginTimeout, stops at once without trying the rest.
        For Each sPassword In saPassword
            xr.Password = sPassword
            nRC = LoadDoc(abcDoc, sFile, xr)
            If Utils.RC.IncorrectPassword <> nRC Then
                ' Remembered so that a "{*SrcPwd}" destination password in conversion or signing
                ' can re-encrypt the output with the password that opened the source.
                If Utils.RC.Ok = nRC Then m_sSrcPwdValue = sPassword
                Return nRC
            End If

        Next

        ' Reached only when every password gave IncorrectPassword, so that code is what the caller
        ' receives.
        Return nRC
    End Function
#End Region

#Region " IsPageColor, IsPageNotEmpty "
    ''' <summary>
    ''' Checks whether the page is a color page.
    ''' </summary>
    ''' <param name="abcDoc">The ABCpdf Doc reference.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <returns>True if the page is color.</returns>
    Private Function IsPageColor(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, minColorPixelsQtyPercentThresold As Decimal, minColorChannelsDifferencePercentThresold As Decimal) As Boolean
        Dim bIsColor As Boolean = False
        abcDoc.PageNumber = nPage
        ' The page is rendered at only 10 DPI as 8-bit RGB, so a 612 by 792 point page becomes
        ' about 85 by 110 pixels and the test stays cheap. These rendering settings remain on the
        ' Doc afterwards, which is why every other renderer here sets its own.
        abcDoc.Rendering.DotsPerInch = 10
        abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
        abcDoc.Rendering.BitsPerChannel = 8
        ' Annotations are drawn only when PDF.DrawAnnotations is on, so their colors affect the
        ' result only when they would appear in output.
        abcDoc.Rendering.DrawAnnotations = CType(m_LoadingSettings.GetValue("PDF.DrawAnnotations"), Boolean)
        Dim imageData() As Byte = abcDoc.Rendering.GetData(".bmp")
        ' A page that yields no render data is counted as gray, never as color.
        If IsNothing(imageData) Then
            Return False
        End If

        Using ms As New MemoryStream(imageData)
            Using bmp As New Bitmap(ms)
                ' Both percentage thresholds pass unchanged to the bitmap test, which decides
                ' color from the share of colored pixels and the spread between color channels.
                bIsColor = CGDIImageHelper.IsColorBitmap(bmp, minColorPixelsQtyPercentThresold, minColorChannelsDifferencePercentThresold)
            End Using
        End Using

        Return bIsColor
    End Function

    ''' <summary>
    ''' Checks whether the page is not empty.
    ''' </summary>
    ''' <param name="abcDoc">The ABCpdf Doc reference.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <returns>True if the page is not empty.</returns>
    Private Function IsPageNotEmpty(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, minEmptyPagePixelsQtyPercentThreshold As Decimal, minColorChannelsDifferencePercentThresold As Decimal) As Boolean
        Dim bNotEmpty As Boolean = False
        abcDoc.PageNumber = nPage
        ' Rendered at 30 DPI, three times the color test's resolution, so a 612 by 792 point page
        ' becomes about 255 by 330 pixels before the blank-page test runs.
        abcDoc.Rendering.DotsPerInch = 30
        abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
        abcDoc.Rendering.BitsPerChannel = 8
        abcDoc.Rendering.DrawAnnotations = CType(m_LoadingSettings.GetValue("PDF.DrawAnnotations"), Boolean)
        Dim imageData() As Byte = abcDoc.Rendering.GetData(".bmp")
        ' A page that yields no render data is treated as empty and left out of the result.
        If IsNothing(imageData) Then
            Return False
        End If

        Using ms As New MemoryStream(imageData)
            Using bmp As New Bitmap(ms)
                ' The empty-page threshold and the channel-difference threshold pass unchanged to
                ' the bitmap test.
                bNotEmpty = CGDIImageHelper.IsNotEmptyBitmap(bmp, minEmptyPagePixelsQtyPercentThreshold, minColorChannelsDifferencePercentThresold)
            End Using
        End Using

        Return bNotEmpty
    End Function

    ''' <summary>
    ''' Calculates the color and gray pages in the page range.
    ''' </summary>
    Private Function CalculateColorPagesQuantityInternal(abcDoc As WebSupergoo.ABCpdf10.Doc, sPageRange As String, ByRef nColorPages As Integer, ByRef nGrayPages As Integer, minColorPixelsQtyPercentThresold As Decimal, minColorChannelsDifferencePercentThresold As Decimal, Optional colorInfoPageList As List(Of Tuple(Of Integer, Boolean)) = Nothing) As Utils.RC
        ' Both counters are ByRef outputs, so they are zeroed before counting; without this,
        ' values from the caller would be added to.
        nColorPages = 0
        nGrayPages = 0
        Dim ht As New Hashtable()
        Dim naStillNoCalculatedPages As New List(Of Integer)()
        Dim nDocPagesQty As Integer = abcDoc.PageCount
        Dim H_Range As New CRange(1, nDocPagesQty)
        ' An empty range string is treated as "all", so every page of the document is examined.
        If (0 = sPageRange.Length) Then
            sPageRange = "all"
        End If

        Dim ranges = New CRangesCollection()
        ' The range string is parsed against the document's page count, with 1 as the first page
        ' number and the SkipRepeatedPages setting deciding whether duplicate page references are
        ' kept.
        ranges.Add(CCommon.GetAdoptedPageRange(sPageRange, nDocPagesQty, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean)))
        Dim nRangesQty As Integer = ranges.GetItemsQuantity() - 1
        For nRange As Integer = 0 To nRangesQty
            Dim item As CRange = ranges.GeItem(nRange)
            ' A range of (0, -1) is taken as the whole document; any other range is intersected
            ' with 1..PageCount, so pages beyond the end are dropped. Example: range 5-20 on a
            ' 10-page document yields pages 5 through 10.
            If (item.m_nFirst = 0 And item.m_nLast = -1) Then
                CCommon.AddRangeToList(H_Range, naStillNoCalculatedPages)
            Else
                CCommon.AddRangeToList(item.IntersectionWith(H_Range), naStillNoCalculatedPages)
            End If

        Next

        ' The hashtable caches one render per page, so a page listed twice is rendered once but
        ' counted twice. Example: list 1, 2, 2 with page 2 in color gives 2 color pages and 1 gray
        ' page.
        For Each nPageForTest As Integer In naStillNoCalculatedPages
            If IsNothing(ht(nPageForTest)) Then
                ht.Add(nPageForTest, IsPageColor(abcDoc, nPageForTest, minColorPixelsQtyPercentThresold, minColorChannelsDifferencePercentThresold))
            End If

            ' Update page counters
            If CBool(ht(nPageForTest)) Then
                nColorPages += 1
            Else
                nGrayPages += 1
            End If
            ' When a list is supplied, each listed page is appended with its color flag in
            ' page-list order; when it is Nothing the null-conditional call skips this.
            colorInfoPageList?.Add(Tuple.Create(nPageForTest, CBool(ht(nPageForTest))))

        Next

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Collects the not empty pages in the page range.
    ''' </summary>
    Private Function GetNotEmptyPagesInternal(abcDoc As WebSupergoo.ABCpdf10.Doc, sPageRange As String, ByRef sNotEmptyPages As String, minEmptyPagePixelsQtyPercentThreshold As Decimal, minColorChannelsDifferencePercentThresold As Decimal) As Utils.RC
        ' Uses the same range expansion and per-page cache as the color count, but collects page
        ' numbers instead of counting them.
        Dim ht As New Hashtable()
        Dim naStillNoCalculatedPages As New List(Of Integer)()
        Dim nDocPagesQty As Integer = abcDoc.PageCount
        Dim H_Range As New CRange(1, nDocPagesQty)
        If (0 = sPageRange.Length) Then
            sPageRange = "all"
        End If

        Dim ranges = New CRangesCollection()
        ranges.Add(CCommon.GetAdoptedPageRange(sPageRange, nDocPagesQty, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean)))
        Dim nRangesQty As Integer = ranges.GetItemsQuantity() - 1
        For nRange As Integer = 0 To nRangesQty
            Dim item As CRange = ranges.GeItem(nRange)
            If (item.m_nFirst = 0 And item.m_nLast = -1) Then
                CCommon.AddRangeToList(H_Range, naStillNoCalculatedPages)
            Else
                CCommon.AddRangeToList(item.IntersectionWith(H_Range), naStillNoCalculatedPages)
            End If

        Next

        For Each nPageForTest As Integer In naStillNoCalculatedPages
            If IsNothing(ht(nPageForTest)) Then
                ht.Add(nPageForTest, IsPageNotEmpty(abcDoc, nPageForTest, minEmptyPagePixelsQtyPercentThreshold, minColorChannelsDifferencePercentThresold))
            End If

            If CBool(ht(nPageForTest)) Then
                ' Non-empty pages are appended comma-separated in page-list order. Example: pages
                ' 1, 3 and 4 non-empty give "1,3,4". The string is appended to rather than reset,
                ' so the wrapper clears it before calling.
                sNotEmptyPages = sNotEmptyPages & If(String.IsNullOrEmpty(sNotEmptyPages), "", ",") & nPageForTest.ToString
            End If

        Next

        Return Utils.RC.Ok
    End Function
#End Region

#Region " SetLicense, CloseDoc, OpenFile "
    ''' <summary>
    ''' Installs the ABCpdf license once.
    ''' </summary>
    Private Sub SetLicense()
        ' The install is attempted only while m_bInitialized is False; a failed install is only
        ' written to the console, and no error code reaches the caller.
        If Not m_bInitialized AndAlso Not WebSupergoo.ABCpdf10.XSettings.InstallLicense(CStr(m_sLicenseKey)) Then
            Console.WriteLine("Sub New(): XSettings.InstallLicense() failed!")
        End If
        ' Set even after a failed install, so the install is not tried again until Dispose clears
        ' the flag.
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Closes the doc.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    Private Sub CloseDoc(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc)
        ' The Doc is disposed and the ByRef variable set to Nothing so the caller cannot reach the
        ' disposed object; a failure while disposing is logged and not raised.
        If Not IsNothing(abcDoc) Then
            Try
                abcDoc.Dispose()
                abcDoc = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens the file.
    ''' </summary>
    ''' <param name="sFile">The file.</param>
    ''' <param name="saPassword">The passwords.</param>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <returns>Return code.</returns>
    Private Function OpenFile(sFile As String, saPassword As HashSet(Of String), ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper.OpenFile() entry")
        ' Both resets happen before reading, so a failed open leaves no document and no password
        ' left over from an earlier file for "{*SrcPwd}" to pick up.
        abcDoc = Nothing
        m_sSrcPwdValue = Nothing
        Try
            ' Unexpected exceptions from the loaders, such as image decoding errors, become
            ' BadOpen, which ProcessFile reports as a failure another helper may try.
            Return ReadFile(abcDoc, sFile, saPassword)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function
#End Region

#Region " CalculateTotalPagesQuantity "
    ''' <summary>
    ''' Calculate the total pages.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <param name="dataExchange">The data exchange.</param>
    ''' <returns></returns>
    Private Function CalculateTotalPagesQuantityInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        dataExchange.nPages = 0
        ' The page count uses first page number 1 and always keeps repeated pages (the False
        ' argument), unlike the other range users here, which read SkipRepeatedPages; any
        ' exception, including one from a bad range, becomes BadOpen.
        Try
            ' Calculate the page range 
            dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(abcDoc.PageCount, dataExchange.sPageRange, 1, False)

            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.CalculateTotalPagesQuantityInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function
#End Region

#Region " CalculateColorPagesQuantityInternal "
    Private Function CalculateColorPagesQuantityInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' All three outputs are zeroed first so a failure leaves no stale counts; a fresh per-page
        ' list is attached so the worker can fill it, and exceptions from rendering become
        ' BadOpen.
        dataExchange.nColorPages = 0
        dataExchange.nGrayPages = 0
        dataExchange.nPages = 0
        Try
            dataExchange.colorInfoPageList = New List(Of Tuple(Of Integer, Boolean))
            Return CalculateColorPagesQuantityInternal(abcDoc, dataExchange.sPageRange, dataExchange.nColorPages, dataExchange.nGrayPages, dataExchange.minColorPixelsQtyPercentThreshold, dataExchange.minColorChannelsDifferencePercentThreshold, dataExchange.colorInfoPageList)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.CalculateColorPagesQuantityInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function

#End Region

#Region " CalculateNotEmptyPagesInternal "
    Private Function GetNotEmptyPagesInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' The output string is cleared because the worker appends to it rather than replacing it.
        dataExchange.sNotEmptyPages = Nothing
        Try
            Return GetNotEmptyPagesInternal(abcDoc, dataExchange.sPageRange, dataExchange.sNotEmptyPages, dataExchange.minEmptyPagePixelsQtyPercentThreshold, dataExchange.minColorChannelsDifferencePercentThreshold)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.GetNotEmptyPagesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function
#End Region

#Region " GetBarcodes "
    ''' <summary>
    ''' Gets the barcodes.
    ''' </summary>
    ''' <param name="abcDoc">The ABCpdf Doc reference.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <param name="naAcceptableBarcodeFormats">The array of the acceptable barcode formats.</param>
    ''' <returns>Barcodes list.</returns>
    Private Function GetBarcodes(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, naAcceptableBarcodeFormats As List(Of Integer)) As List(Of String)
        abcDoc.PageNumber = nPage
        ' Render resolution comes from Barcoder.PDF2BitmapResolution; a higher value makes larger
        ' bitmaps and costs more time and memory for every page scanned.
        abcDoc.Rendering.DotsPerInch = CType(m_LoadingSettings.GetValue("Barcoder.PDF2BitmapResolution"), Double)
        abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
        abcDoc.Rendering.BitsPerChannel = 8
        abcDoc.Rendering.DrawAnnotations = CType(m_LoadingSettings.GetValue("PDF.DrawAnnotations"), Boolean) ' 25635
        Dim imageData() As Byte = abcDoc.Rendering.GetData(".bmp")
        ' Nothing is returned when the page yields no render data.
        If IsNothing(imageData) Then
            Return Nothing
        End If

        Using ms As New MemoryStream(imageData)

            Using bmp As Bitmap = New Bitmap(ms)
                ' The bitmap's resolution is normalized through DPItoValidValue before the barcode
                ' reader sees it; the bitmap and stream are disposed once GetBarcodes has returned
                ' its list.
                bmp.SetResolution(CCommon.DPItoValidValue(bmp.HorizontalResolution), CCommon.DPItoValidValue(bmp.VerticalResolution))
                ' Translate the source bitmap
                Return CBarcoder.GetBarcodes(bmp, naAcceptableBarcodeFormats)
            End Using

        End Using

    End Function

    ''' <summary>
    ''' Gets barcode pages.
    ''' </summary>
    ''' <param name="abcDoc">The ABCPDF doc reference.</param>
    ''' <param name="sPageRange">the page range.</param>
    ''' <param name="saPagesWithBarcodes">The list of pages and the barcodes on the appropriate page.</param>
    ''' <param name="naAcceptableBarcodeFormats">Acceptable codes.</param>
    ''' <returns>Return code.</returns>
    Private Function GetBarcodesInternal(abcDoc As WebSupergoo.ABCpdf10.Doc, sPageRange As String, ByRef saPagesWithBarcodes As List(Of Tuple(Of Integer, List(Of String))), naAcceptableBarcodeFormats As List(Of Integer)) As Utils.RC
        ' Calculate not empty pages....
        '-----------------------------------------------------
        Dim ht As New Hashtable()
        ' The same range expansion as color counting: an empty range means all pages, (0, -1)
        ' means the whole document, and any other range is clipped to 1..PageCount.
        Dim naStillNoCalculatedPages As New List(Of Integer)()
        Dim nDocPagesQty As Integer = abcDoc.PageCount
        Dim H_Range As New CRange(1, nDocPagesQty)
        If (0 = sPageRange.Length) Then
            sPageRange = "all"
        End If

        Dim ranges = New CRangesCollection()
        ranges.Add(CCommon.GetAdoptedPageRange(sPageRange, nDocPagesQty, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean)))
        Dim nRangesQty As Integer = ranges.GetItemsQuantity() - 1
        For nRange As Integer = 0 To nRangesQty
            Dim item As CRange = ranges.GeItem(nRange)
            If (item.m_nFirst = 0 And item.m_nLast = -1) Then
                CCommon.AddRangeToList(H_Range, naStillNoCalculatedPages)
            Else
                CCommon.AddRangeToList(item.IntersectionWith(H_Range), naStillNoCalculatedPages)
            End If

        Next

        ' The output list is replaced on every call; only pages with at least one barcode are
        ' added, in page-list order, as (page number, barcode list) pairs. Example: barcodes only
        ' on page 2 of a three-page file give one pair for page 2.
        saPagesWithBarcodes = New List(Of Tuple(Of Integer, List(Of String)))()
        For Each nPageForTest As Integer In naStillNoCalculatedPages
            ' Each page is scanned at most once; a page listed again reuses the cached barcode
            ' list.
            If Not ht.Contains(nPageForTest) Then
                ht.Add(nPageForTest, GetBarcodes(abcDoc, nPageForTest, naAcceptableBarcodeFormats))
            End If

            ' Update page counters
            If ht(nPageForTest).Count > 0 Then
                saPagesWithBarcodes.Add(New Tuple(Of Integer, List(Of String))(nPageForTest, ht(nPageForTest)))

            End If

        Next

        Return Utils.RC.Ok
    End Function
    Private Function GetBarcodesInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' Delegates to the range worker with the data exchange's range, output list and accepted
        ' formats; any exception from rendering or decoding is logged and becomes BadOpen.
        dataExchange.sNotEmptyPages = Nothing
        Try
            Return GetBarcodesInternal(abcDoc, dataExchange.sPageRange, dataExchange.saPagesWithBarcodes, dataExchange.naAcceptableBarcodeFormats)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.GetBarcodesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function
#End Region

#Region " GetEmbeddedFilesList "
    ''' <summary>
    ''' Gets the embedded files list.
    ''' </summary>
    ''' <param name="abcDoc">reference to the ABCpdf Doc.</param>
    ''' <param name="dataExchange">Objects for data exhange between the client code and the helper.</param>
    ''' <returns>Return code.</returns>
    Private Function GetEmbeddedFilesListInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' The caller's list is emptied rather than replaced, so it must already exist.
        dataExchange.saEmbeddedFilesList.Clear()
        Try
            ' Walks the catalog's embedded-file map; entries with no embedded stream, or whose
            ' Decompress returns False, are skipped and not listed.
            For Each de As KeyValuePair(Of String, Objects.FileSpecification) In abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles()
                Dim os As Objects.FileSpecification = de.Value
                Dim ef As Objects.EmbeddedFile = os.EmbeddedFile
                ' Decompress stream, return false if stream not compressed
                If Not ef Is Nothing AndAlso ef.Decompress() Then
                    Dim ext = CFileTools.GetFileExt(os.Uri).ToLower()
                    ' Attachments whose extension is .joboptions or .xml, compared in lower case,
                    ' are left out of the list.
                    If ext = ".joboptions" OrElse _
                            ext = ".xml" Then
                        Continue For
                    End If
                    ' The size reported is the length of the decompressed data; both dates are
                    ' MinValue and each entry gets its own clone of the macro wrapper.
                    dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(os.Uri, ef.GetData.Length, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
                End If
            Next
            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.GetEmbeddedFilesListInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function
#End Region

#Region " StampAnnotations, AppendPages "
    ''' <summary>
    ''' Stamps the annotations of all pages into the page content.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <returns>Return code.</returns>
    Private Function StampAnnotations(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As Utils.RC
        Try
            ' Every annotation on every page is stamped into the page content. The first exception
            ' stops the walk and returns Error, and pages already processed stay stamped.
            For nPage As Integer = 1 To abcDoc.PageCount
                abcDoc.PageNumber = nPage
                Dim annots As Objects.Annotation() = CType(abcDoc.ObjectSoup(abcDoc.Page), Objects.Page).GetAnnotations
                For i As Integer = 0 To annots.Length - 1
                    annots(i).Stamp()
                Next
            Next
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.StampAnnotations() throws an exception: '" & ex.Message & "'")
            Return Utils.RC.Error
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Appends the pages of the source doc to the destination doc.
    ''' </summary>
    ''' <param name="srcDoc">The source doc.</param>
    ''' <param name="dstDoc">The destination doc.</param>
    ''' <param name="sPageRange">The page range.</param>
    ''' <returns>Return code.</returns>
    Private Function AppendPages(srcDoc As WebSupergoo.ABCpdf10.Doc, dstDoc As WebSupergoo.ABCpdf10.Doc, Optional sPageRange As String = "all") As Utils.RC
        Try
            ' The /Rotate value of the root Pages node is read once, before the loop, so it can be
            ' copied onto every destination page.
            Dim nPagesID As Integer = srcDoc.GetInfoInt(srcDoc.Root, "Pages")
            Dim nRootRotate As Integer = srcDoc.GetInfoInt(nPagesID, "/Rotate")
            For nPage As Integer = 1 To srcDoc.PageCount
                srcDoc.PageNumber = nPage
                ' Each destination page takes the source page's media box and drawing rect before
                ' AddPage, so every copied page keeps its own size; AddImageDoc then draws the
                ' source page into that rect.
                dstDoc.Rect.String = srcDoc.MediaBox.String
                dstDoc.MediaBox.String = srcDoc.MediaBox.String
                dstDoc.Page = dstDoc.AddPage()
                dstDoc.AddImageDoc(srcDoc, srcDoc.PageNumber, dstDoc.Rect, True)
                ' A non-zero root rotation is applied first, and a non-zero page rotation then
                ' overrides it. Example: root 90 and page 0 give 90; root 90 and page 180 give
                ' 180.
                Dim nPageRotate As Integer = srcDoc.GetInfoInt(srcDoc.Page, "/Rotate")
                If nRootRotate <> 0 Then
                    dstDoc.SetInfo(dstDoc.Page, "/Rotate", nRootRotate)
                End If
                If nPageRotate <> 0 Then
                    dstDoc.SetInfo(dstDoc.Page, "/Rotate", nPageRotate)
                End If
            Next
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.AppendPages() throws an exception: '" & ex.Message & "'")
            Return Utils.RC.Error
        End Try

        Return Utils.RC.Ok
    End Function
#End Region

#Region " ConvertFileInternal "
    ''' <summary>
    ''' Applies the edit operations to the document.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <returns>True if there are no error.</returns>
    Private Function ApplyChanges(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Convert_DataExchange, cbData As ITaskProc.CDataCallback) As Utils.RC
        ' abcDoc doc already opened at the moment
        If Not dataExchange.EditOperationsList.Any() Then
            ' Prepare "0 geometry" callbacks
            CHelperCallbackBase.StartGrainCallback(Me.m_Callback, cbData, 0) ' 0-steps such the switching in the 100%

            Return Utils.RC.Ok
        End If

        ' The grain size is pages times actions, because the page callback below fires for every
        ' page of every action, in range or not. Example: 10 pages and 2 actions give 20 steps. A
        ' False result means the user cancelled.
        If Not CHelperCallbackBase.StartGrainCallback(Me.m_Callback, cbData, abcDoc.PageCount * dataExchange.EditOperationsList.Count) Then
            Return Utils.RC.Cancel
        End If

        ' Actions run in list order and each walks all pages, so a later action sees the pages as
        ' earlier ones left them.
        For Each action As CPerPageAction In dataExchange.EditOperationsList
            Dim nCurrPageLayoutLoading As Integer = -1
            Dim nPageNumber As Integer = -1
            ' Each action carries its own range, parsed against the current page count with first
            ' page 1.
            Dim publisherRanges As CRangesCollection = CCommon.GetRange(action.sPageRange, abcDoc.PageCount, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
            Dim eRet As Utils.RC = Utils.RC.UndefinedError

            ' nPageNumber is zero-based and is passed on plus one. Reaching PageCount moves to the
            ' next action through Continue For, so the Return after the loop is reached only after
            ' Exit While on a failed page.
            While True
                nPageNumber += 1
                nCurrPageLayoutLoading += 1

                If nPageNumber >= abcDoc.PageCount Then
                    Continue For
                End If

                ' A False result from the page callback aborts the whole edit pass with Cancel.
                If Not CHelperCallbackBase.StartPageCallback(Me.m_Callback, cbData, 1) Then
                    Return Utils.RC.Cancel
                End If

                ' Check whether current page should be processed, if page is out of ranges - skip it
                If publisherRanges.IsItemInCollection(nPageNumber + 1) Then
                    ' Dispatch is on the exact runtime type, so a subclass of one of these action
                    ' types would fall to NotImplemented.
                    Select Case action.GetType()
                        Case GetType(CPageCropMargins)
                            eRet = DoPageCropMargins(abcDoc, nPageNumber + 1, CType(action, CPageCropMargins), cbData)

                        Case GetType(CPageRotate)
                            eRet = DoPageRotate(abcDoc, nPageNumber + 1, CType(action, CPageRotate), cbData)

                        Case GetType(CPageResize)
                            eRet = DoPageResize(abcDoc, nPageNumber + 1, CType(action, CPageResize), cbData)

                        Case GetType(CPageAutoCrop)
                            eRet = DoPageAutocrop(abcDoc, nPageNumber + 1, CType(action, CPageAutoCrop), cbData)

                        Case Else
                            eRet = Utils.RC.NotImplemented
                    End Select

                    ' The first non-Ok result from a page operation stops this action and is
                    ' returned to the caller.
                    If Utils.RC.Ok <> eRet Then
                        Exit While
                    End If
                End If

            End While

            Return eRet
        Next

        ' Reached only when every action has run over all pages without error, or the list was
        ' empty.
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Does the page rotation.
    ''' </summary>
    ''' <param name="abcDoc">ABCpdf wrapper reference.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <param name="action">The page rotation action.</param>
    ''' <returns></returns>
    Private Function DoPageRotate(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, action As CPageRotate, cbData As ITaskProc.CDataCallback) As Utils.RC
        abcDoc.PageNumber = nPage
        Dim fCurrWidth As Double = abcDoc.MediaBox.Width
        Dim fCurrHeigth As Double = abcDoc.MediaBox.Height

        ' The angle is normalized to 0..360 by AngleTo360, and a counter-clockwise request becomes
        ' its clockwise equivalent. Example: 90 counter-clockwise gives 270. An angle of 0
        ' counter-clockwise gives 360, which the case list accepts.
        Dim nAngle As Integer = CCommon.AngleTo360(CInt(action.angle))
        nAngle = If(action.bClockwiseRotation, nAngle, 360 - nAngle)

        Dim fDestWidth As Double = fCurrWidth
        Dim fDestHeigth As Double = fCurrHeigth
        ' Only right angles are handled: 90 and 270 swap width and height. Any other angle, such
        ' as 45, returns NotImplemented before the page is touched.
        Select Case nAngle
            Case 0, 180, 360
            Case 90, 270
                fDestWidth = fCurrHeigth
                fDestHeigth = fCurrWidth
            Case Else
                Return Utils.RC.NotImplemented
        End Select

        ' The new media box is truncated to whole points by Decimal.ToInt32. Example: 595.3
        ' becomes 595.
        Using newDoc As New WebSupergoo.ABCpdf10.Doc
            ' fill new page's
            newDoc.MediaBox.String = "0, 0, " & Decimal.ToInt32(CDec(fDestWidth)).ToString & ", " & Decimal.ToInt32(CDec(fDestHeigth)).ToString

            ' The content is rotated about the centre of the original-size rect, then shifted by
            ' half the size difference so it lands inside the new box. Example: 612 by 792 at 90
            ' degrees gives a 792 by 612 box and a shift of (90, -90).
            newDoc.Rect.Resize(fCurrWidth, fCurrHeigth)
            newDoc.Transform.Rotate(nAngle, fCurrWidth / 2, fCurrHeigth / 2)
            newDoc.Transform.Translate((fDestWidth - fCurrWidth) / 2, (fDestHeigth - fCurrHeigth) / 2)
            newDoc.Page = newDoc.AddPage

            ' The source page, annotations included, is drawn into the rotated temporary page.
            newDoc.AddImageDoc(abcDoc, abcDoc.PageNumber, Nothing, True)

            ' replace original page with new page
            abcDoc.Delete(abcDoc.Page)
            ' After the original page is deleted, a page with the new box is added at index nPage,
            ' so following page numbers stay the same; the rotated temporary page is drawn back
            ' onto it.
            abcDoc.MediaBox.String = newDoc.MediaBox.String
            abcDoc.Page = abcDoc.AddPage(nPage)
            abcDoc.Rect.Resize(abcDoc.MediaBox.Width, abcDoc.MediaBox.Height)

            abcDoc.AddImageDoc(newDoc, newDoc.PageNumber, Nothing, True)
        End Using

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Does the page autocrop.
    ''' </summary>
    ''' <param name="abcDoc">Reference to ABCpdf wrapper.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <param name="action">The action.</param>
    ''' <returns></returns>
    Private Function DoPageAutocrop(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, action As CPageAutoCrop, cbData As ITaskProc.CDataCallback) As Utils.RC
        abcDoc.PageNumber = nPage
        ' The page is rendered at the action's resolution as 8-bit RGB, with annotations following
        ' PDF.DrawAnnotations.
        abcDoc.Rendering.DotsPerInch = action.nPDFPageRenderResolution
        abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
        abcDoc.Rendering.BitsPerChannel = 8
        abcDoc.Rendering.DrawAnnotations = CType(m_LoadingSettings.GetValue("PDF.DrawAnnotations"), Boolean) ' 25635
        ' The media box is set to the crop box first, so the rendering and the found rectangle
        ' cover only the visible area of the page.
        abcDoc.MediaBox.SetRect(abcDoc.CropBox)

        Dim nTolerance As Decimal = action.tolerance

        Dim imageData() As Byte = abcDoc.Rendering.GetData(".bmp")
        If IsNothing(imageData) Then
            Return Utils.RC.BadData
        End If

        Using ms As New MemoryStream(imageData)
            Using bmp As New Bitmap(ms)

                Dim rc As New RectangleF

                ' GetCropRectByContent returns the content bounds in 72-per-inch points using the
                ' action's tolerance; any non-Ok result is returned and the page is left
                ' unchanged.
                Dim eRet As Utils.RC = CGDIImageHelper.GetCropRectByContent(bmp, nTolerance, EUnitMeasure.points72, rc)
                If Utils.RC.Ok <> eRet Then
                    Return eRet
                End If

                ' The bounds are truncated to whole points and become the source area that is
                ' copied into the new page.
                Dim realCropBox As New WebSupergoo.ABCpdf10.XRect(Decimal.ToInt32(CDec(rc.Left)).ToString & ", " & Decimal.ToInt32(CDec(rc.Top)).ToString() & ", " & Decimal.ToInt32(CDec(rc.Right)).ToString & ", " & Decimal.ToInt32(CDec(rc.Bottom)).ToString)

                Using newDoc As New WebSupergoo.ABCpdf10.Doc
                    ' The temporary page is exactly the size of the crop area with origin 0,0, and
                    ' only realCropBox of the source page is drawn into it.
                    newDoc.MediaBox.SetRect(New WebSupergoo.ABCpdf10.XRect("0, 0, " & realCropBox.Width.ToString & ", " & realCropBox.Height.ToString))
                    newDoc.Rect.Position(0, 0)
                    newDoc.Rect.Resize(realCropBox.Width, realCropBox.Height)
                    newDoc.Page = newDoc.AddPage
                    newDoc.AddImageDoc(abcDoc, abcDoc.PageNumber, realCropBox, True)

                    ' replace original page with new page
                    abcDoc.Delete(abcDoc.Page)
                    ' The original page is replaced at the same index by a page of the cropped
                    ' size, with the temporary page drawn across its whole rect.
                    abcDoc.MediaBox.SetRect(New WebSupergoo.ABCpdf10.XRect(newDoc.MediaBox.String))
                    abcDoc.Page = abcDoc.AddPage(nPage)
                    abcDoc.Rect.SetRect(newDoc.Rect)
                    abcDoc.AddImageDoc(newDoc, newDoc.PageNumber, Nothing, True)
                End Using
            End Using

        End Using

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Does the page crop margins.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <param name="action">The page croping margins action.</param>
    ''' <returns></returns>
    Private Function DoPageCropMargins(abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, action As CPageCropMargins, cbData As ITaskProc.CDataCallback) As Utils.RC
        abcDoc.PageNumber = nPage

        ' The current media box size is the base both for percentage margins and for the size of
        ' the rebuilt page.
        Dim fCurrWidth As Double = abcDoc.MediaBox.Width
        Dim fCurrHeigth As Double = abcDoc.MediaBox.Height

        ' negate all crop values by abcDoc coordinates
        Dim left As Decimal = -action.left
        Dim top As Decimal = -action.top
        Dim right As Decimal = -action.right
        Dim bottom As Decimal = -action.bottom

        ' The margins are negated, so a positive crop value shrinks the page and a negative one
        ' enlarges it. For percentages each margin is a share of the width or height: 612 points
        ' wide with left and right at 10 gives -61.2 each. Other units go through Units2PDF at 72
        ' per inch.
        Select Case action.units
            Case EUnitMeasure.percents
                left = fCurrWidth * left / 100
                top = fCurrHeigth * top / 100
                right = fCurrWidth * right / 100
                bottom = fCurrHeigth * bottom / 100

            Case Else
                left = CPDFiumCrops.Units2PDF(left, action.units, 72)
                top = CPDFiumCrops.Units2PDF(top, action.units, 72)
                right = CPDFiumCrops.Units2PDF(right, action.units, 72)
                bottom = CPDFiumCrops.Units2PDF(bottom, action.units, 72)

        End Select

        ' The whole page is first copied into a temporary document of the same size, since the
        ' original is deleted before drawing.
        Using newDoc As New WebSupergoo.ABCpdf10.Doc
            ' fill new page's
            newDoc.MediaBox.String = "0, 0, " & Decimal.ToInt32(CDec(fCurrWidth)).ToString & ", " & Decimal.ToInt32(CDec(fCurrHeigth)).ToString
            newDoc.Rect.Resize(fCurrWidth, fCurrHeigth)
            newDoc.Page = newDoc.AddPage
            newDoc.AddImageDoc(abcDoc, abcDoc.PageNumber, Nothing, True)

            ' replace original page with new page
            abcDoc.Delete(abcDoc.Page)
            ' The new box is the original size plus the negative margins, truncated. Example: 612
            ' - 61.2 - 61.2 = 489.6, giving 489.
            abcDoc.MediaBox.String = "0, 0, " & Decimal.ToInt32(CDec(left + fCurrWidth + right)).ToString & ", " & Decimal.ToInt32(CDec(bottom + fCurrHeigth + top)).ToString
            abcDoc.Page = abcDoc.AddPage(nPage)
            ' The drawing rect keeps the original size but starts at (left, bottom), so the page
            ' shifts by those margins and the cropped edges fall outside the new box.
            abcDoc.Rect.Position(left, bottom)
            abcDoc.Rect.Resize(fCurrWidth, fCurrHeigth)
            abcDoc.AddImageDoc(newDoc, newDoc.PageNumber, Nothing, True)

        End Using

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Converts abcDoc doc to PDF, TIFF, JPG, PNG and TXT.
    ''' </summary>
    ''' <param name="abcDoc">The abcDoc doc.</param>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <returns>True if there are no error.</returns>
    Private Function ConvertFileInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        ' Check outfile extension
        Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        ' Without an output extension for these save settings the method returns PrinterError
        ' before any work is done.
        If IsNothing(sOutFileExt) Then
            Return Utils.RC.PrinterError
        End If

        ' use page range
        Dim nPagesQty As Integer = abcDoc.PageCount

        ' Collect output files list, iterate pages and save them with corresponding names in the output folder
        Dim naFilesList As List(Of Integer) = CCommon.GetPagesListFromRanges(nPagesQty, dataExchange.SaveSettings.sPageRange,
                                                                             dataExchange.SaveSettings.bReverseOrder,
                                                                             CType(dataExchange.SaveSettings.nPageRangeSelection, ITaskProc.EPageRangeSelection),
                                                                             1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))

        ' naFilesList holds original page numbers in output order after range, reverse order,
        ' selection mode and repeated-page handling; Nothing means the range could not be used.
        If IsNothing(naFilesList) Then
            Return Utils.RC.InvalidPageRange
        End If

        ' Apply edit operations...
        Dim eRet As Utils.RC = ApplyChanges(abcDoc, dataExchange, m_cbData)
        ' Edits run on the full document before pages are selected, so each action's page range
        ' refers to the original page numbers.
        If Utils.RC.Ok <> eRet Then
            Return eRet
        End If

        ' RemapPages keeps and reorders pages to match the list; afterwards page i of the document
        ' is original page naFilesList(i - 1), which the PNG, JPEG and split-text branches use to
        ' number their files.
        abcDoc.RemapPages(CCommon.ListToString(naFilesList))

        ' Convert text to path for pdf only
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(ITaskProc.CXPSSaveSettings), GetType(ITaskProc.CPDFSaveSettings)
                ' Text is turned into outlines only for PDF and XPS output; a failure is logged
                ' and the save below still runs.
                If dataExchange.SaveSettings.bText2Curves Then
                    Try
                        Dim pages() As Objects.Page = abcDoc.ObjectSoup.Catalog.Pages.GetPageArrayAll()
                        For p As Integer = 0 To pages.Length - 1
                            pages(p).VectorizeText()
                        Next
                    Catch ex As Exception
                        CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
                        eRet = Utils.RC.Error
                    End Try
                End If

            Case Else

        End Select

        Try
            Dim sFileName As String = Nothing
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CXPSSaveSettings)
                    Dim pc As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, nPagesQty, "")
                    ' Whenever GenerateFilePath returns False, here and in each branch below,
                    ' nothing is written, an entry with size 0 is still added to the output list,
                    ' and the result stays Ok.
                    If CCommon.GenerateFilePath(pc, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
                        abcDoc.Save(sFileName)

                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                    Else
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                    End If
                    eRet = Utils.RC.Ok

                Case GetType(ITaskProc.CPDFSaveSettings)
                    Dim pcPDF As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    Dim objDstPassword As Object = dataExchange.SaveSettings.sDstPassword
                    ' The "{*SrcPwd}" placeholder is matched case-insensitively and replaced by
                    ' the password that opened the source; that is Nothing for an unprotected
                    ' source, which SavePDFFile saves without a password.
                    If String.Compare(CStr(objDstPassword), "{*SrcPwd}", True) = 0 Then objDstPassword = m_sSrcPwdValue

                    If CCommon.GenerateFilePath(pcPDF, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
                        ' A pdfa request is saved as PDF/A-1b and anything else as plain PDF; the
                        ' output is listed only when the save returns Ok.
                        If dataExchange.SaveSettings.nPDFType = ITaskProc.PDFType.pdfa Then
                            eRet = SavePDFFile(abcDoc, sFileName, CType(objDstPassword, String), WebSupergoo.ABCpdf10.Operations.PdfConformance.Pdfa1b)
                        Else
                            eRet = SavePDFFile(abcDoc, sFileName, CType(objDstPassword, String), WebSupergoo.ABCpdf10.Operations.PdfConformance.None)
                        End If

                        If Utils.RC.Ok = eRet Then
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                        End If

                    Else
                        eRet = Utils.RC.Ok

                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                    End If

                Case GetType(ITaskProc.CTIFFSaveSettings)
                    Dim pcTIFF As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
                    If CCommon.GenerateFilePath(pcTIFF, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then

                        For nPage As Integer = 1 To abcDoc.PageCount
                            abcDoc.PageNumber = nPage
                            ' The first page creates the TIFF and every later page is appended,
                            ' giving one multipage file. Example: three selected pages give one
                            ' file with three frames.
                            abcDoc.Rendering.SaveAppend = CBool(If(nPage <= 1, 0, 1))
                            abcDoc.Rect.String = abcDoc.MediaBox.String
                            ' The same resolution from the save settings is used for both axes,
                            ' with an alpha channel kept.
                            abcDoc.Rendering.DotsPerInchX = dataExchange.SaveSettings.nResolution
                            abcDoc.Rendering.DotsPerInchY = dataExchange.SaveSettings.nResolution
                            abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
                            abcDoc.Rendering.SaveAlpha = True
                            abcDoc.Rendering.BitsPerChannel = 8
                            abcDoc.Rendering.SaveCompression = CType(32946, WebSupergoo.ABCpdf10.XRendering.Compression)
                            abcDoc.Rendering.Save(sFileName)
                        Next
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                    Else
                        dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                    End If
                    eRet = Utils.RC.Ok

                Case GetType(ITaskProc.CPNGSaveSettings)
                    For i As Integer = 1 To abcDoc.PageCount
                        abcDoc.PageNumber = i
                        abcDoc.Rendering.SaveAppend = False
                        abcDoc.Rect.String = abcDoc.MediaBox.String
                        abcDoc.Rendering.DotsPerInchX = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.DotsPerInchY = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
                        abcDoc.Rendering.SaveAlpha = True
                        abcDoc.Rendering.BitsPerChannel = 8
                        abcDoc.Rect.String = (abcDoc.MediaBox.String)
                        ' One PNG file per page, numbered by its original page number. Example:
                        ' selected pages 3 and 5 give files numbered 3 and 5. SaveAppend is False,
                        ' so every page gets a separate file.
                        Dim pcPNG As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, naFilesList(i - 1), dataExchange.SaveSettings.sOutFolder, nPagesQty, "")
                        If CCommon.GenerateFilePath(pcPNG, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
                            abcDoc.Rendering.Save(sFileName)
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                        Else
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                        End If
                    Next
                    eRet = Utils.RC.Ok

                Case GetType(ITaskProc.CJPEGSaveSettings)
                    For i As Integer = 1 To abcDoc.PageCount
                        abcDoc.PageNumber = i
                        abcDoc.Rendering.SaveAppend = False
                        abcDoc.Rect.String = abcDoc.MediaBox.String
                        abcDoc.Rendering.DotsPerInchX = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.DotsPerInchY = dataExchange.SaveSettings.nResolution
                        abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
                        ' JPEG follows the PNG branch page for page, but without an alpha channel.
                        abcDoc.Rendering.SaveAlpha = False
                        abcDoc.Rendering.BitsPerChannel = 8
                        abcDoc.Rect.String = (abcDoc.MediaBox.String)
                        Dim pcJPEG As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, naFilesList(i - 1), dataExchange.SaveSettings.sOutFolder, nPagesQty, "")
                        If CCommon.GenerateFilePath(pcJPEG, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
                            abcDoc.Rendering.Save(sFileName)
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                        Else
                            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                        End If
                    Next
                    eRet = Utils.RC.Ok

                Case GetType(ITaskProc.CTEXTSaveSettings)
                    ' Export pages as the text file (an plain text for each page)
                    Select Case dataExchange.SaveSettings.nMultipageMode
                        ' AsIs writes one UTF-8 file with one WriteLine per page holding that
                        ' page's text.
                        Case ITaskProc.EMultipageMode.AsIs
                            Dim pcTXT As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, nPagesQty, "")
                            If CCommon.GenerateFilePath(pcTXT, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
                                Using sw As New StreamWriter(sFileName, False, System.Text.Encoding.UTF8)
                                    For i As Integer = 1 To abcDoc.PageCount
                                        abcDoc.PageNumber = i
                                        sw.WriteLine(abcDoc.GetText("0"))
                                    Next

                                End Using
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                            Else
                                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                            End If
                            eRet = Utils.RC.Ok

                        ' Split writes one UTF-8 text file per page, numbered by original page
                        ' number like the PNG branch.
                        Case ITaskProc.EMultipageMode.Split
                            For i As Integer = 1 To abcDoc.PageCount
                                abcDoc.PageNumber = i
                                Dim pcTXT As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, naFilesList(i - 1), dataExchange.SaveSettings.sOutFolder, nPagesQty, "")
                                If CCommon.GenerateFilePath(pcTXT, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
                                    Using sw As New StreamWriter(sFileName, False, System.Text.Encoding.UTF8)
                                        sw.WriteLine(abcDoc.GetText("0"))
                                    End Using
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                                Else
                                    dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, 0, DateTime.MinValue, dataExchange.mw.Clone, 0, DateTime.MinValue))

                                End If
                            Next
                            eRet = Utils.RC.Ok

                        ' Any other multipage mode gives NotImplemented and writes nothing.
                        Case Else
                            eRet = Utils.RC.NotImplemented
                    End Select

                ' Save settings of an unknown type give PrinterError.
                Case Else
                    eRet = Utils.RC.PrinterError

            End Select
            Return eRet

        Catch ex As Exception
            ' On an exception the result is Error; files written before it stay on disk and in the
            ' output list.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.Error
        End Try

    End Function

#End Region

#Region " SavePDFFile "
    ''' <summary>
    ''' Saves the pdf file that may be password protected or PDF/A.
    ''' </summary>
    ''' <param name="abcDoc">The Doc reference.</param>
    ''' <param name="sOutFileName">Output file name.</param>
    ''' <param name="sPassword">The password string.</param>
    ''' <param name="nConf">PDF conformance ID (PDFA or common PDF).</param>
    ''' <returns>Return code.</returns>
    Private Function SavePDFFile(abcDoc As WebSupergoo.ABCpdf10.Doc, sOutFileName As String, Optional sPassword As String = Nothing, Optional nConf As WebSupergoo.ABCpdf10.Operations.PdfConformance = WebSupergoo.ABCpdf10.Operations.PdfConformance.None) As Utils.RC
        ' A missing document or an empty output name returns InvalidParameter before anything is
        ' written.
        If (IsNothing(abcDoc)) Or (String.IsNullOrEmpty(sOutFileName)) Then
            Return Utils.RC.InvalidParameter
        End If

        Try
            Select Case nConf
                ' Pdfa1b and one further conformance value, given as a number, take the PDF/A
                ' path; every other value falls through to the plain or password-protected save
                ' below.
                Case WebSupergoo.ABCpdf10.Operations.PdfConformance.Pdfa1b, CType(2, WebSupergoo.ABCpdf10.Operations.PdfConformance)
                    ' The PDF/A file cannot be password protected.
                    If Not String.IsNullOrEmpty(sPassword) AndAlso sPassword.Any() Then
                        ' A PDF/A request with a password returns InvalidParameter and writes
                        ' nothing.
                        CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.SavePDFFile() error: PDF/A file cannot be password protected!")
                        Return Utils.RC.InvalidParameter

                    End If

                    ' Embed annotations
                    If CType(m_LoadingSettings.GetValue("PDF.DrawAnnotations"), Boolean) Then ' 25635
                        ' With PDF.DrawAnnotations on, annotations are stamped into the page
                        ' content of the source document itself before copying, and a stamping
                        ' error ends the save.
                        Dim eRet As Utils.RC = StampAnnotations(abcDoc)
                        If Utils.RC.Ok <> eRet Then
                            Return eRet
                        End If
                    End If

                    ' ABCPDF 9.0.0.2:
                    '   "PdfConformityOperation cannot be used for doc with
                    '    Page objects that are not a child of Catalog Pages, e.g. a COC PDF"
                    Using newDoc As New WebSupergoo.ABCpdf10.Doc
                        ' The pages are copied into a fresh document, and the conformity operation
                        ' saves that copy; the source document is never saved on this path.
                        Dim eRet As Utils.RC = AppendPages(abcDoc, newDoc, "all")
                        If Utils.RC.Ok <> eRet Then
                            Return eRet
                        End If

                        Using op As New WebSupergoo.ABCpdf10.Operations.PdfConformityOperation
                            op.Conformance = nConf
                            op.Save(newDoc, sOutFileName)

                            Return Utils.RC.Ok
                        End Using
                    End Using

            End Select

            ' Without a password both owner and user passwords are set empty; with one, the same
            ' string becomes both, so anyone who can open the file also holds owner rights.
            If String.IsNullOrEmpty(sPassword) OrElse Not sPassword.Any Then
                abcDoc.Encryption.Type = 0
                abcDoc.Encryption.SetCryptMethods(CType(1, WebSupergoo.ABCpdf10.CryptMethodType))
                abcDoc.Encryption.OwnerPassword = ""
                abcDoc.Encryption.Password = ""
            Else
                abcDoc.Encryption.Type = 4
                abcDoc.Encryption.SetCryptMethods(CType(3, WebSupergoo.ABCpdf10.CryptMethodType))
                abcDoc.Encryption.OwnerPassword = sPassword
                abcDoc.Encryption.Password = sPassword

            End If

            abcDoc.Save(sOutFileName)
            Return Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.SavePDFFile('" & sOutFileName & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.Error
    End Function
#End Region

#Region " ExtractEmbeddedFilesInternal "
    ''' <summary>
    ''' Extract embedded files.
    ''' </summary>
    ''' <param name="abcDoc">reference to the ABCpdf Doc.</param>
    ''' <param name="dataExchange">Object for data exchange between onCC and the helper.</param>
    ''' <returns>Return code.</returns>
    Private Function ExtractEmbeddedFilesInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
        Try
            ' Uses the same decompression filter as the listing, then keeps only attachments whose
            ' names pass the include and exclude masks.
            For Each de As KeyValuePair(Of String, Objects.FileSpecification) In abcDoc.ObjectSoup.Catalog.GetEmbeddedFiles()
                Dim os As Objects.FileSpecification = de.Value
                Dim ef As Objects.EmbeddedFile = os.EmbeddedFile
                ' Decompress stream, return false if stream not compressed
                If Not ef Is Nothing AndAlso ef.Decompress() Then
                    If CCommon.CheckFileByMasks(os.Uri, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                        Dim sOutFileName As String = CFileTools.GetFileName(os.Uri)
                        Dim sOutFileExt As String = CFileTools.GetFileExt(os.Uri)
                        ' An attachment without an extension is written with ".pdf".
                        If String.IsNullOrEmpty(sOutFileExt) Then
                            sOutFileExt = ".pdf"
                        End If

                        ' The target file name is built by the macro wrapper from the source file
                        ' and the attachment name.
                        Dim sDstFileName As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, sOutFileName & sOutFileExt)
                        Dim sCombinedPath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sDstFileName)
                        ' Targets whose full path falls outside the output folder, for example
                        ' names with "..\" segments, are logged and skipped while the loop goes
                        ' on.
                        If Not IsPathInsideFolder(sCombinedPath, dataExchange.sOutFolder) Then
                            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') skips the attachment '" & os.Uri & "': the target path is outside of the output folder")
                            Continue For
                        End If
                        ' The final path is passed through CreateUnicueFileName before writing;
                        ' the decompressed bytes are written and their length is the size recorded
                        ' in the list.
                        Dim sExtractedFilePath As String = CFileTools.CreateUnicueFileName(sCombinedPath, False, CFileTools.m_nMaxPathLen)
                        Dim bytes() As Byte = ef.GetData
                        File.WriteAllBytes(sExtractedFilePath, bytes)

                        dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sExtractedFilePath, bytes.Length, DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))

                    End If
                End If

            Next

        Catch ex As Exception
            ' An exception stops the whole loop; files already written remain, are listed, and the
            ' result is Error.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.ExtractEmbeddedFilesInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.Error
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Checks whether the path is located inside the folder.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(sPath As String, sFolder As String) As Boolean
        ' Both paths are normalized with GetFullPath so relative parts are resolved first; an
        ' empty folder stands for the current directory.
        Dim sBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(sFolder), ".", sFolder))
        ' A trailing separator is added so a sibling folder sharing the prefix does not match.
        ' Example: base "C:\out\" rejects "C:\output\a.pdf", which a bare "C:\out" prefix would
        ' accept. The comparison ignores case.
        If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region

#Region " ProcessFile "
    ''' <summary>
    ''' Performs the file processing and execute the FileProcessingFunc delegate.
    ''' </summary>
    ''' <param name="dataExchange">The data exchange object that describe task parameters.</param>
    ''' <param name="fpf">FileProcessingFunc delegate.</param>
    ''' <returns>The file processing status.</returns>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        ' The license check runs on every call, before any Doc is created.
        SetLicense()

        ' Prepare data callback for complex procedure
        m_cbData = New CDataCallback

        ' Prepare callback geometry for related complex steps
        Select Case dataExchange.GetType()
            ' A fresh callback data object is made for each call. Image conversions and collage
            ' printing get two half grains; other conversions and prints get one full grain, and
            ' other data exchange types get none.
            Case GetType(ITaskProc.Convert_DataExchange)
                Select Case DirectCast(dataExchange, ITaskProc.Convert_DataExchange).SaveSettings.GetType()
                    Case GetType(ITaskProc.CPNGSaveSettings), GetType(ITaskProc.CTIFFSaveSettings), GetType(ITaskProc.CJPEGSaveSettings)
                        ' Two steps - ConvertFile and save
                        m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                        m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                    Case Else
                        m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = Decimal.One})
                End Select

            Case GetType(ITaskProc.Print_DataExchange)
                Dim src = DirectCast(dataExchange, ITaskProc.Print_DataExchange)
                If IsPagesCollageConfigured(src.PrintSettings) Then
                    m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.ConvertFile, .duration = 0.5D})
                    m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.Print, .duration = 0.5D})
                Else
                    m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = ITaskProc.EProcID.Print, .duration = Decimal.One})
                End If

        End Select

        ' The callback holder stays alive for open, processing and close, and is disposed when the
        ' method returns.
        Using hold As New CHelperCallbackBase.CDocumentCallbackHolder(m_Callback, m_cbData)
            Dim abcpdf As WebSupergoo.ABCpdf10.Doc = Nothing
            ' OpenFile resets the source password and picks the loader; abcpdf is only used when
            ' it returns Ok.
            Dim eRet As Utils.RC = OpenFile(dataExchange.sFile, dataExchange.saPassword, abcpdf)
            If Utils.RC.Ok = eRet Then
                ' Without a job ini the source path is the file itself; with one, Query/Filepath
                ' overrides it (defaulting to the file) and Query/OutFormat supplies the output
                ' extension used for collage watermark macros.
                If IsNothing(dataExchange.jobIniFile) Then
                    m_sSrcFilePath = dataExchange.sFile
                Else
                    m_sSrcFilePath = dataExchange.jobIniFile.GetString("Query", "Filepath", dataExchange.sFile, 0)
                    m_sOutFileExt = dataExchange.jobIniFile.GetString("Query", "OutFormat", "", 0)
                End If

                ' The processing function's result is what the caller receives; the document is
                ' closed right after it returns.
                eRet = fpf(abcpdf, dataExchange)
                CloseDoc(abcpdf)

            Else
                ' Only BadOpen lets the caller try another helper; FileNotFound, BadData,
                ' IncorrectPassword and PluginTimeout do not.
                dataExchange.bCanTryAnotherHelper = (Utils.RC.BadOpen = eRet)

            End If

            Return eRet
        End Using

    End Function
#End Region

#Region " CalculateTotalPagesQuantity "
    ''' <summary>
    ''' Calculate the totsl pages quantity in appropriate page ranges.
    ''' </summary>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <param name="ls">The loading settings.</param>
    ''' <returns>Return code. </returns>
    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' The settings are stored before ProcessFile because the loaders and the page-range code
        ' read them during the call.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
    End Function
#End Region

#Region " CalculateColorPagesQuantity "
    ''' <summary>
    ''' Calculate the color and gray scale pages quantity.
    ''' </summary>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <param name="ls">The loading settings.</param>
    ''' <returns></returns>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' As with the total count, settings are stored first and the page-range worker does the
        ' rendering.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateColorPagesQuantityInternal)
    End Function
#End Region

#Region " GetDocInfo "
    ''' <summary>
    ''' Gets the not empty pages.
    ''' </summary>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <param name="ls">The loading settings.</param>
    ''' <returns>Return code.</returns>
    Public Function GetNotEmptyPages(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Settings are stored first; the result is a comma-separated list of non-empty page
        ' numbers.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetNotEmptyPagesInternal)
    End Function
#End Region

#Region " GetBarcodes "
    ''' <summary>
    ''' Gets the barcodes.
    ''' </summary>
    ''' <param name="dataExchange">Object for input and output data (filenames, barcodes etc.).</param>
    ''' <param name="ls">The settings loading settings.</param>
    ''' <returns></returns>
    Public Function GetBarcodes(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Settings are stored first; the render resolution for scanning comes from them.
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf GetBarcodesInternal)
    End Function
#End Region

#Region " FillHelperInfo "
    Private Sub AddItem2Dict(dict As Dictionary(Of ITaskProc.EFileType, ITaskProc.EFileType), item As ITaskProc.EFileType)
        ' Duplicates are ignored, so a file type reachable through several installed applications
        ' is listed once.
        If dict.ContainsKey(item) Then Return
        dict.Add(item, item)
    End Sub

#End Region

#Region " QueryPageSettings "
    ''' <summary>
    ''' Prepares the page settings for the page that will be printed next.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="ev">The event data.</param>
    Protected Sub QueryPageSettings(sender As Object, ev As System.Drawing.Printing.QueryPageSettingsEventArgs)
        ' Raised before each page is printed; a False from the progress callback cancels the print
        ' job through ev.Cancel.
        If Not CHelperCallbackBase.StartPageCallback(Me.m_Callback, Me.m_cbData, 1) Then
            ev.Cancel = True
            Return
        End If

        ' Set up the page to print...
        m_PRN_nActualPageNum = m_PRNpagesList(m_PRN_nActualPagesListPos)
        ' The page is taken from the current list position, which PrintPage advances after
        ' drawing.
        m_PRN_abcDoc.PageNumber = m_PRN_nActualPageNum

        ' The crop box is copied into a new XRect and then used as both the drawing rect and the
        ' crop box, so rendering covers exactly the visible page.
        Dim cropRect As New WebSupergoo.ABCpdf10.XRect(m_PRN_abcDoc.CropBox.ToString())
        m_PRN_abcDoc.Rect.SetRect(cropRect)
        m_PRN_abcDoc.CropBox.SetRect(cropRect)

        ' The page size in points is handed to InitPageSettings, which prepares paper and
        ' orientation for this page.
        m_fSrcPageWidth = CCommon.PDF2Points(CDec(cropRect.Width))
        m_fSrcPageHeight = CCommon.PDF2Points(CDec(cropRect.Height))

        InitPageSettings(ev, m_PRN_nActualPageNum, m_sLogFilePath)
    End Sub
#End Region

#Region " DOCPage2GDIStream "

    ''' <summary>
    ''' Renders the current page of the print document as EMF for "emf" and as PNG for any other
    ''' value, returning Nothing on no data or on an exception; the caller disposes the stream.
    ''' </summary>
    Public Function DOCPage2GDIStream(fmt As String) As MemoryStream
        Try
            Dim pic() As Byte = Nothing
            Select Case fmt
                Case "emf"      '12446   ptWidth ptHeight ptResolution	Layout size for printing in "points" (1/72 of an inch), this should match the size of the EMFs in the pdf to avoid scaling. To specify the resolution (in DPI) to save the Bitmap as, for example 600.
                    ' RenderTextAsText is set to "0" when text should be vectorized and "1"
                    ' otherwise.
                    m_PRN_abcDoc.SetInfo(0, "RenderTextAsText", If(m_PrintSettings.bVectorizeText, "0", "1"))
                    pic = m_PRN_abcDoc.Rendering.GetData(".emf")

                Case Else
                    ' to get text scaled have to change DotsPerInch when drawing
                    pic = m_PRN_abcDoc.Rendering.GetData(".png")
            End Select
            ' No render data yields Nothing, which PrintPage treats as a page with nothing to
            ' draw.
            If IsNothing(pic) Then Return Nothing

            Return New MemoryStream(pic)

        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.DOCPage2GDIStream() throws an exception: '" & ex.Message & "'")
        End Try
        Return Nothing
    End Function

#End Region

#Region " PrintPage "
    ''' <summary>
    ''' Callbacks the method to draw the current page to printer. Incrementing is done inside in 
    ''' the loop : depend of the job, printer, options...
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="ev">The <see cref="System.Drawing.Printing.PrintPageEventArgs"/> instance containing the event data.</param>
    Protected Sub PrintPage(sender As Object, ev As System.Drawing.Printing.PrintPageEventArgs)
        m_PRN_abcDoc.Rendering.AutoRotate = False
        ' The render resolution is the larger of the device's X and Y DPI, at least 72. Example: a
        ' 600 by 300 DPI device renders at 600.
        m_PRN_abcDoc.Rendering.BitsPerChannel = 8

        ' The best setting
        m_PRN_abcDoc.Rendering.DotsPerInch = Math.Max(72.0F, Math.Max(ev.Graphics.DpiX, ev.Graphics.DpiY))
        ' Annotations follow PDF.DrawAnnotations for every printed page.
        m_PRN_abcDoc.Rendering.DrawAnnotations = m_LoadingSettings.GetValue("PDF.DrawAnnotations")

        ' At the moment I use same render mode for all users ...
        m_PRN_abcDoc.Rendering.ColorSpace = If(m_PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale And m_PrintSettings.bPrintAsImage,
                                                WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Gray,
                                                WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb)

        ' Prepare Drawing to the Printer
        If ev.PageSettings.Color Then
            ' The page settings' Color flag decides the final color space, replacing the value
            ' chosen just above.
            m_PRN_abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Rgb
        Else
            m_PRN_abcDoc.Rendering.ColorSpace = WebSupergoo.ABCpdf10.XRendering.ColorSpaceType.Gray
        End If

        ' The page's /Rotate value feeds GetPagePrintingGeometry, which returns the drawing rect
        ' sfr, the paper rect tfr and an optional transform.
        Dim nSearchRotate As Integer = m_PRN_abcDoc.GetInfoInt(m_PRN_abcDoc.Page, "Rotate")
        Dim mtx As System.Drawing.Drawing2D.Matrix = Nothing
        Dim sfr As System.Drawing.RectangleF = New System.Drawing.RectangleF
        Dim tfr As System.Drawing.RectangleF = New System.Drawing.RectangleF
        Dim nPersonalAdditionalRotation As Integer = 0

        GetPagePrintingGeometry(nSearchRotate, sfr, mtx, tfr, nPersonalAdditionalRotation, m_PrintSettings, Me, m_PrintersAbilities)

        With ev.Graphics
            .PageUnit = System.Drawing.GraphicsUnit.Display

            Dim mtx_prev As System.Drawing.Drawing2D.Matrix = Nothing
            ' The current transform is saved before the page transform is multiplied in, and
            ' restored at the end so the next page starts clean.
            If Not IsNothing(mtx) Then
                mtx_prev = .Transform
                .MultiplyTransform(mtx)
                mtx.Dispose()
                mtx = Nothing
            End If

            ' USER WATERMARKS IN print page 
            Dim hardMargins As New ITaskProc.CPageMargins(m_fHardMarginXLeft, m_fHardMarginYTop, m_fHardMarginXRight, m_fHardMarginYBottom)
            ' Watermarks are drawn before the page with the last flag False and again after it
            ' with True, so some lie under the page image and others on top.
            DrawInPrintWatermarks(ev.Graphics, m_PRN_nActualPageNum, CInt(m_PRN_abcDoc.PageCount), m_sSrcFilePath, m_PrintSettings.printInWatermarks, tfr, m_MacrosWrapper, hardMargins, False, m_sLogFilePath)

            ' Clipping to sfr keeps the page image inside its target area; the clip is reset
            ' afterwards so the later watermarks and marks are not cut off.
            .SetClip(sfr)

            ' PNG is used when printing as image and EMF otherwise; the wrapper object turns the
            ' stream into an Image that is drawn scaled into sfr.
            Using ms As MemoryStream = DOCPage2GDIStream(If(m_PrintSettings.bPrintAsImage, "png", "emf"))  ' color/BW !
                If Not IsNothing(ms) Then

                    Dim screen_abstraction As Object = Nothing
                    If m_PrintSettings.bPrintAsImage Then
                        screen_abstraction = New CBitmapObject(ms)
                    Else
                        screen_abstraction = New CMetaFileObject(ms)
                    End If
                    If Not IsNothing(screen_abstraction) Then

                        Using bmp As Object = screen_abstraction.GetImage()
                            If Not IsNothing(bmp) Then
                                .DrawImage(CType(bmp, Image), sfr) ' here render translates to target geometry and renders the FULL PDF PAGE in the requested size
                            End If
                        End Using
                        screen_abstraction.Dispose()
                        screen_abstraction = Nothing
                    End If
                End If
            End Using

            .ResetClip()

            'USER WATERMARKS OUT print page
            DrawInPrintWatermarks(ev.Graphics, m_PRN_nActualPageNum, CInt(m_PRN_abcDoc.PageCount), m_sSrcFilePath, m_PrintSettings.printInWatermarks, tfr, m_MacrosWrapper, hardMargins, True, m_sLogFilePath)

            ' Watermarks can be configured separately for each printer.
            If m_PrintSettings.bDisplayPrintArea Then
                ' A blue rectangle marks the print area and a red one the paper bounds.
                .DrawRectangle(New Pen(Color.Blue), sfr.X, sfr.Y, sfr.Width, sfr.Height)  ' in pnt
                ' Draw paper bounds
                .DrawRectangle(New Pen(Color.Red), tfr.X, tfr.Y, tfr.Width, tfr.Height)
            End If

            If (m_PrintSettings.bPrintCutMarks) Then
                CPrintingBase.DrawCutMarks(ev.Graphics, New Pen(Color.Black), sfr)
            End If

            ' make again like it was before margins were set up
            If Not IsNothing(mtx_prev) Then
                .Transform = mtx_prev
                mtx_prev.Dispose()
                mtx_prev = Nothing
            End If
        End With

        ' The counter adds one per copy for every printed page. Example: three pages with two
        ' copies give 6. HasMorePages stays True while the position is still inside
        ' m_PRNpagesList.
        m_PRN_nProcessedPagesCounter += m_PrintSettings.nCopies
        m_PRN_nActualPagesListPos += 1

        ev.HasMorePages = (m_PRN_nActualPagesListPos < m_PRNpagesList.Count)

    End Sub
#End Region

#Region " StrToSingleLine, ABCDocumentToCollage "

    ''' <summary>
    ''' Converts first line of watermark template string intoo a single-line string.
    ''' </summary>
    ''' <param name="str">Original string.</param>
    ''' <returns>Single-line string.</returns>
    Private Function StrToSingleLine(str As String) As String
        If Not String.IsNullOrEmpty(str) Then
            ' Returns the text before the first CR or LF, the whole string when there is none, and
            ' Nothing for null or empty input. Example: "Page 1" & vbCrLf & "x" gives "Page 1".
            Dim nIndex As Integer = str.IndexOfAny(New Char() {Chr(13), Chr(10), Chr(13)})
            If 0 > nIndex Then Return str
            Return str.Substring(0, nIndex)

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Arranges the pages for collage printing.
    ''' </summary>
    ''' <param name="abcDoc">ABCpdf wrapper reference.</param>
    ''' <param name="dataExchange">The print settings.</param>
    ''' <returns>Return code.</returns>
    Private Function ABCDocumentToCollage(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        ' Prepare the Advanced Collage Features
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper.DocumentToCollage() entry")

        ' Check do we need these things...
        Dim nPagesQty As Integer = dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet * dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet
        ' Cells per sheet are horizontal times vertical; 1 or fewer returns Ok with the document
        ' and page list left untouched.
        If 1 >= nPagesQty Then
            Return Utils.RC.Ok ' Just to do not change some values
        End If

        ' Get full sizes, cell sizes and spacings of the collage
        Dim nFullWidthPdf As Decimal = 0
        Dim nFullHeightPdf As Decimal = 0
        Dim nCellWidthPdf As Decimal = 0
        Dim nCellHeightPdf As Decimal = 0
        Dim nHorSpacingPdf As Decimal = 0
        Dim nVerSpacingPdf As Decimal = 0

        ' The sheet size, cell size and spacings come back in PDF points; a failure returns Error.
        If Not GetCollageGeometryInPDFPoints(dataExchange.PrintSettings, nFullWidthPdf, nFullHeightPdf, nCellWidthPdf, nCellHeightPdf, nHorSpacingPdf, nVerSpacingPdf) Then Return Utils.RC.Error

        Dim nStartPagesNumber As Integer = 0

        ' Initiate the complex callbacks (arrays of callbacks: one for whole operation, one for each file (!ABCpdf 9 images), one for each AdvancedCollage page)
        Dim nAmountSteps As Integer = m_PRNpagesList.Count
        ' One progress step per page in the current print list.
        If Not CHelperCallbackBase.StartGrainCallback(Me.m_Callback, Me.m_cbData, nAmountSteps) Then
            Return Utils.RC.Cancel
        End If

        ' Add options to pass annotations or not to collage building
        Dim bDrawAnnotations As Object = m_LoadingSettings.GetValue("PDF.DrawAnnotations")

        'Add frame rectangle
        ' Watermarks can be configured separately for each printer.
        Dim cv As Color = dataExchange.PrintSettings.PagesCollage.sbFrameRectBrush.Color

        ' Iterate pages, before this get real pages quantity
        Dim nCurrPageLayoutLoading As Integer = 1
        ' The sheet document is sized to the full collage, and Rect is shrunk to one cell.
        ' Example: a 2 by 2 grid on 612 by 792 gives 306 by 396 cells.
        Dim newDoc As New WebSupergoo.ABCpdf10.Doc
        newDoc.MediaBox.String = "0, 0, " & Decimal.ToInt32(nFullWidthPdf).ToString & ", " & Decimal.ToInt32(nFullHeightPdf).ToString
        newDoc.Rect.String = newDoc.MediaBox.String
        newDoc.Rect.Magnify(1 / dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet, 1 / dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet)

        ' Embed text to outpdf
        Dim dataTextOnPageWatermark As CTextOnPageWatermark = Nothing
        Dim cf As Color
        Dim fnt As Font = Nothing

        ' Only the first print-in watermark is used, with a font chosen to suit one cell.
        If Not IsNothing(dataExchange.PrintSettings.PagesCollage.printInWatermarks) AndAlso dataExchange.PrintSettings.PagesCollage.printInWatermarks.Count > 0 Then 'print in watermarks
            dataTextOnPageWatermark = CType(dataExchange.PrintSettings.PagesCollage.printInWatermarks(0), CTextOnPageWatermark)
            cf = CType(dataTextOnPageWatermark.fontColor, Color)

            fnt = GetPNFont(dataTextOnPageWatermark, New System.Drawing.RectangleF(CType(newDoc.Rect.Left, Single), CType(newDoc.Rect.Bottom, Single), CType(newDoc.Rect.Width, Single), CType(newDoc.Rect.Height, Single)))

        End If

        If Not IsNothing(fnt) Then 'print in watermarks
            ' The font is added once and serves every cell and sheet.
            newDoc.Font = newDoc.AddFont(fnt.Name)
            newDoc.FontSize = CType(fnt.Size, Integer)
        End If

        ' Each pass makes one sheet; cells fill row by row from the top, and left to right within
        ' a row.
        While True ' Loop for all destination documents

            ' new destionation page
            newDoc.Page = newDoc.AddPage()

            For i = 0 To dataExchange.PrintSettings.PagesCollage.nVerPagesOnTheSheet - 1
                For j = 0 To dataExchange.PrintSettings.PagesCollage.nHorPagesOnTheSheet - 1
                    If Not CHelperCallbackBase.StartPageCallback(Me.m_Callback, Me.m_cbData, nCurrPageLayoutLoading) Then
                        Return Utils.RC.Cancel
                    End If

                    ' Each cell takes the next page from m_PRNpagesList, so page selection and
                    ' reverse order carry into the collage.
                    abcDoc.PageNumber = m_PRNpagesList(nStartPagesNumber)

                    ' Calculate scale and position on the collage page
                    Dim page_width As Decimal = CType(abcDoc.MediaBox.Width, Decimal)
                    Dim page_height As Decimal = CType(abcDoc.MediaBox.Height, Decimal)
                    ' The page is scaled to fit the cell with its aspect ratio kept, then centred.
                    ' Example: a 792 by 612 page in a 306 by 396 cell gives scale about 0.386,
                    ' size 306 by 236.4 and a vertical offset of 79.8.
                    Dim scale As Decimal = Math.Min(nCellWidthPdf / page_width, nCellHeightPdf / page_height)
                    Dim adjusted_width As Decimal = page_width * scale
                    Dim adjusted_height As Decimal = page_height * scale
                    Dim adjusted_offset_x As Decimal = (nCellWidthPdf - adjusted_width) / 2
                    Dim adjusted_offset_y As Decimal = (nCellHeightPdf - adjusted_height) / 2

                    ' Geometry
                    newDoc.Rect.Position(j * nCellWidthPdf + adjusted_offset_x, nFullHeightPdf - ((i + 1) * nCellHeightPdf - adjusted_offset_y))
                    ' PDF y grows upwards, so row i from the top sits at full height minus (i + 1)
                    ' cell heights, raised by the vertical offset; the rect is then inset by the
                    ' spacings before the page is drawn.
                    newDoc.Rect.Resize(adjusted_width, adjusted_height)

                    ' Adding inset points and drawing an abcDoc items to page collage
                    newDoc.Rect.Inset(nHorSpacingPdf, nVerSpacingPdf)
                    newDoc.AddImageDoc(abcDoc, abcDoc.PageNumber, Nothing, CType(bDrawAnnotations, Boolean))

                    ' The frame is drawn around the inset rect in the configured frame brush
                    ' color.
                    If dataExchange.PrintSettings.PagesCollage.bDrawFrameRect Then
                        newDoc.Color.String = cv.R.ToString & "," & cv.G.ToString & "," & cv.B.ToString
                        newDoc.FrameRect()
                    End If

                    'WATERMARKS
                    If Not IsNothing(fnt) Then ' do not print watermarks
                        ' The watermark template is rendered for each source page with its real
                        ' page number and count, then cut to its first line.
                        Dim objMacrosGetReal As CPathGeneratorInfo = New CPathGeneratorInfo(CType(-1, ITaskProc.ExistingFileActions), m_sSrcFilePath, m_sOutFileExt, abcDoc.PageNumber, "", abcDoc.PageCount, "")

                        Dim sWatermarkValue As String = CCommon.RenderWatermarkString(dataTextOnPageWatermark.sTemplate, objMacrosGetReal, Nothing, dataExchange.mw)
                        sWatermarkValue = StrToSingleLine(sWatermarkValue)
                        If Not String.IsNullOrEmpty(sWatermarkValue) Then
                            Dim nWatermarkWidth As Decimal = CType(newDoc.MeasureText(sWatermarkValue), Decimal)
                            Dim nWatermarkHeight As Decimal = CType(newDoc.FontSize + 1, Decimal)

                            ' The text is placed inside the cell rect, with y measured down from
                            ' the top. Example for centre: x = left + (width - text width) / 2.
                            Select Case dataTextOnPageWatermark.nHorPosition
                                Case EHAlign.Left
                                    newDoc.Pos.X = newDoc.Rect.Left

                                Case EHAlign.Center
                                    newDoc.Pos.X = newDoc.Rect.Left + (newDoc.Rect.Width - nWatermarkWidth) / 2

                                Case EHAlign.Right
                                    newDoc.Pos.X = newDoc.Rect.Left + (newDoc.Rect.Width - nWatermarkWidth)
                            End Select

                            Select Case dataTextOnPageWatermark.nVertPosition
                                Case EVAlign.Top
                                    newDoc.Pos.Y = newDoc.Rect.Top

                                Case EVAlign.Center
                                    newDoc.Pos.Y = newDoc.Rect.Top - (newDoc.Rect.Height - nWatermarkHeight) / 2

                                Case EVAlign.Bottom
                                    newDoc.Pos.Y = newDoc.Rect.Top - (newDoc.Rect.Height - nWatermarkHeight)
                            End Select
                            newDoc.Color.String = cf.R.ToString & "," & cf.G.ToString & "," & cf.B.ToString
                            newDoc.AddText(sWatermarkValue)

                        End If

                    End If

                    ' Next Page

                    nStartPagesNumber += 1

                    ' The loop ends once every listed page is placed, so the last sheet may have
                    ' empty cells.
                    If nStartPagesNumber >= nAmountSteps Then
                        Exit While
                    End If

                Next

            Next

        End While

        ' Initialize WebSupergoo document
        abcDoc.Dispose()
        ' The source document is disposed and replaced through ByRef by the collage, and the page
        ' list is rebuilt as all sheets in order, since the old numbers no longer apply.
        abcDoc = newDoc

        m_PRNpagesList = CCommon.GetPagesListFromRanges(abcDoc.PageCount, "all", False, ITaskProc.EPageRangeSelection.All, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))

        Return Utils.RC.Ok

    End Function
#End Region

#Region " DoPageResize "
    ''' <summary>
    ''' Resize the page.
    ''' </summary>
    ''' <param name="abcDoc">ABCpdf wrapper reference.</param>
    ''' <param name="nPage">The page number.</param>
    ''' <param name="action">The page resizing action.</param>
    ''' <returns></returns>
    Private Function DoPageResize(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, nPage As Integer, action As CPageResize, cbData As ITaskProc.CDataCallback) As Utils.RC
        abcDoc.PageNumber = nPage

        ' Original page size
        Dim fOrigWidth As Decimal = CType(abcDoc.MediaBox.Width, Decimal)
        Dim fOrigHeight As Decimal = CType(abcDoc.MediaBox.Height, Decimal)

        ' Take into account page rotation angle
        Dim nPageRotationAngle As Integer = abcDoc.GetInfoInt(abcDoc.Page, "/Rotate")
        Dim fCurrWidth As Decimal = fOrigWidth
        Dim fCurrHeight As Decimal = fOrigHeight
        ' For 90 or 270 degree rotation, width and height are swapped so the requested size refers
        ' to the page as displayed.
        If nPageRotationAngle = 90 OrElse nPageRotationAngle = 270 Then
            fCurrWidth = fOrigHeight
            fCurrHeight = fOrigWidth
        End If

        ' Parameter new page width and height in PDF units
        Dim fParamWidth As Decimal = 0
        Dim fParamHeight As Decimal = 0
        ' Percentages apply to the displayed size. Example: 50 percent of 612 by 792 gives 306 by
        ' 396. Other units go through Units2PDF at 72 per inch.
        Select Case action.units
            Case EUnitMeasure.percents
                fParamWidth = action.width * fCurrWidth / 100.0
                fParamHeight = action.height * fCurrHeight / 100.0

            Case Else
                fParamWidth = CPDFiumCrops.Units2PDF(action.width, action.units, 72)
                fParamHeight = CPDFiumCrops.Units2PDF(action.height, action.units, 72)

        End Select

        Dim fInitialWidth As Decimal = fParamWidth
        Dim fInitialHeight As Decimal = fParamHeight
        ' Calculate pages new size acccording fit mode
        If -1 <> action.nFitMode Then
            Dim fScale As Decimal = Math.Min(fParamWidth / fCurrWidth, fParamHeight / fCurrHeight)
            fParamWidth = fCurrWidth * fScale
            fParamHeight = fCurrHeight * fScale
        End If

        Dim fResultWidth As Decimal = fParamWidth
        Dim fResultHeight As Decimal = fParamHeight
        ' Is stretch or shrink page size
        If Utils.FitMode.None_or_Stretch <> action.nFitMode Then
            fInitialWidth = fResultWidth
            fInitialHeight = fResultHeight
        End If

        ' For rotated pages the sizes are swapped back, because the media box is stored without
        ' the rotation applied.
        If nPageRotationAngle = 90 OrElse nPageRotationAngle = 270 Then
            fResultHeight = fParamWidth
            fResultWidth = fParamHeight
            Dim fTmp As Decimal = fInitialWidth
            fInitialWidth = fInitialHeight
            fInitialHeight = fTmp
        End If

        Using newDoc As New WebSupergoo.ABCpdf10.Doc
            ' fill new page's
            newDoc.MediaBox.String = "0, 0, " & Decimal.ToInt32(fOrigWidth).ToString & ", " & Decimal.ToInt32(fOrigHeight).ToString
            newDoc.Rect.Resize(fOrigWidth, fOrigHeight)
            newDoc.Page = newDoc.AddPage
            ' The temporary copy and the rebuilt page both get the original /Rotate value, so the
            ' page's rotation survives the replacement.
            newDoc.AddImageDoc(abcDoc, abcDoc.PageNumber, Nothing, True)
            newDoc.SetInfo(newDoc.Page, "/Rotate", nPageRotationAngle)

            ' If pdf page shrink, then we have border else display filled image
            abcDoc.Delete(abcDoc.Page)
            ' The box is truncated to whole points, and the content rect is centred in it by
            ' offsetting half the size difference on each axis.
            abcDoc.MediaBox.String = "0, 0, " & Decimal.ToInt32(fInitialWidth).ToString & ", " & Decimal.ToInt32(fInitialHeight).ToString
            abcDoc.Page = abcDoc.AddPage(nPage)
            abcDoc.Rect.Position((fInitialWidth - fResultWidth) / 2, (fInitialHeight - fResultHeight) / 2)
            abcDoc.Rect.Resize(fResultWidth, fResultHeight)

            ' Copy page from others
            abcDoc.AddImageDoc(newDoc, newDoc.PageNumber, Nothing, True)
            abcDoc.SetInfo(abcDoc.Page, "/Rotate", nPageRotationAngle)
        End Using

        Return Utils.RC.Ok
    End Function
#End Region

#Region " PrintFileInternal_PD "
    ''' <summary>
    ''' Prints the file by using .NET Framework GDI+ implemented printing wrapper.
    ''' </summary>
    ''' <param name="abcDoc">ABCpdf wrapper reference.</param>
    ''' <param name="dataExchange">Print settings.</param>
    ''' <returns>Return code.</returns>
    Private Function PrintFileInternal_PD(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper.PrintFileInternal_PD() entry")
        Dim eRet As Utils.RC = Utils.RC.UndefinedError

        Try
            ' Collect output files list, iterate pages and save them with corresponding names in the output folder
            m_PRNpagesList = CCommon.GetPagesListFromRanges(abcDoc.PageCount, dataExchange.PrintSettings.sPageRange, dataExchange.PrintSettings.nReverseOrder,
                                                            dataExchange.PrintSettings.nPageRangeSelection, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
            ' Nothing from the range parser returns InvalidPageRange before any printing state is
            ' set.
            If IsNothing(m_PRNpagesList) Then
                Return Utils.RC.InvalidPageRange
            End If

            ' update the member
            m_PrintSettings = dataExchange.PrintSettings

            ' We scale page according collage settings
            eRet = ABCDocumentToCollage(abcDoc, dataExchange)
            ' The collage step may replace both the document and the page list, so it runs before
            ' the shared print fields are filled from them.
            If Utils.RC.Ok <> eRet Then
                Return eRet
            End If

            ' 1. Print cycle start to zero
            m_PRN_nActualPagesListPos = 0

            ' 2. Calculate actually printed pages number
            m_PRN_nProcessedPagesCounter = 0
            dataExchange.nPrintedPages = 0

            ' The printer name is stored in the document under EmfDeviceName for EMF rendering.
            abcDoc.SetInfo(0, "EmfDeviceName", dataExchange.PrintSettings.sPrinterName)

            ' 3. Set doc source
            m_PRN_abcDoc = abcDoc

            ' get here total pages to print 
            m_PRN_nTotalPageNum = CInt(m_PRN_abcDoc.PageCount)

            ' Prepare tray collection by pages
            FillCustomTrayIDForPages(m_PRN_nTotalPageNum, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
            ' The per-page tray and color-mode tables are sized for the page count after the
            ' collage step.
            FillCustomColorModeForPages(m_PRN_nTotalPageNum, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))

            If Not CHelperCallbackBase.StartGrainCallback(Me.m_Callback, Me.m_cbData, m_PRNpagesList.Count) Then
                Return Utils.RC.Cancel
            End If

            ' PrintPage will be executed here for each page to be printed
            Dim fQueryPageSettings As New System.Drawing.Printing.QueryPageSettingsEventHandler(AddressOf QueryPageSettings)
            Dim fPrintPage As New System.Drawing.Printing.PrintPageEventHandler(AddressOf PrintPage)
            Dim sJobName As String = CCommon.GetPrintJobName(dataExchange, Nothing, 0)
            ' Print drives QueryPageSettings and then PrintPage for each page until HasMorePages
            ' turns False.
            eRet = m_PrintersAbilities.Print(dataExchange.PrintSettings, sJobName, fQueryPageSettings, fPrintPage)
            If Utils.RC.Ok <> eRet Then
                Return eRet
            End If

            ' Copy processed pages quantity to DE object
            If 0 < m_PRN_nProcessedPagesCounter Then
                ' Only a positive printed count makes the result Ok; when nothing was printed it
                ' stays UndefinedError.
                dataExchange.nPrintedPages = m_PRN_nProcessedPagesCounter
                eRet = Utils.RC.Ok
            End If

        Catch ex As Exception
            ' Any exception while preparing or printing is logged and reported as Error.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "Exception: '" & ex.Message & "'")
            eRet = Utils.RC.Error
        End Try

        Return eRet
    End Function
#End Region

#Region " SetPageSource, CreateXPSForPrinting, StampPageAnnotations, PrintFileInternal_RF "
    Public Sub SetPageSource(ByRef prnTicket As System.Printing.PrintTicket, ByRef prnCap As System.Printing.PrintCapabilities, pq As System.Printing.PrintQueue)
        ' Returns without changes when the ticket, capabilities or queue is missing.
        If IsNothing(prnTicket) Or IsNothing(prnCap) Or IsNothing(pq) Then Return

        ' Set up the page to print...
        m_PRN_nActualPageNum = m_PRNpagesList(m_PRN_nActualPagesListPos)

        ' The page is picked from the shared list position, which the print framework moves
        ' forward between calls.
        m_PRN_abcDoc.PageNumber = m_PRN_nActualPageNum

        Dim cropRect As New WebSupergoo.ABCpdf10.XRect(m_PRN_abcDoc.CropBox.ToString())
        m_PRN_abcDoc.Rect.SetRect(cropRect)
        m_PRN_abcDoc.CropBox.SetRect(cropRect)

        m_fSrcPageWidth = CCommon.PDF2Points(CDec(cropRect.Width))
        m_fSrcPageHeight = CCommon.PDF2Points(CDec(cropRect.Height))

        Select Case m_PrintSettings.nPaperSizeID
            ' PageSizeBased looks for a printer media size matching the source page in points,
            ' selects the input bin automatically and refreshes the capabilities; errors are
            ' ignored, so the ticket may end up partly changed.
            Case ITaskProc.EPaperSizeId.PageSizeBased
                Dim pms = m_PrintersAbilities.FindPageMediaSize(m_PrintSettings.sPrinterName, New SizeF(CType(m_fSrcPageWidth, Single), CType(m_fSrcPageHeight, Single)))
                If Not IsNothing(pms) Then
                    Try
                        prnTicket.InputBin = System.Printing.InputBin.AutoSelect
                        prnTicket.PageMediaSize = pms
                        prnCap = pq.GetPrintCapabilities(prnTicket)
                    Catch ex As Exception
                    End Try
                End If

            ' A value of -1 leaves the ticket as it is.
            Case -1 ' not set

            Case Else
                ' A specific paper size is looked up for the printer, matched to a media size and
                ' set on the ticket, and the capabilities are refreshed.
                Dim objPaperSize As System.Drawing.Printing.PaperSize = m_PrintersAbilities.GetPageSize(m_PrintSettings.sPrinterName, CType(m_PrintSettings.nPaperSizeID, ITaskProc.EPaperSizeId))
                If Not IsNothing(objPaperSize) Then
                    Dim pms = m_PrintersAbilities.FindPageMediaSize(m_PrintSettings.sPrinterName, New SizeF(objPaperSize.Width, objPaperSize.Height))
                    If Not IsNothing(pms) Then
                        prnTicket.PageMediaSize = pms
                        prnCap = pq.GetPrintCapabilities(prnTicket)
                    End If
                End If

        End Select
    End Sub

    Public Function CreateXPSForPrinting(ByRef sOutXPSFile As String, prnTicket As System.Printing.PrintTicket, prnCap As System.Printing.PrintCapabilities) As Utils.RC
        ' Returns BadData without a ticket or capabilities.
        If IsNothing(prnTicket) Or IsNothing(prnCap) Then Return Utils.RC.BadData

        ' Add options to pass annotations or not
        Dim bDrawAnnotations As Object = m_LoadingSettings.GetValue("PDF.DrawAnnotations")

        ' The page counter is reset here, since this method counts every page it adds.
        m_PRN_nProcessedPagesCounter = 0

        Dim imageable As System.Printing.PageImageableArea = prnCap.PageImageableArea
        Using newDoc As New WebSupergoo.ABCpdf10.Doc
            ' For running in the Windows Service we need to stamping annotations manually!!!
            For m_PRN_nActualPagesListPos = 0 To m_PRNpagesList.Count - 1

                ' The shared position field is the loop variable, so afterwards it equals the list
                ' count.
                m_PRN_nActualPageNum = m_PRNpagesList(m_PRN_nActualPagesListPos)
                m_PRN_abcDoc.PageNumber = m_PRN_nActualPageNum

                ' Annotations are stamped into the page content whenever the renderer is set to
                ' draw them.
                If m_PRN_abcDoc.Rendering.DrawAnnotations Then
                    StampPageAnnotations(m_PRN_abcDoc)
                End If

                m_PRN_abcDoc.Rect.SetRect(m_PRN_abcDoc.CropBox)
                m_PRN_abcDoc.CropBox.SetRect(m_PRN_abcDoc.CropBox)

                ' The source size in points is used for orientation and for
                ' GetPagePrintingGeometry.
                m_fSrcPageWidth = CCommon.PDF2Points(m_PRN_abcDoc.CropBox.Width)
                m_fSrcPageHeight = CCommon.PDF2Points(m_PRN_abcDoc.CropBox.Height)

                ' Defining the page orientation
                Dim bLandscape As Boolean = False
                ' AsInDocument means landscape when the page is wider than tall; other values ask
                ' the printer abilities object.
                Select Case m_PrintSettings.nPageOrientation
                    Case ITaskProc.EPageOrientation.AsInDocument
                        bLandscape = (m_fSrcPageWidth > m_fSrcPageHeight)
                    Case Else
                        bLandscape = m_PrintersAbilities.GetLandscape(m_PrintSettings.sPrinterName, m_PrintSettings.nPageOrientation)
                End Select

                If bLandscape Then
                    ' Landscape swaps the paper's width and height and measures the margins from
                    ' the opposite sides. Portrait example: 612 wide, origin 18, extent 576 gives
                    ' left 18 and right 612 - 576 - 18 = 18.
                    m_fPrnPageWidth = CCommon.RF2Points(CType(prnTicket.PageMediaSize.Height, Double))
                    m_fPrnPageHeight = CCommon.RF2Points(CType(prnTicket.PageMediaSize.Width, Double))
                    m_fHardMarginXRight = CCommon.RF2Points(imageable.OriginWidth)
                    m_fHardMarginXLeft = m_fPrnPageWidth - CCommon.RF2Points(imageable.ExtentWidth) - m_fHardMarginXRight
                    m_fHardMarginYBottom = CCommon.RF2Points(imageable.OriginHeight)
                    m_fHardMarginYTop = m_fPrnPageHeight - CCommon.RF2Points(imageable.ExtentHeight) - m_fHardMarginYBottom
                Else
                    m_fPrnPageWidth = CCommon.RF2Points(CType(prnTicket.PageMediaSize.Width, Double))
                    m_fPrnPageHeight = CCommon.RF2Points(CType(prnTicket.PageMediaSize.Height, Double))
                    m_fHardMarginXLeft = CCommon.RF2Points(imageable.OriginWidth)
                    m_fHardMarginXRight = m_fPrnPageWidth - CCommon.RF2Points(imageable.ExtentWidth) - m_fHardMarginXLeft
                    m_fHardMarginYTop = CCommon.RF2Points(imageable.OriginHeight)
                    m_fHardMarginYBottom = m_fPrnPageHeight - CCommon.RF2Points(imageable.ExtentHeight) - m_fHardMarginYTop
                End If

                Dim nSearchRotate As Integer = m_PRN_abcDoc.GetInfoInt(m_PRN_abcDoc.Page, "Rotate")
                Dim mtx As System.Drawing.Drawing2D.Matrix = Nothing
                Dim sfr As System.Drawing.RectangleF = New System.Drawing.RectangleF
                Dim tfr As System.Drawing.RectangleF = New System.Drawing.RectangleF
                Dim nPersonalAdditionalRotation As Integer = 0

                GetPagePrintingGeometry(nSearchRotate, sfr, mtx, tfr, nPersonalAdditionalRotation, m_PrintSettings, Me, m_PrintersAbilities)

                ' Fill new pdf doc with pages to print.
                newDoc.MediaBox.SetRect(CCommon.Points2PDF(CType(tfr.Left, Double)), CCommon.Points2PDF(CType(tfr.Top, Double)), CCommon.Points2PDF(CType(tfr.Width, Double)), CCommon.Points2PDF(CType(tfr.Height, Double)))
                ' The new page's box comes from the paper rect tfr and its drawing rect from sfr,
                ' both converted back to PDF units.
                newDoc.Rect.SetRect(CCommon.Points2PDF(CType(sfr.X, Double)), CCommon.Points2PDF(CType(sfr.Y, Double)), CCommon.Points2PDF(CType(sfr.Width, Double)), CCommon.Points2PDF(CType(sfr.Height, Double)))
                newDoc.Page = newDoc.AddPage()
                ' The page is drawn with annotations following PDF.DrawAnnotations.
                newDoc.AddImageDoc(m_PRN_abcDoc, m_PRN_abcDoc.PageNumber, Nothing, CType(bDrawAnnotations, Boolean))

                ' With bDisplayPrintArea on, a red frame marks the drawn area.
                If m_PrintSettings.bDisplayPrintArea Then
                    newDoc.Color.Red = 255
                    newDoc.FrameRect(True)
                End If

                ' Each page counts once per copy, as on the GDI path.
                m_PRN_nProcessedPagesCounter += m_PrintSettings.nCopies
                ' Next Page
            Next

            ' Save options for the output are set right before saving, since they take effect at
            ' save time.
            newDoc.SaveOptions.SaveQuality = 100   ' temporary

            newDoc.SaveOptions.EmbeddedGraphics = WebSupergoo.ABCpdf10.XSaveOptions.EmbeddedGraphicsType.Embedded
            ' If option is enabled then it means "Substitude not embedded fonts"
            newDoc.SaveOptions.FontSubstitution = WebSupergoo.ABCpdf10.XSaveOptions.FontSubstitutionType.Substitute
            newDoc.SaveOptions.Linearize = True
            newDoc.SaveOptions.Remap = True
            newDoc.Save(sOutXPSFile)  ' Minimum .NET 3.0 required!

        End Using
        ' The ByRef path is replaced by the converted file, which the print framework then prints.
        sOutXPSFile = CXPSHelper.XPS2MSXPS(sOutXPSFile, Nothing) ' convert to MSXPS only, so we can use reflection to create Package.
        Return Utils.RC.Ok
    End Function

    Public Function StampPageAnnotations(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc) As Boolean
        Try
            ' Only the current page is stamped; any exception returns False, and annotations
            ' stamped before it stay.
            Dim annots As Objects.Annotation() = CType(abcDoc.ObjectSoup(abcDoc.Page), Objects.Page).GetAnnotations
            For i = 0 To annots.Length - 1
                annots(i).Stamp()
            Next

        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Prints the file by creating XPS pages for the printing framework.
    ''' </summary>
    ''' <param name="abcDoc">ABCpdf wrapper reference.</param>
    ''' <param name="dataExchange">Print settings.</param>
    ''' <returns>Return code.</returns>
    Private Function PrintFileInternal_RF(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CABCHelper.PrintFileInternal_RF() entry")
        Dim eRet As Utils.RC = Utils.RC.UndefinedError

        ' Collect output files list, iterate pages and save them with corresponding names in the output folder
        m_PRNpagesList = CCommon.GetPagesListFromRanges(abcDoc.PageCount, dataExchange.PrintSettings.sPageRange, dataExchange.PrintSettings.nReverseOrder,
                                                            dataExchange.PrintSettings.nPageRangeSelection, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
        ' Nothing from the range parser returns InvalidPageRange.
        If IsNothing(m_PRNpagesList) Then
            Return Utils.RC.InvalidPageRange
        End If

        ' update the member
        m_PrintSettings = dataExchange.PrintSettings

        ' We scale page according collage settings
        eRet = ABCDocumentToCollage(abcDoc, dataExchange)
        ' As on the GDI path, the collage step runs before the shared print fields are filled.
        If Utils.RC.Ok <> eRet Then
            Return eRet
        End If

        ' 1. Print cycle start to zero
        m_PRN_nActualPagesListPos = 0

        ' 2. Calculate actually printed pages number
        m_PRN_nProcessedPagesCounter = 0
        dataExchange.nPrintedPages = 0

        ' 3. Set doc source
        m_PRN_abcDoc = abcDoc

        ' get here total pages to print 
        m_PRN_nTotalPageNum = CInt(m_PRN_abcDoc.PageCount)
        ' Annotation drawing is set on the print document so CreateXPSForPrinting can decide
        ' whether to stamp.
        m_PRN_abcDoc.Rendering.DrawAnnotations = m_LoadingSettings.GetValue("PDF.DrawAnnotations")

        ' Prepare tray collection by pages
        FillCustomTrayIDForPages(m_PRN_nTotalPageNum, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
        FillCustomColorModeForPages(m_PRN_nTotalPageNum, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))

        If Not CHelperCallbackBase.StartGrainCallback(Me.m_Callback, Me.m_cbData, m_PRNpagesList.Count) Then
            Return Utils.RC.Cancel
        End If

        Dim sJobName As String = CCommon.GetPrintJobName(dataExchange, Nothing, 0)
        ' The print framework calls SetPageSource and CreateXPSForPrinting, and the latter counts
        ' the printed pages.
        eRet = m_PrintersAbilities.Print(dataExchange.PrintSettings, sJobName, New CreatXPSForPrintingDelegate(AddressOf CreateXPSForPrinting), New SetPageSourceDelegate(AddressOf SetPageSource))
        If Utils.RC.Ok <> eRet Then
            Return eRet
        End If

        ' Copy processed pages quantity to DE object
        If 0 < m_PRN_nProcessedPagesCounter Then
            ' Only a positive count turns the result into Ok.
            dataExchange.nPrintedPages = m_PRN_nProcessedPagesCounter
            eRet = Utils.RC.Ok
        End If

        Return eRet
    End Function
#End Region

#Region " Document Helper Functions "
    ''' <summary>
    ''' Finds the form field.
    ''' </summary>
    ''' <param name="abcDoc">The abc doc.</param>
    ''' <param name="sName">The s name.</param>
    ''' <returns></returns>
    Private Function FindFormField(abcDoc As WebSupergoo.ABCpdf10.Doc, sName As String) As Objects.Field
        For Each field As Objects.Field In abcDoc.Form.Fields
            ' Names are compared case-insensitively, the first match is returned, and Nothing
            ' means no such field.
            If String.Compare(field.Name, sName, True) = 0 Then
                Return field
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Generates the unique field name.
    ''' </summary>
    ''' <param name="abcPDF">The abc PDF.</param>
    ''' <param name="sTemplate">The s template.</param>
    ''' <returns></returns>
    Private Function GenerateUniqueFieldName(abcPDF As WebSupergoo.ABCpdf10.Doc, sTemplate As String) As String
        Dim nIndex As Integer = 0
        Dim sFieldname As String = sTemplate
        ' Adds " (n)" until the name is free. Example: "Signature" is taken, then "Signature (1)"
        ' is taken, so "Signature (2)" is used.
        While Not IsNothing(FindFormField(abcPDF, sFieldname))
            nIndex += 1
            sFieldname = sTemplate & " (" & nIndex.ToString & ")"
        End While
        Return sFieldname
    End Function

    ''' <summary>
    ''' Sets the timestamp service URL.
    ''' </summary>
    ''' <param name="mSig">The m sig.</param>
    ''' <param name="sTimestampServiceUrl">The s timestamp service URL.</param>
    Private Sub SetTimestampServiceUrl(mSig As Objects.Signature, sTimestampServiceUrl As String)
        ' Skipped for a missing signature or empty URL; a malformed URL raises UriFormatException,
        ' which ApplySign catches.
        If IsNothing(mSig) Or String.IsNullOrEmpty(sTimestampServiceUrl) Then
            Return
        End If

        mSig.TimestampServiceUrl = New Uri(sTimestampServiceUrl)
    End Sub

    ''' <summary>
    ''' Applies the sign to abcDoc doc.
    ''' </summary>
    ''' <param name="abcDoc">The abcDoc doc.</param>
    ''' <param name="cd">The certificate data.</param>
    ''' <returns>True if no any error.</returns>
    Private Function ApplySign(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, cd As CCertData) As Boolean
        If IsNothing(abcDoc) Or IsNothing(cd) Then
            Return False ' Wrong parameter
        End If


        Try
            ' The signature goes on page cd.nPagesNo, with the rect copied edge by edge from the
            ' certificate data.
            abcDoc.PageNumber = cd.nPagesNo
            Dim xrect As New WebSupergoo.ABCpdf10.XRect
            xrect.Left = cd.rc.Left
            xrect.Top = cd.rc.Top
            xrect.Right = cd.rc.Right
            xrect.Bottom = cd.rc.Bottom

            Dim sFieldname As String = GenerateUniqueFieldName(abcDoc, "Signature")
            Dim form As New ABCAnnotations.InteractiveForm(abcDoc)
            ' The signature certifies the document and shows its validity.
            form.Certify = True
            form.ShowSignatureValidity = True

            ' Dispatch is on the exact type; certificate data of any other type adds no signature
            ' and the method still returns True.
            Select Case cd.GetType
                Case GetType(CImageSignatureData)
                    Dim isd As CImageSignatureData = CType(cd, CImageSignatureData)
                    Using xImage As New WebSupergoo.ABCpdf10.XImage
                        xImage.SetFile(isd.sImagePath)
                        ' The timestamp URL is set after the field is added and before
                        ' CommitSignature.
                        form.AddSignature(xrect.String, sFieldname, isd.xCert, True, xImage, isd.bLockPDF)
                        SetTimestampServiceUrl(CType(abcDoc.Form(sFieldname), Objects.Signature), cd.sTimestampServiceUrl)
                        form.CommitSignature()
                    End Using

                Case GetType(CTextSignatureData)
                    Dim isd As CTextSignatureData = CType(cd, CTextSignatureData)
                    form.AddSignature(xrect.String, sFieldname, isd.xCert, True, isd.sReason, isd.sLocation, isd.bLockPDF)
                    SetTimestampServiceUrl(CType(abcDoc.Form(sFieldname), Objects.Signature), cd.sTimestampServiceUrl)
                    form.CommitSignature()
            End Select

        Catch ex As Exception
            ' Any exception is logged and returns False.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CABCHelper.ApplySigns() throws an exception: '" & ex.Message & "'")
            Return False
        End Try

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Reads some document using ABCPDF and applies the sign.
    ''' </summary>
    ''' <param name="abcDoc">The document reference.</param>
    ''' <param name="dataExchange">Some parameters for the helper and additionaly some output information for CC.</param>
    ''' <returns>This function applies sign to document and returns status.</returns>
    Private Function SignFileInternal(ByRef abcDoc As WebSupergoo.ABCpdf10.Doc, ByRef dataExchange As ITaskProc.PDFSign_DataExchange) As Utils.RC
        Dim eRet As Utils.RC = Utils.RC.UndefinedError

        ' add the user's signature
        If Not ApplySign(abcDoc, dataExchange.signData) Then
            ' A failed signature stops the task before any output is written.
            Return Utils.RC.Error
        End If

        ' Save output file
        Dim pc As New CPathGeneratorInfo(dataExchange.nOverwriteExistingFile, dataExchange.sFile, ".pdf", 0, dataExchange.sOutFolder, 0, "")
        ' "{*SrcPwd}" resolves to the password that opened the source, matched case-insensitively.
        Dim sDstPassword As String = dataExchange.sDstPassword
        If String.Compare(sDstPassword, "{*SrcPwd}", True) = 0 Then sDstPassword = m_sSrcPwdValue
        Dim sFileName As String = Nothing
        ' When path generation fails, eRet stays UndefinedError and no output is listed.
        If CCommon.GenerateFilePath(pc, m_sLogFilePath, dataExchange.mw, sFileName, CFileTools.m_nMaxPathLen) Then
            eRet = SavePDFFile(abcDoc, sFileName, sDstPassword, WebSupergoo.ABCpdf10.Operations.PdfConformance.None)
        End If
        ' Output is listed only after a successful save.
        If Utils.RC.Ok = eRet Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sFileName, CFileTools.GetFileLength(sFileName), DateTime.MinValue, dataExchange.mw.Clone(), 0, DateTime.MinValue))
        End If

        Return eRet
    End Function

#Region " Interface completion "

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        ' The macro wrapper is stored for watermark drawing before processing begins.
        m_MacrosWrapper = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesListInternal)
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function

    ''' <summary>
    ''' Prints the file.
    ''' </summary>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <param name="ls">The loading settings object.</param>
    ''' <returns>Return code.</returns>
    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw

        ' The configured print mode picks the XPS or GDI print path.
        Select Case m_nPDFPrintMode
            Case EPDFPrintAPI.eRichFramework
                Return ProcessFile(dataExchange, AddressOf PrintFileInternal_RF)
            Case Else
                Return ProcessFile(dataExchange, AddressOf PrintFileInternal_PD)
        End Select

    End Function

    ''' <summary>
    ''' Always NotImplemented; no file is opened.
    ''' </summary>
    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Operation CombineFilesList doesn't supports by the OnCombine SDK
        Return Utils.RC.NotImplemented
    End Function

    ''' <summary>
    ''' Puts the digital signature into the  PDF doc.
    ''' </summary>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <param name="ls">The loading settings object.</param>
    ''' <returns>Return code.</returns>
    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' Settings and macro wrapper are stored, then the signing worker runs.
        m_LoadingSettings = ls
        m_MacrosWrapper = dataExchange.mw
        Return ProcessFile(dataExchange, AddressOf SignFileInternal)
    End Function

    ''' <summary>
    ''' Fills the information about the helper.
    ''' </summary>
    ''' <param name="appInfo">The application information.</param>
    ''' <param name="dataExchange">The data exchange object.</param>
    ''' <param name="ls">The loading settings.</param>
    ''' <returns>Return code.</returns>
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        ' The listed procedure IDs get this helper's format lists; any other ID returns
        ' NotImplemented.
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, _
                 ITaskProc.EProcID.ConvertFile, _
                 ITaskProc.EProcID.Print, _
                 ITaskProc.EProcID.PageResize, _
                 ITaskProc.EProcID.PageRotate, _
                 ITaskProc.EProcID.PageAutoCrop, _
                 ITaskProc.EProcID.PageCropMargins, _
                 ITaskProc.EProcID.PrintAsImage, _
                 ITaskProc.EProcID.PrintDuplex, _
                 ITaskProc.EProcID.PrintSelectSrcTray, _
                 ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, _
                 ITaskProc.EProcID.PrintInGrayscale, _
                 ITaskProc.EProcID.PrintAsCollage, _
                 ITaskProc.EProcID.PrintPaperSizeID, _
                 ITaskProc.EProcID.PrintOnSeveralSrcTrays, _
                 ITaskProc.EProcID.PrintZoomLevel, _
                 ITaskProc.EProcID.PrintInColor

                ' A dictionary keyed by file type keeps each type once even when several branches
                ' add it.
                Dim dict As New Dictionary(Of ITaskProc.EFileType, ITaskProc.EFileType)
                AddItem2Dict(dict, ITaskProc.EFileType.Pdf)
                AddItem2Dict(dict, ITaskProc.EFileType.Xps)
                AddItem2Dict(dict, ITaskProc.EFileType.OXps)
                AddItem2Dict(dict, ITaskProc.EFileType.Png)
                AddItem2Dict(dict, ITaskProc.EFileType.Gif)
                AddItem2Dict(dict, ITaskProc.EFileType.Tiff)
                AddItem2Dict(dict, ITaskProc.EFileType.Bmp)
                AddItem2Dict(dict, ITaskProc.EFileType.Jpeg)
                AddItem2Dict(dict, ITaskProc.EFileType.Wmf)

                AddItem2Dict(dict, ITaskProc.EFileType.Html)
                AddItem2Dict(dict, ITaskProc.EFileType.Mht)
                AddItem2Dict(dict, ITaskProc.EFileType.Psd)
                AddItem2Dict(dict, ITaskProc.EFileType.Ps)
                AddItem2Dict(dict, ITaskProc.EFileType.Swf)
                AddItem2Dict(dict, ITaskProc.EFileType.Text)
                ' With checkInstalledApps on, office formats depend on which applications are
                ' installed and usable.
                If dataExchange.checkInstalledApps Then
                    Dim oWordAppInfo = appInfo.GetAppInfo(Utils.AppId.Word)
                    Dim oExcelAppInfo = appInfo.GetAppInfo(Utils.AppId.Excel)
                    Dim oPowerPointAppInfo = appInfo.GetAppInfo(Utils.AppId.PowerPoint)
                    Dim oOOAppInfo = appInfo.GetAppInfo(Utils.AppId.OpenOffice)

                    ' Each of oWordAppInfo, oExcelAppInfo and oPowerPointAppInfo must be usable
                    ' and either newer than 12.0 or 12.0 with service pack 2 or later. Example:
                    ' 12.0 SP1 is not enough; 14.0 is.
                    If Not IsNothing(oWordAppInfo) AndAlso Utils.AppStatus.CanUsed = oWordAppInfo.status AndAlso (New Version(12, 0) < oWordAppInfo.version Or (New Version(12, 0) = oWordAppInfo.version AndAlso Not (oWordAppInfo.servicePack < 2))) Then
                        AddItem2Dict(dict, ITaskProc.EFileType.Doc)
                        AddItem2Dict(dict, ITaskProc.EFileType.DocX)
                        AddItem2Dict(dict, ITaskProc.EFileType.Rtf)
                        AddItem2Dict(dict, ITaskProc.EFileType.Wpd)
                        AddItem2Dict(dict, ITaskProc.EFileType.Odt)
                    End If
                    If Not IsNothing(oExcelAppInfo) AndAlso Utils.AppStatus.CanUsed = oExcelAppInfo.status AndAlso (New Version(12, 0) < oExcelAppInfo.version Or (New Version(12, 0) = oExcelAppInfo.version AndAlso Not (oExcelAppInfo.servicePack < 2))) Then
                        AddItem2Dict(dict, ITaskProc.EFileType.Xls)
                        AddItem2Dict(dict, ITaskProc.EFileType.XlsX)
                        AddItem2Dict(dict, ITaskProc.EFileType.Csv)
                        AddItem2Dict(dict, ITaskProc.EFileType.Ods)
                    End If
                    If Not IsNothing(oPowerPointAppInfo) AndAlso Utils.AppStatus.CanUsed = oPowerPointAppInfo.status AndAlso (New Version(12, 0) < oPowerPointAppInfo.version Or (New Version(12, 0) = oPowerPointAppInfo.version AndAlso Not (oPowerPointAppInfo.servicePack < 2))) Then
                        AddItem2Dict(dict, ITaskProc.EFileType.Ppt)
                        AddItem2Dict(dict, ITaskProc.EFileType.PptX)
                    End If
                    ' A usable OpenOffice entry adds its own formats plus the common office
                    ' formats.
                    If Not IsNothing(oOOAppInfo) AndAlso Utils.AppStatus.CanUsed = oOOAppInfo.status Then
                        AddItem2Dict(dict, ITaskProc.EFileType.Odf)
                        AddItem2Dict(dict, ITaskProc.EFileType.Odg)
                        AddItem2Dict(dict, ITaskProc.EFileType.Odp)
                        AddItem2Dict(dict, ITaskProc.EFileType.Ods)
                        AddItem2Dict(dict, ITaskProc.EFileType.Odt)
                        ' OpenOffice installed.
                        AddItem2Dict(dict, ITaskProc.EFileType.Doc)
                        AddItem2Dict(dict, ITaskProc.EFileType.DocX)
                        AddItem2Dict(dict, ITaskProc.EFileType.Rtf)
                        AddItem2Dict(dict, ITaskProc.EFileType.Ppt)
                        AddItem2Dict(dict, ITaskProc.EFileType.PptX)
                        AddItem2Dict(dict, ITaskProc.EFileType.Xls)
                        AddItem2Dict(dict, ITaskProc.EFileType.XlsX)

                    End If

                Else
                    ' Without the check, all office formats are added unconditionally.
                    AddItem2Dict(dict, ITaskProc.EFileType.Doc)
                    AddItem2Dict(dict, ITaskProc.EFileType.DocX)
                    AddItem2Dict(dict, ITaskProc.EFileType.Rtf)
                    AddItem2Dict(dict, ITaskProc.EFileType.Wpd)
                    AddItem2Dict(dict, ITaskProc.EFileType.Xls)
                    AddItem2Dict(dict, ITaskProc.EFileType.XlsX)
                    AddItem2Dict(dict, ITaskProc.EFileType.Csv)
                    AddItem2Dict(dict, ITaskProc.EFileType.Ppt)
                    AddItem2Dict(dict, ITaskProc.EFileType.PptX)
                    AddItem2Dict(dict, ITaskProc.EFileType.Odf)
                    AddItem2Dict(dict, ITaskProc.EFileType.Odg)
                    AddItem2Dict(dict, ITaskProc.EFileType.Odp)
                    AddItem2Dict(dict, ITaskProc.EFileType.Ods)
                    AddItem2Dict(dict, ITaskProc.EFileType.Odt)

                End If


                ' The source list is built from the dictionary values.
                Dim l As List(Of KeyValuePair(Of ITaskProc.EFileType, ITaskProc.EFileType)) = dict.ToList()
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)
                For Each item In l
                    dataExchange.srcFilesList.Add(item.Value)
                Next

                ' The output formats are a fixed list of six.
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)
                dataExchange.dstFilesList.Add(ITaskProc.EFileType.Pdf)
                dataExchange.dstFilesList.Add(ITaskProc.EFileType.Xps)   'Microsoft-XPS.
                dataExchange.dstFilesList.Add(ITaskProc.EFileType.Tiff)
                dataExchange.dstFilesList.Add(ITaskProc.EFileType.Png)
                dataExchange.dstFilesList.Add(ITaskProc.EFileType.Jpeg)
                dataExchange.dstFilesList.Add(ITaskProc.EFileType.Text)

                ' Only page information is offered as an info mode.
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode)
                dataExchange.getInfoMode.Add(ITaskProc.EGetInfoMode.GetPages)

                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.NotImplemented
        End Select

    End Function
#End Region

End Class
