' Displays the inaccessible location passed to the constructor and closes its window on OK; if it
' stayed open over two minutes after construction, DoAskToLog records how long.
Imports System.Windows
Imports System.Windows.Controls

Public Class NoAccessWarning
    Private mnDialogLoaded As Long = DateTime.Now.Ticks
    Public Sub New(sLocation As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rLocation.Text = sLocation
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Window.GetWindow(Me).Close()
    End Sub

    Private Sub NoAccessWarning_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nNow As Long = DateTime.Now.Ticks
        ' Ticks are 100-nanosecond units, so a difference of 1,800,000,000 gives 3 minutes and
        ' triggers the log.
        Dim tDuration As TimeSpan = New TimeSpan(nNow - mnDialogLoaded)
        If tDuration.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & tDuration.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub
End Class
