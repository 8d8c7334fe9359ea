' Shows a WPF dialog in which the user ticks the case associates to use when generating one
' document, with an optional preview of that document beside the list. The constructor stores its
' arguments, lays out the details panel and the preview pane from registry preferences, and hands
' the window to dcLoad. AfterLoad then fills moCompleteList from CaseAssociate.ListAssociates, and
' SelectedCaseAssociates reads it once the dialog has closed. Ticks are kept on the CaseAssociate
' objects, not in the ListView, so the debounced search filter can swap ItemsSource without losing
' them. Adding or editing an associate reloads the list and restores the ticks by key.
Imports System.Windows

Partial Friend Class CaseAssociateSelectionWindow
    Implements IDialog

    ''' <summary>
    ''' Full, unfiltered list of associates. The ListView may show a filtered subset of the same
    ''' objects, but selection, select-all and the result are all taken from this list.
    ''' </summary>
    Private moCompleteList As List(Of CaseAssociate) = Nothing
    Private msCaseCode As String
    Private msConType As String
    Private moDTG As DocumentToGenerate
    ''' <summary>
    ''' Passed to ListAssociates on every load. It also swaps OK/Cancel for the Finished button in
    ''' the constructor.
    ''' </summary>
    Private mbSelectAll As Boolean

    ''' <summary>
    ''' These Forms timers serve as one-shot delays: each tick stops its timer and sets the field to
    ''' Nothing, and each new request replaces any pending timer.
    ''' </summary>
    Private WithEvents dtReloadSearch As System.Windows.Forms.Timer
    Private WithEvents dtEditCaseAssociate As System.Windows.Forms.Timer
    Private WithEvents dtReFocus As Forms.Timer

    ''' <summary>
    ''' Set only by the Skip button, which also leaves Cancelled True, so a caller can tell a skip
    ''' from a plain cancel.
    ''' </summary>
    Public Property Skip As Boolean = False
    Public ReadOnly Property SelectedCaseAssociates As List(Of CaseAssociate)
        Get
            BusyOrNot.SetBusy()

            Dim oSource As List(Of CaseAssociate) = moCompleteList

            ' Before AfterLoad has run the list is Nothing, and an empty list is returned instead.
            If oSource Is Nothing Then Return New List(Of CaseAssociate)

            Dim oResult As New List(Of CaseAssociate)
            For Each oCA As CaseAssociate In oSource
                If oCA.Selected = True Then oResult.Add(oCA)
            Next

            Return oResult

        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        moCompleteList = CaseAssociate.ListAssociates(msCaseCode, msConType, mbSelectAll)
        lvCaseAssociates.ItemsSource = moCompleteList
        ' Starts as True, so any close other than HandleAccepted (Cancel, Skip or the window's own
        ' close) reports a cancellation.
        Cancelled = True
        ' Attached in code rather than declared with Handles so AddMaintainCaseAssociate can
        ' detach it while it resets the search text.
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        btnOpenPrecedent.ToolTip = "Show the Precedent from which the document will be generated." & vbNewLine & vbNewLine _
            & "Please note that if you make changes to the Precedent while you are generating documents the changes will not apply to the documents you are currently generating." & vbNewLine & vbNewLine _
            & "If you wish to generate documents based on the modified precedent, please re-start the Document Generation process."
        rConType.Text = CaseAssociate.GetConTypeDescription(msConType)
        rPrecedentType.Text = moDTG.Name.Trim & " (" & moDTG.Document.Trim & ")"
        ' The inline preview is rendered here only when previews are not shown in the docked-out
        ' window.
        If ShowDockedOutPreview = "no" Then DoPreview(pvPreview, moDTG)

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

    ''' <summary>
    ''' Intentionally empty; the timers here stop themselves on their first tick.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub


    Public Sub New(sCaseCode As String, sConType As String, oDTG As DocumentToGenerate, bSelectAll As Boolean)

        ZenroTro.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()

        ' This call is required by the designer.
        InitializeComponent()
        rMatterLabel1.Text = MatterLabel
        rMatterLabel2.Text = MatterLabel
        tbMatterLabel.Text = MatterLabel
        tbMatterCode.Text = CaseCode
        tbClientName.Text = ClientName
        tbMatterDescription.Text = MatterDescription
        Me.Title = "Select " & CaseLabel & " " & AssociateLabel & "(s)"
        rCaseLabel1.Text = CaseLabel
        ' Add any initialization after the InitializeComponent() call.

        msCaseCode = sCaseCode
        msConType = sConType
        moDTG = oDTG
        mbSelectAll = bSelectAll

        ' In select-all mode the single Finished button stands in for the OK and Cancel buttons.
        If bSelectAll = True Then
            btnOk.Visibility = Windows.Visibility.Hidden
            btnCancel.Visibility = Windows.Visibility.Hidden
            btnFinished.Visibility = Windows.Visibility.Visible
        End If

        Dim oRK As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()

        ' Defaults to "Top". If the registry read fails, the exception is swallowed and the
        ' default is kept.
        Dim sDetailsMoved As String = "Top"
        Try
            sDetailsMoved = CStr(oRK.GetValue("NetDocGenPositionDetails", "Top"))
        Catch
        End Try
        ' Only the exact value "Tooltip" moves the details into the tooltip; any other stored
        ' value puts them at the top.
        If sDetailsMoved = "Tooltip" Then
            MoveDetailsToTooltip(Nothing, Nothing)
        Else
            MoveDetailsToTop(Nothing, Nothing)
        End If

        ' In docked-out mode the inline preview and its toggle are hidden, and the stored pinned
        ' flag is reset so a later inline session starts unpinned.
        If ShowDockedOutPreview = "yes" Then
            oRK.SetValue("SelectCaseAssociatesPinned", "False", Microsoft.Win32.RegistryValueKind.String)
            Me.pvPreview.Visibility = Windows.Visibility.Hidden
            Me.gPreviewToggle.Visibility = Windows.Visibility.Hidden
            Dim oSkin As KHSkins.AppSkin = Nothing

            If System.Windows.Application.Current IsNot Nothing AndAlso _
                 System.Windows.Application.Current.Resources IsNot Nothing Then
                If System.Windows.Application.Current.Resources.Contains("MyAppSkin") = True Then
                    Try
                        oSkin = TryCast(System.Windows.Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
                    Catch
                        'not actually doing anything and cannot log
                    End Try

                End If

            End If

            If oSkin IsNot Nothing Then
                Me.MinWidth = 2 * oSkin.DefaultButtonWidth250
            End If
        Else
            Me.gPreviewToggle.Visibility = Windows.Visibility.Visible
            ' The pane is collapsed first; it is then opened and pinned only if the pinned flag
            ' saved by PinPreview is "True".
            ClosePreview(Nothing, Nothing)
            If CStr(oRK.GetValue("SelectCaseAssociatesPinned", "False")) = "True" Then
                OpenPreview(Nothing, Nothing)
                PinPreview(Nothing, Nothing)
            End If
        End If
        ' Detached again in the Closed handler.
        AddHandler TellaNo.Refocus, AddressOf Me.Refocus

        dcLoad.DoLoaded(Me)


    End Sub


    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnSkip_Click(sender As Object, e As RoutedEventArgs) Handles btnSkip.Click
        Me.Skip = True
        HandleCancel()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>
    ''' Debounces typing: each change discards any pending timer and starts a new 500 ms one. Typing
    ''' "smi" quickly therefore filters once, 500 ms after the last key.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        If String.IsNullOrEmpty(txtSearch.Text) = False Then
            tbWarning.Text = "Please note that you are looking at a filtered list. If you selected items that are not currently displayed they will still be processed."
        Else
            tbWarning.Text = String.Empty
        End If

        If dtReloadSearch IsNot Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If

        dtReloadSearch = New Forms.Timer
        dtReloadSearch.Interval = 500
        dtReloadSearch.Start()

    End Sub

    ''' <summary>
    ''' Stops and drops its timer first so it acts once. It is also called directly, with Nothing
    ''' arguments, to re-apply the current filter after an edit.
    ''' </summary>
    Private Sub dtReloadSearch_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtReloadSearch.Tick
        If dtReloadSearch IsNot Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If

        ' An empty search clears each item's Search value and shows the full list again.
        If String.IsNullOrEmpty(txtSearch.Text) = True Then
            For Each oCA As CaseAssociate In moCompleteList
                oCA.Search = String.Empty
            Next
            lvCaseAssociates.ItemsSource = moCompleteList
            Exit Sub
        End If

        Dim oFilteredList As New List(Of CaseAssociate)
        ' Each item matches if the text appears, ignoring case, anywhere in its Name, Company,
        ' Type or Address, checked in that order. For example, "lon" matches an Address containing
        ' "London".
        For Each oCA As CaseAssociate In moCompleteList
            oCA.Search = txtSearch.Text
            Dim bMatched As Boolean = False

            If String.IsNullOrEmpty(oCA.Search) = False Then
                bMatched = False
                If oCA.Name.IndexOf(oCA.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bMatched = True
                If bMatched = False AndAlso oCA.Company.IndexOf(oCA.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bMatched = True
                If bMatched = False AndAlso oCA.Type.IndexOf(oCA.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bMatched = True
                If bMatched = False AndAlso oCA.Address.IndexOf(oCA.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then bMatched = True
            End If

            If bMatched = True Then
                oFilteredList.Add(oCA)
            End If
        Next
        ' The filtered list is new, but it holds the same objects as moCompleteList, so ticks made
        ' while filtered reach the result.
        lvCaseAssociates.ItemsSource = oFilteredList
    End Sub

    Private Sub btnOpenPrecedent_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenPrecedent.Click
        RaiseLaunchDocument(moDTG)

        RaiseStartDocAssist()

    End Sub

    ''' <summary>
    ''' Snapshots the ticked items, keyed by trimmed lowercase NameCode and ConType. It opens the
    ''' maintenance screen, then reloads and re-ticks matching rows. Seq is not part of the key, so
    ''' if one of two rows sharing NameCode and ConType was ticked, both come back ticked.
    ''' </summary>
    Private Sub AddMaintainCaseAssociate(sender As Object, e As Input.MouseButtonEventArgs)
        Dim sRegressTo As String = String.Empty
        Dim sConTypeDesc As String = String.Empty
        ' Takes the full list, including rows hidden by the search filter.
        Dim oCompleteList As List(Of CaseAssociate) = moCompleteList
        Dim oPrevSelection As New Dictionary(Of String, CaseAssociate)
        For Each oCA As CaseAssociate In oCompleteList
            If oCA.Selected = True Then
                oPrevSelection(oCA.NameCode.ToString.Trim.ToLower & "_" & oCA.ConType.ToString.Trim.ToLower) = oCA
            End If
        Next

        ' sRegressTo and sConTypeDesc start empty and are read after this call to pick an extra
        ' row to tick.
        RaiseMaintainCaseAssociates(Me.GetWindow(Me), msConType, 0, sRegressTo, sConTypeDesc)

        'Now re-establish UI
        RemoveHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        txtSearch.Text = String.Empty
        moCompleteList = CaseAssociate.ListAssociates(msCaseCode, msConType, mbSelectAll)
        For Each oCA As CaseAssociate In moCompleteList
            'Try to retain what was previously selected
            If oPrevSelection.ContainsKey(oCA.NameCode.ToString.Trim.ToLower & "_" & oCA.ConType.ToString.Trim.ToLower) Then
                oCA.Selected = True
            End If
            ' sRegressTo is compared as it stands with the trimmed lowercase NameCode, while
            ' sConTypeDesc is trimmed and lowercased before its comparison.
            If oCA.NameCode.ToString.Trim.ToLower = sRegressTo And oCA.ConType.ToString.Trim.ToLower = sConTypeDesc.ToString.Trim.ToLower Then
                oCA.Selected = True
            End If
        Next


        lvCaseAssociates.ItemsSource = moCompleteList
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged

    End Sub

    Private Sub lvCaseAssociates_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvCaseAssociates.MouseDoubleClick

        Dim oCA As CaseAssociate = Nothing
        Try
            ' DataContext is read late-bound from the clicked element. If that element has no such
            ' member, the exception is swallowed and the click is ignored.
            oCA = TryCast(e.OriginalSource.DataContext, CaseAssociate)
        Catch

        End Try

        If oCA Is Nothing Then Exit Sub

        If dtEditCaseAssociate IsNot Nothing Then
            dtEditCaseAssociate.Interval = 1000000
            dtEditCaseAssociate.Stop()
            dtEditCaseAssociate.Enabled = False
            dtEditCaseAssociate = Nothing
        End If

        ' The edit is deferred by 100 ms, with the item carried in Tag, so it runs after the
        ' double-click event has finished rather than inside it.
        dtEditCaseAssociate = New System.Windows.Forms.Timer
        dtEditCaseAssociate.Interval = 100
        dtEditCaseAssociate.Tag = oCA
        dtEditCaseAssociate.Start()

    End Sub

    ''' <summary>
    ''' Opens the editor for the item held in Tag, then reloads. Ticks are restored by NameCode,
    ''' ConType and Seq together, and the search filter is re-applied. Finally the edited row is
    ''' highlighted by matching the same three values against the new objects.
    ''' </summary>
    Private Sub dtEditCaseAssociate_Tick(sender As Object, e As EventArgs) Handles dtEditCaseAssociate.Tick
        Dim oCA As CaseAssociate = Nothing
        If dtEditCaseAssociate IsNot Nothing Then
            Try
                oCA = TryCast(dtEditCaseAssociate.Tag, CaseAssociate)
            Catch

            End Try

            dtEditCaseAssociate.Interval = 1000000
            dtEditCaseAssociate.Stop()
            dtEditCaseAssociate.Enabled = False
            dtEditCaseAssociate = Nothing
            If oCA Is Nothing Then Exit Sub
        End If
        RaiseEditCaseAssociate(Me.GetWindow(Me), oCA.NameCode, oCA.ConType, oCA.Seq)

        Dim oPrevSelection As New HashSet(Of String)
        For Each oPrev As CaseAssociate In moCompleteList
            If oPrev.Selected = True Then oPrevSelection.Add(oPrev.NameCode.ToString.Trim.ToLower & "_" & oPrev.ConType.ToString.Trim.ToLower & "_" & oPrev.Seq.ToString)
        Next
        moCompleteList = CaseAssociate.ListAssociates(msCaseCode, msConType, mbSelectAll)
        For Each oNew As CaseAssociate In moCompleteList
            If oPrevSelection.Contains(oNew.NameCode.ToString.Trim.ToLower & "_" & oNew.ConType.ToString.Trim.ToLower & "_" & oNew.Seq.ToString) Then oNew.Selected = True
        Next
        lvCaseAssociates.ItemsSource = moCompleteList
        ' Re-applies whatever is in the search box, replacing the ItemsSource just set with either
        ' the full or the filtered list.
        dtReloadSearch_Tick(Nothing, Nothing)
        For Each oCA2 As CaseAssociate In moCompleteList
            If oCA2.NameCode = oCA.NameCode AndAlso oCA2.ConType = oCA.ConType AndAlso oCA2.Seq = oCA.Seq Then
                ' This is the ListView highlight, separate from the Selected tick used for the
                ' result.
                lvCaseAssociates.UnselectAll()
                lvCaseAssociates.SelectedItem = oCA2
                Exit For
            End If
        Next

    End Sub

    Private Sub btnDockOut_Click(sender As Object, e As RoutedEventArgs) Handles btnDockOut.Click
        Me.gPreviewToggle.Visibility = Windows.Visibility.Hidden
        Me.pvPreview.Visibility = Windows.Visibility.Hidden

        ' DoDockout sets moDockedOutPreview, which this window then listens to so it can take the
        ' preview back.
        DoDockout(Me.Owner, moDTG)
        AddHandler moDockedOutPreview.DockInPreview, AddressOf Me.DockinPreview
    End Sub

    ''' <summary>
    ''' Saves the docked-out window's state, unsubscribes, and clears the shared reference before
    ''' closing that window. It then restores the inline toggle at a fixed 400 height with manual
    ''' sizing and renders the preview inline again.
    ''' </summary>
    Private Sub DockinPreview()
        If moDockedOutPreview IsNot Nothing Then

            moDockedOutPreview.SaveWindowState()

            RemoveHandler moDockedOutPreview.DockInPreview, AddressOf Me.DockinPreview
            Dim oWin As DockedOutPreviewDialog = moDockedOutPreview
            moDockedOutPreview = Nothing
            oWin.Close()

            Me.gPreviewToggle.Visibility = Windows.Visibility.Visible
            ClosePreview(Nothing, Nothing)
            Me.Height = 400
            Me.MinHeight = 400
            Me.SizeToContent = System.Windows.SizeToContent.Manual
            DoPreview(pvPreview, moDTG)
        End If

    End Sub

    ''' <summary>
    ''' Requests a delayed Activate. Calls within 100 ms of each other collapse into one activation.
    ''' </summary>
    Private Sub Refocus()
        If dtReFocus IsNot Nothing Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If
        dtReFocus = New Forms.Timer
        dtReFocus.Interval = 100
        dtReFocus.Start()
    End Sub

    ''' <summary>
    ''' When the docked-out preview becomes available, this window subscribes to its dock-in event.
    ''' It re-renders only if that window holds a different DocumentToGenerate object, then brings
    ''' this window back to the front.
    ''' </summary>
    Private Sub dcLoad_SetPreviewHandler() Handles dcLoad.SetPreviewHandler

        AddHandler moDockedOutPreview.DockInPreview, AddressOf Me.DockinPreview
        If moDockedOutPreview.DTG IsNot moDTG Then DoPreview(Me.pvPreview, moDTG)
        Refocus()

    End Sub

    Private Sub dtReFocus_Tick(sender As Object, e As EventArgs) Handles dtReFocus.Tick
        If dtReFocus IsNot Nothing Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If

        Me.GetWindow(Me).Activate()

    End Sub

    ''' <summary>
    ''' Does nothing in docked-out mode. Otherwise it shows the pane unpinned, with the precedent
    ''' button governed by the user's authorisations, or visible when there are none.
    ''' </summary>
    Private Sub OpenPreview(sender As Object, e As Input.MouseEventArgs)
        If ShowDockedOutPreview = "yes" Then Exit Sub

        Me.pvPreview.Visibility = Windows.Visibility.Visible
        Me.gPinPreview.Visibility = Windows.Visibility.Visible
        Me.gUnPinPreview.Visibility = Windows.Visibility.Hidden
        Me.btnDockOut.Visibility = Windows.Visibility.Visible
        Me.gPreviewTab.Visibility = Windows.Visibility.Hidden

        Dim oMyAuthorisations As HandlerAuthorisations = Nothing
        oMyAuthorisations = MyAuthorisations
        If oMyAuthorisations IsNot Nothing Then

            Me.btnOpenPrecedent.Visibility = oMyAuthorisations.ShowOpenPrecedents
        Else
            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If
        DoPreview(pvPreview, moDTG)
    End Sub

    Private Sub ClosePreview(sender As Object, e As Input.MouseEventArgs)

        If ShowDockedOutPreview = "yes" Then Exit Sub

        ' A visible unpin icon means the pane is pinned, so it stays open.
        If gUnPinPreview.Visibility = Windows.Visibility.Visible Then Exit Sub


        Me.pvPreview.Visibility = Windows.Visibility.Hidden
        Me.gPinPreview.Visibility = Windows.Visibility.Hidden
        Me.gUnPinPreview.Visibility = Windows.Visibility.Hidden
        Me.btnDockOut.Visibility = Windows.Visibility.Hidden
        Me.btnOpenPrecedent.Visibility = Windows.Visibility.Hidden
        Me.gPreviewTab.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub PinPreview(sender As Object, e As Input.MouseButtonEventArgs)
        Me.gPinPreview.Visibility = Windows.Visibility.Hidden
        Me.btnDockOut.Visibility = Windows.Visibility.Hidden
        Me.btnOpenPrecedent.Visibility = Windows.Visibility.Hidden
        Me.gUnPinPreview.Visibility = Windows.Visibility.Visible
        ' Stored so the constructor reopens and pins the pane next time.
        RegCode.GetAppRegistryKey().SetValue("SelectCaseAssociatesPinned", "True", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Sub UnPinPreview(sender As Object, e As Input.MouseButtonEventArgs)
        Me.gPinPreview.Visibility = Windows.Visibility.Visible
        Me.btnDockOut.Visibility = Windows.Visibility.Visible

        Dim oMyAuthorisations As HandlerAuthorisations = Nothing
        oMyAuthorisations = MyAuthorisations
        If oMyAuthorisations IsNot Nothing Then

            Me.btnOpenPrecedent.Visibility = oMyAuthorisations.ShowOpenPrecedents
        Else
            Me.btnOpenPrecedent.Visibility = Windows.Visibility.Visible
        End If

        Me.gUnPinPreview.Visibility = Windows.Visibility.Hidden
        RegCode.GetAppRegistryKey().SetValue("SelectCaseAssociatesPinned", "False", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Moves the same gMatterDetails element from the top area into the tooltip; it is removed
    ''' before being added because a WPF element can have only one parent. The preference is written
    ''' only when the element actually moves, but the icons are always updated.
    ''' </summary>
    Private Sub MoveDetailsToTooltip(sender As Object, e As Input.MouseButtonEventArgs)
        If gMatterDetails.Parent Is gMatterDetailsTop Then
            gMatterDetailsTop.Children.Remove(gMatterDetails)
            gMatterDetailsToolTip.Children.Add(gMatterDetails)
            RegCode.GetAppRegistryKey().SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)
        End If
        gMoveToTooltip.Visibility = Windows.Visibility.Hidden
        gMoveToTopOfDialog.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Mirror of MoveDetailsToTooltip, moving the details back to the top area.
    ''' </summary>
    Private Sub MoveDetailsToTop(sender As Object, e As Input.MouseButtonEventArgs)
        If gMatterDetails.Parent Is gMatterDetailsToolTip Then
            gMatterDetailsToolTip.Children.Remove(gMatterDetails)
            gMatterDetailsTop.Children.Add(gMatterDetails)
            RegCode.GetAppRegistryKey().SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
        End If
        gMoveToTooltip.Visibility = Windows.Visibility.Visible
        gMoveToTopOfDialog.Visibility = Windows.Visibility.Hidden
    End Sub


    ''' <summary>
    ''' Acts on the full list, so rows hidden by the search filter are ticked too.
    ''' </summary>
    Private Sub DoSelectAll()
        For Each oCA As CaseAssociate In moCompleteList
            oCA.Selected = True
        Next
    End Sub

    Private Sub DoUnselectAll()
        For Each oCA As CaseAssociate In moCompleteList
            oCA.Selected = False
        Next
    End Sub


    ''' <summary>
    ''' Tunnelling preview event, seen before the ListView handles the click. A click on an image
    ''' whose direct parent is the select-all or unselect-all grid runs that action. Handled stops
    ''' the ListView processing the click itself.
    ''' </summary>
    Private Sub lvCaseAssociates_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles lvCaseAssociates.PreviewMouseDown
        Dim oImage As Controls.Image = Nothing

        If e Is Nothing Then Exit Sub
        If e.OriginalSource Is Nothing Then Exit Sub

        oImage = TryCast(e.OriginalSource, System.Windows.Controls.Image)
        If oImage Is Nothing Then Exit Sub
        If oImage.Parent Is Nothing Then Exit Sub

        Dim oGrid As Controls.Grid = Nothing
        oGrid = TryCast(oImage.Parent, System.Windows.Controls.Grid)
        If oGrid Is Nothing Then Exit Sub

        If oGrid Is gSelectAll Then
            DoSelectAll()
            e.Handled = True
            Exit Sub
        End If

        If oGrid Is gUnselectAll Then
            DoUnselectAll()
            e.Handled = True
            Exit Sub
        End If

    End Sub

    Private Sub SelectCaseAssociates_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The search box takes focus whenever the window is activated, including after the delayed
        ' Refocus.
        txtSearch.Focus()
    End Sub

    Private Sub SelectCaseAssociates_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Detaches from the shared Refocus event so this window is not activated after it has
        ' closed.
        RemoveHandler TellaNo.Refocus, AddressOf Me.Refocus
    End Sub
End Class
