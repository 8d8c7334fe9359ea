''' <summary>
''' Tracks received items awaiting processing in one shared dictionary keyed by EntryID, which
''' AddReceivedItem fills and RemoveReceivedItem empties; the two plain property classes that follow
''' only carry sent-message and diary attachment data.
''' </summary>
Public Class ItemToProcessObject

    ''' <summary>
    ''' Does nothing when EntryID is absent, so repeated removals are harmless.
    ''' </summary>
    Public Shared Sub RemoveReceivedItem(EntryID As String)
        If ReceivedItemsToProcess.ContainsKey(EntryID) Then
            ReceivedItemsToProcess.Remove(EntryID)
        End If
    End Sub
    Public Shared Sub AddReceivedItem(EntryID As String, SentOn As DateTime, ReceivedOn As DateTime)
        Dim newReceivedItem As New ItemToProcessObject
        newReceivedItem.EntryID = EntryID
        newReceivedItem.SentOn = SentOn
        newReceivedItem.ReceivedOn = ReceivedOn
        ' A repeated EntryID keeps the first entry; the new SentOn and ReceivedOn values are
        ' dropped, not updated.
        If Not ReceivedItemsToProcess.ContainsKey(EntryID) Then
            ReceivedItemsToProcess.Add(newReceivedItem.EntryID, newReceivedItem)
        End If
    End Sub
    ''' <summary>
    ''' Shared by the whole program; keys compare case-sensitively under the default string
    ''' comparer.
    ''' </summary>
    Public Shared Property ReceivedItemsToProcess As New System.Collections.Generic.Dictionary(Of String, ItemToProcessObject)
    Public Property EntryID As String
    Public Property SentOn As DateTime
    Public Property ReceivedOn As DateTime
End Class
Public Class SentMessage
    Public Property sSubject As String
    Public Property sSender As String
    Public Property dSentOn As DateTime
    Public Property sCaseReference As String
    Public Property sClientName As String
    Public Property sCase As String
End Class


Class DiaryItemAtt

    Public Property MatterUniqueID As Integer
    Public Property TrackReference As Integer
    Public Property FilePath As String
End Class
