' Builds one combined PDF brief from a serialized list of documents, and adds progress-file
' writers and a file-name cleaner as shared methods of the partial Pose class. ProduceBrief64File
' deserializes the list and walks the documents to record where each section starts and ends. When
' numbering uses total pages it builds a throwaway table of contents only to learn its page count,
' and shifts the sections by that count. It then builds the real table of contents, calls
' ProduceBrief, stamps page numbers through AddStandardPageNumbers and can compress the result.
' Most failures are raised through BriefInfoError and end with an empty string rather than an
' exception.
Imports System.IO
Imports System.Xml

Partial Public Class Pose

    ''' <summary>
    ''' Status codes for conversions; ok is 0, so an unset field of this type reads as ok.
    ''' </summary>
    Public Enum ConverterResponse
        ok = 0
        filenotfound = 1
        filetypenotsupported = 2
        targetfilenamemustnothaveanextension = 3
        targetfilealreadyexists = 4
        unknownerror = 5
        nothingtodohere = 6
    End Enum
    ''' <summary>
    ''' Status codes for OCR; ok is 0, which is the value a fresh OCRResult reports.
    ''' </summary>
    Public Enum OCRResponse
        ok = 0
        filetoolarge = 1
        filenotfound = 2
        unknownerror = 3
    End Enum

    Public Delegate Sub AsposeHangOccurredEventHandler()

    ''' <summary>
    ''' Carries a readable message plus the exception; the exception is Nothing for validation
    ''' failures such as an empty or document-free brief.
    ''' </summary>
    Public Delegate Sub BriefInfoErrorEventHandler(ByVal sBriefInfo As String, ByVal ex As Exception)
    Public Delegate Sub BriefInfoMessageEventHandler(ByVal sBriefInfo As String)

