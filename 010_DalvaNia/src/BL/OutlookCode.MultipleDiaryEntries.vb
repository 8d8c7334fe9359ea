' Files one Outlook mail and the attachments chosen for it as diary entries, driven by the
' caller's settings and the entry list. When the list starts with the mail itself, earlier
' assignments are looked up first, and a dialog can stop the import before anything is written.
' The sender direction is then worked out once and shared by every entry. Each entry is saved and
' its document stored, and a failure is recorded without stopping the loop. Afterwards the mail is
' tagged with case details and saved, the database object and COM references are released, the new
' diary can open on its own thread, and the mail can be deleted only when no entry failed.
Imports GalvoNix
Imports ExcludedPartyDetails
Imports System.IO
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Threading
Imports System.Data.SqlClient
Imports LorroRix
Imports KHWPFMatSearch
Imports System.Runtime.InteropServices
Imports GarlaZo
Imports KHFileShare
Imports System.Reflection

Namespace BL

    Partial Friend Class OutlookCode

        ''' <summary>
        ''' Files the mail and each selected attachment as separate diary entries and stores each
        ''' document. It then optionally tags the mail, opens the new entry and deletes the mail.
        ''' Returns False on an empty list, a cancelled warning, an entry that failed to save or an
        ''' unhandled error.
        ''' </summary>
        Private Shared Function ImportAsMultipleDiaryEntries(ByRef orItem As Object, ByRef orDecryptedItem As Object, ByRef ooItem As Outlook.MailItem,
                                     ByVal objMultiSelectDocFolders As XmlDocument, ByVal colAttachments As List(Of AttachmentEntry),
                                     ByVal sEntryID As String, ByVal sFromName As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String,
                                     ByVal sSubject As String, ByVal sBody As String, ByVal dtSentOn As Date, ByVal dtMailDateTime As Date, ByVal dtAssignDateTime As Date,
                                     ByVal sHandlerCode As String, ByVal sHandlerTeam As String, ByVal bRegisterAsCompleted As Boolean, ByVal bUseFileDate As Boolean,
                                     ByVal bUseMailDateForAllAttachments As Boolean, ByVal bSetGenerated As Boolean, ByVal sDiaryDescription As String,
                                     ByVal bSentItem As Boolean, ByVal sKHSentStamp As String, ByVal sKHMessageHash As String, ByVal sKHCaseCode As String,
                                     ByVal bDeleteMail As Boolean,
                                     Optional ByVal PostTime As Boolean = False, Optional ByVal TimeToPost As Integer = 90) As Boolean

            '2013-12-02 KHLLP-1874
            'This runs on multiple Import Settings rather than relying on a single global setting that could change

            Dim oKH As GalvoNix.KHData = Nothing
            ' sDirection stays empty when neither orItem nor ooItem is supplied, and every entry
            ' is then saved with an empty direction.
            Dim sDirection As String = String.Empty
            Dim strSQL As String
            Dim sUniqueIDForMsg As String = ""
            Dim dtAttDate As DateTime
            Dim sAttTime As String = ""
            ' dtAttachDate is not changed in this method; it is only converted by GetUTCTime and
            ' handed to the lookup of existing cases.
            Dim dtAttachDate As DateTime = DateTime.MinValue
            ' iAutoNavDiaryID ends up holding the diary ID of the last main-mail entry saved in
            ' the loop. Zero means none was saved, and that suppresses the automatic opening of
            ' the diary at the end.
            Dim iAutoNavDiaryID As Integer
            iAutoNavDiaryID = 0

            Dim bAutoNav As Boolean
            Dim oUserProperties As Outlook.UserProperties = Nothing

            ' Settings are reloaded on every call, so the auto-navigate flag and the later
            ' SAVECASECODE, SAVECLIENTNAME and SAVECASEDESCRIPTION checks read current values.
            ' Only the exact text "True" turns navigation on.
            DavSettings.LoadDavSettings()
            If DavSettings.GetDavValue("AUTONAVIGATECASEDIARY") = "True" Then
                bAutoNav = True
            Else
                bAutoNav = False
            End If

            ' An empty list returns False at once, without touching the database or the mail item.
            If colAttachments.Count = 0 Then

                ImportAsMultipleDiaryEntries = False

            Else

                oKH = BL.DBManager.GetGalvoNixObject()

                ' The duplicate check and the later tagging of the mail run only when the first
                ' entry is the mail itself. A list made only of attachments skips both.
                If colAttachments(0).IsMainMailFile Then

                    Dim ocAttachment As LorroRix.AttachmentEntry = colAttachments.Item(0)

                    ' The date and time worked out here are reused for every entry when
                    ' bUseMailDateForAllAttachments is set. The date also becomes the main entry's
                    ' MailDate before its document is stored.
                    If bUseFileDate Then
                        dtAttDate = ocAttachment.FileDate
                        Try
                            ' FileDisplayDate is joined with the last nine characters of
                            ' FileDate's string form and converted back to a Date. If that text
                            ' does not convert, the value from FileDate set just above is kept.
                            dtAttDate = ocAttachment.FileDisplayDate & Right(ocAttachment.FileDate, 9)
                        Catch ex As Exception
                        End Try
                        sAttTime = GetTime(dtAttDate)
                    Else
                        ' Without file dates, the date part comes from dtAssignDateTime but the
                        ' time of day from dtMailDateTime, so the two halves can have different
                        ' sources.
                        dtAttDate = dtAssignDateTime
                        sAttTime = GetTime(dtMailDateTime)
                    End If

                    ocAttachment = Nothing

                    Dim colExistingCases As List(Of AssignedMatter) = Nothing

                    ' The database object is released before earlier assignments are looked up,
                    ' and it is created again only if a match needs the case description. orItem
                    ' is checked first, so a mail item supplied alongside it is not used for this
                    ' lookup.
                    If Not (orItem Is Nothing) Then
                        DBManager.KillKHDataObject(oKH)
                        oKH = Nothing
                        ' sUniqueIDForMsg is passed to the lookup here and later stored as the
                        ' HashCode of the main entry's document.
                        colExistingCases = ListExistingCases(orItem, orDecryptedItem, bSentItem, sUniqueIDForMsg, GetUTCTime(dtAttachDate), "0", sKHSentStamp, sKHMessageHash, sKHCaseCode)
                    ElseIf Not (ooItem Is Nothing) Then
                        DBManager.KillKHDataObject(oKH)
                        oKH = Nothing
                        colExistingCases = ListExistingCasesForMailItem(ooItem, bSentItem, sUniqueIDForMsg, GetUTCTime(dtAttachDate), "0")
                    End If

                    If Not (colExistingCases Is Nothing) AndAlso colExistingCases.Count > 0 Then
                        Dim ciAlready As New LorroRix.AlreadyAssigned(KHWPFMatSearch.Globals.CaseLabel, KHWPFMatSearch.Globals.ClientLabel, KHWPFMatSearch.Globals.AssociateLabel)

                        Dim dsGetCaseDesc As System.Data.DataSet = Nothing
                        ' The dialog is given the case code and "client / description" of the
                        ' first entry's case. If the query throws or returns no rows, both stay
                        ' empty and the dialog still opens.
                        Try
                            ciAlready.sCaseDesc = ""
                            ciAlready.sCaseCode = ""
                            If oKH Is Nothing Then
                                oKH = DBManager.GetGalvoNixObject()
                            End If
                            strSQL = GetSQLStatement("ClientNameAndDescription", {colAttachments(0).CaseCode})
                            dsGetCaseDesc = oKH.FillDataSetFromStatementWithoutTransaction(strSQL)
                            If (Not dsGetCaseDesc Is Nothing) AndAlso (Not dsGetCaseDesc.Tables Is Nothing) AndAlso (dsGetCaseDesc.Tables.Count > 0) AndAlso (Not dsGetCaseDesc.Tables(0).Rows Is Nothing) AndAlso (dsGetCaseDesc.Tables(0).Rows.Count > 0) Then
                                Dim objRow As System.Data.DataRow = dsGetCaseDesc.Tables(0).Rows(0)
                                ciAlready.sCaseCode = colAttachments(0).CaseCode
                                ' Example: CLNAME " Alpha " and Description "Lease " give "Alpha /
                                ' Lease".
                                ciAlready.sCaseDesc = objRow("CLNAME").ToString().Trim() & " / " & objRow("Description").ToString().Trim()
                            End If
                        Catch ex As Exception
                        Finally
                            If dsGetCaseDesc IsNot Nothing Then
                                Try
                                    dsGetCaseDesc.Dispose()
                                Catch ex As Exception
                                End Try
                                dsGetCaseDesc = Nothing
                            End If
                        End Try

                        ciAlready.oAssigned = colExistingCases
                        ' Reprocessing is paused only while the modal dialog is open.
                        EventHandler.PauseReprocessing = True
                        ciAlready.ShowDialog()
                        EventHandler.PauseReprocessing = False

                        ' Cancelling the dialog returns False before any entry is saved or the
                        ' mail is changed.
                        If ciAlready.Cancelled Then
                            DBManager.KillKHDataObject(oKH)
                            oKH = Nothing
                            Return False
                        End If
                    End If
                End If

                If Not (orItem Is Nothing) Then
                    ' orItem is late-bound, so its sender name and SMTP address are read at run
                    ' time; GetItemDirection derives the direction from the name and the address.
                    sDirection = GetItemDirection(orItem.SenderName, orItem.Sender.SMTPAddress)
                ElseIf Not (ooItem Is Nothing) Then
                    Try
                        Dim sFromEmail As String = String.Empty
                        ' For a mail item, the sender address is taken from the Exchange user's
                        ' primary SMTP address, then from Sender.Address, then from
                        ' SenderEmailAddress; each is tried only when the one before is empty. Any
                        ' error falls back to SenderEmailAddress alone.
                        If ooItem.Sender IsNot Nothing AndAlso ooItem.Sender.GetExchangeUser() IsNot Nothing Then
                            sFromEmail = ooItem.Sender.GetExchangeUser.PrimarySmtpAddress
                        End If
                        If String.IsNullOrEmpty(sFromEmail) AndAlso ooItem.Sender IsNot Nothing Then
                            sFromEmail = ooItem.Sender.Address
                        End If
                        If String.IsNullOrEmpty(sFromEmail) Then
                            sFromEmail = ooItem.SenderEmailAddress
                        End If
                        sDirection = GetItemDirection(ooItem.SenderName, sFromEmail)
                    Catch ex As System.Exception
                        sDirection = GetItemDirection(ooItem.SenderName, ooItem.SenderEmailAddress)
                    End Try
                End If

                ' For direction "O" with no sender name supplied, the Outlook account's address is
                ' used as FromName on every entry.
                If sDirection = "O" And String.IsNullOrEmpty(sFromName) Then
                    sFromName = RedemptionCode.g_rdOutlookEmailAddress
                End If

                ' The database object is released before the loop and is created again only for
                ' the second case lookup after it.
                DBManager.KillKHDataObject(oKH)
                oKH = Nothing

                Try
                    Dim oAttachment As AttachmentEntry
                    Dim bEntryFailed As Boolean = False

                    ' Each entry runs in its own Try. A failure is logged and the loop continues,
                    ' and the function then returns False and keeps the mail.
                    For Each oAttachment In colAttachments
                        Try
                            Dim oKHEmail As New KHEmail

                            ' Each entry carries its own case code, so the entries in one call can
                            ' go to different cases.
                            oKHEmail.CaseRef = oAttachment.CaseCode
                            ' RegisterAsCompleted and WorkProcess are stored as the strings "1"
                            ' and "0".
                            If bRegisterAsCompleted Then
                                oKHEmail.RegisterAsCompleted = "1"
                            Else
                                oKHEmail.RegisterAsCompleted = "0"
                            End If

                            oKHEmail.Handler = sHandlerCode
                            oKHEmail.HandlerTeam = sHandlerTeam
                            oKHEmail.EntryID = sEntryID
                            oKHEmail.FromName = sFromName
                            oKHEmail.ToName = sTo
                            oKHEmail.CC = sCC
                            oKHEmail.BCC = sBCC
                            ' An empty name is written back to the attachment entry as "(no
                            ' subject)". The same text then serves as the subject and the
                            ' attachment name, and as the body of an attachment that has no
                            ' description.
                            If CheckString(oAttachment.Name) = "" Then
                                oAttachment.Name = "(no subject)"
                            End If
                            oKHEmail.Subject = CheckString(oAttachment.Name)
                            oKHEmail.Direction = sDirection
                            oKHEmail.SentDate = dtSentOn

                            ' Each entry gets its own date unless the mail date applies to all and
                            ' a time was found for a main-mail first entry. Example: if
                            ' bUseMailDateForAllAttachments is True but the first entry is an
                            ' attachment, sAttTime stays empty and every entry is dated by the
                            ' branch below.
                            If bUseMailDateForAllAttachments = False Or String.IsNullOrEmpty(sAttTime) Then
                                If bUseFileDate Then
                                    oKHEmail.MailDate = oAttachment.FileDate

                                    Try
                                        oKHEmail.MailDate = oAttachment.FileDisplayDate & Right(oAttachment.FileDate, 9)
                                    Catch ex As Exception
                                    End Try

                                    oKHEmail.MailTime = GetTime(oKHEmail.MailDate)

                                Else
                                    oKHEmail.MailDate = dtAssignDateTime
                                    oKHEmail.MailTime = GetTime(dtMailDateTime)
                                End If
                            Else
                                oKHEmail.MailDate = dtAttDate
                                oKHEmail.MailTime = sAttTime
                            End If

                            oKHEmail.ActionCode = oAttachment.ActionCode

                            sDiaryDescription = CheckString(sDiaryDescription)

                            Dim bMainMailFile As Boolean = False

                            ' The main mail's body is the diary description when one is given,
                            ' otherwise the mail body. A body longer than 8000 characters is cut
                            ' to its first 7900: 9000 characters give 7900, while exactly 8000 are
                            ' kept whole.
                            If oAttachment.IsMainMailFile Then
                                bMainMailFile = True
                                sDiaryDescription = CheckString(sDiaryDescription)
                                If Not (sDiaryDescription.Trim() = "") Then
                                    oKHEmail.Body = sDiaryDescription
                                Else
                                    sBody = CheckString(sBody)
                                    If Len(sBody) > 8000 Then
                                        oKHEmail.Body = sBody.Substring(0, 7900)
                                    Else
                                        oKHEmail.Body = sBody
                                    End If
                                End If
                            Else
                                ' An attachment uses the trimmed description when one is given,
                                ' otherwise its own name, whereas the main mail keeps the
                                ' description untrimmed.
                                If Not sDiaryDescription.Trim() = "" Then
                                    oKHEmail.Body = sDiaryDescription.Trim()
                                Else
                                    oKHEmail.Body = oAttachment.Name
                                End If
                            End If

                            If bSetGenerated Then
                                oKHEmail.WorkProcess = "1"
                            Else
                                oKHEmail.WorkProcess = "0"
                            End If
                            oKHEmail.Location = ""
                            oKHEmail.Duration = 1
                            Dim iDiaryID As Integer = 0
                            ' Only the main mail entry receives the PostTime and TimeToPost
                            ' arguments. Attachment entries are saved with the second flag True
                            ' and no posting time.
                            If bMainMailFile Then
                                iDiaryID = SaveEmail(oKHEmail, False, PostTime, TimeToPost)
                                iAutoNavDiaryID = iDiaryID
                            Else
                                iDiaryID = SaveEmail(oKHEmail, True, False, 0)
                            End If

                            ' A zero ID is turned into an exception, so the per-entry handler
                            ' marks the entry failed and its document is not stored.
                            If iDiaryID = 0 Then
                                Throw New System.Exception("DiaryID is 0")
                            Else
                                oKHEmail.DocumentClass = oAttachment.ClassCode
                                oKHEmail.AttachmentType = GetExtension(oAttachment.FilePath)
                                oKHEmail.AttachmentName = oAttachment.Name
                                oKHEmail.IsMainMailFile = oAttachment.IsMainMailFile
                                ' These fields are set after SaveEmail, so they reach only the
                                ' document storage below, not the diary row already saved. The
                                ' main entry's MailDate is reset to the date worked out before the
                                ' loop.
                                If oKHEmail.IsMainMailFile Then
                                    oKHEmail.HashCode = sUniqueIDForMsg
                                    oKHEmail.MailDate = dtAttDate
                                End If

                                Dim sBodyText As String = String.Empty
                                Dim sAttachPath As String = oAttachment.FilePath
                                ' The text passed on is the mail body for the main entry or the
                                ' attachment's extracted text, and it stays empty when
                                ' HasCreateDATXML is off.
                                If HasCreateDATXML Then
                                    If oAttachment.IsMainMailFile Then sBodyText = sBody Else sBodyText = oAttachment.FileText
                                End If
                                ' SaveEmailAttachments receives the entry and sAttachPath.
                                ' TrackReference is read from the entry after this call and copied
                                ' to the attachment entry for the steps below.
                                oKHEmail.AttachmentLocation = SaveEmailAttachments(iDiaryID, oKHEmail, objMultiSelectDocFolders, sBodyText, sAttachPath)
                                oAttachment.TrackReference = oKHEmail.TrackReference
                                Dim bSavedOK As Boolean = False
                                Dim ex2save As Exception = Nothing
                                Try
                                    ' When sAttachPath still holds a path, the source file is
                                    ' copied there. A failed copy clears the path, so the clean-up
                                    ' further down does not touch it.
                                    If Not String.IsNullOrEmpty(sAttachPath) Then File.Copy(oAttachment.FilePath, sAttachPath)
                                Catch
                                    sAttachPath = String.Empty
                                End Try
                                Try
                                    ' bSavedOK and ex2save report the result of storing the file
                                    ' under its TrackReference. An exception from the call is put
                                    ' into the same two variables, so both failure routes reach
                                    ' the same message.
                                    NetworkSecurity.FileCopy(oAttachment.FilePath, oKHEmail.TrackReference, 0, bSavedOK, ex2save)
                                Catch ex0 As Exception
                                    bSavedOK = False
                                    ex2save = ex0
                                End Try
                                If bSavedOK Then
                                    ' The extra store through this handler runs only when the
                                    ' handler is active and the first store succeeded. An error
                                    ' here counts as a failed save too.
                                    Try
                                        If IManageHandler.bIManageActive Then
                                            IManageHandler.SetHandlerCode(sHandlerCode)
                                            IManageHandler.StoreFile(oAttachment.TrackReference.ToString)
                                        End If
                                    Catch ex As Exception
                                        bSavedOK = False
                                        ex2save = ex
                                    End Try
                                End If
                                ' A failed store is reported to the user, but the entry's diary
                                ' row stays and the copy at sAttachPath, if any, is kept.
                                If Not bSavedOK Then
                                    Dim sFileName As String = "(unknown file)"
                                    Try
                                        sFileName = Path.GetFileName(oAttachment.FilePath)
                                    Catch
                                    End Try
                                    If Not (ex2save Is Nothing) Then
                                        Debug.DebugMessage(2, "Error in ImportAsMultipleDiaryEntries : " & ex2save.Message)
                                        MsgBox("An error occurred while trying to save the following document to Evlavel:" & vbCrLf &
                                                sFileName & vbCrLf & vbCrLf & "Error Message: " & ex2save.Message & vbCrLf & vbCrLf &
                                                "Please check whether the document is present in Evlavel, and try again if you find it missing.",
                                                MsgBoxStyle.Exclamation, "Error saving document")
                                    Else
                                        Debug.DebugMessage(2, "Error in ImportAsMultipleDiaryEntries")
                                        MsgBox("An unknown error occurred while trying to save the following document to Evlavel:" & vbCrLf &
                                                sFileName & vbCrLf & vbCrLf &
                                                "Please check whether the document is present in Evlavel, and try again if you find it missing.",
                                                MsgBoxStyle.Exclamation, "Error saving document")
                                    End If
                                Else
                                    ' After a successful store the copy at sAttachPath is deleted,
                                    ' so a copy survives only when storing failed.
                                    Try
                                        If Not String.IsNullOrEmpty(sAttachPath) Then NetworkSecurity.DeleteFileHard(sAttachPath)
                                    Catch
                                    End Try
                                    sAttachPath = String.Empty
                                End If
                            End If
                        Catch ex As Exception
                            ' Any exception in this entry, including a zero diary ID, lands here,
                            ' and later entries are still processed.
                            bEntryFailed = True
                            Debug.DebugMessage(2, "Error in ImportAsMultipleDiaryEntries : " & ex.Message)
                        End Try
                    Next

                    ' UserProperties is fetched only for a plain MailItem. Each reference fetched
                    ' below is released at most once and then cleared.
                    If ooItem IsNot Nothing Then
                        Try
                            oUserProperties = ooItem.UserProperties
                        Catch
                        End Try
                    End If

                    If colAttachments(0).IsMainMailFile Then
                        Try
                            ' Any value other than "False", including an empty one, saves the case
                            ' code. With "False", an existing CaseReference property is removed
                            ' instead.
                            If Not CheckString(DavSettings.GetDavValue("SAVECASECODE")) = "False" Then
                                ' The user property is added only for a plain mail item. The two
                                ' named properties below are then written through PropertyAccessor
                                ' with the first entry's case code, and failures are ignored.
                                If orItem Is Nothing AndAlso ooItem IsNot Nothing Then
                                    Try
                                        AddUserProperty("CaseReference", colAttachments.Item(0).CaseCode, oUserProperties)
                                    Catch
                                    End Try
                                End If

                                If ooItem IsNot Nothing Then
                                    Dim o_propAccessor As Outlook.PropertyAccessor = Nothing
                                    Try
                                        o_propAccessor = ooItem.PropertyAccessor
                                    Catch
                                    End Try
                                    If o_propAccessor IsNot Nothing Then
                                        Try
                                            Try
                                                o_propAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", colAttachments.Item(0).CaseCode)
                                                o_propAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", colAttachments.Item(0).CaseCode)
                                            Catch
                                            End Try
                                        Finally
                                            Try
                                                Marshal.ReleaseComObject(o_propAccessor)
                                            Catch
                                            End Try
                                            o_propAccessor = Nothing
                                        End Try
                                    End If
                                    ' The UserProperties reference is released and cleared here
                                    ' before Save, and fetched again afterwards for the later
                                    ' calls in this branch.
                                    Try
                                        If oUserProperties IsNot Nothing Then
                                            Try
                                                Marshal.ReleaseComObject(oUserProperties)
                                            Catch
                                            End Try
                                        End If
                                        oUserProperties = Nothing
                                        Try
                                            ooItem.Save()
                                        Catch
                                        End Try
                                        Try
                                            oUserProperties = ooItem.UserProperties
                                        Catch
                                        End Try
                                    Catch
                                    End Try
                                End If
                            Else
                                Try
                                    ' For the late-bound orItem, the property is found and deleted
                                    ' through late binding; for a mail item, the UserProperties
                                    ' fetched earlier are used. Each COM reference taken here is
                                    ' released in its Finally.
                                    If orItem IsNot Nothing Then
                                        Dim oItemUserProps As Object = Nothing
                                        Try
                                            oItemUserProps = orItem.UserProperties
                                        Catch
                                        End Try
                                        If oItemUserProps IsNot Nothing Then
                                            Dim oItemCaseRef As Object = Nothing
                                            Try
                                                Try
                                                    oItemCaseRef = oItemUserProps.Find("CaseReference")
                                                    If oItemCaseRef IsNot Nothing Then oItemCaseRef.Delete()
                                                Catch
                                                End Try
                                            Finally
                                                If oItemCaseRef IsNot Nothing Then
                                                    Marshal.ReleaseComObject(oItemCaseRef)
                                                End If
                                                oItemCaseRef = Nothing
                                            End Try
                                            Try
                                                Marshal.ReleaseComObject(oItemUserProps)
                                            Catch
                                            End Try
                                            oItemUserProps = Nothing
                                        End If
                                    ElseIf ooItem IsNot Nothing Then
                                        If oUserProperties IsNot Nothing Then
                                            Dim oCaseUserProp As Outlook.UserProperty = Nothing
                                            Try
                                                Try
                                                    oCaseUserProp = oUserProperties.Find("CaseReference", Missing.Value)
                                                    If oCaseUserProp IsNot Nothing Then oCaseUserProp.Delete()
                                                Catch
                                                End Try
                                            Finally
                                                If oCaseUserProp IsNot Nothing Then
                                                    Marshal.ReleaseComObject(oCaseUserProp)
                                                End If
                                                oCaseUserProp = Nothing
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        Catch
                        End Try

                        Try
                            ' AddOptionalUserProps runs only for a plain mail item, whatever the
                            ' SAVECASECODE setting says.
                            If orItem Is Nothing AndAlso ooItem IsNot Nothing Then
                                Try
                                    AddOptionalUserProps(oUserProperties, CheckString(colAttachments.Item(0).CaseCode))
                                Catch
                                End Try
                            End If
                        Catch
                        End Try

                        ' The case description is fetched again because the database object was
                        ' released before the loop. Client name and case description are saved as
                        ' user properties unless their settings read "False".
                        Dim dsGetCaseDesc As System.Data.DataSet = Nothing
                        Try
                            If oKH Is Nothing Then
                                oKH = DBManager.GetGalvoNixObject()
                            End If
                            strSQL = GetSQLStatement("ClientNameAndDescription", {colAttachments.Item(0).CaseCode})
                            dsGetCaseDesc = oKH.FillDataSetFromStatementWithoutTransaction(strSQL)
                            If (Not dsGetCaseDesc Is Nothing) AndAlso (Not dsGetCaseDesc.Tables Is Nothing) AndAlso (dsGetCaseDesc.Tables.Count > 0) AndAlso (Not dsGetCaseDesc.Tables(0).Rows Is Nothing) AndAlso (dsGetCaseDesc.Tables(0).Rows.Count > 0) Then
                                Dim objRow As System.Data.DataRow = dsGetCaseDesc.Tables(0).Rows(0)
                                Try
                                    If Not CheckString(DavSettings.GetDavValue("SAVECLIENTNAME")) = "False" Then
                                        If orItem Is Nothing AndAlso ooItem IsNot Nothing Then
                                            Try
                                                AddUserProperty("ClientName", CheckString(objRow("CLNAME").ToString().Trim()), oUserProperties)
                                            Catch
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                                Try
                                    If Not CheckString(DavSettings.GetDavValue("SAVECASEDESCRIPTION")) = "False" Then
                                        If orItem Is Nothing AndAlso ooItem IsNot Nothing Then
                                            Try
                                                AddUserProperty("Case", CheckString(objRow("Description").ToString().Trim()), oUserProperties)
                                            Catch
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        Catch ex As Exception
                        Finally
                            If dsGetCaseDesc IsNot Nothing Then
                                Try
                                    dsGetCaseDesc.Dispose()
                                Catch
                                End Try
                                dsGetCaseDesc = Nothing
                            End If
                        End Try

                        ' The mail item is saved again so that the properties added after the
                        ' first save are kept; a late-bound orItem is not saved here.
                        If orItem Is Nothing AndAlso ooItem IsNot Nothing Then
                            Try
                                ooItem.Save()
                            Catch
                            End Try
                        End If
                    End If

                    ' The reference is released once here; if an error escapes before this point,
                    ' the outer Catch releases it instead.
                    If oUserProperties IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oUserProperties)
                        Catch
                        End Try
                        Try
                            oUserProperties = Nothing
                        Catch
                        End Try
                    End If

                    ' The database object is released before the diary is opened and the mail is
                    ' deleted.
                    DBManager.KillKHDataObject(oKH)
                    oKH = Nothing

                    If bAutoNav And iAutoNavDiaryID <> 0 Then
                        ' The diary opens on a new thread marked STA, as UI code running on it
                        ' needs, and the method goes on without waiting for it.
                        Dim DiaryThread As New Thread(Sub() Globals.OpenFrameworkDiaryID(iAutoNavDiaryID))
                        DiaryThread.SetApartmentState(ApartmentState.STA)
                        DiaryThread.Start()
                    End If

                    Try
                        ' When every entry was saved, a mail with an EntryID is deleted at once. A
                        ' sent item without one is marked DeleteAfterSubmit so it goes once sent.
                        ' Any other mail is left as it is.
                        If bDeleteMail AndAlso ooItem IsNot Nothing AndAlso Not bEntryFailed Then
                            If Not String.IsNullOrEmpty(ooItem.EntryID) Then
                                ooItem.Delete()
                            ElseIf bSentItem Then
                                ooItem.DeleteAfterSubmit = True
                            End If
                        End If
                    Catch
                    End Try

                    ' True means every entry was saved. A document that failed to copy has been
                    ' reported to the user and does not count as a failed entry.
                    ImportAsMultipleDiaryEntries = Not bEntryFailed

                Catch ex As Exception
                    ' Reaching here returns False even if some entries were already saved. The
                    ' database object and the UserProperties reference are released first.
                    DBManager.KillKHDataObject(oKH)
                    oKH = Nothing

                    Debug.DebugMessage(2, "Error in ImportAsMultipleDiaryEntries() :" & ex.Message)

                    If oUserProperties IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oUserProperties)
                        Catch
                        End Try
                        Try
                            oUserProperties = Nothing
                        Catch
                        End Try
                    End If

                    ImportAsMultipleDiaryEntries = False

                End Try

            End If

        End Function

    End Class

End Namespace
