' Shows a prompt telling the user that a case lacks a required client or case contact, and records
' whether they answer Yes, No or Ignore. The constructor builds the UI, restores the matter
' details panel position from a registry value and stores the MissingCaseItem before calling
' dcLoad.DoLoaded. AfterLoad then fills the labels and sentence runs from that item. Only Yes
' clears Cancelled, while No and Ignore close as cancelled, and Ignore also writes an ignore
' record to the database. On first activation, an unknown associate type triggers a warning and a
' request to create that type.
Partial Class MissingCaseItemDialog
    Implements IDialog

	Public Enum MissingCaseItemChoices
		Yes
		No
		Ignore
	End Enum

	''' <summary>
	''' The missing item being reported; assigned in the constructor and read by AfterLoad, the
	''' Ignore handler and the Activated handler.
	''' </summary>
	Private moMCI As MissingCaseItem
	''' <summary>
	''' Limits the unknown-type check in Activated to one run, since Activated fires each time the
	''' window regains focus.
	''' </summary>
	Private mbAlreadyActivated As Boolean

	Private _SelectedChoice As MissingCaseItemChoices
	Public Property SelectedChoice As MissingCaseItemChoices
		Get
			Return _SelectedChoice
		End Get
		Set(ByVal value As MissingCaseItemChoices)
			_SelectedChoice = value
		End Set
	End Property

	Public Sub AfterLoad() Implements IDialog.AfterLoad
		' Starts as cancelled so that any close path other than HandleAccepted reports a cancel.
		Cancelled = True

		tbMatterCode.Text = TellaNo.CaseCode
		tbClientName.Text = TellaNo.ClientName
		tbMatterDescription.Text = TellaNo.MatterDescription

		' An empty ContactType means the missing item is a client contact, so the associate type
		' row is hidden; otherwise it is a case contact and its associate type is shown.
		If moMCI.ContactType = [String].Empty Then
			tbConType.Text = TellaNo.ClientLabel + " Contact"
			tbAssociateTypeLabel.Visibility = System.Windows.Visibility.Collapsed
			tbAssociateType.Visibility = System.Windows.Visibility.Collapsed
		Else
			tbConType.Text = TellaNo.CaseLabel + " Contact"
			tbAssociateType.Text = moMCI.AssociateType

		End If

		tbConNum.Text = moMCI.ContactNumber.ToString

		' Picks singular or plural wording: for 1 the sentence reads "a" with no count or plural
		' "s"; for 3 the count run becomes a non-breaking space (Chr(160)) plus "3" and the
		' presence run reads "not enough".
		If moMCI.ContactNumber = 1 Then
			rAOrAtLeast.Text = "a"
			rAOrAtLeastCount.Text = [String].Empty
			rSForPlural.Text = [String].Empty
		Else
			rNoOrInsufficientItemsPresent.Text = "not enough"
			rAOrAtLeastCount.Text = Chr(160) + moMCI.ContactNumber.ToString()
		End If

		If moMCI.ContactType = [String].Empty Then
			rContactType1.Text = TellaNo.ClientLabel + " Contact"
			rContactType2.Text = TellaNo.ClientLabel + " Contact"
			rContactType3.Text = TellaNo.ClientLabel + " Contact"
			rContactType4.Text = TellaNo.ClientLabel + " Contact"
		Else
			' "***UNKNOWN***" marks an associate type absent from the system, so the requested
			' ContactType name is shown in its place.
			If moMCI.AssociateType = "***UNKNOWN***" Then
				rContactType1.Text = moMCI.ContactType
				rContactType2.Text = moMCI.ContactType
				rContactType3.Text = moMCI.ContactType
				rContactType4.Text = moMCI.ContactType
			Else
                rContactType1.Text = moMCI.AssociateType
                rContactType2.Text = moMCI.AssociateType
                rContactType3.Text = moMCI.AssociateType
                rContactType4.Text = moMCI.AssociateType
            End If
        End If

	End Sub

	Private _Cancelled As Boolean
	Public Property Cancelled As Boolean Implements IDialog.Cancelled
		Get
			Return _Cancelled
		End Get
		Set(ByVal value As Boolean)
			_Cancelled = value
		End Set
	End Property


	Public Sub HandleAccepted() Implements IDialog.HandleAccepted
		Me.Cancelled = False
		Me.SaveWindowState()
		Me.Close()
	End Sub


	Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.SaveWindowState()
        Me.Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub


    Public Sub New(ByVal oMCI As MissingCaseItem)

        ' This call is required by the designer.
        InitializeComponent()

        rCaseLabel1.Text = TellaNo.CaseLabel
        tbMatterLabel.Text = TellaNo.MatterLabel

		Dim key As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
		' Falls back to "Top" if the registry read throws; any stored value other than "Tooltip"
		' places the details at the top.
		Dim sPositionDetails As String = "Top"

		Try
			sPositionDetails = key.GetValue("NetDocGenPositionDetails", "Top")
		Catch ex As Exception

		End Try

		If sPositionDetails <> "Tooltip" Then
			' Both handlers ignore sender and event args, so Nothing is passed.
			MoveDetailsToTop(Nothing, Nothing)
		Else
			MoveDetailsToTooltip(Nothing, Nothing)
		End If

		' Assigned before dcLoad.DoLoaded because AfterLoad reads moMCI.
		moMCI = oMCI
        dcLoad.DoLoaded(Me)

    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnYes.Click
        SelectedChoice = MissingCaseItemChoices.Yes
        HandleAccepted()
    End Sub

    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs) Handles btnNo.Click
        SelectedChoice = MissingCaseItemChoices.No
        HandleCancel()
    End Sub

    Private Sub btnIgnore_Click(sender As Object, e As RoutedEventArgs) Handles btnIgnore.Click
        SelectedChoice = MissingCaseItemChoices.Ignore
        ' Client contacts are ignored by case code alone; case associates are ignored by case
        ' code, contact type and required count.
        If String.IsNullOrEmpty(moMCI.ContactType) Then
            DBCode.ExecuteNonQuery("IgnoreClientContact", TellaNo.CaseCode)
        Else
            DBCode.ExecuteNonQuery("IgnoreMissingCaseAssociate", TellaNo.CaseCode, moMCI.ContactType, moMCI.ContactNumber)
        End If

        HandleCancel()
    End Sub

	Private Sub MoveDetailsToTooltip(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
		' Re-parents the panel and writes the registry only when it sits in the other container,
		' so repeat calls are harmless; the toggle visibility is reset on every call.
		If gMatterDetails.Parent Is gMatterDetailsTop Then
			gMatterDetailsTop.Children.Remove(gMatterDetails)
			gMatterDetailsToolTip.Children.Add(gMatterDetails)
			RegCode.GetAppRegistryKey.SetValue("NetDocGenPositionDetails", "Tooltip", Microsoft.Win32.RegistryValueKind.String)
		End If

		gMoveToTooltip.Visibility = Windows.Visibility.Collapsed
		gMoveToTopOfDialog.Visibility = System.Windows.Visibility.Visible
		gInfo.Visibility = Windows.Visibility.Visible
	End Sub

	Private Sub MoveDetailsToTop(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
		If gMatterDetails.Parent Is gMatterDetailsToolTip Then
			gMatterDetailsToolTip.Children.Remove(gMatterDetails)
			gMatterDetailsTop.Children.Add(gMatterDetails)
			RegCode.GetAppRegistryKey.SetValue("NetDocGenPositionDetails", "Top", Microsoft.Win32.RegistryValueKind.String)
		End If

		gMoveToTooltip.Visibility = Windows.Visibility.Visible
		gMoveToTopOfDialog.Visibility = System.Windows.Visibility.Collapsed
		gInfo.Visibility = Windows.Visibility.Collapsed
	End Sub

	Private Sub MissingCaseItemPrompt_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
		' A focus failure is swallowed so it cannot stop the unknown-type check below.
		Try
			btnYes.Focus()
		Catch ex As Exception

		End Try

		If moMCI.AssociateType = "***UNKNOWN***" AndAlso Not mbAlreadyActivated Then
			mbAlreadyActivated = True
			Dim bAccepted As Boolean = False
			If Not String.IsNullOrEmpty(moMCI.ContactType) Then
				' A type of "all" in any casing is accepted at once; any other unknown type warns
				' the user and raises a create request that reports back through bAccepted.
				If moMCI.ContactType.ToLower <> "all" Then
					MsgBox("Please note:" + vbCrLf + vbCrLf + "One of your Precedents refers to a " + TellaNo.CaseLabel + " Contact Type """ + moMCI.ContactType + """ which does not exist in your system." + vbCrLf + vbCrLf + "You will need to add this Type to your system before this Precedent can retrieve any information.", MsgBoxStyle.Exclamation, "Unknown Type requested")
					TellaNo.RepeatAfterListChange = True
					TellaNo.RaiseCreateCaseAssociateType(Me, moMCI.ContactType, bAccepted)
					' A declined creation closes the prompt as No; an accepted one leaves the
					' dialog open.
					If Not bAccepted Then
						SelectedChoice = MissingCaseItemChoices.No
						HandleCancel()
					End If
					Exit Sub
				Else
					SelectedChoice = MissingCaseItemChoices.Yes
					HandleAccepted()
				End If
			End If
		End If
	End Sub
End Class
