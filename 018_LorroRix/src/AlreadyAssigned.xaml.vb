' A WPF dialog that shows a case code, a case description and a list of AssignedMatter rows, then
' reports the user's choice through Cancelled. The caller sets sCaseCode, sCaseDesc and oAssigned
' after construction and before the window loads, because Loaded copies them into the controls
' only once. The constructor starts a fifteen-minute idle timer. If it fires, the dialog closes
' with Cancelled False, the same result as OK. On close the timer is torn down, and a log entry is
' written when the dialog stayed open longer than two minutes. The file also holds the
' AssignedMatter row type and AssignToCaseQuestion, a plain holder of answer flags.
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Threading

Public Class AlreadyAssigned
  ''' <summary>
  ''' Tick count taken in the constructor, not at Loaded, so the measured time includes any delay
  ''' before the window is shown.
  ''' </summary>
  Private mnDialogLoaded As Long

  Private Sub AlreadyAssigned_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    Dim lTicks As Long = DateTime.Now.Ticks

    ' Stops the idle timer first, so its Tick handler cannot run again after the window has
    ' closed.
    KillMyTimers()

    ' Example: closing 3 minutes after construction gives a difference of 1,800,000,000 ticks, so
    ' TotalMinutes is 3, which is above 2 and gets logged.
    Dim ts As New TimeSpan(lTicks - mnDialogLoaded)

    If ts.TotalMinutes > 2 Then
      Globals.DoAskToLog(TypeName(Me), "Dialog ignored for " + ts.TotalMinutes.ToString + " minutes", Nothing)
    End If

  End Sub

  ''' <summary>
  ''' Controls are filled once here, so property values assigned after Loaded are not shown.
  ''' </summary>
  Private Sub AlreadyAssigned_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Globals.DisableMinimizeButton(Me)

    ' 
    ' Set up the default state
    ' 
    Cancelled = True

    ' 
    ' Set up the Client, Matter and Description properties
    ' 
    lblCaseCode.Text = sCaseCode

    lblCaseDesc.Text = sCaseDesc


    ' A List does not raise change notifications, so items added to oAssigned after this point do
    ' not appear in the list view.
    lvMatters.ItemsSource = oAssigned

  End Sub

  ''' <summary>
  ''' Starts True so that closing the window any way other than OK or the timeout reports Cancelled
  ''' True.
  ''' </summary>
  Private _Cancelled As Boolean = True

  '  Property representing whether the user wants to cancel (i.e. take the overwrite action)
  ' 
  Public Property Cancelled() As Boolean
    Get
      Return _Cancelled
    End Get

    Set(value As Boolean)
      _Cancelled = value
    End Set
  End Property

  Private _sCaseCode As String

  Public Property sCaseCode() As String
    Get
      Return _sCaseCode
    End Get
    Set(value As String)
      _sCaseCode = value
    End Set
  End Property

  Private _sCaseDesc As String

  Public Property sCaseDesc() As String
    Get
      Return _sCaseDesc
    End Get
    Set(value As String)
      _sCaseDesc = value
    End Set
  End Property

  Private _oAssigned As List(Of AssignedMatter)

  Public Property oAssigned() As List(Of AssignedMatter)
    Get
      Return _oAssigned
    End Get
    Set(value As List(Of AssignedMatter))
      _oAssigned = value
    End Set
  End Property

  ' 
  '      Idle timer for timing out when the user wanders off
  '      
  Private WithEvents mtIdleDialog As Timer = Nothing


  ' 
  '      Constructor where the labels are passed in
  '      
  Public Sub New(sCaseLabel As String, sClientLabel As String, sAssociateLabel As String)

    ' Timing begins here for both the idle timeout and the log check in Closed.
    mnDialogLoaded = DateTime.Now.Ticks

    ' Assigned through the LabelHelper type rather than this instance, and before
    ' InitializeComponent, so anything built while the window is created reads the new labels.
    LabelHelper.GlobalCaseLabel = sCaseLabel
    LabelHelper.GlobalClientLabel = sClientLabel
    LabelHelper.GlobalAssociateLabel = sAssociateLabel

    InitializeComponent()

    ' 
    '      Add any initialization after the InitializeComponent() call.
    '      

    If Not mtIdleDialog Is Nothing Then
      Try
        mtIdleDialog.Stop()

      Catch

      End Try

      Try
        mtIdleDialog.Dispose()

      Catch

      End Try

      mtIdleDialog = Nothing

    End If

    ' The timer starts at construction, so time spent before the dialog is shown counts toward the
    ' fifteen minutes.
    mtIdleDialog = New Timer

    '  fifteen mins
    mtIdleDialog.Interval = 900000

    mtIdleDialog.Start()


  End Sub

  ' 
  '      Kill off any control timers
  '      
  Private Sub KillMyTimers()

    ' The Nothing check and the reset below let this run twice without harm: Tick calls it, then
    ' Close raises Closed, which calls it again.
    If Not mtIdleDialog Is Nothing Then
      ' Stop and Dispose each have their own Try, so a failure in Stop still lets Dispose run, and
      ' no exception escapes.
      Try
        mtIdleDialog.Stop()

      Catch

      End Try

      Try
        mtIdleDialog.Dispose()

      Catch

      End Try

      mtIdleDialog = Nothing

    End If

  End Sub


  '  
  '      Fires if user has done nowt with the dialog in 15 mins
  '      
  Private Sub mtIdleDialog_Tick(sender As Object, e As EventArgs) Handles mtIdleDialog.Tick
    ' 
    '      We timed out, so kill our timers so as to avoid executing again
    '      
    KillMyTimers()

    ' A timeout is treated as OK, not as a cancel.
    Cancelled = False

    Me.Close()

  End Sub

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    Cancelled = True

    Me.Close()

  End Sub

  Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
    Cancelled = False

    Me.Close()

  End Sub
End Class

''' <summary>
''' Row shown in lvMatters. Its properties raise no change notifications, so edits made after
''' binding do not refresh the display.
''' </summary>
Public Class AssignedMatter

  Private _MatterCode As String
  Private _ClientCode As String
  Private _MatterDescription As String
  Private _ClientName As String
  Private _ActionID As Integer
  Private _TrackReference As Integer
  Private _Subject As String
  Private _Hash As String

  Public Property MatterCode As String
    Get
      Return _MatterCode
    End Get
    Set(value As String)
      _MatterCode = value
    End Set
  End Property

  Public Property ClientCode As String
    Get
      Return _ClientCode
    End Get
    Set(value As String)
      _ClientCode = value
    End Set
  End Property

  Public Property MatterDescription As String
    Get
      Return _MatterDescription
    End Get
    Set(value As String)
      _MatterDescription = value
    End Set
  End Property

  Public Property ClientName As String
    Get
      Return _ClientName
    End Get
    Set(value As String)
      _ClientName = value
    End Set
  End Property

  Public Property ActionID As Integer
    Get
      Return _ActionID
    End Get
    Set(value As Integer)
      _ActionID = value
    End Set
  End Property

  Public Property TrackReference As Integer
    Get
      Return _TrackReference
    End Get
    Set(value As Integer)
      _TrackReference = value
    End Set
  End Property

  Public Property Subject As String
    Get
      Return _Subject
    End Get
    Set(value As String)
      _Subject = value
    End Set
  End Property

  Public Property Hash As String
    Get
      Return _Hash
    End Get
    Set(value As String)
      _Hash = value
    End Set
  End Property
End Class
'  a class to implement the asnwer returned from Question
Public Class AssignToCaseQuestion

  ''' <summary>
  ''' SaveAsSingleAction, SetActionsGenerated and AssignAsCompleteAction start True and the other
  ''' flags start False, so a new instance already carries those answers before anything is set.
  ''' </summary>
  Private _ApplyEmailDateToAllAttachments As Boolean
  Public Property ApplyEmailDateToAllAttachments() As Boolean
    Get
      Return _ApplyEmailDateToAllAttachments
    End Get
    Set(value As Boolean)
      _ApplyEmailDateToAllAttachments = value
    End Set
  End Property


  ' 
  '  Property representing whether a parent email on a second and subsequent assignment to the same case should be stripped
  ' 
  Private _StripEmailChain As Boolean
  Public Property StripEmailChain() As Boolean
    Get
      Return _StripEmailChain
    End Get
    Set(value As Boolean)
      _StripEmailChain = value
    End Set
  End Property


  ' 
  '  Property representing whether an assignment should be recorded as a single action or multiple ones
  ' 
  Private _SaveAsSingleAction As Boolean = True
  Public Property SaveAsSingleAction() As Boolean
    Get
      Return _SaveAsSingleAction
    End Get
    Set(value As Boolean)
      _SaveAsSingleAction = value
    End Set
  End Property

  Private _ShouldDeleteEmail As Boolean
  Public Property ShouldDeleteEmail() As Boolean
    Get
      Return _ShouldDeleteEmail
    End Get
    Set(value As Boolean)
      _ShouldDeleteEmail = value
    End Set
  End Property

  Private _SetActionsGenerated As Boolean = True
  Public Property SetActionsGenerated() As Boolean
    Get
      Return _SetActionsGenerated
    End Get
    Set(value As Boolean)
      _SetActionsGenerated = value
    End Set
  End Property

  Private _AssignAsCompleteAction As Boolean = True
  Public Property AssignAsCompleteAction() As Boolean
    Get
      Return _AssignAsCompleteAction
    End Get
    Set(value As Boolean)
      _AssignAsCompleteAction = value
    End Set
  End Property

  Private _DoNotAskAgain As Boolean
  Public Property DoNotAskAgain() As Boolean
    Get
      Return _DoNotAskAgain
    End Get
    Set(value As Boolean)
      _DoNotAskAgain = value
    End Set
  End Property

  Private _RetainAnswers As Boolean
  Public Property RetainAnswers() As Boolean
    Get
      Return _RetainAnswers
    End Get
    Set(value As Boolean)
      _RetainAnswers = value
    End Set
  End Property

End Class
