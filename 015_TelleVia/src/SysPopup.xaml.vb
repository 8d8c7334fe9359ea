' A WPF dialog in which the user picks popup paragraphs for a target document, sees their joined
' text, and on accept runs that text through document generation to fill the entry's sPopupString.
' The constructor stores the case details. It restores the matter-details position and the preview
' pin state from the application registry key, and subscribes to TellaNo.Refocus. AfterLoad then
' loads the paragraph list and defaults Cancelled to True. Search typing is debounced by a timer,
' list selection rebuilds txtParagraph through DoProcessParagraphs, and the preview panel can be
' opened, pinned, docked out and docked back in. OnClosed removes the Refocus handler added in the
' constructor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports KHCommonControls
Imports KHDocumentClassControls
Imports LanneVan
Imports GalvoNix

Partial Class SysPopupWindow : Inherits Window : Implements IDialog
    ''' <summary>
    ''' Full paragraph list, loaded in AfterLoad and again after maintenance; the search filter and
    ''' DoProcessParagraphs walk this list, not the list view's current ItemsSource, so entries
    ''' hidden by a filter are still reset.
    ''' </summary>
    Dim moCompleteList As List(Of SysPopupListEntry) = Nothing
    Dim msCaseCode As String
    Dim mnActionID As Integer
    Dim msCurrentHandler As String
    ''' <summary>
    ''' Entry whose sPopupString receives the generated text on accept; its TargetDocument becomes
    ''' moDTG.
    ''' </summary>
    Dim moSysPopupEntry As SysPopupEntry
    ''' <summary>
    ''' Target document used for preview, dock-out and precedent launch; HandleAccepted sets temp
    ''' paths on its Clone() result rather than on this field.
    ''' </summary>
    Dim moDTG As DocumentToGenerate
    ''' <summary>
    ''' Search debounce timer, replaced on every keystroke and released on its first tick.
    ''' </summary>
    Private WithEvents dtReloadSearch As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot timer that activates the hosting window shortly after a refocus request.
    ''' </summary>
    Private WithEvents dtReFocus As System.Windows.Forms.Timer

    ''' <summary>
    ''' Cancelled starts True here, so closing the window by any route other than a completed
    ''' HandleAccepted reports a cancel. The search and selection handlers are attached in code, not
    ''' through Handles clauses.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        moCompleteList = SysPopupListEntry.ListSysPopupListEntries(moSysPopupEntry)
        lvPopupParagraphs.ItemsSource = moCompleteList
        Cancelled = True
        AddHandler txtSearch.TextChanged, AddressOf txtSearch_TextChanged
        AddHandler lvPopupParagraphs.SelectionChanged, AddressOf lvPopupParagraphs_SelectionChanged
        btnOpenPrecedent.ToolTip = "Show the Precedent for which you are selecting these Popups." & vbCrLf & vbCrLf & _
            "Please note that if you make changes to the Precedent while you are generating documents the changes will not apply to the documents you are currently generating." & vbCrLf & vbCrLf & _
            "If you wish to generate documents based on the modified precedent, please re-start the Document Generation process."
        ' Both parts are trimmed, so a name "Lease " with document "L01 " shows as "Lease (L01)".
        rPrecedentType.Text = moSysPopupEntry.TargetDocument.Name.Trim() & " (" & moSysPopupEntry.TargetDocument.Document.Trim() & ")"
        ' With "no" the inline preview is filled at load; with "yes" the constructor has already
        ' hidden it.
        If TellaNo.ShowDockedOutPreview = "no" Then
            TellaNo.DoPreview(pvPreview, moDTG)
        End If
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' Writes the selected text to a plaintext docx in a fresh temp folder and passes that document
    ''' to TellaNo.GetDocumentsToGenerate. It reads each returned TempGenFile back into
    ''' moSysPopupEntry.sPopupString, then closes the window whatever the outcome.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        BusyOrNot.SetBusy()
        Cancelled = False
        SaveWindowState()
        Dim oDocumentsToGenerate As New List(Of DocumentToGenerate)
        Dim oDocumentToGenerate As DocumentToGenerate = moDTG.Clone()
        Dim sTempFolder As String = TellaNo.CreateATempFolder(False)
        oDocumentToGenerate.TempLocation = sTempFolder
        Dim oConverterResult As LanneVan.ConverterResult
        ' Empty text, as after Skip, adds nothing, so an empty list is still passed on to
        ' generation.
        If Not txtParagraph Is Nothing AndAlso Not String.IsNullOrEmpty(txtParagraph.Text) Then
            oConverterResult = LanneVan.Pose.CreatePlaintextDocx(txtParagraph.Text, sTempFolder, "dpopup", True)
            If Not oConverterResult Is Nothing Then
                oDocumentToGenerate.TempFile = oConverterResult.ConvertedFile
                oDocumentsToGenerate.Add(oDocumentToGenerate)
                ' Case-insensitive check for a nested dpopup marker in the chosen text; it only
                ' informs the user, and generation carries on.
                If txtParagraph.Text.ToLower().IndexOf("[sys:dpopup") > -1 Then
                    MsgBox("Please note that there are further ""dpopup"" instructions in" & vbCrLf & _
                        "at least one of the paragraphs you selected." & vbCrLf & vbCrLf & _
                        "You must select further paragraphs to include in the document.", MsgBoxStyle.Information, "You will be asked to select further paragraphs")
                End If
            End If
        End If

        BusyOrNot.SetBusy()
        ' If generation throws, the user is told, nothing is stored and the dialog reports a cancel.
        Try
            If Not oDocumentsToGenerate Is Nothing Then
                ' The returned list replaces the input list; only its entries with a TempGenFile
                ' affect the popup string below.
                oDocumentsToGenerate = TellaNo.GetDocumentsToGenerate(oDocumentsToGenerate, Owner, mnActionID, msCaseCode, msCurrentHandler, False)
            End If
        Catch ex As Exception
            Cancelled = True
            oDocumentsToGenerate = Nothing
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Document generation failed")
        End Try

        BusyOrNot.SetBusy()
        If Not oDocumentsToGenerate Is Nothing Then
            ' Each returned document with a TempGenFile overwrites sPopupString, so with several
            ' the last one wins; an empty read stores String.Empty rather than leaving the old
            ' value.
            For Each oDocumentToGenerate In oDocumentsToGenerate
                If Not oDocumentToGenerate Is Nothing Then
                    Dim sPopupString As String = String.Empty
                    If Not String.IsNullOrEmpty(oDocumentToGenerate.TempGenFile) Then
                        TellaNo.ReadPlainTextDocX(oDocumentToGenerate.TempGenFile, sPopupString)
                        If String.IsNullOrEmpty(sPopupString) Then
                            moSysPopupEntry.sPopupString = String.Empty
                        Else
                            moSysPopupEntry.sPopupString = sPopupString
                        End If
                    End If
                End If
            Next
        End If
        ' Callers read Cancelled after the dialog closes; it is False here unless generation
        ' threw.
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        ' Window state is saved on cancel as well as on accept.
        Cancelled = True
        SaveWindowState()
        Close()
    End Sub

    ''' <summary>
    ''' Implemented as a no-op; the search and refocus timers are not stopped by it.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        ' Detaches the shared Refocus handler added in the constructor so the closed window stops
        ' receiving refocus requests.
        RemoveHandler TellaNo.Refocus, AddressOf Refocus
        MyBase.OnClosed(e)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub

    Sub New(ByVal sCaseCode As String, _
        ByVal nActionID As Integer, ByVal sCurrentHandler As String, ByVal oSysPopupEntry As SysPopupEntry)
        ' Assigned before InitializeComponent, which creates the window's controls, including
        ' pvPreview.
        ZenroTro.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        msCaseCode = sCaseCode
        mnActionID = nActionID
        msCurrentHandler = sCurrentHandler
        rMatterLabel1.Text = TellaNo.MatterLabel
        rMatterLabel2.Text = TellaNo.MatterLabel
        tbMatterLabel.Text = TellaNo.MatterLabel
        tbMatterCode.Text = TellaNo.CaseCode
        tbClientName.Text = TellaNo.ClientName
        tbMatterDescription.Text = TellaNo.MatterDescription
        moSysPopupEntry = oSysPopupEntry
        ' moDTG is only set when an entry is supplied.
        If Not oSysPopupEntry Is Nothing Then moDTG = moSysPopupEntry.TargetDocument

        Dim oAppKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Dim sPosition As String = "Top"
        Try
            ' A failed registry read keeps the default "Top".
            sPosition = oAppKey.GetValue("NetDocGenPositionDetails", "Top")
        Catch
        End Try

        ' Any stored value other than "Tooltip", including unexpected ones, places the matter
        ' details at the top.
        If sPosition <> "Tooltip" Then
            MoveDetailsToTop(Nothing, Nothing)
        Else
            MoveDetailsToTooltip(Nothing, Nothing)
        End If

        ' With the docked-out preview in use, the stored pin state is reset to "False", row 0
        ' collapses to Auto, and the inline preview, precedent and dock-out buttons are hidden.
        If TellaNo.ShowDockedOutPreview = "yes" Then
            oAppKey.SetValue("SysPopupPinned", "False", Microsoft.Win32.RegistryValueKind.String)

            gPreview.RowDefinitions(0).Height = GridLength.Auto

            pvPreview.Visibility = Visibility.Hidden

            btnOpenPrecedent.Visibility = Visibility.Hidden
            btnDockOut.Visibility = Visibility.Hidden
        Else
            ' Starts collapsed (ClosePreview keeps it open only if its hit test finds the mouse
            ' over the preview area), then a stored "True" reopens and pins the panel.
            ClosePreview(Nothing, Nothing)
            Dim sPinned As String = oAppKey.GetValue("SysPopupPinned", "False")
            If sPinned = "True" Then
                OpenPreview(Nothing, Nothing)
                PinPreview(Nothing, Nothing)
            End If
        End If

        AddHandler TellaNo.Refocus, AddressOf Refocus
        dcLoad.DoLoaded(Me)
    End Sub
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        HandleCancel()
    End Sub

    ''' <summary>
    ''' Each change discards any pending timer and starts a new 500 ms one, so typing "abc" quickly
    ''' runs the filter once, 500 ms after the last key.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        If Not dtReloadSearch Is Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If
        dtReloadSearch = New System.Windows.Forms.Timer
        dtReloadSearch.Interval = 500
        dtReloadSearch.Start()
    End Sub

    Private Sub dtReloadSearch_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtReloadSearch.Tick
        ' The timer is released first so each pause in typing runs the filter exactly once.
        If Not dtReloadSearch Is Nothing Then
            dtReloadSearch.Stop()
            dtReloadSearch.Enabled = False
            dtReloadSearch = Nothing
        End If

        ' Clearing the box resets every entry's Search and shows the full list again.
        If String.IsNullOrEmpty(txtSearch.Text) Then
            For Each opopupListEntry As SysPopupListEntry In moCompleteList
                opopupListEntry.Search = String.Empty
            Next
            lvPopupParagraphs.ItemsSource = moCompleteList
        Else
            Dim oCollectionList As New List(Of SysPopupListEntry)
            For Each opopupListEntry As SysPopupListEntry In moCompleteList
                opopupListEntry.Search = txtSearch.Text
                Dim bShow As Boolean = False
                If Not String.IsNullOrEmpty(opopupListEntry.Search) Then
                    bShow = False
                    ' Case-insensitive substring match under the current culture, so "rent"
                    ' matches "Annual Rent Review".
                    If opopupListEntry.ActualPopupText.IndexOf(opopupListEntry.Search, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        bShow = True
                    End If
                End If

                If bShow = True Then
                    oCollectionList.Add(opopupListEntry)
                End If
            Next
            lvPopupParagraphs.ItemsSource = oCollectionList
        End If
    End Sub

    Private Sub btnOpenPrecedent_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOpenPrecedent.Click
        ' The precedent is launched before StartDocAssist is raised.
        TellaNo.RaiseLaunchDocument(moDTG)

        TellaNo.RaiseStartDocAssist()
    End Sub

    ''' <summary>
    ''' After maintenance the list is reloaded and the text rebuilt; ItemsSource becomes the full
    ''' list, so any active search filter no longer applies to what is shown.
    ''' </summary>
    Private Sub AddMaintainParagraphs(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        TellaNo.RaiseMaintainPopupParagraphs(Window.GetWindow(Me))
        moCompleteList = SysPopupListEntry.ListSysPopupListEntries(moSysPopupEntry)
        lvPopupParagraphs.ItemsSource = moCompleteList
        DoProcessParagraphs()
    End Sub

    ''' <summary>
    ''' Clicking a row's checkbox makes that row the only selected item, which raises
    ''' SelectionChanged and so rebuilds the text through DoProcessParagraphs.
    ''' </summary>
    Private Sub ProcessParagraphs(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim ochkParagraph As CheckBox = Nothing
        ochkParagraph = TryCast(sender, CheckBox)
        If Not ochkParagraph Is Nothing Then
            If Not ochkParagraph.DataContext Is Nothing Then
                Dim opopupParagraph As SysPopupListEntry = Nothing
                opopupParagraph = TryCast(ochkParagraph.DataContext, SysPopupListEntry)
                If Not opopupParagraph Is Nothing Then
                    lvPopupParagraphs.UnselectAll()
                    lvPopupParagraphs.SelectedItem = opopupParagraph
                End If
            End If
        End If
    End Sub

    Private Sub DoRadio(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DoProcessParagraphs()
    End Sub

    Private Sub lvPopupParagraphs_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        DoProcessParagraphs()
    End Sub
    ''' <summary>
    ''' Clears Selected on every entry in the full list, then marks each selected entry and joins
    ''' their ActualPopupText with vbNewLine in SelectedItems order; selecting "One" then "Two"
    ''' gives "One" &amp; vbNewLine &amp; "Two", and no selection gives an empty box.
    ''' </summary>
    Private Sub DoProcessParagraphs()
        Dim sPopupText As String = String.Empty

        For Each opopupParagraph As SysPopupListEntry In moCompleteList
            opopupParagraph.Selected = False
        Next

        If lvPopupParagraphs.SelectedItems Is Nothing Then
            txtParagraph.Text = String.Empty
        Else
            For Each oSelectedItem As Object In lvPopupParagraphs.SelectedItems
                Dim opopupParagraph As SysPopupListEntry = Nothing
                opopupParagraph = TryCast(oSelectedItem, SysPopupListEntry)
                If Not opopupParagraph Is Nothing Then
                    opopupParagraph.Selected = True
                    If Not String.IsNullOrEmpty(sPopupText) Then
                        sPopupText &= vbNewLine
                    End If
                    sPopupText &= opopupParagraph.ActualPopupText
                End If
            Next
        End If
        txtParagraph.Text = sPopupText
    End Sub

    ''' <summary>
    ''' Hides the inline preview and gives column 0 the full width, then hands moDTG to a separate
    ''' docked-out window and listens for its DockInPreview to restore the layout.
    ''' </summary>
    Private Sub btnDockOut_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDockOut.Click
        gPreview.RowDefinitions(0).Height = GridLength.Auto
        pvPreview.Visibility = Visibility.Hidden

        btnOpenPrecedent.Visibility = Visibility.Hidden
        btnDockOut.Visibility = Visibility.Hidden

        gPinPreview.Visibility = Visibility.Hidden
        gUnPinPreview.Visibility = Visibility.Hidden

        gPreviewContainer.Visibility = Visibility.Hidden
        gBody.ColumnDefinitions(0).Width = New GridLength(1, GridUnitType.Star)
        gBody.ColumnDefinitions(1).Width = GridLength.Auto

        TellaNo.DoDockout(Owner, moDTG)
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
    End Sub
    Private Sub DockinPreview()
        ' The handler is removed and the shared reference cleared before Close, so the closing
        ' window is no longer reachable through TellaNo.moDockedOutPreview.
        If Not TellaNo.moDockedOutPreview Is Nothing Then
            TellaNo.moDockedOutPreview.SaveWindowState()
            RemoveHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
            Dim oPreview As DockedOutPreviewDialog = TellaNo.moDockedOutPreview
            TellaNo.moDockedOutPreview = Nothing
            oPreview.Close()

            gPreviewContainer.Visibility = Visibility.Visible
            gPreview.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)
            Dim oHandlerAuthorisations As HandlerAuthorisations = Nothing
            oHandlerAuthorisations = TellaNo.MyAuthorisations
            pvPreview.Visibility = Visibility.Visible
            ' Without authorisations the precedent button is shown; otherwise their
            ' ShowOpenPrecedents decides.
            If Not oHandlerAuthorisations Is Nothing Then
                btnOpenPrecedent.Visibility = oHandlerAuthorisations.ShowOpenPrecedents
            Else
                btnOpenPrecedent.Visibility = Visibility.Visible
            End If
            btnDockOut.Visibility = Visibility.Visible

            ' The body is restored to a 7:5 split between list and preview, with a fixed height of
            ' 400.
            Me.gBody.ColumnDefinitions(0).Width = New GridLength(7, GridUnitType.Star)
            gBody.ColumnDefinitions(1).Width = New GridLength(5, GridUnitType.Star)
            Me.Height = 400
            Me.MinHeight = 400
            Me.SizeToContent = SizeToContent.Manual

            ' Leaves the panel collapsed unless the mouse is over the preview area.
            ClosePreview(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Restarts a 100 ms timer, so several refocus requests within that time lead to a single
    ''' Activate call.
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

    Private Sub dcLoad_SetPreviewHandler() Handles dcLoad.SetPreviewHandler
        ' Reattaches the dock-in handler to the current docked-out window. The inline preview is
        ' reloaded only when that window holds a different DTG object, compared by reference.
        AddHandler TellaNo.moDockedOutPreview.DockInPreview, AddressOf DockinPreview
        If TellaNo.moDockedOutPreview.DTG Is moDTG Then
        Else
            TellaNo.DoPreview(pvPreview, moDTG)
        End If
        Refocus()
    End Sub

    Private Sub dtReFocus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtReFocus.Tick
        If Not dtReFocus Is Nothing Then
            dtReFocus.Interval = 1000000
            dtReFocus.Stop()
            dtReFocus.Enabled = False
            dtReFocus = Nothing
        End If
        ' Activates the window that hosts this dialog.
        Window.GetWindow(Me).Activate()
    End Sub

    Private Sub btnSkip_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSkip.Click
        ' Unselecting raises SelectionChanged when anything was selected, which empties
        ' txtParagraph, so HandleAccepted generates without a paragraph document.
        lvPopupParagraphs.UnselectAll()
        HandleAccepted()
    End Sub
    ''' <summary>
    ''' Does nothing while the docked-out preview is in use. Otherwise it expands row 0 to fill,
    ''' sets row 2 to 3 pixels, swaps the show-preview grip for the pin grip and loads the preview.
    ''' </summary>
    Private Sub OpenPreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If TellaNo.ShowDockedOutPreview = "yes" Then
        Else
            pvPreview.Visibility = Visibility.Visible
            gPinPreview.Visibility = Visibility.Visible
            gUnPinPreview.Visibility = Visibility.Hidden

            btnDockOut.Visibility = Visibility.Visible

            gPreview.RowDefinitions(0).Height = New GridLength(1, GridUnitType.Star)

            gPreview.RowDefinitions(2).Height = New GridLength(3, GridUnitType.Pixel)
            gShowPreview.Visibility = Visibility.Hidden

            Dim oHandlerAuthorisations As HandlerAuthorisations = Nothing
            oHandlerAuthorisations = TellaNo.MyAuthorisations
            If Not oHandlerAuthorisations Is Nothing Then
                btnOpenPrecedent.Visibility = oHandlerAuthorisations.ShowOpenPrecedents
            Else
                btnOpenPrecedent.Visibility = Visibility.Visible
            End If

            TellaNo.DoPreview(pvPreview, moDTG)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while docked out or while pinned (the unpin grip is visible).
    ''' </summary>
    Private Sub ClosePreview(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If TellaNo.ShowDockedOutPreview = "yes" Then
        ElseIf gUnPinPreview.Visibility = Visibility.Visible Then
        Else
            Dim bHit As Boolean = False
            ' The element under the mouse decides: a Border inside the grid named gPreview, or the
            ' gPreview or gPreviewContainer grid itself, counts as still over the preview, so the
            ' panel stays open.
            Dim ohit As Object = gBody.InputHitTest(Mouse.GetPosition(gBody))
            If Not ohit Is Nothing Then
                Dim oBorderParent As Controls.Border = Nothing
                Dim oGridParent As Controls.Grid = Nothing
                Try
                    oBorderParent = TryCast(ohit, Controls.Border)
                Catch
                End Try
                If Not oBorderParent Is Nothing Then
                    If Not oBorderParent.Parent Is Nothing Then
                        Try
                            oGridParent = TryCast(oBorderParent.Parent, Controls.Grid)
                        Catch
                        End Try
                        If Not oGridParent Is Nothing Then
                            If oGridParent.Name = "gPreview" Then bHit = True
                        End If
                    End If
                Else
                    Try
                        oGridParent = TryCast(ohit, Controls.Grid)
                    Catch
                    End Try
                    If Not oGridParent Is Nothing Then
                        If oGridParent.Name = "gPreview" Then
                            bHit = True
                        ElseIf oGridParent.Name = "gPreviewContainer" Then
                            bHit = True
                        End If
                    End If
                End If

            End If

            If bHit = True Then
            Else
                ' Collapsing rows 0 and 2 to Auto, with the preview hidden, leaves only the
                ' show-preview grip visible.
                gPreview.RowDefinitions(0).Height = GridLength.Auto
                gPreview.RowDefinitions(2).Height = GridLength.Auto

                ' following lines of code will make the preview control invisible.
                pvPreview.Visibility = Visibility.Hidden

                gPinPreview.Visibility = Visibility.Hidden
                gUnPinPreview.Visibility = Visibility.Hidden

                btnDockOut.Visibility = Visibility.Hidden
                btnOpenPrecedent.Visibility = Visibility.Hidden

                gShowPreview.Visibility = Visibility.Visible
            End If
        End If
    End Sub
    Private Sub PinPreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Pinning hides the dock-out and precedent buttons and stores "True", which the next
        ' constructor uses to reopen and pin the panel.
        gPinPreview.Visibility = Visibility.Hidden

        btnDockOut.Visibility = Visibility.Hidden
        btnOpenPrecedent.Visibility = Visibility.Hidden

        gUnPinPreview.Visibility = Visibility.Visible

        Dim oAppKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        oAppKey.SetValue("SysPopupPinned", "True", Microsoft.Win32.RegistryValueKind.String)
    End Sub
    Private Sub UnPinPreview(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Unpinning brings the dock-out and precedent buttons back, the latter subject to
        ' authorisations, and stores "False".
        gPinPreview.Visibility = Visibility.Visible

        btnDockOut.Visibility = Visibility.Visible
        Dim oHandlerAuthorisations As HandlerAuthorisations = Nothing
        oHandlerAuthorisations = TellaNo.MyAuthorisations
        If Not oHandlerAuthorisations Is Nothing Then
            btnOpenPrecedent.Visibility = oHandlerAuthorisations.ShowOpenPrecedents
        Else
            btnOpenPrecedent.Visibility = Visibility.Visible
        End If
        gUnPinPreview.Visibility = Visibility.Hidden

        Dim oAppKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        oAppKey.SetValue("SysPopupPinned", "False", Microsoft.Win32.RegistryValueKind.String)
    End Sub
    Private Sub MoveDetailsToTooltip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' gMatterDetails is moved only when it sits in the other container; the registry is
        ' written only on an actual move, while the toggle grips are always updated.
        If gMatterDetails.Parent Is gMatterDetailsTop Then
            gMatterDetailsTop.Children.Remove(gMatterDetails)
            gMatterDetailsToolTip.Children.Add(gMatterDetails)
            Dim oAppKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
            oAppKey.SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)
        End If

        gMoveToTooltip.Visibility = Visibility.Hidden
        gMoveToTopOfDialog.Visibility = Visibility.Visible
    End Sub

    Private Sub MoveDetailsToTop(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Mirror of MoveDetailsToTooltip; the constructor calls it with Nothing arguments to apply
        ' the stored position.
        If gMatterDetails.Parent Is gMatterDetailsToolTip Then
            gMatterDetailsToolTip.Children.Remove(gMatterDetails)
            gMatterDetailsTop.Children.Add(gMatterDetails)
            Dim oAppKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
            oAppKey.SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
        End If

        gMoveToTooltip.Visibility = Visibility.Visible

        gMoveToTopOfDialog.Visibility = Visibility.Hidden
    End Sub
End Class
