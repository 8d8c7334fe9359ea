' Shared, process-wide state for the class: a data handle, folder paths, user handler and
' privilege values, case, client and matter text with their display labels, a Guid-keyed store of
' documents to generate, cancel flags, and shared events for validation and on-demand actions.
' Because every member is Shared, all callers and instances see the same values, so a change made
' by one caller is visible to the rest.
Partial Public Class TellaNo

    Friend Shared moData As GalvoNix.KHData
    Private Shared msEvlavelTempFolderPath As String = String.Empty
    Private Shared msEvlavelApplicationFolderPath As String
    Private Shared msEvlavelDocGenFolderPath As String
    Private Shared _hashKey As String = String.Empty
    Private Shared mnIsSupervisor As Integer = 0
    Private Shared msCurrentHandler As String = String.Empty
    Private Shared mnPrivileges As Long = 0
    ''' <summary>
    ''' As a Long, -1 has all 64 bits set in two's complement, so this constant is the value with
    ''' every privilege bit on.
    ''' </summary>
    Private Const MaxPrivileges As Long = -1

    Friend Shared moDockedOutPreview As DockedOutPreviewDialog
    Friend Shared ShowDockedOutPreview As String = "yes"
    Friend Shared CaseCode As String
    Friend Shared ClientName As String
    Friend Shared MatterDescription As String
    ''' <summary>
    ''' Each Guid can appear once: Dictionary.Add with an existing key throws, while assigning
    ''' through the indexer overwrites the entry.
    ''' </summary>
    Friend Shared moGarbage As New Dictionary(Of Guid, DocumentToGenerate)
    ''' <summary>
    ''' These four labels hold default display wording, and since they are Public Shared, callers
    ''' can replace them at run time.
    ''' </summary>
    Public Shared CaseLabel As String = "Case"
    Public Shared ClientLabel As String = "Client"
    Public Shared MatterLabel As String = "Matter"
    Public Shared AssociateLabel As String = "Associate"
    Public Shared RepeatAfterListChange As Boolean = False
    Friend Shared Property Redo As Boolean = False
    Friend Shared Property HardCancelA As Integer = 0
    Friend Shared Property HardCancelB As Integer = 0
    Friend Shared Property HardCancelC As Boolean = False

#Region "Events - not needed for Online DocGen"

    ' Validation
    Public Shared Event CheckForMissingFields As CheckForMissingFieldsEventHandler
    Public Shared Event PromptForMissingUDF As PromptForMissingUDFEventHandler
    Public Shared Event PromptForMissingAUD As PromptForMissingAUDEventHandler


    ' OnDemand
    Public Shared Event MaintainCaseAssociates As MaintainCaseAssociatesEventHandler
    Public Shared Event EditCaseAssociate As EditCaseAssociateEventHandler
    Public Shared Event MaintainClientContacts As MaintainClientContactsEventHandler
    Public Shared Event EditClientContact As EditClientContactEventHandler
    Public Shared Event MaintainPopupParagraphs As MaintainPopupParagraphsEventHandler
    Public Shared Event LaunchPrecedent As LaunchPrecedentEventHandler
    Public Shared Event FetchPrecedent As FetchPrecedentEventHandler
    Public Shared Event StartDocAssist As StartDocAssistEventHandler
    Friend Shared Event Refocus As RefocusEventHandler
    Public Shared Event DoSysFunction As DoSysFunctionEventHandler
    Public Shared Event ShowPrepareProgress As ShowPrepareProgressEventHandler
    Public Shared Event ChangePrepareProgress As ChangePrepareProgressEventHandler

#End Region

    Private Shared mbLogonChecked As Boolean = False

    ''' <summary>
    ''' The pair named Sq holds curly braces, while square brackets are the SB pair and round
    ''' brackets the RB pair.
    ''' </summary>
    Private Const sSqOpen As Char = "{"c
    Private Const sSqClosed As Char = "}"c
    Private Const sRBOpen As Char = "("c
    Private Const sRBClosed As Char = ")"c
    Private Const sSBOpen As Char = "["c
    Private Const sSBClosed As Char = "]"c

End Class
