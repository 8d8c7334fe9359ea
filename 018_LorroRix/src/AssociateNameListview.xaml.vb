Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class AssociateNameListview
  ''' <summary>
  ''' Held WithEvents so that the search highlighting is run again each time the generator's status
  ''' changes, when new item containers exist.
  ''' </summary>
  Private WithEvents lvItemContainerGenerator As ItemContainerGenerator

  Public Event SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

  Public Property ItemsSource() As List(Of AssociateName)
    Get
      Return TryCast(lvItems.ItemsSource, List(Of AssociateName))
    End Get
    Set(value As List(Of AssociateName))
      lvItems.ItemsSource = value
    End Set
  End Property

  Public ReadOnly Property MyListView() As ListView
    Get
      Return lvItems
    End Get
  End Property

  Public ReadOnly Property MyView() As GridView
    Get
      Return gItemsView
    End Get
  End Property

  '  Turns out if you have to do this with a databinding, indexing the Items collection doesn't 
  '      do it so you need to use the ItemContainerGenerator
  '      
  Private Sub DoProcessSearchBlocks()
    Dim nI As Integer = 0

    If Not lvItems Is Nothing Then
      If Not lvItems.Items Is Nothing Then
        For nI = 0 To lvItems.Items.Count - 1
          ' Returns Nothing for items whose container has not been generated yet. Those items are
          ' picked up on a later StatusChanged.
          Dim oI As ListViewItem = lvItems.ItemContainerGenerator.ContainerFromIndex(nI)

          '  Which may not have been actually generated yet
          If Not oI Is Nothing Then
            ProcessSearchBlocks(oI)
          End If
        Next

      End If
    End If

  End Sub

  '  It uses a grid in the bindings to simulate the changeable background
  '      colours updated here.
  '      The name of the generated grids will be 'gsb'
  '      The last couple of children will be 'match width' and 'match height' 
  '      textblocks - then the rest should be 'match value' textblocks
  '      
  Private Sub ProcessSearchBlocks(oD As DependencyObject)
    If Not oD Is Nothing Then
      Dim oG As Grid = TryCast(oD, Grid)

      ' Only grids whose name starts with "gsb" are treated as highlight hosts.
      If Not oG Is Nothing AndAlso oG.Name.IndexOf("gsb") = 0 Then

        ' Children are used by position: 0 is the grid that receives the blocks, 1 holds the value
        ' text and 2 holds the search text.
        If Not oG.Children Is Nothing AndAlso oG.Children.Count >= 3 Then
          Dim oValue As TextBlock = TryCast(oG.Children(1), TextBlock)
          Dim oSearch As TextBlock = TryCast(oG.Children(2), TextBlock)
          Dim oBlocks As Grid = TryCast(oG.Children(0), Grid)

          If Not oValue Is Nothing And Not oSearch Is Nothing And Not oBlocks Is Nothing Then
            SetSearchBlocks(oValue, oSearch, oBlocks)

            ' Once a host is handled, its descendants are not searched.
            Return
          End If
        End If
      End If

      '  Look for an appropriately named grid for the search blocks
      '      

      For nI As Integer = 0 To VisualTreeHelper.GetChildrenCount(oD) - 1
        ProcessSearchBlocks(VisualTreeHelper.GetChild(oD, nI))
      Next
    End If

  End Sub

  Private Sub SetSearchBlocks(oValue As TextBlock, oSearch As TextBlock, oG As Grid)
    If Not oG Is Nothing Then
      ' Old blocks are cleared first so that repeated passes do not stack up, and an empty search
      ' leaves the grid empty.
      While oG.Children.Count > 0
        oG.Children.RemoveAt(0)
      End While

      If Not oValue Is Nothing AndAlso Not oSearch Is Nothing AndAlso oSearch.Text <> "" Then
        '  We have a value and a search and a highlighter grid - so go do it
        '      
        '  Step through the value looking for matches, creating textblocks and grids for
        '      each highlight block
        '      
        Dim sTarget As String = oValue.Text
        Dim sSearch As String = oSearch.Text
        Dim nI As Integer

        Dim oFont As New System.Drawing.Font(oValue.FontFamily.ToString, 9)

        '  Add the holding grid for the blocks
        '      
        Dim oSP As New StackPanel
        oSP.Orientation = Orientation.Horizontal
        oSP.HorizontalAlignment = HorizontalAlignment.Left

        oG.Children.Add(oSP)

        ' The match is case-insensitive in the current culture, and the highlighted text keeps the
        ' value's own casing. For "Anna Banana" and "an", the blocks are "", "An", "na B", "an",
        ' "", "an".
        nI = sTarget.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase)

        '  We have text in the search and we've found something
        '      
        Do While nI > -1

          '  Do the unmatched text first
          '      
          Dim oUG As New Grid
          oUG.Visibility = Visibility.Visible
          oUG.Background = Brushes.Transparent
          oUG.Margin = New Thickness(0)

          oSP.Children.Add(oUG)

          Dim oTB As New TextBlock
          oTB.Text = sTarget.Substring(0, nI)
          oUG.Children.Add(oTB)

          '  Next the matched text - in yellow for now
          '      
          oUG = New Grid
          oUG.Visibility = Visibility.Visible
          oUG.Background = Brushes.Yellow
          oUG.Margin = New Thickness(0)

          oSP.Children.Add(oUG)

          oTB = New TextBlock
          oTB.Text = sTarget.Substring(nI, sSearch.Length)
          oUG.Children.Add(oTB)

          '  See if we can find more of the same
          '      
          sTarget = sTarget.Substring(nI + sSearch.Length)
          nI = sTarget.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase)
        Loop

        oFont.Dispose()
        oFont = Nothing

      End If
    End If

  End Sub

  Private Sub lvItemContainerGenerator_StatusChanged(sender As Object, e As EventArgs) Handles lvItemContainerGenerator.StatusChanged
    DoProcessSearchBlocks()

  End Sub

  Public Sub New()

    ' This call is required by the designer.
    ' 
    InitializeComponent()

    ' 
    '      Add any initialization after the InitializeComponent() call.
    '      
    lvItemContainerGenerator = lvItems.ItemContainerGenerator
  End Sub

  Private Sub lvItems_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvItems.SelectionChanged
    ' This passes on the inner ListView as the sender, not this control.
    RaiseEvent SelectionChanged(sender, e)
  End Sub
End Class
