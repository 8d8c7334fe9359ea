' A WPF lookup control that pairs a text box with a popup grid (moSelectGrid) for picking a
' document class. The grid holds the selected code and description: EditValue reads the code, and
' writing it selects in the grid and then copies the description into the text. Typing searches
' the grid and opens the popup, and a grid selection flows through SelectionMade to
' ProcessSelectedItem, which closes the popup and raises EditValueChanged. Closing also relies on
' one shared WinForms timer field. Mouse activity in the owning window arms it, movement inside
' the popup grid cancels it, and its Tick closes the popup.
Imports System.Windows
Imports GalvoNix

Public Class DocumentClassLookupControl

    ''' <summary>
    ''' Set only on the first mouse move over the popup grid and cleared on each tick, so window
    ''' mouse moves arm the close timer only after the popup has been hovered.
    ''' </summary>
    Private WithEvents moPopupOwner As Window
    Private WithEvents moOwner As Window

    ''' <summary>
    ''' Nothing means no close is pending; the arming handlers create a timer only when Nothing, so
    ''' a pending close is never restarted or duplicated.
    ''' </summary>
    Private WithEvents mdtClosePopups As System.Windows.Forms.Timer
    ''' <summary>
    ''' When True, mouse movement inside the popup does not cancel a pending close.
    ''' </summary>
    Private mbForceClosePopup As Boolean = False

    Private mbForAllMatters As Boolean = False
    Public Event GetMatter(ByRef sMatter As String)

    Public Property ForAllMatters() As Boolean
        Get
            Return mbForAllMatters
        End Get
        Set(ByVal value As Boolean)
            ' If the grid does not exist yet, the value is only stored here.
            mbForAllMatters = value
            If Not moSelectGrid Is Nothing Then
                moSelectGrid.ForAllMatters = value
            End If
        End Set
    End Property

    Public Event ResetColumns()

    Public Event EditValueChanged(sender As DocumentClassLookupControl)

    Public Property AutoSelect As Boolean = True

    Public Sub EnableSpellChecker()
        oText.SpellCheck.IsEnabled = True
    End Sub

    Public Property PopupMinWidth As Integer
        Get
            Return CInt(poPopup.MinWidth)
        End Get
        Set(ByVal value As Integer)
            poPopup.MinWidth = value
        End Set
    End Property

    ''' <summary>
    ''' The grid is loaded first so that setting EditValue to "GEN" selects against loaded data and
    ''' picks up its description.
    ''' </summary>
    Public Sub Load()
        moSelectGrid.Load()
        Me.EditValue = "GEN"
    End Sub


    Public Property MaxLength As Integer
        Get
            Return oText.MaxLength
        End Get
        Set(ByVal value As Integer)
            oText.MaxLength = value
        End Set
    End Property

    Public Property StretchButton As Boolean
        Get
            If btnPopup.VerticalAlignment = System.Windows.VerticalAlignment.Stretch Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' This also sets oText.AcceptsReturn, so it overrides any earlier AcceptsReturn
            ' setting, and the reverse holds too.
            If value Then
                btnPopup.VerticalAlignment = System.Windows.VerticalAlignment.Stretch
                btnPopup.MinHeight = 0
                oText.AcceptsReturn = False
            Else
                btnPopup.VerticalAlignment = System.Windows.VerticalAlignment.Top
                btnPopup.MinHeight = 20
                oText.AcceptsReturn = True
            End If
        End Set
    End Property

#Region " TextBox Properties "
    Public Property AcceptsReturn As Boolean
        Get
            Return oText.AcceptsReturn
        End Get
        Set(ByVal value As Boolean)
            oText.AcceptsReturn = value
        End Set
    End Property
    Public Property AcceptsTab As Boolean
        Get
            Return oText.AcceptsTab
        End Get
        Set(ByVal value As Boolean)
            oText.AcceptsTab = value
        End Set
    End Property
    Public Property IsReadOnly As Boolean
        Get
            Return oText.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            oText.IsReadOnly = value
            If value Then
                ' Hidden keeps the button's layout space, and DropDown can still open the popup
                ' while read-only.
                btnPopup.Visibility = Visibility.Hidden
            Else
                btnPopup.Visibility = Visibility.Visible
            End If
        End Set
    End Property
    Public Property DisplayValue As String
        Get
            Return oText.Text
        End Get
        Set(ByVal value As String)
            oText.Text = value
        End Set
    End Property
#End Region

    Public Property EditValue As String
        Get
            ' After typing, this can differ from DisplayValue until a selection is made.
            Return moSelectGrid.SelectedClassCode
        End Get
        Set(value As String)
            moSelectGrid.SetSelection(value)
            oText.Text = moSelectGrid.SelectedClassDescription
        End Set
    End Property

    Private Sub btnPopup_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnPopup.MouseUp
        ' now handled by PreviewMouseDown event
    End Sub

    ''' <summary>
    ''' An empty grid selection clears EditValue without raising EditValueChanged. Otherwise the
    ''' event is raised even if setting the value or closing the popup throws, because the exception
    ''' is swallowed.
    ''' </summary>
    Private Sub ProcessSelectedItem()
        If moSelectGrid Is Nothing Then
            Me.EditValue = String.Empty
        Else
            If String.IsNullOrEmpty(moSelectGrid.SelectedClassCode) Then
                Me.EditValue = String.Empty
            Else
                Try
                    Me.EditValue = moSelectGrid.SelectedClassCode
                    poPopup.IsOpen = False
                Catch ex As Exception

                End Try
                RaiseEvent EditValueChanged(Me)
            End If
        End If
    End Sub

    Private Sub oText_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles oText.KeyUp
        ' Handles Fkeys etc : Any key which does not generate a change in the Text Content, should not trigger a search.
        If oText.Text.ToLower <> moSelectGrid.SelectedClassDescription.ToLower Or moSelectGrid.SelectedClassDescription = String.Empty Then
            poPopup.IsOpen = True
            moSelectGrid.DoSearch(oText.Text)
        End If
    End Sub

