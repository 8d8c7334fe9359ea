' Plain data holders used while saving mail attachments: a tracking number, one Outlook item with
' its case reference and status flags, a batch of attachment entries with the mail's dates,
' folders and handler, and a source and destination path pair with an attempt count for copies
' that are retried. They have properties only and no behaviour, so callers fill and read them
' directly.
Imports Microsoft.Office.Interop.Outlook

Namespace BL
Public Class AttachmentTrackRef
    Public Property TrackReference As Integer
End Class
Public Class AttachmentObject
    Public Property CaseReference As String = String.Empty
    Public Property AlreadyClosed As Boolean = False
    Public Property oMailItem As MailItem = Nothing
    Public Property oRDOItem As Object = Nothing
    Public Property oReportItem As ReportItem = Nothing
    Public Property oOrgMailItem As MailItem = Nothing
    ''' <summary>
    ''' Created with each instance, so oAtt is not Nothing unless a caller sets it to Nothing.
    ''' </summary>
    Public Property oAtt As New AttachmentTrackRef
    Public Property sEntryID As String = String.Empty
    Public Property SaveFailed As Boolean = False
End Class
Public Class AttachmentCollection
    Public Property colAttachments As List(Of LorroRix.AttachmentEntry)
    Public Property mailObj As KHEmail
    Public Property diaryID As Integer
    Public Property sMailTime As String
    Public Property bUseMailDateForAllAttachments As Boolean
    Public Property bHasMainMailFile As Boolean
    Public Property objMultiSelectDocFolders As System.Xml.XmlDocument
    Public Property sHandlerCode As String

    ''' <summary>
    ''' The mail date, stored with each attachment.
    ''' </summary>
    Public Property dtMailDate As DateTime
    ''' <summary>
    ''' The temp folder where the original attachments are stored before
    ''' the selected attachments are moved to Evlavel.
    ''' </summary>
    Public Property sTempFolder As String
    ''' <summary>
    ''' False unless a caller sets it before processing.
    ''' </summary>
    Public Property bDeleteAfterProcessing As Boolean = False
End Class
Public Class RetryCopy

    Public Property sFromFile As String
    Public Property sToFile As String
    Public Property nAttempt As Integer

End Class
End Namespace
