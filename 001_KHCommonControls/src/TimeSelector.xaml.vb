' A WPF time-of-day picker that keeps a clamped TimeSpan (Time) and its displayed text (TimeStr)
' in step, raising PropertyChanged for its own properties. Text is parsed back into Time when the
' text box loses focus, and bad text is replaced by the current time. Focusing the box starts a
' short Windows Forms timer whose tick selects all the text. A loading flag stays true through
' InitializeComponent, so the text is not filled in before setup ends.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Forms = System.Windows.Forms
Public Class TimeSelectorControl
    Implements INotifyPropertyChanged

#Region " Fields "

    ''' <summary>
    ''' Holds the single pending select-all timer. Because it is declared WithEvents, each new Timer
    ''' assigned here gets the Tick handler attached automatically.
    ''' </summary>
    Private WithEvents tSelectAllTimer As Forms.Timer = Nothing
    Private _sTimeStr As String = ""
    Private _bLoading As Boolean = False

#End Region 'Fields

#Region " Events "
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region 'Events

#Region " Constructors "

    Public Sub New()
        ' Set before InitializeComponent so that OnTimeChanged and the TimeStr getter leave the
        ' text empty while XAML values are applied.
        bLoading = True
        InitializeComponent()
        bLoading = False
    End Sub

#End Region ' Constructors

#Region " DependencyProperties "

    Public Shared ReadOnly Property IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(IsReadOnly),
            GetType(Boolean),
            GetType(TimeSelectorControl),
            New PropertyMetadata(False))

    Public Property IsReadOnly As Boolean
        Get
            Return Me.GetValue(IsReadOnlyProperty)
        End Get
        Set(value As Boolean)
            Me.SetValue(IsReadOnlyProperty, value)
            Me.NotifyPropertyChanged(NameOf(IsReadOnly))
        End Set
    End Property


    Public Shared ReadOnly Property MinimumTimeProperty As DependencyProperty = DependencyProperty.Register(
                NameOf(MinimumTime),
                GetType(TimeSpan),
                GetType(TimeSelectorControl),
                New PropertyMetadata(New TimeSpan()))

    Public Property MinimumTime As TimeSpan
        Get
            Dim objValue = Me.GetValue(MinimumTimeProperty)
            If objValue Is Nothing Then Return Nothing
            Return CType(objValue, TimeSpan)
        End Get
        Set(value As TimeSpan)
            SetValue(MinimumTimeProperty, value)
            Me.NotifyPropertyChanged(NameOf(MinimumTime))
            ' Raising the lower bound re-clamps the current value. For example, with Time at 07:15
            ' and a new minimum of 08:00, Time becomes 08:00.
            Me.Time = ClampTime(Me.Time)
        End Set
    End Property

    Public Shared ReadOnly Property MaximumTimeProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(MaximumTime),
            GetType(TimeSpan),
            GetType(TimeSelectorControl),
            New PropertyMetadata(New TimeSpan(23, 59, 59)))

    Public Property MaximumTime As TimeSpan
        Get
            Dim objValue = Me.GetValue(MaximumTimeProperty)
            If objValue Is Nothing Then Return Nothing
            Return CType(objValue, TimeSpan)
        End Get
        Set(value As TimeSpan)
            Me.SetValue(MaximumTimeProperty, value)
            Me.NotifyPropertyChanged(NameOf(MaximumTime))
            Me.Time = ClampTime(Me.Time)
        End Set
    End Property

    ''' <summary>
    ''' The default time of day is captured once, when the type's shared fields initialize, not once
    ''' per instance. OnTimeChanged runs on every change made through SetValue, including bindings
    ''' that bypass the Time setter and its clamp.
    ''' </summary>
    Public Shared ReadOnly Property TimeProperty As DependencyProperty = DependencyProperty.Register(
            NameOf(Time),
            GetType(TimeSpan),
            GetType(TimeSelectorControl),
            New PropertyMetadata(DateTime.Now.TimeOfDay, AddressOf OnTimeChanged))

    Public Property Time As TimeSpan
        Get
            Dim objValue = Me.GetValue(TimeProperty)
            If objValue Is Nothing Then Return Nothing
            Return DirectCast(objValue, TimeSpan)
        End Get
        Set(value As TimeSpan)
            ' The setter clamps, stores, then rewrites the text without seconds, so 23:59:59 shows
            ' as "23:59".
            value = ClampTime(value)
            SetValue(TimeProperty, value)
            Me.TimeStr = value.ToString("hh\:mm")
            Me.NotifyPropertyChanged(NameOf(Time))
            Me.NotifyPropertyChanged(NameOf(TimeStr))
        End Set
    End Property

    Private Property sTimeStr As String
        Get
            Return Me._sTimeStr
        End Get
        Set(value As String)
            Me._sTimeStr = value
        End Set
    End Property
    Public Property TimeStr As String
        Get
            ' Fills the text lazily from Time on the first read after loading, or whenever the
            ' text has been cleared.
            If String.IsNullOrEmpty(Me.sTimeStr) And Not Me.Loading Then Me.sTimeStr = Me.Time.ToString("hh\:mm")
            Return Me.sTimeStr
        End Get
        Set(value As String)
            Me.sTimeStr = value
            Me.NotifyPropertyChanged(NameOf(TimeStr))
        End Set
    End Property

    Private Property bLoading As Boolean
        Get
            Return Me._bLoading
        End Get
        Set(value As Boolean)
            Me._bLoading = value
        End Set
    End Property

    Public ReadOnly Property Loading As Boolean
        Get
            Return Me.bLoading
        End Get
    End Property
#End Region ' DependencyProperties

#Region " Methods "
    Public Sub NotifyPropertyChanged(sField As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(sField))
    End Sub

    ''' <summary>
    ''' Returns the value unchanged when the bounds are inverted. Otherwise it pulls the value into
    ''' range: with bounds of 08:00 to 17:00, 18:30 becomes 17:00 and 07:00 becomes 08:00. The
    ''' result is typed Object and is converted back to TimeSpan where it is assigned.
    ''' </summary>
    Private Function ClampTime(tsTime As TimeSpan) As Object
        'The clamp property doesn't get called on the initial setup. 
        'Careful, since we call it a lot I explicitly cast it more than I'd usually like. 
        'I know whats returning Time Objects, but VB doesn't always.
        Dim oTime = CType(tsTime, Object)

        If Me.MinimumTime > Me.MaximumTime Then Return oTime
        If CType(oTime, TimeSpan) < Me.MinimumTime Then oTime = New TimeSpan(Me.MinimumTime.Ticks)
        If CType(oTime, TimeSpan) > Me.MaximumTime Then oTime = New TimeSpan(Me.MaximumTime.Ticks)
        Return oTime
    End Function

