Imports LorroRix
Imports Xunit

Namespace DalvaNiaTests
    ' 010's own classes that hold no WPF type: the Find in Case list and the checking dialog (Windows Forms,
    ' under Xvfb), OutlookCode's reading of item properties and the temp folder clean-up.
    Public Class DalvaNiaTests

        <Fact>
        Public Sub CaseSearchForm_ListsEveryCaseTheMailIsIn()
            Dim oCases As New List(Of AssignedMatter) From {
                New AssignedMatter With {.MatterCode = "C-1", .ClientName = "Acme", .MatterDescription = "Lease", .Subject = "RE: Lease", .ActionID = 11},
                New AssignedMatter With {.MatterCode = "C-2", .ClientName = "Birch", .MatterDescription = "Sale", .Subject = "FW: Sale", .ActionID = 12}}
            Using oForm As New DalvaNia.CaseSearchForm()
                oForm.vCaseData = oCases
                oForm.Show()
                ' One row is listed for each matter handed to vCaseData.
                Assert.Equal(2, oForm.lvCases.Items.Count)
                ' The columns run code, client, description, subject; ActionID is not shown.
                Assert.Equal({"C-2", "Birch", "Sale", "FW: Sale"}, oForm.lvCases.Items(1).SubItems.Cast(Of System.Windows.Forms.ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray())
                ' Before any row is picked, SelectedMatter gives the first case; once row 1 is
                ' selected it gives that case's object itself.
                Assert.Same(oCases(0), oForm.SelectedMatter)
                oForm.lvCases.Items(1).Selected = True
                Assert.Same(oCases(1), oForm.SelectedMatter)
            End Using
        End Sub

        <Fact>
        Public Sub GetRDOProp_ReturnsTheValueOfAPropertyThatIsThere()
            Dim oProps As New Microsoft.Office.Interop.Outlook.UserProperties()
            oProps.Add("CaseReference", Microsoft.Office.Interop.Outlook.OlUserPropertyType.olText).Value = "C-1"
            Assert.Equal("C-1", DalvaNia.BL.OutlookCode.GetRDOProp(oProps, "CaseReference"))
        End Sub

        <Fact>
        Public Sub ClearFolder_WithAnAgeLimit_KeepsASubfolderThatHoldsARecentFile()
            Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "ClearFolder" & Guid.NewGuid().ToString("N"))
            Dim sOld As String = IO.Path.Combine(sRoot, "old.txt")
            Dim sRecent As String = IO.Path.Combine(sRoot, "sub", "recent.txt")
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sRecent))
            IO.File.WriteAllText(sOld, "old")
            ' old.txt is dated three hours back, while recent.txt keeps the current time, so only
            ' old.txt is older than the age limit of 2 passed below.
            IO.File.SetLastWriteTime(sOld, Date.Now.AddHours(-3))
            IO.File.WriteAllText(sRecent, "recent")
            Try
                DalvaNia.Globals.ClearFolder(sRoot, True, 2)
                Assert.False(IO.File.Exists(sOld))
                ' The subfolder "sub" and its recent file survive, because the age limit spares
                ' it.
                Assert.True(IO.File.Exists(sRecent))
            Finally
                If IO.Directory.Exists(sRoot) Then IO.Directory.Delete(sRoot, True)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the Windows Forms message loop for the given time, so posted messages such as
        ''' activation and the work queued behind it are handled, sleeping 10 ms between passes.
        ''' </summary>
        Private Shared Sub PumpFor(nMilliseconds As Integer)
            Dim dtUntil As Date = Date.Now.AddMilliseconds(nMilliseconds)
            Do While Date.Now < dtUntil
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Loop
        End Sub

        ''' <summary>
        ''' Exposes the protected OnActivated so the test can raise activation without a real change
        ''' of focus.
        ''' </summary>
        Private Class ReactivatedCheckingItems
            Inherits DalvaNia.CheckingItems
            Public Sub Reactivate()
                OnActivated(EventArgs.Empty)
            End Sub
        End Class

        <Fact>
        Public Sub CheckingItems_ActivatedAgainWhileTheCheckRuns_ChecksOnce()
            Dim nChecks As Integer = 0
            Using oForm As New ReactivatedCheckingItems()
                AddHandler oForm.CheckItemsNow,
                    Sub()
                        nChecks += 1
                        ' The check shows a dialog; when it closes, the form is activated again.
                        If nChecks = 1 Then oForm.Reactivate()
                        ' Keeps the first check running while the re-activation raised just above
                        ' is processed; a second check would start here if the form did not guard
                        ' against it.
                        PumpFor(300)
                    End Sub
                oForm.Show()
                oForm.Reactivate()
                ' Gives any second check time to start before the count is read.
                PumpFor(500)
            End Using
            Assert.Equal(1, nChecks)
        End Sub
    End Class
End Namespace
