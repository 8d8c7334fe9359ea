Imports KHCaseDocs
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word

Namespace KHCaseDocsTests
    ' CaseDoc against the Word/Excel/PowerPoint stand-ins; only paths that need no database (OLE DB) are run.
    Public Class CaseDocTests

        ''' <summary>
        ''' The document starts with "Dear Sir, ", and each property is stamped only when its
        ''' argument is not Nothing, which lets tests build a document without a track reference or
        ''' version.
        ''' </summary>
        Private Shared Function WordWithCaseDocument(sTrackReference As String, sVersion As String) As Word.Application
            Dim oApp As New Word.Application()
            Dim oDoc As Word.Document = oApp.Documents.Add()
            oDoc.Content.Text = "Dear Sir, "
            If sTrackReference IsNot Nothing Then oDoc.CustomDocumentProperties.Add(CaseDoc.TrackReferenceProperty, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sTrackReference)
            If sVersion IsNot Nothing Then oDoc.CustomDocumentProperties.Add(CaseDoc.VersionProperty, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sVersion)
            Return oApp
        End Function

        <Fact>
        Public Sub InsertTrackRefAndVersion_TypesReferenceAtSelection()
            Dim oCase As New CaseDoc With {.moWordApp = WordWithCaseDocument("1234", "3")}
            ' The expected text shows the reference typed after the existing content, as track
            ' reference, slash, version.
            Assert.True(oCase.DocumentVersionInfo(True))
            Assert.True(oCase.UpdateDocFields(False, True))
            Assert.Equal("Dear Sir, 1234/3", oCase.moWordApp.ActiveDocument.Content.Text)
            ' Without the version and with no version property stamped, version 1 is not typed.
            Assert.True(oCase.DocumentVersionInfo(False))
            oCase.UpdateDocFields(False, True)
            ' The second insertion adds only "1234" after the first one, so the document ends
            ' "1234/31234".
            Assert.EndsWith("1234/31234", oCase.moWordApp.ActiveDocument.Content.Text)
        End Sub

        <Fact>
        Public Sub UpdateDocFields_OnlyInWord()
            Dim oCase As New CaseDoc With {.moExcelApp = New Microsoft.Office.Interop.Excel.Application()}
            ' Only an Excel application is set, so the update is refused.
            Assert.False(oCase.UpdateDocFields(False, True))
        End Sub

        <Fact>
        Public Sub FindInCase_PowerPointUnsupported_NeedsDocumentThenLogon()
            ' The logon handler is shared state, so it is saved here and restored in Finally,
            ' keeping it from leaking into other tests.
            Dim sHandler As String = ComponentLogon.LogonHandler.sHandler
            Try
                ComponentLogon.LogonHandler.sHandler = ""
                ' These checks run in order: an unsupported application is reported first, then a
                ' missing active document, then a missing logon.
                Assert.Equal(CaseDoc.FindInCaseReturnCodes.ApplicationNotSupported, New CaseDoc With {.moPowerPointApp = New Microsoft.Office.Interop.PowerPoint.Application()}.FindInCase())
                Assert.Equal(CaseDoc.FindInCaseReturnCodes.NoActiveDocument, New CaseDoc With {.moWordApp = New Word.Application()}.FindInCase())
                ' A document without a track reference is still looked up (by its path), so only the logon stops it here.
                Assert.Equal(CaseDoc.FindInCaseReturnCodes.NotLoggedIn, New CaseDoc With {.moWordApp = WordWithCaseDocument(Nothing, Nothing)}.FindInCase())
            Finally
                ComponentLogon.LogonHandler.sHandler = sHandler
            End Try
        End Sub

        <Fact>
        Public Sub SaveToCase_NeedsLogonThenDocument()
            Dim sHandler As String = ComponentLogon.LogonHandler.sHandler
            Try
                Dim nTrackReference As Integer = 0
                ComponentLogon.LogonHandler.sHandler = ""
                ' An empty handler gives 1 even for a fully stamped document, so the logon is
                ' checked before the document.
                Assert.Equal(1, New CaseDoc With {.moWordApp = WordWithCaseDocument("1234", "1")}.SaveToCase(False, nTrackReference))
                ComponentLogon.LogonHandler.sHandler = "ABC"
                ' Once a handler is set, a Word application with no document yields -3999.
                Assert.Equal(-3999, New CaseDoc With {.moWordApp = New Word.Application()}.SaveToCase(False, nTrackReference))
                Assert.False(New CaseDoc With {.moWordApp = WordWithCaseDocument(Nothing, Nothing)}.SaveDocument(nTrackReference, ""))
                ' A failed save leaves the track reference at 0.
                Assert.Equal(0, nTrackReference)
            Finally
                ComponentLogon.LogonHandler.sHandler = sHandler
            End Try
        End Sub

        ''' <summary>
        ''' Both "\" and "/" folders are dropped, and "_V" or "_v" followed by digits is removed
        ''' before the extension. "_Version", a bare "_V", and a name that is only "_V2" stay
        ''' unchanged.
        ''' </summary>
        <Theory>
        <InlineData("\\srv\Docs\Brief_V3.docx", "Brief.docx")>
        <InlineData("C:\Temp\Brief_v12.xlsx", "Brief.xlsx")>
        <InlineData("/tmp/Plan_Version.docx", "Plan_Version.docx")>
        <InlineData("Minutes_V.docx", "Minutes_V.docx")>
        <InlineData("_V2.docx", "_V2.docx")>
        Public Sub GetUnversionedFilename_DropsFolderAndVersionSuffix(sPath As String, sExpected As String)
            Assert.Equal(sExpected, CaseDoc.GetUnversionedFilename(sPath))
        End Sub
    End Class
End Namespace
