Imports System.IO
Imports AddinExpress.MSO
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports S = DocumentFormat.OpenXml.Spreadsheet

Namespace IxdeNiaTests
    ' The add-in module as the host loads it (created, connected, controls pressed); no control whose handler needs the database is pressed.
    Public Class AddinModuleTests

        <Fact>
        Public Sub Ribbons_HoldEachHostsDeclaredControls()
            ' Using disposes the module even when an assertion inside fails.
            Using oModule As New IxdeNia.AddinModule()
                Dim sWord As String = oModule.BuildRibbonXml(ADXRibbons.msrWordDocument)
                Dim sExcel As String = oModule.BuildRibbonXml(ADXRibbons.msrExcelWorkbook)
                ' Each id is matched with its surrounding quotes, so an id that merely starts with
                ' the same text would not pass.
                For Each sId In {"btnWordSaveToCase", "btnWordInsertTrackRefAndVersion", "btnWordUpdateTags", "btnOpenFromCase"}
                    Assert.Contains("id=""" & sId & """", sWord)
                Next
                ' Excel's ribbon includes the built-in FileSave command, referred to by idMso
                ' rather than by a control of its own.
                Assert.Contains("idMso=""FileSave""", sExcel)
                Assert.Contains("id=""btnExcelSaveAsPDF""", sExcel)
                ' No control whose id starts with "btnWord" may appear in the Excel ribbon.
                Assert.DoesNotContain("btnWord", sExcel)
            End Using
        End Sub

        ' Update Tags on a document opened before the add-in connected (so its DocumentOpen handling, which reaches the database, does not run).
        <Fact>
        Public Sub UpdateTags_PlainQuotesInTags_FieldsUpToDate()
            ' A GUID in the file name keeps parallel or repeated runs from opening each other's
            ' document.
            Dim sDoc As String = Path.Combine(Path.GetTempPath(), "UpdateTags" & Guid.NewGuid().ToString("N") & ".docx")
            Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Create(sDoc, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                ' The first paragraph holds a tag whose argument is wrapped in curly double quotes
                ' (U+201C, U+201D), followed by curly single quotes outside the tag. The second
                ' paragraph is a DOCPROPERTY field whose stored result is the stale "OLDVALUE".
                d.AddMainDocumentPart().Document = New W.Document(New W.Body(
                    New W.Paragraph(New W.Run(New W.Text("Run [sys:run(" & ChrW(&H201C) & "a.exe x" & ChrW(&H201D) & ", 1)] as ‘Fee’"))),
                    New W.Paragraph(New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}), New W.Run(New W.FieldCode(" DOCPROPERTY  Fee ")),
                                    New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}), New W.Run(New W.Text("OLDVALUE")), New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End}))))
                ' The custom property Fee holds 7777. This is the value the field should show once
                ' it is updated.
                d.AddCustomFilePropertiesPart().Properties = New DocumentFormat.OpenXml.CustomProperties.Properties(New DocumentFormat.OpenXml.CustomProperties.CustomDocumentProperty(
                    New DocumentFormat.OpenXml.VariantTypes.VTInt32("7777")) With {.FormatId = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}", .PropertyId = 2, .Name = "Fee"})
            End Using
            Try
                Dim oWord As New Word.Application()
                ' The document is opened before ConnectHost, so the add-in's DocumentOpen handling
                ' never sees it.
                oWord.Documents.Open(sDoc)
                Using oModule As New IxdeNia.AddinModule()
                    ' The order matters: the module has to be connected to the host before
                    ' FindControl and Click can act on Word's active document, and it is
                    ' disconnected before it is disposed.
                    oModule.ConnectHost(oWord)
                    oModule.Click(oModule.FindControl("btnWordUpdateTags"))
                    oModule.DisconnectHost()
                End Using
                ' The document is saved so that the changes reach the package that the Open XML
                ' reader checks next.
                oWord.ActiveDocument.Save()
                Using d = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(sDoc, False)
                    Dim oBody = d.MainDocumentPart.Document.Body
                    ' Inside the tag the curly double quotes have become straight ones, while the
                    ' curly single quotes outside the tag are left alone.
                    Assert.Equal("Run [sys:run(""a.exe x"", 1)] as ‘Fee’", oBody.Elements(Of W.Paragraph)().First().InnerText)
                    ' The field code is still present, so updating refreshes the field's result
                    ' without turning the field into plain text.
                    Assert.Contains("DOCPROPERTY", oBody.Descendants(Of W.FieldCode)().Single().Text)
                    ' The field result now shows the property value 7777 in place of "OLDVALUE".
                    Assert.Equal("7777", oBody.Elements(Of W.Paragraph)().Last().Descendants(Of W.Text)().Single().Text)
                End Using
            Finally
                File.Delete(sDoc)
            End Try
        End Sub
        ' Autosave compares GetHash of each save with the last one and uploads only on a change; a changed number leaves the shared strings as they were.
        <Fact>
        Public Sub GetHash_WorkbookNumberChanged_HashChanges()
            Dim sBook As String = Path.Combine(Path.GetTempPath(), "Hash" & Guid.NewGuid().ToString("N") & ".xlsx")
            ' GetHash is a private Shared method, so it is reached through reflection and returns
            ' a Byte array.
            Dim oGetHash = GetType(IxdeNia.AddinModule).GetMethod("GetHash", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            Try
                WriteWorkbook(sBook, "1")
                Dim bFirst = CType(oGetHash.Invoke(Nothing, {sBook}), Byte())
                ' Only cell B1 differs between the two writes, so the hash must cover the
                ' worksheet itself and not just the shared strings.
                WriteWorkbook(sBook, "2")
                Dim bSecond = CType(oGetHash.Invoke(Nothing, {sBook}), Byte())
                Assert.NotEmpty(bFirst)
                ' Assert.NotEqual compares the two arrays by content, not by reference.
                Assert.NotEqual(bFirst, bSecond)
            Finally
                File.Delete(sBook)
            End Try
        End Sub

        ' Saving "<name>.docx" to the case clears its recovery backups (name, 14-digit stamp, extension); "<name>2.docx"'s stay.
        <Fact>
        Public Sub ClearBackupRecovery_OtherDocumentNameStartsAlike_ItsBackupKept()
            Dim sFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "RecoveryBackup")
            Dim sName As String = "Rec" & Guid.NewGuid().ToString("N")
            ' The own backup is the name followed by a 14-digit stamp. The other file is the same
            ' name with "2" in front of its 14 digits, i.e. 15 digits. A plain prefix match on the
            ' name would wrongly catch both.
            Dim sOwn As String = Path.Combine(sFolder, sName & "20240101120000.docx")
            Dim sOther As String = Path.Combine(sFolder, sName & "220240101120000.docx")
            Directory.CreateDirectory(sFolder)
            File.WriteAllText(sOwn, "own")
            File.WriteAllText(sOther, "other")
            Try
                ' The document path is in the temp folder, not the recovery folder, and the file
                ' does not exist. Only its file name is used to find the backups.
                GetType(IxdeNia.AddinModule).GetMethod("ClearBackupRecovery", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Path.Combine(Path.GetTempPath(), sName & ".docx")})
                Assert.False(File.Exists(sOwn))
                Assert.True(File.Exists(sOther))
            Finally
                ' File.Delete does not throw when the file is already gone, so this cleanup is
                ' fine whichever way the assertions went.
                File.Delete(sOwn)
                File.Delete(sOther)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a one-sheet workbook. A1 refers to shared string 0 ("Fee") and B1 holds the given
        ''' number. SpreadsheetDocument.Create replaces an existing file, so the second call
        ''' rewrites the same path.
        ''' </summary>
        Private Shared Sub WriteWorkbook(sFile As String, sNumber As String)
            Using d = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(sFile, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
                Dim oBook = d.AddWorkbookPart()
                oBook.Workbook = New S.Workbook()
                Dim oSheet = oBook.AddNewPart(Of DocumentFormat.OpenXml.Packaging.WorksheetPart)()
                oSheet.Worksheet = New S.Worksheet(New S.SheetData(New S.Row(
                    New S.Cell(New S.CellValue("0")) With {.CellReference = "A1", .DataType = S.CellValues.SharedString},
                    New S.Cell(New S.CellValue(sNumber)) With {.CellReference = "B1"}) With {.RowIndex = 1UI}))
                ' The shared string table is the same on every call, so the only difference
                ' between two workbooks is B1's value.
                oBook.AddNewPart(Of DocumentFormat.OpenXml.Packaging.SharedStringTablePart)().SharedStringTable = New S.SharedStringTable(New S.SharedStringItem(New S.Text("Fee")))
                ' The sheet entry points at the worksheet part through its relationship id.
                ' Without it the workbook would list no sheets.
                oBook.Workbook.AppendChild(New S.Sheets(New S.Sheet With {.Id = oBook.GetIdOfPart(oSheet), .SheetId = 1UI, .Name = "Sheet1"}))
            End Using
        End Sub
    End Class
End Namespace
