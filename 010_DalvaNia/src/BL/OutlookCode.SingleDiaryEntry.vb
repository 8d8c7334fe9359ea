' Saves a mail item and its selected attachments against a case as one diary entry, then tags the
' source mail item with case details. The single shared function first captures the item's bodies,
' its direction and the diary date and time, and asks the user to confirm if the mail is already
' assigned elsewhere. It then builds a mail record, saves it or links it to an existing action to
' get a diary ID, and hands an AttachmentCollection to SaveTheCollectionThread. That save runs
' inline or is queued as an STA thread on moListOfCollectionThreads, with a shared timer created
' once. Afterwards it writes or removes case, client and description properties on the mail item,
' restores its body if those writes changed it, and releases every COM and data object on each
' exit path.
Imports System.IO
Imports System.Xml
Imports GalvoNix
Imports System.Windows.Interop
Imports LorroRix
Imports KHWPFMatSearch
Imports KHRequiredWPF
Imports System.Windows
Imports System.ComponentModel
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace BL
Partial Friend Class OutlookCode
    ''' <summary>
    ''' Returns True once the diary entry is saved or queued and False when there are no
    ''' attachments, the user cancels at the existing-assignment prompt, or any step throws. The
    ''' first entry of colAttachments drives the case code, action code, subject and dates for the
    ''' whole entry. orItem is late-bound and takes priority over ooItem wherever both could be
    ''' used. strCurrentAction is ByRef and rewritten before each stage, so after a failure the
    ''' caller can see the last stage reached.
    ''' </summary>
    Private Shared Function ImportAsSingleDiaryEntry(ByVal orItem As Object, ByVal orDecryptedItem As Object,
                                                    ByVal ooItem As Outlook.MailItem,
                                                    ByVal objMultiSelectDocFolders As XmlDocument, ByVal colAttachments As List(Of AttachmentEntry),
                                                    ByVal sEntryID As String,
                                                    ByVal sFromName As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String,
                                                    ByVal sSubject As String, ByVal sBody As String, ByVal dtSentOn As Date,
                                                    ByVal dtMailDateTime As Date, ByVal dtAssignDateTime As Date,
                                                    ByVal sHandlerCode As String, ByVal sHandlerTeam As String,
                                                    ByVal bRegisterAsCompleted As Boolean, ByVal bUseFileDate As Boolean,
                                                    ByVal bUseMailDateForAllAttachments As Boolean, ByVal bSetGenerated As Boolean,
                                                    ByVal sDiaryDescription As String, ByVal bSentItem As Boolean, ByVal nLinkedToActionID As Integer,
                                                    ByVal sKHSentStamp As String, ByVal sKHMessageHash As String,
                                                    ByVal sKHCaseCode As String, ByVal sTempFolder As String, ByVal bDeleteMail As Boolean,
                                                    ByVal PostTime As Boolean, ByVal TimeToPost As Integer, ByRef strCurrentAction As String) As Boolean

        ' ******************************************************************************************************************************************
        ' Save email thread - single diary entry for all attachments
        ' Saves all attachments against a single diary entry, if there are multiple attachments, then the main email file is 
        ' stored as an attachment child object of the diary entry. Also adds documents into KH documents for each file.
        '
        ' - Save main email file as mailitem, corresponding Diary action is specified for the event, if no attachments are selected
        '   a notification event for file is also saved
        ' ***********************************************************************************************************************************************
        Dim dtFileDate As Date
        Dim bResult As Boolean
        Dim nTotalStartTime As Long
        Dim sAction As String = String.Empty
        Dim sSQL As String
        Dim sDiaryTime As String = ""
        Dim dtCaseStartDate As Date = Nothing
        Dim sExistingCase As String = ""

        Dim bAutoNavigateToCaseDiary As Boolean
        Dim objColl As Outlook.UserProperties = Nothing

        'Get bodies of item as it will be lost later when typing updates userproperties.
        'Save it as local variable so we can put it back.
        Dim sHtmlBody As String = String.Empty
        ' Starts as an empty array, so a non-RTF item still gives an empty, non-null value to
        ' compare and restore later.
        Dim bArrayRTFBody() As Byte = New Byte() {}
        Dim sRTFBody As String = String.Empty
        Dim sPlainBody As String = String.Empty

        'items which came here from the email save manager are outlookmail items
        If Not ooItem Is Nothing Then
            Try
                ' Each body format is read in its own Try, so a failure on one format does not
                ' stop the others from being captured.
                If ooItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                    sHtmlBody = ooItem.HTMLBody
                End If
            Catch
            End Try
            Try
                If ooItem.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                    bArrayRTFBody = ooItem.RTFBody
                    ' The RTF text is decoded only so it can be compared as a string later; the
                    ' original byte array is kept so the exact bytes can be written back.
                    sRTFBody = System.Text.Encoding.UTF8.GetString(bArrayRTFBody)
                End If

            Catch
            End Try
            Try
                ' The plain body is read whatever the body format, so it acts as the last fallback
                ' for the restore check further down.
                sPlainBody = ooItem.Body
            Catch
            End Try
        End If

        ' Only the exact string "True" turns on opening the diary after saving; a missing value or
        ' any other text leaves it off.
        DavSettings.LoadDavSettings()
        If DavSettings.GetDavValue("AUTONAVIGATECASEDIARY") = "True" Then
            bAutoNavigateToCaseDiary = True
        Else
            bAutoNavigateToCaseDiary = False
        End If

        ' Direction is worked out from the sender before the attachment check, so it is known for
        ' every item that reaches the save.
        strCurrentAction = "ImportAsSingleDiaryEntry - Get Outlook Email Address"

        Dim sDirection As String = ""
        If Not orItem Is Nothing Then
            ' The late-bound item supplies the sender's SMTP address directly. The Outlook item
            ' path below tries three sources in turn.
            sDirection = GetItemDirection(orItem.SenderName, orItem.Sender.SMTPAddress)
        Else
            If Not ooItem Is Nothing Then
                Try
                    Dim sSenderAddress As String = String.Empty
                    ' Address lookup order: the Exchange user's primary SMTP address, then
                    ' Sender.Address, then SenderEmailAddress. Each later source is used only when
                    ' the earlier one gave null or empty.
                    If ooItem.Sender IsNot Nothing AndAlso ooItem.Sender.GetExchangeUser IsNot Nothing Then
                        sSenderAddress = ooItem.Sender.GetExchangeUser.PrimarySmtpAddress
                    End If
                    If String.IsNullOrEmpty(sSenderAddress) AndAlso ooItem.Sender IsNot Nothing Then
                        sSenderAddress = ooItem.Sender.Address
                    End If
                    If String.IsNullOrEmpty(sSenderAddress) Then
                        sSenderAddress = ooItem.SenderEmailAddress
                    End If
                    sDirection = GetItemDirection(ooItem.SenderName, sSenderAddress)
                Catch
                    ' If anything in the lookup throws, such as Sender access on an unsent item,
                    ' direction falls back to SenderEmailAddress alone.
                    sDirection = GetItemDirection(ooItem.SenderName, ooItem.SenderEmailAddress)
                End Try
            End If
        End If

        ' For outgoing ("O") items with no supplied sender name, the stored mailbox address
        ' becomes the From name.
        If sDirection = "O" And String.IsNullOrEmpty(sFromName) Then
            sFromName = RedemptionCode.g_rdOutlookEmailAddress
        End If

        ' An empty attachment list ends the import before any database object is created or any
        ' prompt is shown.
        If colAttachments.Count = 0 Then
            Return False
        End If

        'Get Evlavel Data object
        Dim objEvlavel As KHData = DBManager.GetGalvoNixObject

        strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments"
        'Check if case already has assignments for this document
        'If it does then ask the user, and return false if cancelled
        If colAttachments(0).IsMainMailFile Then

            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Get Mail Time"


            'get mail time
            Dim objAttachmentEntry As AttachmentEntry = colAttachments(0)
            ' With bUseFileDate, the date comes from the entry. Otherwise the assign date supplies
            ' the date and the mail date supplies the time.
            If bUseFileDate Then
                dtFileDate = objAttachmentEntry.FileDate
                Try
                    ' Joins the display date with the last nine characters of FileDate's text,
                    ' such as a space followed by hh:mm:ss, and converts the result back to a
                    ' Date. If that conversion throws, the plain FileDate set just above is kept.
                    dtFileDate = objAttachmentEntry.FileDisplayDate & Microsoft.VisualBasic.Right(objAttachmentEntry.FileDate, 9)
                Catch ex As Exception
                End Try
                sDiaryTime = GetTime(dtFileDate)
            Else
                dtFileDate = dtAssignDateTime
                sDiaryTime = GetTime(dtMailDateTime)
            End If
            objAttachmentEntry = Nothing

            ' The data object is released before the existing-case lookup and is only fetched
            ' again below if the prompt needs client details.
            DBManager.KillKHDataObject(objEvlavel)
            objEvlavel = Nothing

            Dim colAlreadyAssigned As List(Of AssignedMatter) = Nothing
            If Not orItem Is Nothing Then
                strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Get Existing Cases From orItem"
                ' The lookup differs by item kind: the late-bound item also passes the sent-stamp,
                ' hash and case-code values, while the Outlook item path uses its own variant.
                colAlreadyAssigned = ListExistingCases(orItem, orDecryptedItem, bSentItem, sExistingCase, Globals.GetUTCTime(dtCaseStartDate), "0", sKHSentStamp, sKHMessageHash, sKHCaseCode)
            ElseIf Not ooItem Is Nothing Then
                strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Get Existing Cases From ooItem"
                colAlreadyAssigned = ListExistingCasesForMailItem(ooItem, bSentItem, sExistingCase, Globals.GetUTCTime(dtCaseStartDate), "0")
            End If

            ' The prompt appears only when at least one existing assignment was found; a null or
            ' empty list skips straight to the save.
            If Not colAlreadyAssigned Is Nothing AndAlso colAlreadyAssigned.Count > 0 Then
                'Show Form
                Dim frmExisting As New AlreadyAssigned(KHWPFMatSearch.Globals.CaseLabel, KHWPFMatSearch.Globals.ClientLabel, KHWPFMatSearch.Globals.AssociateLabel)
                Dim dt As DataSet = Nothing
                Try
                    frmExisting.sCaseCode = ""
                    frmExisting.sCaseDesc = ""
                    ' Looks up client name and description for the first entry's case so the
                    ' prompt can show "client / description". If the query fails or returns no
                    ' rows, the prompt gets empty case code and description.
                    sSQL = Globals.GetSQLStatement("ClientNameAndDescription", New String() {colAttachments(0).CaseCode})
                    If objEvlavel Is Nothing Then objEvlavel = DBManager.GetGalvoNixObject
                    dt = objEvlavel.FillDataSetFromStatementWithoutTransaction(sSQL)
                    If Not dt Is Nothing AndAlso Not dt.Tables Is Nothing AndAlso dt.Tables.Count > 0 AndAlso _
                        Not dt.Tables(0).Rows Is Nothing AndAlso dt.Tables(0).Rows.Count > 0 Then
                        Dim row As DataRow = dt.Tables(0).Rows(0)
                        frmExisting.sCaseCode = colAttachments(0).CaseCode
                        frmExisting.sCaseDesc = row("CLNAME").ToString.Trim & " / " & row("Description").ToString.Trim
                    End If
                Catch ex As Exception
                Finally
                    ' The DataSet is disposed in Finally so it is released whether the lookup
                    ' succeeds or throws.
                    If Not dt Is Nothing Then
                        Try
                            dt.Dispose()
                        Catch
                        End Try
                        dt = Nothing
                    End If
                End Try
                frmExisting.oAssigned = colAlreadyAssigned

                ' Reprocessing is paused only while the modal prompt is open and is turned back on
                ' as soon as it closes.
                EventHandler.PauseReprocessing = True
                frmExisting.ShowDialog()
                EventHandler.PauseReprocessing = False

                ' Cancelling returns False before anything has been saved, so the mail stays
                ' unassigned.
                If frmExisting.Cancelled Then
                    DBManager.KillKHDataObject(objEvlavel)
                    objEvlavel = Nothing
                    Return False
                End If
            End If

        End If

        ' Released again here because the prompt branch may have fetched a new data object. From
        ' here on it is fetched lazily when needed.
        DBManager.KillKHDataObject(objEvlavel)
        objEvlavel = Nothing

        strCurrentAction = "ImportAsSingleDiaryEntry - Save Mail Item"

        Try
            Dim nDiaryID As Integer
            Dim bMainMailFile As Boolean
            Dim objCollect As AttachmentCollection
            strCurrentAction = "ImportAsSingleDiaryEntry - Save Mail Item - get first object"
            ' Every field of the mail record comes from the first entry, including the case
            ' reference and action code.
            Dim objAttachmentEntry As AttachmentEntry = colAttachments(0)

            'Set Mail object
            Dim objMailObj As New KHEmail
            objMailObj.CaseRef = objAttachmentEntry.CaseCode

            ' Flags are stored as the strings "1" and "0" rather than Booleans. WorkProcess below
            ' follows the same rule.
            If bRegisterAsCompleted Then
                objMailObj.RegisterAsCompleted = "1"
            Else
                objMailObj.RegisterAsCompleted = "0"
            End If

            objMailObj.Handler = sHandlerCode
            objMailObj.HandlerTeam = sHandlerTeam
            objMailObj.EntryID = sEntryID
            objMailObj.FromName = sFromName
            objMailObj.ToName = sTo
            objMailObj.CC = sCC
            objMailObj.BCC = sBCC

            strCurrentAction = "ImportAsSingleDiaryEntry - Save Mail Item - process name"

            ' The diary subject is the first entry's Name after CheckString, not the sSubject
            ' argument.
            objMailObj.Subject = CheckString(objAttachmentEntry.Name)
            objMailObj.Direction = sDirection
            objMailObj.SentDate = dtSentOn

            'set filedate to all attachments if set in settings

            strCurrentAction = "ImportAsSingleDiaryEntry - Save Mail Item - process filedate"

            ' The date and time worked out during the assignment check are reused only when
            ' bUseMailDateForAllAttachments is set and sDiaryTime was filled. Otherwise they are
            ' worked out again here in the same way, so non-main entries always take this branch.
            If Not bUseMailDateForAllAttachments Or String.IsNullOrEmpty(sDiaryTime) Then
                If bUseFileDate Then
                    objMailObj.MailDate = objAttachmentEntry.FileDate
                    Try
                        ' Same join of display date and the last nine characters of FileDate as
                        ' above. If it throws, MailDate keeps the plain FileDate, and the time is
                        ' then taken from whichever value stuck.
                        objMailObj.MailDate = objAttachmentEntry.FileDisplayDate & Microsoft.VisualBasic.Right(objAttachmentEntry.FileDate, 9)
                    Catch ex As Exception
                    End Try

                    strCurrentAction = "ImportAsSingleDiaryEntry - Save Mail Item - process filedate - get Time"

                    objMailObj.MailTime = GetTime(objMailObj.MailDate)
                Else
                    objMailObj.MailDate = dtAssignDateTime
                    objMailObj.MailTime = GetTime(dtMailDateTime)
                End If
            Else
                objMailObj.MailDate = dtFileDate
                objMailObj.MailTime = sDiaryTime
            End If

            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Set Body"


            objMailObj.ActionCode = objAttachmentEntry.ActionCode

            'set body
            sDiaryDescription = CheckString(sDiaryDescription)
            If sDiaryDescription.Trim <> "" Then
                objMailObj.Body = sDiaryDescription
            Else
                sBody = CheckString(sBody)
                ' A body over 8000 characters is cut to its first 7900. For example, 9000
                ' characters become 7900, while exactly 8000 characters are kept whole.
                If Len(sBody) > 8000 Then
                    objMailObj.Body = sBody.Substring(0, 7900)
                Else
                    objMailObj.Body = sBody
                End If
            End If

            If bSetGenerated Then
                objMailObj.WorkProcess = "1"
            Else
                objMailObj.WorkProcess = "0"
            End If

            objAttachmentEntry = colAttachments(0)
            objMailObj.Location = ""
            objMailObj.Duration = 1

            ' Save main email file as mailitem, corresponding Diary action is specified for the event
            If nLinkedToActionID <> 0 Then

                strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Call SaveEmail Linked to Action ID"

                nDiaryID = nLinkedToActionID
                MakeEmailAction(objMailObj, nDiaryID)
            Else

                strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Call SaveEmail Not Linked to Action ID"

                ' Only a main mail file passes the post-time settings on. Any other first entry is
                ' saved with posting off and a zero time.
                If objAttachmentEntry.IsMainMailFile Then
                    nDiaryID = SaveEmail(objMailObj, Not objAttachmentEntry.IsMainMailFile, PostTime, TimeToPost)
                Else
                    nDiaryID = SaveEmail(objMailObj, Not objAttachmentEntry.IsMainMailFile, False, 0)
                End If

            End If

            ' A zero diary ID is turned into an exception so the outer Catch logs it, releases
            ' resources and returns False before any attachments are processed.
            If nDiaryID = 0 Then
                Throw New Exception("DiaryID is 0")
            End If

            ' Only a main mail file lets the mail record read the actual item. The late-bound item
            ' is used when present, otherwise the Outlook item.
            If objAttachmentEntry.IsMainMailFile Then
                If Not orItem Is Nothing Then

                    strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Process orItem"

                    objMailObj.ProcessItem(orItem, orDecryptedItem)
                Else
                    If Not ooItem Is Nothing Then

                        strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Process ooItem"

                        objMailObj.ProcessItem(ooItem)
                    End If
                End If
                bMainMailFile = True
            Else
                bMainMailFile = False
            End If


            ' The collection carries everything SaveTheCollectionThread needs, so the inline and
            ' threaded paths get exactly the same input.
            objCollect = New AttachmentCollection

            '********************************************************************************************'
            ' AttachmentCollection contains one object which will be the diary entry saved in DAV Server
            ' Call SaveTheCollection subroutine to handle adding to documents, assigning relationships
            '********************************************************************************************'

            With objCollect
                .colAttachments = colAttachments
                .mailObj = objMailObj
                .diaryID = nDiaryID
                .sMailTime = sDiaryTime
                .bUseMailDateForAllAttachments = bUseMailDateForAllAttachments
                .bHasMainMailFile = bMainMailFile
                .objMultiSelectDocFolders = objMultiSelectDocFolders
                .sHandlerCode = sHandlerCode
                ' dtFileDate is only set inside the main-mail-file check, so for other first
                ' entries this passes the default Date value.
                .dtMailDate = dtFileDate
                .sTempFolder = sTempFolder

                .bDeleteAfterProcessing = bDeleteMail
            End With

            nTotalStartTime = System.DateTime.Now.Ticks

            Dim bRunInThread As Boolean

            ' Threading decision: with ThreadedAssignments on and a non-empty entry ID, the save
            ' is threaded only when the mail is not to be deleted. With an empty entry ID it is
            ' threaded whatever bDeleteMail is. With ThreadedAssignments off it always runs
            ' inline.
            If Globals.ThreadedAssignments And Not String.IsNullOrEmpty(sEntryID) And Not bDeleteMail Then
                bRunInThread = True
            Else
                If Globals.ThreadedAssignments And String.IsNullOrEmpty(sEntryID) Then
                    bRunInThread = True
                Else
                    bRunInThread = False
                End If
            End If


            Dim objThread As System.Threading.Thread
            If bRunInThread Then
                ' The thread is created but not started here. It is queued on
                ' moListOfCollectionThreads, and the shared timer is created and started only the
                ' first time, when it is still Nothing.
                objThread = New System.Threading.Thread(Sub() SaveTheCollectionThread(objCollect))
                ' STA is required because the collection save works with COM objects that expect a
                ' single-threaded apartment.
                objThread.SetApartmentState(System.Threading.ApartmentState.STA)

                If mdtLaunchCollectionThread Is Nothing Then
                    mdtLaunchCollectionThread = New System.Windows.Forms.Timer
                    mdtLaunchCollectionThread.Interval = 100
                    mdtLaunchCollectionThread.Start()
                End If

                ' The "processing" notice appears only when the queue is empty, so a batch of
                ' threaded saves shows it once rather than once per mail.
                If moListOfCollectionThreads.Count = 0 Then
                    AddinModule.ShowUserInfo("Processing Emails", "The system is processing the Email(s) you're saving to Evlavel. You can continue working but please do not close Outlook until processing is complete.")
                End If

                moListOfCollectionThreads.Add(objThread)
            Else

                strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Call SaveTheCollection Interactively"

                ' An inline run reports failures through the shared msCollectionThreadErrors field
                ' rather than by throwing. That field is cleared before the message box, so the
                ' same error is not shown twice.
                SaveTheCollectionThread(objCollect)

                If Not String.IsNullOrEmpty(msCollectionThreadErrors) Then
                    Dim msgWithError As String = msCollectionThreadErrors & vbNewLine & vbNewLine & "If the document is still not present " &
                    "in Evlavel after restarting Evlavel you will need to assign the document again."
                    msCollectionThreadErrors = String.Empty
                    MsgBox(msgWithError, vbExclamation, "Error saving to Evlavel")
                End If

            End If
            sAction &= vbNewLine & (TimeSpan.FromTicks(System.DateTime.Now.Ticks - nTotalStartTime).TotalMilliseconds).ToString & "ms - Finished"

            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Get Userproperties"

            ' User properties are fetched only for an item with an entry ID. Reading EntryID can
            ' throw on an item being moved or sent, which the empty Catch absorbs.
            If Not ooItem Is Nothing Then
                Try
                    If Not ooItem.EntryID Is Nothing Then
                        objColl = ooItem.UserProperties
                    End If
                Catch
                End Try
            End If

            ' The property writes below happen only when the first entry is the main mail file;
            ' other entries leave the mail item untouched.
            If colAttachments(0).IsMainMailFile Then

                Dim dtDT As DataSet = Nothing

                Try

                    ' Any SAVECASECODE value other than "False", including empty, means the case
                    ' code is stored on the item. "False" instead removes an existing
                    ' CaseReference property in the Else branch.
                    If Not CheckString(DavSettings.GetDavValue("SAVECASECODE")) = "False" Then

                        ' The CaseReference user property is only added for the Outlook item path.
                        ' The late-bound item is never tagged this way.
                        If orItem Is Nothing AndAlso Not ooItem Is Nothing Then
                            Try
                                If Not ooItem.EntryID Is Nothing Then
                                    bResult = False
                                    AddUserProperty("CaseReference", colAttachments(0).CaseCode, objColl, bResult)
                                    If bResult Then Debug.DebugMessage(DebugLevel.DebugInformation, "ImportAsSingleDiaryEntry, added CaseReference Property")
                                End If
                            Catch
                            End Try
                        End If

                        If Not ooItem Is Nothing Then

                            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Get Accessor Properties"

                            Try 'will error if item is being sent or being moved or deleted
                                If Not ooItem.EntryID Is Nothing Then
                                    ' we ought to be either dealing with a proper saved email or a sent item in the sent items folder
                                    ' set via accessors instead of user properties

                                    Dim objPropertyAccessor As Outlook.PropertyAccessor = Nothing

                                    Try
                                        objPropertyAccessor = ooItem.PropertyAccessor
                                    Catch

                                    End Try

                                    ' The case code is also written as two named MAPI string
                                    ' properties through the property accessor. The accessor is
                                    ' released in Finally even when SetProperty fails.
                                    If Not objPropertyAccessor Is Nothing Then
                                        Try
                                            Try
                                                objPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", colAttachments(0).CaseCode)
                                                objPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", colAttachments(0).CaseCode)

                                            Catch
                                            End Try
                                        Finally
                                            Try
                                                Runtime.InteropServices.Marshal.ReleaseComObject(objPropertyAccessor)
                                            Catch
                                            End Try
                                            objPropertyAccessor = Nothing
                                        End Try
                                    End If

                                    Try

                                        ' The user properties collection is released before the
                                        ' body check. AddOptionalUserProps later fetches it again
                                        ' if it is needed.
                                        If Not objColl Is Nothing Then
                                            Try
                                                Runtime.InteropServices.Marshal.ReleaseComObject(objColl)
                                            Catch
                                            End Try
                                            objColl = Nothing
                                        End If

                                        strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Check ooItem Body against Saved"

                                        ' Only an unsaved item is checked. Writing user properties
                                        ' can change its body, so the bodies captured at the start
                                        ' are compared and put back before saving.
                                        If Not ooItem.Saved Then

                                            'check body is equal. Previous line (userproperty) assign has broken the body of the new email if it is formatted as html!
                                            If String.IsNullOrEmpty(sHtmlBody) Then
                                                ' original body was null, will return an exception
                                                ' check if its now populated
                                                Try
                                                    If ooItem.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                                                        sHtmlBody = ooItem.HTMLBody
                                                        Debug.DebugMessage(DebugLevel.DebugInformation, "ImportAsSingleDiaryEntry, sHTMLBody was blank")
                                                    End If

                                                Catch ex As Exception
                                                End Try
                                            End If

                                            If String.IsNullOrEmpty(sRTFBody) Then
                                                ' original body was null, will return an exception
                                                ' check if its now populated
                                                Try
                                                    If ooItem.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                                                        Debug.DebugMessage(DebugLevel.DebugInformation, "ImportAsSingleDiaryEntry, sRTFBody was blank")
                                                        bArrayRTFBody = ooItem.RTFBody
                                                        sRTFBody = System.Text.Encoding.UTF8.GetString(bArrayRTFBody)

                                                    End If

                                                Catch

                                                End Try

                                            End If

                                            ' Unlike the other formats, this read has no Try of
                                            ' its own. If it throws, the enclosing Catch skips the
                                            ' restore and the Save.
                                            If String.IsNullOrEmpty(sPlainBody) Then
                                                sPlainBody = ooItem.Body
                                                Debug.DebugMessage(DebugLevel.DebugInformation, "ImportAsSingleDiaryEntry, sPlainTextBody was blank")
                                            End If

                                            Try
                                                'first check = if the original body has a value, but the new body doesn't match that
                                                'second check = if the original RTF has a value, but the new RTF doesn't match that
                                                If Not String.IsNullOrEmpty(sHtmlBody) And ooItem.HTMLBody <> sHtmlBody Then
                                                    ooItem.HTMLBody = sHtmlBody
                                                ElseIf Not String.IsNullOrEmpty(sRTFBody) And System.Text.Encoding.UTF8.GetString(ooItem.RTFBody) <> sRTFBody Then
                                                    ooItem.RTFBody = bArrayRTFBody
                                                ElseIf Not String.IsNullOrEmpty(sPlainBody) And ooItem.Body <> sPlainBody Then
                                                    ooItem.Body = sPlainBody
                                                End If
                                            Catch
                                            End Try

                                            ' The item is saved even when no body needed
                                            ' restoring. If the restore itself throws, that
                                            ' failure is absorbed and the Save still runs.
                                            ooItem.Save()

                                        End If

                                    Catch
                                    End Try
                                End If


                            Catch
                                ' problem accessing the item, it might have been moved or deleted
                                strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - ""Item might be moved or deleted"""
                            End Try
                        End If
                    Else
                        Try
                            ' Removing the case code takes separate late-bound and Outlook interop
                            ' routes, and every COM object is released in Finally whether or not
                            ' Find or Delete throws.
                            If Not orItem Is Nothing Then
                                ' Existing code to delete cpi
                                Dim objUserProperties As Object = Nothing
                                Dim objUserProperty As Object = Nothing

                                Try
                                    Try
                                        objUserProperties = orItem.UserProperties
                                        If Not objUserProperties Is Nothing Then
                                            objUserProperty = objUserProperties.Find("CaseReference")
                                            If Not objUserProperty Is Nothing Then
                                                objUserProperty.Delete()
                                            End If
                                        End If
                                    Catch
                                    End Try
                                Finally
                                    If Not objUserProperty Is Nothing Then
                                        Try
                                            Runtime.InteropServices.Marshal.ReleaseComObject(objUserProperty)
                                        Catch
                                        End Try
                                        objUserProperty = Nothing
                                    End If
                                    If Not objUserProperties Is Nothing Then
                                        Try
                                            Runtime.InteropServices.Marshal.ReleaseComObject(objUserProperties)
                                        Catch
                                        End Try
                                        objUserProperties = Nothing
                                    End If
                                End Try

                            ElseIf Not ooItem Is Nothing Then
                                ' For the Outlook item this relies on objColl, which is only set
                                ' when the item had an entry ID, so an unsaved item keeps its
                                ' property.
                                If Not objColl Is Nothing Then
                                    Dim objUserP As Outlook.UserProperty = Nothing
                                    Try
                                        objUserP = objColl.Find("CaseReference")
                                        If Not objUserP Is Nothing Then
                                            objUserP.Delete()
                                        End If
                                    Catch
                                    Finally
                                        If Not objUserP Is Nothing Then
                                            Runtime.InteropServices.Marshal.ReleaseComObject(objUserP)
                                        End If
                                        objUserP = Nothing
                                    End Try
                                End If
                            End If
                        Catch
                            ' problem accessing the item, it might have been moved or deleted
                            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - ""Item might be moved or deleted"" 2"
                        End Try
                    End If


                Catch
                End Try

                Try
                    ' Optional user properties are added with the case code for the Outlook item
                    ' path only, and the properties collection is fetched again if it was released
                    ' earlier.
                    If orItem Is Nothing AndAlso Not ooItem Is Nothing Then
                        Try
                            If objColl Is Nothing Then
                                objColl = ooItem.UserProperties
                            End If
                            AddOptionalUserProps(objColl, CheckString(colAttachments(0).CaseCode))

                        Catch
                            ' problem accessing the item, it might have been moved or deleted
                            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - ""Item might be moved or deleted"" 3"
                        End Try
                    End If
                Catch
                End Try


                Try

                    If objEvlavel Is Nothing Then objEvlavel = DBManager.GetGalvoNixObject

                    ' The client and description are queried again here because this part runs
                    ' whether or not the assignment prompt was shown.
                    sSQL = Globals.GetSQLStatement("ClientNameAndDescription", New String() {colAttachments(0).CaseCode})
                    dtDT = objEvlavel.FillDataSetFromStatementWithoutTransaction(sSQL)
                    If Not dtDT Is Nothing AndAlso Not dtDT.Tables Is Nothing AndAlso dtDT.Tables.Count > 0 AndAlso _
                        Not dtDT.Tables(0).Rows Is Nothing AndAlso dtDT.Tables(0).Rows.Count > 0 Then
                        Dim row As DataRow = dtDT.Tables(0).Rows(0)

                        Try
                            ' Client name and case description follow the same rule as the case
                            ' code: any setting value except "False" turns the write on. Both need
                            ' an Outlook item with an entry ID.
                            If Not CheckString(DavSettings.GetDavValue("SAVECLIENTNAME")) = "False" Then
                                If orItem Is Nothing AndAlso Not ooItem Is Nothing Then
                                    Try
                                        If Not ooItem.EntryID Is Nothing Then
                                            If objColl Is Nothing Then
                                                objColl = ooItem.UserProperties
                                            End If
                                            bResult = False
                                            AddUserProperty("ClientName", CheckString(row("CLNAME").ToString.Trim), objColl, bResult)
                                            If bResult Then Debug.DebugMessage(DebugLevel.DebugInformation, "ImportAsSingleDiaryEntry, added ClientName Property")
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If

                        Catch
                            ' problem accessing the item, it might have been moved or deleted
                            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - ""Item might be moved or deleted"" 4"
                        End Try

                        Try
                            If Not CheckString(DavSettings.GetDavValue("SAVECASEDESCRIPTION")) = "False" Then
                                If orItem Is Nothing AndAlso Not ooItem Is Nothing Then
                                    Try
                                        If Not ooItem.EntryID Is Nothing Then
                                            If objColl Is Nothing Then
                                                objColl = ooItem.UserProperties
                                            End If
                                            bResult = False
                                            AddUserProperty("Case", CheckString(row("Description").ToString.Trim), objColl, bResult)
                                            If bResult Then Debug.DebugMessage(DebugLevel.DebugInformation, "ImportAsSingleDiaryEntry, added Case Description Property")
                                        End If
                                    Catch
                                        ' problem accessing the item, it might have been moved or deleted
                                        strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - ""Item might be moved or deleted"" 5"
                                    End Try
                                End If
                            End If
                        Catch
                        End Try
                    End If
                Catch ex As Exception
                Finally
                    ' The DataSet is disposed in Finally so it is freed even when a property write
                    ' or the query throws.
                    If Not dtDT Is Nothing Then
                        Try
                            dtDT.Dispose()
                        Catch
                        End Try
                        dtDT = Nothing
                    End If
                End Try
            End If

            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - Finalise"

            ' The properties collection may have been fetched again above, so it is released once
            ' more before returning.
            If Not objColl Is Nothing Then
                Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(objColl)
                Catch
                End Try
                objColl = Nothing
            End If

            DBManager.KillKHDataObject(objEvlavel)
            objEvlavel = Nothing

            ' nDiaryID cannot be zero here because zero already threw, so the setting alone
            ' decides. The diary opens on its own STA thread, started at once, so the caller is
            ' not blocked.
            If bAutoNavigateToCaseDiary AndAlso nDiaryID <> 0 Then
                Dim ObjThread2 As System.Threading.Thread

                ObjThread2 = New System.Threading.Thread(Sub() Globals.OpenFrameworkDiaryID(nDiaryID))
                ObjThread2.SetApartmentState(System.Threading.ApartmentState.STA)
                ObjThread2.Start()

            End If

            Return True
        Catch ex As Exception
            ' Every failure after the prompt ends here. The error is logged, the data object and
            ' properties collection are released, and False is returned even if a threaded save
            ' has already been queued.
            strCurrentAction = "ImportAsSingleDiaryEntry - Check existing assignments - caught error"

            Debug.DebugMessage(DebugLevel.DebugError, "Error in ImportAsSingleDiaryEntry : " & ex.Message)
            DBManager.KillKHDataObject(objEvlavel)
            objEvlavel = Nothing
            If Not objColl Is Nothing Then
                Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(objColl)
                Catch
                End Try
                objColl = Nothing
            End If

            Return False

        End Try


    End Function

End Class
End Namespace
