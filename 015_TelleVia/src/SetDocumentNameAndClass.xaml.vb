' Shows a dialog where the user edits the name and class of one DocumentToGenerate, with the
' matter's code, client and description shown in a header. The preview of the document can appear
' inline, where it expands, collapses and can be pinned, or in a separate docked-out window. The
' constructor fills the controls and restores layout choices from the application registry key,
' AfterLoad sets focus and may schedule a dock-out, and OK or Cancel saves window state and
' closes. Only HandleAccepted writes back to the document object. The Refocus handler on the
' shared TellaNo event is added in New and removed when the dialog is accepted or cancelled.
Option Explicit On

Imports KHCommonControls
Imports SolveTra


Partial Friend Class SetDocumentNameAndClassDialog
    Inherits System.Windows.Window
    Implements IDialog




    ''' <summary>
    ''' The document being edited. The preview calls read it, and HandleAccepted writes its Name and
    ''' DocClass back.
    ''' </summary>
    Private moDTG As DocumentToGenerate
    ''' <summary>
    ''' These three values are used only to fill the matter header text blocks.
    ''' </summary>
    Private msCaseCode As String
    Private msMatterDescription As String
    Private msClientName As String
    ''' <summary>
    ''' Recreated on each Refocus call and discarded on its first tick, so at most one window
    ''' activation is pending at a time.
    ''' </summary>
    Private WithEvents dtReFocus As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot timer created by AfterLoad in docked-out mode. Its tick runs btnDockOut_Click after
    ''' AfterLoad has returned.
    ''' </summary>
    Private WithEvents dtDockoutAtStart As System.Windows.Forms.Timer
    ''' <summary>
    ''' Set at the end of AfterLoad, so a later call cannot create a second start-up dock-out timer.
    ''' </summary>
    Private mbLoaded As Boolean = False


#Region " Implement IDialog members "

    Public Sub AfterLoad() Implements IDialog.AfterLoad

        ' Cancelled starts True, so any close that does not pass through HandleAccepted is
        ' reported as a cancel.
        Cancelled = True
        btnOpenPrecedent.ToolTip = "Open the Precedent for which you are changing the document name." & vbCrLf & vbCrLf & _
                                   "Please note that if you make changes to the Precedent while you are generating documents the changes will not apply to the documents you are currently generating." & vbCrLf & vbCrLf & _
                                   "If you wish to generate documents based on the modified precedent, please re-start the Document Generation process."
        ' The name and the document value are trimmed separately, e.g. Name " Lease " and Document
        ' "L1.doc" display as "Lease (L1.doc)".
        rPrecedentType.Text = moDTG.Name.Trim & " (" & moDTG.Document.Trim & ")"

        ' Only the exact value "no" previews inline here. Any other value takes the timer path,
        ' and only when no start-up timer exists yet.
        If TellaNo.ShowDockedOutPreview = "no" Then
            TellaNo.DoPreview(pvPreview, moDTG)
        ElseIf dtDockoutAtStart Is Nothing Then
            If Not (mbLoaded) Then
                dtDockoutAtStart = New System.Windows.Forms.Timer
                dtDockoutAtStart.Interval = 100
                dtDockoutAtStart.Start()
            End If
        End If
        mbLoaded = True
        ' The whole current name is selected, so typing replaces it rather than appending to it.
        txtDocumentName.Focus()
        txtDocumentName.SelectionStart = 0
        txtDocumentName.SelectionLength = Len(txtDocumentName.Text)

    End Sub

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        moDTG.Name = txtDocumentName.Text.Trim()

        ' The spaced forms are removed before the bare "?", so the spaces next to a question mark
        ' go with it. For example, "Lease ? Draft" becomes "LeaseDraft" and "? Lease" becomes
        ' "Lease". The result is not trimmed again.
        moDTG.Name = moDTG.Name.Replace(" ? ", "")
        moDTG.Name = moDTG.Name.Replace(" ?", "")
        moDTG.Name = moDTG.Name.Replace("? ", "")
        moDTG.Name = moDTG.Name.Replace("?", "")

        ' btnOk_Click has already checked that this value is not empty.
        moDTG.DocClass = cmbDocumentClass.EditValue
        Cancelled = False
        SaveWindowState()
        ' The handler is detached before closing, so later TellaNo.Refocus events no longer reach
        ' this closed dialog.
        RemoveHandler TellaNo.Refocus, AddressOf Me.Refocus
        Me.Close()

    End Sub


    ''' <summary>
    ''' Cancel leaves the document object untouched and only records Cancelled and the window state.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        SaveWindowState()
        RemoveHandler TellaNo.Refocus, AddressOf Me.Refocus
        Me.Close()

    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

        dcLoad.SaveWindowState()

    End Sub

