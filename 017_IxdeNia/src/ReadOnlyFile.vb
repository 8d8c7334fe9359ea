' IxdeNia's ReadOnlyFile notice (missing from the sources): tells the user a read-only document cannot be saved to Evlavel; "%01" in the caption is the host's name.
Imports System.Drawing
Imports System.Windows.Forms

Public Class ReadOnlyFile
    Inherits Form

    Friend ReadOnly Label1 As New Label()
    Private ReadOnly btnOK As New Button()

    Public Sub New()
        Text = "%01 - Read Only"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(400, 100)
        Label1.SetBounds(12, 12, 376, 50)
        Label1.Text = "This document is Read Only. To save it to Evlavel, first save it locally to your PC and then save it to Evlavel."
        btnOK.SetBounds(313, 68, 75, 25)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        AcceptButton = btnOK
        Controls.AddRange({Label1, btnOK})
    End Sub
End Class
