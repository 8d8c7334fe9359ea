' A warning dialog whose OK button closes it and whose checkbox records whether the user
' acknowledged the message. Callers read ReadAndUnderstood once the window has closed to learn the
' checkbox's final state.
Imports System.Windows
Imports System.Windows.Controls

Public Class DeselectedMailWarningWindow
    ''' <summary>
    ''' Starts False, so closing without ever ticking the box reports False.
    ''' </summary>
    Private mbReadAndUnderstood As Boolean = False
    Public ReadOnly Property ReadAndUnderstood As Boolean
        Get
            Return mbReadAndUnderstood
        End Get
    End Property

    Private Sub MainMailItemDeselected_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Call Globals.DisableSysMenu(Me)

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Window.GetWindow(Me).Close()
    End Sub

    ''' <summary>
    ''' Both Checked and Unchecked land here, so the flag follows the box in both directions, not
    ''' only when it is ticked.
    ''' </summary>
    Private Sub chkReadAndUnderstood_Checked(sender As Object, e As RoutedEventArgs) Handles chkReadAndUnderstood.Checked, chkReadAndUnderstood.Unchecked
        mbReadAndUnderstood = chkReadAndUnderstood.IsChecked.Value
    End Sub
End Class
