' KHCaseDocs.frmAbout: the add-in's About box: product, version and the Office host it runs in.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A fixed-size, non-resizable About dialog built entirely in code. It shows the product name, the
''' version, and the name and version of the Office host.
''' </summary>
Public Class frmAbout
    Inherits Form

    Friend ReadOnly lblInfo As New Label()
    Private ReadOnly btnOK As New Button()

    Public Sub New(oHost As Object, sProduct As String, sVersion As String)
        Dim sHost As String = "Office"
        Try
            ' oHost is late-bound, so Name and Version are looked up at run time. If either lookup
            ' throws, including when oHost is Nothing, the label keeps saying "Office".
            sHost = CStr(oHost.Name) & " " & CStr(oHost.Version)
        Catch
        End Try
        Text = "About " & sProduct
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 130)
        lblInfo.SetBounds(12, 12, 336, 70)
        lblInfo.Text = sProduct & vbCrLf & "Version " & sVersion & vbCrLf & "Running in " & sHost
        btnOK.SetBounds(273, 95, 75, 25)
        btnOK.Text = "OK"
        ' With DialogResult set, pressing the button closes a form shown by ShowDialog.
        ' AcceptButton makes Enter do the same.
        btnOK.DialogResult = DialogResult.OK
        AcceptButton = btnOK
        Controls.AddRange({lblInfo, btnOK})
    End Sub
End Class
