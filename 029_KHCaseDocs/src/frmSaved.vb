' KHCaseDocs.frmSaved: the short "Saved to Evlavel" notice, which closes itself after the given number of milliseconds.
Imports System.Drawing
Imports System.Windows.Forms

Public Class frmSaved
    Inherits Form

    Private WithEvents mtClose As New Timer()

    Public Sub New(nMilliseconds As Integer)
        Text = "Evlavel"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        ClientSize = New Size(240, 60)
        Controls.Add(New Label() With {.Text = "Saved to Evlavel", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        ' A Windows Forms timer throws on an interval of zero or less, so such input is raised to
        ' 1 ms. For example, -500 gives a notice that closes almost at once.
        mtClose.Interval = Math.Max(1, nMilliseconds)
    End Sub

    ''' <summary>
    ''' The countdown starts only once the form is on screen, so the delay is measured from display
    ''' rather than from construction.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        mtClose.Start()
    End Sub

    Private Sub mtClose_Tick(sender As Object, e As EventArgs) Handles mtClose.Tick
        ' The timer is stopped before closing so that it does not tick again.
        mtClose.Stop()
        Close()
    End Sub
End Class
