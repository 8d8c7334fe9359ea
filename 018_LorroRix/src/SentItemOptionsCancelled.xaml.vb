' Shows a confirmation dialog whose outcome the caller reads after the window closes. Cancelled
' starts True and turns False only when OK is clicked, so closing the window any other way still
' reports a cancel. ReadAndUnderstood follows the checkbox on every check and uncheck. Both
' buttons close the hosting window found through Window.GetWindow.
Imports System.ComponentModel
Public Class SentItemOptionsDialog
#Region "Class Level Variables"
  Private mbReadAndUnderstood As Boolean = False
  Private mbCancelled As Boolean = True
#End Region

#Region "Constructor"
  Public Sub New()
    Me.InitializeComponent()
  End Sub
#End Region

#Region "Public Properties"
  Public ReadOnly Property Cancelled As Boolean
    Get
      Return mbCancelled
    End Get
  End Property
  Public ReadOnly Property ReadAndUnderstood As Boolean
    Get
      Return mbReadAndUnderstood
    End Get
  End Property
#End Region

#Region "Form Handlers"
  Private Sub MainMailItemDeselected_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
    ' On load, passes the dialog to Globals.DisableSysMenu.
    Globals.DisableSysMenu(Me)
  End Sub
#End Region

#Region "Button handlers"
  Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
    mbCancelled = False
    Dim wh As Windows.Window
    ' GetWindow returns the window that hosts this element, and that window is the one closed.
    wh = Windows.Window.GetWindow(Me)
    wh.Close()
  End Sub

  Private Sub chkReadAndUnderstood_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _
    chkReadAndUnderstood.Checked,
      chkReadAndUnderstood.Unchecked
    ' Reading IsChecked.Value requires the checkbox to hold True or False, because a null
    ' three-state value would throw here.
    mbReadAndUnderstood = chkReadAndUnderstood.IsChecked.Value
  End Sub

  Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
    mbCancelled = True
    Dim wh As Windows.Window
    wh = Windows.Window.GetWindow(Me)
    wh.Close()
  End Sub
#End Region

End Class
