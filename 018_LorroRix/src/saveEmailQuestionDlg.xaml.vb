' WPF dialog that asks how an email should be saved against a case. The constructor stamps the
' start time and sets the case label. Loaded fills the checkboxes from a preset Answers or from
' defaults. OK turns the boxes into a new Answers object. The shadowed ShowDialog hands back a
' plain Boolean and clears Answers on cancel or error. Closed logs when the dialog stayed open
' over two minutes.
Imports System.Windows

Partial Public Class frmSaveEmailQuestion

    'On exit, if asking to log...
    Private mnDialogLoaded As Long 'Ticks when the dialog was loaded

    Public Answers As AssignToCaseQuestion

    ' We'll close it through the button
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOk.Click

        Answers = New AssignToCaseQuestion With {
            .AssignAsCompleteAction = chkActionCompleted.IsChecked.Value,
            .SaveAsSingleAction = chkSingleAction.IsChecked.Value,
            .StripEmailChain = chkStripEmailChain.IsChecked.Value,
            .ApplyEmailDateToAllAttachments = chkUseEmailDateForAtts.IsChecked.Value,
            .SetActionsGenerated = chkSetActionsGenerated.IsChecked.Value,
            .ShouldDeleteEmail = chkDelEmail.IsChecked.Value,
            .RetainAnswers = chkRetain.IsChecked.Value,
            .DoNotAskAgain = chkDontAsk.IsChecked.Value}
        ' Setting DialogResult closes the modal window and makes MyBase.ShowDialog return True.
        DialogResult = True
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = False
    End Sub

    Public Shadows Function ShowDialog() As Boolean
        'We're gonna handle closing the window ourselves
        Try
            ' Closing the window without OK leaves the result False, so Answers is cleared and the
            ' caller never sees stale choices.
            If MyBase.ShowDialog().Value Then
                Return True
            Else
                Me.Answers = Nothing
                Return False
            End If


        Catch ex As Exception

            ' Any exception while showing counts as a cancel.
            Me.Answers = Nothing
            Return False

        End Try

    End Function

    Private Sub frmSaveEmailQuestion_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        'Check how long the dialog was open
        Dim nTicks As Long = Date.Now.Ticks
        ' Ticks are 100-nanosecond units, so a gap of 1,800,000,000 ticks is 3 minutes, which is
        ' over 2 and gets logged.
        Dim ts As TimeSpan = New TimeSpan(nTicks - mnDialogLoaded)
        If ts.TotalMinutes > 2 Then

            Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " & ts.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    Private Sub SaveEmailQuestion_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Answers set between construction and ShowDialog preloads the boxes; RetainAnswers and
        ' DoNotAskAgain are never preloaded.
        If Answers IsNot Nothing Then
            chkActionCompleted.IsChecked = Answers.AssignAsCompleteAction
            chkSingleAction.IsChecked = Answers.SaveAsSingleAction
            chkStripEmailChain.IsChecked = Answers.StripEmailChain
            chkUseEmailDateForAtts.IsChecked = Answers.ApplyEmailDateToAllAttachments
            chkSetActionsGenerated.IsChecked = Answers.SetActionsGenerated
            chkDelEmail.IsChecked = Answers.ShouldDeleteEmail
        Else
            chkActionCompleted.IsChecked = True
            chkSingleAction.IsChecked = True
            chkStripEmailChain.IsChecked = False
            chkUseEmailDateForAtts.IsChecked = False
            chkSetActionsGenerated.IsChecked = True
            chkDelEmail.IsChecked = False
        End If
        chkDontAsk.IsChecked = False
        chkRetain.IsChecked = False
    End Sub

    Public Sub New(sCaseLabel As String)
        Answers = Nothing
        ' The time is taken at construction, so the measured span includes any delay before the
        ' window appears.
        mnDialogLoaded = Date.Now.Ticks
        ' The label is set before InitializeComponent, so it is in place when the window's markup
        ' is built.
        LabelHelper.GlobalCaseLabel = sCaseLabel
        InitializeComponent()

    End Sub

End Class