#Region "Produce Brief (64 bit)"
    ''' <summary>
    ''' The returned string is the base path given back by ProduceBrief, and the finished PDF lies
    ''' at that path plus ".pdf". An empty string means validation failed or production threw.
    ''' </summary>
    Public Shared Function ProduceBrief64File(ByVal sSerialized As String) As String
        ' this function produces the brief and returns the full path of the produced PDF file name

        Dim DocList As ListOfBriefDocuments = Nothing
        Dim DocsList As List(Of BriefDocument)
        Dim nDocs As Integer
        Dim nDoc As Integer
        Dim doc As BriefDocument = Nothing

        ' need to calculate start and end page numbers of what we are producing
        Dim SectionStartPageNumbers As Dictionary(Of Integer, Integer)
        Dim SectionEndPageNumbers As Dictionary(Of Integer, Integer)
        ' Passed as the last argument to CreateTOC and then added to page numbers, so it stays 0
        ' unless CreateTOC sets it.
        Dim nTOCPageCount As Integer = 0
        Dim nExcludedPATDocs As Integer = 0     ' PATS docs with 'no search' flag

        ' Each guard below raises BriefInfoError and returns an empty string, so callers test for
        ' an empty result rather than catching.
        If String.IsNullOrEmpty(sSerialized) Then
            RaiseEvent BriefInfoError("No brief passed in", Nothing)
            Return String.Empty
        End If

        Try
            ' Malformed input makes Deserialise throw, and that is reported and turned into an
            ' empty result here.
            DocList = ListOfBriefDocuments.Deserialise(sSerialized)

        Catch ex As Exception
            RaiseEvent BriefInfoError("Error reading Brief info", ex)
            Return String.Empty

        End Try

        ' These checks run in order, so MyList is only read once DocList exists and Count only
        ' once MyList exists.
        If DocList Is Nothing Then
            RaiseEvent BriefInfoError("No brief info found in data", Nothing)
            Return String.Empty
        End If

        If DocList.MyList Is Nothing Then
            RaiseEvent BriefInfoError("No brief list found in data", Nothing)
            Return String.Empty
        End If

        If DocList.MyList.Count = 0 Then
            RaiseEvent BriefInfoError("Brief list contains no documents", Nothing)
            Return String.Empty
        End If

        DocsList = DocList.MyList
        nDocs = DocsList.Count

        doc = Nothing
        SectionStartPageNumbers = New Dictionary(Of Integer, Integer)
        SectionEndPageNumbers = New Dictionary(Of Integer, Integer)
        ' nDocEndPageNumber ends up as the last page of the last recorded document;
        ' nLastPassedPageNumber is only filled during the second pass.
        Dim nDocEndPageNumber As Integer = 0
        Dim nLastPassedPageNumber As Integer = 0

        nDoc = 0
        ' First pass: works out each section's page span in list order, and counts the pages taken
        ' up by section-0 documents.
        While nDoc < nDocs
            Try
                doc = DocsList.Item(nDoc)
            Catch ex As Exception
                RaiseEvent BriefInfoError("Unable to retrieve document number " & nDoc.ToString, ex)
            End Try
            If Not doc Is Nothing Then          ' should never happen 
                ' first tackle footer numbers
                If doc.nSection = 0 Then
                    ' this is a PATS doc with a no search flag, so counted as an exclusion to our
                    ' PDF page count
                    nExcludedPATDocs += ((doc.nLastPage - doc.nFirstPage) + 1)
                End If
                ' Section-0 documents are recorded only under total-page numbering (index 0);
                ' otherwise they are skipped. Pages already excluded come only from section-0
                ' documents earlier in the list. For example, a section-0 document on pages 3 to 5
                ' adds 3 to that count.
                If Not doc.nSection = 0 Or DocList.PageNumberingIndex = 0 Then
                    ' Under total-page numbering, later documents move down by the excluded pages.
                    ' With 3 excluded pages, a document on pages 6 to 9 becomes 3 to 6. The shift
                    ' changes the document objects themselves, so CreateTOC and ProduceBrief see
                    ' the new numbers.
                    If DocList.PageNumberingIndex = 0 AndAlso Not doc.nSection = 0 Then
                        ' if we are only showing total page numbers we need to remove an offset for our 
                        ' missing PATS docs
                        doc.nFirstPage = doc.nFirstPage - nExcludedPATDocs
                        doc.nLastPage = doc.nLastPage - nExcludedPATDocs
                    End If
                    ' Only the first document of a section sets its start page. The line below
                    ' then overwrites the end page for every document, so a section with documents
                    ' on 4 to 7 and 8 to 12 records start 4 and end 12.
                    If Not SectionStartPageNumbers.ContainsKey(doc.nSection) Then
                        SectionStartPageNumbers.Add(doc.nSection, doc.nFirstPage)
                        SectionEndPageNumbers.Add(doc.nSection, doc.nLastPage)
                    End If

                    SectionEndPageNumbers.Item(doc.nSection) = doc.nLastPage

                    nDocEndPageNumber = doc.nLastPage
                End If
            End If
            nDoc += 1
        End While

        ' next, check whether we have a bespoke footer or not
        Dim sFooterMask As String = String.Empty
        Dim sAlternativeFooterMake As String = String.Empty
        ' Precedence is a bespoke footer first, then NoFooter giving an empty mask, and otherwise
        ' a mask chosen by PageNumberingIndex. The %...% tokens are left in place here for later
        ' substitution.
        If Not String.IsNullOrEmpty(DocList.BespokeFooter) Then
            sFooterMask = DocList.BespokeFooter
        ElseIf DocList.NoFooter = True Then
            sFooterMask = String.Empty
        Else
            '%TotalPage%    = TotalPage
            '%SectionPage%  = Section letter and page number
            '%TotalSectionPages% =  Total page numbers for section

            Select Case DocList.PageNumberingIndex

                Case 0
                    sFooterMask = "%TotalPage%"
                    If DocList.PageTotals Then
                        sFooterMask &= "/%TotalPages%"
                    End If
                Case 1
                    sFooterMask = "SECTION %SectionLetter% - %SectionPage%"
                    If DocList.PageTotals Then
                        sFooterMask &= "/%TotalSectionPages%"
                    End If
                Case Else
                    sFooterMask = "SECTION %SectionLetter% - %DocName% - %SectionPage%"
                    If DocList.PageTotals Then
                        sFooterMask &= "/%TotalSectionPages%"
                    End If

            End Select

        End If
        ' Total-page numbering always clears the mask, even a bespoke one.
        If DocList.PageNumberingIndex = 0 Then
            sFooterMask = String.Empty
        End If

        ' existing TOC pages first (if any)
        Dim sTOCFile As String = String.Empty
        ' Total-page numbering needs the table-of-contents length before the real one exists. A
        ' first TOC is built with no section naming, no bespoke page and no page-count flag,
        ' purely to fill nTOCPageCount.
        If DocList.PageNumberingIndex = 0 Then

            sTOCFile = CreateTOC(DocsList, _
                                 DocList.TOCFontName, _
                                 DocList.TOCFontSize, _
                                 True, _
                                 DocList.TOCBold, _
                                 DocList.LeftAlignTOCPageNumbers, _
                                 False, _
                                 False, _
                                 DocList.BriefTitle, _
                                 DocList.BriefAuthor, _
                                 DocList.BriefDescription, _
                                 String.Empty, _
                                 String.Empty, _
                                 DocList.TOCDates, _
                                 DocList.AddHyperlinksToTOC, _
                                 DocList.PageNumberingFromTheTop, _
                                 DocList.PageNumberingIndex, _
                                 nTOCPageCount)


            ' take this opportunity to delete that (now redundant) TOC file
            Try
                ' That TOC file is not needed again, and a failed delete is ignored so it cannot
                ' stop the brief.
                File.Delete(sTOCFile)
            Catch
            End Try

            ' we need to add the toc page count total to everything on this brief
            Dim nKey As Integer
            Dim i As Integer
            i = 0
            ' Shifts every non-zero section by the TOC length, since the TOC will come before
            ' them. With a 2-page TOC, section 1 on pages 1 to 10 becomes 3 to 12. Section 0 keeps
            ' its numbers.
            While i < SectionStartPageNumbers.Keys.Count
                nKey = SectionStartPageNumbers.Keys(i)
                If Not nKey = 0 Then
                    SectionStartPageNumbers.Item(nKey) = SectionStartPageNumbers.Item(nKey) + nTOCPageCount
                    SectionEndPageNumbers.Item(nKey) = SectionEndPageNumbers.Item(nKey) + nTOCPageCount
                End If
                i += 1
            End While

            nDocEndPageNumber += nTOCPageCount


        End If

        ' Second pass, run only when footers are shown and numbering is not total-page. Because
        ' PageNumberingIndex is nonzero inside this block, the index-0 alternatives in the
        ' conditions below are false, and only documents with a nonzero section are handled.
        If Not (DocList.NoFooter) And Not (DocList.PageNumberingIndex = 0) Then
            Dim nTotalPageCountForSection As Integer = 0
            Dim nSectionNumber As Integer = 0
            nDoc = 0
            While nDoc < nDocs
                Try
                    doc = DocsList.Item(nDoc)
                Catch ex As Exception
                    RaiseEvent BriefInfoError("(2) Unable to retrieve document number " & nDoc.ToString, ex)
                End Try

                ' When CompressImages is set, each document is asked to compress its images to the
                ' brief's maximum resolution.
                If DocList.CompressImages Then
                    doc.CompressImages(DocList.MaximumCompressedImageResolution)
                End If

                If Not doc Is Nothing Then
                    ' only if it's not the TOC doc we have to do this
                    If Not doc.nSection = 0 Or (DocList.PageNumberingIndex = 0 And DocList.PageNumberingFromTheTop = True) Then
                        ' Counts changes of section in list order, so sections 1, 1, 2, 1 give 3.
                        If Not nSectionNumber = doc.nSection Then
                            nSectionNumber = doc.nSection
                            nTotalPageCountForSection += 1
                        End If

                        ' Looks for the end page of an earlier section by stepping down from the
                        ' section before this one. The loop stops at the first number below the
                        ' dictionary's Count. For example, with sections 1 and 3 recorded (Count
                        ' 2), a section-3 document tries 2 (not below 2) and then 1, and reads the
                        ' end page of section 1.
                        If doc.nSection > 1 Or (DocList.PageNumberingIndex = 0 And DocList.PageNumberingFromTheTop = True) Then
                            Dim nNextMinusOne As Integer = doc.nSection
                            While nNextMinusOne > 0 Or (DocList.PageNumberingIndex = 0 And DocList.PageNumberingFromTheTop = True)
                                Try
                                    nNextMinusOne -= 1
                                    If SectionEndPageNumbers.Count > nNextMinusOne Then
                                        If nNextMinusOne > -1 AndAlso SectionEndPageNumbers.ContainsKey(nNextMinusOne) Then
                                            nLastPassedPageNumber = SectionEndPageNumbers.Item(nNextMinusOne)
                                        End If
                                        Exit While
                                    End If
                                Catch ex As Exception
                                    RaiseEvent BriefInfoError("Unable to retrieve section number " & nNextMinusOne.ToString & " for document number " & nDoc.ToString, ex)
                                End Try
                            End While
                        End If

                        If DocList.PageNumberingIndex = 0 _
                            And DocList.PageNumberingFromTheTop = True _
                            And Not doc.nSection = 0 Then

                            doc.nFirstPage = doc.nFirstPage + nTOCPageCount
                            doc.nLastPage = doc.nLastPage + nTOCPageCount
                        End If

                        'PATS,Written Brief Page %n of %m%
                        sAlternativeFooterMake = String.Empty

                        If String.IsNullOrEmpty(DocList.BespokeFooter) Then

                        End If

                    End If
                End If
                nDoc += 1
            End While

        End If

        ' Passed to CreateTOC as its page-count flag; it is off only under total-page numbering.
        Dim bPageCount As Boolean = True
        If DocList.PageNumberingIndex = 0 Then
            bPageCount = False
        End If

        Dim sTOCPage As String = String.Empty
        Dim sTOCSectionNaming As String = String.Empty

        ' a bespoke TOC page may be required (i.e. a logo added at the bottom)
        If Not String.IsNullOrEmpty(DocList.BespokeTOCPage) Then
            sTOCPage = DocList.BespokeTOCPage
        End If

        ' finally, additional TOC naming may be required, use of "PATS & Written"
        If Not String.IsNullOrEmpty(DocList.BespokeTOCSectionNaming) Then
            sTOCSectionNaming = DocList.BespokeTOCSectionNaming
        End If

        ' we actually now need two of them one FromTop(1/10) one FromBottom(10/10)
        Dim nFromTopTOCPageCount As Integer = nTOCPageCount

        ' now that the footers are complete, concatenate the whole thing
        sTOCFile = CreateTOC(DocsList, _
                             DocList.TOCFontName, _
                             DocList.TOCFontSize, _
                             True, _
                             DocList.TOCBold, _
                             DocList.LeftAlignTOCPageNumbers, _
                             bPageCount, _
                             False, _
                             DocList.BriefTitle, _
                             DocList.BriefAuthor, _
                             DocList.BriefDescription, _
                             sTOCSectionNaming, _
                             sTOCPage, _
                             DocList.TOCDates, _
                             DocList.AddHyperlinksToTOC, _
                             DocList.PageNumberingFromTheTop, _
                             DocList.PageNumberingIndex, _
                             nTOCPageCount)


        ' The TOC count is still 0 when no first TOC was built (any numbering other than index 0),
        ' so the count from the real TOC is used. Under index 0 the first TOC's count is kept, and
        ' that count is what AddStandardPageNumbers receives.
        If nFromTopTOCPageCount = 0 Then
            nFromTopTOCPageCount = nTOCPageCount
        End If


        Try

            Dim produceBriefRes As String = String.Empty

            ' ProduceBrief gets the documents with their page numbers as changed above and the
            ' real TOC file. It returns a base path, and the code below looks for the PDF at that
            ' path plus ".pdf".
            produceBriefRes = ProduceBrief(DocsList, sTOCFile, DocList.BriefTempFolder, DocList.bWord, DocList.bPDF, DocList.CreateBookmarks)


            ' Post-processing runs only when the PDF exists; otherwise the base path is still
            ' returned as it stands.
            If File.Exists(produceBriefRes + ".pdf") Then

                ' A leftover .pdf.pdf from an earlier run would block the move below. Its
                ' attributes are reset first so that a read-only file can still be deleted.
                If File.Exists(produceBriefRes + ".pdf.pdf") Then
                    File.SetAttributes(produceBriefRes + ".pdf.pdf", FileAttributes.Normal)
                    File.Delete(produceBriefRes + ".pdf.pdf")
                End If

                ' the produced PDF is moved to .PDF.PDF and footers are added back into .PDF
                File.Move(produceBriefRes + ".pdf", produceBriefRes + ".pdf.pdf")

                ' add page numbers, labels etc (if required)
                If AddStandardPageNumbers(produceBriefRes + ".pdf.pdf", _
                                          IO.Path.GetDirectoryName(produceBriefRes), _
                                          IO.Path.GetFileNameWithoutExtension(produceBriefRes), _
                                          DocList.FooterFontName, _
                                          DocList.FooterFontSize, _
                                          DocList.FooterBold, _
                                          True, _
                                          DocList.AddHyperlinksToTOC, _
                                          DocList.LeftAlignTOCPageNumbers, _
                                          DocList.PageTotals, _
                                          DocList.NoFooter, _
                                          nExcludedPATDocs, _
                                          nFromTopTOCPageCount, _
                                          DocList.PageNumberingFromTheTop, _
                                          DocList.PageNumberingIndex, _
                                          SectionStartPageNumbers, _
                                          SectionEndPageNumbers, _
                                          DocList).Response = ConverterResponse.ok _
                                         AndAlso File.Exists(produceBriefRes + ".pdf.pdf") Then

                    ' The intermediate .pdf.pdf is deleted only when stamping reports ok; on any
                    ' other response it stays on disk.
                    File.SetAttributes(produceBriefRes + ".pdf.pdf", FileAttributes.Normal)
                    File.Delete(produceBriefRes + ".pdf.pdf")
                End If

                If DocList.CompressImages _
                    Or DocList.UnembedFonts Then

                    ' Compresses the final .pdf in place, with empty strings for the two middle
                    ' arguments, when image compression or font unembedding was requested.
                    CompressPDF(produceBriefRes & ".pdf", _
                                String.Empty, _
                                String.Empty, _
                                DocList.CompressImages, _
                                DocList.UnembedFonts, _
                                DocList.MaximumCompressedImageResolution)
                End If

            End If

            Return produceBriefRes

        Catch ex As Exception
            ' Any exception from production or post-processing is reported here, and the empty
            ' string below is returned.
            RaiseEvent BriefInfoError("Error Producing Brief", ex)
        End Try

        Return ""
    End Function


#End Region

#Region "Progress Feedback Internals"

    ''' <summary>
    ''' Replaces BriefProgress.xml with a single Progress element whose stage is "Processing PDF".
    ''' Any error is swallowed, so progress reporting cannot interrupt the brief.
    ''' </summary>
    Private Shared Sub NotAddingBookmarks()

        Try

            Dim sProgressFile As String = Path.Combine(AsposeTemp, "BriefProgress.xml")
            Dim xDocRoot As XmlNode = Nothing
            Dim xDoc As XmlDocument

            xDoc = New XmlDocument
            xDocRoot = xDoc.CreateElement("Progress")
            xDoc.AppendChild(xDocRoot)
            Dim attr1 As XmlAttribute = xDoc.CreateAttribute("stage")
            attr1.Value = "Processing PDF"
            xDocRoot.Attributes.SetNamedItem(attr1)

            ' Save overwrites the whole file, so a reader only ever sees the latest stage.
            xDoc.Save(sProgressFile)

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same overwrite of BriefProgress.xml, with the stage set to "Adding Bookmarks".
    ''' </summary>
    Private Shared Sub AddingBookmarks()

        Try

            Dim sProgressFile As String = Path.Combine(AsposeTemp, "BriefProgress.xml")
            Dim xDocRoot As XmlNode = Nothing
            Dim xDoc As XmlDocument

            xDoc = New XmlDocument
            xDocRoot = xDoc.CreateElement("Progress")
            xDoc.AppendChild(xDocRoot)
            Dim attr1 As XmlAttribute = xDoc.CreateAttribute("stage")
            attr1.Value = "Adding Bookmarks"
            xDocRoot.Attributes.SetNamedItem(attr1)

            xDoc.Save(sProgressFile)

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same overwrite of BriefProgress.xml, with the stage set to "Saving Brief Locally"; errors
    ''' are swallowed here as well.
    ''' </summary>
    Private Shared Sub SavingBriefLocally()

        Try

            Dim sProgressFile As String = Path.Combine(AsposeTemp, "BriefProgress.xml")
            Dim xDocRoot As XmlNode = Nothing
            Dim xDoc As XmlDocument

            xDoc = New XmlDocument
            xDocRoot = xDoc.CreateElement("Progress")
            xDoc.AppendChild(xDocRoot)
            Dim attr1 As XmlAttribute = xDoc.CreateAttribute("stage")
            attr1.Value = "Saving Brief Locally"
            xDocRoot.Attributes.SetNamedItem(attr1)

            xDoc.Save(sProgressFile)

        Catch
        End Try

    End Sub

#End Region

#Region "Helpers"


    ''' <summary>
    ''' In simple mode only letters, digits and a few symbols are kept. Otherwise only the
    ''' characters Windows forbids in file names are removed. A null sValue throws at ToCharArray.
    ''' </summary>
    Public Shared Function MakeFileNameSafe(ByVal bSimpleFileNaming As Boolean, ByVal sValue As String) As String

        Dim c() As Char = sValue.ToCharArray

        Dim sFileName As String = String.Empty
        Dim i As Integer = 0

        While i < c.Length
            If bSimpleFileNaming Then
                ' Simple mode is an allow-list, and all other characters are dropped, spaces
                ' included. For example, "Brief: A&B (v2).pdf" becomes "BriefAB(v2).pdf".
                If ((c(i) >= "a" And c(i) <= "z") _
                    Or (c(i) >= "A" And c(i) <= "Z") _
                    Or (c(i) >= "0" And c(i) <= "9") _
                    Or (c(i) = "$") _
                    Or (c(i) = "€") _
                    Or (c(i) = "£") _
                    Or (c(i) = "_") _
                    Or c(i) = ".") Then

                    sFileName &= c(i)
                ElseIf ((c(i) = ",") _
                        Or (c(i) = "!") _
                        Or (c(i) = "-") _
                        Or (c(i) = "[") _
                        Or (c(i) = "]") _
                        Or (c(i) = "(") _
                        Or (c(i) = ")")) Then

                    sFileName &= c(i)

                End If
            Else
                Select Case c(i)
                    ' Non-simple mode is a block-list of tab, line feed, vertical tab, carriage
                    ' return and the reserved characters * " \ / : < > ? |. The same input becomes
                    ' "Brief A&B (v2).pdf"; other control characters are kept.
                    Case vbTab, vbLf, vbVerticalTab, vbCr _
                    , "*", """", "\", "/", ":", "<" _
                    , ">", "?", "|"

                    Case Else
                        sFileName &= c(i)

                End Select
            End If
            i += 1
        End While

        ' File path has to be shortened under Windows 7 - 256 characters and lower down for a full path

        sFileName = sFileName.Trim
        ' The name is capped at 200 characters to leave room for the folder part of a full path.
        ' It is trimmed again because the cut can end on a space.
        If sFileName.Length > 200 Then
            sFileName = sFileName.Substring(0, 200).Trim
        End If

        Return sFileName

    End Function



#End Region


End Class
