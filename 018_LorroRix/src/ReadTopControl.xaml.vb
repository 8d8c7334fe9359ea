' Shows a case reference, client name and matter description in blue or red depending on whether
' the case was found, and puts one shared tooltip on all three. It also turns left clicks on the
' logo, case number and print areas into the LogoClicked, CaseNumberClicked and PrintClicked
' events. No mouse-up raises its event directly. Instead it replaces any pending Windows Forms
' timer with a fresh 100 ms one, and that timer's Tick clears its field and raises the event after
' the mouse handling has finished. Logo clicks are ignored for three seconds after Loaded stamps
' dLoaded. GetActualHeight sizes both this control and gReadTopControl from the grid's first row.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Interaction logic for ReadTopControl.xaml
''' </summary>
Partial Public Class ReadTopControl
    Inherits UserControl

    Public Event LogoClicked()
    ''' <summary>
    ''' Because the field is WithEvents, assigning a new timer attaches dtLogoClicked_Tick to it and
    ''' setting the field to Nothing detaches the handler from the old one.
    ''' </summary>
    Private WithEvents dtLogoClicked As System.Windows.Forms.Timer

    Public Event CaseNumberClicked()
    Private WithEvents dtCaseNumberClicked As System.Windows.Forms.Timer

    Public Event PrintClicked()
    Private WithEvents dtPrintButtonClicked As System.Windows.Forms.Timer

    ''' <summary>
    ''' Stamped in ReadTopControl_Loaded and used only by the logo click guard; until Loaded runs it
    ''' holds the default date, so the three-second guard does not block clicks.
    ''' </summary>
    Private dLoaded As DateTime

    ''' <summary>
    ''' Capture height for display/sizing
    ''' </summary>
    ''' <returns></returns>
    Public Function GetActualHeight() As Integer

        ' Falls back to 27 whenever the grid or its first row has no measured height yet, for
        ' example before layout; the grid is forced to 27 too so it agrees with the returned
        ' value.
        If gReadTopControl Is Nothing Then
            Return 27
        ElseIf gReadTopControl.RowDefinitions Is Nothing Then
            gReadTopControl.Height = 27
            Return 27
        ElseIf gReadTopControl.RowDefinitions.Count = 0 Then
            gReadTopControl.Height = 27
            Return 27
        ElseIf gReadTopControl.RowDefinitions(0).ActualHeight = 0 Then
            gReadTopControl.Height = 27
            Return 27
        End If

        ' The row height is rounded away from zero, so 26.5 becomes 27 and 26.4 becomes 26; the
        ' Double result is then narrowed to Integer.
        Dim nCntrlHeight As Integer = Math.Round(gReadTopControl.RowDefinitions(0).ActualHeight, 0, MidpointRounding.AwayFromZero)

        ' The control and its grid are both pinned to the measured row height, so later layout
        ' passes keep this size.
        Me.Height = nCntrlHeight

        gReadTopControl.Height = nCntrlHeight

        Return nCntrlHeight

    End Function

    ''' <summary>
    ''' Set Client and Matter reference
    ''' </summary>
    ''' <param name="sCaseCode">Case Reference (which may be updated)</param>
    ''' <param name="sClientName">Client Name</param>
    ''' <param name="sMatterDescription">Matter Description</param>
    ''' <param name="bFound">TRUE/FALSE indicating if Case Reference has been found in the user's Case Diary or equivilent</param>
    ''' <param name="sSetTooltip">Tooltip to apply against the Case Reference, Client Name and Matter Description</param>
    Public Sub SetClientAndMatter(sCaseCode As String, sClientName As String, sMatterDescription As String, bFound As Boolean, sSetTooltip As String)

        lblCaseNumber.Text = sCaseCode
        lblClientName.Text = sClientName

        lblMatterDescription.Text = sMatterDescription

        ' A found case shows in royal blue, and an empty or missing tooltip clears any tooltip
        ' left over from an earlier call.
        If bFound = True Then
            lblCaseNumber.Foreground = Brushes.RoyalBlue
            lblClientName.Foreground = Brushes.RoyalBlue
            lblMatterDescription.Foreground = Brushes.RoyalBlue

            ' Set tooltips based on client selection
            If String.IsNullOrEmpty(sSetTooltip) Then
                gCaseNumber.ToolTip = Nothing
                gClientName.ToolTip = Nothing
                gMatterDescription.ToolTip = Nothing
            Else
                gCaseNumber.ToolTip = sSetTooltip
                gClientName.ToolTip = sSetTooltip
                gMatterDescription.ToolTip = sSetTooltip
            End If

        Else
            lblCaseNumber.Foreground = Brushes.Red
            lblClientName.Foreground = Brushes.Red
            lblMatterDescription.Foreground = Brushes.Red

            ' A case that was not found shows in red; when no tooltip is supplied, a default
            ' multi-line warning is built, with the lone CR LF pair giving a blank line between
            ' its two paragraphs.
            Dim msg As String = ""

            ' Set tooltips based on client selection
            If String.IsNullOrEmpty(sSetTooltip) Then
                msg = "This item contains a Case Reference but" + Chr(13) + Chr(10) + _
                    "the corresponding Case Diary entry" + Chr(13) + Chr(10) + _
                    "appears to have been removed" + Chr(13) + Chr(10) + _
                    Chr(13) + Chr(10) + _
                    "Please note that the system will not automatically set" + Chr(13) + Chr(10) + _
                    "a Case Reference when you Reply or Forward this mail"
            Else
                msg = sSetTooltip
            End If
            ' Tooltips go on the containing g* elements rather than the labels, so hovering
            ' anywhere in each area shows the tooltip.
            gCaseNumber.ToolTip = msg
            gClientName.ToolTip = msg
            gMatterDescription.ToolTip = msg

        End If


    End Sub

    Private Sub gIcon_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gIcon.MouseUp

        ' A mouse-up that arrives, say, one second after Loaded exits here without starting a
        ' timer.
        If DateDiff(DateInterval.Second, dLoaded, Date.Now) < 3 Then Exit Sub ' don't respond if we clicking too soon

        If e.ChangedButton = MouseButton.Left Then

            ' A second left click within 100 ms drops the pending timer and starts another, so a
            ' burst of clicks raises LogoClicked only once, 100 ms after the last click.
            If Not dtLogoClicked Is Nothing Then
                dtLogoClicked.Interval = 1000000 : dtLogoClicked.Stop()
                dtLogoClicked.Enabled = False
                dtLogoClicked = Nothing
            End If

            dtLogoClicked = New System.Windows.Forms.Timer
            dtLogoClicked.Interval = 100
            dtLogoClicked.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Fire event after timer elapsed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub dtLogoClicked_Tick(sender As Object, e As EventArgs) Handles dtLogoClicked.Tick

        ' The timer is stopped and released before the event is raised, so it ticks only once and
        ' a handler can start a new click cycle.
        If Not dtLogoClicked Is Nothing Then
            dtLogoClicked.Interval = 1000000 : dtLogoClicked.Stop()
            dtLogoClicked.Enabled = False
            dtLogoClicked = Nothing
        End If

        RaiseEvent LogoClicked()

    End Sub

    ''' <summary>
    ''' Set active case reference/client and matter based on mouse click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub gCaseNumber_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gCaseNumber.MouseUp

        ' Uses the same 100 ms deferral as the logo, but with no delay after load.
        If e.ChangedButton = MouseButton.Left Then

            If Not dtCaseNumberClicked Is Nothing Then
                dtCaseNumberClicked.Interval = 1000000 : dtCaseNumberClicked.Stop()
                dtCaseNumberClicked.Enabled = False
                dtCaseNumberClicked = Nothing
            End If

            dtCaseNumberClicked = New System.Windows.Forms.Timer
            dtCaseNumberClicked.Interval = 100
            dtCaseNumberClicked.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Fire event after timer elapsed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub dtCaseNumberClicked_Tick(sender As Object, e As EventArgs) Handles dtCaseNumberClicked.Tick

        If Not dtCaseNumberClicked Is Nothing Then
            dtCaseNumberClicked.Interval = 1000000 : dtCaseNumberClicked.Stop()
            dtCaseNumberClicked.Enabled = False
            dtCaseNumberClicked = Nothing
        End If

        RaiseEvent CaseNumberClicked()

    End Sub

    ''' <summary>
    ''' Print the mail
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub gPrintButton_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gPrintButton.MouseUp

        ' Uses the same deferral pattern; PrintClicked is raised by the tick handler, not here.
        If e.ChangedButton = MouseButton.Left Then

            If Not dtPrintButtonClicked Is Nothing Then
                dtPrintButtonClicked.Interval = 1000000 : dtPrintButtonClicked.Stop()
                dtPrintButtonClicked.Enabled = False
                dtPrintButtonClicked = Nothing
            End If

            dtPrintButtonClicked = New System.Windows.Forms.Timer
            dtPrintButtonClicked.Interval = 100
            dtPrintButtonClicked.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Fire event after timer elapsed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub dtPrintButtonClicked_Tick(sender As Object, e As EventArgs) Handles dtPrintButtonClicked.Tick

        If Not dtPrintButtonClicked Is Nothing Then
            dtPrintButtonClicked.Interval = 1000000 : dtPrintButtonClicked.Stop()
            dtPrintButtonClicked.Enabled = False
            dtPrintButtonClicked = Nothing
        End If

        RaiseEvent PrintClicked()

    End Sub


    ''' <summary>
    ''' Loaded can fire again if the control is re-added to the visual tree, which restarts the
    ''' three-second logo guard.
    ''' </summary>
    Private Sub ReadTopControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        dLoaded = Date.Now

    End Sub
End Class