#Region " Popup Handing "

    Private Sub gPopup_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gPopup.MouseMove
        ' When we are no longer hovering over ANY of the grids forming the Popup, we will close our popup
        ' However the following events will only be triggered when we actually MouseMove within and some situations arise where when the popups are created
        ' they appear over the mouse pointer. In these cases we have no way of adressing these. 
        ' Consequently we will always close our popups when the mouse moves out of the Main Owner window, periodically (a timer event)
        If moPopupOwner Is Nothing Then moPopupOwner = Window.GetWindow(Me)
        ' Once we are moving with in the popup grids we will cancel the closing popups timer
        If Not mdtClosePopups Is Nothing AndAlso mbForceClosePopup = False Then
            ' Cancels the pending close. Marking the move handled keeps it from reaching the owner
            ' window's MouseMove handler, which would otherwise arm a new timer at once.
            mdtClosePopups.Enabled = False : mdtClosePopups.Stop() : mdtClosePopups = Nothing
        End If
        e.Handled = True
    End Sub

    Private Sub moPopupOwner_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles moPopupOwner.MouseMove
        ' here we are monitoring the mouseposition.
        If mdtClosePopups Is Nothing Then
            mdtClosePopups = New System.Windows.Forms.Timer
            ' The popup closes 500 ms after the mouse moves over the window, unless it moves
            ' inside the popup grid first.
            mdtClosePopups.Interval = 500
            mdtClosePopups.Enabled = True
            mdtClosePopups.Start()
        End If
    End Sub

    ''' <summary>
    ''' The timer acts once: it is discarded along with the owner reference, so the next hover
    ''' re-captures the window.
    ''' </summary>
    Private Sub mdtClosePopups_Tick(sender As Object, e As EventArgs) Handles mdtClosePopups.Tick
        mbForceClosePopup = False
        mdtClosePopups.Enabled = False : mdtClosePopups.Stop() : mdtClosePopups = Nothing
        If poPopup.IsOpen Then poPopup.IsOpen = False
        moPopupOwner = Nothing
    End Sub

#End Region

    Private Sub DocumentClassLookupControl_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If Me.IsVisible Then
            Dim oSkin As KHSkins.AppSkin = Nothing
            ' The skin is read from application resources each time the control becomes visible;
            ' if it is missing or of another type, FontSize is left unchanged.
            If Not System.Windows.Application.Current Is Nothing AndAlso Not System.Windows.Application.Current.Resources Is Nothing AndAlso System.Windows.Application.Current.Resources.Contains("MyAppSkin") Then
                Try
                    oSkin = TryCast(System.Windows.Application.Current.Resources.Item("MyAppSkin"), KHSkins.AppSkin)
                Catch ex As Exception
                End Try
            End If
            If Not oSkin Is Nothing Then
                Me.FontSize = oSkin.DefaultFontSize
            End If
        End If
    End Sub

    Private Sub DocumentClassLookupControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Captured on Loaded so that the window's move and mouse-down handlers can close the
        ' popup.
        moOwner = Window.GetWindow(Me)
    End Sub

    Private Sub moOwner_LocationChanged(sender As Object, e As EventArgs) Handles moOwner.LocationChanged
        If poPopup.IsOpen Then poPopup.IsOpen = False
    End Sub

    Private Sub moOwner_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles moOwner.MouseDown
        If mdtClosePopups Is Nothing Then
            mdtClosePopups = New System.Windows.Forms.Timer
            ' A click anywhere in the window closes the popup after only 150 ms, though movement
            ' inside the popup grid can still cancel it.
            mdtClosePopups.Interval = 150
            mdtClosePopups.Enabled = True
            mdtClosePopups.Start()
        End If
    End Sub

    Private Sub btnPopup_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnPopup.PreviewMouseDown
        ' The button toggles the popup, and handling the event stops the button's own mouse
        ' processing from running as well.
        If poPopup.IsOpen Then
            poPopup.IsOpen = False
            e.Handled = True
            Exit Sub
        End If
        ' The width is matched to the text box on each open, so it follows resizes.
        poPopup.Width = oText.ActualWidth
        poPopup.IsOpen = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens without toggling and without starting a search.
    ''' </summary>
    Public Sub DropDown()
        poPopup.Width = oText.ActualWidth
        poPopup.IsOpen = True
    End Sub

    Private Sub moSelectGrid_GetMatter(ByRef sMatter As String) Handles moSelectGrid.GetMatter
        ' Passed ByRef so that the host's handler can fill in sMatter for the grid.
        RaiseEvent GetMatter(sMatter)
    End Sub

    Private Sub moSelectGrid_SelectionMade() Handles moSelectGrid.SelectionMade
        ProcessSelectedItem()
    End Sub

End Class
