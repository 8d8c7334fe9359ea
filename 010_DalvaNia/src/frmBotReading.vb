Public Class frmBotReading

    ''' <summary>
    ''' Labels are Nothing until InitializeComponent runs; set them only after.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()


    End Sub

End Class
