' Shows the documents available for one action, lets the user filter, tick and preview them, and
' hands the ticked set back to the caller. The constructor fills the matter labels, restores the
' saved layout from the registry and calls dcLoad.DoLoaded; AfterLoad must then run to load and
' bind the list. Search text restarts a short timer whose tick rebuilds the displayed subset,
' while moCompleteList stays the source for select-all, unselect-all and the returned result.
' Selection changes drive TellaNo.DoPreview, either into the inline preview or into a docked-out
' preview window shared through TellaNo.moDockedOutPreview. Cancelled stays True unless the user
' accepts.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports EvlavelCOM

Partial Friend Class SelectDocumentsWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Full list bound by AfterLoad. Filtering only swaps the ListView's ItemsSource, so ticked
    ''' items hidden by a filter are still returned. This field is Nothing until AfterLoad runs.
    ''' </summary>
    Private moCompleteList As List(Of DocumentToGenerate) = Nothing
    ''' <summary>
    ''' Set by the constructor and read only by AfterLoad to fetch the list.
    ''' </summary>
    Private mnActionID As Integer
    ''' <summary>
    ''' Debounce timer that is recreated on every search keystroke. As a WithEvents field, assigning
    ''' a new timer re-hooks its Tick handler, and setting it to Nothing unhooks it.
    ''' </summary>
    WithEvents dtReloadSearch As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot timer that reactivates this window shortly after a Refocus request.
    ''' </summary>
    WithEvents dtReFocus As System.Windows.Forms.Timer
    ''' <summary>
    ''' Log text passed on to PrepareDocuments. When it is Nothing, no log entry is added here.
    ''' </summary>
    Friend LogProgress As String

    Public ReadOnly Property DocumentsToGenerate As List(Of DocumentToGenerate)
        Get
            ' A new entry is separated from earlier text by a blank line, so existing text "A"
            ' becomes "A", an empty line, then the new message.
            If LogProgress IsNot Nothing Then
                If LogProgress = String.Empty Then
                    LogProgress = "Getting DocumentsToGenerate List from Prompt"
                Else
                    LogProgress += vbNewLine & vbNewLine & "Getting DocumentsToGenerate List from Prompt"
                End If
            End If
            ' Passes the complete list rather than the filtered view, so the result does not
            ' depend on the current search.
            Return TellaNo.PrepareDocuments(Me, moCompleteList, LogProgress)
        End Get
    End Property
    ''' <summary>
    ''' Runs after the constructor. Handlers for search and selection are attached only once the
    ''' list is bound, so earlier changes cannot reach a Nothing list.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        btnDockOut.ToolTip = "Dock out Preview"

        moCompleteList = DocumentToGenerate.ListDocuments(mnActionID)

        lvDocuments.ItemsSource = moCompleteList

        ' Any single required document without a precedent disables OK. Nothing here turns it back
        ' on, so such a dialog can only be cancelled. For example, with three documents, one
        ' required and missing its precedent, OK stays disabled.
        For Each oDoc As DocumentToGenerate In moCompleteList
            If oDoc.PrecedentExists = False And oDoc.IsOptional = False Then
                btnOk.IsEnabled = False
            End If
        Next

        ' Closing the window by any route other than HandleAccepted leaves this True.
        Cancelled = True
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        AddHandler lvDocuments.SelectionChanged, AddressOf SelectDocument
    End Sub
    Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Clears Cancelled and saves the window state before closing, so the caller can read Cancelled
    ''' after Close returns.
    ''' </summary>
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

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub

    ''' <summary>
    ''' The Adobe viewer is assigned before InitializeComponent, ahead of the XAML building the
    ''' preview control.
    ''' </summary>
    Sub New(nActionID As Integer)
        ZenroTro.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()

        InitializeComponent()

        rMatterLabel1.Text = TellaNo.MatterLabel
        rMatterLabel2.Text = TellaNo.MatterLabel
        tbMatterLabel.Text = TellaNo.MatterLabel
        tbMatterCode.Text = TellaNo.CaseCode
        tbClientName.Text = TellaNo.ClientName
        tbMatterDescription.Text = TellaNo.MatterDescription
        mnActionID = nActionID

        Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()

        ' Defaults to "Top" when the value is missing or reading it throws. A stored "Tooltip"
        ' moves the details into the tooltip, and any other value places them at the top.
        Dim sPositionDetails As String = "Top"
        Try
            sPositionDetails = CStr(oReg.GetValue("NetDocGenPositionDetails", "Top"))
        Catch
        End Try
        Select Case sPositionDetails
            Case "Tooltip"
                ' The move handlers ignore sender and e, so passing Nothing is enough to reuse
                ' them here.
                MoveDetailsToTooltip(Nothing, Nothing)
            Case Else
                MoveDetailsToTop(Nothing, Nothing)
        End Select

        ' In docked-out mode the inline preview and its toggle are hidden and the stored pin flag
        ' is reset to "False". If the skin resource is found, MinWidth becomes twice its
        ' DefaultButtonWidth250; a value of 120 would give 240.
        If TellaNo.ShowDockedOutPreview = "yes" Then
            oReg.SetValue("SelectDocumentsToGeneratePinned", "False", Microsoft.Win32.RegistryValueKind.String)
            Me.pvPreview.Visibility = Windows.Visibility.Collapsed
            Me.gPreviewToggle.Visibility = Windows.Visibility.Collapsed

            Dim moAppSkin As KHSkins.AppSkin = Nothing

            If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Resources IsNot Nothing Then
                If System.Windows.Application.Current.Resources.Contains("MyAppSkin") Then
                    Try
                        moAppSkin = TryCast(System.Windows.Application.Current.Resources.Item("MyAppSkin"), KHSkins.AppSkin)
                    Catch
                    End Try
                End If

                If moAppSkin IsNot Nothing Then
                    Me.MinWidth = 2 * moAppSkin.DefaultButtonWidth250
                End If
            End If

        Else

            ' The preview starts closed. If the pin flag was saved as "True", it is reopened and
            ' then pinned. OpenPreview must come first because PinPreview only swaps the pin
            ' glyphs and does not make pvPreview visible.
            Me.gPreviewToggle.Visibility = Windows.Visibility.Visible
            ClosePreview(Nothing, Nothing)
            If CStr(oReg.GetValue("SelectDocumentsToGeneratePinned", "False")) = "True" Then
                OpenPreview(Nothing, Nothing)
                PinPreview(Nothing, Nothing)
            End If
        End If

        ' Removed again in the Closed handler.
        AddHandler TellaNo.Refocus, AddressOf Refocus

        Me.dcLoad.DoLoaded(Me)

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' The warning is shown whenever any filter text is present, because ticked but hidden rows
        ' are still processed.
        If Not String.IsNullOrEmpty(txtSearch.Text) Then
            Me.tbWarning.Text = "Please note that you are looking at a filtered list. If you selected items that are not currently displayed they will still be processed."
        Else
            Me.tbWarning.Text = String.Empty
        End If

        ' Each keystroke discards the running timer and starts a fresh 500 ms one. Typing "lease"
        ' quickly therefore filters once, 500 ms after the last key.
        If dtReloadSearch IsNot Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If
        dtReloadSearch = New System.Windows.Forms.Timer
        dtReloadSearch.Interval = 500
        dtReloadSearch.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped and dropped first, so each keystroke burst filters only once.
    ''' </summary>
    Private Sub dtReloadSearch_Tick(sender As Object, e As EventArgs) Handles dtReloadSearch.Tick
        If dtReloadSearch IsNot Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If

        ' Empty text clears Search on every document and rebinds the full list.
        If String.IsNullOrEmpty(txtSearch.Text) Then
            For Each oDoc As DocumentToGenerate In moCompleteList
                oDoc.Search = ""
            Next
            lvDocuments.ItemsSource = moCompleteList
            Exit Sub
        End If

        Dim oFiltered As New List(Of DocumentToGenerate)

        For Each oDoc As DocumentToGenerate In moCompleteList
            ' Search is set on every document, including those the filter will hide.
            oDoc.Search = txtSearch.Text

            Dim bAdd As Boolean = False

            ' A case-insensitive match in the current culture on Document, or else on Name, keeps
            ' the row. For example, "Lease" matches a Document of "Commercial lease.docx".
            If oDoc.Document.IndexOf(oDoc.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                bAdd = True
            End If
            If bAdd = False AndAlso oDoc.Name.IndexOf(oDoc.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                bAdd = True
            End If

            If bAdd = True Then
                oFiltered.Add(oDoc)
            End If
        Next

        ' A new list is bound on every tick, so the displayed subset never aliases moCompleteList.
        Me.lvDocuments.ItemsSource = oFiltered

    End Sub


    ''' <summary>
    ''' Reached from a row Grid's mouse event. It reads the row's bound document from DataContext
    ''' and raises launch, then doc assist. Any exception is ignored, and if launch throws, doc
    ''' assist is not raised.
    ''' </summary>
    Private Sub ShowPrecedent(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim oSel As DocumentToGenerate = Nothing
        Dim oGrid As Windows.Controls.Grid = Nothing

        oGrid = TryCast(sender, Windows.Controls.Grid)

        If oGrid IsNot Nothing Then
            oSel = TryCast(oGrid.DataContext, DocumentToGenerate)
        End If

        If oSel IsNot Nothing Then
            Try
                TellaNo.RaiseLaunchDocument(oSel)
                TellaNo.RaiseStartDocAssist()
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Button-click counterpart of the Grid overload, with the same DataContext lookup and raise
    ''' order.
    ''' </summary>
    Private Sub ShowPrecedent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oBtn As Windows.Controls.Button = Nothing
        oBtn = TryCast(sender, Windows.Controls.Button)
        If oBtn IsNot Nothing Then
            Dim oSel As DocumentToGenerate = Nothing
            oSel = TryCast(oBtn.DataContext, DocumentToGenerate)
            If oSel IsNot Nothing Then
                Try
                    TellaNo.RaiseLaunchDocument(oSel)
                    TellaNo.RaiseStartDocAssist()
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' A preview is shown only when exactly one item is selected. With no selection or several,
    ''' DoPreview receives Nothing. Because the method reads the ListView directly, OpenPreview can
    ''' call it with Nothing arguments.
    ''' </summary>
    Private Sub SelectDocument(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If lvDocuments.SelectedItems Is Nothing Then
            TellaNo.DoPreview(pvPreview, Nothing)
        Else
            If lvDocuments.SelectedItems.Count > 1 Then
                TellaNo.DoPreview(pvPreview, Nothing)
            Else
                Dim oSel As DocumentToGenerate = Nothing
                If lvDocuments.SelectedItems IsNot Nothing AndAlso lvDocuments.SelectedItems.Count > 0 Then
                    oSel = TryCast(lvDocuments.SelectedItems.Item(0), DocumentToGenerate)
                End If
                If oSel Is Nothing Then
                    TellaNo.DoPreview(pvPreview, Nothing)
                Else
                    TellaNo.DoPreview(pvPreview, oSel)
                End If
            End If
        End If
    End Sub

    Private Sub IncludeDocumentChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim oChk As Windows.Controls.CheckBox = Nothing
        oChk = TryCast(sender, Windows.Controls.CheckBox)
        If oChk IsNot Nothing Then
            Dim oSel As DocumentToGenerate = Nothing
            oSel = TryCast(oChk.DataContext, DocumentToGenerate)
            If oSel IsNot Nothing Then
                ' Ticking a row's checkbox makes that row the only selection, which fires
                ' SelectDocument and previews it. If the row is already SelectedItem, the existing
                ' selection is left alone, even when it is a multi-selection.
                If TryCast(lvDocuments.SelectedItem, DocumentToGenerate) IsNot oSel Then
                    lvDocuments.UnselectAll()
                    lvDocuments.SelectedItem = oSel
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the inline preview and passes the owner and current selection to DoDockout. The
    ''' dock-in handler is then added to TellaNo.moDockedOutPreview, so DoDockout must have set it
    ''' by this point.
    ''' </summary>
    Private Sub btnDockOut_Click(sender As Object, e As RoutedEventArgs) Handles btnDockOut.Click
        Me.gPreviewToggle.Visibility = Windows.Visibility.Collapsed
        Me.pvPreview.Visibility = Windows.Visibility.Collapsed

        Dim oPrecedentToPreview As DocumentToGenerate = Nothing

        If Me.lvDocuments.SelectedItem IsNot Nothing Then
            oPrecedentToPreview = TryCast(Me.lvDocuments.SelectedItem, DocumentToGenerate)
        End If

        TellaNo.DoDockout(Me.Owner, oPrecedentToPreview)
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
    End Sub

    ''' <summary>
    ''' Saves the docked-out window's state and unhooks this handler, then clears the shared
    ''' reference before closing that window. The inline toggle is then restored, and ClosePreview
    ''' collapses the preview unless it is pinned. Finally DoPreview reloads it for the current
    ''' selection.
    ''' </summary>
    Private Sub DockinPreview()
        If TellaNo.moDockedOutPreview IsNot Nothing Then
            TellaNo.moDockedOutPreview.SaveWindowState()
            RemoveHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
            Dim oTmp As TelleVia.DockedOutPreviewDialog = TellaNo.moDockedOutPreview
            TellaNo.moDockedOutPreview = Nothing
            oTmp.Close()

            gPreviewToggle.Visibility = Windows.Visibility.Visible
            ClosePreview(Nothing, Nothing)
            Dim oPrecedentToPreview As DocumentToGenerate = Nothing

            If Me.lvDocuments.SelectedItem IsNot Nothing Then
                oPrecedentToPreview = TryCast(Me.lvDocuments.SelectedItem, DocumentToGenerate)
            End If

            TellaNo.DoPreview(pvPreview, oPrecedentToPreview)

        End If
    End Sub

    ''' <summary>
    ''' Each call replaces any pending timer, so several rapid requests lead to one activation 100
    ''' ms after the last.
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
    ''' Raised when dcLoad has a docked-out preview in place. It hooks dock-in on that shared window
    ''' and brings this dialog back to the front.
    ''' </summary>
    Private Sub dcLoad_SetPreviewHandler() Handles dcLoad.SetPreviewHandler
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
        Refocus()
    End Sub

    ''' <summary>
    ''' One-shot: the timer is dropped before activating. GetWindow on a Window returns the window
    ''' itself.
    ''' </summary>
    Private Sub dtReFocus_Tick(sender As Object, e As EventArgs) Handles dtReFocus.Tick
        If dtReFocus IsNot Nothing Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If

        Dim oWin As Window = Windows.Window.GetWindow(Me)
        oWin.Activate()

    End Sub


    ''' <summary>
    ''' Does nothing in docked-out mode. Otherwise it shows the preview with the pin and dock-out
    ''' controls, hides the tab, and loads the current selection.
    ''' </summary>
    Private Sub OpenPreview(ByVal sender As Object, ByVal e As MouseEventArgs)
        If TellaNo.ShowDockedOutPreview <> "yes" Then
            Me.pvPreview.Visibility = Windows.Visibility.Visible
            Me.gPinPreview.Visibility = Windows.Visibility.Visible
            Me.gUnPinPreview.Visibility = Windows.Visibility.Collapsed
            btnDockOut.Visibility = Windows.Visibility.Visible
            Me.gPreviewTab.Visibility = Windows.Visibility.Collapsed

            SelectDocument(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Has no effect while pinned, which is when the unpin glyph is visible, or in docked-out mode.
    ''' Hovering away therefore does not hide a pinned preview.
    ''' </summary>
    Private Sub ClosePreview(ByVal sender As Object, ByVal e As MouseEventArgs)
        If TellaNo.ShowDockedOutPreview <> "yes" AndAlso gUnPinPreview.Visibility <> Windows.Visibility.Visible Then
            Me.pvPreview.Visibility = Windows.Visibility.Collapsed
            Me.gPinPreview.Visibility = Windows.Visibility.Collapsed
            Me.gUnPinPreview.Visibility = Windows.Visibility.Collapsed
            btnDockOut.Visibility = Windows.Visibility.Collapsed
            Me.gPreviewTab.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Persists "True", which the constructor reads to reopen and pin the preview next time.
    ''' </summary>
    Private Sub PinPreview(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Me.gPinPreview.Visibility = Windows.Visibility.Collapsed
        btnDockOut.Visibility = Windows.Visibility.Collapsed
        Me.gUnPinPreview.Visibility = Windows.Visibility.Visible

        Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oReg.SetValue("SelectDocumentsToGeneratePinned", "True", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Sub UnPinPreview(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Me.gPinPreview.Visibility = Windows.Visibility.Visible
        btnDockOut.Visibility = Windows.Visibility.Visible
        Me.gUnPinPreview.Visibility = Windows.Visibility.Collapsed

        Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oReg.SetValue("SelectDocumentsToGeneratePinned", "False", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' gMatterDetails is removed before it is added, because a WPF element can have only one
    ''' logical parent. The registry is written only when a move actually happens. The glyphs are
    ''' always updated, so the constructor's call still sets them correctly.
    ''' </summary>
    Private Sub MoveDetailsToTooltip(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If gMatterDetails.Parent Is Me.gMatterDetailsTop Then
            gMatterDetailsTop.Children.Remove(Me.gMatterDetails)
            gMatterDetailsToolTip.Children.Add(Me.gMatterDetails)
            Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
            oReg.SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)
        End If
        Me.gMoveToTooltip.Visibility = Windows.Visibility.Collapsed
        Me.gMoveToTopOfDialog.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Mirror of MoveDetailsToTooltip, moving the details back to the top and storing "Top".
    ''' </summary>
    Private Sub MoveDetailsToTop(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If gMatterDetails.Parent Is Me.gMatterDetailsToolTip Then
            gMatterDetailsToolTip.Children.Remove(Me.gMatterDetails)
            gMatterDetailsTop.Children.Add(Me.gMatterDetails)
            Dim oReg As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
            oReg.SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
        End If
        Me.gMoveToTooltip.Visibility = Windows.Visibility.Visible
        Me.gMoveToTopOfDialog.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Ticks every document in the full list, including rows hidden by the filter.
    ''' </summary>
    Private Sub DoSelectAll()
        For Each oDoc As DocumentToGenerate In moCompleteList
            oDoc.IncludeDocument = True
        Next

    End Sub
    ''' <summary>
    ''' Clears only optional documents, so required ones stay ticked.
    ''' </summary>
    Private Sub DoUnselectAll()
        For Each oDoc As DocumentToGenerate In moCompleteList
            If oDoc.IsOptional = True Then
                oDoc.IncludeDocument = False
            End If
        Next

    End Sub
    ''' <summary>
    ''' The tunnelling event catches clicks on images inside gSelectAll or gUnselectAll before the
    ''' ListView handles them. The image's direct parent must be one of those grids. Setting Handled
    ''' keeps the click from going further in the ListView.
    ''' </summary>
    Private Sub lvDocuments_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lvDocuments.PreviewMouseDown
        If e Is Nothing OrElse e.OriginalSource Is Nothing Then
            Exit Sub
        End If

        Dim oImg As Windows.Controls.Image = TryCast(e.OriginalSource, Windows.Controls.Image)
        If oImg Is Nothing OrElse oImg.Parent Is Nothing Then
            Exit Sub
        End If

        Dim oTheGrid As Windows.Controls.Grid = TryCast(oImg.Parent, Windows.Controls.Grid)
        If oTheGrid Is Nothing Then
            Exit Sub
        End If

        If oTheGrid Is gSelectAll Then
            DoSelectAll()
            e.Handled = True
        ElseIf oTheGrid Is gUnselectAll Then
            DoUnselectAll()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs on every activation, including the one the Refocus timer triggers, so typing goes
    ''' straight to the search box.
    ''' </summary>
    Private Sub SelectDocumentsToGenerate_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        Me.txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' Detaches this window from TellaNo's Refocus event so it no longer receives those calls after
    ''' closing.
    ''' </summary>
    Private Sub SelectDocumentsToGenerate_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        RemoveHandler TellaNo.Refocus, AddressOf Refocus
    End Sub

End Class
