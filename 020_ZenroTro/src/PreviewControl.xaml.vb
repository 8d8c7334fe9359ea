' Declares the state of a WPF user control that can be disposed and wired to its XAML markup:
' per-instance fields, two public events, a search-text list, and Shared fields that every
' instance of the control reads and writes.
Imports System.Collections.Generic
Imports System.Web
Imports System.Windows

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl
    Implements System.IDisposable
    Implements System.Windows.Markup.IComponentConnector


    'DocViewer
    Private mnRefocusCounter As Integer
    Private mbIsPDF As Boolean

    Public Event Refocus As RefocusEventHandler
    Public Event GetIManageDocument As GetIManageDocumentEventHandler

    Public Property SearchText As List(Of String)

    Private mbShowSearchBox As Boolean

    ''' <summary>
    ''' Sixteen entries in hexadecimal order, so an index from 0 to 15 yields its uppercase digit,
    ''' for example 10 gives A.
    ''' </summary>
    Private Shared sHexDigits As String() = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
    Private Shared msLocalHost As String = Nothing
    Private Shared mnLegacyPreviewer As Int32 = 0
    Private Shared mnXPSPreviewer As Int32 = 0
    Private Shared mnHTML5Support As Int32 = 0
    Private Shared msAdobePreviewer As String = "Evlavel"

    Private moWBHTML5 As Microsoft.Web.WebView2.Wpf.WebView2
    Private moURIToPlay As System.Uri
    ''' <summary>
    ''' Declared WithEvents so Handles clauses can attach to its Tick event, and assigning a new
    ''' timer moves those handlers to it.
    ''' </summary>
    Private WithEvents mtMirrorCreated As System.Windows.Threading.DispatcherTimer


    Private Shared mnCanDispose As Int32 = 0
    Private Shared moThreadPreview As PreviewValues = Nothing
    Private Shared mnHTML5ZoomFactor As Integer = -1
    ''' <summary>
    ''' Shared across all instances and keyed by thread, so each thread keeps its own Stopwatch.
    ''' </summary>
    Private Shared oSWs As New System.Collections.Generic.Dictionary(Of System.Threading.Thread, System.Diagnostics.Stopwatch)()
    Private Shared mnIsClockSynchronized As Integer = 0
End Class
