Imports LorroRix

Namespace BL
' The handlers SaveTheCollectionThread hands to AddinModule.oDispatcher, so that the attachment
' entries shown in the assign window are marked on the window's own thread.
Friend Delegate Sub setStatusHandler()
Friend Delegate Sub SetStatusWPFHandler()
Friend Delegate Sub SetStatusUnauthorisedHandler()
Friend Delegate Sub SetPercentageProgressWPFResizeHandler()

''' <summary>
''' Marks one attachment entry whose copy into the case failed: SetStatusFailed when the copy
''' threw, SetStatusNoError when it failed without an exception.
''' </summary>
Friend Class setStatus
    Public pEntry As AttachmentEntry

    Public Sub SetStatusFailed()
        If pEntry IsNot Nothing Then pEntry.CopyFailed = True
    End Sub

    Public Sub SetStatusNoError()
        If pEntry IsNot Nothing Then pEntry.CopyFailed = True
    End Sub
End Class

Partial Friend Class OutlookCode
    ''' <summary>
    ''' Lets the dispatcher's window lay out again after a progress step. SaveTheCollectionThread
    ''' calls it only while bProgressUpdate is set, which that method never does.
    ''' </summary>
    Private Shared Sub ProcessProgressBarResize()
        System.Windows.Threading.Dispatcher.CurrentDispatcher.Invoke(Sub()
                                                                       End Sub, System.Windows.Threading.DispatcherPriority.Render)
    End Sub
End Class
End Namespace
