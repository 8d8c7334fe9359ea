''' <summary>
''' A form that, on its first activation only, starts a 1 ms timer. On the first tick it disposes
''' the timer, raises CheckItemsNow and closes itself. Activation therefore finishes before handlers
''' run.
''' </summary>
Public Class CheckingItems
    Private WithEvents mtDoIt As System.Windows.Forms.Timer
    Private mbTimerStarted As Boolean

    Public Event CheckItemsNow()
    Private Sub CheckingItems_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' run first timer
        If Me.mbTimerStarted Then Exit Sub
        Me.mbTimerStarted = True
        Me.mtDoIt = New System.Windows.Forms.Timer
        Me.mtDoIt.Interval = 1
        Me.mtDoIt.Start()

    End Sub

    Private Sub mtDoIt_Tick(sender As Object, e As EventArgs) Handles mtDoIt.Tick
        If Not Me.mtDoIt Is Nothing Then
            ' Stopping first ensures the event is raised once.
            Me.mtDoIt.Stop()
            Me.mtDoIt.Dispose()
            Me.mtDoIt = Nothing
        End If

        RaiseEvent CheckItemsNow()

        Me.Close()
    End Sub
End Class
