''' <summary>
''' Gives Panel1 a hover highlight: its background turns lighter when the cursor enters and goes
''' back to a darker grey-blue when the cursor leaves.
''' </summary>
Public Class frmBotNavi

    Private Sub Panel1_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Panel1.MouseEnter
        ' This shade is lighter than the one set on MouseLeave, so the panel stands out while the
        ' cursor is over it.
        Me.Panel1.BackColor = Color.FromArgb(240, 240, 240)
    End Sub

    Private Sub Panel1_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Panel1.MouseLeave
        Me.Panel1.BackColor = Color.FromArgb(220, 224, 229)
    End Sub


    Private Sub Panel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Panel1.Click

    End Sub

    Private Sub PictureBox1_Click(sender As System.Object, e As System.EventArgs) Handles PictureBox1.Click

    End Sub
End Class
