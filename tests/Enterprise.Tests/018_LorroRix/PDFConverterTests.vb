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
        Private Shared ReadOnly T As Type = GetType(LorroRix.CaseAttachment).Assembly.GetType("LorroRix.PDFConverter")
        Private ReadOnly msDir As String = Path.Combine(Path.GetTempPath, "LorroRixPdf_" & Guid.NewGuid.ToString("N"))
        Private ReadOnly msTemp As String = Path.Combine(msDir, "temp")

        Public Sub New()
            ' Folder security off (as the settings screen does), so no file check looks its settings up in the database.
            GarlaZo.NetworkSecurity.UseClientDocumentFolderSecurity = False
            GarlaZo.NetworkSecurity.UsePrecedentsFolderSecurity = False
            Directory.CreateDirectory(msTemp)
            T.GetField("msTempFolder").SetValue(Nothing, msTemp)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            T.GetField("msTempFolder").SetValue(Nothing, Nothing)
            Directory.Delete(msDir, True)
        End Sub

        Private Shared Function Convert(sFile As String) As String
            Dim m As MethodInfo = T.GetMethod("ConvertToPDF", BindingFlags.NonPublic Or BindingFlags.Static, Nothing,
                                              {GetType(String), GetType(String), GetType(Boolean), GetType(Boolean).MakeByRefType()}, Nothing)
            Return CStr(m.Invoke(Nothing, New Object() {sFile, Path.GetExtension(sFile), False, False}))
        End Function

        Private Shared Function PdfText(sPdf As String) As String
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
            Assert.Equal(".pdf", Path.GetExtension(sPdf).ToLower)
            Assert.Contains("Please find enclosed", PdfText(sPdf))
        End Sub

        <Fact>
        Public Sub WorkbookOutsideTempFolderIsCopiedInThenConverted()
            Dim sFile As String = Path.Combine(msDir, "figures.csv")
            File.WriteAllText(sFile, "Item,Amount" & vbCrLf & "Fees,1200")
            Dim sPdf As String = Convert(sFile)
            Assert.True(File.Exists(Path.Combine(msTemp, "figures.csv")))
            Assert.Equal(msTemp, Path.GetDirectoryName(sPdf))
            Assert.Contains("1200", PdfText(sPdf))
        End Sub

        <Fact>
        Public Sub PresentationIsExportedByPowerPointNextToTheFile()
            Dim sFile As String = Path.Combine(msTemp, "deck.pptx")
            File.WriteAllText(sFile, "slides")
            Dim sPdf As String = Convert(sFile)
            Assert.Equal(Path.Combine(msTemp, "deck.PDF"), sPdf)
            Assert.Contains("deck.pptx", PdfText(sPdf))
        End Sub

        <Fact>
        Public Sub MessageGoesThroughOutlookRtfThenWord()
            Dim sFile As String = Path.Combine(msTemp, "note.msg")
            File.WriteAllText(sFile, "From: ann@example.com" & vbCrLf & "Subject: Hearing date" & vbCrLf & vbCrLf & "The hearing is listed for Monday.")
            Dim sPdf As String = Convert(sFile)
            ' Outlook saves the message as RTF beside it; Word turns that RTF into the PDF named after the message.
            Assert.Contains("listed for Monday", File.ReadAllText(sFile & ".RTF"))
            Assert.Equal(Path.Combine(msTemp, "note.PDF"), sPdf)
            Assert.Contains("note.msg.RTF", PdfText(sPdf))
        End Sub

        <Fact>
        Public Sub OtherTypesAndMissingInputsGiveNoPdf()
            ' Another type comes back as the (local) file itself.
            Dim sZip As String = Path.Combine(msTemp, "bundle.zip")
            File.WriteAllBytes(sZip, New Byte() {1, 2, 3})
            Assert.Equal(sZip, Convert(sZip))
            ' The public entry: track reference 0 has no stored copy, and with no temp folder nothing runs.
            Assert.Equal("", PublicEntry(0))
            T.GetField("msTempFolder").SetValue(Nothing, "")
            Assert.Equal("", PublicEntry(5))
        End Sub

        Private Shared Function PublicEntry(nTrackReference As Integer) As String
            Return CStr(T.GetMethod("ConvertToPDF", BindingFlags.Public Or BindingFlags.Static).Invoke(Nothing, New Object() {Nothing, nTrackReference, 0, False, False}))
        End Function
    End Class
End Namespace