#End Region ' Methods

#Region " Event Handeling "

    Private Sub tbTextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        'Handle our select-all details.
        If sender Is Nothing Then Return
        If Not TypeOf sender Is TextBox Then Return

        Dim tbSent As TextBox = sender
        ' Stopping and dropping any earlier timer leaves at most one pending select-all, for the
        ' text box focused last.
        If Me.tSelectAllTimer IsNot Nothing Then
            Me.tSelectAllTimer.Stop()
            Me.tSelectAllTimer = Nothing
        End If

        Me.tSelectAllTimer = New Forms.Timer()
        ' The select-all is deferred by 200 ms, so it runs after this focus event has finished
        ' rather than inside it.
        Me.tSelectAllTimer.Interval = 200
        Me.tSelectAllTimer.Tag = tbSent
        Me.tSelectAllTimer.Start()
    End Sub

    Private Sub tSelectAllTimer_Tick(sender As Object, e As EventArgs) Handles tSelectAllTimer.Tick
        If sender Is Nothing Then Return
        If TypeOf sender IsNot Forms.Timer Then Return
        Dim tTimer As Forms.Timer = sender
        ' Stopping on the first tick makes the selection happen once per focus.
        tTimer.Stop()
        If tTimer.Tag Is Nothing Then Return
        If TypeOf tTimer.Tag IsNot TextBox Then Return
        DirectCast(tTimer.Tag, TextBox).SelectAll()
    End Sub

    Private Sub tbTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        'Parse the text and set the time. 
        If sender Is Nothing Then Return
        If Not TypeOf sender Is TextBox Then Return
        Dim tbTextBox As TextBox = sender

        ' Parsing writes into tsTime only on success, so the initial current time is never used. A
        ' valid entry such as "930" is clamped, stored and rewritten as "09:30".
        Dim tsTime As TimeSpan = DateTime.Now.TimeOfDay
        If Not TextToTimeSpanConverter.TryConvertStringToTimeSpan(tbTextBox.Text, tsTime) Then
            'Bad String, but we set the text to the time. 
            Me.TimeStr = Me.Time.ToString("hh\:mm")
        Else
            'Good String, Clamp it, set it, and then set the text to the new time. 
            tsTime = Me.ClampTime(tsTime)
            Me.Time = tsTime
            Me.TimeStr = Me.Time.ToString("hh\:mm")
        End If
    End Sub

    Private Shared Sub OnTimeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d Is Nothing Then Return
        If TypeOf d IsNot TimeSelectorControl Then Return

        Dim tsObj As TimeSelectorControl = d
        ' During loading the text stays empty, so the TimeStr getter can fill it later.
        If tsObj.Loading Then Return

        tsObj.TimeStr = tsObj.Time.ToString("hh\:mm")
    End Sub

#End Region

End Class
