' Shows one piece of text and makes gFound visible when that piece is a match.
Friend Partial Class SearchSnippet

    Public Sub New(bFound As Boolean,
                   sText As String)
        InitializeComponent()
        Me.tbSnippet.Text = sText
        If bFound Then
            Me.gFound.Visibility = Windows.Visibility.Visible
        End If
    End Sub
End Class
