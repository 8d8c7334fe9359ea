Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Partial Public Class PleaseCheckRecipients
    ''' <summary>
    ''' Ticks taken in the constructor, so the Closed check measures from construction rather than
    ''' from Loaded.
    ''' </summary>
    Private mnDialogLoaded As Long
    ''' <summary>
    ''' Keep track of what state we are in before the user minimizes this dialog
    ''' </summary>
    Dim moLastWindowstate As WindowState = WindowState.Normal

    Private gbHeaderDoubleClicked As Boolean      'Pick up when the user double clicks on the header when instaed of wanting to resize the window
    Private mnLastHeaderLeftButtonUp As Long

    ''' <summary>
    ''' Starts True in the constructor. Only OK, or clearing every address, sets it False. Cancel
    ''' and the title-bar close leave it True.
    ''' </summary>
    Public Property Cancelled As Boolean
    Public Property CaseCode As String
    Public Property CaseDescription As String
    Public Property SuspiciousAddresses As List(Of SuspiciousEmailAddress)

    Private Sub PleaseCheckRecipients_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim dtNow As Date = Date.Now()
        ' Tick difference turned into a span. For example, 3 minutes is 1,800,000,000 ticks,
        ' TotalMinutes is 3, and that is over the 2-minute limit, so it gets logged.
        Dim tsDialogDuration As New TimeSpan(dtNow.Ticks - mnDialogLoaded)
        If tsDialogDuration.TotalMinutes > 2 Then
            Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " & tsDialogDuration.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' CaseCode, CaseDescription and SuspiciousAddresses must be assigned before the window loads;
    ''' they are read only here.
    ''' </summary>
    Private Sub PleaseCheckRecipients_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Disable the normal minimize button hidden at the top of the window
        Globals.DisableMinimizeButton(Me)

        lblCaseCode.Text = Me.CaseCode
        lblCaseDescription.Text = Me.CaseDescription
        ' The caller's list itself is bound, so rows removed below are removed from the caller's
        ' SuspiciousAddresses too.
        Me.lvAddresses.ItemsSource = Me.SuspiciousAddresses
    End Sub

    Private Sub gbtnCancel_Click(sender As Object, e As MouseButtonEventArgs)
        Me.Close()
    End Sub

    Private Sub gbtnOK_Click(sender As Object, e As MouseButtonEventArgs)
        Me.Cancelled = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' The user has clicked on something, if that something is a DataContext to a SuspiciousAddress and the Address has a list of suggestions,
    ''' 1st - select the item in the listview and then
    ''' Show the list of suggestions and let the user pick
    ''' As a new Case Associate, address must be relevant to the Case
    ''' </summary>
    ''' <param name="sender">The object that raised the event</param>
    ''' <param name="e">The arguments associated with the raised event</param>
    Private Sub AddSuggestedCaseAssociate(sender As Object, e As RoutedEventArgs)
        Dim oSuspiciousAddress As SuspiciousEmailAddress = Nothing

        If sender IsNot Nothing Then
            Try
                ' sender is Object, so DataContext is late bound; the Catch turns a sender without
                ' a DataContext member into a silent no-op.
                If sender.DataContext Is Nothing Then
                    'Do nothing
                    Return
                End If
            Catch
                'Do nothing
                Return
            End Try

            oSuspiciousAddress = TryCast(sender.DataContext, SuspiciousEmailAddress)

            If oSuspiciousAddress IsNot Nothing Then
                If oSuspiciousAddress.oSuggestions IsNot Nothing Then
                    ' This button only acts when there is at least one suggestion;
                    ' AddNewCaseAssociate acts only when there are none, so exactly one of the two
                    ' responds for any row.
                    If oSuspiciousAddress.oSuggestions.Count <> 0 Then
                        ' Selecting the row matters: after a successful link, the removal loop
                        ' finds the address to drop through lvAddresses.SelectedItem.
                        Me.lvAddresses.SelectedItem = oSuspiciousAddress
                        Me.lvCASugg.ItemsSource = oSuspiciousAddress.oSuggestions
                        Me.tbCASugg.Text = oSuspiciousAddress.Address
                        Me.poCASugg.IsOpen = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The handler must set bSuccess to True once the link is stored. It starts False, so with no
    ''' handler nothing is removed.
    ''' </summary>
    Public Event SuggestedCaseAssociateSelected(CaseCode As String, oSug As CaseAssociateSuggestion, ByRef bSuccess As Boolean)
    ''' <summary>
    ''' A double-click on a suggestion does the same as the popup's OK button.
    ''' </summary>
    Private Sub lvCASugg_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvCASugg.MouseDoubleClick
        If e IsNot Nothing Then
            If e.OriginalSource IsNot Nothing Then
                Try
                    ' OriginalSource is whatever element was hit inside the row; its DataContext
                    ' is read late bound.
                    If e.OriginalSource.DataContext Is Nothing Then
                        'Do nothing
                        Return
                    End If
                Catch
                    'Do nothing
                    Return
                End Try

                Dim oSelectedSuggestion As CaseAssociateSuggestion = Nothing

                oSelectedSuggestion = TryCast(e.OriginalSource.DataContext, CaseAssociateSuggestion)

                If oSelectedSuggestion IsNot Nothing Then
                    Dim bSuccess As Boolean = False
                    RaiseEvent SuggestedCaseAssociateSelected(CaseCode, oSelectedSuggestion, bSuccess)
                    If bSuccess Then
                        'Find any Addresses entered with the Associate as a new Associate
                        Dim nLoop As Integer
                        Dim nCount As Integer

                        nCount = Me.SuspiciousAddresses.Count
                        nLoop = 0
                        ' Removing does not advance the index; the count shrinks instead, so no
                        ' entry is skipped. Is compares identity, so only the selected object
                        ' goes, not other rows with the same text.
                        While nLoop < nCount
                            'the != comes from an MSDN article
                            'https://msdn.microsoft.com/en-us/library/598fs0a2%28v=vs.100%29.aspx?f=255&MSPPError=-2147217396
                            If Me.SuspiciousAddresses(nLoop) Is Me.lvAddresses.SelectedItem Then
                                Me.SuspiciousAddresses.RemoveAt(nLoop)
                                nCount -= 1
                            Else
                                nLoop += 1
                            End If
                        End While

                        ' An emptied list means every recipient is now known, so the dialog closes
                        ' as if OK had been pressed.
                        If Me.SuspiciousAddresses.Count = 0 Then
                            Me.Cancelled = False
                            Me.Close()
                        End If

                        ' List(Of T) raises no change notifications; clearing and re-assigning
                        ' ItemsSource makes the ListView show the removal.
                        Me.lvAddresses.ItemsSource = Nothing
                        Me.lvAddresses.ItemsSource = Me.SuspiciousAddresses
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' sCode is empty when the new contact is not linked to an existing associate name.
    ''' </summary>
    Public Event QuickCaseAssociate(sName As String, sForename As String, sSurname As String, sAddress As String, sCode As String, sEmail As String, sCaseCode As String, sType As String, ByRef bSuccess As Boolean)

    Private Sub btnCCLinkOk_Click(sender As Object, e As RoutedEventArgs) Handles btnCCLinkOk.Click

        Dim bSuccess As Boolean = False

        If lvCASugg.SelectedItems IsNot Nothing Then
            If lvCASugg.SelectedItems.Count = 1 Then
                Dim sug As CaseAssociateSuggestion = TryCast(lvCASugg.SelectedItem, CaseAssociateSuggestion)
                If sug IsNot Nothing Then

                    RaiseEvent SuggestedCaseAssociateSelected(Me.CaseCode, sug, bSuccess)
                    If bSuccess Then
                        'Find any Addresses entered with the Associate as a new Associate
                        Dim nLoop As Integer
                        Dim nCount As Integer

                        nCount = Me.SuspiciousAddresses.Count
                        nLoop = 0
                        While nLoop < nCount
                            'the != comes from an MSDN article
                            'https://msdn.microsoft.com/en-us/library/598fs0a2%28v=vs.100%29.aspx?f=255&MSPPError=-2147217396
                            If Me.SuspiciousAddresses(nLoop) Is Me.lvAddresses.SelectedItem Then
                                Me.SuspiciousAddresses.RemoveAt(nLoop)
                                nCount -= 1
                            Else
                                nLoop += 1
                            End If
                        End While

                        If Me.SuspiciousAddresses.Count = 0 Then
                            Me.Cancelled = False
                            Me.Close()
                        End If

                        Me.lvAddresses.ItemsSource = Nothing
                        Me.lvAddresses.ItemsSource = Me.SuspiciousAddresses
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub btnCCLinkCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCCLinkCancel.Click
        Me.poCASugg.IsOpen = False
    End Sub

    ''' <summary>
    ''' The user has clicked on something, if that something is a DataContext to a SuspiciousAddress and the Address has no list of suggestions,
    ''' 1st - select the item in the listview and then
    ''' Show the list of associate names or let the User add a new one, as a new Case Associate, address must be relevant to the Case
    ''' </summary>
    ''' <param name="sender">The object that raised the event</param>
    ''' <param name="e">The arguments associated with the raised event</param>
    Private Sub AddNewCaseAssociate(sender As Object, e As RoutedEventArgs)
        Dim oSuspiciousAddress As SuspiciousEmailAddress = Nothing

        If sender IsNot Nothing Then
            Try
                If sender.DataContext Is Nothing Then
                    'Do nothing
                    Return
                End If
            Catch
                'Do nothing
                Return
            End Try

            oSuspiciousAddress = TryCast(sender.DataContext, SuspiciousEmailAddress)

            If oSuspiciousAddress IsNot Nothing Then
                ' This is the exact complement of the test in AddSuggestedCaseAssociate.
                If oSuspiciousAddress.oSuggestions Is Nothing OrElse oSuspiciousAddress.oSuggestions.Count <= 0 Then
                    Me.lvAddresses.SelectedItem = oSuspiciousAddress

                    'Reset selected
                    Me.lvCANew.ItemsSource = Nothing
                    ' Re-derives the type combo after the name list is cleared.
                    Me.ProcessSelectedCaseAssociateName()

                    Me.cmCANewAssociatetype.ItemsSource = Me.oTypes
                    Me.tbCANew.Text = oSuspiciousAddress.Address
                    ' The email is prefilled with the flagged address. The row is removed on
                    ' success only if this text still matches it.
                    Me.tbCANewConEmail.Text = oSuspiciousAddress.Address

                    'set the popup offset to the default canvas/window center
                    Me.poCANew.HorizontalOffset = -50 'Offset the new gridlist popup
                    Me.poCANew.VerticalOffset = -25 'Offset the new gridlist popup

                    'Reset
                    Me.cbCANewAddProf.IsChecked = False
                    Me.poCANew.IsOpen = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' AssociateNames is read straight after RaiseEvent, so the handler must fill it before
    ''' returning. At most 200 results, with no sort column.
    ''' </summary>
    Public Event LoadAssociateNames(oSuspiciousAddress As SuspiciousEmailAddress, sSortBy As String, nSortOrder As SuspiciousEmailAddress.PreferredSortOrder, sSearch As String, nMaxResults As Integer, sCaseCode As String, nLinkedToCase As SuspiciousEmailAddress.LinkedToCaseTypes)

    Public Property oTypes As List(Of AssociateType)        'Case Associate Types, Email Addresses and telephone numbers available for this Code
    Public Property AllowNewAssociate As Boolean
    Public Property msDBVersion As String

    Private Sub cbCANewAddProf_Checked(sender As Object, e As RoutedEventArgs) Handles cbCANewAddProf.Checked
        'cant be unselected so assume we want to see a list of clients
        If Me.lvAddresses.SelectedItems IsNot Nothing AndAlso Me.lvAddresses.SelectedItems.Count <> 0 Then
            Dim oSuspiciousAddress As SuspiciousEmailAddress = TryCast(Me.lvAddresses.SelectedItem, SuspiciousEmailAddress)
            Dim nLinkedToCase As SuspiciousEmailAddress.LinkedToCaseTypes

            If oSuspiciousAddress IsNot Nothing Then
                'Determine nLinkedToCase
                If Not Me.cbCANewLinked.IsChecked.HasValue Then
                    nLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.All
                ElseIf Me.cbCANewLinked.IsChecked = True Then
                    nLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.LinkedToCase
                Else
                    nLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.NotLinkedToCase
                End If
                RaiseEvent LoadAssociateNames(oSuspiciousAddress, "", SuspiciousEmailAddress.PreferredSortOrder.Ascending, Me.tbCANewSearch.Text, 200, Me.CaseCode, nLinkedToCase)
                Me.lvCANew.ItemsSource = oSuspiciousAddress.AssociateNames

                'set the popup offset to the default canvas/window center
                Me.poCANew.HorizontalOffset = -150 'Offset the new gridlist popup
                Me.poCANew.VerticalOffset = -175 'Offset the new gridlist popup

                Me.gCANewList.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Private Sub cbCANewAddProf_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbCANewAddProf.Unchecked
        Me.gCANewList.Visibility = Visibility.Collapsed
        'set the popup offset to the default canvas/window center
        Me.poCANew.HorizontalOffset = -50 'Offset the new gridlist popup
        Me.poCANew.VerticalOffset = -25 'Offset the new gridlist popup

        If Me.dtCANewTextSearch IsNot Nothing Then
            Me.dtCANewTextSearch.Stop()
            Me.dtCANewTextSearch = Nothing
        End If
        ' 50 ms is just long enough to let the Unchecked handling finish; the tick then sees the
        ' box unticked and clears the list.
        Me.dtCANewTextSearch = New System.Windows.Forms.Timer
        Me.dtCANewTextSearch.Interval = 50
        Me.dtCANewTextSearch.Start()
    End Sub

    ''' <summary>
    ''' A Windows Forms timer ticks on the UI message loop, so the tick handler can touch WPF
    ''' controls. Re-assigning this WithEvents field moves the Tick handler to the new instance.
    ''' </summary>
    Private WithEvents dtCANewTextSearch As System.Windows.Forms.Timer
    Private Sub tbCANewSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbCANewSearch.TextChanged
        If Me.dtCANewTextSearch IsNot Nothing Then
            Me.dtCANewTextSearch.Stop()
            Me.dtCANewTextSearch = Nothing
        End If
        Me.dtCANewTextSearch = New System.Windows.Forms.Timer
        ' Debounce: each keystroke restarts the 600 ms wait. Typing "smi" quickly gives a single
        ' search, 600 ms after the "i".
        Me.dtCANewTextSearch.Interval = 600
        Me.dtCANewTextSearch.Start()
    End Sub

    Private Sub dtCANewTextSearch_Tick(sender As Object, e As EventArgs) Handles dtCANewTextSearch.Tick
        ' Stopping and dropping the timer makes every tick one-shot.
        If Me.dtCANewTextSearch IsNot Nothing Then
            Me.dtCANewTextSearch.Stop()
            Me.dtCANewTextSearch = Nothing
        End If
        ' Not (True) is False, so this branch runs only while the link box is unticked; the search
        ' runs only when it is ticked.
        If Me.cbCANewAddProf.IsChecked = Not (True) Then
            'not ready to use the search yet
            Me.lvCANew.ItemsSource = Nothing

            'Last selected Name ok?
            Me.ProcessSelectedCaseAssociateName()


            Return
        End If
        'cant be unselected so assume we want to see a list of clients
        If Me.lvAddresses.SelectedItems IsNot Nothing AndAlso Me.lvAddresses.SelectedItems.Count <> 0 Then
            Dim oSuspiciousAddress As SuspiciousEmailAddress = TryCast(Me.lvAddresses.SelectedItem, SuspiciousEmailAddress)
            Dim nLinkedToCase As SuspiciousEmailAddress.LinkedToCaseTypes

            If oSuspiciousAddress IsNot Nothing Then
                'Determine nLinkedToCase
                If Not Me.cbCANewLinked.IsChecked.HasValue Then
                    nLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.All
                ElseIf Me.cbCANewLinked.IsChecked = True Then
                    nLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.LinkedToCase
                Else
                    nLinkedToCase = SuspiciousEmailAddress.LinkedToCaseTypes.NotLinkedToCase
                End If
                RaiseEvent LoadAssociateNames(oSuspiciousAddress, "", SuspiciousEmailAddress.PreferredSortOrder.Ascending, Me.tbCANewSearch.Text, 200, Me.CaseCode, nLinkedToCase)
                Me.lvCANew.ItemsSource = oSuspiciousAddress.AssociateNames
            End If
        End If
    End Sub

    ''' <summary>
    ''' One handler for all three states; each change re-runs the search after 50 ms.
    ''' </summary>
    Private Sub cbCANewLinked_Checked(sender As Object, e As RoutedEventArgs) Handles cbCANewLinked.Indeterminate, cbCANewLinked.Unchecked, cbCANewLinked.Checked
        If Me.dtCANewTextSearch IsNot Nothing Then
            Me.dtCANewTextSearch.Stop()
            Me.dtCANewTextSearch = Nothing
        End If
        Me.dtCANewTextSearch = New System.Windows.Forms.Timer
        Me.dtCANewTextSearch.Interval = 50
        Me.dtCANewTextSearch.Start()
    End Sub

    Private Sub lvCANew_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvCANew.SelectionChanged
        'Populate the dependant dropbox
        Me.ProcessSelectedCaseAssociateName()
    End Sub

    ''' <summary>
    ''' Selects the type whose TypeCode matches the selected name's AssociateTypeCode, ignoring case
    ''' (for example "CLIENT" matches "client"). It leaves -1 when nothing is selected or nothing
    ''' matches.
    ''' </summary>
    Private Sub ProcessSelectedCaseAssociateName()
        'Helper function
        'We need to set the cbType to match teh selected Client Type no listview
        If Me.lvCANew.lvItems Is Nothing Then
            Me.cmCANewAssociatetype.SelectedIndex = -1
            Return
        End If
        If Me.lvCANew.lvItems.SelectedItems Is Nothing Then
            Me.cmCANewAssociatetype.SelectedIndex = -1
            Return
        End If
        If Me.lvCANew.lvItems.SelectedItems.Count = 0 Then
            Me.cmCANewAssociatetype.SelectedIndex = -1
            Return
        End If
        Dim oAssociateName As AssociateName = TryCast(Me.lvCANew.lvItems.SelectedItem, AssociateName)
        If oAssociateName Is Nothing Then
            Me.cmCANewAssociatetype.SelectedIndex = -1
            Return
        End If

        'Now find the associate type that matches...
        Dim nLoop As Integer
        Dim nCount As Integer

        nCount = cmCANewAssociatetype.Items.Count
        nLoop = 0
        While nLoop < nCount
            If (TryCast(cmCANewAssociatetype.Items.Item(nLoop), AssociateType).TypeCode.ToLower = oAssociateName.AssociateTypeCode.ToLower) Then
                Me.cmCANewAssociatetype.SelectedIndex = nLoop
                Return
            End If
            'Go round again
            nLoop += 1
        End While

        'default, there is no match on type
        Me.cmCANewAssociatetype.SelectedIndex = -1
    End Sub

    Private Sub btnCANewCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCANewCancel.Click
        'Close the new Case Associate search
        Me.poCANew.IsOpen = False
    End Sub

    ''' <summary>
    ''' btnCANewOk_Click refuses to raise QuickCaseAssociate without a type. When linking, it also
    ''' needs a selected name, whose Code is passed on.
    ''' </summary>
    Private Sub btnCANewOk_Click(sender As Object, e As RoutedEventArgs) Handles btnCANewOk.Click
        Dim bSuccess As Boolean

        'Do we have the Mandatory Type set?
        If Me.cmCANewAssociatetype.SelectedIndex = -1 Then
            MsgBox("You must pick the %01 from the list and make sure you pick an appropriate Type".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
            Return
        End If
        If Me.cmCANewAssociatetype.SelectedItem Is Nothing Then
            MsgBox("You must pick the %01 from the list and make sure you pick an appropriate Type".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
            Return
        End If
        Dim oCaseAssociateType As AssociateType = TryCast(Me.cmCANewAssociatetype.SelectedItem, AssociateType)
        If oCaseAssociateType Is Nothing Then
            MsgBox("You must pick the %01 from the list and make sure you pick an appropriate Type".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
            Return
        End If

        'What are we doing?
        Dim sCode As String = ""

        If Me.cbCANewAddProf.IsChecked Then
            'Are we adding a new Associate Name?
            'yes we need a Associate name to connect the new contact to.
            If Me.lvCANew.lvItems Is Nothing Then
                MsgBox("Please pick the %01 from the list".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
                Return
            End If

            If Me.lvCANew.lvItems.SelectedItems Is Nothing Then
                MsgBox("Please pick the %01 from the list".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
                Return
            End If

            If Me.lvCANew.lvItems.SelectedItems.Count = 0 Then
                MsgBox("Please pick the %01 from the list".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
                Return
            End If
            Dim oAssociateName As AssociateName = TryCast(Me.lvCANew.lvItems.SelectedItem, AssociateName)
            If oAssociateName Is Nothing Then
                MsgBox("Please pick the %01 from the list".Replace("%01", KHWPFMatSearch.Globals.AssociateLabel), vbExclamation, "Cannot proceed")
                Return
            End If
            ' When the link box is unticked, sCode stays empty.
            sCode = oAssociateName.Code
        End If

        'All ok we can find the selectedType and Name ok, lets do the quick add
        RaiseEvent QuickCaseAssociate(Me.tbCANewConName.Text, Me.tbCANewConForename.Text, Me.tbCANewConSurname.Text, Me.tbCANewConAddress.Text, sCode, Me.tbCANewConEmail.Text, Me.CaseCode, oCaseAssociateType.TypeCode, bSuccess)
        If bSuccess Then
            'Find any Addresses entered with the Associate as a new Associate
            Dim nLoop As Integer
            Dim nCount As Integer
            Dim suspicious As SuspiciousEmailAddress

            nCount = Me.SuspiciousAddresses.Count
            nLoop = 0
            While nLoop < nCount
                suspicious = Me.SuspiciousAddresses.Item(nLoop)
                'the != comes from an MSDN article
                'https://msdn.microsoft.com/en-us/library/598fs0a2%28v=vs.100%29.aspx?f=255&MSPPError=-2147217396
                If suspicious Is Me.lvAddresses.SelectedItem Then
                    'Do we have teh same email address? We need to add this client contact email address and NOT use the suggestion.
                    If suspicious.Address.ToLower = Me.tbCANewConEmail.Text.ToLower Then
                        'Yes, ignore the email address and Do nothing.
                        Me.SuspiciousAddresses.RemoveAt(nLoop)
                        nCount -= 1
                    Else
                        nLoop += 1
                    End If
                Else
                    nLoop += 1
                End If
            End While

            If Me.SuspiciousAddresses.Count = 0 Then
                Me.Cancelled = False
                Me.Close()
            End If

            Me.lvAddresses.ItemsSource = Nothing
            Me.lvAddresses.ItemsSource = Me.SuspiciousAddresses
        Else
            ' The database version is shown so the failure can be matched to the schema in use.
            MsgBox("The system was not able to add the new Associate" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                   "You may still be able to use Evlavel to add Associates" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
                   "Database Version: " & Me.msDBVersion, vbInformation, "Cannot add associate")
        End If
    End Sub

    ''' <summary>
    ''' The label and CanAddClientContact are assigned on shared types, not on this instance.
    ''' </summary>
    Public Sub New(sCaseLabel As String, bCanAddClientContact As Boolean)
        mnDialogLoaded = Date.Now.Ticks
        LabelHelper.GlobalCaseLabel = sCaseLabel
        Globals.CanAddClientContact = bCanAddClientContact

        InitializeComponent()

        'Use the configured label for a Case in the texts
        tbWarningDetails.Text = tbWarningDetails.Text.Replace("case", sCaseLabel.ToLower())
        tbCaseLabel.Text = tbCaseLabel.Text.Replace("Case", sCaseLabel)
        cbCANewLinked.Content = cbCANewLinked.Content.ToString().Replace("Case", sCaseLabel)
        ' Default result: closing by any route other than OK or an emptied list counts as cancel.
        Me.Cancelled = True
    End Sub

    ''' <summary>
    ''' moLastWindowstate only ever holds a non-minimized state, so a maximized dialog returns
    ''' maximized.
    ''' </summary>
    Private Sub DoNotLetMeMinimize(sender As Object, e As EventArgs)
        If Me.WindowState = WindowState.Minimized Then
            'Put the dialog back the way it was
            Me.WindowState = moLastWindowstate
            Return
        End If
        moLastWindowstate = Me.WindowState
    End Sub

    ''' <summary>
    ''' Let the user change the Associate Type of the suggestion on the row of the button clicked
    ''' </summary>
    ''' <param name="sender">The object that raised the event</param>
    ''' <param name="e">The arguments associated with the raised event</param>
    Private Sub ChangeContactType(sender As Object, e As RoutedEventArgs)
        If Me.lvCASugg IsNot Nothing Then
            Dim oParent As Object = sender
            If oParent IsNot Nothing Then
                ' Two levels up from the button is the GridViewRowPresenter, but only while the
                ' cell template holds the button directly. Wrapping it in a panel makes this walk
                ' miss and the click do nothing.
                oParent = VisualTreeHelper.GetParent(CType(sender, DependencyObject))
                If oParent IsNot Nothing Then
                    oParent = VisualTreeHelper.GetParent(CType(oParent, DependencyObject))
                    If oParent IsNot Nothing Then
                        Dim oPresenter As GridViewRowPresenter = Nothing
                        oPresenter = TryCast(oParent, GridViewRowPresenter)
                        If oPresenter IsNot Nothing AndAlso oPresenter.Content IsNot Nothing Then
                            Dim oSug As CaseAssociateSuggestion = Nothing
                            oSug = TryCast(oPresenter.Content, CaseAssociateSuggestion)
                            If oSug IsNot Nothing Then
                                'Find the row so it can be selected again afterwards
                                Dim oSuggestions As List(Of CaseAssociateSuggestion) = TryCast(Me.lvCASugg.ItemsSource, List(Of CaseAssociateSuggestion))
                                ' Stays -1 when the source is not a List(Of
                                ' CaseAssociateSuggestion) or does not contain oSug by reference.
                                Dim nIndex As Integer = -1
                                Dim nCount As Integer
                                If oSuggestions IsNot Nothing Then
                                    nCount = oSuggestions.Count
                                    nIndex = 0
                                    While nIndex < nCount
                                        If oSuggestions(nIndex) Is oSug Then
                                            Exit While
                                        End If
                                        nIndex += 1
                                    End While
                                    If nIndex = nCount Then
                                        nIndex = -1
                                    End If
                                End If

                                Dim oChangeType As New ChangeAssociateType(KHWPFMatSearch.Globals.AssociateLabel)
                                oChangeType.oTypes = Me.oTypes
                                oChangeType.Owner = Window.GetWindow(Me)
                                oChangeType.oSug = oSug
                                'Keep the popup open while the dialog is shown
                                Me.poCASugg.StaysOpen = True
                                Dim oItemsSource As Object = Me.lvCASugg.ItemsSource
                                oChangeType.ShowDialog()
                                Me.poCASugg.StaysOpen = False
                                ' The rebind shows the changed type, but it clears the selection,
                                ' hence the reselect by index.
                                Me.lvCASugg.ItemsSource = Nothing
                                Me.lvCASugg.ItemsSource = oItemsSource
                                If nIndex > -1 Then
                                    Me.lvCASugg.UnselectAll()
                                    Me.lvCASugg.SelectedIndex = nIndex
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The user has clicked on something, if that something is a DataContext to a SuspiciousAddress,
    ''' let the user add the address as a new client contact on the Case
    ''' </summary>
    ''' <param name="sender">The object that raised the event</param>
    ''' <param name="e">The arguments associated with the raised event</param>
    Private Sub AddClientContact(sender As Object, e As RoutedEventArgs)
        Dim oSuspiciousAddress As SuspiciousEmailAddress = Nothing

        If sender IsNot Nothing Then
            Try
                If sender.DataContext Is Nothing Then
                    'Do nothing
                    Return
                End If
            Catch
                'Do nothing
                Return
            End Try

            oSuspiciousAddress = TryCast(sender.DataContext, SuspiciousEmailAddress)

            If oSuspiciousAddress IsNot Nothing Then
                Dim oClientContact As New TelleVia.KHMaintainClientContact(Me.CaseCode, 0, oSuspiciousAddress.Address) With {.Owner = Window.GetWindow(Me)}
                oClientContact.ShowDialog()
                If Not oClientContact.Cancelled Then
                    ' ItemsSource is the same list as SuspiciousAddresses, so removing here also
                    ' removes from the caller's list.
                    Dim oAddresses As List(Of SuspiciousEmailAddress) = TryCast(Me.lvAddresses.ItemsSource, List(Of SuspiciousEmailAddress))
                    oAddresses.Remove(oSuspiciousAddress)
                    Me.lvAddresses.ItemsSource = Nothing
                    Me.lvAddresses.ItemsSource = oAddresses
                    ' As elsewhere, no addresses left means close with Cancelled False.
                    If oAddresses.Count = 0 Then
                        Me.Cancelled = False
                        Me.Close()
                    End If
                End If
            End If
        End If
    End Sub
End Class
