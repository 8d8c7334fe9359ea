Imports System.IO
Imports System.Reflection
Imports Xunit

Namespace LorroRixTests
    ''' <summary>
    ''' LorroRix.PDFConverter (Friend): the conversion the attachment window runs on each document
    ''' before attaching it as PDF. The public entry fetches the stored copy by track reference from the
    ''' database, so the conversion itself is reached through its private overload.
    ''' </summary>
    Public Class PDFConverterTests
        Implements IDisposable
        ''' <summary>
        ''' PDFConverter is Friend, so it is looked up by name in the assembly that holds the public
        ''' CaseAttachment type.
        ''' </summary>
        Private Shared ReadOnly T As Type = GetType(LorroRix.CaseAttachment).Assembly.GetType("LorroRix.PDFConverter")
        Private ReadOnly msDir As String = Path.Combine(Path.GetTempPath, "LorroRixPdf_" & Guid.NewGuid.ToString("N"))
        ''' <summary>
        ''' The temp folder sits inside msDir, which leaves msDir itself available for files that
        ''' have to be "outside the temp folder".
        ''' </summary>
        Private ReadOnly msTemp As String = Path.Combine(msDir, "temp")

        Public Sub New()
            ' Folder security off (as the settings screen does), so no file check looks its settings up in the database.
            GarlaZo.NetworkSecurity.UseClientDocumentFolderSecurity = False
            GarlaZo.NetworkSecurity.UsePrecedentsFolderSecurity = False
            Directory.CreateDirectory(msTemp)
            ' msTempFolder is a public Shared field; GetField with no binding flags finds only
            ' public members. The conversion works in this folder, and an empty value stops the
            ' public entry, as the last test shows.
            T.GetField("msTempFolder").SetValue(Nothing, msTemp)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The field is cleared so that later tests do not inherit a folder that is about to be
            ' deleted.
            T.GetField("msTempFolder").SetValue(Nothing, Nothing)
            Directory.Delete(msDir, True)
        End Sub

        Private Shared Function Convert(sFile As String) As String
            ' The private overload is chosen by its exact parameter list. MakeByRefType is needed
            ' to match its final ByRef Boolean.
            Dim m As MethodInfo = T.GetMethod("ConvertToPDF", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                                              {GetType(String), GetType(String), GetType(Boolean), GetType(Boolean).MakeByRefType()}, Nothing)
            ' The extension is passed with its leading dot, exactly as Path.GetExtension returns
            ' it. The value written back into the ByRef slot is not read.
            Return CStr(m.Invoke(Nothing, New Object() {sFile, Path.GetExtension(sFile), False, False}))
        End Function

        Private Shared Function PdfText(sPdf As String) As String
            ' PdfPig extracts the text of every page, and the pages are joined with spaces so that
            ' one Contains check covers the whole document.
            Using d = UglyToad.PdfPig.PdfDocument.Open(sPdf)
                Return String.Join(" ", d.GetPages().Select(Function(p) p.Text))
            End Using
        End Function

        <Fact>
        Public Sub TextInTempFolderBecomesPdfBesideIt()
            ' Extensions match in upper case, so ".Txt" takes the document branch.
            Dim sFile As String = Path.Combine(msTemp, "letter.Txt")
            File.WriteAllText(sFile, "Dear Sir" & vbCrLf & "Please find enclosed")
            Dim sPdf As String = Convert(sFile)
            Assert.Equal(msTemp, Path.GetDirectoryName(sPdf))
            ' ToLower is used because other branches name their output ".PDF" in upper case.
            Assert.Equal(".pdf", Path.GetExtension(sPdf).ToLower)
            Assert.Contains("Please find enclosed", PdfText(sPdf))
        End Sub

        <Fact>
        Public Sub WorkbookOutsideTempFolderIsCopiedInThenConverted()
            Dim sFile As String = Path.Combine(msDir, "figures.csv")
            File.WriteAllText(sFile, "Item,Amount" & vbCrLf & "Fees,1200")
            Dim sPdf As String = Convert(sFile)
            ' The source lies outside the temp folder, so it is first copied there under the same
            ' name; the PDF is then written beside that copy.
            Assert.True(File.Exists(Path.Combine(msTemp, "figures.csv")))
            Assert.Equal(msTemp, Path.GetDirectoryName(sPdf))
            Assert.Contains("1200", PdfText(sPdf))
        End Sub

        <Fact>
        Public Sub PresentationIsExportedByPowerPointNextToTheFile()
            Dim sFile As String = Path.Combine(msTemp, "deck.pptx")
            MakeDeck(sFile, "Quarterly figures", "Next steps")
            Dim sPdf As String = Convert(sFile)
            ' The exact expected path, with an upper-case ".PDF" extension, shows that PowerPoint
            ' writes the output next to the presentation.
            Assert.Equal(Path.Combine(msTemp, "deck.PDF"), sPdf)
            Using d = UglyToad.PdfPig.PdfDocument.Open(sPdf)
                ' Each slide becomes one page, in slide order.
                Assert.Equal(2, d.NumberOfPages)
                Assert.Contains("Quarterly figures", d.GetPage(1).Text)
                Assert.Contains("Next steps", d.GetPage(2).Text)
            End Using
        End Sub

        ' A presentation of one text box per slide: the parts PowerPoint's format needs to show them.
        Private Shared Sub MakeDeck(sFile As String, ParamArray asSlides As String())
            ' P declares the three namespaces used by both the presentation part and each slide
            ' root. R opens each relationships part.
            Const P As String = "xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""
            Const R As String = "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">"
            ' Slide numbers start at 1 and serve as the part name suffix, the relationship id
            ' rId1, rId2, and so on, and the slide id 255 + i. For example, slide 1 gets id 256,
            ' the lowest id a slide may have.
            Dim n As IEnumerable(Of Integer) = Enumerable.Range(1, asSlides.Length)
            Using z As New LanneVan.ZipFile(sFile)
                ' Put writes each part as UTF-8 bytes, adding the entry or replacing an existing
                ' one.
                Dim Put = Sub(sName As String, sXml As String) z.UpdateEntry(sName, Text.Encoding.UTF8.GetBytes(sXml))
                ' Default entries cover .rels and .xml, and each slide has its own override. A
                ' slide part without an override would not be recognised as a slide.
                Put("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/>" &
                    "<Override PartName=""/ppt/presentation.xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.presentation.main+xml""/>" &
                    String.Concat(n.Select(Function(i) "<Override PartName=""/ppt/slides/slide" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.slide+xml""/>")) & "</Types>")
                Put("_rels/.rels", R & "<Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""ppt/presentation.xml""/></Relationships>")
                Put("ppt/presentation.xml", "<p:presentation " & P & "><p:sldIdLst>" & String.Concat(n.Select(Function(i) "<p:sldId id=""" & (255 + i) & """ r:id=""rId" & i & """/>")) &
                    "</p:sldIdLst><p:sldSz cx=""9144000"" cy=""6858000""/><p:notesSz cx=""6858000"" cy=""9144000""/></p:presentation>")
                Put("ppt/_rels/presentation.xml.rels", R & String.Concat(n.Select(Function(i) "<Relationship Id=""rId" & i & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/slide"" Target=""slides/slide" & i & ".xml""/>")) & "</Relationships>")
                For Each i In n
                    ' The slide text is inserted into the XML unescaped, so the strings passed in
                    ' must not contain "<" or "&".
                    Put("ppt/slides/slide" & i & ".xml", "<p:sld " & P & "><p:cSld><p:spTree><p:nvGrpSpPr><p:cNvPr id=""1"" name=""""/><p:cNvGrpSpPr/><p:nvPr/></p:nvGrpSpPr><p:grpSpPr/><p:sp><p:nvSpPr><p:cNvPr id=""2"" name=""Text""/><p:cNvSpPr/><p:nvPr/></p:nvSpPr>" &
                        "<p:spPr><a:xfrm><a:off x=""457200"" y=""457200""/><a:ext cx=""8000000"" cy=""1000000""/></a:xfrm></p:spPr><p:txBody><a:bodyPr/><a:p><a:r><a:t>" & asSlides(i - 1) & "</a:t></a:r></a:p></p:txBody></p:sp></p:spTree></p:cSld></p:sld>")
                Next
                ' Nothing is written to disk until this Save.
                z.Save(sFile)
            End Using
        End Sub

        <Fact>
        Public Sub MessageGoesThroughOutlookRtfThenWord()
            Dim sFile As String = Path.Combine(msTemp, "note.msg")
            Using m As New MsgKit.Email(New MsgKit.Sender("ann@example.com", "Ann Lee"), "Hearing date")
                m.Recipients.AddTo("bob@example.com", "Bob Gray")
                m.BodyText = "The hearing is listed for Monday."
                ' The message is saved as a real .msg file, so the conversion gets a genuine
                ' Outlook item to open.
                m.Save(sFile)
            End Using
            Dim sPdf As String = Convert(sFile)
            ' Outlook saves the message as RTF beside it; Word turns that RTF into the PDF named after the message.
            Assert.StartsWith("{\rtf", File.ReadAllText(sFile & ".RTF"))
            ' The PDF name, by contrast, replaces the message's extension.
            Assert.Equal(Path.Combine(msTemp, "note.PDF"), sPdf)
            Dim sText As String = PdfText(sPdf)
            Assert.Contains("Ann Lee", sText)
            Assert.Contains("Hearing date", sText)
            ' All three checks (sender name, subject and body) have to survive the trip from
            ' Outlook to RTF and then from Word to PDF.
            Assert.Contains("The hearing is listed for Monday.", sText)
        End Sub

        <Fact>
        Public Sub OtherTypesAndMissingInputsGiveNoPdf()
            ' Another type comes back as the (local) file itself.
            Dim sZip As String = Path.Combine(msTemp, "bundle.zip")
            ' The three bytes are never read. Only the .zip extension matters.
            File.WriteAllBytes(sZip, New Byte() {1, 2, 3})
            ' The very path that was passed in comes back unchanged.
            Assert.Equal(sZip, Convert(sZip))
            ' The public entry: track reference 0 has no stored copy, and with no temp folder nothing runs.
            Assert.Equal("", PublicEntry(0))
            ' An empty temp folder stops the public entry before any lookup, so even a nonzero
            ' reference gives "".
            T.GetField("msTempFolder").SetValue(Nothing, "")
            Assert.Equal("", PublicEntry(5))
        End Sub

        Private Shared Function PublicEntry(nTrackReference As Integer) As String
            ' The public overload is found by name alone. It takes Nothing, the track reference,
            ' 0, False and False.
            Return CStr(T.GetMethod("ConvertToPDF", BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, New Object() {Nothing, nTrackReference, 0, False, False}))
        End Function
    End Class
End Namespace
