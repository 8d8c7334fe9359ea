Imports LorroRix

''' <summary>
''' Find in Case (AddinModule.FindAndSelect): lists the cases a selected mail is filed in. Opening a row
''' (double-click or Open) takes the case diary of the framework to that entry.
''' </summary>
Public Class CaseSearchForm
    Inherits Form

    ''' <summary>
    ''' OnLoad reads this list once, so it must be set before the form is shown, and changes made
    ''' later do not appear in the rows. Nothing leaves the list empty.
    ''' </summary>
    Public Property vCaseData As List(Of AssignedMatter)

    ''' <summary>
    ''' With MultiSelect off, at most one row is selected, which is why SelectedMatter reads only
    ''' index 0. With HideSelection off, the chosen row stays highlighted while focus is on a
    ''' button.
    ''' </summary>
    Friend ReadOnly lvCases As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
    Friend ReadOnly btnOpen As New Button With {.Text = "Open", .Dock = DockStyle.Right, .Width = 90}
    Friend ReadOnly btnClose As New Button With {.Text = "Close", .Dock = DockStyle.Right, .Width = 90, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Find in Case"
        Width = 640
        Height = 300
        StartPosition = FormStartPosition.CenterScreen
        lvCases.Columns.Add("Case", 110)
        lvCases.Columns.Add("Client", 160)
        lvCases.Columns.Add("Description", 200)
        lvCases.Columns.Add("Subject", 150)
        Dim pnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        pnlButtons.Controls.Add(btnOpen)
        pnlButtons.Controls.Add(btnClose)
        ' Docking is worked out in reverse z-order, so the panel added second takes the bottom
        ' strip first and the list fills the rest. For the same reason, btnClose sits at the right
        ' edge and btnOpen sits to its left.
        Controls.Add(lvCases)
        Controls.Add(pnlButtons)
        CancelButton = btnClose
        ' A double-click and the Open button run the same handler, and with no row selected both
        ' do nothing.
        AddHandler lvCases.DoubleClick, AddressOf OpenSelected
        AddHandler btnOpen.Click, AddressOf OpenSelected
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        lvCases.Items.Clear()
        If vCaseData Is Nothing Then Exit Sub
        For Each oMatter As AssignedMatter In vCaseData
            Dim oRow As New ListViewItem(New String() {oMatter.MatterCode, oMatter.ClientName, oMatter.MatterDescription, oMatter.Subject})
            ' The entry is kept in Tag, so SelectedMatter returns it directly without matching row
            ' text.
            oRow.Tag = oMatter
            lvCases.Items.Add(oRow)
        Next
        ' Selecting the first row lets Open work at once: with three cases listed, Open opens the
        ' first without any click.
        If lvCases.Items.Count > 0 Then lvCases.Items(0).Selected = True
    End Sub

    ''' <summary>The entry of the selected row, or Nothing.</summary>
    Friend ReadOnly Property SelectedMatter As AssignedMatter
        Get
            If lvCases.SelectedItems.Count = 0 Then Return Nothing
            Return CType(lvCases.SelectedItems(0).Tag, AssignedMatter)
        End Get
    End Property

    Private Sub OpenSelected(sender As Object, e As EventArgs)
        Dim oMatter As AssignedMatter = SelectedMatter
        If oMatter Is Nothing Then Exit Sub
        ' The diary is opened by ActionID, not by case code. The form stays open, so several rows
        ' can be opened in turn.
        Globals.OpenFrameworkDiaryID(oMatter.ActionID)
    End Sub

    ''' <summary>Shows the list modally on the calling (STA) thread.</summary>
    Public Sub ShowWindow()
        ' ShowDialog blocks until Close or Escape, and its result is not read.
        ShowDialog()
    End Sub
End Class
