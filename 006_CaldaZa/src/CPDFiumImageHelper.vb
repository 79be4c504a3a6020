' Converts an image file into a PDF document by way of PdfiumLib, with one PDF page per image
' page. Image2PDF reads the image info first. For a rotated or non-JPEG source, it writes each
' page to a temporary JPEG and hands it to Append2PDF. Otherwise it hands the source file to
' Append2PDF directly. Append2PDF adds one full-page image page to a document it creates on first
' use. The finished in-memory document is then saved to a generated PDF path and reloaded into the
' caller's ByRef document.
Imports Patagames.Pdf.Net
Imports Patagames.Pdf
Imports Patagames.Pdf.Enums

Imports FCUtils


''' <summary>
''' Represents a helper class for image sources (JPEG, TIFF, ...) and image files based on PdfiumLib
''' </summary>
''' <remarks></remarks>
Public Class CPDFiumImageHelper


    ''' <summary>
    ''' Appends one page sized pageWidth by pageHeight to pdfiumDoc and fills it with the JPEG
    ''' stretched over the whole page; exceptions are logged to sLogFilePath and reported as
    ''' RC.Error.
    ''' </summary>
    Public Shared Function Append2PDF(ByRef pdfiumDoc As PdfDocument, ByVal sJPEGFilePath As String, ByVal pageWidth As Decimal, ByVal pageHeight As Decimal, ByVal sLogFilePath As String, ByVal gccb As Pdfium.GenerateContentCallback) As Utils.RC
        If (String.IsNullOrEmpty(sJPEGFilePath)) Then
            Return Utils.RC.BadImageFile
        End If
        Dim msg As String

        Try
            ' Because pdfiumDoc is ByRef, the first call in a loop creates the document and later
            ' calls append to that same document.
            If IsNothing(pdfiumDoc) Then
                pdfiumDoc = PdfDocument.CreateNew()
            End If
            ' The arguments are left, top, right, bottom, so widths 612 and 792 give a rectangle
            ' from (0,0) to (612,792) whose Width is 612 and Height is 792.
            Dim outputRect As FS_RECTF = New FS_RECTF(0, pageHeight, pageWidth, 0)
            Dim imageObject As PdfImageObject = PdfImageObject.Create(pdfiumDoc)
            imageObject.LoadJpegFile(sJPEGFilePath)
            ' The image object spans a unit square; resetting the matrix and then scaling by Width
            ' and Height, for example by 612 and 792, stretches it exactly over the page, anchored
            ' at the origin.
            imageObject.Matrix = New FS_MATRIX(1, 0, 0, 1, 0, 0)
            imageObject.Transform(outputRect.Width, 0, 0, outputRect.Height, 0, 0)
            ' Inserting at index Count appends the page at the end, which is why the new page is
            ' then fetched at Count - 1.
            pdfiumDoc.Pages.InsertPageAt(pdfiumDoc.Pages.Count, outputRect.Width, outputRect.Height)
            Dim newpage As PdfPage = pdfiumDoc.Pages.Item(pdfiumDoc.Pages.Count - 1)
            newpage.MediaBox = outputRect
            newpage.CropBox = outputRect
            newpage.PageObjects.Add(imageObject)
            ' Writes the added page objects into the page's content stream through the supplied
            ' callback, so the image becomes part of the saved page.
            Pdfium.FPDFPage_GenerateContentEx(newpage.Handle, IntPtr.Zero, gccb, IntPtr.Zero)
        Catch ex As Exception
            msg = String.Format("CPDFiumImageHelper.Append2PDF() throws an exception: '{0}'", ex.Message)
            CLogging.ErrorMsgToLog(sLogFilePath, msg)
            Return Utils.RC.Error
        End Try

        Return Utils.RC.Ok
    End Function


    ''' <summary>
    ''' Pairs an image path with its page rectangle in PDF units.
    ''' </summary>
    Public Class CImageFileInfo
        Public sFilePath As String = Nothing
        Public pageRect As FS_RECTF = Nothing
    End Class

    ''' <summary>
    ''' Builds the PDF from sImageFile, saves it under sHelperFolder and returns it through
    ''' pdfiumDoc, which stays Nothing unless the whole conversion succeeds.
    ''' </summary>
    Public Shared Function Image2PDF(ByVal sImageFile As String, ByRef pdfiumDoc As PdfDocument, ByVal nPDFFileVersion As ITaskProc.EPDFFileVersion, ByVal sHelperFolder As String, _
        ByVal sLogFilePath As String, ByVal mw As Utils.MacrosWrapper, ByVal gccb As Pdfium.GenerateContentCallback, ByVal nJPEGQuality As Integer) As Utils.RC

        Dim rc As Utils.RC = Utils.RC.UndefinedError
        Dim msg As String = String.Empty
        pdfiumDoc = Nothing
        Dim imagePdfDoc As PdfDocument = Nothing
        Dim imageFilesList As New List(Of CImageFileInfo)

        Try
            Dim ii As GPInterfaceNET.GPInterface.Data_GetInfo = Nothing
            rc = GPInterfaceNET.GPInterface.GetInfoFromFile(sImageFile, ii)
            If rc <> Utils.RC.Ok Then
                Return rc
            End If

            ' A rotated or non-JPEG source image is saved page by page as JPEG files first.
            If ii.orientationAngle <> 0 Or ii.pictureFormat <> 1246774599UL Then
                Using gpImage1 = New GPInterfaceNET.GPImageWrapper
                    rc = gpImage1.Create()
                    If rc <> Utils.RC.Ok Then
                        Return rc
                    End If
                    rc = gpImage1.LoadFromFile(sImageFile)
                    If rc <> Utils.RC.Ok Then
                        Return rc
                    End If

                    Dim sJPEGFilePath As String = Nothing
                    Dim p1 As New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile, sImageFile, "", ITaskProc.EConvertSubDocsToFiles.eNone, sHelperFolder, 0, "")
                    ' One JPEG path is generated and reused for every page, since each page's JPEG
                    ' is removed before the next is written.
                    If CCommon.GenerateFilePath(CFileTools.GetFileName(sImageFile) & ".jpg", p1, sLogFilePath, mw, sJPEGFilePath) = False Then
                        Return Utils.RC.Ok
                    End If

                    Dim iiNext = gpImage1.Info
                    ' The loaded image starts on page 0, so seeking happens only for later pages.
                    For i = 0 To iiNext.pages.ToInt32() - 1
                        If (i > 0) Then
                            rc = gpImage1.SeekToPage(i)
                            If rc <> Utils.RC.Ok Then
                                Return rc
                            End If
                            ' Reload info for the current page
                            ii = gpImage1.Info
                        End If

                        Dim iniFile = New IniFile()
                        iniFile.SetString("Image", "OutFilepath", sJPEGFilePath)
                        iniFile.SetInt("Image", "PictureFormat", Utils.FileType.Jpeg)
                        iniFile.SetInt("Image", "PixelType", Utils.PixelType.YCbCr_24)
                        iniFile.SetDecimal("Image", "XRes", ii.xres)
                        iniFile.SetDecimal("Image", "YRes", ii.yres)
                        iniFile.SetInt("Image", "JpegQuality", nJPEGQuality)
                        rc = gpImage1.SaveToFile(iniFile)
                        If rc <> Utils.RC.Ok Then
                            Return rc
                        End If

                        ' The size is read from the wrapper after saving, so the page dimensions
                        ' match the JPEG just written.
                        ii.width = gpImage1.Width
                        ii.height = gpImage1.Height

                        Dim fWidthPDF = CCommon.Pixels2PDF(ii.width.ToInt32(), CCommon.DPItoValidValue(ii.xres))
                        Dim fHeightPDF = CCommon.Pixels2PDF(ii.height.ToInt32(), CCommon.DPItoValidValue(ii.yres))
                        rc = Append2PDF(imagePdfDoc, sJPEGFilePath, fWidthPDF, fHeightPDF, sLogFilePath, gccb)
                        ' The temporary JPEG is removed whether or not the append succeeded; on
                        ' failure the loop stops and the non-Ok rc is returned below.
                        CFileTools.RemoveFile(sJPEGFilePath)
                        If (rc <> Utils.RC.Ok) Then
                            Exit For
                        End If
                    Next i
                End Using
            Else
                Dim fwidthPDF As Decimal = CCommon.Pixels2PDF(ii.width.ToInt32(), CCommon.DPItoValidValue(ii.xres))
                Dim fheightPDF = CCommon.Pixels2PDF(ii.height.ToInt32(), CCommon.DPItoValidValue(ii.yres))
                Dim outputFileInfo As New CImageFileInfo
                outputFileInfo.sFilePath = sImageFile
                outputFileInfo.pageRect = New FS_RECTF(0, fheightPDF, fwidthPDF, 0)
                imageFilesList.Add(outputFileInfo)
                rc = Append2PDF(imagePdfDoc, sImageFile, fwidthPDF, fheightPDF, sLogFilePath, gccb)
            End If
        Catch ex As Exception
            msg = String.Format("CPDFiumImageHelper.Image2PDF('{0}') throws an exception: '{1}'", sImageFile, ex.Message)
            GoTo MyError
        End Try

        ' A failed page returns before anything is saved. If no page was appended, imagePdfDoc is
        ' still Nothing, so the Save call below raises and is reported as RC.Error.
        If (rc <> Utils.RC.Ok) Then
            Return rc
        End If

        Try
            Dim sOutFilePath As String = Nothing
            Dim fullPdfFilePath As New CPathGeneratorInfo(ITaskProc.ExistingFileActions.CreateNewFile, sImageFile, "", ITaskProc.EConvertSubDocsToFiles.eNone, sHelperFolder, 0, "")
            If CCommon.GenerateFilePath(CFileTools.GetFileName(sImageFile) & ".pdf", fullPdfFilePath, sLogFilePath, mw, sOutFilePath) = False Then
                Return Utils.RC.Ok
            End If
            ' The in-memory document is written without incremental updates and disposed, and the
            ' caller receives a fresh document loaded from the saved file.
            imagePdfDoc.Save(sOutFilePath, SaveFlags.NoIncremental)
            imagePdfDoc.Dispose()

            pdfiumDoc = PdfDocument.Load(sOutFilePath)

        Catch ex As Exception
            msg = String.Format("CPDFiumImageHelper.Image2PDF('{0}') throws an exception: '{1}'", sImageFile, ex.Message)
            GoTo MyError
        End Try

        Return Utils.RC.Ok

' Both Catch blocks jump here, so every exception is logged once and returned as RC.Error.
MyError:
        CLogging.ErrorMsgToLog(sLogFilePath, msg)
        Return Utils.RC.Error
    End Function

End Class
