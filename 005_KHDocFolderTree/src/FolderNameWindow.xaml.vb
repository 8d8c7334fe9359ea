' KHDocFolderTree: the dialog that DocFolderControl opens to name a new folder or rename one (written from its callers).
Imports System.Windows

Partial Public Class FolderNameWindow
    Inherits Window

    ''' <summary>
    ''' True unless the dialog was closed with OK.
    ''' </summary>
    Public Property Cancelled As Boolean = True

    ''' <summary>
    ''' The name typed, trimmed.
    ''' </summary>
    Public ReadOnly Property FolderName As String
        Get
            Return tbFolderName.Text.Trim
        End Get
    End Property

    Public Sub New(ByVal sFolderName As String)
        InitializeComponent()
        tbFolderName.Text = sFolderName
    End Sub

    Private Sub FolderNameWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tbFolderName.Focus()
        tbFolderName.SelectAll()
    End Sub

    ''' <summary>
    ''' An empty name is not accepted; the dialog stays open.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If String.IsNullOrEmpty(FolderName) Then Return
        Cancelled = False
        Me.DialogResult = True
    End Sub
End Class
