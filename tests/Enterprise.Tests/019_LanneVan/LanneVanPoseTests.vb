Imports System.IO
Imports LanneVan
Imports Xunit

''' <summary>
''' Each test gets its own instance, so every test starts with a fresh empty temp folder from the
''' constructor, and Dispose removes that folder with everything the test wrote.
''' </summary>
Public Class LanneVanPoseTests
    Implements IDisposable
    ''' <summary>
    ''' The GUID in "N" format is 32 hex digits with no hyphens, so instances running side by side
    ''' never share a folder.
    ''' </summary>
    Private ReadOnly msDir As String = Path.Combine(Path.GetTempPath, "LanneVanTests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive and covers converted outputs too. The read-only test clears its
        ' flag before it ends so this delete can remove its file.
        Directory.Delete(msDir, True)
    End Sub

    ''' <summary>
    ''' Writes the text to a file of that name inside the test folder and returns the full path, so
    ''' inputs with any extension can be built.
    ''' </summary>
    Private Function Make(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(msDir, sName)
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    ''' <summary>
    ''' Builds a PDF of blank pages with PdfSharp, so later page-count and bookmark-page assertions
    ''' start from a known number of pages.
    ''' </summary>
    Private Function MakePdf(sName As String, iPages As Integer) As String
        Dim sFile As String = Path.Combine(msDir, sName)
        Using d As New PdfSharp.Pdf.PdfDocument
            For i As Integer = 1 To iPages
                d.AddPage()
            Next
            d.Save(sFile)
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' Counts pages with PdfPig, a different library from the one that wrote the files, so the
    ''' count reflects the saved file and not the writer's own view of it.
    ''' </summary>
    Private Shared Function PageCount(sPdf As String) As Integer
        Using d = UglyToad.PdfPig.PdfDocument.Open(sPdf)
            Return d.NumberOfPages
        End Using
    End Function

    <Fact>
    Public Sub ConvertToPDF_WordTextAndMissingFile()
        ' Seventy short lines are enough for the plain-text document to run onto a second page,
        ' which the page range below depends on.
        Dim sDocx As String = Pose.CreatePlaintextDocx(String.Join(vbLf, Enumerable.Range(1, 70).Select(Function(i) "Line " & i)), msDir, "two", True).ConvertedFile
        Dim r As ConverterResult = Pose.ConvertToPDF(sDocx, msDir)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        ' The output takes the input's base name inside the target folder, so two.docx becomes
        ' two.pdf.
        Assert.Equal(Path.Combine(msDir, "two.pdf"), r.ConvertedFile)
        ' FirstPage and LastPage report the range 1 to 2, and the page count read back from the
        ' file must agree with LastPage.
        Assert.Equal(1, r.FirstPage)
        Assert.Equal(2, r.LastPage)
        Assert.Equal(2, PageCount(r.ConvertedFile))

        ' A .txt file passes through the same entry point. Reading the PDF back with ConvertToText
        ' proves both lines reached the output as text.
        r = Pose.ConvertToPDF(Make("note.txt", "Plain text line" & vbCrLf & "Second line"), msDir)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Dim t As ConverterResult = Pose.ConvertToText(r.ConvertedFile)
        Assert.Contains("Plain text line", t.Data)
        Assert.Contains("Second line", t.Data)

        ' A path that was never created answers filenotfound in the result instead of throwing.
        r = Pose.ConvertToPDF(Path.Combine(msDir, "missing.docx"), msDir)
        Assert.Equal(Pose.ConverterResponse.filenotfound, r.Response)
    End Sub

    <Fact>
    Public Sub ConvertToPDF_ImageGivesOnePageHoldingIt()
        Dim sPng As String = Path.Combine(msDir, "pic.png")
        ' A blank 300 by 200 bitmap is enough, since only the presence of one embedded image is
        ' checked.
        Using b As New System.Drawing.Bitmap(300, 200)
            b.Save(sPng, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim r As ConverterResult = Pose.ConvertToPDF(sPng, msDir)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Assert.Equal(1, r.LastPage)
        Using d = UglyToad.PdfPig.PdfDocument.Open(r.ConvertedFile)
            Assert.Equal(1, d.NumberOfPages)
            ' Assert.Single requires exactly one image on the only page, not a tiling or
            ' duplicate.
            Assert.Single(d.GetPage(1).GetImages())
        End Using
    End Sub

    <Fact>
    Public Sub ConvertToPDF_HtmlPageKeepsItsContent()
        ' The heading must survive as extractable page text, so a conversion that only rasterised
        ' the page would fail here.
        Dim r As ConverterResult = Pose.ConvertToPDF(Make("page.html", "<html><body><h2>Schedule of costs</h2></body></html>"), msDir)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Assert.Equal(1, PageCount(r.ConvertedFile))
        Using d = UglyToad.PdfPig.PdfDocument.Open(r.ConvertedFile)
            Assert.Contains("Schedule of costs", d.GetPage(1).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ProduceBrief_MergesPdfsUnderNestedBookmarks()
        ' A separate output folder keeps Brief.pdf apart from the input PDFs in the test folder.
        Dim sOut As String = Path.Combine(msDir, "out")
        Directory.CreateDirectory(sOut)
        ' Both documents share section number 1 and name "Pleadings", so they belong under one
        ' section bookmark, in list order.
        Dim oDocs As New List(Of BriefDocument) From {
            New BriefDocument With {.sPath = MakePdf("a.pdf", 2), .sDocument = "Claim", .dDocumentDate = New Date(2024, 3, 1), .nSection = 1, .sSection = "Pleadings"},
            New BriefDocument With {.sPath = MakePdf("b.pdf", 3), .sDocument = "Defence", .dDocumentDate = New Date(2024, 4, 2), .nSection = 1, .sSection = "Pleadings"}}
        ' The contents file has 1 page, so the brief holds 1 + 2 + 3 = 6 pages. The returned path
        ' carries no extension, which is why ".pdf" is appended when opening it.
        Dim sBrief As String = Pose.ProduceBrief(oDocs, MakePdf("toc.pdf", 1), sOut, False, True, True)
        Assert.Equal(Path.Combine(sOut, "Brief"), sBrief)
        Using d = UglyToad.PdfPig.PdfDocument.Open(sBrief & ".pdf")
            Assert.Equal(6, d.NumberOfPages)
            Dim oMarks As UglyToad.PdfPig.Outline.Bookmarks = Nothing
            Assert.True(d.TryGetBookmarks(oMarks))
            ' The outline nests three levels: a single "Brief" root, one section node, then one
            ' leaf per document.
            Dim oRoot = Assert.Single(oMarks.Roots)
            Assert.Equal("Brief", oRoot.Title)
            Dim oSection = Assert.Single(oRoot.Children)
            Assert.Equal("Pleadings", oSection.Title)
            ' Leaf titles combine the running number, document name and date in "dd MMM yyyy"
            ' form.
            Assert.Equal({"1 - Claim (01 Mar 2024)", "2 - Defence (02 Apr 2024)"}, oSection.Children.Select(Function(b) b.Title).ToArray)
            ' Claim starts after the single contents page on page 2. Defence follows Claim's two
            ' pages, so it starts on page 2 + 2 = 4.
            Assert.Equal({2, 4}, oSection.Children.Select(Function(b) DirectCast(b, UglyToad.PdfPig.Outline.DocumentBookmarkNode).PageNumber).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub Mail_EmlToMsgAndBack_KeepsSenderBodyAndAttachment()
        ' A hand-built multipart/mixed message with boundary XX holds one text/plain body part and
        ' one text attachment named note.txt. The trailing empty string ends the message with a
        ' CRLF after the closing boundary.
        Dim sEml As String = Make("mail.eml", String.Join(vbCrLf, "From: Alice Smith <alice@example.com>", "To: Bob <bob@example.com>", "Subject: Report", "Date: Tue, 05 Mar 2024 10:00:00 +0000", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=""XX""", "", "--XX", "Content-Type: text/plain; charset=utf-8", "", "Hello Bob, see the note.", "--XX",
            "Content-Type: text/plain; name=""note.txt""", "Content-Disposition: attachment; filename=""note.txt""", "", "attached text", "--XX--", ""))
        ' The message is written as an Outlook MSG in the test folder and read back with MsgReader
        ' to check the sender and body.
        Dim r As ConverterResult = Pose.ConvertToMSG(sEml, msDir)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Using m As New MsgReader.Outlook.Storage.Message(r.ConvertedFile)
            Assert.Equal("alice@example.com", m.Sender.Email)
            ' The From header's display name and address must arrive as separate fields, not as
            ' one combined string.
            Assert.Equal("Alice Smith", m.Sender.DisplayName)
            Assert.Contains("Hello Bob, see the note.", m.BodyText)
        End Using

        Dim oFiles As New List(Of String)
        ' ExtractAttachments fills the supplied list with paths of the files it wrote. Exactly one
        ' is expected.
        Assert.Equal(Pose.ConverterResponse.ok, Pose.ExtractAttachments(r.ConvertedFile, oFiles).Response)
        ' Trim allows for a line break carried over from the MIME part that ends before the
        ' boundary.
        Assert.Equal("attached text", File.ReadAllText(Assert.Single(oFiles)).Trim)

        Dim sBack As String = Path.Combine(msDir, "back")
        ' The MSG is converted back to EML in its own "back" folder, and MimeKit checks that
        ' sender and text body survived both conversions.
        r = Pose.ConvertToEML(r.ConvertedFile, sBack)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Dim oMime As MimeKit.MimeMessage = MimeKit.MimeMessage.Load(r.ConvertedFile)
        Assert.Equal("alice@example.com", oMime.From.Mailboxes.Single.Address)
        Assert.Equal("Alice Smith", oMime.From.Mailboxes.Single.Name)
        Assert.Contains("Hello Bob, see the note.", oMime.TextBody)
    End Sub

    ' A mail with no text part: its body is the text of its HTML, which 010 takes from FixEmailIssues with the reply chain cut off.
    <Fact>
    Public Sub Mail_HtmlOnlyBodyIsItsText()
        Dim sEml As String = Make("reply.eml", String.Join(vbCrLf, "From: Ann <ann@example.com>", "To: Bob <bob@example.com>", "Subject: Re: Offer", "MIME-Version: 1.0",
            "Content-Type: text/html; charset=utf-8", "", "<html><head><style>p {color: red}</style></head><body><p>We accept the offer.</p>",
            "<div class=""gmail_quote""><p>On Mon, 4 Mar 2024, Bob wrote:</p><blockquote>Will you accept &pound;500?</blockquote></div></body></html>"))
        ' ConvertToText must yield the body sentence even though the message has no text/plain
        ' part.
        Assert.Contains("We accept the offer.", Pose.ConvertToText(sEml).Data)
        Dim r As ConverterResult = Pose.FixEmailIssues(sEml, False, True)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        ' Exact equality means neither the style rule nor any text from the quoted block may
        ' appear, and the body ends with a single CRLF.
        Assert.Equal("We accept the offer." & vbCrLf, r.Data)
    End Sub

    <Fact>
    Public Sub ZipFile_ReplacesAnEntryAndReadsItBack()
        ' The first pass creates the archive at a path that does not exist yet, adds two entries
        ' with backslash names, and saves it over that same path.
        Dim sZip As String = Path.Combine(msDir, "pack.zip")
        Using oZip As New LanneVan.ZipFile(sZip)
            oZip.UpdateEntry("word\document.xml", Text.Encoding.UTF8.GetBytes("old body"))
            oZip.UpdateEntry("other.txt", Text.Encoding.UTF8.GetBytes("other"))
            oZip.Save(sZip)
        End Using
        Dim sWork As String = Path.Combine(msDir, "work")
        ' The work folder mirrors the entry's folder layout, because UpdateFile takes a base
        ' folder plus the entry's relative name and reads work\word\document.xml.
        Directory.CreateDirectory(Path.Combine(sWork, "word"))
        File.WriteAllText(Path.Combine(sWork, "word", "document.xml"), "new body")

        Using oZip As New LanneVan.ZipFile(sZip)
            ' The backslash entry name must still be found after the archive is reopened from
            ' disk.
            Assert.True(oZip.ContainsEntry("word\document.xml"))
            oZip.UpdateFile(sWork, "word\document.xml")
            oZip.Save(sZip)
        End Using
        Dim sOut As String = Path.Combine(msDir, "unzipped")
        Using oZip As New LanneVan.ZipFile(sZip)
            ' The count stays at 2, showing that UpdateFile replaced the existing entry instead of
            ' adding a second one.
            Assert.Equal(2, oZip.Count)
            ' Extraction recreates the entry's word subfolder under the output folder.
            oZip.ExtractSelectedEntry("word\document.xml", sOut)
        End Using
        Assert.Equal("new body", File.ReadAllText(Path.Combine(sOut, "word", "document.xml")))
    End Sub

    <Fact>
    Public Sub ZipFile_FailedSaveIsReported()
        Using oZip As New LanneVan.ZipFile(Path.Combine(msDir, "pack.zip"))
            oZip.UpdateEntry("a.txt", Text.Encoding.UTF8.GetBytes("a"))
            ' The "gone" folder does not exist, so the save must fail with an exception rather
            ' than return as if the archive were written.
            Assert.ThrowsAny(Of Exception)(Sub() oZip.Save(Path.Combine(msDir, "gone", "pack.zip")))
        End Using
    End Sub

    <Fact>
    Public Sub CompressPDF_TargetThatCannotBeWrittenIsReported()
        ' The output name points into a missing "gone" subfolder. The write failure must come back
        ' as unknownerror in the result, not as an exception.
        Dim r As ConverterResult = Pose.CompressPDF(MakePdf("big.pdf", 1), msDir, Path.Combine("gone", "small"), False, False, 150)
        Assert.Equal(Pose.ConverterResponse.unknownerror, r.Response)
    End Sub

    <Fact>
    Public Sub ConvertToImage_PagesThatCannotBeWrittenAreReported()
        ' Neither "gone" nor "deeper" exists, so writing page images fails, and that failure must
        ' be reported through the result.
        Dim r As ConverterResult = Pose.ConvertToImage(MakePdf("pages.pdf", 1), Path.Combine(msDir, "gone", "deeper"), String.Empty, False, False, Nothing)
        Assert.Equal(Pose.ConverterResponse.unknownerror, r.Response)
    End Sub

    <Fact>
    Public Sub SetPDFPassword_IsValidPDFThenNeedsIt()
        Dim sPdf As String = MakePdf("locked.pdf", 1)
        ' A freshly written, unencrypted PDF counts as valid when given an empty password.
        Assert.True(Pose.IsValidPDF(sPdf, String.Empty))
        ' The password is applied to the file in place, since the same path is checked afterwards.
        Pose.SetPDFPassword(sPdf, "s3cret")
        Assert.False(Pose.IsValidPDF(sPdf, String.Empty))
        Assert.False(Pose.IsValidPDF(sPdf, "wrong"))
        Assert.True(Pose.IsValidPDF(sPdf, "s3cret"))
        ' A file that is not a PDF gives False instead of throwing.
        Assert.False(Pose.IsValidPDF(Make("plain.txt", "x"), String.Empty))
    End Sub

    <Fact>
    Public Sub ConvertToHTMLText_KeepsALocalHtmlSource()
        Dim sHtml As String = Make("keep.html", "<html><body>Keep me</body></html>")
        ' The HTML comes back as text in Data.
        Dim r As ConverterResult = Pose.ConvertToHTMLText(sHtml)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Assert.Contains("Keep me", r.Data)
        ' The conversion must leave its local source file on disk.
        Assert.True(File.Exists(sHtml))
    End Sub

    <Fact>
    Public Sub ConvertToHTML_MhtmlPreviewOfTwoSheets()
        Dim sBook As String = Path.Combine(msDir, "two.xlsx")
        ' Aspose loads the CSV and saves it as a workbook whose first sheet holds "Kept cell".
        Using wb As New Aspose.Cells.Workbook(Make("sheet.csv", "Kept cell,b" & vbLf & "1,2"))
            wb.Save(sBook, Aspose.Cells.SaveFormat.Xlsx)
        End Using
        ' The package is opened for editing, and the empty sheet "Second" is written when the
        ' Using block disposes it. Sheet ids only need to be unique, so 9 works.
        Using p = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(sBook, True)
            Dim ws = p.WorkbookPart.AddNewPart(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)()
            ws.Worksheet = New DocumentFormat.OpenXml.Spreadsheet.Worksheet(New DocumentFormat.OpenXml.Spreadsheet.SheetData())
            p.WorkbookPart.Workbook.Sheets.Append(New DocumentFormat.OpenXml.Spreadsheet.Sheet With {.Id = p.WorkbookPart.GetIdOfPart(ws), .SheetId = 9, .Name = "Second"})
        End Using
        Dim r As ConverterResult = Pose.ConvertToHTML(sBook, msDir, "preview", False, True, True)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        ' With two sheets, the preview is a single MHTML file named after the requested "preview".
        Assert.Equal(Path.Combine(msDir, "preview.mhtml"), r.ConvertedFile)
        ' The first sheet's cell text must appear in the MHTML.
        Assert.Contains("Kept cell", File.ReadAllText(r.ConvertedFile))
    End Sub

    <Fact>
    Public Sub ConvertToText_FailedExtractionIsReported()
        ' Plain text saved with a .msg extension cannot be read as a message, so the result is
        ' unknownerror.
        Assert.Equal(Pose.ConverterResponse.unknownerror, Pose.ConvertToText(Make("bad.msg", "not a message")).Response)
        ' This overload writes to a named file in a folder. The failure must leave Data non-empty
        ' and create no bad.txt.
        Dim r As ConverterResult = Pose.ConvertToText(Make("bad.xlsx", "not a workbook"), msDir, "bad", True)
        Assert.Equal(Pose.ConverterResponse.unknownerror, r.Response)
        Assert.NotEmpty(r.Data)
        Assert.False(File.Exists(Path.Combine(msDir, "bad.txt")))
    End Sub

    <Fact>
    Public Sub ConvertToText_ShortRelativePath()
        ' The current directory is process-wide, so it is saved here and restored in Finally to
        ' keep other tests unaffected.
        Dim sOld As String = Environment.CurrentDirectory
        ' A three-character file name with an extension no converter knows is read through a
        ' relative path resolved against the test folder.
        Make("a.z", "x")
        Try
            Environment.CurrentDirectory = msDir
            Assert.Equal(Pose.ConverterResponse.ok, Pose.ConvertToText("a.z").Response)
        Finally
            Environment.CurrentDirectory = sOld
        End Try
    End Sub

    <Fact>
    Public Sub GetMessageBody_MissingFileIsFileNotFound()
        ' The three body strings are ByRef outputs and start as Nothing.
        Dim sText As String = Nothing, sHtml As String = Nothing, sRtf As String = Nothing
        ' A missing .msg file answers filenotfound rather than failing inside the reader.
        Assert.Equal(Pose.ConverterResponse.filenotfound, Pose.GetMessageBody(Path.Combine(msDir, "gone.msg"), False, sText, sHtml, sRtf).Response)
    End Sub

    <Fact>
    Public Sub ConvertToPDF_UnreadableReadOnlyPdfStaysReadOnly()
        ' A text file with a .pdf extension cannot be parsed. Marking it read-only tests whether
        ' the failed conversion leaves its attributes alone.
        Dim sPdf As String = Make("broken.pdf", "not a pdf")
        File.SetAttributes(sPdf, FileAttributes.ReadOnly)
        Dim sOut As String = Path.Combine(msDir, "out")
        ' The output folder is not created beforehand.
        Assert.Equal(Pose.ConverterResponse.unknownerror, Pose.ConvertToPDF(sPdf, sOut).Response)
        ' After the failure the source must still carry its read-only flag.
        Assert.True(File.GetAttributes(sPdf).HasFlag(FileAttributes.ReadOnly))
        ' Clearing the flag lets Dispose's recursive delete remove the file.
        File.SetAttributes(sPdf, FileAttributes.Normal)
    End Sub

    <Fact>
    Public Sub AddStandardPageNumbers_BespokeSectionFooter()
        ' The bespoke footer "S%SectionPage%" applies to one document spanning pages 1 to 2 of
        ' section 1.
        Dim oLBD As New ListOfBriefDocuments With {.BespokeFooter = "S%SectionPage%", .MyList = New List(Of BriefDocument) From {
            New BriefDocument With {.sDocument = "Claim", .nSection = 1, .sSection = "Pleadings", .nFirstPage = 1, .nLastPage = 2}}}
        ' The 4-page body, together with dictionaries that start section 1 on page 1 and end it on
        ' page 2, decides which pages fall inside the section.
        Dim r As ConverterResult = Pose.AddStandardPageNumbers(MakePdf("body.pdf", 4), msDir, "numbered", "Arial", 10, False, False, False, False, False, False, 0, 0, False, 1,
            New Dictionary(Of Integer, Integer) From {{1, 1}}, New Dictionary(Of Integer, Integer) From {{1, 2}}, oLBD)
        Assert.Equal(Pose.ConverterResponse.ok, r.Response)
        Using d = UglyToad.PdfPig.PdfDocument.Open(r.ConvertedFile)
            ' Pages 1 and 2 fall inside the document's range and read S1 and S2. Pages 3 and 4 lie
            ' outside it and carry only their plain page numbers.
            Assert.Equal({"S1", "S2", "3", "4"}, Enumerable.Range(1, 4).Select(Function(i) d.GetPage(i).Text.Trim).ToArray)
        End Using
    End Sub
End Class
