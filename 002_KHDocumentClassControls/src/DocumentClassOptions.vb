Imports System.Collections.ObjectModel

Imports GalvoNix
Imports KHCommonControls.SharedProc
Public Class DocumentClassOptions

    ' NOTE :   An ObservableCollection has been provided as part of .Net framework 3.5
    '       If we ever desire the '3.0' framework kickin then this class will need to be changed to 
    '           a dependancyProperty
    '   Normally this class would be defined at a higher level and would implement the 
    '         INotifyPropertyChanged event, but simply so we don't have to change the vb interfaces in this control
    '       I have decided to implement this here.

    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Sub New()
    End Sub

    Private mbAllMatters As Boolean = False
    Property ForAllMatters() As Boolean
        Get
            Return mbAllMatters
        End Get
        Set(value As Boolean)
            ' The other two properties derive from this flag, so bindings to them are notified as
            ' well.
            mbAllMatters = value
            NotifyPropertyChanged("ForAllMatters")
            NotifyPropertyChanged("DeptBasedClasses")
            NotifyPropertyChanged("DeptBasedClassesOptionVisibility")
        End Set
    End Property

    ''' <summary>
    ''' This is always False for all matters. Otherwise it reads the "DeptBasedClasses" setting on
    ''' each get, defaulting to "False". A value CBool cannot convert is caught and gives False.
    ''' </summary>
    ReadOnly Property DeptBasedClasses() As Boolean
        Get
            Try
                If Not mbAllMatters Then
                    Return CBool(GetConfigurationSetting("DeptBasedClasses", "False"))
                End If
            Catch
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' This is Visible exactly when DeptBasedClasses would be True, and Collapsed otherwise.
    ''' </summary>
    ReadOnly Property DeptBasedClassesOptionVisibility() As Windows.Visibility
        Get
            Try
                If Not mbAllMatters Then
                    If CBool(GetConfigurationSetting("DeptBasedClasses", "False")) Then
                        Return Windows.Visibility.Visible
                    End If
                End If
            Catch
            End Try
            Return Windows.Visibility.Collapsed
        End Get
    End Property


    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
End Class
