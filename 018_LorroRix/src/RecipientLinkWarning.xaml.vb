Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Interaction logic for RecipientLinkWarning.xaml
''' </summary>
Partial Public Class RecipientLinkWarningDialog
    ' Prompt to allow user to turn off the Recipient Link warnings
    Public Property DoNotShowAgain As Boolean = False
    ''' <summary>
    ''' Set when the instance is constructed, not when it is shown. Ticks are 100 ns units.
    ''' </summary>
    Private mnDialogLoaded As Long = DateTime.Now.Ticks ' Time the dialog was invoked and record how long it remains open


    ''' <summary>
    ''' The choice is written to the registry as soon as the box changes, so it persists however
    ''' the dialog is closed. Values are the strings "yes" and "no".
    ''' </summary>
    Private Sub cbDoNotShowAgain_Checked(sender As Object, e As RoutedEventArgs) Handles cbDoNotShowAgain.Checked
        DoNotShowAgain = True
        Globals.GetKHOUTLRegistryKey.SetValue("RecipientLinkWarning_DoNotShowAgain", "yes", Microsoft.Win32.RegistryValueKind.String)
    End Sub
    Private Sub cbDoNotShowAgain_MouseEnter(sender As Object, e As MouseEventArgs) Handles cbDoNotShowAgain.MouseEnter
        ' Hidden rather than Collapsed keeps the space reserved, so the checkbox does not move
        ' when the prompt appears.
        tbAreYouSure.Visibility = Visibility.Visible
    End Sub
    Private Sub cbDoNotShowAgain_MouseLeave(sender As Object, e As MouseEventArgs) Handles cbDoNotShowAgain.MouseLeave
        tbAreYouSure.Visibility = Visibility.Hidden
    End Sub
    Private Sub cbDoNotShowAgain_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbDoNotShowAgain.Unchecked
        DoNotShowAgain = False
        Globals.GetKHOUTLRegistryKey.SetValue("RecipientLinkWarning_DoNotShowAgain", "no", Microsoft.Win32.RegistryValueKind.String)
    End Sub
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If Globals.GetKHOUTLRegistryKey.GetValue("RecipientLinkWarning_DoNotShowAgain", "no") = "yes" Then
            DoNotShowAgain = True
        Else
            DoNotShowAgain = False
        End If

    End Sub

    Private Sub RecipientLinkWarning_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' Record how long the dialog was open
        Dim nClosed As Long = DateTime.Now.Ticks

        ' calculate the timespan the user/dialog was not active
        Dim tspTotal As New TimeSpan(nClosed - mnDialogLoaded)

        ' Only openings longer than 2 minutes are logged; for example, 150 seconds logs 2.5
        ' minutes.
        If tspTotal.TotalMinutes > 2 Then
            Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " & tspTotal.TotalMinutes.ToString & " minutes", Nothing)
        End If

    End Sub

End Class
