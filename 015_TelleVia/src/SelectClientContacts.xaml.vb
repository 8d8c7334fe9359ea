' Shows a dialog in which the user ticks the contacts of one case to use for a document being
' generated, with an optional preview of that document. The constructor fills in the case and
' client labels and restores the details position and the preview pin state from the application
' registry key. AfterLoad must then run to load the contacts, because the list view, the search
' filter and SelectedClientContacts all read moCompleteList. Selection is held on each contact's
' Selected flag, so filtering the view never drops a choice. One-shot timers debounce the search,
' defer the edit dialog and re-activate the window.
Imports Microsoft
Friend Class SelectClientContactsWindow
    Implements IDialog
    ''' <summary>
    ''' Holds the full contact list for the case and stays Nothing until AfterLoad. The list view
    ''' may show only a filtered subset, but the result, select all and unselect all always work on
    ''' this list.
    ''' </summary>
    Private moCompleteList As List(Of ClientContact) = Nothing
    Private msCaseCode As String
    Private moDTG As DocumentToGenerate

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new Timer attaches its Tick handler and
    ''' setting the field to Nothing detaches it. Each timer is thrown away on its first tick.
    ''' </summary>
    Private WithEvents dtReloadSearch As System.Windows.Forms.Timer
    Private WithEvents dtEditClientContact As System.Windows.Forms.Timer
    Private WithEvents dtReFocus As System.Windows.Forms.Timer
    ''' <summary>
    ''' Set together with Cancelled by the Skip button, so the caller can tell a skip apart from a
    ''' plain cancel.
    ''' </summary>
    Public Property Skip As Boolean = False

    ''' <summary>
    ''' Builds a new list on every read from the full list, not the visible one, so contacts hidden
    ''' by the current search are still returned. It returns an empty list if nothing has been
    ''' loaded yet.
    ''' </summary>
    Public ReadOnly Property SelectedClientContacts As List(Of ClientContact)
        Get
            BusyOrNot.SetBusy()
            Dim oList As List(Of ClientContact) = moCompleteList
            Dim oReturn As New List(Of ClientContact)
            If Not oList Is Nothing Then
                For Each oItem In oList
                    If oItem.Selected Then
                        oReturn.Add(oItem)
                    End If
                Next
            End If
            Return oReturn
        End Get
    End Property
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        moCompleteList = ClientContact.ListClients(msCaseCode)
        lvClientContacts.ItemsSource = moCompleteList
        ' Starts as True so that closing the window any way other than OK counts as a cancel.
        Cancelled = True
        ' Attached only once the list exists, because the debounced filter iterates
        ' moCompleteList.
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        btnOpenPrecedent.ToolTip = "Show the Precedent for which you are selecting these contacts." & vbCrLf & vbCrLf &
            "Please note that if you make changes to the Precedent while you are generating documents " &
            "the changes will not apply to the documents you are currently generating." & vbCrLf & vbCrLf &
            "If you wish to generate documents based on the modified precedent, please re-start the Document Generation process."
        rPrecedentType.Text = moDTG.Name.Trim & " (" & moDTG.Document.Trim & ")"
        ' The preview is drawn inline here only when the docked-out preview is turned off.
        If TellaNo.ShowDockedOutPreview = "no" Then
            TellaNo.DoPreview(pvPreview, moDTG)
        End If
    End Sub


    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        SaveWindowState()
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        SaveWindowState()
        Me.Close()
    End Sub

    Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub
    Sub New(sCaseCode As String, oDTG As DocumentToGenerate)

        ' This call is required by the designer.

        ZenroTro.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        rMatterLabel1.Text = TellaNo.MatterLabel
        rMatterLabel2.Text = TellaNo.MatterLabel
        tbMatterLabel.Text = TellaNo.MatterLabel
        tbMatterCode.Text = TellaNo.CaseCode
        tbClientName.Text = TellaNo.ClientName
        tbMatterDescription.Text = TellaNo.MatterDescription

        Me.Title = "Select " & TellaNo.ClientLabel & " Contact(s)"
        rClientLabel1.Text = TellaNo.ClientLabel
        rClientLabel2.Text = TellaNo.ClientLabel

        msCaseCode = sCaseCode
        moDTG = oDTG
        ' If reading the saved position fails, the value stays "Top". Only the exact value
        ' "Tooltip" puts the case details into the tooltip.
        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Dim sDetailsPosition As String = "Top"
        Try
            sDetailsPosition = oKey.GetValue("NetDocGenPositionDetails", "Top")
        Catch
        End Try
        If sDetailsPosition <> "Tooltip" Then
            MoveDetailsToTop(Nothing, Nothing)
        Else
            MoveDetailsToTooltip(Nothing, Nothing)
        End If

        'Default to Preview Tab
        If TellaNo.ShowDockedOutPreview = "yes" Then
            oKey.SetValue("SelectClientContactsPinned", "False", Microsoft.Win32.RegistryValueKind.String)
            pvPreview.Visibility = Visibility.Collapsed
            gPreviewToggle.Visibility = Visibility.Collapsed
            Dim oSkin As KHSkins.AppSkin = Nothing
            If Not Application.Current Is Nothing AndAlso Not Application.Current.Resources Is Nothing Then
                If Application.Current.Resources.Contains("MyAppSkin") Then
                    Try
                        oSkin = TryCast(Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
                    Catch
                    End Try
                End If
                If Not oSkin Is Nothing Then
                    Me.MinWidth = 2 * oSkin.DefaultButtonWidth250
                End If
            End If

        Else
            gPreviewToggle.Visibility = Visibility.Visible
            ' The preview starts collapsed. If the stored pin state is "True" it is reopened and
            ' pinned, and that makes gUnPinPreview visible, which later ClosePreview calls check.
            ClosePreview(Nothing, Nothing)
            Dim sPinned As String = oKey.GetValue("SelectClientContactsPinned", "False")
            If sPinned = "True" Then
                OpenPreview(Nothing, Nothing)
                PinPreview(Nothing, Nothing)
            End If
        End If

        ' Subscribes to the shared refocus event. The Closed handler removes this subscription.
        AddHandler TellaNo.Refocus, AddressOf Refocus

        dcLoad.DoLoaded(Me)

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnSkip_Click(sender As Object, e As RoutedEventArgs) Handles btnSkip.Click
        Skip = True
        HandleCancel()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>
    ''' The warning appears at once, but each change restarts a 500 ms timer. Typing "smi" quickly
    ''' therefore gives one filter pass, 500 ms after the last key.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not String.IsNullOrEmpty(txtSearch.Text) Then
            tbWarning.Text = "Please note that you are looking at a filtered list. If you selected items that are not currently displayed they will still be processed."
        Else
            tbWarning.Text = String.Empty
        End If
        If Not dtReloadSearch Is Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If
        dtReloadSearch = New System.Windows.Forms.Timer
        dtReloadSearch.Interval = 500
        dtReloadSearch.Start()
    End Sub

    Private Sub dtReloadSearch_Tick(sender As Object, e As EventArgs) Handles dtReloadSearch.Tick
        Dim oList As List(Of ClientContact)
        If Not dtReloadSearch Is Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If
        ' Empty search text clears Search on every contact and rebinds the full list.
        If String.IsNullOrEmpty(txtSearch.Text) Then
            For Each oCC As ClientContact In moCompleteList
                oCC.Search = String.Empty
            Next
            lvClientContacts.ItemsSource = moCompleteList
        Else
            oList = New List(Of ClientContact)
            Dim bItemIsMine As Boolean = False

            ' Stores the text on each contact and does a case-insensitive substring match against
            ' FirstName, Surname, WorkPhone and Address in that order, stopping at the first hit.
            ' For example, "smi" keeps a contact with Surname "Smith".
            For Each oCC As ClientContact In moCompleteList
                oCC.Search = txtSearch.Text
                bItemIsMine = False
                If Not String.IsNullOrEmpty(oCC.Search) Then
                    bItemIsMine = False
                    If oCC.FirstName.IndexOf(oCC.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bItemIsMine = True
                    If Not bItemIsMine Then
                        If oCC.Surname.IndexOf(oCC.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bItemIsMine = True
                    End If
                    If Not bItemIsMine Then
                        If oCC.WorkPhone.IndexOf(oCC.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bItemIsMine = True
                    End If
                    If Not bItemIsMine Then
                        If oCC.Address.IndexOf(oCC.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bItemIsMine = True
                    End If
                End If
                If bItemIsMine Then oList.Add(oCC)
            Next
            ' Only the visible list is replaced. Selected flags stay on the shared contact
            ' objects.
            lvClientContacts.ItemsSource = oList
        End If
    End Sub

    Private Sub btnOpenPrecedent_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenPrecedent.Click
        TellaNo.RaiseLaunchDocument(moDTG)
        TellaNo.RaiseStartDocAssist()

    End Sub

    ''' <summary>
    ''' Runs after the maintenance request returns. The handler is detached while the search is
    ''' cleared so that clearing it does not restart the filter timer. The full list is then
    ''' reloaded so that added or changed contacts appear.
    ''' </summary>
    Private Sub AddMaintainClientContact(sender As Object, e As MouseButtonEventArgs)
        TellaNo.RaiseMaintainClientContacts(GetWindow(Me))
        RemoveHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        txtSearch.Text = String.Empty
        moCompleteList = ClientContact.ListClients(msCaseCode)
        lvClientContacts.ItemsSource = moCompleteList
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
    End Sub
    ''' <summary>
    ''' The contact comes from the data context of the clicked element, and clicks that do not land
    ''' on a contact give Nothing and are ignored. The edit itself runs from a 100 ms timer that
    ''' carries the contact in its Tag, after this event has returned.
    ''' </summary>
    Private Sub lvCaseAssociates_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvClientContacts.MouseDoubleClick
        Dim oCC As ClientContact = Nothing
        Try
            oCC = TryCast(e.OriginalSource.DataContext, ClientContact)
        Catch
        End Try
        If Not oCC Is Nothing Then
            If Not dtEditClientContact Is Nothing Then
                dtEditClientContact.Interval = 1000000
                dtEditClientContact.Stop()
                dtEditClientContact.Enabled = False
                dtEditClientContact = Nothing
            End If
            dtEditClientContact = New System.Windows.Forms.Timer
            dtEditClientContact.Interval = 100
            dtEditClientContact.Tag = oCC
            dtEditClientContact.Start()
        End If
    End Sub

    ''' <summary>
    ''' The contact is taken from the Tag and the timer is discarded before editing, so one
    ''' double-click opens one edit.
    ''' </summary>
    Private Sub dtEditClientContact_Tick(sender As Object, e As EventArgs) Handles dtEditClientContact.Tick
        Dim oCC As ClientContact = Nothing
        If Not dtEditClientContact Is Nothing Then
            Try
                oCC = TryCast(dtEditClientContact.Tag, ClientContact)
            Catch
            End Try
            dtEditClientContact.Interval = 1000000
            dtEditClientContact.Stop()
            dtEditClientContact.Enabled = False
            dtEditClientContact = Nothing
            If oCC Is Nothing Then Exit Sub
        End If
        Dim sDOB As String
        Dim sMarriageDate As String
        Dim sDateOfDeath As String
        ' Comparing a Date with Nothing tests for the default date, which is treated as unset and
        ' sent as empty text. Otherwise 5 March 1980 is sent as "05 Mar 1980 00:00:00" under an
        ' English culture.
        If oCC.Dob = Nothing Then
            sDOB = String.Empty
        Else
            sDOB = oCC.Dob.ToString("dd MMM yyyy") & " 00:00:00"
        End If
        If oCC.MarriageDate = Nothing Then
            sMarriageDate = String.Empty
        Else
            sMarriageDate = oCC.MarriageDate.ToString("dd MMM yyyy") & " 00:00:00"
        End If
        If oCC.DateOfDeath = Nothing Then
            sDateOfDeath = String.Empty
        Else
            sDateOfDeath = oCC.DateOfDeath.ToString("dd MMM yyyy") & " 00:00:00"
        End If

        TellaNo.RaiseEditClientContact(GetWindow(Me), oCC.ClientCode, oCC.Initials, oCC.FullName, oCC.HomePhone, oCC.WorkPhone,
          oCC.Mobile, oCC.FirstName, oCC.Surname, oCC.Salutation, oCC.PPSNo, oCC.Title,
          oCC.FullAddress, oCC.EmailAddress, sDOB, sMarriageDate, oCC.Occupation, sDateOfDeath,
          oCC.MaritalStatus, oCC.FaxNumber, oCC.PostalCode, oCC.County, oCC.Seq)
        ' The list is reloaded to pick up the edits. The edited contact is then found again by
        ' Seq, not by reference, and highlighted.
        moCompleteList = ClientContact.ListClients(msCaseCode)
        lvClientContacts.ItemsSource = moCompleteList
        For Each oCC1 As ClientContact In moCompleteList
            If oCC1.Seq = oCC.Seq Then
                lvClientContacts.UnselectAll()
                lvClientContacts.SelectedItem = oCC1
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hides the inline preview, hands it to the docked-out window and listens for that window
    ''' asking to dock back in.
    ''' </summary>
    Private Sub btnDockOut_Click(sender As Object, e As RoutedEventArgs) Handles btnDockOut.Click
        gPreviewToggle.Visibility = Visibility.Collapsed
        pvPreview.Visibility = Visibility.Collapsed
        TellaNo.DoDockout(Me.Owner, moDTG)
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
    End Sub

    ''' <summary>
    ''' Unsubscribes and clears the shared reference before closing the docked-out window, so
    ''' nothing reuses a closed dialog. The window height is then fixed at 400 with manual sizing,
    ''' and the preview is redrawn inline.
    ''' </summary>
    Private Sub DockinPreview()
        If Not TellaNo.moDockedOutPreview Is Nothing Then
            TellaNo.moDockedOutPreview.SaveWindowState()
            RemoveHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
            Dim oDockedOutPreview As DockedOutPreviewDialog = TellaNo.moDockedOutPreview
            TellaNo.moDockedOutPreview = Nothing
            oDockedOutPreview.Close()
            gPreviewToggle.Visibility = Visibility.Visible
            ClosePreview(Nothing, Nothing)
            Me.Height = 400
            Me.MinHeight = 400
            Me.SizeToContent = SizeToContent.Manual
            TellaNo.DoPreview(pvPreview, moDTG)
        End If
    End Sub

    ''' <summary>
    ''' Restarts a 100 ms timer, so refocus requests that arrive close together lead to a single
    ''' activation on the tick.
    ''' </summary>
    Private Sub Refocus()
        If Not dtReFocus Is Nothing Then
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
    ''' Hooks the dock-in request and redraws only when the docked-out preview holds a different
    ''' DocumentToGenerate object (a reference comparison). It then brings this window back to the
    ''' front.
    ''' </summary>
    Private Sub dcLoad_SetPreviewHandler() Handles dcLoad.SetPreviewHandler
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
        If TellaNo.moDockedOutPreview.DTG IsNot moDTG Then
            TellaNo.DoPreview(pvPreview, moDTG)
        End If
        Refocus()
    End Sub

    Private Sub dtReFocus_Tick(sender As Object, e As EventArgs) Handles dtReFocus.Tick
        If Not dtReFocus Is Nothing Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If
        ' Activates the window that hosts this dialog.
        Dim oCurrentWindow As Window = GetWindow(Me)
        oCurrentWindow.Activate()
    End Sub

    ''' <summary>
    ''' Does nothing when the docked-out preview is in use. The open-precedent button follows
    ''' ShowOpenPrecedents from the authorisations and is shown when no authorisations are loaded.
    ''' </summary>
    Private Sub OpenPreview(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If TellaNo.ShowDockedOutPreview <> "yes" Then
            pvPreview.Visibility = Windows.Visibility.Visible
            gPinPreview.Visibility = Windows.Visibility.Visible
            gUnPinPreview.Visibility = Windows.Visibility.Collapsed
            btnDockOut.Visibility = Windows.Visibility.Visible
            gPreviewTab.Visibility = Windows.Visibility.Collapsed
            Dim oAuths As HandlerAuthorisations = Nothing
            oAuths = TellaNo.MyAuthorisations
            If Not oAuths Is Nothing Then
                btnOpenPrecedent.Visibility = oAuths.ShowOpenPrecedents
            Else
                btnOpenPrecedent.Visibility = Windows.Visibility.Visible
            End If
            TellaNo.DoPreview(pvPreview, moDTG)

        End If
    End Sub

    ''' <summary>
    ''' A pinned preview is marked by gUnPinPreview being visible. While that is so, this method
    ''' changes nothing and the preview stays open.
    ''' </summary>
    Private Sub ClosePreview(sender As Object, e As System.Windows.Input.MouseEventArgs)
        If TellaNo.ShowDockedOutPreview <> "yes" Then
            If gUnPinPreview.Visibility <> Windows.Visibility.Visible Then
                pvPreview.Visibility = Windows.Visibility.Collapsed
                gPinPreview.Visibility = Windows.Visibility.Collapsed
                gUnPinPreview.Visibility = Windows.Visibility.Collapsed
                btnDockOut.Visibility = Windows.Visibility.Collapsed
                btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
                gPreviewTab.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Persists "True", which the constructor reads to reopen and pin the preview next time.
    ''' </summary>
    Private Sub PinPreview(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        gPinPreview.Visibility = Visibility.Collapsed
        btnDockOut.Visibility = Windows.Visibility.Collapsed
        btnOpenPrecedent.Visibility = Windows.Visibility.Collapsed
        gUnPinPreview.Visibility = Windows.Visibility.Visible
        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oKey.SetValue("SelectClientContactsPinned", "True", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Restores the pin, dock-out and open-precedent controls, applying the same authorisation rule
    ''' as OpenPreview, and persists "False".
    ''' </summary>
    Private Sub UnPinPreview(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        gPinPreview.Visibility = Windows.Visibility.Visible
        btnDockOut.Visibility = Windows.Visibility.Visible
        Dim oAuths As HandlerAuthorisations = Nothing
        oAuths = TellaNo.MyAuthorisations
        If Not oAuths Is Nothing Then
            btnOpenPrecedent.Visibility = oAuths.ShowOpenPrecedents
        Else
            btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If
        gUnPinPreview.Visibility = Windows.Visibility.Collapsed
        Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oKey.SetValue("SelectClientContactsPinned", "False", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Moves the same details grid from one container to the other. A WPF element can have only one
    ''' parent, so it is removed before it is added. The registry is written only when the grid
    ''' actually moved, while the toggle links are updated every time.
    ''' </summary>
    Private Sub MoveDetailsToTooltip(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If gMatterDetails.Parent Is gMatterDetailsTop Then
            gMatterDetailsTop.Children.Remove(gMatterDetails)
            gMatterDetailsToolTip.Children.Add(gMatterDetails)
            Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
            oKey.SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)
        End If
        gMoveToTooltip.Visibility = Visibility.Collapsed
        gMoveToTopOfDialog.Visibility = Visibility.Visible
    End Sub

    Private Sub MoveDetailsToTop(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If gMatterDetails.Parent Is gMatterDetailsToolTip Then
            gMatterDetailsToolTip.Children.Remove(gMatterDetails)
            gMatterDetailsTop.Children.Add(gMatterDetails)
            Dim oKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
            oKey.SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
        End If
        gMoveToTooltip.Visibility = Visibility.Visible
        gMoveToTopOfDialog.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Works on the full list, so contacts hidden by the search are ticked too.
    ''' </summary>
    Private Sub DoSelectAll()
        For Each oItem As ClientContact In moCompleteList
            oItem.Selected = True
        Next
    End Sub
    Private Sub DoUnselectAll()
        For Each oItem As ClientContact In moCompleteList
            oItem.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' Reacts only to a click on an Image whose parent Grid is gSelectAll or gUnselectAll. Marking
    ''' the event handled stops the list view from processing that click any further.
    ''' </summary>
    Private Sub lvClientContacts_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles lvClientContacts.PreviewMouseDown
        Dim oImage As System.Windows.Controls.Image = Nothing

        If Not e Is Nothing AndAlso Not e.OriginalSource Is Nothing Then
            oImage = TryCast(e.OriginalSource, System.Windows.Controls.Image)
            If Not oImage Is Nothing AndAlso Not oImage.Parent Is Nothing Then
                Dim oGrid As Grid = Nothing
                oGrid = TryCast(oImage.Parent, Grid)
                If Not oGrid Is Nothing Then
                    If oGrid Is gSelectAll Then
                        DoSelectAll()
                        e.Handled = True
                    ElseIf oGrid Is gUnselectAll Then
                        DoUnselectAll()
                        e.Handled = True
                    End If
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Puts the cursor in the search box each time the window is activated.
    ''' </summary>
    Private Sub SelectClientContacts_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' Detaches from the shared refocus event and stops any pending refocus, so no tick tries to
    ''' activate a closed window.
    ''' </summary>
    Private Sub SelectClientContacts_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler TellaNo.Refocus, AddressOf Refocus
        If Not dtReFocus Is Nothing Then
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If
    End Sub
End Class
