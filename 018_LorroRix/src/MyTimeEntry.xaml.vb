' Implements a WPF time-entry control that holds a signed duration in minutes and shows it in a
' text box as hours, a colon and two minute digits, such as "1:15" or "-0:30". The property
' setters and the up/down step routines write oText.Text, and the TextChanged handler validates
' that text, restores the last accepted text msText on any rejected edit, and only then recomputes
' mnValue. The SelectionChanged handler keeps the caret or selection on the hour part or on the
' minute digits, so typing overwrites a whole field. The mbLoading flag is raised around the
' handlers' own corrections of text and selection so that these two handlers ignore them. A
' maximum of zero means no upper limit, and the minimum is enforced only while it does not exceed
' the maximum.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MyTimeEntry
    Implements INotifyPropertyChanged
    '=========================================================================================================================================
    ' Declarations
    '=========================================================================================================================================


    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Starts True so the text set by InitializeComponent and the constructor is not processed by
    ''' the handlers. While it is True, SelectionChanged and TextChanged return at once, so each
    ''' block that rewrites oText sets it before the change and clears it after.
    ''' </summary>
    Private mbLoading As Boolean = True
    ''' <summary>
    ''' Last text accepted by TextChanged. Rejected edits are restored from it, and its hour and
    ''' minute parts are compared with the new text to find which field the user changed.
    ''' </summary>
    Private msText As String
    ''' <summary>
    ''' Selection to restore when an edit is rejected; SelectionChanged and TextChanged also compute
    ''' their target selection into these fields.
    ''' </summary>
    Private mnSelectionStart, mnSelectionLength As Integer
    ''' <summary>
    ''' Upper bound in minutes; zero disables every maximum check in this class.
    ''' </summary>
    Private mnMaxMins As Integer
    Private mnMinMins As Integer

    ''' <summary>
    ''' Signed value in minutes; a negative value shows a minus on the hours, for example -75 as
    ''' "-1:15".
    ''' </summary>
    Private mnValue As Integer

    ''' <summary>
    ''' Counts auto-repeat ticks while a step button is held, shared by both buttons. Zero at
    ''' mouse-up means no tick has stepped yet, so the click itself steps once.
    ''' </summary>
    Private mnUpDownTimerCounter As Integer

    Public Event ValueChanged()

    Public Property ValueInHours As Integer
        Get
            ' Integer division truncates toward zero, so -75 gives -1.
            Return mnValue \ 60
        End Get
        Set(value As Integer)
            ' The empty Then branches mean "accept"; a value over a nonzero maximum is ignored
            ' without changing anything.
            If (mnMaxMins = 0) OrElse (60 * value <= mnMaxMins) Then

            Else

                Return

            End If

            ' The minimum is checked only when it is not greater than the maximum.
            If mnMinMins > mnMaxMins OrElse (60 * value >= mnMinMins) Then

            Else

                Return

            End If

            Dim sTmpString As String
            With value
                Dim y As Integer = 0
                ' y is zero, so (100 + 0).ToString gives "100" and Substring(1) gives "00":
                ' setting 3 writes "3:00" and drops the current minutes.
                sTmpString = .ToString + ":" + (100 + y).ToString.Substring(1)

            End With

            ' Written with mbLoading False, so TextChanged validates the text again and updates
            ' mnValue and msText.
            oText.Text = sTmpString

        End Set
    End Property

    Public Property ValueInRemainingMinutes As Integer
        Get
            ' The remainder keeps the sign of mnValue: -75 - (60 * -1) = -15.
            Return mnValue - (60 * (mnValue \ 60))
        End Get
        Set(value As Integer)
            ' Only 0 to 59 is accepted; anything else leaves the text unchanged.
            If value >= 0 AndAlso value <= 59 Then

            Else

                Exit Property

            End If
            ' Hours come from the current value: with 135 minutes, setting 5 checks 2 * 60 + 5 =
            ' 125 against the bounds and writes "2:05".
            Dim nHours As Integer = ValueInHours
            If mnMaxMins = 0 OrElse (60 * nHours + value <= mnMaxMins) Then

            Else

                Exit Property

            End If

            If mnMinMins > mnMaxMins OrElse (60 * nHours + value >= mnMinMins) Then

            Else

                Exit Property

            End If

            oText.Text = nHours.ToString + ":" + (100 + value).ToString.Substring(1)

        End Set
    End Property

    Public Property ValueInMinutes As Integer
        Get
            Return mnValue
        End Get
        Set(value As Integer)
            ' Example -75: nHours is -1 and nMins is -75 + 60 = -15, made 15 below.
            Dim nHours As Integer = value \ 60

            Dim nMins As Integer = (value - (nHours * 60))
            If nMins < 0 Then
                nMins = Math.Abs(nMins)
            End If


            ' Between -1 and -59 the hour is 0, which carries no sign, so a minus is added: -30
            ' gives "-0:30". No bound is checked here; TextChanged may reject the text and restore
            ' msText.
            oText.Text =
                    If(value < 0 And value > -60, "-" + nHours.ToString, nHours.ToString) + ":" +
                    (100 + nMins).ToString.Substring(1)

            ' Raised after the text write, so TextChanged has already updated mnValue and msText
            ' by this point.
            NotifyPropertyChanged("ValueInMinutes")
            NotifyPropertyChanged("ValueInHours")
            NotifyPropertyChanged("DisplayText")
        End Set
    End Property

    Public Sub NotifyPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' The getter returns the last accepted text; the setter goes through TextChanged like any
    ''' other text change.
    ''' </summary>
    Public Property DisplayText As String
        Get
            Return msText
        End Get
        Set(value As String)
            If oText IsNot Nothing Then
                oText.Text = value
            End If
        End Set
    End Property


    Public Property MaxValueInMinutes As Integer
        Get
            Return mnMaxMins

        End Get
        Set(value As Integer)
            ' A maximum below the current minimum becomes 0, that is, no upper limit.
            If value < mnMinMins Then
                value = 0
            End If
            mnMaxMins = value
        End Set
    End Property

    Public Property MaxValueInHours As Integer
        Get
            ' Int floors the quotient: 90 minutes gives 1.
            Return CInt(Int(mnMaxMins / 60))

        End Get
        Set(value As Integer)
            ' Unlike the minute setter, this stores value * 60 with no check against the minimum.
            mnMaxMins = value * 60
        End Set
    End Property


    Public Property MinValueInMinutes As Integer
        Get
            Return mnMinMins

        End Get
        Set(value As Integer)
            ' A minimum above the current maximum becomes 0, so set the maximum first: with the
            ' default maximum of 0, a minimum of 30 is stored as 0.
            If value > mnMaxMins Then
                value = 0
            End If
            mnMinMins = value
        End Set
    End Property

    Public Property MinValueInHours As Integer
        Get
            Return CInt(Int(mnMinMins / 60))

        End Get
        Set(value As Integer)
            mnMinMins = value * 60
        End Set
    End Property

    ''' <summary>
    ''' Read-only also hides the popup button; Hidden keeps its layout space.
    ''' </summary>
    Public Property IsReadOnly As Boolean
        Get
            Return oText.IsReadOnly
        End Get
        Set(value As Boolean)
            oText.IsReadOnly = value
            If value = True Then
                btnPopup.Visibility = Visibility.Hidden
            Else
                btnPopup.Visibility = Visibility.Visible
            End If
        End Set
    End Property

    ''' <summary>
    ''' The CLR property ValueInMinutes does not read or write this dependency property. The
    ''' callback pushes each new dependency-property value into the CLR setter, and typing does not
    ''' write back to it.
    ''' </summary>
    Public Shared ReadOnly Property ValueInMinutesProperty As DependencyProperty =
       DependencyProperty.Register("ValueInMinutes", GetType(Integer), GetType(MyTimeEntry),
       New FrameworkPropertyMetadata(0, New PropertyChangedCallback(AddressOf OnValueInMinutesChanged)))

    Public Shared Sub OnValueInMinutesChanged(obj As DependencyObject, args As DependencyPropertyChangedEventArgs)
        ' The setter formats the value into the text box, and TextChanged then validates it
        ' against the bounds.
        DirectCast(obj, MyTimeEntry).ValueInMinutes = CInt(args.NewValue)
    End Sub


    '=========================================================================================================================================
    ' Constructors etc.
    '=========================================================================================================================================
    Public Sub New()

        ' This call used by WPF Form Designer.
        InitializeComponent()

        ' Set while mbLoading is still True, so TextChanged skips it. msText and mnValue are
        ' seeded directly because TextChanged splits msText at its colon on the first real edit.
        oText.Text = "0:00"
        msText = "0:00"
        mnValue = 0

        mbLoading = False
    End Sub

    '=========================================================================================================================================
    ' General Event Handlers etc.
    '=========================================================================================================================================

    '=========================================================================================================================================
    ' Entry Event Handlers etc.
    '=========================================================================================================================================

    Private Sub oText_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles oText.SelectionChanged
        ' Ignores selections made by this class's own code.
        If mbLoading Then
            Return
        End If
        ' A full selection, such as select-all, is left alone.
        If (oText.SelectionStart) = 0 And (oText.SelectionLength = oText.Text.Length) Then
            Return
        End If
        ' With two minute digits, Length - 3 is the colon's index, so a start before it is in the
        ' hour part; in "12:30" the colon is at 2.
        If oText.SelectionStart < oText.Text.Length - 3 Then
            Dim nPos As Integer = oText.Text.IndexOf(":")

            ' Convert.ToInt64("-0") is 0, so "-0" falls through to the ElseIf.
            If Convert.ToInt64((oText.Text.Substring(0, nPos))) < 0 Then
                mnSelectionStart = oText.Text.Substring(0, nPos).Length
                mnSelectionLength = 0
            ElseIf oText.Text.Substring(0, nPos) = "-0" Then
                ' Example "-0:30": start 1, length 5 - 3 = 2, leaving the minus unselected.
                mnSelectionStart = 1
                mnSelectionLength = oText.Text.Length - 3
            Else
                ' Example "12:30": start 0, length 2, selecting "12".
                mnSelectionStart = 0
                mnSelectionLength = oText.Text.Length - 3
            End If

            ' Reassigns only when the selection differs, with mbLoading set so the reassignment
            ' does not re-enter this handler.
            If (oText.SelectionStart = mnSelectionStart) = False Or (oText.SelectionLength = mnSelectionLength) = False Then
                mbLoading = True
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
                Return
            End If

        ElseIf oText.SelectionStart = oText.Text.Length - 3 Then

            ' A caret just before the colon collapses there with nothing selected.
            mnSelectionStart = oText.Text.Length - 3
            mnSelectionLength = 0

            If (oText.SelectionStart = mnSelectionStart) = False Or (oText.SelectionLength = mnSelectionLength) = False Then
                mbLoading = True
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
                Return
            End If

        ElseIf oText.SelectionStart = oText.Text.Length - 1 Then

            ' A caret before the last minute digit selects that digit, so the next key replaces
            ' it. With Left held, both minute digits are selected instead: "1:30" gives start 2,
            ' length 2.
            mnSelectionStart = oText.Text.Length - 1
            mnSelectionLength = 1

            If Keyboard.IsKeyDown(Key.Left) Then

                mnSelectionStart = oText.Text.Length - 2
                mnSelectionLength = 2

            End If

            If (oText.SelectionStart = mnSelectionStart) = False Or (oText.SelectionLength = mnSelectionLength) = False Then
                mbLoading = True
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
                Return
            End If

        Else
            ' A click landing at the end of the text selects the whole text.
            If Mouse.LeftButton = MouseButtonState.Pressed And oText.SelectionStart = oText.Text.Length Then
                mnSelectionStart = 0
                mnSelectionLength = oText.Text.Length
                mbLoading = True
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
                Return
            End If

            ' For "0:00" the first "0" is selected. This runs with mbLoading False, so the handler
            ' re-enters; since Length - 3 = 1, the hour branch asks for the same start 0 and
            ' length 1 and makes no change.
            If oText.Text = "0:00" Then
                oText.SelectionStart = 0
                oText.SelectionLength = 1
                Return
            End If

            ' Otherwise both minute digits are selected. If Left is held with the caret on the
            ' first minute digit, the caret moves to just before the colon so the next Left press
            ' reaches the hours.
            mnSelectionStart = Me.oText.Text.Length - 2
            mnSelectionLength = 2

            If oText.SelectionStart = oText.Text.Length - 2 Then
                If Keyboard.IsKeyDown(Key.Left) Then

                    mnSelectionStart -= 1
                    mnSelectionLength = 0
                End If
            End If

            If (oText.SelectionStart = mnSelectionStart) = False Or (oText.SelectionLength = mnSelectionLength) = False Then
                mbLoading = True
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
            End If

        End If
    End Sub

    Private Sub oText_TextChanged(sender As Object, e As TextChangedEventArgs) Handles oText.TextChanged
        ' Ignores text written by this class under mbLoading.
        If mbLoading Then
            Return
        End If
        Dim sTempText As String = Me.oText.Text

        ' A minus with no hour digits becomes "-0" with the "0" selected; the code below reads
        ' oText.Text, which holds the rewritten text.
        If sTempText.StartsWith("-:") Then
            sTempText = "-0" + sTempText.Substring(1)
            mbLoading = True
            oText.Text = sTempText
            oText.SelectionStart = 1
            oText.SelectionLength = 1
            mbLoading = False
        End If

        ' Empty text becomes "0:00". That assignment runs with mbLoading False, so the handler
        ' processes "0:00" in a nested call before this call continues.
        If String.IsNullOrEmpty(sTempText) Then
            oText.Text = "0:00"
            mnValue = 0
            mbLoading = True
            oText.SelectionStart = 0
            oText.SelectionLength = 1
            mbLoading = False
        End If

        ' Index of the colon in the new text; the one after it is the colon's index in the last
        ' accepted text.
        Dim nTextCursorPos As Integer = oText.Text.IndexOf(":")
        Dim nTempCursorPos As Integer = msText.IndexOf(":")
        Dim sHrsString As String
        Dim sMinsString As String
        ' No colon: at most the first two characters become the hours and the minutes reset, so
        ' "123" becomes "12:00" with the caret after the hours.
        If nTextCursorPos = -1 Then
            sHrsString = If(oText.Text.Length < 3, oText.Text, oText.Text.Substring(0, 2))
            sMinsString = "00"
            mbLoading = True
            oText.Text = sHrsString + ":" + sMinsString
            oText.SelectionStart = sHrsString.Length
            oText.SelectionLength = 0
            mbLoading = False
        Else
            sHrsString = oText.Text.Substring(0, nTextCursorPos)
            sMinsString = oText.Text.Substring(nTextCursorPos + 1)
            ' A lone minus counts as 0 hours, and empty minutes as 0; the numbers become strings
            ' through implicit conversion.
            If sHrsString = "-" Then
                sHrsString = 0
            End If
            If sMinsString = "" Then
                sMinsString = 0
            End If

        End If
        Dim sPreviousHrs As String
        Dim sPreviousmins As String
        sPreviousHrs = msText.Substring(0, nTempCursorPos)
        sPreviousmins = msText.Substring(nTempCursorPos + 1)

        ' Empty hours, as in ":30", become "0:30" with the minutes selected.
        If sHrsString = "" Then
            sHrsString = "0"
            mbLoading = True
            oText.Text = sHrsString + ":" + sMinsString
            oText.SelectionStart = oText.Text.Length - 2
            oText.SelectionLength = 2
            mbLoading = False
        End If

        ' Minutes that start with a second colon, as in "1::30", have their colons removed.
        If sMinsString.IndexOf(":") = 0 Then
            sMinsString = sMinsString.Replace(":", "")
            mbLoading = True
            oText.Text = sHrsString + ":" + sMinsString
            oText.SelectionStart = oText.Text.Length - 2
            oText.SelectionLength = 2
            mbLoading = False
        End If

        Try
            ' The minutes take the sign of the hours text: "-1:15" gives -60 - 15 = -75, and
            ' "-0:30" gives 0 - 30 = -30. Non-numeric or overflowing parts throw into the Catch.
            Dim nTmp As Integer =
                60 * CInt(sHrsString) + If(sHrsString.StartsWith("-"), -1, 1) * CInt(sMinsString)
            ' A dot in the hours is accepted only if CInt of the hours prints the same digits as
            ' the text without its dot; in that case the dot is removed, and otherwise the edit is
            ' reverted.
            If sHrsString.IndexOf(".") <> -1 Then
                If (CInt(sHrsString)).ToString <> sHrsString.Replace(".", "") Then
                    mbLoading = True
                    oText.Text = msText
                    oText.SelectionStart = mnSelectionStart
                    oText.SelectionLength = mnSelectionLength
                    mbLoading = False
                    Return
                Else
                    mbLoading = True
                    sHrsString = sHrsString.Replace(".", "")
                    oText.Text = sHrsString + ":" + sMinsString
                    oText.SelectionStart = oText.Text.Length - 2
                    oText.SelectionLength = 2
                    mbLoading = False
                End If
            End If
            ' A nonzero maximum rejects a larger value.
            If mnMaxMins <> 0 Then
                If nTmp > mnMaxMins Then
                    mbLoading = True
                    oText.Text = msText
                    oText.SelectionStart = mnSelectionStart
                    oText.SelectionLength = mnSelectionLength
                    mbLoading = False
                    Return
                End If
            End If
            ' The minimum rejects a smaller value only while it does not exceed the maximum.
            If mnMinMins <= mnMaxMins Then

                If nTmp < mnMinMins Then
                    mbLoading = True
                    oText.Text = msText
                    oText.SelectionStart = mnSelectionStart
                    oText.SelectionLength = mnSelectionLength
                    mbLoading = False
                    Return
                End If
            End If
            ' A dot in the minutes is always rejected.
            If sMinsString.IndexOf(".") <> -1 Then
                mbLoading = True
                oText.Text = msText
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
                Return
            End If
        Catch ex As Exception
            ' Any conversion failure restores the last accepted text and selection.
            mbLoading = True
            oText.Text = msText
            oText.SelectionStart = mnSelectionStart
            oText.SelectionLength = mnSelectionLength
            mbLoading = False
            Return
        End Try

        ' One-digit minutes arise when both minute digits were replaced or one was deleted. With
        ' "1:30" and "30" selected, typing 4 gives "4", which is completed with the old second
        ' digit to "40" and written with the last digit selected for the next key. Typing 0 gives
        ' "00". The rebuilt text uses the previous hours.
        If sMinsString <> sPreviousmins Then
            If sMinsString.Length = 1 Then
                mbLoading = True
                If sMinsString <> "0" Then
                    sMinsString = sMinsString + sPreviousmins.Substring(1, 1)
                Else
                    sMinsString = "00"
                End If
                ' A completed value above 59, such as "6" typed over "45" giving "65", restores
                ' msText.
                If CInt(sMinsString) > 59 Then
                    oText.Text = msText
                    oText.SelectionStart = mnSelectionStart
                    oText.SelectionLength = mnSelectionLength
                Else
                    oText.Text = sPreviousHrs + ":" + sMinsString
                    mnSelectionStart = oText.Text.Length - 1
                    mnSelectionLength = 1
                    oText.SelectionStart = mnSelectionStart
                    oText.SelectionLength = mnSelectionLength
                End If
                mbLoading = False
            End If
        End If

        ' Two-digit minutes above 59, as in "1:75", are rejected.
        If CInt(sMinsString) > 59 Then
            mbLoading = True
            oText.Text = msText
            oText.SelectionStart = mnSelectionStart
            oText.SelectionLength = mnSelectionLength
            mbLoading = False
            Return
        End If

        ' When the hours changed, leading zeros are removed, so "05" becomes "5"; "0" stays "0".
        ' The caret goes right after the hours.
        If sHrsString <> sPreviousHrs Then
            If sHrsString = "" Then
                sHrsString = "0"
            End If
            If sHrsString.Substring(0, 1) = "0" Then
                sHrsString = CInt(sHrsString).ToString
                mnSelectionStart = sHrsString.Length
                mnSelectionLength = 0
                mbLoading = True
                oText.Text = sHrsString + ":" + sMinsString
                oText.SelectionStart = mnSelectionStart
                oText.SelectionLength = mnSelectionLength
                mbLoading = False
            End If

        End If

        ' Commit point: the text on screen is accepted, and the value is recomputed from it rather
        ' than from the parsed strings above.
        msText = oText.Text
        nTempCursorPos = msText.IndexOf(":")

        sPreviousHrs = msText.Substring(0, nTempCursorPos)
        sPreviousmins = msText.Substring(nTempCursorPos + 1)

        ' "-1:15" gives 60 * 1 + 15 = 75, negated to -75. CInt("-0") is 0, so "-0:30" is negated
        ' by the second test: 30 becomes -30.
        mnValue = 60 * If(CInt(sPreviousHrs) < 0, Math.Abs(CInt(sPreviousHrs)), CInt(sPreviousHrs)) + CInt(sPreviousmins)
        If CInt(sPreviousHrs) < 0 Then
            mnValue *= -1
        ElseIf sPreviousHrs = "-0" Then

            mnValue *= -1
        End If

        ' The DataContext may be an AttachmentEntry whose time of day mirrors this value.
        Dim oAttachmentEntry As AttachmentEntry = Nothing
        Try
            oAttachmentEntry = TryCast(Me.DataContext, AttachmentEntry)
        Catch ex As Exception
        End Try
        Dim nPreviousValue As Integer
        If Me.DataContext IsNot Nothing Then
            ' ValueInMinutes returns the mnValue just computed, so this holds the new value.
            nPreviousValue = Me.ValueInMinutes
            ' Replaces the time of day with the value as minutes after midnight on the same date,
            ' only when they differ: 75 gives 01:15. AddMinutes with a negative value moves the
            ' time before that midnight.
            If oAttachmentEntry IsNot Nothing AndAlso DateDiff(DateInterval.Minute, oAttachmentEntry.ActualFileDate.Date, oAttachmentEntry.ActualFileDate) <> nPreviousValue Then
                oAttachmentEntry.ActualFileDate = oAttachmentEntry.ActualFileDate.Date.AddMinutes(nPreviousValue)
            End If

            ' ValueChanged is raised only when a DataContext is set.
            RaiseEvent ValueChanged()
        End If

    End Sub

    Private Sub btnGoUp_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnGoUp.MouseEnter

        ' The timer starts on hover, not on press. It ticks every 500 ms while the pointer is over
        ' the button, and the ticks act only while the left button is down.
        If dtGoUpTimer IsNot Nothing Then Return

        dtGoUpTimer = New System.Windows.Forms.Timer
        dtGoUpTimer.Interval = 500
        dtGoUpTimer.Start()
        mnUpDownTimerCounter = 0

    End Sub

    ''' <summary>
    ''' Leaving discards the timer; the shorter intervals set by the Tick handler last only until
    ''' then.
    ''' </summary>
    Private Sub btnGoUp_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnGoUp.MouseLeave
        If dtGoUpTimer IsNot Nothing Then
            dtGoUpTimer.Stop()
            dtGoUpTimer = Nothing
        End If
    End Sub

    Private Sub btnGoDown_MouseEnter(sender As Object, e As MouseEventArgs) Handles btnGoDown.MouseEnter
        If dtGoDownTimer IsNot Nothing Then Return
        dtGoDownTimer = New System.Windows.Forms.Timer
        dtGoDownTimer.Interval = 500
        dtGoDownTimer.Start()
        mnUpDownTimerCounter = 0
    End Sub

    Private Sub btnGoDown_MouseLeave(sender As Object, e As MouseEventArgs) Handles btnGoDown.MouseLeave
        If dtGoDownTimer IsNot Nothing Then
            dtGoDownTimer.Stop()
            dtGoDownTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' PreviewMouseUp is marked handled. A plain click steps once, but a release after auto-repeat
    ''' adds no extra step.
    ''' </summary>
    Private Sub btnGoUp_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles btnGoUp.PreviewMouseUp

        e.Handled = True

        If mnUpDownTimerCounter = 0 Then
            DoGoUp()
        End If

        ' Resetting the counter does not restore the interval; only a new timer from MouseEnter
        ' starts at 500 ms again.
        mnUpDownTimerCounter = 0

    End Sub

    Private Sub btnGoDown_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles btnGoDown.PreviewMouseUp
        e.Handled = True

        If mnUpDownTimerCounter = 0 Then
            DoGoDown()
        End If

        mnUpDownTimerCounter = 0
    End Sub

    ''' <summary>
    ''' WithEvents attaches the Tick handlers to each new timer assigned to these fields.
    ''' </summary>
    Private WithEvents dtGoUpTimer As System.Windows.Forms.Timer
    Private WithEvents dtGoDownTimer As System.Windows.Forms.Timer

    Private Sub dtGoUpTimer_Tick(sender As Object, e As EventArgs) Handles dtGoUpTimer.Tick
        If dtGoUpTimer Is Nothing Then Return
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            DoGoUp()
            mnUpDownTimerCounter += 1
            ' Processes pending messages so the stepped text is repainted between ticks.
            System.Windows.Forms.Application.DoEvents()
            ' Acceleration: after more than four repeated steps the interval drops to 250 ms, and
            ' after more than eight to 50 ms.
            If mnUpDownTimerCounter > 8 Then
                Try
                    dtGoUpTimer.Interval = 50
                Catch
                End Try
            ElseIf mnUpDownTimerCounter > 4 Then
                Try
                    dtGoUpTimer.Interval = 250
                Catch
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mirrors the up timer, stepping down through DoGoDown with the same shared counter and
    ''' acceleration.
    ''' </summary>
    Private Sub dtGoDownTimer_Tick(sender As Object, e As EventArgs) Handles dtGoDownTimer.Tick
        If dtGoDownTimer Is Nothing Then Return

        If Mouse.LeftButton = MouseButtonState.Pressed Then
            DoGoDown()
            mnUpDownTimerCounter += 1
            System.Windows.Forms.Application.DoEvents()
            If mnUpDownTimerCounter > 8 Then
                Try
                    dtGoDownTimer.Interval = 50
                Catch
                End Try
            ElseIf mnUpDownTimerCounter > 4 Then
                Try
                    dtGoDownTimer.Interval = 250
                Catch
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Steps the value down by one minute while Ctrl is held and by one hour otherwise, then hands
    ''' the new text to TextChanged.
    ''' </summary>
    Private Sub DoGoDown()
        Dim nHours As Integer
        Dim nMins As Integer
        Dim sTempString As String = ""

        If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
            ' A minute step stops at an enforced minimum, and a value of exactly 0 is never
            ' stepped down by a minute.
            If (mnMinMins <= mnMaxMins AndAlso mnValue <= mnMinMins) OrElse mnValue = 0 Then
                Return
            End If

            ' mnValue changes here ahead of the text; TextChanged recomputes it from the new text.
            mnValue -= 1
            nHours = mnValue \ 60

            ' 60 becomes 59 and shows "0:59"; -60 becomes -61 with hours -1 and minutes 1, shown
            ' "-1:01"; -1 becomes -2, shown "-0:02".
            nMins = Math.Abs(mnValue - (nHours * 60))

            sTempString = If(mnValue < 0 AndAlso nHours = 0, "-", "") + nHours.ToString + ":" + (100 + nMins).ToString.Substring(1)

        Else
            ' While the minimum is enforced, an hour step that would go below it is refused: the
            ' value must be at least the minimum plus 60.
            If mnMinMins <= mnMaxMins Then
                If mnValue < mnMinMins + 60 Then
                    Return
                End If
            End If
            ' Above one hour, 60 is subtracted: 135 gives 75, shown "1:15".
            If mnValue >= 0 And mnValue > 60 Then

                nHours = (mnValue - 60) \ 60

                nMins = mnValue - 60 - (nHours * 60)

                sTempString = nHours.ToString + ":" + (100 + nMins).ToString.Substring(1)
            ElseIf mnValue > 0 Then
                ' Values from 1 to 60 clamp to "0:00"; 45 does not become "-0:15".
                sTempString = "0:00"
            Else
                ' Zero and negative values move one hour further from zero: -30 gives 90, shown
                ' "-1:30", and 0 gives "-1:00".
                nHours = If(mnValue < 0, (Math.Abs(mnValue) + 60) \ 60, (mnValue + 60) \ 60)

                nMins = If(mnValue < 0, Math.Abs(mnValue) + 60 - (nHours * 60), mnValue + 60 - (nHours * 60))

                sTempString = "-" + nHours.ToString + ":" + (100 + nMins).ToString.Substring(1)

            End If
        End If

        ' Written with mbLoading False, so TextChanged validates the text, updates mnValue and
        ' msText, and may raise ValueChanged; only the selection that follows is guarded.
        oText.Text = sTempString
        mbLoading = True
        ' The selection follows the step unit: the minute digits after a Ctrl step, the hours
        ' (start 0, length Length - 3) otherwise. Focus keeps typing in the text box.
        If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
            oText.SelectionStart = oText.Text.Length - 2
            oText.SelectionLength = 2
        Else
            oText.SelectionStart = 0
            oText.SelectionLength = oText.Text.Length - 3
        End If
        oText.Focus()
        mbLoading = False
    End Sub
    ''' <summary>
    ''' Steps the value up by one minute while Ctrl is held and by one hour otherwise; the minimum
    ''' is not checked here, and TextChanged still validates the result.
    ''' </summary>
    Private Sub DoGoUp()
        Dim nHours As Integer
        Dim nMins As Integer
        Dim sTempString As String = ""

        If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then

            ' A minute step stops at a nonzero maximum.
            If mnMaxMins > 0 Then
                If mnValue >= mnMaxMins Then
                    Return
                End If
            End If

            mnValue += 1

            nHours = mnValue \ 60

            ' 59 becomes 60, shown "1:00"; -61 becomes -60, shown "-1:00"; -1 becomes 0, shown
            ' "0:00".
            nMins = Math.Abs(mnValue - (nHours * 60))

            sTempString = If(mnValue < 0 AndAlso nHours = 0, "-", "") + nHours.ToString + ":" + (100 + nMins).ToString.Substring(1)

        Else
            If mnMaxMins > 0 Then
                ' Refuses when adding 60 would exceed a nonzero maximum: with a maximum of 120,
                ' the value 60 may step to 120, but 61 may not.
                If mnValue + 59 >= mnMaxMins Then
                    Return
                End If
            End If

            If mnValue >= 0 Then

                ' 75 becomes 135, shown "2:15".
                nHours = (mnValue + 60) \ 60

                nMins = mnValue + 60 - (nHours * 60)

                sTempString = nHours.ToString + ":" + (100 + nMins).ToString.Substring(1)

            ElseIf Math.Abs(mnValue) < 60 Then


                ' Values from -1 to -59 clamp to "0:00" rather than crossing into positive
                ' minutes.
                sTempString = "0:00"
            Else
                ' 60 is taken off the magnitude: -150 gives 90, shown "-1:30"; -90 gives 30, shown
                ' "-0:30"; -60 gives "-0:00", which is turned into "0:00" below.
                nHours = If(mnValue < 0, (Math.Abs(mnValue) - 60) \ 60, (mnValue - 60) \ 60)

                nMins = If(mnValue < 0, Math.Abs(mnValue) - 60 - (nHours * 60), mnValue - 60 - (nHours * 60))

                sTempString = "-" + nHours.ToString + ":" + (100 + nMins).ToString.Substring(1)
                If sTempString = "-0:00" Then
                    sTempString = "0:00"
                End If

            End If
        End If

        oText.Text = sTempString
        mbLoading = True
        If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
            oText.SelectionStart = oText.Text.Length - 2
            oText.SelectionLength = 2
        Else
            oText.SelectionStart = 0
            oText.SelectionLength = oText.Text.Length - 3
        End If
        oText.Focus()
        mbLoading = False
    End Sub

End Class
