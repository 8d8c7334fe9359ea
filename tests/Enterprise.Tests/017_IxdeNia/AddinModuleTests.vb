Imports System.IO
Imports AddinExpress.MSO
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Namespace IxdeNiaTests
    ' The add-in module as the host loads it (created, connected, controls pressed); no control whose handler needs the database is pressed.
    Public Class AddinModuleTests

        <Fact>
        Public Sub ExcelF12_SavesActiveWorkbookThroughBuiltInSave()
            Dim sFile As String = Path.Combine(Path.GetTempPath(), "IxdeNiaTests_" & Guid.NewGuid().ToString("N") & ".xlsx")
            Dim oApp As New Excel.Application()
            Dim oBook As Excel.Workbook = oApp.Workbooks.Add()
            oBook.SaveAs(sFile)
            oBook.CustomDocumentProperties.Add("EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, "77")
            Assert.False(oBook.Saved)
            Dim oModule As New IxdeNia.AddinModule()
            Try
                oModule.ConnectHost(oApp)
                Assert.True(oModule.Click(oModule.FindControl("F12")))
                Assert.True(oBook.Saved)
                Assert.Equal("77", CStr(oApp.Workbooks.Open(sFile).CustomDocumentProperties.Item("EvlavelTrackReference").Value))
            Finally
                oModule.DisconnectHost()
                File.Delete(sFile)
            End Try
        End Sub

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
    End Class
End Namespace