#End Region


    Public Sub New(ByVal oDTG As DocumentToGenerate, ByVal sCaseCode As String, ByVal sMatterDescription As String, ByVal sClientName As String)

        ' The previewer is assigned before InitializeComponent creates the dialog's controls.
        ZenroTro.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()

        ' This call is required by the designer.
        InitializeComponent()

        tbMatterLabel.Text = TellaNo.MatterLabel


        ' Add any initialization after the InitializeComponent() call.
        moDTG = oDTG
        msCaseCode = sCaseCode
        msMatterDescription = sMatterDescription
        msClientName = sClientName

        'Matter Header details
        tbMatterCode.Text = msCaseCode
        tbClientName.Text = msClientName
        tbMatterDescription.Text = msMatterDescription

        rMatterLabel1.Text = TellaNo.MatterLabel
        rMatterLabel2.Text = TellaNo.MatterLabel

        Try
            ' If this assignment throws, the combo stays empty, and btnOk_Click then refuses to
            ' accept until the user picks a class.
            cmbDocumentClass.EditValue = oDTG.DocClass

        Catch

        End Try

        Dim sDocumentName As String = oDTG.Name
        txtDocumentName.Text = sDocumentName
        Dim oApplicationReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Dim sPositionDetails As String = "Top"
        Try
            ' A missing value returns "Top", and a failed read leaves the "Top" default in place.
            sPositionDetails = CStr(oApplicationReg.GetValue("NetDocGenPositionDetails", "Top"))
        Catch

        End Try
        'did you want to set the Position
        If sPositionDetails <> "Tooltip" Then
            MoveDetailsToTop(Nothing, Nothing)
        Else
            MoveDetailsToTooltip(Nothing, Nothing)
        End If

        ' In docked-out mode the pinned flag is reset to False and all inline preview controls are
        ' hidden. AfterLoad's timer then performs the dock-out.
        If TellaNo.ShowDockedOutPreview = "yes" Then
            oApplicationReg.SetValue("SetDocumentNameAndClassPinned", "False", Microsoft.Win32.RegistryValueKind.String)
            gPreview.Visibility = Windows.Visibility.Collapsed
            btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
            btnDockOut.Visibility = Windows.Visibility.Collapsed
            gShowPreview.Visibility = Windows.Visibility.Collapsed
        Else
            ' Passing a Nothing sender makes ClosePreview collapse the preview even when it is
            ' pinned. It returns early if the preview is already collapsed.
            ClosePreview(Nothing, Nothing)
            ' A preview pinned in the last session is reopened and pinned again.
            If CStr(oApplicationReg.GetValue("SetDocumentNameAndClassPinned", "False")) = "True" Then
                OpenPreview(Nothing, Nothing)
                PinPreview(Nothing, Nothing)
            End If
        End If
        AddHandler TellaNo.Refocus, AddressOf Me.Refocus
        dcLoad.DoLoaded(Me)
    End Sub


    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' If the trimmed name or the class is empty, the click does nothing and the dialog stays
        ' open without any message.
        If Not String.IsNullOrEmpty(txtDocumentName.Text.Trim) AndAlso Me.cmbDocumentClass IsNot Nothing AndAlso Not (String.IsNullOrEmpty(Me.cmbDocumentClass.EditValue)) Then
            HandleAccepted()
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()

    End Sub

    Private Sub btnOpenPrecedent_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOpenPrecedent.Click
        ' Raises both events for this document. Nothing on the dialog changes.
        TellaNo.RaiseLaunchDocument(moDTG)
        TellaNo.RaiseStartDocAssist()

    End Sub

    ''' <summary>
    ''' Collapses the inline preview, shrinks the window to its content height with maximize
    ''' disabled, and passes the preview to TellaNo.DoDockout. DockinPreview is subscribed so the
    ''' docked window can hand the preview back.
    ''' </summary>
    Private Sub btnDockOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDockOut.Click
        ' Hide Preview and preview button
        gPreview.Visibility = Windows.Visibility.Collapsed
        btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
        btnDockOut.Visibility = Windows.Visibility.Collapsed
        gShowPreview.Visibility = Windows.Visibility.Collapsed
        Dim win As System.Windows.Window = System.Windows.Window.GetWindow(Me)
        win.MinHeight = 0
        win.SizeToContent = SizeToContent.Height

        dcLoad.CanMaximize = False
        dcLoad.Reset()
        dcLoad.DoLoaded(win)

        TellaNo.DoDockout(Me.Owner, moDTG)
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf Me.DockinPreview

    End Sub

    ''' <summary>
    ''' Saves the docked-out window's state, unsubscribes, and clears the shared reference before
    ''' closing that window. The dialog is left showing only the collapsed show-preview control.
    ''' </summary>
    Private Sub DockinPreview()
        If TellaNo.moDockedOutPreview IsNot Nothing Then
            TellaNo.moDockedOutPreview.SaveWindowState()
            RemoveHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf Me.DockinPreview
            Dim oDockedOut As DockedOutPreviewDialog = TellaNo.moDockedOutPreview
            ' Once the shared reference is cleared, the guard above turns a repeated call into a
            ' no-op.
            TellaNo.moDockedOutPreview = Nothing
            oDockedOut.Close()
            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
            Me.btnDockOut.Visibility = Windows.Visibility.Collapsed
            Me.gShowPreview.Visibility = Windows.Visibility.Visible
            ClosePreview(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Any pending timer is discarded before a new one starts. Several calls within 100 ms
    ''' therefore produce a single activation, 100 ms after the last call.
    ''' </summary>
    Private Sub Refocus()
        If Not (dtReFocus Is Nothing) Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If
        dtReFocus = New System.Windows.Forms.Timer
        dtReFocus.Interval = 100
        dtReFocus.Start()
    End Sub

    ''' <summary>
    ''' Subscribes again to the docked window's dock-in event. It re-previews only when that window
    ''' holds a different DocumentToGenerate instance, compared by reference, and then schedules a
    ''' refocus.
    ''' </summary>
    Private Sub dcLoad_SetPreviewHandler() Handles dcLoad.SetPreviewHandler
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf Me.DockinPreview        'change the docuement to preview.....
        If TellaNo.moDockedOutPreview.DTG IsNot moDTG Then
            TellaNo.DoPreview(pvPreview, moDTG)
        End If
        Refocus()
    End Sub

    ''' <summary>
    ''' One-shot handler: the timer is dropped first, then the window hosting this dialog is
    ''' activated.
    ''' </summary>
    Private Sub dtReFocus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtReFocus.Tick
        If Not (dtReFocus Is Nothing) Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If
        Dim win As System.Windows.Window = System.Windows.Window.GetWindow(Me)
        win.Activate()

    End Sub

    ''' <summary>
    ''' Errors from Stop and Dispose are swallowed, and the field is cleared in every case before
    ''' the dock-out runs as if the button had been clicked.
    ''' </summary>
    Private Sub dtDockoutAtStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtDockoutAtStart.Tick
        If dtDockoutAtStart IsNot Nothing Then
            Try
                dtDockoutAtStart.Stop()
            Catch

            End Try
            Try
                dtDockoutAtStart.Dispose()
            Catch

            End Try
        End If
        dtDockoutAtStart = Nothing
        btnDockOut_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Expands the inline preview to a fixed height of 400 with manual sizing and maximize allowed.
    ''' Which buttons appear depends on the authorisations.
    ''' </summary>
    Private Sub OpenPreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        'Hide open precedent button depending on security
        Dim oAuthorisations As HandlerAuthorisations = Nothing
        oAuthorisations = TellaNo.MyAuthorisations

        gPreview.Visibility = Windows.Visibility.Visible
        If Not (oAuthorisations Is Nothing) Then
            ' The authorisation value decides whether the button shows. With no authorisations
            ' object, the button is shown.
            btnOpenPrecedent.Visibility = oAuthorisations.ShowOpenPrecedents
        Else
            btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If


        btnDockOut.Visibility = Windows.Visibility.Visible
        gShowPreview.Visibility = Windows.Visibility.Collapsed
        gPinPreview.Visibility = Windows.Visibility.Visible
        gUnPinPreview.Visibility = Windows.Visibility.Collapsed
        Dim iTop As Integer
        ' A NaN position counts as 0, and a position of 0 gets no shift below.
        If System.Double.IsNaN(System.Windows.Window.GetWindow(Me).Top) Then
            iTop = 0
        Else
            iTop = CInt(System.Windows.Window.GetWindow(Me).Top)
        End If
        Dim iLeft As Integer
        If System.Double.IsNaN(System.Windows.Window.GetWindow(Me).Left) Then
            iLeft = 0
        Else
            iLeft = CInt(System.Windows.Window.GetWindow(Me).Left)
        End If
        System.Windows.Window.GetWindow(Me).SizeToContent = Windows.SizeToContent.Manual
        System.Windows.Window.GetWindow(Me).Height = 400

        'Add a minimumHeight
        System.Windows.Window.GetWindow(Me).MinHeight = 400

        dcLoad.CanMaximize = True
        dcLoad.Reset()
        dcLoad.DoLoaded(System.Windows.Window.GetWindow(Me))

        ' The 3-pixel shift up and left undoes ClosePreview's 3-pixel shift down and right. For
        ' example, Top 100 opens at 97 and closes back at 100. A position of 2 or less is not
        ' shifted.
        If iTop > 2 Then
            System.Windows.Window.GetWindow(Me).Top = iTop - 3
        End If
        If iLeft > 2 Then
            System.Windows.Window.GetWindow(Me).Left = iLeft - 3
        End If
        TellaNo.DoPreview(pvPreview, moDTG)

        ' While the preview is open, moving the mouse over the top of the dialog closes it unless
        ' it is pinned.
        AddHandler gTopOfDialog.MouseEnter, AddressOf Me.ClosePreview
    End Sub

    ''' <summary>
    ''' A mouse event closes the preview only when it is unpinned. A call with a Nothing sender
    ''' always closes it.
    ''' </summary>
    Private Sub ClosePreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)

        'If the preview is not visible then exit the SUB 
        If (gPreview.Visibility = Windows.Visibility.Collapsed) Then Exit Sub
        If (Me.gUnPinPreview.Visibility <> Windows.Visibility.Visible) OrElse (sender Is Nothing) Then
            gPreview.Visibility = Windows.Visibility.Collapsed
            btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
            btnDockOut.Visibility = Windows.Visibility.Collapsed
            gShowPreview.Visibility = Windows.Visibility.Visible
            gPinPreview.Visibility = Windows.Visibility.Collapsed
            gUnPinPreview.Visibility = Windows.Visibility.Collapsed
            Dim iTop As Integer = CInt(System.Windows.Window.GetWindow(Me).Top)
            Dim iLeft As Integer = CInt(System.Windows.Window.GetWindow(Me).Left)
            Dim win As System.Windows.Window = System.Windows.Window.GetWindow(Me)
            win.MinHeight = 0
            win.SizeToContent = SizeToContent.Height

            dcLoad.CanMaximize = False
            dcLoad.Reset()
            dcLoad.DoLoaded(win)

            ' The position read before dcLoad.DoLoaded is applied again after it, shifted 3 pixels
            ' to mirror OpenPreview.
            System.Windows.Window.GetWindow(Me).Top = iTop + 3
            System.Windows.Window.GetWindow(Me).Left = iLeft + 3

            ' Detached here so mouse-enter does nothing until OpenPreview attaches it again.
            RemoveHandler gTopOfDialog.MouseEnter, AddressOf Me.ClosePreview
        End If
    End Sub

    ''' <summary>
    ''' While pinned, the dock-out and open-precedent buttons are hidden, and the pinned state is
    ''' persisted so the next dialog reopens the preview.
    ''' </summary>
    Private Sub PinPreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        gPinPreview.Visibility = Windows.Visibility.Collapsed
        gUnPinPreview.Visibility = Windows.Visibility.Visible
        btnDockOut.Visibility = Windows.Visibility.Collapsed
        btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
        RegCode.GetAppRegistryKey().SetValue("SetDocumentNameAndClassPinned", "True", Microsoft.Win32.RegistryValueKind.String)
    End Sub
    Private Sub UnPinPreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        gPinPreview.Visibility = Windows.Visibility.Visible
        gUnPinPreview.Visibility = Windows.Visibility.Collapsed
        btnDockOut.Visibility = Windows.Visibility.Visible
        'Hide open precedent button depending on security
        Dim oAuthorisations As HandlerAuthorisations = Nothing
        oAuthorisations = TellaNo.MyAuthorisations

        If Not (oAuthorisations Is Nothing) Then
            ' The same authorisation rule as OpenPreview decides whether the open-precedent button
            ' returns on unpin.
            btnOpenPrecedent.Visibility = oAuthorisations.ShowOpenPrecedents
        Else
            btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If
        RegCode.GetAppRegistryKey().SetValue("SetDocumentNameAndClassPinned", "False", Microsoft.Win32.RegistryValueKind.String)
    End Sub


    Private Sub MoveDetailsToTooltip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        'Ensure the rogram is in the position we expect
        If gMatterDetails.Parent Is gMatterDetailsTop Then
            gMatterDetailsTop.Children.Remove(gMatterDetails)
            gMatterDetailsToolTip.Children.Add(gMatterDetails)
            'Lets remember the setting
            RegCode.GetAppRegistryKey().SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)

        End If
        gMoveToTooltip.Visibility = Windows.Visibility.Collapsed
        gMoveToTopOfDialog.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub MoveDetailsToTop(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        'Ensure the rogram is in the position we expect
        If gMatterDetails.Parent Is gMatterDetailsToolTip Then
            gMatterDetailsToolTip.Children.Remove(gMatterDetails)
            gMatterDetailsTop.Children.Add(gMatterDetails)
            'Lets remember the setting
            RegCode.GetAppRegistryKey().SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
        End If
        gMoveToTooltip.Visibility = Windows.Visibility.Visible
        gMoveToTopOfDialog.Visibility = Windows.Visibility.Collapsed
    End Sub

End Class
