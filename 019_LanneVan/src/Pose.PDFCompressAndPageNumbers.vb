Imports System.IO
Imports Aspose.Pdf.Text

Partial Public Class Pose

    ''' <summary>
    ''' Returns True as soon as any page has a rotation other than None. An unreadable file or any
    ''' other failure returns False.
    ''' </summary>
    Public Shared Function PDFHasRotatedImagePages(ByVal sFile As String) As Boolean
        GetPDFLicence()
        Dim oD As Aspose.Pdf.Document = Nothing
        Try
            oD = New Aspose.Pdf.Document(sFile)
            Dim nL As Integer = oD.Pages.Count
            Dim nI As Integer = 0
            Dim oP As Aspose.Pdf.Page
            Dim bRotatedImages As Boolean = False
            ' Pages are 1-based, so nI is incremented before indexing.
            While nI < nL
                nI += 1
                oP = Nothing
                oP = oD.Pages(nI)
                If oP.Rotate <> Aspose.Pdf.Rotation.None Then
                    Try
                        ' The page is disposed before leaving the loop early, as at the end of
                        ' each normal iteration.
                        oP.Dispose()
                    Catch
                    End Try
                    bRotatedImages = True
                    Exit While
                End If
                Try
                    oP.Dispose()
                Catch
                End Try
            End While
            Return bRotatedImages
        Catch ex As Exception
            Return False
        Finally
            If oD IsNot Nothing Then
                Try
                    oD.Dispose()
                Catch
                End Try
                oD = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' This function compresses a PDF file and saves the compressed version under the specified foldername.
    ''' </summary>
    ''' <param name="sFile">The full path and filename of the file.</param>
    ''' <param name="sToFolder">This function compresses the PDF and writes it to the folder sToFolder. If sToFolder is omitted or is an empty string, the PDF is written to the folder of sFile.</param>
    ''' <param name="sToFileName">This is the name of the output file. If sToFileName is omitted or is an empty string, the output file is the name of sFile.</param>
    ''' <param name="bCompressImages">If True, the compression includes the embedded pictures.</param>
    ''' <param name="bUnembedFonts">If True, unembeds the embedded fonts.</param>
    ''' <param name="nMaximumCompressedImageResolution">Specifies the maximum resolution for down-sampling, in dpi, applied to images.</param>
    ''' <returns>A ConverterResult class object. The Response property of this object gives information about the result of the conversion. If the conversion is successful, the ConvertedFile property contains the full filename of the converted file.</returns>
    ''' <remarks>Here bCompressImages is set to TRUE which will change the quality of the images and also compresses them. bUnembedFonts is set to TRUE which can be requested only if the target application permits fonts embedding but such information is not present or the DRM settings disallow it.
    ''' </remarks>
    Public Shared Function CompressPDF(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bCompressImages As Boolean, ByVal bUnembedFonts As Boolean, ByVal nMaximumCompressedImageResolution As Integer) As ConverterResult
        Dim sExt As String
        Dim oFileAttributes As FileAttributes
        sExt = sFile.ToLower()
        Dim sFileName As String = sToFolder
        Dim oResult As ConverterResult = Nothing
        Try
            If String.IsNullOrEmpty(sToFolder) Then sToFolder = Path.GetDirectoryName(sFile)
            If String.IsNullOrEmpty(sToFileName) Then
                ' ".pdf" is always appended, so sToFileName is expected without an extension.
                sFileName = Path.Combine(sToFolder, Path.GetFileNameWithoutExtension(sFile) & ".pdf")
            Else
                sFileName = Path.Combine(sToFolder, sToFileName & ".pdf")
            End If
        Catch
        End Try
        ' Keeps the caller's name so that the retry with overwrite allowed uses the original
        ' value.
        Dim sCopyOfFileName As String = sToFileName
        oResult = PrepareConverter(sFile, sToFolder, sToFileName, False, "pdf")
        ' If the target already exists and is the source itself, compressing in place is allowed.
        ' Otherwise PrepareConverter is called again with overwrite allowed.
        If oResult.Response <> ConverterResponse.ok AndAlso oResult.Response = ConverterResponse.targetfilealreadyexists Then
            If sFile = sToFileName Then
                oResult.Response = ConverterResponse.ok
            Else
                oResult = PrepareConverter(sFile, sToFolder, sCopyOfFileName, True, "pdf")
                If oResult.Response = ConverterResponse.ok Then sToFileName = sCopyOfFileName
            End If
        End If
        If oResult.Response <> ConverterResponse.ok Then
            Return oResult
        Else
            If oResult.Response <> ConverterResponse.ok Then
                Return oResult
            Else
                Dim sTypeToConvertFrom As String = Path.GetExtension(sFile)
                ' Drops the leading dot and lowercases the extension. Only "pdf" goes on to be
                ' compressed.
                If Not String.IsNullOrEmpty(sTypeToConvertFrom) Then sTypeToConvertFrom = sTypeToConvertFrom.Substring(1).ToLower()
                If sTypeToConvertFrom <> "pdf" Then
                    oResult.Response = ConverterResponse.filetypenotsupported
                    Return oResult
                Else
                    Dim bResetAttributes As Boolean = False
                    Dim oD As Aspose.Pdf.Document
                    If sFile.ToLower().StartsWith("http") Then
                        Select Case sTypeToConvertFrom
                            Case "html", "htm", "xhtml", "mhtml", ""
                                If sFile.ToLower().IndexOf("http://") = 0 Then
                                    sTypeToConvertFrom = "webpage"
                                ElseIf sFile.ToLower().IndexOf("https://") = 0 Then
                                    sTypeToConvertFrom = "webpage"
                                End If
                        End Select
                    Else
                        Try
                            oFileAttributes = File.GetAttributes(sFile)
                            ' We are going to compress a file in place and we do not care if we overwrite the original.
                            ' This code aims to handle reliably the occurence of the original file being read-only.
                            File.SetAttributes(sFile, FileAttributes.Normal)
                            ' Tells the Finally block to put the original attributes back.
                            bResetAttributes = True
                        Catch ex1 As Exception
                            ' Ignore.
                        End Try
                    End If


                    GetPDFLicence()
                    oD = Nothing
                    Try
                        'Instantiate Pdf object
                        oD = New Aspose.Pdf.Document(sFile)
                        'Instantiate an "OptimizationOptions" instance
                        Dim opt As Aspose.Pdf.Optimization.OptimizationOptions = New Aspose.Pdf.Optimization.OptimizationOptions()
                        If bCompressImages Then
                            opt.ImageCompressionOptions.CompressImages = True
                            ' Clamps the resolution to the range 50 to 600 dpi.
                            If nMaximumCompressedImageResolution < 50 Then nMaximumCompressedImageResolution = 50 Else If nMaximumCompressedImageResolution > 600 Then nMaximumCompressedImageResolution = 600
                            ' Higher target resolutions get lower JPEG quality: below 145 dpi
                            ' gives 100, 145 to 249 gives 75, and 250 or more gives 50. For
                            ' example, 150 dpi gives quality 75.
                            If nMaximumCompressedImageResolution < 145 Then opt.ImageCompressionOptions.ImageQuality = 100 Else If nMaximumCompressedImageResolution < 250 Then opt.ImageCompressionOptions.ImageQuality = 75 Else opt.ImageCompressionOptions.ImageQuality = 50
                            opt.ImageCompressionOptions.Version = Aspose.Pdf.Optimization.ImageCompressionVersion.Mixed
                            opt.ImageCompressionOptions.MaxResolution = nMaximumCompressedImageResolution
                            opt.ImageCompressionOptions.ResizeImages = True
                        End If
                        If bUnembedFonts Then opt.UnembedFonts = True
                        oD.OptimizeResources(opt)
                        'Save output PDF file
                        Dim bSaved As Boolean = False
                        ' A direct save can fail, for instance when the target is the open source
                        ' file. The fallback below saves to a temporary name and copies it over
                        ' the target.
                        Try
                            oD.Save(sFileName)
                            bSaved = True
                        Catch ex As Exception
                            ' Ignore error here - continue.
                        End Try
                        If bSaved = False Then
                            ' The temporary name is sFileName followed by a 14-digit timestamp and
                            ' ".pdf".
                            Dim sFileNameTmp As String = sFileName & DateTime.Now.ToString("yyyyMMddHHmmss") & ".pdf"
                            Try
                                oD.Save(sFileNameTmp)
                            Catch ex As Exception
                                ' Ignore error - continue.
                            End Try
                            ' Force close and clean-up of the temporary file.
                            Try
                                ' The document is disposed before the copy so the source file is
                                ' released when it is also the target.
                                oD.Dispose()
                            Catch
                                ' Ignore.
                            End Try
                            ' Copy temp file to the target file name.
                            Try
                                File.Copy(sFileNameTmp, sFileName, True)
                                bSaved = True
                            Catch
                                ' Ignore errors.
                            End Try
                            ' Remove temp file.
                            Try
                                File.SetAttributes(sFileNameTmp, FileAttributes.Normal)
                            Catch
                                ' Ignore errors.
                            End Try
                            Try
                                File.Delete(sFileNameTmp)
                            Catch ex As Exception
                                ' Ignore errors.
                            End Try
                            ' Prevents the Finally block from disposing the document a second
                            ' time.
                            oD = Nothing
                            If bSaved = False Then Throw New IOException("The compressed file could not be saved.")
                        End If
                    Catch ex As Exception
                        ' Failures while loading, optimizing or saving get here.
                        oResult.Response = ConverterResponse.unknownerror
                        oResult.Data = ex.Message
                        Return oResult
                    Finally
                        If bResetAttributes Then
                            Try
                                File.SetAttributes(sFile, oFileAttributes)
                            Catch ex As Exception
                                ' Errors ignored.
                            End Try
                        End If
                        If oD IsNot Nothing Then
                            Try
                                oD.Dispose()
                            Catch
                            End Try
                            oD = Nothing
                        End If
                    End Try
                    ' The converted file is always reported as sFileName, the path built at the
                    ' start.
                    oResult.Response = ConverterResponse.ok
                    oResult.ConvertedFile = sFileName
                    Return oResult
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Stamps page numbers or section footers onto every page after the cover (and TOC) pages,
    ''' optionally recolouring and linking TOC entries first. The result is saved to sToFileName,
    ''' and any existing file there is deleted first. Failures while loading or saving give
    ''' unknownerror. Failures while stamping a single page are skipped.
    ''' </summary>
    Public Shared Function AddStandardPageNumbers(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal sFontName As String, ByVal nFontSize As Single, ByVal bFontBold As Boolean, ByVal bUpdateBriefTOC As Boolean, ByVal bAddHyperlinks As Boolean, ByVal bLeftAlignTocPageNumbers As Boolean, ByVal bIncludeTotals As Boolean, ByVal bNoFooter As Boolean, ByVal nCoverPages As Integer, ByVal nTotalTOCpages As Integer, ByVal bFromTheTop As Boolean, ByVal nPageNumberingIndex As Integer, ByVal nFirstSectionPages As Dictionary(Of Integer, Integer), ByVal nLastSectionPages As Dictionary(Of Integer, Integer), ByVal oLBD As ListOfBriefDocuments) As ConverterResult
        Dim oResult As New ConverterResult()
        oResult.Response = ConverterResponse.ok
        Try
            If Not File.Exists(sFile) Then oResult.Response = ConverterResponse.filenotfound
        Catch ex As Exception
            oResult.Response = ConverterResponse.filenotfound
        End Try
        If oResult.Response <> ConverterResponse.ok Then Return oResult
        Try
            If Path.GetExtension(sFile).ToLower() <> ".pdf" Then oResult.Response = ConverterResponse.filetypenotsupported
        Catch
            oResult.Response = ConverterResponse.filetypenotsupported
        End Try
        If oResult.Response <> ConverterResponse.ok Then Return oResult
        oResult = PrepareConverter(sFile, sToFolder, sToFileName, True, "pdf")
        If oResult.Response <> ConverterResponse.ok Then Return oResult
        GetPDFLicence()
        Dim oD As Aspose.Pdf.Document = Nothing
        Dim oPNS As Aspose.Pdf.PageNumberStamp = Nothing
        Dim oTFA As TextFragmentAbsorber = Nothing
        Dim oTXF As TextFragment
        ' nN is the running page number of the last page already assigned to a TOC entry. It
        ' starts after the cover and TOC pages.
        Dim nI As Integer, nN As Integer = nTotalTOCpages + nCoverPages
        Dim nJ As Integer = 0
        Dim sOpeningCode As String
        ' Skips the leading list entries whose nSection is 0, so the first green TOC fragment maps
        ' to the first entry with a real section.
        While nJ < oLBD.MyList.Count
            If oLBD.MyList(nJ).nSection = 0 Then
                nJ = nJ + 1
            Else
                Exit While
            End If
        End While
        'First update the Brief and TOCs to display page numbers.
        Try
            'Instantiate Pdf object
            oD = New Aspose.Pdf.Document(sFile)
            If bUpdateBriefTOC = True Then
                Dim nMax As Integer = nCoverPages + nTotalTOCpages
                nI = nCoverPages
                While nI < nMax
                    nI += 1
                    oTFA = New TextFragmentAbsorber()
                    If nI > oD.Pages.Count Then Exit While
                    oD.Pages(nI).Accept(oTFA)
                    Dim nJ2 As Integer
                    Dim nFragments As Integer = oTFA.TextFragments.Count
                    nJ2 = 0
                    Dim aRed As New List(Of TextFragment)
                    While nJ2 < nFragments
                        nJ2 += 1
                        oTXF = oTFA.TextFragments(nJ2)
                        ' In the TOC, red fragments are the text of an entry and a green fragment
                        ' closes it. Both are turned black whether or not hyperlinks are added.
                        If oTXF.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Red) Then
                            oTXF.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Black)
                            aRed.Add(oTXF)
                        Else
                            If oTXF.TextState.ForegroundColor.ToRgb() = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Green).ToRgb() Then
                                oTXF.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Black)
                                nN = nN + 1
                                Dim nP As Integer = nN
                                ' Worked numbers: with 1 cover page and 2 TOC pages, nN starts at
                                ' 3. A first entry with pages 1 to 5 gets nP = 4 and leaves nN =
                                ' 8, so the next entry starts at page 9. There must be at least as
                                ' many list entries as green fragments.
                                nN = nN + oLBD.MyList(nJ).nLastPage - oLBD.MyList(nJ).nFirstPage
                                Dim sDoc As String = oLBD.MyList(nJ).sDocument
                                Dim nNum As Integer = oLBD.MyList(nJ).nLastPage - oLBD.MyList(nJ).nFirstPage + 1
                                nJ = nJ + 1

                                Dim oLH As Aspose.Pdf.LocalHyperlink = Nothing
                                If bAddHyperlinks Then
                                    oLH = New Aspose.Pdf.LocalHyperlink()
                                    Dim nPg As Integer = nP
                                    ' A page with no paragraphs is linked by page number.
                                    ' Otherwise the link targets its first paragraph, since
                                    ' Paragraphs is 1-based.
                                    If oD.Pages(nPg).Paragraphs.Count = 0 Then
                                        oLH.TargetPageNumber = nPg
                                    Else
                                        oLH.Target = oD.Pages(nPg).Paragraphs(1)
                                    End If
                                    ' All red fragments collected since the previous green one
                                    ' share this link with the green fragment.
                                    For Each OneFragment As TextFragment In aRed
                                        OneFragment.Hyperlink = oLH
                                        OneFragment.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Blue)
                                    Next
                                    oTXF.Hyperlink = oLH
                                    oTXF.TextState.ForegroundColor = Aspose.Pdf.Color.FromRgb(System.Drawing.Color.Blue)
                                End If

                                ' Starts collecting red fragments for the next entry.
                                aRed.Clear()
                            End If
                        End If
                    End While
                End While
            End If

            'Save the footer information.
            If Not bNoFooter Then
                Dim nMax As Integer = oD.Pages.Count
                nI = 0
                Dim oBD As BriefDocument = Nothing
                Dim nSection As Integer = -1
                Dim sSection As String = String.Empty
                Dim nSectionNum As Integer = 0
                Dim nSPI As Integer = 0
                While nI < nMax
                    If nPageNumberingIndex = 0 Then
                        If bIncludeTotals = True Then
                            'Page X/Y
                            Dim nY As Integer = nCoverPages
                            If Not bFromTheTop Then nY = nTotalTOCpages + nY
                            nY = oD.Pages.Count - nY
                            ' Worked numbers: 40 pages, 1 cover and 3 TOC pages, not from the top,
                            ' give Y = 36, so the stamps read "#/36".
                            oPNS = New Aspose.Pdf.PageNumberStamp("  #/" & nY.ToString() & " ")
                        Else
                            oPNS = New Aspose.Pdf.PageNumberStamp("  #  ")
                        End If
                    Else
                        ' For section numbering, the stamp's Format is set per page below. It is
                        ' only stamped on pages after the cover and TOC.
                        oPNS = New Aspose.Pdf.PageNumberStamp()
                    End If
                    oPNS.TopMargin = nFontSize
                    oPNS.BottomMargin = nFontSize
                    If nPageNumberingIndex = 0 Then
                        oPNS.HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Center
                        oPNS.WordWrapMode = Aspose.Pdf.Text.TextFormattingOptions.WordWrapMode.ByWords
                    Else
                        oPNS.HorizontalAlignment = Aspose.Pdf.HorizontalAlignment.Right
                        oPNS.WordWrapMode = Aspose.Pdf.Text.TextFormattingOptions.WordWrapMode.ByWords
                    End If
                    If bFromTheTop Then
                        ' The offset makes the first numbered page show 1. For example, 2 cover
                        ' pages give StartingNumber -1, so page 3 shows 1.
                        oPNS.StartingNumber = 1 - nCoverPages
                    Else
                        oPNS.StartingNumber = 1 - nCoverPages - nTotalTOCpages
                    End If
                    With oPNS.TextState
                        .BackgroundColor = Aspose.Pdf.Color.White
                        .Font = Aspose.Pdf.Text.FontRepository.FindFont(sFontName)
                        .FontSize = nFontSize
                        If bFontBold Then .FontStyle = Aspose.Pdf.Text.FontStyles.Bold Else .FontStyle = Aspose.Pdf.Text.FontStyles.Regular
                    End With
                    nI = nI + 1
                    Dim oP As Aspose.Pdf.Page = Nothing
                    If nI > nCoverPages + nTotalTOCpages Then
                        If oBD IsNot Nothing Then
                            ' nLastPage is compared after adding only the TOC pages, so it counts
                            ' cover pages but not TOC pages. Past the end of the list, oBD becomes
                            ' Nothing and later pages get no section footer.
                            If nI > (nTotalTOCpages + oBD.nLastPage) Then
                                nSection = nSection + 1
                                If nSection < oLBD.MyList.Count Then
                                    oBD = oLBD.MyList(nSection)
                                Else
                                    oBD = Nothing
                                End If
                            End If
                        Else
                            ' The first body page picks the first list entry with a non-zero
                            ' nSection. If there is none, oBD stays Nothing.
                            If nSection = -1 AndAlso (oLBD.MyList Is Nothing = False) AndAlso (oLBD.MyList.Count > 0) Then
                                oBD = oLBD.MyList(0)
                                nSection = 0
                                While oBD.nSection = 0
                                    nSection = nSection + 1
                                    If nSection < oLBD.MyList.Count Then
                                        oBD = oLBD.MyList(nSection)
                                    Else
                                        oBD = Nothing
                                        Exit While
                                    End If
                                End While
                            End If
                        End If
                    End If
                    If Not oBD Is Nothing Then
                        ' On a section change, nSectionNum records the body page where the section
                        ' starts, and nSPI counts sections for the letter.
                        If oBD.sSection <> sSection Then
                            nSectionNum = nI - nCoverPages - nTotalTOCpages
                            sSection = oBD.sSection
                            nSPI = nSPI + 1
                        End If
                        'Check for bespoke footers - take first instance whether main doc or appendix 
                        Dim sBespokeFormat As String = String.Empty
                        If Not String.IsNullOrEmpty(oLBD.BespokeFooter) Then
                            ' A bespoke footer takes priority over the SECTION format. Both
                            ' dictionaries must contain oBD.nSection here, or the whole call ends
                            ' in unknownerror.
                            sBespokeFormat = InsertPageInfo(oLBD.BespokeFooter, oBD.sDocument, nI, nSPI, oBD.sSection, oBD.nFirstPage, nFirstSectionPages(oBD.nSection), oD.Pages.Count, (nLastSectionPages(oBD.nSection) - nFirstSectionPages(oBD.nSection) + 1), oBD.nLastPage, nLastSectionPages(oBD.nSection), nTotalTOCpages)
                        End If
                        If Not String.IsNullOrEmpty(sBespokeFormat) Then
                            oP = oD.Pages(nI)
                            ' When the bottom margin is over 60 points, the stamp is raised to 50
                            ' points below the margin edge. For example, a margin of 72 gives 22.
                            If oP.PageInfo.Margin.Bottom > 60 Then
                                oPNS.BottomMargin = oP.PageInfo.Margin.Bottom - 50
                            End If
                            oPNS.RightMargin = oP.PageInfo.Margin.Right
                            ' Limits the footer to the width between the page's left and right
                            ' margins.
                            oPNS.MaxRowWidth = oP.PageInfo.Width - oP.PageInfo.Margin.Left - oP.PageInfo.Margin.Right
                            oPNS.TextAlignment = Aspose.Pdf.HorizontalAlignment.Right
                            oPNS.Format = sBespokeFormat
                        Else
                            If nPageNumberingIndex > 0 Then
                                ' Chr(64 + nSPI) gives "A" for the first section, "B" for the
                                ' second, and so on.
                                sOpeningCode = "SECTION " & Chr(64 + nSPI)
                                ' Index 2 adds the document name after the section letter.
                                If nPageNumberingIndex = 2 Then sOpeningCode = sOpeningCode & " - " & oBD.sDocument
                                oP = oD.Pages(nI)
                                If oP.PageInfo.Margin.Bottom > 60 Then
                                    oPNS.BottomMargin = oP.PageInfo.Margin.Bottom - 50
                                End If
                                oPNS.RightMargin = oP.PageInfo.Margin.Right
                                oPNS.MaxRowWidth = oP.PageInfo.Width - oP.PageInfo.Margin.Left - oP.PageInfo.Margin.Right
                                oPNS.LeftMargin = 0
                                ' Page within the section: a section starting at body page 7 shows
                                ' 3 on body page 9.
                                sOpeningCode = sOpeningCode & " - " & (nI - nCoverPages - nTotalTOCpages - nSectionNum + 1).ToString()
                                If bIncludeTotals = True Then
                                    Try
                                        ' Entries with nSection 0 get no total. A missing
                                        ' dictionary key only drops the total.
                                        If oBD.nSection <> 0 Then sOpeningCode = sOpeningCode & "/" & (nLastSectionPages(oBD.nSection) - nFirstSectionPages(oBD.nSection) + 1).ToString()
                                    Catch
                                        'Ignore failure to display total page numbers.
                                    End Try
                                End If
                                oPNS.TextAlignment = Aspose.Pdf.HorizontalAlignment.Right
                                oPNS.Format = sOpeningCode
                            End If
                        End If
                    End If
                    Try
                        ' Section footers go on body pages only. Plain numbering starts after the
                        ' cover when counting from the top, otherwise after the TOC.
                        If nPageNumberingIndex > 0 Then
                            If nI > (nCoverPages + nTotalTOCpages) Then
                                oP = oD.Pages(nI)
                                oP.AddStamp(oPNS)
                            End If
                        Else
                            If bFromTheTop Then
                                If nI > nCoverPages Then
                                    oP = oD.Pages(nI)
                                    oP.AddStamp(oPNS)
                                End If
                            Else
                                If nI > (nCoverPages + nTotalTOCpages) Then
                                    oP = oD.Pages(nI)
                                    oP.AddStamp(oPNS)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Ignore the exception.
                    Finally
                        oP = Nothing
                    End Try
                End While
            End If
            Try
                ' The read-only flag is cleared first so an existing target can be deleted and
                ' replaced.
                If File.Exists(sToFileName) Then
                    File.SetAttributes(sToFileName, FileAttributes.Normal)
                    File.Delete(sToFileName)
                End If
                oD.Save(sToFileName)
                oResult.ConvertedFile = sToFileName
            Catch
                oResult.Response = ConverterResponse.unknownerror
            End Try
        Catch
            oResult.Response = ConverterResponse.unknownerror
        Finally
            If oD IsNot Nothing Then
                Try
                    oD.Dispose()
                Catch
                End Try
                oD = Nothing
            End If
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Returns True when the PDF has at least one form field. An unreadable file returns False.
    ''' </summary>
    Public Shared Function PDFEditable(ByVal sFile As String) As Boolean
        GetPDFLicence()
        Dim oPdfDocument As Aspose.Pdf.Document = Nothing
        Try
            oPdfDocument = New Aspose.Pdf.Document(sFile)
            If oPdfDocument.Form.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If oPdfDocument IsNot Nothing Then
                Try
                    oPdfDocument.Dispose()
                Catch
                End Try
                oPdfDocument = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Converts an Office document (except PDF) to the XPS format.  The converted file appears in sToFolder and has the file name sFile but ending in .xps.
    ''' </summary>
    ''' <param name="sFile">The full path and filename of the file.</param>
    ''' <param name="sToFolder">The name of the folder to hold the converted file</param>
    ''' <returns>A ConverterResult class object. The Response property of this object gives information about the result of the conversion. If the conversion is successful, the ConvertedFile property contains the full filename of the converted file.</returns>
    ''' <remarks>The converted file appears in sToFolder and has the file name sFile but ending in .xps.</remarks>
    Public Overloads Shared Function ConvertToXPS(ByVal sFile As String, ByVal sToFolder As String) As ConverterResult
        ' Passes an empty output name and always allows overwriting.
        Return ConvertToXPS(sFile, sToFolder, String.Empty, True)
    End Function
    ''' <summary>
    ''' Converts an Office document (except PDF) to the XPS format.  The converted file appears in the same folder as sFile but with the extension changed to .xps.
    ''' </summary>
    ''' <param name="sFile">The full path and filename of the file.</param>
    ''' <param name="sToFolder">The name of the folder to hold the converted file</param>
    ''' <param name="bOverwriteIfExists">If True and sToFileName already exists then sToFileName overwritten.  Otherwise no.</param>
    ''' <returns>A ConverterResult class object. The Response property of this object gives information about the result of the conversion. If the conversion is successful, the ConvertedFile property contains the full filename of the converted file.</returns>
    ''' <remarks>The converted file appears in sToFolder and has the file name sFile but ending in .xps</remarks>
    Public Overloads Shared Function ConvertToXPS(ByVal sFile As String, ByVal sToFolder As String, ByVal bOverwriteIfExists As Boolean) As ConverterResult
        ' Passes an empty output name, so the converted file takes its name from sFile.
        Return ConvertToXPS(sFile, sToFolder, String.Empty, bOverwriteIfExists)
    End Function

End Class
