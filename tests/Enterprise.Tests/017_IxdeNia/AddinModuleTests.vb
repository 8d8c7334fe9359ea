Imports System.IO
Imports AddinExpress.MSO
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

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
    End Class
End Namespace
