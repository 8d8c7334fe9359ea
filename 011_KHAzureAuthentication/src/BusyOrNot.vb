' Shows a wait cursor until the WPF dispatcher next goes idle. SetBusy sets the cursor and starts
' a 100 ms DispatcherTimer at ApplicationIdle priority, so its Tick runs only after pending
' higher-priority work. The tick discards the timer and restores the arrow through KillMouse
' unless StayBusy is set.
Imports System.Windows.Input
Imports System.Windows.Threading
Friend Class BusyOrNot
	Private Shared bBusy As Boolean
	Public Shared StayBusy As Boolean = False
	Private Shared WithEvents moDT As DispatcherTimer = Nothing

	Public Shared Sub SetBusy()
		If StayBusy Then Exit Sub
		' Repeat calls while a tick is pending are ignored, so the timer is not restarted.
		If bBusy AndAlso moDT IsNot Nothing Then Exit Sub
		If moDT IsNot Nothing Then
			Try
				moDT.Stop()
			Catch ex As Exception

			End Try
			Try
				moDT.IsEnabled = False
			Catch ex As Exception

			End Try
			moDT = Nothing
		End If
		Try
			moDT = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
		Catch ex As Exception

		End Try
		If moDT Is Nothing Then Exit Sub
		Try
			moDT.Interval = TimeSpan.FromMilliseconds(100)
		Catch ex As Exception

		End Try
		Try
			moDT.Start()
			bBusy = True
			Mouse.SetCursor(Cursors.Wait)
		Catch ex As Exception

		End Try
	End Sub

	Private Shared Sub HandleDT(sender As Object, e As EventArgs) Handles moDT.Tick
		If moDT IsNot Nothing Then
			Try
				moDT.Stop()
			Catch ex As Exception

			End Try
			Try
				moDT.IsEnabled = False
			Catch ex As Exception

			End Try
			moDT = Nothing
		End If
		If StayBusy Then Exit Sub
		bBusy = False
		Try
			If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Dispatcher IsNot Nothing Then
				' The reset is queued at Background priority on the application dispatcher; with
				' no current application, the cursor is left as it is.
				System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf KillMouse), DispatcherPriority.Background)
			End If
		Catch ex As Exception

		End Try
	End Sub

	Private Shared Sub KillMouse()
		Try
			Mouse.SetCursor(Cursors.Arrow)
		Catch ex As Exception

		End Try
		Try
			Mouse.OverrideCursor = Nothing
		Catch ex As Exception

		End Try
	End Sub


End Class
