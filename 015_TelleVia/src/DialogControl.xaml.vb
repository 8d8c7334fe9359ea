' Gives its host window a custom title bar with caption, logo and minimise, maximise, restore and
' close buttons, and handles that window's sizing and placement itself. DoLoaded finds the host
' window once, restores its size, position and maximised state from registry values keyed by the
' window's Name, and then calls AfterLoad. Maximising never uses the real WindowState: the window
' is resized to fill the working area of the screen that holds its top-left corner, and
' mMyWindowState records the result. ToggleMax and the close button write the state back through
' SaveWindowState. The host window is also reached through IDialog for timers, cancellation and
' its own load and save steps.
Imports GalvoNix.General

Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel

Imports GalvoNix
Imports ZenroTro
Imports KHSkins
Imports Microsoft.Win32
Imports System.Windows.Media

Partial Class DialogControl
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' Backing field for Cancelled; the close button sets the Cancelled of the host reached through
    ''' IDialog, not this field.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean
        Get
            Return Me._Cancelled
        End Get
        Set(ByVal value As Boolean)
            Me._Cancelled = value
        End Set
    End Property

    Private _NoPreview As Boolean = False
    ''' <summary>
    ''' True by default, so the close button saves state and closes the host window; when False,
    ''' clicking it only notifies the host.
    ''' </summary>
    Private _FormClosed As Boolean = True

    Public Property NoPreview() As Boolean
        Get
            Return Me._NoPreview
        End Get
        Set(ByVal value As Boolean)
            Me._NoPreview = value
        End Set
    End Property
    Public Property FormClosed() As Boolean
        Get
            Return Me._FormClosed
        End Get
        Set(value As Boolean)
            Me._FormClosed = value
        End Set
    End Property

    ' the window which displays this control
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' The host window seen through IDialog; DoLoaded assigns the same object as m_oME.
    ''' </summary>
    Private m_oMEObj As IDialog
    ''' <summary>
    ''' Maximised or normal as this control emulates it, because maximising sizes the window to a
    ''' working area and leaves the real WindowState alone; ToggleMax reads it to decide which way
    ''' to go.
    ''' </summary>
    Public mMyWindowState As WindowState
    ''' <summary>
    ''' Rectangle that ToggleMax restores when leaving the maximised state, in whole pixels.
    ''' </summary>
    Private mnNormalTop As Integer
    Private mnNormalLeft As Integer
    Private mnNormalHeight As Integer
    Private mnNormalWidth As Integer
    ''' <summary>
    ''' Set around every size or position change made in code, so m_oME_LocationChanged does not
    ''' treat that change as a user move.
    ''' </summary>
    Private mbProgrammaticalSizeChange As Boolean
    ''' <summary>
    ''' Resize mode chosen in DoLoaded, reapplied when a user move takes the window out of its
    ''' maximised rectangle.
    ''' </summary>
    Private moDefaultResizeMode As ResizeMode

    ''' <summary>
    ''' Set when a header press counts as a double click; gHeader_MouseUp clears it.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' DateTime ticks of the previous left-button press on the header, used to measure the gap
    ''' between presses.
    ''' </summary>
    Private mnLastHeaderLeftButtonUp As Long

    Private mbCanMinimize As Boolean = True
    Private mbCanMaximize As Boolean = True
    Private mbCanClose As Boolean = True
    Private mbLoaded As Boolean = False

    Public Event LoadComplete()
    ''' <summary>
    ''' Raised after the docked-out preview window has been created, given its owner and shown.
    ''' </summary>
    Public Shadows Event SetPreviewHandler()

    Public Property CanClose() As Boolean
        Get
            Return mbCanClose
        End Get
        Set(ByVal value As Boolean)
            mbCanClose = value

            ' Any exception from updating the button is ignored; the flag is stored either way.
            Try
                If mbCanClose Then
                    XButton.Visibility = System.Windows.Visibility.Visible
                Else
                    XButton.Visibility = System.Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property CanMinimize() As Boolean
        Get
            Return mbCanMinimize
        End Get
        Set(ByVal value As Boolean)
            mbCanMinimize = value

            Try
                If mbCanMinimize Then
                    MinButton.Visibility = System.Windows.Visibility.Visible
                Else
                    MinButton.Visibility = System.Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property CanMaximize() As Boolean
        Get
            Return mbCanMaximize
        End Get
        Set(ByVal value As Boolean)
            mbCanMaximize = value

            ' Exceptions while changing the buttons are ignored; DoLoaded and ToggleMax still read
            ' the stored flag.
            Try
                If mbCanMaximize Then
                    ' Only one of Restore and Max is shown, depending on whether the window is
                    ' currently in its emulated maximised state.
                    If mMyWindowState = WindowState.Maximized Then
                        RestoreButton.Visibility = System.Windows.Visibility.Visible
                        MaxButton.Visibility = System.Windows.Visibility.Collapsed
                    Else
                        RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                        MaxButton.Visibility = System.Windows.Visibility.Visible
                    End If
                Else
                    RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                    MaxButton.Visibility = System.Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Sub HandleCancel()
    End Sub

    Public Sub HandleAccepted()
    End Sub

    ''' <summary>
    ''' Runs last in DoLoaded, after position and size are settled, so the host's AfterLoad and
    ''' LoadComplete handlers see the final layout.
    ''' </summary>
    Private Sub AfterLoad()
        Me.FormSubHeaderCaption.Text = ""
        Me.m_oMEObj.AfterLoad()
        RaiseEvent LoadComplete()

    End Sub

    Sub New()
        ' The DataContext binding is set before InitializeComponent so that elements built from
        ' the XAML pick up the KHFramework.KHSkin context.
        Me.SetBinding(DataContextProperty, "KHFramework.KHSkin")

        InitializeComponent()
    End Sub


    Sub KillMyTimers(bClearPreview As Boolean)
        Return
    End Sub
    ''' <summary>
    ''' Creates the shared docked-out preview the first time the host window is activated, unless
    ''' NoPreview is set or the setting is not exactly "yes".
    ''' </summary>
    Private Sub m_oME_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oME.Activated
        If Not NoPreview Then
            If TellaNo.ShowDockedOutPreview = "yes" Then
                ' The shared field is filled before the owner checks below, so if either check
                ' returns early the field stays set and later activations create nothing.
                If TellaNo.moDockedOutPreview Is Nothing Then
                    TellaNo.moDockedOutPreview = New DockedOutPreviewDialog(Nothing)
                    ' The two checks stop the preview from becoming its own owner or being shown
                    ' again for the same owner.
                    If Not TellaNo.moDockedOutPreview Is Nothing Then
                        If TellaNo.moDockedOutPreview Is Window.GetWindow(Me) Then
                            Return
                        ElseIf TellaNo.moDockedOutPreview.Owner Is m_oME Then
                            Return
                        End If
                        TellaNo.moDockedOutPreview.Owner = m_oME
                        TellaNo.moDockedOutPreview.Show()
                        RaiseEvent SetPreviewHandler()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles Closing of the host window rather than of the control.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_oME.Closing
        ' Just make sure our preview is not open
        If Not TellaNo.moDockedOutPreview Is Nothing Then
            ' Skipped when the window that is closing is the preview itself; otherwise the preview
            ' is closed and the shared field is cleared, so the next activation builds a new one.
            If Not TellaNo.moDockedOutPreview Is m_oME Then
                TellaNo.moDockedOutPreview.Close()
                TellaNo.moDockedOutPreview = Nothing
            End If
        End If

        KillMyTimers(True)

    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        DoLoaded()

    End Sub

    ''' <summary>
    ''' Lets DoLoaded run again. Because m_oME is declared WithEvents, setting it to Nothing also
    ''' detaches the Activated, Closing and LocationChanged handlers from the old window.
    ''' </summary>
    Public Sub Reset()
        mbLoaded = False
        m_oME = Nothing
    End Sub
    ''' <summary>
    ''' oME names the host window directly; without it the host is found with Window.GetWindow. The
    ''' mbLoaded flag makes every call after the first return at once until Reset, and so does a
    ''' failed lookup.
    ''' </summary>
    Public Sub DoLoaded(Optional oME As Window = Nothing)

        Dim oKey As RegistryKey
        oKey = RegCode.GetAppRegistryKey()

        If mbLoaded Then Return
        mbLoaded = True


        If Not m_oME Is Nothing Then
            Return
        End If

        ' the window which displays this control
        If Not oME Is Nothing Then
            m_oME = oME
        Else
            m_oME = Nothing
            Try
                m_oME = Window.GetWindow(Me)
            Catch e As Exception
                Return
            End Try
        End If
        ' With no host window the method stops before AfterLoad, so LoadComplete is not raised.
        If m_oME Is Nothing Then Return

        ' Windows that cannot be maximised get the skin's border and a fixed size; maximisable
        ' ones get no border and a resize grip.
        If Not mbCanMaximize Then
            m_oME.BorderThickness = New Thickness(KHSkin.DialogBorderWidth)
            m_oME.BorderBrush = New BrushConverter().ConvertFromString(KHSkin.DialogBorderColour)
            m_oME.ResizeMode = ResizeMode.NoResize
        Else
            m_oME.BorderThickness = New Thickness(0)
            m_oME.BorderBrush = Nothing
            m_oME.ResizeMode = ResizeMode.CanResizeWithGrip
        End If

        ' The host window is used through IDialog from here on; the same object therefore has to
        ' support that interface.
        m_oMEObj = m_oME

        If Not m_oME Is Nothing Then
            ' The value recorded here is whichever resize mode was just set above.
            moDefaultResizeMode = m_oME.ResizeMode
        Else
            moDefaultResizeMode = ResizeMode.NoResize
        End If

        ' The header caption copies the window title once, at load time.
        Me.FormHeaderCaption.Text = m_oME.Title

        Dim bScreenFound As Boolean = False

        ' Sort out at our start positions and size
        If oKey.GetValue(m_oME.Name & "Maximized", "no") = "yes" And CanMaximize = True Then
            ' Maximised start. Only Left and Top come from the registry, falling back to the
            ' current value, or "0" when it is unset (NaN); a value that cannot be converted
            ' leaves the field as it was. Height and Width are the window's current size, so a
            ' later restore returns to that size and not to a saved one.
            Try
                If Not Double.IsNaN(m_oME.Left) Then
                    mnNormalLeft = oKey.GetValue(m_oME.Name & "Left", m_oME.Left.ToString())
                Else
                    mnNormalLeft = oKey.GetValue(m_oME.Name & "Left", "0")
                End If
            Catch
            End Try
            Try
                If Not Double.IsNaN(m_oME.Top) Then
                    mnNormalTop = oKey.GetValue(m_oME.Name & "Top", m_oME.Top.ToString())
                Else
                    mnNormalTop = oKey.GetValue(m_oME.Name & "Top", "0")
                End If
            Catch
            End Try
            mnNormalHeight = m_oME.Height
            mnNormalWidth = m_oME.Width
            m_oME.ResizeMode = ResizeMode.NoResize

            ' Picks the first screen whose working area holds the saved corner, with 5 pixels of
            ' slack. Example: for a working area with Left 1920 and Width 1920, Left values from
            ' 1915 up to 3834 match.
            For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                If mnNormalLeft >= s.WorkingArea.Left - 5 And _
                        mnNormalLeft < s.WorkingArea.Left + s.WorkingArea.Width - 5 And _
                        mnNormalTop >= s.WorkingArea.Top - 5 And _
                        mnNormalTop < s.WorkingArea.Top + s.WorkingArea.Height - 5 Then
                    ' Fills the matched working area and caps MaxHeight at its height, with the
                    ' flag set so LocationChanged ignores the move.
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = s.WorkingArea.Left
                    m_oME.Width = s.WorkingArea.Right - s.WorkingArea.Left
                    m_oME.Top = s.WorkingArea.Top
                    m_oME.Height = s.WorkingArea.Bottom - s.WorkingArea.Top
                    m_oME.MaxHeight = s.WorkingArea.Bottom - s.WorkingArea.Top
                    mMyWindowState = WindowState.Maximized
                    If mbCanMaximize Then
                        RestoreButton.Visibility = System.Windows.Visibility.Visible
                    Else
                        RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                    End If
                    MaxButton.Visibility = System.Windows.Visibility.Collapsed
                    mbProgrammaticalSizeChange = False
                    bScreenFound = True
                    Exit For
                End If
            Next

            ' When no screen holds the saved corner, the window fills the primary screen's working
            ' area instead.
            If Not bScreenFound Then
                mbProgrammaticalSizeChange = True
                m_oME.Left = My.Computer.Screen.WorkingArea.Left
                m_oME.Width = My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left
                m_oME.Top = My.Computer.Screen.WorkingArea.Top
                m_oME.Height = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
                m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
                mMyWindowState = WindowState.Maximized
                If mbCanMaximize Then
                    RestoreButton.Visibility = System.Windows.Visibility.Visible
                Else
                    RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                End If
                MaxButton.Visibility = System.Windows.Visibility.Collapsed
                mbProgrammaticalSizeChange = False
            End If

        Else

            ' Normal start. A maximisable window reads all four values from the registry, each
            ' defaulting to the window's current value; a fixed-size window ignores the registry
            ' and keeps its own position and size.
            If mbCanMaximize Then
                Try
                    If Not Double.IsNaN(m_oME.Left) Then
                        mnNormalLeft = oKey.GetValue(m_oME.Name & "Left", m_oME.Left.ToString())
                    Else
                        mnNormalLeft = oKey.GetValue(m_oME.Name & "Left", "0")
                    End If
                Catch
                End Try
                Try
                    If Not Double.IsNaN(m_oME.Top) Then
                        mnNormalTop = oKey.GetValue(m_oME.Name & "Top", m_oME.Top.ToString())
                    Else
                        mnNormalTop = oKey.GetValue(m_oME.Name & "Top", "0")
                    End If
                Catch
                End Try
                Try
                    mnNormalHeight = oKey.GetValue(m_oME.Name & "Height", m_oME.Height.ToString())
                Catch
                End Try
                Try
                    mnNormalWidth = oKey.GetValue(m_oME.Name & "Width", m_oME.Width.ToString())
                Catch
                End Try
            Else
                If Not Double.IsNaN(m_oME.Left) Then
                    mnNormalLeft = m_oME.Left
                End If
                If Not Double.IsNaN(m_oME.Top) Then
                    mnNormalTop = m_oME.Top
                End If
                mnNormalHeight = m_oME.Height
                mnNormalWidth = m_oME.Width
            End If
            ' The saved rectangle is applied only when its corner lies on some screen, with the
            ' same 5-pixel slack; MaxHeight is capped at that screen's working-area height.
            For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                If mnNormalLeft >= s.WorkingArea.Left - 5 And _
                        mnNormalLeft < s.WorkingArea.Left + s.WorkingArea.Width - 5 And _
                        mnNormalTop >= s.WorkingArea.Top - 5 And _
                        mnNormalTop < s.WorkingArea.Top + s.WorkingArea.Height - 5 Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = mnNormalLeft
                    m_oME.Top = mnNormalTop
                    m_oME.Height = mnNormalHeight
                    m_oME.Width = mnNormalWidth
                    m_oME.MaxHeight = s.WorkingArea.Bottom - s.WorkingArea.Top
                    RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                    If mbCanMaximize Then
                        MaxButton.Visibility = System.Windows.Visibility.Visible
                    Else
                        MaxButton.Visibility = System.Windows.Visibility.Collapsed
                    End If
                    mbProgrammaticalSizeChange = False
                    bScreenFound = True
                    Exit For
                End If

            Next
            ' Checks the corner against the primary screen as a last try.
            If Not bScreenFound Then
                Dim w As System.Windows.Forms.Screen = My.Computer.Screen
                If mnNormalLeft >= w.WorkingArea.Left - 5 And _
                        mnNormalLeft < w.WorkingArea.Left + w.WorkingArea.Width - 5 And _
                        mnNormalTop >= w.WorkingArea.Top - 5 And _
                        mnNormalTop < w.WorkingArea.Top + w.WorkingArea.Height - 5 Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = mnNormalLeft
                    m_oME.Top = mnNormalTop
                    m_oME.Height = mnNormalHeight
                    m_oME.Width = mnNormalWidth
                    m_oME.MaxHeight = w.WorkingArea.Bottom - w.WorkingArea.Top
                    RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                    If mbCanMaximize Then
                        MaxButton.Visibility = System.Windows.Visibility.Visible
                    Else
                        MaxButton.Visibility = System.Windows.Visibility.Collapsed
                    End If
                    mbProgrammaticalSizeChange = False
                Else
                    ' Here the window keeps its starting position and size, and only its height is
                    ' capped at the primary working area.
                    m_oME.MaxHeight = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
                End If
            End If

        End If

        AfterLoad()

    End Sub

    ''' <summary>
    ''' Stores the state as strings. While maximised, Left and Top are the working-area corner,
    ''' which DoLoaded later uses only to choose the screen.
    ''' </summary>
    Sub SaveWindowState()
        Dim oKey As RegistryKey

        oKey = RegCode.GetAppRegistryKey()
        If mMyWindowState = WindowState.Maximized Then
            oKey.SetValue(m_oME.Name & "Maximized", "yes", RegistryValueKind.String)
        Else
            oKey.SetValue(m_oME.Name & "Maximized", "no", RegistryValueKind.String)
        End If

        oKey.SetValue(m_oME.Name & "Left", m_oME.Left.ToString(), RegistryValueKind.String)
        oKey.SetValue(m_oME.Name & "Top", m_oME.Top.ToString(), RegistryValueKind.String)
        ' Height and Width are taken from the rendered size, not from the requested Height and
        ' Width.
        oKey.SetValue(m_oME.Name & "Height", m_oME.ActualHeight.ToString(), RegistryValueKind.String)
        oKey.SetValue(m_oME.Name & "Width", m_oME.ActualWidth.ToString(), RegistryValueKind.String)

        ' See if we have one of our own toolbars to save values
        Try
            ' The host's own SaveWindowState is called only when the IDialog reference is a
            ' different object from the window, and any error from it is ignored.
            If Not m_oME Is m_oMEObj Then
                m_oMEObj.SaveWindowState()
            End If
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Reacts only to moves the user makes, such as a header drag, since code-driven moves set
    ''' mbProgrammaticalSizeChange first.
    ''' </summary>
    Private Sub m_oME_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oME.LocationChanged
        If Not mbProgrammaticalSizeChange Then
            ' Copies the real WindowState, which is Normal unless the window was minimised,
            ' because maximising is only emulated.
            mMyWindowState = m_oME.WindowState
            For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                If m_oME.Left >= s.WorkingArea.Left - 5 And _
                        m_oME.Left < s.WorkingArea.Left + s.WorkingArea.Width - 5 And _
                        m_oME.Top >= s.WorkingArea.Top - 5 And _
                        m_oME.Top < s.WorkingArea.Top + s.WorkingArea.Height - 5 Then
                    m_oME.MaxHeight = s.WorkingArea.Bottom - s.WorkingArea.Top
                    ' A window that still exactly fills the working area stays maximised. Any
                    ' other position, for example a maximised window dragged 10 pixels, becomes
                    ' Normal, but it keeps the maximised size because the saved normal rectangle
                    ' is not reapplied.
                    If m_oME.Left = s.WorkingArea.Left And _
                            m_oME.Top = s.WorkingArea.Top And _
                            m_oME.Height = s.WorkingArea.Height And _
                            m_oME.Width = s.WorkingArea.Width Then
                    Else
                        If mbProgrammaticalSizeChange Then
                            '' do nothing
                        Else
                            ' returned to normal
                            m_oME.ResizeMode = moDefaultResizeMode
                            ' The default resize mode comes back, and for resizable windows the
                            ' Max button returns (if allowed) while Restore is hidden.
                            m_oME.WindowStyle = Windows.WindowStyle.None
                            mMyWindowState = WindowState.Normal
                            If moDefaultResizeMode = ResizeMode.CanResize Or _
                                    moDefaultResizeMode = ResizeMode.CanResizeWithGrip Then

                                If mbCanMaximize Then
                                    MaxButton.Visibility = System.Windows.Visibility.Visible
                                Else
                                    MaxButton.Visibility = System.Windows.Visibility.Collapsed

                                End If
                                RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                            End If
                        End If
                    End If
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A single press drags the window; two left presses less than 200 ms apart toggle maximise
    ''' instead, if that is allowed.
    ''' </summary>
    Private Sub gHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gHeader.MouseDown, _
                                                FormHeaderCaption.MouseDown, FormSubHeaderCaption.MouseDown, _
                                                imgLogo.MouseDown


        '  This stops the preview popping up every time the screen is clicked.
        '  As this does not apply to magic buttons stop now nothing is changing other than clicking on the header.

        Try
            ' The host's KillMyTimers is called with False, and any error it raises is ignored.
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try

        Me.gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim lTicks As Long = Now.Ticks
            ' If the clock has gone backwards, only the timestamp is reset, so this press neither
            ' drags nor toggles.
            If lTicks < Me.mnLastHeaderLeftButtonUp Then
                Me.mnLastHeaderLeftButtonUp = lTicks
            Else
                ' Ticks are 100 ns, so dividing by 10000 gives milliseconds. Example: presses at
                ' 1,000,000 and 2,500,000 ticks are 150 ms apart, which counts as a double click;
                ' the first press ever measures against 0 and always drags.
                Dim lNum As Long = (lTicks - Me.mnLastHeaderLeftButtonUp) / 10000
                Dim lgbHeaderDoubleClicked As Boolean
                If lNum < 200 Then
                    lgbHeaderDoubleClicked = True
                Else
                    lgbHeaderDoubleClicked = False
                End If
                mnLastHeaderLeftButtonUp = lTicks
                If lgbHeaderDoubleClicked = False Then
                    ' DragMove needs the left button to be down, which the check above guarantees.
                    Me.m_oME.DragMove()
                Else
                    Me.gbHeaderDoubleClicked = True
                    If mbCanMaximize Then
                        Me.ToggleMax()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub gHeader_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gHeader.MouseUp

        '  Same comments as above
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try

        If Me.gbHeaderDoubleClicked Then
            ' The press already toggled the window state, so the release only clears the flag.
            Me.gbHeaderDoubleClicked = False
        End If
    End Sub

    ''' <summary>
    ''' The host's timers are stopped and preview cleared, then Cancelled is set and HandleCancel
    ''' called; each step has its own Try, so one failure does not stop the next.
    ''' </summary>
    Private Sub XButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles XButton.Click
        ' Kill our timer -
        Try
            m_oMEObj.KillMyTimers(True)
        Catch
        End Try
        Try
            m_oMEObj.Cancelled = True
        Catch ex As Exception
        End Try
        Try
            m_oMEObj.HandleCancel()
        Catch ex As Exception
        End Try
        ' Saving runs before Close so the stored values describe the window while it is still
        ' open; Close then triggers Window_Closing, which closes the preview.
        If FormClosed Then
            SaveWindowState()
            m_oME.Close()
        End If

    End Sub

    ''' <summary>
    ''' Max and Restore share ToggleMax, which decides the direction from mMyWindowState rather than
    ''' from the button clicked.
    ''' </summary>
    Private Sub MaxButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MaxButton.Click
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        Me.ToggleMax()

    End Sub

    Private Sub RestoreButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RestoreButton.Click
        Try
            m_oMEObj.KillMyTimers(False)
        Catch
        End Try
        Me.ToggleMax()
    End Sub

    ''' <summary>
    ''' Switches between the saved normal rectangle and the full working area of the screen that
    ''' holds the window's corner, then saves the new state.
    ''' </summary>
    Sub ToggleMax()
        If mMyWindowState = WindowState.Maximized Then
            ' Restoring always brings back the resize grip and the last rectangle recorded when
            ' the window was maximised.
            m_oME.ResizeMode = ResizeMode.CanResizeWithGrip
            m_oME.WindowStyle = Windows.WindowStyle.None
            mMyWindowState = WindowState.Normal
            mbProgrammaticalSizeChange = True
            m_oME.Left = mnNormalLeft
            m_oME.Top = mnNormalTop
            m_oME.Width = mnNormalWidth
            m_oME.Height = mnNormalHeight
            RestoreButton.Visibility = System.Windows.Visibility.Collapsed
            If mbCanMaximize Then
                MaxButton.Visibility = System.Windows.Visibility.Visible
            Else
                MaxButton.Visibility = System.Windows.Visibility.Collapsed
            End If
            mbProgrammaticalSizeChange = False
        Else
            ' The current rectangle is kept so that a later restore returns to it.
            mnNormalLeft = m_oME.Left
            mnNormalTop = m_oME.Top
            mnNormalHeight = m_oME.Height
            mnNormalWidth = m_oME.Width
            m_oME.ResizeMode = ResizeMode.NoResize

            For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                ' Uses inclusive upper bounds, unlike DoLoaded. Example: with the primary area at
                ' 0 to 1920 and a second screen from 1920, Left 1915 matches the primary here,
                ' while DoLoaded's test would pick the second screen.
                If m_oME.Left >= s.WorkingArea.Left - 5 And _
                        m_oME.Left <= s.WorkingArea.Left + s.WorkingArea.Width - 5 And _
                        m_oME.Top >= s.WorkingArea.Top - 5 And _
                        m_oME.Top <= s.WorkingArea.Top + s.WorkingArea.Height - 5 Then
                    mbProgrammaticalSizeChange = True
                    m_oME.Left = s.WorkingArea.Left
                    m_oME.Width = s.WorkingArea.Right - s.WorkingArea.Left
                    m_oME.Top = s.WorkingArea.Top
                    m_oME.Height = s.WorkingArea.Bottom - s.WorkingArea.Top
                    mMyWindowState = WindowState.Maximized
                    If mbCanMaximize Then
                        RestoreButton.Visibility = System.Windows.Visibility.Visible
                    Else
                        RestoreButton.Visibility = System.Windows.Visibility.Collapsed
                    End If
                    MaxButton.Visibility = System.Windows.Visibility.Collapsed
                    mbProgrammaticalSizeChange = False
                    SaveWindowState()
                    ' This branch saves before returning, so the SaveWindowState at the end does
                    ' not run for it.
                    Return
                End If
            Next

            ' When no screen matches, the window fills the primary screen's working area.
            mbProgrammaticalSizeChange = True
            m_oME.Left = My.Computer.Screen.WorkingArea.Left
            m_oME.Width = My.Computer.Screen.WorkingArea.Right - My.Computer.Screen.WorkingArea.Left
            m_oME.Top = My.Computer.Screen.WorkingArea.Top
            m_oME.Height = My.Computer.Screen.WorkingArea.Bottom - My.Computer.Screen.WorkingArea.Top
            mMyWindowState = WindowState.Maximized
            If mbCanMaximize Then
                RestoreButton.Visibility = System.Windows.Visibility.Visible
            Else
                RestoreButton.Visibility = System.Windows.Visibility.Collapsed
            End If
            MaxButton.Visibility = System.Windows.Visibility.Collapsed
            mbProgrammaticalSizeChange = False
        End If
        SaveWindowState()
    End Sub

    Private Sub MinButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MinButton.Click
        ' A hidden Min button, as when CanMinimize is False, makes the click do nothing.
        If MinButton.Visibility = System.Windows.Visibility.Visible Then
            Try
                m_oMEObj.KillMyTimers(False)
            Catch
            End Try
            m_oME.WindowStyle = Windows.WindowStyle.None
            mMyWindowState = WindowState.Minimized
            ' Minimising uses the real WindowState. mMyWindowState is no longer Maximized
            ' afterwards, so a later ToggleMax maximises the window rather than restoring it.
            m_oME.WindowState = WindowState.Minimized
        End If
    End Sub

End Class
