Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Input
Imports System.Windows.Threading
Class BusyOrNot
    Private Shared bBusy As Boolean
    Public Shared Sub SetBusy()
        If bBusy = False Then
            bBusy = True 'Only need to set the cursor if it is not already busy
            Mouse.SetCursor(System.Windows.Input.Cursors.Wait) 'Set the busy cursor
            ' A zero interval at ApplicationIdle priority fires once pending higher-priority work
            ' is done, so the arrow returns when the UI goes idle. Passing a callback starts the
            ' timer.
            Dim dt As DispatcherTimer = New DispatcherTimer(TimeSpan.FromTicks(0), DispatcherPriority.ApplicationIdle, AddressOf HandleDT, Dispatcher.CurrentDispatcher) 'It doesn't really matter whether a job has been started or not, if SetBusy has been called, it should be deemed busy, to prevent the creation of extra DispactherTimers
        End If
    End Sub

    Private Shared Sub HandleDT(sender As Object, e As EventArgs)
        Dim timer As DispatcherTimer
        timer = TryCast(sender, DispatcherTimer)
        Try
            If timer IsNot Nothing Then
                bBusy = False 'correct as if IsBusy work has been started by SetBusy, there should exist a DispactherTimer to call this subroutine
                ' Stopping makes each timer fire once, ending this busy period.
                timer.Stop()
                Mouse.SetCursor(Cursors.Arrow)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
