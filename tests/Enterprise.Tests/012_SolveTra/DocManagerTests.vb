Imports System.IO
Imports GarlaZo
Imports SolveTra
Imports Xunit

Namespace SolveTraTests
    ' DocManager.ConvertDocument as TelleVia calls it, on packages made here. Only the paths that
    ' need no Word or Excel run: unknown types, missing files and files already stamped by a
    ' conversion. Folder security is off, so NetworkSecurity looks up no settings in the database.
    Public Class DocManagerTests
        Implements IDisposable
        Private ReadOnly msDir As String = Path.Combine(Path.GetTempPath(), "SolveTraTests", Guid.NewGuid().ToString("N"))
        Private Shared ReadOnly mdtStamp As New Date(2024, 1, 2, 3, 4, 5)

        Public Sub New()
            NetworkSecurity.UseClientDocumentFolderSecurity = False
            NetworkSecurity.UsePrecedentsFolderSecurity = False
            Directory.CreateDirectory(msDir)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(msDir, True)
        End Sub

        ' A package holding evlavel.xml stamped mdtStamp, with the file's write time set to match.
        Private Function MakeStamped(sName As String, Optional dtStamp As Date = Nothing) As String
            If dtStamp = Nothing Then dtStamp = mdtStamp
            Dim sFile As String = Path.Combine(msDir, sName)
            Using z As New LanneVan.ZipFile(sFile)
                z.UpdateEntry("[Content_Types].xml", Text.Encoding.UTF8.GetBytes("<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""/>"))
                z.UpdateEntry("evlavel.xml", Text.Encoding.UTF8.GetBytes("<evlavel lastevlavelsave=""" & dtStamp.ToString("yyyyMMddHHmmssfff") & """/>"))
                z.Save(sFile)
            End Using
            File.SetLastWriteTime(sFile, dtStamp)
            Return sFile
        End Function

        ' TelleVia's re-save of a precedent in place (empty target): nothing to do for a stamped .docx.
        <Fact>
        Public Sub StampedDocxInPlaceIsAlreadyConverted()
            Dim sDoc As String = MakeStamped("Letter.docx")
            Dim r As DocManagerResult = DocManager.ConvertDocument(sDoc, String.Empty)
            Assert.Null(r.DocManagerException)
            Assert.Equal(DocManagerResult.ExceptionCode.NoException, r.DocManagerExceptionCode)
            Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, r.DocManagerAdditionalOutputCode)
            Assert.Equal(mdtStamp, File.GetLastWriteTime(sDoc))
        End Sub

        ' A stamp two seconds before the file time still counts, also across a minute boundary.
        <Theory>
        <InlineData(False)>
        <InlineData(True)>
        Public Sub StampTwoSecondsOffAcrossMinuteIsAlreadyConverted(bFixEvlavelXML As Boolean)
            Dim dtStamp As New Date(2024, 1, 2, 3, 4, 59)
            Dim sDoc As String = MakeStamped("Letter.docx", dtStamp)
            File.SetLastWriteTime(sDoc, dtStamp.AddSeconds(2))
            Dim r As DocManagerResult = DocManager.ConvertDocument(sDoc, String.Empty, False, bFixEvlavelXML, False)
            Assert.Null(r.DocManagerException)
            Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, r.DocManagerAdditionalOutputCode)
        End Sub

        ' A .docx with no custom properties, whose body holds the track reference placeholder and a
        ' DOCPROPERTY field with an empty result.
        Private Function MakePropertiesDocx() As String
            Dim sDoc As String = Path.Combine(msDir, "Props.docx")
            Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(sDoc, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                d.AddMainDocumentPart().Document = New DocumentFormat.OpenXml.Wordprocessing.Document(New DocumentFormat.OpenXml.Wordprocessing.Body(
                    New DocumentFormat.OpenXml.Wordprocessing.Paragraph(New DocumentFormat.OpenXml.Wordprocessing.Run(New DocumentFormat.OpenXml.Wordprocessing.Text("Ref [DIA:TrackReference]"))),
                    New DocumentFormat.OpenXml.Wordprocessing.Paragraph(
                        New DocumentFormat.OpenXml.Wordprocessing.Run(New DocumentFormat.OpenXml.Wordprocessing.FieldChar() With {.FieldCharType = DocumentFormat.OpenXml.Wordprocessing.FieldCharValues.Begin}),
                        New DocumentFormat.OpenXml.Wordprocessing.Run(New DocumentFormat.OpenXml.Wordprocessing.FieldCode(" DOCPROPERTY EvlavelSiteID ")),
                        New DocumentFormat.OpenXml.Wordprocessing.Run(New DocumentFormat.OpenXml.Wordprocessing.FieldChar() With {.FieldCharType = DocumentFormat.OpenXml.Wordprocessing.FieldCharValues.Separate}),
                        New DocumentFormat.OpenXml.Wordprocessing.Run(),
                        New DocumentFormat.OpenXml.Wordprocessing.Run(New DocumentFormat.OpenXml.Wordprocessing.FieldChar() With {.FieldCharType = DocumentFormat.OpenXml.Wordprocessing.FieldCharValues.End}))))
            End Using
            Return sDoc
        End Function

        ' The properties land where Word reads them, and a track reference with "&" goes into the body as text.
        <Fact>
        Public Sub DocumentPropertiesAreAddedAndTrackReferenceIsText()
            Dim sDoc As String = MakePropertiesDocx()
            Dim r As DocManagerResult = DocManager.SetEvlavelDocumentProperties(sDoc, "12", "A&B", "M1", "3", "Letter")
            Assert.Null(r.DocManagerException)
            Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(sDoc, False)
                Assert.Contains("Ref A&B", d.MainDocumentPart.Document.Body.InnerText)
                Assert.Contains("<vt:lpwstr>A&amp;B</vt:lpwstr>", d.CustomFilePropertiesPart.Properties.OuterXml)
            End Using
        End Sub

        ' Into another folder (created on the way) the .docx is copied, keeping its write time.
        <Fact>
        Public Sub StampedDocxIsCopiedToNewTarget()
            Dim sDoc As String = MakeStamped("Letter.docx")
            Dim sTarget As String = Path.Combine(msDir, "out")
            Dim r As DocManagerResult = DocManager.ConvertDocument(sDoc, sTarget, False, False, False)
            Assert.Equal(DocManagerResult.ExceptionCode.NoException, r.DocManagerExceptionCode)
            Assert.Equal(DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation, r.DocManagerAdditionalOutputCode)
            Assert.Equal(Path.Combine(sTarget, "Letter.docx"), r.Output)
            Assert.Equal(File.ReadAllBytes(sDoc), File.ReadAllBytes(r.Output))
            Assert.Equal(mdtStamp, File.GetLastWriteTime(r.Output))
        End Sub

        ' The spreadsheet branch copies too, but reports Info and leaves Output empty.
        <Fact>
        Public Sub StampedXlsxIsCopiedToNewTarget()
            Dim sTarget As String = Path.Combine(msDir, "out")
            Dim r As DocManagerResult = DocManager.ConvertDocument(MakeStamped("Sheet.xlsx"), sTarget)
            Assert.Equal(DocManagerResult.ExceptionCode.NoException, r.DocManagerExceptionCode)
            Assert.Equal(DocManagerResult.AdditionalOutputCode.Info, r.DocManagerAdditionalOutputCode)
            Assert.True(File.Exists(Path.Combine(sTarget, "Sheet.xlsx")))
            Assert.Equal("", r.Output)
        End Sub

        ' A .docx with no stamp goes through Word: re-saved as .docx in the temp folder, stamped, and copied to the target.
        <Fact>
        Public Sub UnstampedDocxIsConvertedThroughWord()
            Dim sDoc As String = Path.Combine(msDir, "Memo.docx")
            Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(sDoc, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                d.AddMainDocumentPart().Document = New DocumentFormat.OpenXml.Wordprocessing.Document(New DocumentFormat.OpenXml.Wordprocessing.Body(
                    New DocumentFormat.OpenXml.Wordprocessing.Paragraph(New DocumentFormat.OpenXml.Wordprocessing.Run(New DocumentFormat.OpenXml.Wordprocessing.Text("Costs [estimate] attached")))))
            End Using
            Dim sTarget As String = Path.Combine(msDir, "out")
            Dim r As DocManagerResult = DocManager.ConvertDocument(sDoc, sTarget)
            Assert.Null(r.DocManagerException)
            Assert.Equal(DocManagerResult.AdditionalOutputCode.Info, r.DocManagerAdditionalOutputCode)
            Assert.Equal(Path.Combine(sTarget, "Memo.docx"), r.Output)
            Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(r.Output, False)
                Assert.Equal("Costs [estimate] attached", d.MainDocumentPart.Document.Body.InnerText)
            End Using
            ' Stamped now, so a second run finds it converted.
            Assert.Equal(DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully, DocManager.ConvertDocument(r.Output, String.Empty).DocManagerAdditionalOutputCode)
        End Sub

        ' TelleVia copies such files unchanged, so the code must say NoConverterForThisType.
        <Theory>
        <InlineData("Scan.pdf", "of type ""PDF""")>
        <InlineData("README", "It contains no extension")>
        Public Sub UnknownTypeHasNoConverter(sName As String, sInfo As String)
            Dim r As DocManagerResult = DocManager.ConvertDocument(Path.Combine(msDir, sName), String.Empty)
            Assert.Equal(DocManagerResult.ExceptionCode.NoConverterForThisType, r.DocManagerExceptionCode)
            Assert.Equal(DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo, r.DocManagerAdditionalOutputCode)
            Assert.Contains(sInfo, r.DocManagerAdditionalOutput)
        End Sub

        <Fact>
        Public Sub MissingOriginalIsFileAccessError()
            Dim r As DocManagerResult = DocManager.ConvertDocument(Path.Combine(msDir, "gone.rtf"), String.Empty)
            Assert.Equal(DocManagerResult.ExceptionCode.FileAccessError, r.DocManagerExceptionCode)
            Assert.IsType(Of FileNotFoundException)(r.DocManagerException)
            Assert.Equal("Check original file", r.CurrentAction)
        End Sub
    End Class
End Namespace
