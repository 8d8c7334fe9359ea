' Converts one source, either a local file or a web address, into a PDF in a target folder, and
' reports the outcome and page range in a ConverterResult. The lower-cased extension picks a
' branch. PDFs are copied and, on request, rebuilt page by page as images when any page is
' rotated. Word-processing, spreadsheet, image, TIFF/GIF, e-mail, HTML, XPS and presentation files
' each go through their own Aspose library, with Word itself as a further route for documents.
' Most branches set FirstPage and LastPage by counting on from oBriefInfo.LastPageNumber, so
' results from a series of calls can be numbered as one run. Afterwards the method checks that the
' target exists and, when pages were rendered to JPEG, swaps in a compressed copy.
Imports System.IO
Imports System.Runtime.InteropServices
Imports MsForms = System.Windows.Forms
Imports Aspose.Pdf
Imports Aspose.Pdf.Devices
Imports Aspose.Cells
Imports PdfFileWriter


Partial Public Class Pose

#Region "Methods"

#Region "Conversions"

    ''' <summary>
    ''' Returns a ConverterResult whose Response is ok on success, with ConvertedFile set to the
    ''' written PDF and, for most formats, FirstPage and LastPage giving that PDF's page numbers
    ''' continued from oBriefInfo.LastPageNumber. bMustResolveRotation only affects PDF input.
    ''' bIncludeTrackChanges and bEmbedWordFonts only affect word-processing input,
    ''' bMustKeepTiffFileSizes only TIFF and GIF input, and bForQuickPreview only word-processing
    ''' and e-mail input. Most failures are reported through Response and Data rather than thrown.
    ''' </summary>
    Public Shared Function ConvertToPDF(sFile As String, sToFolder As String, Optional sToFileName As String = "", Optional bOverWriteIfExists As Boolean = False, Optional bIncludeTrackChanges As Boolean = False, Optional oBriefInfo As BriefInformation = Nothing, Optional bMustResolveRotation As Boolean = False, Optional bEmbedWordFonts As Boolean = False, Optional bMustKeepTiffFileSizes As Boolean = False, Optional bForQuickPreview As Boolean = False) As ConverterResult
        ' Lower-cased copy of the source path, used only to detect a source that is already the
        ' target.
        Dim sConvertToFile As String = sFile.ToLower
        Dim sFullConvertToFileName As String = sToFolder
        Dim oConverterResult As ConverterResult = Nothing
        Dim bMustCompress As Boolean = False
        ' Resolution handed to CompressPDF at the end. It starts at 72 and is raised to the
        ' highest X or Y resolution the JPEG renderer reports while pages are rendered.
        Dim dCompressOnResolution As Double = 72

        Try
            ' Predicts the target path. For example, source C:\In\Report.docx with folder C:\Out
            ' gives C:\Out\Report.pdf, and an explicit name Summary gives C:\Out\Summary.pdf.
            If String.IsNullOrEmpty(sToFileName) Then
                sFullConvertToFileName = Path.Combine(sToFolder, Path.GetFileNameWithoutExtension(sFile) & ".pdf")
            Else
                sFullConvertToFileName = Path.Combine(sToFolder, sToFileName & ".pdf")
            End If
            ' A source that is already the intended target, compared case-insensitively, is
            ' returned at once with nothing written; ConvertedFile then holds the lower-cased
            ' source path. Any exception while building the path, for example from invalid path
            ' characters, is ignored and the normal route continues.
            If sConvertToFile = sFullConvertToFileName.ToLower Then
                oConverterResult = New ConverterResult
                oConverterResult.ConvertedFile = sConvertToFile
                Return oConverterResult
            End If

        Catch
        End Try

        ' Any response other than ok from PrepareConverter ends the call with that result. Past
        ' this point Response is ok, and the branches below change it only when a step fails, so a
        ' branch that finishes leaves it ok. From here on sToFileName is used as the complete
        ' output path for every write and for the final existence check.
        oConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "pdf")
        If oConverterResult.Response <> ConverterResponse.ok Then Return oConverterResult

        ' Without earlier page information, numbering starts from zero, so a single source of N
        ' pages reports FirstPage 1 and LastPage N. With LastPageNumber 12 and a 3-page result,
        ' the range is 13 to 15.
        If oBriefInfo Is Nothing Then
            oBriefInfo = New BriefInformation()
            oBriefInfo.Footer = BriefInformation.FooterFormat.NoFooter
            oBriefInfo.Weight = BriefInformation.FooterWeight.Normal
            oBriefInfo.LastPageNumber = 0
        End If

        ' Identify conversion method
        Dim sFileExtension As String = Path.GetExtension(sFile)
        ' Strips the leading dot and lower-cases, so ".DOCX" becomes "docx". A path without an
        ' extension keeps an empty string, which matches no case below unless the source is a web
        ' address.
        If Not String.IsNullOrEmpty(sFileExtension) Then
            sFileExtension = sFileExtension.Substring(1).ToLower
        End If
        Dim enmFileAttributes As FileAttributes
        Dim bMustResetToOriginalAttributes As Boolean = False

        ' Web addresses are never touched on disk. Only an address whose extension is an HTML
        ' type, or is empty, is switched to the "webpage" branch; any other address keeps its
        ' extension and is matched by it.
        If sFile.ToLower.StartsWith("http") Then
            Select Case sFileExtension
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sFileExtension = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sFileExtension = "webpage"
                    End If
            End Select
        Else
            ' Saves the current attributes and resets them to Normal, clearing flags such as
            ' read-only while the conversion runs. bMustResetToOriginalAttributes is set only
            ' after both calls succeed, so a file whose attributes could not be read is never
            ' later given the default value of enmFileAttributes.
            Try
                enmFileAttributes = File.GetAttributes(sFile)
                File.SetAttributes(sFile, FileAttributes.Normal)
                bMustResetToOriginalAttributes = True
            Catch ex As Exception
            End Try
        End If

        Select Case sFileExtension

            Case "pdf" ' Conversion not required

                ' The PDF is copied unchanged to the target, then opened only to count its pages,
                ' or to rebuild it when rotation must be resolved. File.Copy is called without
                ' overwrite, so an existing file at the target makes it throw, and the call
                ' returns with the exception message.
                oConverterResult.Action = "Simply copy the PDF"
                Try
                    File.Copy(sFile, sToFileName)
                Catch ex As Exception
                    ' These early returns sit outside any Finally, so each one restores the source
                    ' attributes itself before reporting the error.
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                    oConverterResult.Data = ex.Message
                    oConverterResult.Response = ConverterResponse.unknownerror
                    Return oConverterResult
                End Try

                GetPDFLicence()
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing
                oConverterResult.Action = "Load PDF to count pages"
                Try
                    ' The copy at the target, not the source, is what gets opened and later
                    ' rebuilt, so the rotation rework only ever rewrites the target file.
                    oPDFDocument = New Aspose.Pdf.Document(sToFileName)
                Catch ex As Exception
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                    oConverterResult.Data = ex.Message
                    oConverterResult.Response = ConverterResponse.unknownerror
                    Return oConverterResult
                End Try
                ' Aspose page collections are 1-based, which is why the loops below increment
                ' iPageNumber before indexing: they visit pages 1 to iNumberOfPages.
                Dim iNumberOfPages As Integer = oPDFDocument.Pages.Count
                Dim iPageNumber As Integer = 0

                ' The scan stops at the first page whose Rotate is not None. A single rotated page
                ' is enough to rebuild the whole document; with no rotated page the copy stays as
                ' it is.
                If bMustResolveRotation Then
                    Dim bMustRotate As Boolean = False
                    ' Find out if any page needs rotation
                    While iPageNumber < iNumberOfPages
                        iPageNumber += 1
                        Dim page As Aspose.Pdf.Page = Nothing
                        page = oPDFDocument.Pages(iPageNumber)
                        If page.Rotate <> Aspose.Pdf.Rotation.None Then
                            bMustRotate = True
                            Exit While
                        End If
                    End While

                    If bMustRotate Then
                        ' Start Again and create a new resized pdf
                        GetImageLicence()
                        Dim oPDFDocumentOut_v3 As PdfFileWriter.PdfDocument = Nothing
                        iPageNumber = 0
                        While iPageNumber < iNumberOfPages
                            iPageNumber += 1

                            ' Create PDFDocument
                            Dim page As Aspose.Pdf.Page = Nothing
                            page = oPDFDocument.Pages(iPageNumber)
                            ' The replacement document is created from the first page, in inches,
                            ' as A4 portrait when that page is taller than wide and landscape
                            ' otherwise. It writes to the target name with a second .pdf appended,
                            ' e.g. C:\Out\Report.pdf.pdf, because the target itself still holds
                            ' the copy being read.
                            If oPDFDocumentOut_v3 Is Nothing Then
                                If page.PageInfo.Height > page.PageInfo.Width Then
                                    oPDFDocumentOut_v3 = New PdfFileWriter.PdfDocument(PdfFileWriter.PaperType.A4, False, PdfFileWriter.UnitOfMeasure.Inch, sToFileName & ".pdf")
                                Else
                                    oPDFDocumentOut_v3 = New PdfFileWriter.PdfDocument(PdfFileWriter.PaperType.A4, True, PdfFileWriter.UnitOfMeasure.Inch, sToFileName & ".pdf")
                                End If
                            End If

                            ' Convert one page only
                            Dim sFileOut As String
                            Try
                                ' Each page gets a four-digit temporary JPEG name: page 7 gives
                                ' 10007, whose digits after the first are 0007, so Page0007.jpg. A
                                ' leftover file of that name is cleared of attributes and deleted
                                ' first. If the temp folder fails, the target's folder is tried.
                                ' If both fail, the name is empty, the FileStream below then
                                ' throws, and the page-level Catch skips that page.
                                sFileOut = Path.Combine(Path.GetTempPath, "Page" & (10000 + iPageNumber).ToString.Substring(1) & ".jpg")
                                If File.Exists(sFileOut) Then
                                    File.SetAttributes(sFileOut, FileAttributes.Normal)
                                    File.Delete(sFileOut)
                                End If
                            Catch
                                Try
                                    sFileOut = Path.Combine(Path.GetDirectoryName(sToFileName), "Page" & (10000 + iPageNumber).ToString.Substring(1) & ".jpg")
                                    If File.Exists(sFileOut) Then
                                        File.SetAttributes(sFileOut, FileAttributes.Normal)
                                        File.Delete(sFileOut)
                                    End If
                                Catch
                                    sFileOut = String.Empty
                                End Try
                            End Try

                            ' Everything for one page runs inside this Try. Any exception drops
                            ' that page from the output without stopping the loop or reporting an
                            ' error, so the rebuilt document can have fewer pages than the source.
                            Try
                                Dim bMustUseImageConverter As Boolean = False
                                Dim bFailedImageConverter As Boolean = False
                                ' Decides how the page becomes an image. Text is extracted first;
                                ' text whose first character has a code below 20 counts as none,
                                ' and surrounding whitespace is trimmed. A page with text is
                                ' rendered. A page without text is marked for direct image
                                ' extraction only when its Paragraphs collection is missing or
                                ' empty; otherwise it is rendered too.
                                Dim oTextFragmentAbsorber As Aspose.Pdf.Text.TextFragmentAbsorber = New Aspose.Pdf.Text.TextFragmentAbsorber()
                                page.Accept(oTextFragmentAbsorber)
                                Dim sPDFText As String = String.Empty
                                Try
                                    sPDFText = oTextFragmentAbsorber.Text
                                Catch
                                End Try
                                If Not String.IsNullOrEmpty(sPDFText) Then
                                    Try
                                        If Asc(sPDFText.Substring(0, 1)) < 20 Then
                                            sPDFText = String.Empty
                                        End If
                                    Catch
                                        sPDFText = String.Empty
                                    End Try
                                    sPDFText = sPDFText.Trim
                                End If

                                If Not String.IsNullOrEmpty(sPDFText) Then
                                    bMustUseImageConverter = False
                                ElseIf page.Paragraphs Is Nothing Then
                                    bMustUseImageConverter = True
                                ElseIf page.Paragraphs.Count = 0 Then
                                    bMustUseImageConverter = True
                                End If

                                Try
                                    oTextFragmentAbsorber = Nothing
                                Catch
                                End Try

                                ' Direct extraction is used only when the page holds exactly one
                                ' image resource. That image, at index 1, is saved as JPEG to the
                                ' temporary file. bFailedImageConverter then means the embedded
                                ' image was taken rather than the page rendered, and it steers
                                ' rotation, scaling and page size below.
                                If bMustUseImageConverter AndAlso
                                        page.Resources IsNot Nothing AndAlso
                                        page.Resources.Images IsNot Nothing AndAlso
                                        page.Resources.Images.Count = 1 Then
                                    Using stream As FileStream = New FileStream(sFileOut, FileMode.Create)
                                        page.Resources.Images(1).Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg)
                                        stream.Close()
                                    End Using
                                    bFailedImageConverter = True
                                End If

                                If bFailedImageConverter = False Then
                                    ' Rendering path: JpegDevice draws the whole page to JPEG with
                                    ' its default settings. This marks the final PDF for
                                    ' compression and keeps the larger of the device's X and Y
                                    ' resolution when it exceeds the current maximum; with pages
                                    ' at 150 and then 300, compression later uses 300.
                                    Using oStream As FileStream = New System.IO.FileStream(sFileOut, FileMode.Create)
                                        bMustCompress = True
                                        Dim oJpegDevice As JpegDevice = New JpegDevice()
                                        oJpegDevice.Process(page, oStream)
                                        If oJpegDevice.Resolution.X > dCompressOnResolution Then
                                            dCompressOnResolution = oJpegDevice.Resolution.X
                                        End If
                                        If oJpegDevice.Resolution.Y > dCompressOnResolution Then
                                            dCompressOnResolution = oJpegDevice.Resolution.Y
                                        End If
                                        oStream.Close()
                                        oJpegDevice = Nothing
                                    End Using
                                End If

                                ' Image.FromFile keeps the file locked until the image is
                                ' disposed, which is why the re-encoded copy below is saved under
                                ' a new name rather than over the file it was loaded from.
                                Dim oImage As System.Drawing.Image = System.Drawing.Image.FromFile(sFileOut)

                                ' Only an extracted image is turned by the page's Rotate value
                                ' (on90, on180 or on270); a rendered page image is used as the
                                ' renderer produced it.
                                If bFailedImageConverter AndAlso page.Rotate <> Aspose.Pdf.Rotation.None Then
                                    If page.Rotate = Aspose.Pdf.Rotation.on270 Then
                                        oImage.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone)
                                    ElseIf page.Rotate = Aspose.Pdf.Rotation.on180 Then
                                        oImage.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone)
                                    ElseIf page.Rotate = Aspose.Pdf.Rotation.on90 Then
                                        oImage.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
                                    End If
                                End If

                                ' Pixel size is read after any rotation, so a 1000 by 800
                                ' extracted image on a page rotated by 90 counts as 800 wide and
                                ' 1000 high.
                                Dim dHeight As Double = oImage.Height
                                Dim dWidth As Double = oImage.Width

                                ' Page0007.jpg becomes Page00072.jpg. This second file is what the
                                ' output page embeds, and it is deleted once the page is drawn;
                                ' the first file is left for the clean-up loop after all pages.
                                sFileOut = sFileOut.Replace(".jpg", "2.jpg")

                                oImage.Save(sFileOut, System.Drawing.Imaging.ImageFormat.Jpeg)
                                oImage.Dispose()
                                oImage = Nothing

                                Dim dScale As Double = 72 / MaxResolution


                                ' Scale in points per pixel that fits the image inside its page
                                ' while keeping its aspect ratio, taking the smaller of the height
                                ' and width ratios. An extracted image is fitted to the source
                                ' page's own size. A rendered image is fitted to A4: 842 by 595
                                ' points in landscape, 595 by 842 in portrait. A rendered 1700 by
                                ' 1100 image is landscape: 595/1100 is about 0.541 and 842/1700
                                ' about 0.495, so 0.495 is used.
                                If bFailedImageConverter Then
                                    Dim dScale_Y As Double = page.PageInfo.Height / dHeight
                                    If page.PageInfo.Width / dWidth < dScale_Y Then
                                        dScale_Y = page.PageInfo.Width / dWidth
                                    End If
                                    dScale = dScale_Y
                                ElseIf dWidth > dHeight Then
                                    Dim dScale_Y As Double = 595 / dHeight
                                    If 842 / dWidth < dScale_Y Then
                                        dScale_Y = 842 / dWidth
                                    End If
                                    dScale = dScale_Y
                                Else
                                    Dim dScale_Y As Double = 842 / dHeight
                                    If 595 / dWidth < dScale_Y Then
                                        dScale_Y = 595 / dWidth
                                    End If
                                    dScale = dScale_Y
                                End If

                                Dim oPage As PdfFileWriter.PdfPage

                                ' An extracted image gets an output page of the source page's
                                ' size, with the orientation flag chosen by which side is longer.
                                ' A rendered image gets fixed A4 sizes chosen by the image's
                                ' shape.
                                If bFailedImageConverter And page.PageInfo.Width > page.PageInfo.Height Then
                                    oPage = New PdfFileWriter.PdfPage(oPDFDocumentOut_v3, PdfFileWriter.PaperType.A4, True)
                                    ' PDF page sizes are in points, the same units as the
                                    ' 842 by 595 sizes used for rendered pages.
                                    oPage.PageSize.Width = page.PageInfo.Width
                                    oPage.PageSize.Height = page.PageInfo.Height
                                ElseIf bFailedImageConverter Then
                                    oPage = New PdfFileWriter.PdfPage(oPDFDocumentOut_v3, PdfFileWriter.PaperType.A4, False)
                                    oPage.PageSize.Width = page.PageInfo.Width
                                    oPage.PageSize.Height = page.PageInfo.Height
                                ElseIf dWidth > dHeight Then
                                    oPage = New PdfFileWriter.PdfPage(oPDFDocumentOut_v3, PdfFileWriter.PaperType.A4, True)
                                    oPage.PageSize.Width = 842
                                    oPage.PageSize.Height = 595
                                Else
                                    oPage = New PdfFileWriter.PdfPage(oPDFDocumentOut_v3, PdfFileWriter.PaperType.A4, False)
                                    oPage.PageSize.Width = 595
                                    oPage.PageSize.Height = 842
                                End If

                                ' Drawing sequence for one page: the image is registered with the
                                ' output document and the graphics state is saved. A clip is then
                                ' set to the scaled image's area from the page origin, the image
                                ' is placed, and the state is restored so the clip does not carry
                                ' into anything drawn later on that page.
                                Dim oContents As PdfContents = New PdfContents(oPage)
                                'Create Image
                                Dim oImg As PdfFileWriter.PdfImage = New PdfFileWriter.PdfImage(oPDFDocumentOut_v3, sFileOut, Nothing)
                                'Save current graphics state
                                oContents.SaveGraphicsState()
                                ' Converts the fitted size from points to the document's inch unit
                                ' by dividing by 72. The 1700 by 1100 image at 0.495 gives about
                                ' 11.69 by 7.57 inches, the full width of landscape A4.
                                dWidth = dWidth * dScale / 72
                                dHeight = dHeight * dScale / 72


                                'Get calculated placement for the image
                                Dim oImageRectangle As PdfFileWriter.PdfRectangle = oImg.ImageSizePosition(dWidth, dHeight, System.Drawing.ContentAlignment.TopLeft)

                                ' ImageSizePosition fits the image within the given inch width and
                                ' height, aligned top-left. DrawImage then uses that rectangle's
                                ' left, bottom, width and height.
                                oContents.DrawRectangle(0, 0, dWidth, dHeight, PdfFileWriter.PaintOp.ClipPathEor)

                                ' Place and size image
                                oContents.DrawImage(oImg, oImageRectangle.Left, oImageRectangle.Bottom, oImageRectangle.Width, oImageRectangle.Height)

                                ' Release Pdf Image
                                oImageRectangle = Nothing
                                ' The PdfImage is disposed only after DrawImage has used it. The
                                ' second JPEG is deleted after that, and a failed delete is
                                ' ignored.
                                oImg.Dispose()
                                oImg = Nothing

                                'Restore previous graphics state
                                oContents.RestoreGraphicsState()

                                oPage = Nothing
                                Try
                                    File.Delete(sFileOut)
                                Catch ex As Exception
                                End Try

                            Catch ex As Exception
                            End Try
                        End While

                        ' Save new pdfDocumentOut_v3
                        Try
                            ' The source document is released before the new file is written and
                            ' copied over the target, since it was loaded from the target file. A
                            ' failure here is only raised as the BriefInfoError event, and the
                            ' rebuild carries on.
                            oPDFDocument.Dispose()
                            oPDFDocument = Nothing
                        Catch ex As Exception
                            RaiseEvent BriefInfoError("Error disposing PDF. Attempt to continue.", ex)
                        End Try

                        ' CreateFile writes the rebuilt document to the .pdf.pdf name. The copy
                        ' then overwrites the target with it and removes the extra file. If the
                        ' copy or delete throws, the error is ignored and the target keeps the
                        ' unrotated copy.
                        oPDFDocumentOut_v3.CreateFile()
                        oPDFDocumentOut_v3.Dispose()
                        oPDFDocumentOut_v3 = Nothing
                        Try
                            File.Copy(sToFileName & ".pdf", sToFileName, True)
                            File.Delete(sToFileName & ".pdf")
                        Catch ex As Exception
                        End Try

                        ' Delete all temp files
                        iPageNumber = 0
                        ' Clean-up pass: for every page number, any Page####.jpg left in the temp
                        ' folder or in the target's folder is deleted, covering both places a page
                        ' image may have been written.
                        While iPageNumber < iNumberOfPages
                            iPageNumber += 1

                            Dim sFileOut As String = String.Empty
                            Try
                                sFileOut = Path.Combine(Path.GetTempPath, "Page" & (10000 + iPageNumber).ToString.Substring(1) & ".jpg")
                                If File.Exists(sFileOut) Then
                                    File.SetAttributes(sFileOut, FileAttributes.Normal)
                                    File.Delete(sFileOut)
                                End If
                            Catch
                            End Try
                            Try
                                sFileOut = Path.Combine(Path.GetDirectoryName(sToFileName), "Page" & (10000 + iPageNumber).ToString.Substring(1) & ".jpg")
                                If File.Exists(sFileOut) Then
                                    File.SetAttributes(sFileOut, FileAttributes.Normal)
                                    File.Delete(sFileOut)
                                End If
                            Catch
                                sFileOut = String.Empty
                            End Try
                        End While
                    End If
                End If

                Try
                    ' The rotated rebuild releases the source document before this point, so its
                    ' page range uses the page count read when the source was loaded.
                    If oPDFDocument IsNot Nothing Then
                        oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                        oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    Else
                        oConverterResult.LastPage = oBriefInfo.LastPageNumber + iNumberOfPages
                        oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    End If
                Catch
                Finally
                    ' Disposes the loaded document if the rebuild did not already, and restores
                    ' the source attributes, both after success and after an error while setting
                    ' the page range.
                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        Try
                            oPDFDocument = Nothing
                        Catch
                        End Try
                    End If

                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch ex As Exception
                        End Try
                    End If
                End Try

            ' Word-processing formats, including plain text, CSV, XML and SQL, go through
            ' Aspose.Words first. If loading or saving fails, a password message is turned into a
            ' placeholder RTF document; otherwise Word itself is driven through COM to export the
            ' file.
            Case "doc", "docx", "docm", "rtf", "odt", "txt", "csv", "xml", "sql" 'Concert to pdf using Aspose.Words

                oConverterResult.Action = "Load Word Processing Document"
                GetWordsLicence()
                GetPDFLicence()
                Dim oDoc As Aspose.Words.Document = Nothing
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing
                Dim bFailedLoadDoc As Boolean = False
                Dim oLoadOptions As Aspose.Words.Loading.LoadOptions = Nothing
                Try
                    bFailedLoadDoc = False
                    Try
                        ' Quick preview loads with SkipImagesCallback as the resource loading
                        ' callback; otherwise default load options are used. A load failure
                        ' records the message and marks the load as failed without returning, so
                        ' the other routes below still run.
                        If bForQuickPreview Then
                            oLoadOptions = New Aspose.Words.Loading.LoadOptions
                            oLoadOptions.ResourceLoadingCallback = New SkipImagesCallback
                            oDoc = New Aspose.Words.Document(sFile, oLoadOptions)
                        Else
                            oDoc = New Aspose.Words.Document(sFile)
                        End If
                        oDoc.LayoutOptions.Callback = New AsposeWordsRenderPageLayoutCallback
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        bFailedLoadDoc = True
                    End Try
                    If bFailedLoadDoc = False Then
                        ' Revision display follows bIncludeTrackChanges. Without it, both revision
                        ' bars and marks are hidden. With it, both are shown and
                        ' ShowOriginalRevision is turned off.
                        If Not bIncludeTrackChanges Then
                            With oDoc.LayoutOptions.RevisionOptions
                                .ShowRevisionBars = False
                                .ShowRevisionMarks = False
                            End With
                        Else
                            With oDoc.LayoutOptions.RevisionOptions
                                .ShowRevisionBars = True 'Track Changes = Yes
                                .ShowRevisionMarks = True
                                .ShowOriginalRevision = False 'Show Marit-up
                            End With
                        End If

                        oConverterResult.Action = "Save Word Processing Document to PDF"
                        Try
                            ' Full font embedding is requested only when bEmbedWordFonts is set;
                            ' otherwise the plain PDF save format is used. A save failure is
                            ' handled like a load failure, sending the call on to the other
                            ' routes.
                            Dim oOptions As Aspose.Words.Saving.PdfSaveOptions = Nothing
                            Try
                                If bEmbedWordFonts Then
                                    oOptions = New Aspose.Words.Saving.PdfSaveOptions
                                    oOptions.EmbedFullFonts = True
                                End If
                            Catch
                            End Try
                            If oOptions Is Nothing Then
                                oDoc.Save(sToFileName, Aspose.Words.SaveFormat.Pdf)
                            Else
                                oDoc.Save(sToFileName, oOptions)
                            End If
                        Catch ex As Exception
                            oConverterResult.Data = ex.Message
                            oConverterResult.Response = ConverterResponse.unknownerror
                            bFailedLoadDoc = True
                        End Try
                    End If

                    If bFailedLoadDoc = False Then
                        Try
                            ' The saved PDF is reopened so the page count comes from the file
                            ' itself. If it cannot be opened, the count from Aspose.Words' own
                            ' layout, oDoc.PageCount, is used instead.
                            oPDFDocument = New Aspose.Pdf.Document(sToFileName)
                        Catch
                        End Try
                        If oPDFDocument Is Nothing Then
                            oConverterResult.LastPage = oBriefInfo.LastPageNumber + oDoc.PageCount
                            oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                        Else
                            oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                            oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                        End If
                    End If

                    ' Success returns here, skipping the existence check and compression after the
                    ' Select. This branch's Finally still disposes the PDF and restores the source
                    ' attributes.
                    If bFailedLoadDoc = False Then
                        oConverterResult.ConvertedFile = sToFileName
                        Return oConverterResult
                    End If

                    ' A failure whose message mentions "password" becomes a readable result.
                    ' msUnableToConvertDocument, with %01 replaced by the message, is written as
                    ' an RTF beside the target under the target's base name, and a recursive call
                    ' with default options converts that RTF. That call targets the RTF's base
                    ' name plus .pdf in the same folder, and its page range starts again at 1. If
                    ' it fails too, the Word route is tried.
                    If oConverterResult.Response = ConverterResponse.unknownerror AndAlso oConverterResult.Data.IndexOf("password", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        Dim sRtf As String = msUnableToConvertDocument.Replace("%01", oConverterResult.Data)
                        File.WriteAllText(Path.Combine(Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & ".rtf"), sRtf)
                        oConverterResult = ConvertToPDF(Path.Combine(Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & ".rtf"), Path.GetDirectoryName(sToFileName))
                        If oConverterResult.Response = ConverterResponse.ok Then
                            Return oConverterResult
                        End If
                    End If

                    Dim oWApp As Object = Nothing
                    Dim oWApp_Doc As Object = Nothing
                    Try
                        ' Last route: Word is automated through late-bound COM. Whether Word was
                        ' already running is noted first, so afterwards the instance is quit only
                        ' when it was not running before and no documents remain open.
                        Dim bWordIsKnownToBeRunningBeforeOpeningTheDocument As Boolean = WordIsRunning()
                        oWApp = GetOrCreateWordApplication()
                        ' The input and the output both get a 2 appended to their base names. For
                        ' example, Report.docx is copied to Report2.docx, overwriting any earlier
                        ' copy, and the target Report.pdf becomes Report2.pdf. The copy is opened
                        ' with repair enabled, and ConvertedFile and the final existence check
                        ' then refer to the 2 name.
                        Dim sFileIn2 As String = Path.Combine(Path.GetDirectoryName(sFile), Path.GetFileNameWithoutExtension(sFile) & "2" & Path.GetExtension(sFile))
                        sToFileName = Path.Combine(Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & "2" & Path.GetExtension(sToFileName))
                        File.Copy(sFile, sFileIn2, True)
                        oWApp_Doc = oWApp.Documents.Open(FileName:=sFileIn2, OpenAndRepair:=True)
                        ' The Item value passed to ExportAsFixedFormat is chosen by
                        ' bIncludeTrackChanges. The document is then closed, and any error from
                        ' closing is ignored.
                        If bIncludeTrackChanges Then
                            oWApp_Doc.ExportAsFixedFormat(OutputFileName:=sToFileName, ExportFormat:=17, Item:=7)
                        Else
                            oWApp_Doc.ExportAsFixedFormat(OutputFileName:=sToFileName, ExportFormat:=17, Item:=0)
                        End If
                        Try
                            oWApp_Doc.Close(0)
                        Catch
                        End Try
                        ' Each COM reference is released explicitly and set to Nothing here, so
                        ' the Finally below does not release it a second time.
                        Marshal.ReleaseComObject(oWApp_Doc)
                        oWApp_Doc = Nothing
                        If bWordIsKnownToBeRunningBeforeOpeningTheDocument = False Then
                            Try
                                If oWApp.Documents.Count = 0 Then oWApp.Quit(0)
                            Catch
                            End Try
                        End If
                        Marshal.ReleaseComObject(oWApp)
                        oWApp = Nothing
                        ' On success the result is switched back to ok. Its page range is taken
                        ' from the exported PDF, or from oDoc.PageCount when that file cannot be
                        ' opened.
                        oConverterResult.Response = ConverterResponse.ok
                        oConverterResult.ConvertedFile = sToFileName
                        Try
                            oPDFDocument = New Aspose.Pdf.Document(sToFileName)
                        Catch
                        End Try
                        If oPDFDocument Is Nothing Then
                            oConverterResult.LastPage = oBriefInfo.LastPageNumber + oDoc.PageCount
                            oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                        Else
                            oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                            oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                        End If
                    Catch ex As Exception
                        ' Any exception on the Word route, whatever its cause, is reported with
                        ' the fixed text "Conversion Timed Out". The Finally releases whichever
                        ' COM objects are still held.
                        oConverterResult.Response = ConverterResponse.unknownerror
                        oConverterResult.Data = "Conversion Timed Out"
                        Return oConverterResult
                    Finally
                        If oWApp_Doc IsNot Nothing Then
                            Marshal.ReleaseComObject(oWApp_Doc)
                        End If
                        oWApp_Doc = Nothing
                        If oWApp IsNot Nothing Then
                            Marshal.ReleaseComObject(oWApp)
                        End If
                        oWApp = Nothing
                    End Try
                Catch
                Finally
                    Try
                        If oPDFDocument IsNot Nothing Then
                            Try
                                oPDFDocument.Dispose()
                            Catch
                            End Try
                            Try
                                oPDFDocument = Nothing
                            Catch
                            End Try
                        End If
                    Catch
                    End Try
                    oDoc = Nothing
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch ex As Exception
                        End Try
                    End If
                End Try

            ' Spreadsheet formats go through Aspose.Cells. A load failure mentioning "password"
            ' gets the same placeholder RTF treatment as word-processing files. Any other load
            ' failure, or a failed placeholder, restores the source attributes and returns the
            ' exception message.
            Case "xls", "xlsx", "xlsb", "xlt", "xltx", "xltm", "xlsm", "ods", "tsv" 'Concert to pdf using Aspose.Cells

                oConverterResult.Action = "Load Spreadsheet Document"
                GetCellsLicence()
                GetPDFLicence()
                Dim oWorkbook As Aspose.Cells.Workbook = Nothing
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing
                Try
                    oWorkbook = New Aspose.Cells.Workbook(sFile)
                Catch ex As Exception
                    If ex.Message.IndexOf("password", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        Dim sRtf As String = msUnableToConvertDocument.Replace("%01", ex.Message)
                        File.WriteAllText(Path.Combine(Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & ".rtf"), sRtf)
                        oConverterResult = ConvertToPDF(Path.Combine(Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & ".rtf"), Path.GetDirectoryName(sToFileName))
                        If oConverterResult.Response = ConverterResponse.ok Then
                            Return oConverterResult
                        End If
                    End If
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch ex2 As Exception
                        End Try
                    End If
                    oConverterResult.Data = ex.Message
                    oConverterResult.Response = ConverterResponse.unknownerror
                    Return oConverterResult
                End Try

                oConverterResult.Action = "Save Spreasheet Document as pdf"
                Try
                    Try
                        ' A save failure returns with Response set to unknownerror. The Finally
                        ' below still disposes the workbook and restores the attributes.
                        oWorkbook.Save(sToFileName, Aspose.Cells.SaveFormat.Pdf)
                    Catch ex As Exception
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try
                    Try
                        oPDFDocument = New Aspose.Pdf.Document(sToFileName)
                    Catch
                    End Try

                    ' Page count comes from the saved PDF. If it cannot be reopened, the number of
                    ' worksheets is used instead, counting one page per sheet.
                    If oPDFDocument Is Nothing Then
                        oConverterResult.LastPage = oBriefInfo.LastPageNumber + oWorkbook.Worksheets.Count
                        oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    Else
                        oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                        oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    End If
                Catch ex As Exception
                    oConverterResult.Data = ex.Message
                    oConverterResult.Response = ConverterResponse.unknownerror
                    Return oConverterResult
                Finally
                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        Try
                            oPDFDocument = Nothing
                        Catch
                        End Try
                    End If
                    Try
                        oWorkbook.Dispose()
                    Catch
                    End Try
                    oWorkbook = Nothing
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                End Try

            ' Single-frame images go through Aspose.Imaging into a one-page Aspose.Pdf document.
            ' Each step sets Action before it runs, so a failed result names the step that failed.
            Case "png", "jpg", "bmp", "jpeg", "jpe", "jif", "g3n", "webp" 'Concert to pdf using Aspose.Imaging

                oConverterResult.Action = "Instantiate Image Converter"
                GetImageLicence()
                GetPDFLicence()
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing
                Dim oImage As Aspose.Imaging.Image = Nothing
                Dim dHeight As Double
                Dim dWidth As Double
                Dim oPDFImage As Aspose.Pdf.Image = Nothing
                Dim oImageStream As MemoryStream = Nothing
                Dim dImageScale As Double

                Try
                    Try
                        oPDFDocument = New Aspose.Pdf.Document
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.Action = "Load Image"
                    Try
                        oImage = Aspose.Imaging.Image.Load(sFile)
                        ' JPEG sources are saved again as a BMP in AsposeTemp, replacing any
                        ' earlier tempbmp.bmp, and reloaded from it. If any part of this step
                        ' throws, the error is ignored and processing continues with whatever
                        ' image is loaded.
                        If sFileExtension = "jpg" OrElse sFileExtension = "jpeg" OrElse sFileExtension = "jpe" Then
                            Dim oImageOptions As Aspose.Imaging.ImageOptionsBase = Nothing
                            Try
                                Dim sBMPfile As String = Path.Combine(AsposeTemp, "tempbmp.bmp")
                                If File.Exists(sBMPfile) Then
                                    File.Delete(sBMPfile)
                                End If
                                oImageOptions = New Aspose.Imaging.ImageOptions.BmpOptions
                                oImage.Save(sBMPfile, oImageOptions)
                                Try
                                    oImage.Dispose()
                                Catch
                                End Try
                                oImage = Nothing
                                oImage = Aspose.Imaging.Image.Load(sBMPfile)
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.Action = "Add Page for Image"
                    Try
                        oPDFDocument.Pages.Add()
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.Action = "Check image height and width and rotate image if necessary"
                    dImageScale = 1
                    Try
                        ' The usable area is the new page's size minus its margins. A landscape
                        ' image that does not fit is first turned 90 degrees. The scale is then
                        ' the smaller of the height and width ratios, applied only where the image
                        ' exceeds the area. With a 500 by 700 area, a 1000 by 800 image is turned
                        ' to 800 by 1000: height gives 700/1000 = 0.7, width gives 500/800 =
                        ' 0.625, so 0.625 is used.
                        dHeight = oPDFDocument.Pages(1).PageInfo.Height - oPDFDocument.Pages(1).PageInfo.Margin.Top - oPDFDocument.Pages(1).PageInfo.Margin.Bottom
                        dWidth = oPDFDocument.Pages(1).PageInfo.Width - oPDFDocument.Pages(1).PageInfo.Margin.Left - oPDFDocument.Pages(1).PageInfo.Margin.Right
                        If oImage.Width > oImage.Height AndAlso Not (oImage.Width <= dWidth And oImage.Height <= dHeight) Then
                            oImage.RotateFlip(Aspose.Imaging.RotateFlipType.Rotate90FlipNone)
                        End If
                        If dHeight < oImage.Height Then
                            dImageScale = dHeight / oImage.Height
                        End If
                        If dWidth < oImage.Width Then
                            If (dWidth / oImage.Width) < dImageScale Then
                                dImageScale = (dWidth / oImage.Width)
                            End If
                        End If
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.Action = "Save Image to Memory Stream"
                    Try
                        ' The image, after any rotation, is written to a memory stream that must
                        ' stay open until the PDF is saved. The Aspose.Imaging image is released
                        ' as soon as the bytes are copied, and the Finally closes the stream.
                        oImageStream = New MemoryStream
                        oImage.Save(oImageStream)
                        Try
                            oImage.Dispose()
                        Catch
                        End Try
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.Action = "Add Image to PDF "
                    Try
                        oPDFImage = New Aspose.Pdf.Image
                        oPDFImage.ImageStream = oImageStream
                        ' ImageScale is set only when shrinking is needed; an image that already
                        ' fits keeps its natural size.
                        If dImageScale < 1 Then
                            oPDFImage.ImageScale = dImageScale
                        End If
                        oPDFDocument.Pages(1).Paragraphs.Add(oPDFImage)
                        oPDFDocument.Save(sToFileName)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    ' One image always yields one page, so FirstPage and LastPage are both
                    ' LastPageNumber + 1.
                    oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    oConverterResult.LastPage = oConverterResult.FirstPage
                Catch
                Finally
                    If oImageStream IsNot Nothing Then
                        Try
                            oImageStream.Close()
                        Catch
                        End Try
                        Try
                            oImageStream.Dispose()
                        Catch
                        End Try
                        oImageStream = Nothing
                    End If

                    If oPDFImage IsNot Nothing Then
                        oPDFImage = Nothing
                    End If

                    If oImage IsNot Nothing Then
                        Try
                            oImage.Dispose()
                        Catch
                        End Try
                        oImage = Nothing
                    End If

                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        oPDFDocument = Nothing
                    End If

                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                End Try

            ' TIFF and GIF files can hold several frames. Each frame becomes its own page, whose
            ' only content is a JPEG copy of that frame.
            Case "tif", "tiff", "gif"

                oConverterResult.Action = "Instantiate Image Converter"
                GetImageLicence()
                GetPDFLicence()
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing
                Dim oImage As Aspose.Pdf.Image = Nothing
                Dim oImageStream As MemoryStream = Nothing
                Dim oImageStreams As List(Of MemoryStream) = New List(Of MemoryStream)
                Dim oBitmapImage As System.Drawing.Bitmap = Nothing
                Dim oFDimension As System.Drawing.Imaging.FrameDimension = Nothing
                Dim oFileStream As FileStream = Nothing
                Dim oPage As Aspose.Pdf.Page = Nothing
                Dim oPages As List(Of Aspose.Pdf.Page) = New List(Of Aspose.Pdf.Page)
                Dim iFrames As Integer
                Dim iFrame As Integer


                ' Load Bitmap
                Try
                    oFileStream = New FileStream(sFile, FileMode.Open, FileAccess.Read)
                    oBitmapImage = New System.Drawing.Bitmap(oFileStream)
                    ' Frames are counted along the first frame dimension the bitmap reports, and
                    ' SelectActiveFrame switches the bitmap to each frame in turn before it is
                    ' copied.
                    oFDimension = New System.Drawing.Imaging.FrameDimension(oBitmapImage.FrameDimensionsList(0))

                    Try
                        oPDFDocument = New Aspose.Pdf.Document
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try


                    iFrames = 0
                    iFrames = oBitmapImage.GetFrameCount(oFDimension)
                    For iFrame = 0 To iFrames - 1
                        oBitmapImage.SelectActiveFrame(oFDimension, iFrame)

                        oPage = oPDFDocument.Pages.Add
                        ' With bMustKeepTiffFileSizes, the page takes the frame's pixel height and
                        ' width as its size and has zero margins. Otherwise the page keeps
                        ' Aspose's default size and margins.
                        If bMustKeepTiffFileSizes Then
                            oPage.PageInfo.Height = oBitmapImage.Height
                            oPage.PageInfo.Width = oBitmapImage.Width
                            Dim oMargin As Aspose.Pdf.MarginInfo = New Aspose.Pdf.MarginInfo
                            oMargin.Left = 0
                            oMargin.Right = 0
                            oMargin.Top = 0
                            oMargin.Bottom = 0
                            oPage.PageInfo.Margin = oMargin
                        End If
                        oPages.Add(oPage)
                        ' Every frame's JPEG stream is kept in oImageStreams and closed only after
                        ' the document is saved, because each Aspose image added to a page holds
                        ' its stream until then.
                        oImageStream = New System.IO.MemoryStream
                        oImageStreams.Add(oImageStream)
                        oBitmapImage.Save(oImageStream, System.Drawing.Imaging.ImageFormat.Jpeg)

                        oImage = New Aspose.Pdf.Image
                        oImage.ImageStream = oImageStream
                        oPage.Paragraphs.Add(oImage)
                        Try
                            oImage = Nothing
                        Catch
                        End Try
                        oPage = Nothing
                    Next iFrame

                    Try
                        oBitmapImage.Dispose()
                    Catch
                    End Try
                    oBitmapImage = Nothing

                    oConverterResult.Action = "Save PDF "
                    Try
                        oPDFDocument.Save(sToFileName)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    ' The page range counts one page per frame: a 5-frame TIFF after 12 earlier
                    ' pages gives 13 to 17.
                    oConverterResult.LastPage = oBriefInfo.LastPageNumber + iFrames
                    oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1

                    Try
                        ' After a successful save, pages and then streams are disposed one by one,
                        ' always taking the first item and removing it. Errors from each Dispose
                        ' are ignored so the loop keeps going.
                        While oPages.Count > 0
                            oPage = oPages(0)
                            oPages.Remove(oPage)
                            Try
                                oPage.Dispose()
                            Catch ex As Exception
                            End Try
                            oPage = Nothing
                        End While
                    Catch
                    End Try
                    oPages = Nothing

                    Try
                        While oImageStreams.Count > 0
                            oImageStream = oImageStreams(0)
                            oImageStreams.Remove(oImageStream)
                            Try
                                oImageStream.Close()
                            Catch
                            End Try

                            Try
                                oImageStream.Dispose()
                            Catch ex As Exception
                            End Try
                            oImageStream = Nothing
                        End While
                    Catch
                    End Try
                    oImageStreams = Nothing
                Catch ex As Exception
                Finally
                    ' Release all the bits
                    If oImageStream IsNot Nothing Then
                        Try
                            oImageStream.Close()
                        Catch
                        End Try
                        Try
                            oImageStream.Dispose()
                        Catch
                        End Try
                        oImageStream = Nothing
                    End If


                    If oPage IsNot Nothing Then
                        Try
                            oPage.Dispose()
                        Catch
                        End Try
                        oPage = Nothing
                    End If

                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        oPDFDocument = Nothing
                    End If

                    If oBitmapImage IsNot Nothing Then
                        Try
                            oBitmapImage.Dispose()
                        Catch
                        End Try
                        oBitmapImage = Nothing
                    End If

                    If oFileStream IsNot Nothing Then
                        Try
                            oFileStream.Close()
                        Catch
                        End Try
                        Try
                            oFileStream.Dispose()
                        Catch
                        End Try
                        oFileStream = Nothing
                    End If
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                End Try

            ' E-mail files are rendered to HTML by Aspose.Email, loaded into Aspose.Words from
            ' memory and saved as PDF.
            Case "msg", "eml", "oft" 'Convert to pdf using Aspose.Email, then Aspose.Words

                oConverterResult.Action = "Instantiate Mail Reader"
                GetEmailLicence()
                GetWordsLicence()
                GetPDFLicence()
                Dim oEmail As Aspose.Email.MailMessage = Nothing
                Dim oHTMLSaveOptions As Aspose.Email.HtmlSaveOptions = Nothing
                Dim oMStream As MemoryStream = Nothing
                Dim oWordDoc As Aspose.Words.Document = Nothing
                Dim oLoadOptions As Aspose.Words.Loading.LoadOptions = Nothing
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing

                ' Apart from the PDF save, failures in this branch are caught silently. The
                ' existence check after the Select then reports a missing file.
                Try

                    oEmail = Aspose.Email.MailMessage.Load(sFile)
                    ' Quick preview removes every attachment and linked resource, then replaces
                    ' the HTML body with the text held in Body, so only that text is rendered.
                    If bForQuickPreview Then
                        Try
                            While oEmail.Attachments.Count > 0
                                oEmail.Attachments.RemoveAt(0)
                            End While
                        Catch
                        End Try
                        Try
                            While oEmail.LinkedResources.Count > 0
                                oEmail.LinkedResources.RemoveAt(0)
                            End While
                        Catch ex As Exception
                        End Try
                        Dim sBody As String = oEmail.Body
                        oEmail.IsBodyHtml = False
                        oEmail.SetHtmlBody(String.Empty, False)
                        oEmail.Body = sBody
                    End If

                    ' Convert the Date Sent to local time
                    oEmail.TimeZoneOffset = System.TimeZone.CurrentTimeZone.GetUtcOffset(oEmail.Date.ToLocalTime)

                    ' The HTML includes the message header and complete e-mail addresses, plus one
                    ' further format flag given by its numeric value.
                    oHTMLSaveOptions = New Aspose.Email.HtmlSaveOptions
                    oHTMLSaveOptions.HtmlFormatOptions = Aspose.Email.HtmlFormatOptions.WriteHeader Or Aspose.Email.HtmlFormatOptions.WriteCompleteEmailAddress Or CType(64, Aspose.Email.HtmlFormatOptions)
                    oHTMLSaveOptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat

                    oMStream = New MemoryStream
                    oEmail.Save(oMStream, oHTMLSaveOptions)

                    ' External resources go through the same SkipImagesCallback used for quick
                    ' previews. The format is set to HTML explicitly because a stream carries no
                    ' file name to infer it from.
                    oLoadOptions = New Aspose.Words.Loading.LoadOptions
                    oLoadOptions.ResourceLoadingCallback = New SkipImagesCallback
                    oLoadOptions.LoadFormat = Aspose.Words.LoadFormat.Html

                    oWordDoc = New Aspose.Words.Document(oMStream, oLoadOptions)

                    oConverterResult.Action = "Save Email as pdf"
                    Try
                        oWordDoc.Save(sToFileName, Aspose.Words.SaveFormat.Pdf)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument = New Aspose.Pdf.Document(sToFileName)
                        ' If the last page of the saved PDF is blank, it is deleted and the file
                        ' saved again. Errors here are ignored, and the page count falls back to
                        ' Aspose.Words' own count when the file could not be opened.
                        If oPDFDocument.Pages(oPDFDocument.Pages.Count).IsBlank(0) Then
                            oPDFDocument.Pages.Delete(oPDFDocument.Pages.Count)
                        End If
                        oPDFDocument.Save(sToFileName)
                    Catch
                    End Try
                    If oPDFDocument Is Nothing Then
                        oConverterResult.LastPage = oBriefInfo.LastPageNumber + oWordDoc.PageCount
                        oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    Else
                        oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                        oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                    End If

                Catch ex1 As Exception

                Finally
                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        Try
                            oPDFDocument = Nothing
                        Catch
                        End Try
                    End If
                    If oLoadOptions IsNot Nothing Then
                        oLoadOptions = Nothing
                    End If
                    If oWordDoc IsNot Nothing Then
                        oWordDoc = Nothing
                    End If
                    If oMStream IsNot Nothing Then
                        Try
                            oMStream.Close()
                        Catch
                        End Try
                        Try
                            oMStream.Dispose()
                        Catch
                        End Try
                        oMStream = Nothing
                    End If
                    If oHTMLSaveOptions IsNot Nothing Then
                        oHTMLSaveOptions = Nothing
                    End If
                    If oEmail IsNot Nothing Then
                        Try
                            oEmail.Dispose()
                        Catch
                        End Try
                        oEmail = Nothing
                    End If
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                End Try

            Case "html", "htm", "xhtml", "mhtml"

                oConverterResult.Action = "Get HTML Load Options"
                GetPDFLicence()
                Dim oHTMLLoadOptions As Aspose.Pdf.HtmlLoadOptions = Nothing
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing

                Try
                    Try
                        ' Local HTML is loaded by Aspose.Pdf with margins of 5 on the left, right
                        ' and top; the bottom keeps its default. It is then saved straight to the
                        ' target.
                        oHTMLLoadOptions = New Aspose.Pdf.HtmlLoadOptions(sFile)
                        oHTMLLoadOptions.PageInfo.Margin.Left = 5
                        oHTMLLoadOptions.PageInfo.Margin.Right = 5
                        oHTMLLoadOptions.PageInfo.Margin.Top = 5
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument = New Aspose.Pdf.Document(sFile, oHTMLLoadOptions)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument.Save(sToFileName, Aspose.Pdf.SaveFormat.Pdf)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                    oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1

                Catch
                Finally
                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        oPDFDocument = Nothing
                    End If
                    If oHTMLLoadOptions IsNot Nothing Then
                        oHTMLLoadOptions = Nothing
                    End If
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                End Try

            Case "xps", "oxps"

                oConverterResult.Action = "Get XPS"
                GetPDFLicence()
                Dim oXPSLoadOptions As Aspose.Pdf.XpsLoadOptions = Nothing
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing

                Try
                    Try
                        ' XPS files are loaded with XpsLoadOptions and saved directly. A failure
                        ' at any step returns with the exception message after the Finally
                        ' disposes the document.
                        oXPSLoadOptions = New Aspose.Pdf.XpsLoadOptions
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument = New Aspose.Pdf.Document(sFile, oXPSLoadOptions)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument.Save(sToFileName, Aspose.Pdf.SaveFormat.Pdf)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                    oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                Catch
                Finally
                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        oPDFDocument = Nothing
                    End If
                    If oXPSLoadOptions IsNot Nothing Then
                        oXPSLoadOptions = Nothing
                    End If
                    If bMustResetToOriginalAttributes Then
                        Try
                            File.SetAttributes(sFile, enmFileAttributes)
                        Catch
                        End Try
                    End If
                End Try

            Case "ppt", "pptx", "pptm"

                ' Presentations are saved to PDF by Aspose.Slides. This branch sets no Action or
                ' page range and swallows every error, so only the existence check after the
                ' Select reports a failure.
                GetSlidesLicence()
                Dim oPresentation As Aspose.Slides.Presentation = Nothing
                Try
                    oPresentation = New Aspose.Slides.Presentation(sFile)
                    oPresentation.Save(sToFileName, Aspose.Slides.Export.SaveFormat.Pdf)
                Catch
                Finally
                    If oPresentation IsNot Nothing Then
                        Try
                            oPresentation.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                oPresentation = Nothing

            Case "webpage"

                ' Web pages are downloaded and decoded to text by the StreamReader. The text is
                ' re-encoded as UTF-8 into memory and loaded by Aspose.Pdf as HTML.
                oConverterResult.Action = "Get WebPage"
                GetPDFLicence()
                Dim oHttpWebRequest As System.Net.HttpWebRequest = Nothing
                Dim oHttpWebResponse As System.Net.HttpWebResponse = Nothing
                Dim oMStream As MemoryStream = Nothing
                Dim oHTMLLoadOptions As Aspose.Pdf.HtmlLoadOptions = Nothing
                Dim oPDFDocument As Aspose.Pdf.Document = Nothing
                Dim streamReader As StreamReader = Nothing
                Dim sResponse As String

                Try

                    'Create a request to the website
                    oHttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(New Uri(sFile)), System.Net.HttpWebRequest)

                    ' For https addresses, the request sends the current user's default
                    ' credentials.
                    If sFile.ToLower.IndexOf("https://") = 0 Then
                        Try
                            oHttpWebRequest.UseDefaultCredentials = True
                        Catch ex As Exception
                        End Try
                    End If

                    'Get response into stream
                    oHttpWebResponse = DirectCast(oHttpWebRequest.GetResponse, System.Net.HttpWebResponse)
                    streamReader = New IO.StreamReader(oHttpWebResponse.GetResponseStream)
                    sResponse = streamReader.ReadToEnd

                    ' The reader and response are closed as soon as the text is read, so the
                    ' connection is not held during the PDF conversion. The Finally covers an
                    ' exception thrown before this point.
                    If streamReader IsNot Nothing Then
                        Try
                            streamReader.Close()
                        Catch
                        End Try
                        Try
                            streamReader.Dispose()
                        Catch
                        End Try
                        streamReader = Nothing
                    End If
                    Try
                        oHttpWebResponse.Close()
                    Catch
                    End Try
                    Try
                        oHttpWebResponse.Dispose()
                    Catch
                    End Try
                    oHttpWebResponse = Nothing

                    oMStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sResponse))

                    oConverterResult.Action = "Load into PDF"

                    Try
                        ' The address itself is passed to the HTML load options as their base
                        ' path, against which relative links in the downloaded page are resolved.
                        oHTMLLoadOptions = New Aspose.Pdf.HtmlLoadOptions(sFile)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument = New Aspose.Pdf.Document(oMStream, oHTMLLoadOptions)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    Try
                        oPDFDocument.Save(sToFileName, Aspose.Pdf.SaveFormat.Pdf)
                    Catch ex As Exception
                        oConverterResult.Data = ex.Message
                        oConverterResult.Response = ConverterResponse.unknownerror
                        Return oConverterResult
                    End Try

                    oConverterResult.LastPage = oBriefInfo.LastPageNumber + oPDFDocument.Pages.Count
                    oConverterResult.FirstPage = oBriefInfo.LastPageNumber + 1
                Catch ex As Exception

                Finally

                    If oPDFDocument IsNot Nothing Then
                        Try
                            oPDFDocument.Dispose()
                        Catch
                        End Try
                        oPDFDocument = Nothing
                    End If
                    If oHTMLLoadOptions IsNot Nothing Then
                        oHTMLLoadOptions = Nothing
                    End If
                    If oMStream IsNot Nothing Then
                        Try
                            oMStream.Close()
                        Catch
                        End Try
                        Try
                            oMStream.Dispose()
                        Catch
                        End Try
                        oMStream = Nothing
                    End If
                    If streamReader IsNot Nothing Then
                        Try
                            streamReader.Close()
                        Catch
                        End Try
                        Try
                            streamReader.Dispose()
                        Catch
                        End Try
                        streamReader = Nothing
                    End If
                    If oHttpWebResponse IsNot Nothing Then
                        Try
                            oHttpWebResponse.Close()
                        Catch
                        End Try
                        Try
                            oHttpWebResponse.Dispose()
                        Catch
                        End Try
                        oHttpWebResponse = Nothing
                    End If
                    If oHttpWebRequest IsNot Nothing Then
                        oHttpWebRequest = Nothing
                    End If

                End Try

        End Select

        ' Restores the source attributes once more after the Select. This covers branches with no
        ' restore of their own, such as presentations, and repeats the restore for the others.
        If bMustResetToOriginalAttributes Then
            Try
                File.SetAttributes(sFile, enmFileAttributes)
            Catch ex As Exception
            End Try
        End If

        oConverterResult.Action = "Check that target file exists after conversion"
        Dim bInfactWorked As Boolean = False

        ' Several branches swallow exceptions, so a branch can finish without an error yet leave
        ' no file. This check turns that case into unknownerror with a fixed message.
        Try
            bInfactWorked = File.Exists(sToFileName)
        Catch ex As Exception
            oConverterResult.Data = ex.Message
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult
        End Try

        If Not bInfactWorked Then
            oConverterResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult
        End If

        ' Action and Data are cleared once the file is confirmed, so a successful result carries
        ' no leftover step name or message.
        oConverterResult.Action = String.Empty
        oConverterResult.Data = String.Empty
        ' Only the rotation rebuild sets bMustCompress. CompressPDF writes a copy whose base name
        ' has cwc appended, e.g. Reportcwc beside Report.pdf, using the highest rendering
        ' resolution seen. When it reports ok, the original is deleted and the compressed file is
        ' moved into its place. Errors in this step are ignored.
        If bMustCompress Then
            Try
                Dim oCResult As ConverterResult = Nothing
                oCResult = CompressPDF(sToFileName, Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & "cwc", True, False, CInt(dCompressOnResolution))
                If oCResult.Response = ConverterResponse.ok Then
                    Try
                        File.SetAttributes(sToFileName, FileAttributes.Normal)
                        File.Delete(sToFileName)
                        File.Move(oCResult.ConvertedFile, sToFileName)
                    Catch ex As Exception

                    End Try
                End If
            Catch ex As Exception

            End Try

        End If
        ' ConvertedFile is the target path, which carries the 2 suffix after the Word route.
        oConverterResult.ConvertedFile = sToFileName
        Return oConverterResult
    End Function

#End Region

#End Region

End Class
