Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports Aspose.Words
Imports Aspose.Words.Fonts
Imports Aspose.Words.Settings
Imports Aspose.Words.Tables

Partial Public Class Pose

#Region " Events "

  ''' <summary>
  ''' Event added 14/02/2022 for version 5.8.2.2
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Event BriefInfoError As BriefInfoErrorEventHandler

#End Region

#Region " Private Functions "

#Region " Context and Brief TOC Functions "

  ''' <summary>
  ''' Private function to insert/replace page info, added 18-08-2021 for version 5.7.3.3
  ''' </summary>
  ''' <param name="sOriginal"></param>
  ''' <param name="sDocumentName"></param>
  ''' <param name="nPageNumber"></param>
  ''' <param name="nSectionNumber"></param>
  ''' <param name="sSectionName"></param>
  ''' <param name="nTotalStartPage"></param>
  ''' <param name="nSectionStartPage"></param>
  ''' <param name="nTotalPages"></param>
  ''' <param name="nTotalSectionPages"></param>
  ''' <param name="nLastPage"></param>
  ''' <param name="nLastSectionPage"></param>
  ''' <param name="nTotalTOCPages"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function InsertPageInfo(sOriginal As String, sDocumentName As String, nPageNumber As Integer, nSectionNumber As Integer, sSectionName As String, nTotalStartPage As Integer, nSectionStartPage As Integer, nTotalPages As Integer, nTotalSectionPages As Integer, nLastPage As Integer, nLastSectionPage As Integer, nTotalTOCPages As Integer) As String

    'If document name or section name is missing add an empty string
    '  which facilitates any bespoke pagination which may be specified
    '  which doesn't include document or section names, added 20-01-2022 for version 5.7.4.1

    If String.IsNullOrEmpty(sDocumentName) Then sDocumentName = String.Empty
    If String.IsNullOrEmpty(sSectionName) Then sSectionName = String.Empty

    'Replace the known fields, look for %ShortDocName and 
    '  %ShortSectionName in case the DocName or SectionName
    '  is greater than the max allowed

    Dim nStart As Integer = -1
    Dim nEnd As Integer = -1
    Dim nMax As Integer = 50
    Dim sTail As String = String.Empty

    Try
      ' This search and the Replace below are case-sensitive, unlike the standard tokens further
      ' down, which match in any case.
      nStart = sOriginal.IndexOf("%ShortDocName")
    Catch ex As Exception
      RaiseEvent BriefInfoError("Couldn't find location of %ShortDocName", ex)
    End Try

    If nStart > -1 Then
      ' 13 is the length of "%ShortDocName". The digits up to the next % give the maximum length:
      ' with "%ShortDocName30%", a 40-character name becomes its first 27 characters plus "...",
      ' 30 in all.
      nEnd = sOriginal.IndexOf("%", nStart + 13)
      If nEnd > -1 Then
        sTail = sOriginal.Substring(nStart + 13, nEnd - nStart - 13)
        ' If the text between the name and the % is not a whole number, the token is left in the
        ' output unchanged.
        If Integer.TryParse(sTail, nMax) Then
          'Only truncate the doc name if necessary
          If sDocumentName.Length > nMax Then
            sDocumentName = sDocumentName.Substring(0, nMax - 3) & "..."
          End If
          ' Every occurrence with the same digits is replaced. A second token with different
          ' digits is not handled.
          sOriginal = sOriginal.Replace("%ShortDocName" & sTail & "%", sDocumentName)
        End If
      End If
    End If

    ' Resetting nStart stops a failed section-name search from reusing the position found for the
    ' document name.
    nStart = -1

    Try
      nStart = sOriginal.IndexOf("%ShortSectionName")
    Catch ex As Exception
      RaiseEvent BriefInfoError("Couldn't find location of %ShortDocName", ex)
    End Try

    If nStart > -1 Then
      ' 17 is the length of "%ShortSectionName", with the same digits-then-% form as above.
      nEnd = sOriginal.IndexOf("%", nStart + 17)
      If nEnd > -1 Then
        sTail = sOriginal.Substring(nStart + 17, nEnd - nStart - 17)
        If Integer.TryParse(sTail, nMax) Then
          'Only truncate the section name if necessary
          If sSectionName.Length > nMax Then
            sSectionName = sSectionName.Substring(0, nMax - 3) & "..."
          End If
          sOriginal = sOriginal.Replace("%ShortSectionName" & sTail & "%", sSectionName)
        End If
      End If
    End If

    'Replace all of the standard tokens

    sOriginal = CaseInsensitiveReplace(sOriginal, "%DocName%", sDocumentName)
    sOriginal = CaseInsensitiveReplace(sOriginal, "%TotalPage%", nPageNumber.ToString)
    sOriginal = CaseInsensitiveReplace(sOriginal, "%TotalPages%", nTotalPages.ToString)
    sOriginal = CaseInsensitiveReplace(sOriginal, "%SectionName%", sSectionName)
    sOriginal = CaseInsensitiveReplace(sOriginal, "%SectionNumber%", nSectionNumber.ToString)
    ' Section 1 gives "A" and 26 gives "Z".
    sOriginal = CaseInsensitiveReplace(sOriginal, "%SectionLetter%", CStr(Chr(64 + nSectionNumber)))
    ' For example, page 12 in a section starting at page 5, with 2 TOC pages, gives 6. Without TOC
    ' pages it gives 8. CreateTOC always passes -1, so it uses the second form.
    If nTotalTOCPages > 0 Then
      'The TOC is at the start of the doc, so SectionPage is out by nTotalTOCPages
      sOriginal = CaseInsensitiveReplace(sOriginal, "%SectionPage%", (nPageNumber - nSectionStartPage - nTotalTOCPages + 1).ToString)
    Else
      'No TOC pages, so SectionPage counts from 1 at the section start page
      sOriginal = CaseInsensitiveReplace(sOriginal, "%SectionPage%", (nPageNumber - nSectionStartPage + 1).ToString)
    End If
    sOriginal = CaseInsensitiveReplace(sOriginal, "%TotalSectionPages%", nTotalSectionPages.ToString)
    sOriginal = CaseInsensitiveReplace(sOriginal, "%LastPage%", nLastPage.ToString)
    sOriginal = CaseInsensitiveReplace(sOriginal, "%LastSectionPage%", nLastSectionPage.ToString)

    Return sOriginal

  End Function

  ''' <summary>
  ''' Case insensitive string replace function dotted around the main functions, added 24-12-2019 for version 5.3.5.9
  ''' </summary>
  ''' <param name="sOriginal"></param>
  ''' <param name="sTextToReplace"></param>
  ''' <param name="sReplaceWith"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function CaseInsensitiveReplace(sOriginal As String, sTextToReplace As String, sReplaceWith As String) As String

    Dim nPosition As Integer

    nPosition = sOriginal.IndexOf(sTextToReplace, 0, StringComparison.InvariantCultureIgnoreCase)
    While nPosition > -1
      sOriginal = sOriginal.Substring(0, nPosition) & sReplaceWith & sOriginal.Substring(nPosition + sTextToReplace.Length)
      ' The search resumes after the inserted text, so a replacement that contains the token is
      ' not scanned again.
      nPosition = sOriginal.IndexOf(sTextToReplace, nPosition + sReplaceWith.Length, StringComparison.InvariantCultureIgnoreCase)
    End While

    Return sOriginal

  End Function

#End Region

#End Region

#Region " Public Functions "

  ''' <summary>
  ''' Prepare Brief - writes the list of brief documents to an XML file in the temp folder
  ''' and checks that the file carries the expected creation time, added 29-08-2023 for version 5.9.5.5
  ''' </summary>
  ''' <param name="oList"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function PrepareBrief(oList As ListOfBriefDocuments) As Boolean

    Dim sXMLFile As String = System.IO.Path.Combine(LanneVan.Pose.AsposeTemp, "ListOfBriefDocuments.xml")
    Dim dtFirstCreated As DateTime = DateTime.Now

    Try
      If File.Exists(sXMLFile) Then
        Try
          File.Delete(sXMLFile)
        Catch
          'Ignore errors here
        End Try
      End If

      Try
        File.WriteAllText(sXMLFile, oList.SerializeMe())
      Catch
        Return False
      End Try

      'Try to reset the CreationTime
      Try
        ' Windows can give a file recreated under a deleted file's name the old creation time, so
        ' the time is set explicitly and then checked.
        File.SetCreationTime(sXMLFile, dtFirstCreated)
      Catch
        ' NOOP
      End Try
    Catch ex As Exception
      Return False
    End Try

    'Because the sXMLFile might exist with the wrong creation time or may not exist, check the CreationTime

    Try
      ' A failed write returns False above; this comparison catches a file left with the wrong
      ' creation time.
      Dim dtNow As DateTime = File.GetCreationTime(sXMLFile)
      'Compare the CreationTime with the CreationTime initially set
      If (dtFirstCreated <> dtNow) Then
        Return False
      End If
    Catch
      Return False
    End Try

    Return True

  End Function

  ''' <summary>
  ''' Create TOC pages from a list of BriefDocuments, added 12-05-2021 for version 5.7.2.2
  ''' </summary>
  ''' <param name="oBriefDocuments"></param>
  ''' <param name="sFont"></param>
  ''' <param name="dFontSize"></param>
  ''' <param name="bTitleBold"></param>
  ''' <param name="bTableBold"></param>
  ''' <param name="bLeftAlignPageNumbers"></param>
  ''' <param name="bPageBySection"></param>
  ''' <param name="bIncludeLastPage"></param>
  ''' <param name="sName"></param>
  ''' <param name="sAuthor"></param>
  ''' <param name="sDescription"></param>
  ''' <param name="sTOCSectionHeader"></param>
  ''' <param name="sBespokePagination"></param>
  ''' <param name="bIncludeDates"></param>
  ''' <param name="bCreateHyperlinksInTOC"></param>
  ''' <param name="bPagingFromTheTop"></param>
  ''' <param name="nPageNumberingIndex"></param>
  ''' <param name="nTotalTOCPages"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Shared Function CreateTOC(oBriefDocuments As List(Of BriefDocument), _
                                    sFont As String, dFontSize As Double, _
                                    bTitleBold As Boolean, bTableBold As Boolean, _
                                    bLeftAlignPageNumbers As Boolean, bPageBySection As Boolean, _
                                    bIncludeLastPage As Boolean, _
                                    sName As String, sAuthor As String, _
                                    sDescription As String, sTOCSectionHeader As String, _
                                    sBespokePagination As String, bIncludeDates As Boolean, _
                                    bCreateHyperlinksInTOC As Boolean, _
                                    bPagingFromTheTop As Boolean, nPageNumberingIndex As Integer, _
                                    ByRef nTotalTOCPages As Integer) As String

    Dim nSectionFirstPage As Integer = 0
    Dim nLastSection As Integer = -1
    Dim nPageNumberingInThisDocument As Integer = 0
    GetWordsLicence()
    GetPDFLicence()

    'Add a default for sTOCSectionHeader

    If String.IsNullOrEmpty(sTOCSectionHeader) Then sTOCSectionHeader = "SECTION %SectionLetter% - %SectionName%"

    'Set up the nPageNumberingInThisDocument

    Dim bTOCPageCountGiven As Boolean = False

    ' A non-zero nTotalTOCPages on entry is taken as the known TOC length. It offsets page numbers
    ' when paging from the top, and it is reset to zero here and not overwritten at the end, so
    ' the caller gets 0 back. A zero on entry returns the page count of the TOC just built.
    If nTotalTOCPages <> 0 Then
      nPageNumberingInThisDocument = nTotalTOCPages
      bTOCPageCountGiven = True
      nTotalTOCPages = 0
    End If

    Dim objDoc As Document = Nothing
    Dim objBuilder As DocumentBuilder = Nothing
    Dim objPS As PageSetup = Nothing
    Dim sContent As String

    'Calculate the space required on one line for the Page Number(s)
    '  so that the ' & 9 - 10 characters' which follows can be positioned,
    '  even when a wide font is used such as Arial or Verdana

    Dim nPageNumberWidth As Double = 0.0
    Dim f As System.Drawing.Font = Nothing
    Dim fs As System.Drawing.FontStyle

    Try
      fs = Drawing.FontStyle.Regular
      If bTableBold Then fs = Drawing.FontStyle.Bold
      f = New System.Drawing.Font(sFont, CSng(dFontSize), fs)
      ' The sample text is measured in the table font and the result is used as the date/page
      ' column width. A size of 0 or a bad font throws here, before the defaults below apply, and
      ' the 82.35 minimum is used.
      nPageNumberWidth = System.Windows.Forms.TextRenderer.MeasureText("99 WWW 9999", f).Width - 20
    Catch
      'Use the default column width 82.35
    Finally
      If f IsNot Nothing Then f.Dispose()
    End Try

    If nPageNumberWidth < 82.35 Then nPageNumberWidth = 82.35

    'First calculate how many pages may be included in the Table of Contents
    '  and from that the starting number

    'Added 11-02-2022 for version 5.8.3.2,
    '  create a dictionary which records for
    '  sections 1, 2, 3 etc. the page number of
    '  the final page in the section

    'The above revised 13-02-2022 with sSectionName 
    '  added to the dictionary

    'But also add 'dummy' entries to the dictionary
    '  on the first use of a new section number

    'And finally record a dummy last page
    '  number for section -1 == 0

    Dim dSectionLastPage As New Dictionary(Of Integer, Integer)
    Dim sFiles() As String

    Try
      sFiles = Directory.GetFiles(AsposeTemp)
    Catch ex As Exception

      If String.IsNullOrEmpty(AsposeTemp) Then
        RaiseEvent BriefInfoError("Error listing files, no temp folder", ex)
      Else
        RaiseEvent BriefInfoError("Error listing files in temp folder " & AsposeTemp, ex)
      End If

      sFiles = {}
    End Try

    For Each sFile As String In sFiles
      Try
        If Not String.IsNullOrEmpty(sFile) AndAlso File.Exists(sFile) Then
          ' Only files last written more than a day ago are removed. Errors on one file are
          ' reported and the loop goes on.
          If File.GetLastWriteTime(sFile) < DateTime.Now.AddDays(-1.0#) Then File.Delete(sFile)
        End If
      Catch ex As Exception
        RaiseEvent BriefInfoError("Error clearing file " & sFile & " from temp folder " & AsposeTemp, ex)
      End Try
    Next

    ' Names are unique only to the second, so two calls within the same second write to the same
    ' files.
    Dim sTOCPDFFileName As String = Path.Combine(AsposeTemp, "TOC" & DateTime.Now.ToString("yyyyMMddHHmmss"))
    Dim sTOCDocXFileName As String = sTOCPDFFileName & ".docx"
    sTOCPDFFileName &= ".pdf"

    Try
      objDoc = New Document()
      objBuilder = New DocumentBuilder(objDoc)
      objPS = objBuilder.PageSetup
      objPS.PaperSize = PaperSize.A4
      objPS.LeftMargin = 36.0#
      objPS.RightMargin = 36.0#
      objPS.TopMargin = 36.0#
      objPS.BottomMargin = 36.0#

      If String.IsNullOrEmpty(sFont) Then sFont = "Arial"
      objBuilder.Font.Name = sFont
      If dFontSize = 0 Then dFontSize = 10
      objBuilder.Font.Size = dFontSize
      If bTitleBold Then objBuilder.Font.Bold = True
      objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Center
      sContent = sName & vbLf & "Author: " & sAuthor & vbLf & sDescription
      objBuilder.Write(sContent)
      objBuilder.InsertParagraph()

      'Code amended 28-02-2023 for version 5.9.0.0
      '  Because of page breaks at the start of section, the nLastPage count must be taken from
      '  the start of the next section, otherwise the running total will be out by 1
      'Code amended 01-03-2023 for version 5.9.0.4
      '  Cope with the case where a section is empty, e.g. last brief document has a section value
      '  but only the cover page has a page number and the next brief document has no section value

      Dim nTotalBriefDocuments As Integer = oBriefDocuments.Count
      Dim nBriefDocumentCount = 0
      Dim nLastSectionInList As Integer = -1
      Dim nNextSectionStartDocumentNumber As Integer = 0
      Dim nLastSectionPageNumber As Integer = 0
      Dim nJustPages As Integer = 0

      ' Key -1 sits below the first key the fill loop adds (0), so that loop never adds it twice.
      dSectionLastPage.Add(-1, 0)

      While nBriefDocumentCount < nTotalBriefDocuments

        Dim oCurrentBriefDocument As BriefDocument = Nothing

        oCurrentBriefDocument = oBriefDocuments(nBriefDocumentCount)

#Region " Find Last Page "

        If oCurrentBriefDocument.nSection <> 0 Then

          'New section in list so add 1 entry for any empty sections 
          'to the dictionary

          If oCurrentBriefDocument.nSection <> nLastSectionInList Then
            ' Every section number from 0 up to this one gets an entry holding the last page seen
            ' so far, so an empty or skipped section adds zero pages and dSectionLastPage(nSection
            ' - 1) always exists. For example, with sections 1 then 3, section 2 holds section 1's
            ' last page. Section numbers must not go back down: revisiting a lower section re-adds
            ' an existing key, which throws and ends in an empty result.
            While nLastSectionInList < oCurrentBriefDocument.nSection
              nLastSectionInList += 1
              dSectionLastPage.Add(nLastSectionInList, nNextSectionStartDocumentNumber)
            End While
            nLastSectionInList = oCurrentBriefDocument.nSection
          End If

          nNextSectionStartDocumentNumber = oCurrentBriefDocument.nLastPage
          ' Each later document in the same section overwrites this, leaving the last page of the
          ' section.
          dSectionLastPage(nLastSectionInList) = nNextSectionStartDocumentNumber

          'Code amended 29-01-2022 for version 5.8.2.2
          '  Record the last page number for the purpose of replacing
          '  %TotalPages% in the TOC header

          nLastSectionPageNumber = oCurrentBriefDocument.nLastPage

        Else

          'The section number is zero so there is no section header
          '  and the code allows for 'no section' with the numbers
          '  in the brief pagination remaining the same for all documents

          nJustPages += (oCurrentBriefDocument.nLastPage - oCurrentBriefDocument.nFirstPage + 1)
          nLastSection += 1

        End If

#End Region

        'Next document

        nBriefDocumentCount += 1

      End While

      'Now create the pagination

      nTotalBriefDocuments = oBriefDocuments.Count
      nBriefDocumentCount = 0
      nLastSectionInList = -1
      nNextSectionStartDocumentNumber = 0

      Dim nSectionPage As Integer = 0
      Dim nPagePriorToThisSection = 0

      'Code amended 13-02-2022 for version 5.8.3.2
      '  Reset the nSectionNumber such that it is incremented within the loop with each new
      '  section being first encountered in the list of BriefDocuments

      Dim nSectionNumber As Integer = 0

      While nBriefDocumentCount < nTotalBriefDocuments

        'Get the current Brief Document

        Dim oCurrentBriefDocument As BriefDocument = Nothing

        oCurrentBriefDocument = oBriefDocuments(nBriefDocumentCount)

#Region " Create Page Numbering into TOC "

        'Code amended 19-07-2021 for version 5.7.3.1
        '  Only consider documents with a section

        If oCurrentBriefDocument.nSection <> 0 Then

          Dim sStartPage As String
          Dim oD As Cell
          Dim oP As Cell
          Dim oT As Cell

          ' A new section starts whenever the section number differs from the previous sectioned
          ' document. nSectionNumber counts sections in the order met, so the header letter
          ' follows list order, while the bespoke pagination below gets nSection itself.
          ' nNextSectionStartDocumentNumber is updated after every document, including those
          ' without a section, so their pages count toward nPagePriorToThisSection.
          If oCurrentBriefDocument.nSection <> nLastSectionInList Then

            nSectionNumber += 1
            nSectionPage = 0

            'Code amended 26-08-2021 for version 5.7.3.3
            '  nPagePriorToThisSection is taken from the last page number
            '  of the document prior to this section

            nPagePriorToThisSection = nNextSectionStartDocumentNumber

            ' A table is open only once a section has been written, so it is closed before the
            ' next header.
            If nLastSectionInList > 0 Then objBuilder.EndTable()
            objBuilder.InsertParagraph()
            objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Center
            objBuilder.Font.Bold = True

            'A TOC Header in the table

            sContent = InsertPageInfo(sTOCSectionHeader, String.Empty, oCurrentBriefDocument.nFirstPage, nSectionNumber, oCurrentBriefDocument.sSection, 1, dSectionLastPage(oCurrentBriefDocument.nSection - 1) + 1, nLastSectionPageNumber, dSectionLastPage(oCurrentBriefDocument.nSection) - dSectionLastPage(oCurrentBriefDocument.nSection - 1), oCurrentBriefDocument.nLastPage, dSectionLastPage(oCurrentBriefDocument.nSection), -1)

            ' The header gets the section start as the previous section's last page + 1 and the
            ' page count as the difference. For example, if section 1 ends at 10 and section 2 at
            ' 25, section 2 starts at 11 with 15 pages.
            objBuilder.Write(sContent)
            objBuilder.InsertParagraph()

            'Standard Table

            'Code amended 12-08-2021 for version 5.7.3.2
            '  New standard column widths

            objBuilder.StartTable()
            oD = objBuilder.InsertCell()
            objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
            oD.CellFormat.Width = 42.5
            objBuilder.Write("No.")
            oT = objBuilder.InsertCell()
            objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
            If bIncludeDates Then
              oT.CellFormat.Width = 354.4
            Else
              ' Without dates, the description cell takes the date column's width, so every row
              ' keeps the total of 42.5 + 354.4 + 72.55 plus nPageNumberWidth.
              oT.CellFormat.Width = 354.4 + nPageNumberWidth
            End If
            oT = Nothing
            objBuilder.Write("Description")
            If bIncludeDates Then
              oP = objBuilder.InsertCell()
              objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
              oP.CellFormat.Width = nPageNumberWidth
              objBuilder.Write("Date")
            End If
            oP = objBuilder.InsertCell()
            If bLeftAlignPageNumbers Then
              objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
            Else
              objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Right
            End If
            oP.CellFormat.Width = 72.55
            objBuilder.Write("Page No")
            objBuilder.EndRow()
            ' This second row is a blank spacer under the headings, with the same widths so the
            ' columns line up.
            objBuilder.InsertCell().CellFormat.Width = 42.5
            oT = objBuilder.InsertCell()
            If bIncludeDates Then
              oT.CellFormat.Width = 354.4
            Else
              oT.CellFormat.Width = 354.4 + nPageNumberWidth
            End If
            oT = Nothing
            If bIncludeDates Then objBuilder.InsertCell().CellFormat.Width = nPageNumberWidth
            objBuilder.InsertCell().CellFormat.Width = 72.55
            objBuilder.EndRow()

            nLastSectionInList = oCurrentBriefDocument.nSection

          End If

          'End of section header/standard table

          nSectionPage += 1
          objBuilder.Font.Bold = bTableBold
          oD = objBuilder.InsertCell()
          objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
          oD.CellFormat.Width = 42.5
          objBuilder.Write(nSectionPage.ToString)
          oT = objBuilder.InsertCell()
          objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
          If bIncludeDates Then
            oT.CellFormat.Width = 354.4
          Else
            oT.CellFormat.Width = 354.4 + nPageNumberWidth
          End If
          oT = Nothing
          ' The colour is reset to black after each write so it does not carry into the next cell.
          If bCreateHyperlinksInTOC Then objBuilder.Font.Color = System.Drawing.Color.Red
          objBuilder.Write(oCurrentBriefDocument.sDocument)
          objBuilder.Font.Color = System.Drawing.Color.Black
          If bIncludeDates Then
            oP = objBuilder.InsertCell()
            objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
            oP.CellFormat.Width = nPageNumberWidth
            ' Month names follow the current culture.
            objBuilder.Write(oCurrentBriefDocument.dDocumentDate.ToString("dd MMM yyyy"))
          End If
          oP = objBuilder.InsertCell()
          If bLeftAlignPageNumbers Then
            objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Left
          Else
            objBuilder.ParagraphFormat.Alignment = ParagraphAlignment.Right
          End If
          oP.CellFormat.Width = 72.55

          sStartPage = String.Empty

          If String.IsNullOrEmpty(sBespokePagination) Then

            If bPageBySection Then

              If Not bIncludeLastPage Then

                ' Pages count from the end of the previous section. If that ended at 10, a
                ' document on pages 11 to 14 shows "1 - 4".
                sStartPage = (oCurrentBriefDocument.nFirstPage - nPagePriorToThisSection).ToString

              Else

                sStartPage = (oCurrentBriefDocument.nFirstPage - nPagePriorToThisSection).ToString & _
                             " - " & (oCurrentBriefDocument.nLastPage - nPagePriorToThisSection).ToString

              End If

            Else

              If Not bIncludeLastPage Then

                If Not bPagingFromTheTop Then
                  sStartPage = oCurrentBriefDocument.nFirstPage.ToString
                Else
                  ' nPageNumberingInThisDocument is non-zero only when the TOC length was passed
                  ' in. A document on page 3 after a 2-page TOC shows 5.
                  sStartPage = (oCurrentBriefDocument.nFirstPage + nPageNumberingInThisDocument).ToString
                End If

              Else

                If Not bPagingFromTheTop Then
                  sStartPage = oCurrentBriefDocument.nFirstPage.ToString & _
                               " - " & oCurrentBriefDocument.nLastPage.ToString
                Else
                  sStartPage = (oCurrentBriefDocument.nFirstPage + nPageNumberingInThisDocument).ToString & _
                               " - " & (oCurrentBriefDocument.nLastPage + nPageNumberingInThisDocument).ToString
                End If

              End If

            End If

          Else

            sStartPage = InsertPageInfo(sBespokePagination, String.Empty, oCurrentBriefDocument.nFirstPage, _
                                        oCurrentBriefDocument.nSection, oCurrentBriefDocument.sSection, 1, _
                                        dSectionLastPage(oCurrentBriefDocument.nSection - 1) + 1, nLastSectionPageNumber, _
                                        dSectionLastPage(oCurrentBriefDocument.nSection) - dSectionLastPage(oCurrentBriefDocument.nSection - 1), _
                                        oCurrentBriefDocument.nLastPage, dSectionLastPage(oCurrentBriefDocument.nSection), -1)

          End If

          ' Only computed page numbers are coloured. Bespoke pagination text stays black.
          If bCreateHyperlinksInTOC AndAlso String.IsNullOrEmpty(sBespokePagination) Then objBuilder.Font.Color = System.Drawing.Color.Green
          objBuilder.Write(sStartPage)
          objBuilder.Font.Color = System.Drawing.Color.Black
          objBuilder.EndRow()

        End If

#End Region

        'Next document

        nNextSectionStartDocumentNumber = oCurrentBriefDocument.nLastPage
        nBriefDocumentCount += 1

      End While

      If nLastSectionInList > 0 Then objBuilder.EndTable()

      objDoc.CompatibilityOptions.OptimizeFor(MsWordVersion.Word2016)
      Dim oSaveOptions As Saving.OoxmlSaveOptions = New Saving.OoxmlSaveOptions()
      oSaveOptions.Compliance = Saving.OoxmlCompliance.Iso29500_2008_Transitional
      objDoc.Save(sTOCDocXFileName, oSaveOptions)
      objDoc.Save(sTOCPDFFileName, SaveFormat.Pdf)

      ' The page count is taken from the laid-out document after saving.
      If Not bTOCPageCountGiven Then nTotalTOCPages = objDoc.PageCount
      Return sTOCPDFFileName

    Catch ex As Exception

      RaiseEvent BriefInfoError("Error creating TOC", ex)
      ' Callers must treat an empty string as failure. On a first pass nTotalTOCPages is then
      ' still 0.
      Return String.Empty

    Finally

      If Not objPS Is Nothing Then objPS = Nothing
      If Not objBuilder Is Nothing Then objBuilder = Nothing
      If Not objDoc Is Nothing Then objDoc = Nothing

    End Try

  End Function

#End Region

End Class
