' A WPF dialog for choosing which case associates' email addresses go into the To, CC and BCC
' recipient lists. The caller must set associateList and CurrentRecList before the window loads.
' On Loaded the associate list is filtered and the three text boxes are built from CurrentRecList.
' Buttons or a double-click then move the selected associates' emails between the three lists of
' that same CurrentRecList object, and each change rebuilds the text boxes. Cancelled starts True
' and becomes False only through OK.
Imports System.Windows
Imports System.Windows.Controls


Public Class SelectCaseAssociates
    ''' <summary>
    ''' Tick count taken in the constructor, before the window is shown. The Closed handler
    ''' subtracts it to measure how long the dialog stayed open.
    ''' </summary>
    Dim mnDialogLoaded As Long
    Private Sub SelectCaseAssociates_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nEndTime As Long = Date.Now.Ticks
        Dim nTimeSpent As TimeSpan = New TimeSpan(nEndTime - mnDialogLoaded)
        ' Ticks are 100-nanosecond units, so TimeSpan converts the difference to minutes. For
        ' example, a dialog open for 3 minutes gives TotalMinutes = 3, which is above 2, so the
        ' open time is logged.
        If nTimeSpent.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & nTimeSpent.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Both calls dereference associateList and CurrentRecList, so the caller must assign them
    ''' before the window is shown.
    ''' </summary>
    Private Sub SelectCaseAssociates_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        FilterAssociateList()
        SetTextBoxes()
    End Sub
    ''' <summary>
    ''' Rebuilds all three boxes from scratch from CurrentRecList, joining entries with "; ". For
    ''' example, a ToList of {a, b} shows as "a; b". The shown code never reads text typed into
    ''' these boxes back into the lists.
    ''' </summary>
    Private Sub SetTextBoxes()
        txtTo.Text = ""
        txtCC.Text = ""
        txtBCC.Text = ""
        For Each sRecipient As String In CurrentRecList.ToList
            If txtTo.Text <> "" Then txtTo.Text &= "; "
            txtTo.Text &= sRecipient
        Next
        For Each sRecipient As String In CurrentRecList.CCList
            If txtCC.Text <> "" Then txtCC.Text &= "; "
            txtCC.Text &= sRecipient
        Next
        For Each sRecipient As String In CurrentRecList.BCCList
            If txtBCC.Text <> "" Then txtBCC.Text &= "; "
            txtBCC.Text &= sRecipient
        Next
    End Sub


    Public Property Cancelled As Boolean
    ''' <summary>
    ''' These two fields let the title area tell a double-click from a drag, using the time of the
    ''' previous left press.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    Private mnLastHeaderLeftButtonUp As Long

    Public Property CurrentRecList As MailRecipientList
    Public Property associateList As List(Of CaseAssociate)

    Private Sub SelectCaseAssociates_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        gbHeaderDoubleClicked = False
        ' Two left presses less than 2,000,000 ticks (0.2 seconds) apart count as a double-click,
        ' and DragMove is skipped for that press. For example, presses at ticks 10,000,000 and
        ' 11,500,000 differ by 1,500,000, so they count as a double-click. If the clock reads
        ' earlier than the stored time, the press only resets the stored time and no drag starts.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim lNow = Now.Ticks
            If lNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = lNow
            Else
                Dim lDiff As Long = lNow - mnLastHeaderLeftButtonUp
                If lDiff < 2000000 Then
                    gbHeaderDoubleClicked = True
                End If
                mnLastHeaderLeftButtonUp = lNow
                If Not gbHeaderDoubleClicked Then
                    DragMove()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every entry that matches without regard to case. The index only advances when
    ''' nothing was removed, because RemoveAt shifts the later items down one place. For example,
    ''' removing "A" from ["A","a","b"] leaves ["b"].
    ''' </summary>
    Private Sub RemoveListItemFrom(ByVal TL As List(Of String), ByVal sValue As String)
        Dim nIndex As Integer = 0
        While nIndex < TL.Count
            If TL.Item(nIndex).ToLower = sValue.ToLower Then
                TL.RemoveAt(nIndex)
            Else
                nIndex = nIndex + 1
            End If
        End While
    End Sub
    ''' <summary>
    ''' Adds the value only when no entry already matches it without regard to case. This keeps each
    ''' list free of duplicates, and the casing already in the list is kept.
    ''' </summary>
    Private Sub AddListItemTo(ByVal TL As List(Of String), ByVal sValue As String)
        For nIndex = 0 To TL.Count - 1
            If TL.Item(nIndex).ToLower = sValue.ToLower Then Return
        Next
        TL.Add(sValue)
    End Sub
    ''' <summary>
    ''' Each selected email is first removed from CC and BCC, then added to To, so an address sits
    ''' in only one of the three lists. The CC and BCC buttons below follow the same pattern for
    ''' their own list.
    ''' </summary>
    Private Sub btnTo_Click(sender As Object, e As RoutedEventArgs) Handles btnTo.Click
        For Each ca As CaseAssociate In lvAssociates.SelectedItems
            RemoveListItemFrom(CurrentRecList.CCList, ca.Email)
            RemoveListItemFrom(CurrentRecList.BCCList, ca.Email)
            AddListItemTo(CurrentRecList.ToList, ca.Email)
        Next
        SetTextBoxes()
        lvAssociates.SelectedItems.Clear()
    End Sub
    Private Sub btnCC_Click(sender As Object, e As RoutedEventArgs) Handles btnCC.Click
        For Each ca As CaseAssociate In lvAssociates.SelectedItems
            RemoveListItemFrom(CurrentRecList.ToList, ca.Email)
            RemoveListItemFrom(CurrentRecList.BCCList, ca.Email)
            AddListItemTo(CurrentRecList.CCList, ca.Email)
        Next
        SetTextBoxes()
        lvAssociates.SelectedItems.Clear()
    End Sub
    Private Sub btnBCC_Click(sender As Object, e As RoutedEventArgs) Handles btnBCC.Click
        For Each ca As CaseAssociate In lvAssociates.SelectedItems
            RemoveListItemFrom(CurrentRecList.ToList, ca.Email)
            RemoveListItemFrom(CurrentRecList.CCList, ca.Email)
            AddListItemTo(CurrentRecList.BCCList, ca.Email)
        Next
        SetTextBoxes()
        lvAssociates.SelectedItems.Clear()
    End Sub
    ''' <summary>
    ''' The clear buttons also set msLastFocus, so a later double-click in the list adds to the list
    ''' that was just cleared.
    ''' </summary>
    Private Sub btnToClear_Click(sender As Object, e As RoutedEventArgs) Handles btnToClear.Click
        msLastFocus = "TO"
        CurrentRecList.ToList.Clear()
        SetTextBoxes()
    End Sub
    Private Sub btnCCClear_Click(sender As Object, e As RoutedEventArgs) Handles btnCCClear.Click
        msLastFocus = "CC"
        CurrentRecList.CCList.Clear()
        SetTextBoxes()
    End Sub
    Private Sub btnBCCClear_Click(sender As Object, e As RoutedEventArgs) Handles btnBCCClear.Click
        msLastFocus = "BCC"
        CurrentRecList.BCCList.Clear()
        SetTextBoxes()
    End Sub
    ''' <summary>
    ''' Cancelled is already True from the constructor. Setting it again here keeps Cancel correct
    ''' even after an earlier OK had reset it.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Close()
    End Sub
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click

        Cancelled = False
        Close()
    End Sub


    ''' <summary>
    ''' Holds "TO", "CC", "BCC" or empty. The focus handlers for each row's button, clear image and
    ''' text box set it, and the list's double-click handler reads it.
    ''' </summary>
    Private msLastFocus As String = ""

    Private Sub btnTo_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnTo.GotFocus
        msLastFocus = "TO"
    End Sub
    Private Sub btnToClearImg_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnToClearImg.GotFocus
        msLastFocus = "TO"
    End Sub
    Private Sub btnCC_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnCC.GotFocus
        msLastFocus = "CC"
    End Sub
    Private Sub btnCCClearImg_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnCCClearImg.GotFocus
        msLastFocus = "CC"
    End Sub
    Private Sub btnBCC_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnBCC.GotFocus
        msLastFocus = "BCC"
    End Sub
    Private Sub btnBCCClearImg_GotFocus(sender As Object, e As RoutedEventArgs) Handles btnBCCClearImg.GotFocus
        msLastFocus = "BCC"
    End Sub
    Private Sub txtTo_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtTo.GotFocus
        msLastFocus = "TO"
    End Sub
    Private Sub txtCC_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtCC.GotFocus
        msLastFocus = "CC"
    End Sub
    Private Sub txtBCC_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtBCC.GotFocus
        msLastFocus = "BCC"
    End Sub

    ''' <summary>
    ''' A double-click applies the same move as the matching button. The target list is chosen by
    ''' msLastFocus, and both an empty value and "TO" fall to the Case Else branch, which adds to
    ''' To.
    ''' </summary>
    Private Sub lvAssociates_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lvAssociates.MouseDoubleClick
        Select Case msLastFocus
            Case "CC"
                For Each ca As CaseAssociate In lvAssociates.SelectedItems
                    RemoveListItemFrom(CurrentRecList.ToList, ca.Email)
                    RemoveListItemFrom(CurrentRecList.BCCList, ca.Email)
                    AddListItemTo(CurrentRecList.CCList, ca.Email)
                Next
                SetTextBoxes()
                lvAssociates.SelectedItems.Clear()
            Case "BCC"
                For Each ca As CaseAssociate In lvAssociates.SelectedItems
                    RemoveListItemFrom(CurrentRecList.ToList, ca.Email)
                    RemoveListItemFrom(CurrentRecList.CCList, ca.Email)
                    AddListItemTo(CurrentRecList.BCCList, ca.Email)
                Next
                SetTextBoxes()
                lvAssociates.SelectedItems.Clear()
            Case Else
                For Each ca As CaseAssociate In lvAssociates.SelectedItems
                    RemoveListItemFrom(CurrentRecList.CCList, ca.Email)
                    RemoveListItemFrom(CurrentRecList.BCCList, ca.Email)
                    AddListItemTo(CurrentRecList.ToList, ca.Email)
                Next
                SetTextBoxes()
                lvAssociates.SelectedItems.Clear()
        End Select
    End Sub
    Public Sub New(ByVal sCaseLabel As String)

        ' This call is required by the designer.
        mnDialogLoaded = Date.Now.Ticks
        ' The global case label is set before InitializeComponent, and the labels are then read
        ' back into the header runs and the window title.
        LabelHelper.GlobalCaseLabel = sCaseLabel
        InitializeComponent()
        rClient.Text = LabelHelper.GlobalClientLabel
        rCase.Text = LabelHelper.GlobalCaseLabel
        ' Each checkbox starts from a saved user setting, defaulting to "True". These keys are the
        ' same ones btnSetDefault_Click writes.
        cbExcludeClientContacts.IsChecked = KHCommonControls.SharedProc.GetUserSetting("OutlookExcludeClientContacts", "True")
        cbShowAssignedOnly.IsChecked = KHCommonControls.SharedProc.GetUserSetting("OutlookAssignedContactOnly", "True")
        Title = "Select " & LabelHelper.GlobalCaseLabel & " " & LabelHelper.GlobalAssociateLabel & "s"
        ' Closing the window any way other than OK, including the title-bar close, leaves
        ' Cancelled True.
        Cancelled = True
        ' Add any initialization after the InitializeComponent() call.

    End Sub


    ''' <summary>
    ''' An associate is hidden if it is a client contact while the exclude box is checked, or if it
    ''' is unassigned (IsAssignedContact = 0) while the assigned-only box is checked. The search
    ''' text is trimmed and matched as a substring, ignoring case, against Name, then Code, then
    ''' Email, then FullName. The flag b stops an associate from being added more than once. For
    ''' example, "smi" matches Name "Smith", so the associate is added once even if its email also
    ''' contains "smi". A blank or whitespace-only search lets through everything the checkboxes
    ''' allow.
    ''' </summary>
    Private Sub FilterAssociateList()
        Dim fList As New List(Of CaseAssociate)
        Dim bThereAreNonAssignedContacts As Boolean = False
        Dim bThereAreClientContacts As Boolean = False

        For Each ca As CaseAssociate In associateList
            Dim b As Boolean = False
            Dim bMatchesCause As Boolean = False
            If ca.Type = "Client Contact" Then
                bThereAreClientContacts = True
                If cbExcludeClientContacts.IsChecked Then bMatchesCause = True
            End If
            If ca.IsAssignedContact = 0 Then
                bThereAreNonAssignedContacts = True
                If cbShowAssignedOnly.IsChecked Then bMatchesCause = True
            End If
            If bMatchesCause Then Continue For
            If Not String.IsNullOrWhiteSpace(txtSearch.Text) Then
                If ca.Name.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    fList.Add(ca)
                    b = True
                End If
                If Not b Then
                    If ca.Code.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        fList.Add(ca)
                        b = True
                    End If
                End If
                If Not b Then
                    If ca.Email.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        fList.Add(ca)
                        b = True
                    End If
                End If
                If Not b Then
                    If ca.FullName.IndexOf(txtSearch.Text.Trim, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        fList.Add(ca)
                        b = True
                    End If
                End If
            Else
                fList.Add(ca)
            End If
        Next
        ' The two flags are set before the Continue For, so a checkbox stays visible whenever any
        ' associate of its kind exists, even when its own filter hides all of them.
        If bThereAreNonAssignedContacts = False Then cbShowAssignedOnly.Visibility = Windows.Visibility.Collapsed Else cbShowAssignedOnly.Visibility = Windows.Visibility.Visible
        If bThereAreClientContacts = False Then cbExcludeClientContacts.Visibility = Windows.Visibility.Collapsed Else cbExcludeClientContacts.Visibility = Windows.Visibility.Visible
        ' A new list is assigned on every call, replacing the ListView's item source rather than
        ' changing it in place.
        lvAssociates.ItemsSource = fList

    End Sub
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        FilterAssociateList()

    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        ' Emptying the text raises TextChanged, which refilters the list. When the box is already
        ' empty the text does not change, so nothing refilters.
        txtSearch.Text = ""
    End Sub

    ''' <summary>
    ''' Changing either checkbox refilters the list and reveals btnSetDefault, so the new state can
    ''' be saved as the user's default.
    ''' </summary>
    Private Sub cbExcludeClientContacts_Click(sender As Object, e As RoutedEventArgs) Handles cbExcludeClientContacts.Click
        FilterAssociateList()
        btnSetDefault.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub cbShowAssignedOnly_Click(sender As Object, e As RoutedEventArgs) Handles cbShowAssignedOnly.Click
        FilterAssociateList()
        btnSetDefault.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub btnSetDefault_Click(sender As Object, e As RoutedEventArgs) Handles btnSetDefault.Click
        Try
            ' Both checkbox states are stored as "True" or "False" under the keys the constructor
            ' reads. Errors from saving are caught and discarded, and the button is hidden again
            ' in either case.
            KHCommonControls.SharedProc.SetUserSetting("OutlookExcludeClientContacts", cbExcludeClientContacts.IsChecked.ToString)
            KHCommonControls.SharedProc.SetUserSetting("OutlookAssignedContactOnly", cbShowAssignedOnly.IsChecked.ToString)
        Catch

        End Try
        btnSetDefault.Visibility = Windows.Visibility.Collapsed
    End Sub
End Class
