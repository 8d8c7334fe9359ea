' Shows a list of dependent actions and reports whether the user accepted the dialog. The
' constructor stores the list and passes the window to dcLoad.DoLoaded. AfterLoad then binds the
' list to the view and presets Cancelled to True. HandleAccepted sets Cancelled False, while
' HandleCancel keeps it True, and both save the window state before closing.
Imports System.Windows
Imports KHCommonControls

Partial Friend Class DependentActionsDialog
    Implements IDialog

    Private moDependentActions As Generic.List(Of DependentAction)

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        lvDependentActions.ItemsSource = moDependentActions
        ' Cancelled is preset to True, so a caller reading it after the window closes sees
        ' acceptance only once HandleAccepted has run.
        Cancelled = True
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        SaveWindowState()
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        SaveWindowState()
        Close()
    End Sub

    ''' <summary>
    ''' The dialog runs no timers, so there is nothing to stop here.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub

    Public Sub New(oDependentActions As Generic.List(Of DependentAction))
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        moDependentActions = oDependentActions
        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' OK closes through HandleAccepted, so pressing OK sets Cancelled False.
        HandleAccepted()
    End Sub

End Class
