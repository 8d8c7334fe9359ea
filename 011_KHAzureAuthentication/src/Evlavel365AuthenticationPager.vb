' Tracks which of three pages is current and exposes one WPF Visibility value per page for data
' binding. Setting Page notifies listeners of Page and all three visibility properties, so bound
' views switch pages together.
Imports System.ComponentModel
Imports System.Windows

Public Class Evlavel365AuthenticationPager

    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starts at 0, so every page is collapsed until Page is set.
    ''' </summary>
    Private mnPage As Integer

    ''' <summary>
    ''' The setter raises all four notifications even when the value is unchanged; any value other
    ''' than 1, 2 or 3 collapses every page.
    ''' </summary>
    Public Property Page As Integer
        Get
            Return mnPage
        End Get
        Set(value As Integer)
            mnPage = value
            RaisePropertyChanged("Page")
            RaisePropertyChanged("Page1Visibility")
            RaisePropertyChanged("Page2Visibility")
            RaisePropertyChanged("Page3Visibility")
        End Set
    End Property

    ''' <summary>
    ''' For example, Page = 2 makes this Collapsed while Page2Visibility becomes Visible.
    ''' </summary>
    Public ReadOnly Property Page1Visibility As Visibility
        Get
            If mnPage = 1 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property Page2Visibility As Visibility
        Get
            If mnPage = 2 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property Page3Visibility As Visibility
        Get
            If mnPage = 3 Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with this object as the sender; nothing happens when no handler is
    ''' attached.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
