Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class RecipientControl
    Inherits UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Shared ReadOnly Property TextProperty As System.Windows.DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(RecipientControl), New PropertyMetadata(""))
    ''' <summary>
    ''' Text displayed within the Recipient Control
    ''' </summary>
    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(ByVal value As String)
            ' The new value must be stored before Width is recomputed, because RecipientWidth
            ' measures Me.Text. WPF bindings and styles call SetValue directly and skip this
            ' setter, so they leave Width unchanged.
            SetValue(TextProperty, value)
            NotifyPropertyChanged("Text")
            Width = RecipientWidth
            NotifyPropertyChanged("RecipientWidth")
        End Set
    End Property

    Public ReadOnly Property RecipientWidth As Double
        Get
            Try
                'uses the font settings and text to get length of control to show text.  
                'This overrides the ActualWidth of the control so we can display more gridcolumns in the horizontal stackpanel.
                If Window.GetWindow(Me) Is Nothing Then Return Double.NaN
                Dim t As New System.Windows.Media.FormattedText(Me.Text, System.Globalization.CultureInfo.CurrentCulture, System.Windows.FlowDirection.LeftToRight, New Windows.Media.Typeface(Me.tbRecipient.FontFamily, Me.tbRecipient.FontStyle, Me.tbRecipient.FontWeight, Me.tbRecipient.FontStretch), Me.tbRecipient.FontSize, System.Windows.Media.Brushes.Black, VisualTreeHelper.GetDpi(System.Windows.Window.GetWindow(Me)).PixelsPerDip)
                ' Adds 16 to the measured text width. For example, text measuring 60 gives a Width
                ' of 76.
                Return t.Width + 16
            Catch ex As Exception
                Console.WriteLine("Error trying to get text width")
                'Returns a NaN to use the normal control width
            End Try
            Return Double.NaN
        End Get
    End Property
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Event DeleteButtonPressed As EventHandler

    Public Shared ReadOnly Property TargetObjectProperty As System.Windows.DependencyProperty = DependencyProperty.Register("TargetObject", GetType(Object), GetType(RecipientControl), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Generic property to associate with the control to store or use by parent objects
    ''' </summary>
    Public Property TargetObject As Object
        Get
            Return GetValue(RecipientControl.TargetObjectProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(RecipientControl.TargetObjectProperty, value)
            NotifyPropertyChanged("TargetObject")
        End Set
    End Property

    Public Sub New(ControlText As String)
        MyBase.New()
        InitializeComponent()
        Me.Text = ControlText
    End Sub
    Public Sub New()
        Me.New("")
    End Sub

    Public Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Raised on mouse down rather than release, so the parent is told as soon as the mark is
    ''' pressed.
    ''' </summary>
    Private Sub tbDelete_MouseDown(sender As Object, e As EventArgs) Handles tbDelete.MouseDown
        RaiseEvent DeleteButtonPressed(Me, e)
    End Sub

    ''' <summary>
    ''' One handler serves both events and checks the mouse position instead of relying on which
    ''' event fired.
    ''' </summary>
    Private Sub tbDelete_MouseEnterOrLeave(sender As Object, e As EventArgs) Handles tbDelete.MouseEnter, tbDelete.MouseLeave
        'If the Mouse is over the X then change the font to bold so the user is aware of the interaction 
        If tbDelete.IsMouseDirectlyOver Then
            tbDelete.FontWeight = FontWeights.Bold
        Else
            tbDelete.FontWeight = FontWeights.Regular
        End If
    End Sub

End Class
