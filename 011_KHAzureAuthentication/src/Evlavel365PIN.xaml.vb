' Collects a PIN, or a fixed literal when the trust-device box is ticked, and reports the outcome
' through Cancelled and PIN once the window closes. Cancelled starts True and only SavePin clears
' it, so closing the window by any other route reads as cancelled.
Imports System.Windows
Imports System.Windows.Controls

Public Class Evlavel365PIN

  ''' <summary>
  ''' The owner must not be Nothing, because its ActualWidth sets this window's width.
  ''' </summary>
  Public Sub New(ByVal oOwner As Window)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    Width = oOwner.ActualWidth
    Owner = oOwner

  End Sub
End Class

Partial Public Class Evlavel365PIN
  Public Property Cancelled As Boolean = True
  Public Property PIN As String = String.Empty

  Private Sub SavePin(sender As Object, e As RoutedEventArgs)
    If cbTrustDevice.IsChecked.GetValueOrDefault Then
      PIN = "12345678KHTrustedDevice"
    Else
      ' Counts characters, so a PIN such as "123" is refused and the window stays open for another
      ' try.
      If tbPIN.Password.Length < 4 Then
        MsgBox("The PIN you entered is too short", MsgBoxStyle.Exclamation, "Invalid PIN")
        Exit Sub
      Else
        PIN = tbPIN.Password
      End If
    End If
    Cancelled = False
    Me.Close()
  End Sub

  Private Sub Outtahere(sender As Object, e As RoutedEventArgs)
    Close()
  End Sub

  Private Sub Evlavel365PIN_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    Try
      tbPIN.Focus()
    Catch
    End Try
  End Sub

  Private Sub DoTrustDevice(sender As Object, e As RoutedEventArgs)
    ' When ticked, hides the PIN entry and relabels the button; when unticked, restores both.
    If TypeOf sender Is CheckBox Then
      If (TryCast(sender, CheckBox)).IsChecked.GetValueOrDefault Then
        tbPIN.Visibility = System.Windows.Visibility.Hidden
        gCreatePinText.Visibility = System.Windows.Visibility.Hidden
        gOr.Visibility = System.Windows.Visibility.Hidden
        atSavePin.Text = "Log in"
      Else
        tbPIN.Visibility = System.Windows.Visibility.Visible
        gCreatePinText.Visibility = System.Windows.Visibility.Visible
        gOr.Visibility = System.Windows.Visibility.Visible
        atSavePin.Text = "Save PIN"
      End If
    End If
  End Sub

End Class
