' Declares the callback signatures that PreviewControl's events use, and the holders for preview
' work running off the UI thread. PreviewValues keeps the document details for each preview thread
' in a shared dictionary keyed by Thread, alongside a shared record of the current thread.
' PreviewThread pairs a thread with its data. PreviewWorkerHelper keeps a shared map from each
' BackgroundWorker to its PreviewWorkerInfo and can tear every worker down.
Imports System.Collections.Generic
Imports System.Threading
Imports System.Windows.Controls
Imports GarlaZo
Imports KHWPFPDFViewer

Partial Public Class PreviewControl
    Inherits UserControl
    Implements IDisposable

#Region "Events and Delegates"

    ''' <summary>
    ''' The ByRef parameter lets a handler write the visibility answer back to the caller.
    ''' </summary>
    Public Delegate Sub AmIVisibleEventHandler(ByRef bVisible As Boolean)
    Public Delegate Sub RefocusEventHandler()
    Public Delegate Sub PinThisEventHandler()
    ''' <summary>
    ''' A handler reports through bCanDispose whether disposal may go ahead.
    ''' </summary>
    Public Delegate Sub CanDisposeEventHandler(ByRef bCanDispose As Boolean)
    Public Delegate Sub UnpinThisEventHandler()
    Public Delegate Sub DockToggleEventHandler()
    Public Delegate Sub ShowNextDocumentEventHandler()
    Public Delegate Sub ShowPreviousDocumentEventHandler()
    Public Delegate Sub PDFZoomSettingChangedEventHandler()
    Public Delegate Sub OpenDocumentEventHandler(ByVal sIMDocID As String, ByVal sFilePath As String, ByVal sType As String, ByVal sDocName As String, ByVal nTrackReference As Integer)
    ''' <summary>
    ''' The handler returns the fetched document's path through the ByRef msPreviewDoc.
    ''' </summary>
    Public Delegate Sub GetIManageDocumentEventHandler(ByVal msPreviewIMDocID As String, ByVal msTempFolder As String, ByRef msPreviewDoc As String)
    Public Delegate Sub CheckedPreviewDocumentEventHandler()
    Public Delegate Sub UncheckedPreviewDocumentEventHandler()

#End Region

End Class

Friend Class PreviewValues

#Region "Declarations"

    ''' <summary>
    ''' This is Shared, so every PreviewValues instance reads the same thread through mtThread.
    ''' </summary>
    Public Shared oCurrentThread As Thread
    ''' <summary>The copy thread started last; a thread whose entry reads another one is superseded.</summary>
    Public ReadOnly Property mtThread As Thread
        Get
            Return oCurrentThread
        End Get
    End Property
    ''' <summary>
    ''' Shared across all instances, so each thread looks up its own PreviewValues here.
    ''' </summary>
    Public Shared Property ThreadPreviewDataSet As New Dictionary(Of Thread, PreviewValues)
    Public Property msPreviewDocName As String
    Public Property msPreviewDoc As String
    Public Property msPreviewIMDocID As String
    Public Property msPreviewSource As String
    Public Property mnTrackReference As Integer = 0 'Tracking variable
    Public Property mnVersion As Integer = 0 'Version Number
    Public Property msType As String ' Type  

#End Region

End Class

Friend Class PreviewThread
    Public Property oThread As Thread
    Public Property oThreadData As PreviewValues
End Class

Friend Class PreviewWorkerHelper
#Region "Declarations"
    ''' <summary>
    ''' This is raised for each worker before it is removed and disposed, so subscribers still
    ''' receive a live worker.
    ''' </summary>
    Public Shared Event RemoveWorker(oBGWorker As System.ComponentModel.BackgroundWorker)
    Public Shared Property Workers As New Dictionary(Of System.ComponentModel.BackgroundWorker, PreviewWorkerInfo)
#End Region

    ''' <summary>
    ''' Removes the Active Workers from the list of Active Workers
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RemoveActiveWorkers()
        ' Remove all active workers
        Do While Workers.Keys.Count > 0
            ' Each pass takes the first remaining key and removes it, so the loop ends once
            ' Workers is empty.
            Dim oBGWorker As System.ComponentModel.BackgroundWorker = Workers.Keys(0)
            RaiseEvent RemoveWorker(oBGWorker)
            Workers.Remove(oBGWorker)
            oBGWorker.Dispose()
            oBGWorker = Nothing
        Loop
    End Sub
End Class

Friend Class PreviewWorkerInfo
    Public Property sPreviewDocName As String
    Public Property sPreviewDoc As String
    Public Property sPreviewDocType As String
    Public Property sPreviewIMDocID As String
    Public Property nPreviewTrackReference As Integer
    Public Property oURI As Uri = Nothing
End Class
