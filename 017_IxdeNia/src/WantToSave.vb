' IxdeNia's WantToSave prompt (missing from the sources): asks whether to save a changed Evlavel document before it closes; "%01" in the caption and label is filled by the caller.
Imports System.Drawing
Imports System.Windows.Forms

Public Class WantToSave
    Inherits Form

    Public Enum WantToSaveResult
        Save
        DoNotSave
        Cancel
    End Enum

    Friend WithEvents Label1 As New Label()
    Friend WithEvents btnSave As New Button()
    Friend WithEvents btnDoNotSave As New Button()
    Friend WithEvents btnCancel As New Button()
    Private meResult As WantToSaveResult = WantToSaveResult.Cancel

    Public Sub New()
        Text = "%01 - Evlavel"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 110)
        Label1.SetBounds(12, 12, 396, 50)
        Label1.Text = "Do you want to save the changes you made to %01 in Evlavel?"
        btnSave.SetBounds(171, 75, 75, 25) : btnSave.Text = "Save"
        btnDoNotSave.SetBounds(252, 75, 75, 25) : btnDoNotSave.Text = "Don't Save"
        btnCancel.SetBounds(333, 75, 75, 25) : btnCancel.Text = "Cancel"
        AcceptButton = btnSave
        CancelButton = btnCancel
        Controls.AddRange({Label1, btnSave, btnDoNotSave, btnCancel})
    End Sub

    ''' <summary>The button the user chose; closing the prompt any other way is Cancel.</summary>
    Public Function Result() As WantToSaveResult
        Return meResult
    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        meResult = WantToSaveResult.Save
        Close()
    End Sub

    Private Sub btnDoNotSave_Click(sender As Object, e As EventArgs) Handles btnDoNotSave.Click
        meResult = WantToSaveResult.DoNotSave
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        meResult = WantToSaveResult.Cancel
        Close()
    End Sub
End Class
