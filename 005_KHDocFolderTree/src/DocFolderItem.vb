' KHDocFolderTree: the folder item and the small types that DocFolderControl and its hosts use (written from their callers).
Imports System.ComponentModel

''' <summary>
''' One folder of the tree. SubFolders holds its children; parent is Nothing for a top-level folder.
''' </summary>
Public Class DocFolderItem
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub Notify(sName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(sName))
    End Sub

    Public Property id As Integer
    Public Property parent As DocFolderItem
    Public Property SubFolders As New List(Of DocFolderItem)
    Public Property FolderIconName As String
    Public Property FolderIconId As Integer = 1
    Public Property IsNew As Boolean
    Public Property IsDeleted As Boolean
    Public Property FolderIsShared As String
    Public Property FolderIsOurs As String
    Public Property SelectionOnlyMode As Boolean

    Private msFolderName As String = String.Empty
    Public Property foldername As String
        Get
            Return msFolderName
        End Get
        Set(value As String)
            msFolderName = value
            Notify("foldername")
        End Set
    End Property

    Private mnDocumentCount As Integer
    Public Property DocumentCount As Integer
        Get
            Return mnDocumentCount
        End Get
        Set(value As Integer)
            mnDocumentCount = value
            Notify("DocumentCount")
        End Set
    End Property

    Private mbMultiSelectEnabled As Boolean
    Public Property MultiSelectEnabled As Boolean
        Get
            Return mbMultiSelectEnabled
        End Get
        Set(value As Boolean)
            mbMultiSelectEnabled = value
            Notify("MultiSelectEnabled")
        End Set
    End Property

    Private mbIsMultiSelected As Boolean
    Public Property IsMultiSelected As Boolean
        Get
            Return mbIsMultiSelected
        End Get
        Set(value As Boolean)
            mbIsMultiSelected = value
            Notify("IsMultiSelected")
        End Set
    End Property
End Class

Public Enum DocFolderMaintenanceMode
    Matter = 0
End Enum

Public Enum DocFolderDocumentDragDropButton
    LeftButton = 0
    RightButton = 1
End Enum

Public Enum DocFolderDropOption
    Move = 0
    Copy = 1
    Link = 2
End Enum

''' <summary>
''' What the drop menu acts on: the folder dropped onto and the dragged documents.
''' </summary>
Public Class DocFolderDropContainer
    Public oDFOver As DocFolderItem
    Public oDocs As Object
End Class
