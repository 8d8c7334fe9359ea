Imports System.Windows
Imports System.Windows.Controls

Namespace BL
    ''' <summary>
    ''' Tells the user that a document could not be copied into the case folder (any failure other
    ''' than missing access, which NoAccessWarning reports), with the folder and the error.
    ''' </summary>
    Friend Class OtherCopyError
        Inherits Window

        Friend ReadOnly rLocation As New TextBlock With {.FontWeight = FontWeights.Bold, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 8)}
        Friend ReadOnly tbError As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)}

        Public Sub New(sLocation As String, sError As String)
            Title = "Copy failed"
            SizeToContent = SizeToContent.WidthAndHeight
            ResizeMode = ResizeMode.NoResize
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            rLocation.Text = sLocation
            tbError.Text = sError
            Dim btnOk As New Button With {.Content = "OK", .Width = 80, .HorizontalAlignment = HorizontalAlignment.Right, .IsDefault = True, .IsCancel = True}
            AddHandler btnOk.Click, Sub() Close()
            Dim oPanel As New StackPanel With {.Margin = New Thickness(12), .MaxWidth = 420}
            oPanel.Children.Add(New TextBlock With {.Text = "The document could not be copied to", .TextWrapping = TextWrapping.Wrap})
            oPanel.Children.Add(rLocation)
            oPanel.Children.Add(tbError)
            oPanel.Children.Add(btnOk)
            Content = oPanel
        End Sub
    End Class
End Namespace
