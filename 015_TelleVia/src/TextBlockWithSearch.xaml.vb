' Displays a text with every case-insensitive occurrence of a search string marked, by splitting
' the text into SearchSnippet controls placed side by side in the gContainer grid. Text and search
' can be set through the TBWSText and TBWSSearch dependency properties, whose change callbacks
' copy the new value into msText or msSearch. They can also be set through the CLR properties of
' the same names, which write those fields directly and raise PropertyChanged. Either path ends in
' SetTextAndSearch, which throws away the previous layout and rebuilds it from the two fields,
' with GetMatchLength deciding how much text each match covers.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Friend Partial Class TextBlockWithSearch
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Backing fields read by SetTextAndSearch; both the CLR setters and the dependency property
    ''' callbacks write here.
    ''' </summary>
    Private msSearch As String = String.Empty
    Private msText As String = String.Empty
    ''' <summary>
    ''' The default is empty, and WPF runs the callback only when the value actually changes, so
    ''' setting the same text twice does not rebuild.
    ''' </summary>
    Public Shared ReadOnly TBWSTextProperty As DependencyProperty = DependencyProperty.Register("TBWSText",
                                                                                       GetType(String),
                                                                                       GetType(TextBlockWithSearch),
                                                                                       New PropertyMetadata(String.Empty, AddressOf OnTBWSTextPropertyChanged))
    Public Shared ReadOnly TBWSSearchProperty As DependencyProperty = DependencyProperty.Register("TBWSSearch",
                                                                                               GetType(String),
                                                                                               GetType(TextBlockWithSearch),
                                                                                               New PropertyMetadata(String.Empty, AddressOf OnTBWSSearchPropertyChanged))

    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Static callback required by PropertyMetadata; it forwards to the instance overload so
    ''' derived classes can override the reaction.
    ''' </summary>
    Private Shared Sub OnTBWSTextPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, TextBlockWithSearch).OnTBWSTextPropertyChanged(e)
    End Sub
    ''' <summary>
    ''' TryCast leaves msText as Nothing for a non-string value, which SetTextAndSearch copes with.
    ''' </summary>
    Protected Overridable Sub OnTBWSTextPropertyChanged(e As DependencyPropertyChangedEventArgs)
        'base changed, so update what we need....
        Me.msText = TryCast(e.NewValue, String)
        SetTextAndSearch()
    End Sub
    Private Shared Sub OnTBWSSearchPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, TextBlockWithSearch).OnTBWSSearchPropertyChanged(e)
    End Sub
    Protected Overridable Sub OnTBWSSearchPropertyChanged(e As DependencyPropertyChangedEventArgs)
        'base changed, so update what we need....
        Me.msSearch = TryCast(e.NewValue, String)
        SetTextAndSearch()
    End Sub
    ''' <summary>
    ''' The setter stores into msText directly instead of calling SetValue, so TBWSTextProperty
    ''' keeps its previous value. A null or empty value becomes String.Empty.
    ''' </summary>
    Public Property TBWSText As String
        Get
            Return Me.msText
        End Get
        Set(value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    Me.msText = String.Empty
                Else
                    Me.msText = value
                End If
            Catch ex As Exception
                'do nothing on this....
            End Try
            SetTextAndSearch()
            ' PropertyChanged is raised only from the CLR setters; changes arriving through the
            ' dependency property do not raise it.
            NotifyPropertyChanged("TBWSText")
        End Set
    End Property
    Public Property TBWSSearch As String
        Get
            Return Me.msSearch
        End Get
        Set(value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    Me.msSearch = String.Empty
                Else
                    Me.msSearch = value
                End If
            Catch ex As Exception
                'do nothing on this....
            End Try
            SetTextAndSearch()
            NotifyPropertyChanged("TBWSSearch")
        End Set
    End Property
    ''' <summary>
    ''' Each call starts from an empty grid, adds one Auto-width column per snippet in reading
    ''' order, and finishes with a star column that takes the leftover width so the snippets stay
    ''' packed to the left. Example: text "Hello hello" with search "LL" gives columns He, ll
    ''' (found), o he, ll (found), o, then the star column.
    ''' </summary>
    Private Sub SetTextAndSearch()
        Me.gContainer.Children.RemoveRange(0, Me.gContainer.Children.Count)
        If Me.gContainer.ColumnDefinitions IsNot Nothing Then
            If Me.gContainer.ColumnDefinitions.Count > 0 Then
                Me.gContainer.ColumnDefinitions.RemoveRange(0, Me.gContainer.ColumnDefinitions.Count)
            End If
        End If
        ' An empty search is handled here because IndexOf with an empty string matches at 0 every
        ' time, and the loop below would never end.
        If String.IsNullOrEmpty(Me.msSearch) Then
            Me.gContainer.ColumnDefinitions.Add(New ColumnDefinition)
            Me.gContainer.ColumnDefinitions(Me.gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
            Dim oPlainSnippet As New SearchSnippet(False, Me.msText)
            oPlainSnippet.SetValue(Grid.ColumnProperty, Me.gContainer.ColumnDefinitions.Count - 1)
            Me.gContainer.Children.Add(oPlainSnippet)
        Else
            Dim sText As String = If(Me.msText, String.Empty)
            ' Matching ignores case under the current culture, the same comparison GetMatchLength
            ' uses, so the two agree on what a match is.
            Dim iLoc As Integer = sText.IndexOf(Me.msSearch, 0, StringComparison.CurrentCultureIgnoreCase)
            While iLoc > -1
                If iLoc > 0 Then
                    'add to the left of the found text
                    Me.gContainer.ColumnDefinitions.Add(New ColumnDefinition)
                    Me.gContainer.ColumnDefinitions(Me.gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
                    Dim oPlainSnippet As New SearchSnippet(False, sText.Substring(0, iLoc))
                    oPlainSnippet.SetValue(Grid.ColumnProperty, Me.gContainer.ColumnDefinitions.Count - 1)
                    Me.gContainer.Children.Add(oPlainSnippet)
                End If
                'add found text
                Me.gContainer.ColumnDefinitions.Add(New ColumnDefinition)
                Me.gContainer.ColumnDefinitions(Me.gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
                Dim iMatchLen As Integer = GetMatchLength(sText, iLoc, Me.msSearch)
                Dim oFoundSnippet As New SearchSnippet(True, sText.Substring(iLoc, iMatchLen))
                oFoundSnippet.SetValue(Grid.ColumnProperty, Me.gContainer.ColumnDefinitions.Count - 1)
                Me.gContainer.Children.Add(oFoundSnippet)
                ' Dropping everything up to the end of the match makes the next search start after
                ' it, so matches never overlap.
                sText = sText.Substring(iLoc + iMatchLen)
                iLoc = sText.IndexOf(Me.msSearch, 0, StringComparison.CurrentCultureIgnoreCase)
            End While
            ' Text after the last match, or the whole text when nothing matched, becomes a final
            ' plain snippet.
            If Not String.IsNullOrEmpty(sText) Then
                Me.gContainer.ColumnDefinitions.Add(New ColumnDefinition)
                Me.gContainer.ColumnDefinitions(Me.gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
                Dim oPlainSnippet As New SearchSnippet(False, sText)
                oPlainSnippet.SetValue(Grid.ColumnProperty, Me.gContainer.ColumnDefinitions.Count - 1)
                Me.gContainer.Children.Add(oPlainSnippet)
            End If
        End If
        Me.gContainer.ColumnDefinitions.Add(New ColumnDefinition)
        Me.gContainer.ColumnDefinitions(Me.gContainer.ColumnDefinitions.Count - 1).Width = New GridLength(1, GridUnitType.Star)
    End Sub
    ''' <summary>
    ''' Culture-aware comparison can treat strings of different lengths as equal, so the match
    ''' length is found by trying ever longer substrings from iLoc until one compares equal to
    ''' sSearch. For "ab" found at 3, lengths 1 and 2 are tried and 2 is returned. If none matches,
    ''' the shorter of the search length and the remaining length is used, which is at least 1 when
    ''' iLoc lies inside the text, so the caller keeps advancing.
    ''' </summary>
    Private Shared Function GetMatchLength(sText As String, iLoc As Integer, sSearch As String) As Integer
        Dim iRemain As Integer = sText.Length - iLoc
        For iLen As Integer = 1 To iRemain
            If String.Compare(sText.Substring(iLoc, iLen), sSearch, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                Return iLen
            End If
        Next
        Return If(Len(sSearch) < iRemain, Len(sSearch), iRemain)
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
