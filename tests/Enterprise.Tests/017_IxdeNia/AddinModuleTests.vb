Imports System.IO
Imports AddinExpress.MSO
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word
Imports W = DocumentFormat.OpenXml.Wordprocessing

Namespace IxdeNiaTests
    ' The add-in module as the host loads it (created, connected, controls pressed); no control whose handler needs the database is pressed.
    Public Class AddinModuleTests

        <Fact>
        Public Sub Ribbons_HoldEachHostsDeclaredControls()
            Using oModule As New IxdeNia.AddinModule()
                Dim sWord As String = oModule.BuildRibbonXml(ADXRibbons.msrWordDocument)
                Dim sExcel As String = oModule.BuildRibbonXml(ADXRibbons.msrExcelWorkbook)
                For Each sId In {"btnWordSaveToCase", "btnWordInsertTrackRefAndVersion", "btnWordUpdateTags", "btnOpenFromCase"}
                    Assert.Contains("id=""" & sId & """", sWord)
                Next
                Assert.Contains("idMso=""FileSave""", sExcel)
                Assert.Contains("id=""btnExcelSaveAsPDF""", sExcel)
                Assert.DoesNotContain("btnWord", sExcel)
            End Using
        End Sub

        ' Update Tags on a document opened before the add-in connected (so its DocumentOpen handling, which reaches the database, does not run).
        <Fact>
        Public Sub UpdateTags_PlainQuotesInTags_FieldsUpToDate()
            Dim sDoc As String = Path.Combine(Path.GetTempPath(), "UpdateTags" & Guid.NewGuid().ToString("N") & ".docx")
            Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(sDoc, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                d.AddMainDocumentPart().Document = New W.Document(New W.Body(
                    New W.Paragraph(New W.Run(New W.Text("Run [sys:run(" & ChrW(&H201C) & "a.exe x" & ChrW(&H201D) & ", 1)] as ‘Fee’"))),
                    New W.Paragraph(New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}), New W.Run(New W.FieldCode(" DOCPROPERTY  Fee ")),
                                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}), New W.Run(New W.Text("OLDVALUE")), New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End}))))
                d.AddCustomFilePropertiesPart().Properties = New DocumentFormat.OpenXml.CustomProperties.Properties(New DocumentFormat.OpenXml.CustomProperties.CustomDocumentProperty(
                    New DocumentFormat.OpenXml.VariantTypes.VTInt32("7777")) With {.FormatId = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}", .PropertyId = 2, .Name = "Fee"})
            End Using
            Try
                Dim oWord As New Word.Application()
                oWord.Documents.Open(sDoc)
                Using oModule As New IxdeNia.AddinModule()
                    oModule.ConnectHost(oWord)
                    oModule.Click(oModule.FindControl("btnWordUpdateTags"))
                    oModule.DisconnectHost()
                End Using
                oWord.ActiveDocument.Save()
                Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(sDoc, False)
                    Dim oBody = d.MainDocumentPart.Document.Body
                    Assert.Equal("Run [sys:run(""a.exe x"", 1)] as ‘Fee’", oBody.Elements(Of W.Paragraph)().First().InnerText)
                    Assert.Contains("DOCPROPERTY", oBody.Descendants(Of W.FieldCode)().Single().Text)
                    Assert.Equal("7777", oBody.Elements(Of W.Paragraph)().Last().Descendants(Of W.Text)().Single().Text)
                End Using
            Finally
                File.Delete(sDoc)
            End Try
        End Sub
    End Class
End Namespace
