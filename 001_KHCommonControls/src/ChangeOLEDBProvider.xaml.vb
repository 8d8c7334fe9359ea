Imports System.Windows

Partial Public Class ChangeOLEDBProvider : Inherits System.Windows.Window

    ''' <summary>
    ''' Provider list taken from the window's resources, so the XAML bindings and this code share
    ''' one instance. It stays Nothing if the lookup fails, and the handlers check for that.
    ''' </summary>
    Private m_oLO As KHCommonControls.ListOfOLEDBProviders = Nothing
    ''' <summary>
    ''' Starts True so that closing the window any way other than DoOk counts as a cancel.
    ''' </summary>
    Public Property Cancelled As Boolean = True
    Public ReadOnly Property SelectedProvider As String
        Get
            If m_oLO Is Nothing Then
                Return String.Empty
            Else
                Return m_oLO.SelectedProvider
            End If
        End Get
    End Property
    Public Sub New(ByVal sCurrentProvider As String, ByVal bForCrystalReports As Boolean)

        ' This call is required by the designer.
        Me.InitializeComponent()
        Try
            ' If the resource is missing or has another type, TryCast gives Nothing and the next
            ' line throws. The empty Catch then leaves m_oLO as Nothing.
            m_oLO = TryCast(Me.Resources.Item("oLO"), ListOfOLEDBProviders)
            m_oLO.SelectedProvider = sCurrentProvider
            If bForCrystalReports Then
                ' If the removed provider was the current one, RemoveProvider moves the selection
                ' to the first remaining entry.
                Call m_oLO.RemoveProvider("MSOLEDBSQL19")
            End If
            ' Add any initialization after the InitializeComponent() call.

        Catch
        End Try
    End Sub

    Private Sub lbProviders_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lbProviders.SelectionChanged
        If m_oLO Is Nothing Then Return
        ' Only pushes a changed index, because every set raises both change notifications again.
        If m_oLO.SelectedIndex <> lbProviders.SelectedIndex Then
            m_oLO.SelectedIndex = lbProviders.SelectedIndex
        End If
    End Sub

    Private Sub ChangeOLEDBProvider_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Call lbProviders.Focus()
    End Sub

    Private Sub DoOk(sender As Object, e As RoutedEventArgs)
        Me.Cancelled = False
        Call Me.Close()
    End Sub

    Private Sub DoClear(sender As Object, e As RoutedEventArgs)
        If m_oLO Is Nothing Then Return
        ' An index of -1 clears both the index and the provider name.
        m_oLO.SelectedIndex = -1
    End Sub

    Private Sub DoCancel(sender As Object, e As RoutedEventArgs)
        Me.Cancelled = True
        Call Me.Close()
    End Sub
End Class
