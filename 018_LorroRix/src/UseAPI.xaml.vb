' Lets the user switch the API setting. The constructor sets the checkbox from KHData.UseAPI, and
' saving writes "True" or "False" under the roaming key "RT" only when the checkbox differs from
' that value, then warns that Outlook must restart. KHData.UseAPI itself is not changed here. Save
' and cancel both close the hosting window, and cancel writes nothing.
Imports System.Windows
Imports GalvoNix
Imports KHAzureAuthentication.Evlavel365Authentication

Public Class UseAPI

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    cbUseAPI.IsChecked = KHData.UseAPI

  End Sub

  Private Sub SaveSetting(sender As Object, e As RoutedEventArgs)
    ' If IsChecked is null, both comparisons yield Nothing, which If treats as False, so nothing
    ' is written and the window just closes.
    If cbUseAPI.IsChecked = True And KHData.UseAPI = False Then
      KHAzureAuthentication.Evlavel365Authentication.SetRoamingValue("RT", "True")
      MsgBox("Please note that this setting will not take effect until you restart Outlook", MsgBoxStyle.Exclamation, "API setting changed")
    Else
      If cbUseAPI.IsChecked = False And KHData.UseAPI = True Then
        KHAzureAuthentication.Evlavel365Authentication.SetRoamingValue("RT", "False")
        MsgBox("Please note that this setting will not take effect until you restart Outlook", MsgBoxStyle.Exclamation, "API setting changed")
      End If

    End If
    Dim wh As Window
    wh = Window.GetWindow(Me)
    wh.Close()
  End Sub

  Private Sub DoCancel(sender As Object, e As RoutedEventArgs)
    Dim wh As Window
    wh = Window.GetWindow(Me)
    wh.Close()
  End Sub

End Class
