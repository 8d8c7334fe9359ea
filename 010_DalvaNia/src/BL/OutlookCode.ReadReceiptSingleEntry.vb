' Saves an Outlook appointment or read receipt into the diary store as one diary entry against the
' case named on the first AttachmentEntry, and works out whether an item was sent by the current
' user. Both import functions follow the same path. They check that there is at least one
' attachment entry, then, when the first entry is the main mail file and the item is already
' linked to cases, show an AlreadyAssigned dialog the user can cancel. They then release the
' GalvoNix connection, fill a KHEmail, save it with SaveEmail and finally tag the Outlook item
' with user properties. The read-receipt version also loops over every attachment entry, saving
' and copying each file against the new diary ID. GetItemDirection supplies the "I"/"O" direction
' that the read-receipt import stores.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports CalvoTo
Imports KHCommonControls.KHCommonControls
Imports KHAzureFunctions
Imports LorroRix
Imports CustomTaskPaneWPF
Imports GalvoNix
Imports LorroRix.EUHoldData
Imports KHWPFMatSearch
Imports KHCommonControls
Imports KHAzureAuthentication
Imports GarlaZo
Imports KHFileShare
Imports System.Security.AccessControl
Imports System.Drawing

Namespace BL
Partial Class OutlookCode

    ' If an email contains several appointments and reoccurring appointments, then you can use the assign button to
    ' import a single appointment. This function assigns this appointment and will cope with reoccurring items and will save
    ' any attachments with the appointment rather that assign any attachment in there own right. This mimics the current behavoiur
    ' of the assign function which will save the following appointment and any attachments as single entity.
    Private Shared Function ImportAppointmentAsSingleDiaryEntry(ByVal oItem As Microsoft.Office.Interop.Outlook.AppointmentItem _
                                                               , ByVal colAttachments As List(Of LorroRix.AttachmentEntry) _
                                                               , ByVal sEntryID As String, ByVal sFromName As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String, ByVal sSubject As String, ByVal sBody As String _
                                                               , ByVal dtSentOn As Date, ByVal dtMailDateTime As Date, ByVal dtAssignDateTime As Date _
                                                               , ByVal sHandlerCode As String, ByVal sHandlerTeam As String, ByVal bRegisterAsCompleted As Boolean _
                                                               , ByVal bUseFileDate As Boolean _
                                                               , ByVal bSetGenerated As Boolean, ByVal sDiaryDescription As String, ByVal sAppointmentActionType As String) As Boolean

        ' Settings are loaded first because SAVECASECODE is read from DavSettings near the end of
        ' the import.
        DavSettings.LoadDavSettings()

        ' Appointments are always stored as incoming; unlike the read-receipt import, no sender
        ' lookup is done here.
        Dim sDirection = "I"

        ' verify files attached
        If colAttachments.Count = 0 Then
            ' An empty list ends the import before any connection is opened or any dialog is
            ' shown.
            Return False ' Failure to save (no files to save)
        End If

        Dim sSQLStatement As String
        ' This connection is used only for the client-name lookup below; it is released before
        ' SaveEmail runs.
        Dim oKH As GalvoNix.KHData = DBManager.GetGalvoNixObject()

        ' check if items assigned to another client
        Dim oAttachmentEntry As LorroRix.AttachmentEntry
        Dim oMatters As List(Of LorroRix.AssignedMatter) = Nothing
        ' The already-assigned check only runs when the first entry is the main mail file, so
        ' imports made only of loose attachments skip the dialog.
        If colAttachments(0).IsMainMailFile Then
            oMatters = ListExistingCasesForAppointment(oItem)
            If oMatters.Count > 0 Then
                ' The dialog is shown only when ListExistingCasesForAppointment finds at least one
                ' matter already linked to this appointment.
                Dim oWin As New AlreadyAssigned(KHWPFMatSearch.Globals.CaseLabel, KHWPFMatSearch.Globals.ClientLabel, KHWPFMatSearch.Globals.AssociateLabel)
                Dim oDS As DataSet = Nothing
                Try
                    ' Case code and description start blank so the dialog still opens with empty
                    ' values if the lookup below fails or returns no rows.
                    oWin.sCaseCode = ""
                    oWin.sCaseDesc = ""
                    ' The first attachment's case code fills the ClientNameAndDescription
                    ' statement; only the first row returned is read, and any lookup error is
                    ' swallowed.
                    sSQLStatement = Globals.GetSQLStatement("ClientNameAndDescription", New String() {colAttachments(0).CaseCode})
                    oDS = oKH.FillDataSetFromStatementWithoutTransaction(sSQLStatement)

                    If Not oDS Is Nothing Then
                        If Not oDS.Tables Is Nothing Then
                            If oDS.Tables.Count > 0 Then
                                If Not oDS.Tables(0).Rows Is Nothing Then
                                    If oDS.Tables(0).Rows.Count > 0 Then
                                        Dim oDR As DataRow = oDS.Tables(0).Rows(0)
                                        oWin.sCaseCode = colAttachments(0).CaseCode
                                        ' The description is shown as "client name / case
                                        ' description", each part trimmed.
                                        oWin.sCaseDesc = oDR.Item("CLNAME").ToString.Trim & " / " & oDR.Item("Description").ToString.Trim
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                Finally
                    If Not oDS Is Nothing Then
                        Try
                            oDS.Dispose()
                        Catch ex As Exception
                        End Try
                        oDS = Nothing
                    End If
                End Try
                oWin.oAssigned = oMatters
                ' Reprocessing is paused while the modal dialog is open and resumed as soon as it
                ' closes.
                EventHandler.PauseReprocessing = True
                oWin.ShowDialog()
                EventHandler.PauseReprocessing = False
                ' Cancelling the dialog releases the connection and returns False, so nothing is
                ' saved.
                If oWin.Cancelled Then
                    DBManager.KillKHDataObject(oKH)
                    oKH = Nothing
                    Return False
                End If
            End If
        End If

        ' free up Evlavel connection for COM-DLL operations
        DBManager.KillKHDataObject(oKH)
        ' From here on oKH is Nothing until it is reopened for the cross-reference insert.
        oKH = Nothing

        Try
            ' Only the first attachment entry supplies the case, action code and file date; the
            ' other entries are not read by this function.
            oAttachmentEntry = colAttachments(0)

            Dim NewDiaryEntry As New KHEmail
            NewDiaryEntry.AppointmentActionType = sAppointmentActionType
            NewDiaryEntry.AppointmentHandler = sHandlerCode
            NewDiaryEntry.CaseRef = oAttachmentEntry.CaseCode
            ' The KHEmail flags are strings, so Boolean options are stored as "1" or "0".
            If bRegisterAsCompleted = True Then
                NewDiaryEntry.RegisterAsCompleted = "1"
            Else
                NewDiaryEntry.RegisterAsCompleted = "0"
            End If
            NewDiaryEntry.Handler = sHandlerCode
            NewDiaryEntry.HandlerTeam = sHandlerTeam
            NewDiaryEntry.EntryID = sEntryID
            NewDiaryEntry.FromName = sFromName
            NewDiaryEntry.ToName = sTo
            NewDiaryEntry.CC = sCC
            NewDiaryEntry.BCC = sBCC
            NewDiaryEntry.Subject = sSubject
            NewDiaryEntry.Direction = sDirection
            NewDiaryEntry.SentDate = dtSentOn

            ' With bUseFileDate the mail date and time both come from the first entry's FileDate.
            ' Otherwise the date is the assign date but the time is taken from dtMailDateTime, so
            ' the two can come from different values.
            If bUseFileDate Then
                NewDiaryEntry.MailDate = CType(oAttachmentEntry.FileDate, Date)
                NewDiaryEntry.MailTime = GetTime(NewDiaryEntry.MailDate)
            Else
                NewDiaryEntry.MailDate = dtAssignDateTime
                NewDiaryEntry.MailTime = GetTime(dtMailDateTime)
            End If

            NewDiaryEntry.ActionCode = oAttachmentEntry.ActionCode
            ' A non-blank diary description wins over the mail body. A body longer than 8000
            ' characters is cut to its first 7900 (for example, 8001 characters become 7900),
            ' while exactly 8000 is kept whole.
            sDiaryDescription = CheckString(sDiaryDescription)
            If sDiaryDescription.Trim <> "" Then
                NewDiaryEntry.Body = sDiaryDescription
            Else
                sBody = CheckString(sBody)
                If Len(sBody) > 8000 Then
                    NewDiaryEntry.Body = sBody.Substring(0, 7900)
                Else
                    NewDiaryEntry.Body = sBody
                End If
            End If
            If bSetGenerated = True Then
                NewDiaryEntry.WorkProcess = "1" 'True
            Else
                NewDiaryEntry.WorkProcess = "0" 'False
            End If

            oAttachmentEntry = colAttachments(0)

            NewDiaryEntry.Location = oItem.Location
            ' Duration is the whole number of minutes between start and end; for example, 09:00 to
            ' 10:30 gives 90.
            NewDiaryEntry.Duration = DateDiff(DateInterval.Minute, oItem.Start, oItem.End)

            ' Save the email to Evlavel
            Dim lDiaryID As Integer
            ' The second argument is True when the first entry is not the main mail file. A
            ' returned diary ID of 0 is treated as failure and sent to the outer catch, which
            ' returns False.
            lDiaryID = SaveEmail(NewDiaryEntry, (Not (oAttachmentEntry.IsMainMailFile)), False, 0)

            If lDiaryID = 0 Then
                Throw New Exception("DiaryID is 0")
            End If
            ' add UserProperty to keep track whether this appointment has been saved before
            ' this is to we know whether to update or insert appointment when stored from a different Outlook client
            Dim oUP As Outlook.UserProperties = Nothing
            Try
                ' If the item's UserProperties cannot be read, the KHEntryID tag and the later
                ' case properties are skipped, but the cross-reference is still inserted.
                oUP = oItem.UserProperties
            Catch ex As Exception
                ' do nothing
            End Try
            If Not oUP Is Nothing Then
                ' The same GetAppointmentKHEntryID value is written to the item and used as the
                ' key of the cross-reference row, so both refer to one identifier.
                AddUserProperty("KHEntryID", GetAppointmentKHEntryID(oItem), oUP)
            End If

            ' insert appointment xref
            ' reopen Evlavel connection for insert statement
            If oKH Is Nothing Then
                ' The connection released before SaveEmail is reopened only for the CreateApptXRef
                ' insert, which links the appointment ID to the new diary ID.
                oKH = DBManager.GetGalvoNixObject()
            End If
            sSQLStatement = Globals.GetSQLStatement("CreateApptXRef", {GetAppointmentKHEntryID(oItem), lDiaryID.ToString})
            oKH.ExecuteStatement(sSQLStatement, True)

            If Not (oUP Is Nothing) Then
                Try
                    Try
                        If colAttachments(0).IsMainMailFile Then
                            ' CaseReference is written unless the SAVECASECODE setting is exactly
                            ' "False". Like the optional properties, it is only added when the
                            ' first entry is the main mail file.
                            If CheckString(DavSettings.GetDavValue("SAVECASECODE")) <> "False" Then
                                AddUserProperty("CaseReference", colAttachments(0).CaseCode, oUP)
                            End If

                            ' add optional user props
                            Try
                                ' Failures while adding optional properties are ignored, so they
                                ' never undo an entry that has already been saved.
                                AddOptionalUserProps(oUP, CheckString(colAttachments(0).CaseCode))
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                Finally
                    Try
                        ' The UserProperties COM reference is released in the Finally block
                        ' whether or not the property writes succeeded.
                        Marshal.ReleaseComObject(oUP)
                    Catch ex As Exception
                    End Try
                    oUP = Nothing
                End Try
            End If

            ' By this point the diary entry and the cross-reference have both been written, so the
            ' function reports success.
            DBManager.KillKHDataObject(oKH)
            oKH = Nothing

            Return True ' Need to return a value regardless of success or failure!
        Catch ex As Exception
            ' Any failure after the dialog, including a zero diary ID or a failed cross-reference
            ' insert, is logged; the connection is then released and the function returns False.
            Debug.DebugMessage(Debug.DebugType.Err, "Error in ImportAppointmentAsSingleDiaryEntry : " & ex.Message)
            DBManager.KillKHDataObject(oKH)
            oKH = Nothing
            Return False
        End Try
    End Function

    ' Added import read receipts
    Private Shared Function ImportReadReceiptAsSingleDiaryEntry(ByRef oItem As Microsoft.Office.Interop.Outlook.ReportItem, ByVal colAttachments As List(Of AttachmentEntry) _
                                                               , ByVal sEntryID As String _
                                                               , ByVal sFromName As String, ByVal sTo As String, ByVal sCC As String, ByVal sBCC As String _
                                                               , ByVal sSubject As String, ByVal sBody As String _
                                                               , ByVal dtSentOn As Date, ByVal dtMailDateTime As Date, ByVal dtAssignDateTime As Date _
                                                               , ByVal sHandlerCode As String, ByVal sHandlerTeam As String, ByVal bRegisterAsCompleted As Boolean _
                                                               , ByVal bUseFileDate As Boolean, ByVal bUseMailDateForAllAttachments As Boolean _
                                                               , ByVal bSetGenerated As Boolean, ByVal sDiaryDescription As String) As Boolean

        ' Imports a read receipt (ReportItem) as one diary entry and then saves every attachment
        ' entry against that entry's ID. dtMessageDate and sMessageTime are only set when the
        ' first entry is the main mail file; they stay empty otherwise, which makes the
        ' per-attachment date logic fall back to each file's own date.
        Dim dtMessageDate As Date

        Dim sMessageTime As String = ""

        Dim sDirection As String = ""

        Dim sExistingCases As String = ""

        ' The existing-case lookup at the check below does not read this value: it clears the
        ' date and takes the sent date from the item itself.
        Dim dtSentOnDate As Date = Date.MinValue

        Dim sStoreID As String = ""

        Dim sSQLStatement As String

        ' DavSettings must be loaded before SAVECASECODE is read near the end.
        DavSettings.LoadDavSettings()

        ' Evlavel data store connection changes
        Dim oKH As GalvoNix.KHData

        Try
            ' If the parent's StoreID cannot be read, it stays empty and the message lookup below
            ' runs without a store ID.
            sStoreID = oItem.Parent.StoreID
        Catch ex As Exception
        End Try

        Dim oSender As Object
        If sStoreID = "" Then
            oSender = RedemptionCode.g_rdSession.GetMessageFromID(oItem.EntryID)
        Else
            oSender = RedemptionCode.g_rdSession.GetMessageFromID(oItem.EntryID, sStoreID)
        End If
        ' Direction comes from the sender name and address of the message opened through
        ' g_rdSession, not from the ReportItem itself.
        sDirection = GetItemDirection(oSender.SenderName, oSender.SenderEmailAddress)
        oSender = Nothing
        ' For an outgoing receipt with no sender name supplied, the account address from
        ' RedemptionCode is stored as the sender.
        If (sDirection = "O") And (String.IsNullOrEmpty(sFromName)) Then
            sFromName = RedemptionCode.g_rdOutlookEmailAddress
        End If

        Dim oAttachmentEntry As LorroRix.AttachmentEntry
        ' check if items assigned to another client
        Dim oMatters As List(Of LorroRix.AssignedMatter)

        ' verify files attached
        If colAttachments.Count = 0 Then
            ' An empty attachment list returns False before any connection is opened.
            Return False ' Failure to save (no files to save)
        End If
        ' This connection is opened only for the client-name lookup that feeds the AlreadyAssigned
        ' dialog.
        oKH = DBManager.GetGalvoNixObject()
        If colAttachments(0).IsMainMailFile Then

            oAttachmentEntry = colAttachments(0)
            ' The message date and time are worked out up front so they can later be used for
            ' every attachment when bUseMailDateForAllAttachments is set.
            If bUseFileDate Then
                dtMessageDate = CType(oAttachmentEntry.FileDate, Date)
                Try
                    ' This tries a finer date by appending the last nine characters of FileDate to
                    ' FileDisplayDate and parsing the result. If parsing fails, the plain FileDate
                    ' value set just above is kept.
                    dtMessageDate = CType(oAttachmentEntry.FileDisplayDate & Right(oAttachmentEntry.FileDate, 9), Date)
                Catch ex As Exception

                End Try
                sMessageTime = GetTime(dtMessageDate)
            Else
                dtMessageDate = dtAssignDateTime
                sMessageTime = GetTime(dtMailDateTime)
            End If
            ' The entry reference is cleared here; it is set again from colAttachments(0) inside
            ' the save block.
            oAttachmentEntry = Nothing
            oMatters = ListExistingCasesGeneric(oItem, False, sExistingCases, Globals.GetUTCTime(dtSentOnDate))


            ' The dialog only opens when the item already has linked matters. It behaves as in the
            ' appointment import: cancelling it releases the connection and returns False.
            If oMatters.Count > 0 Then
                Dim oWin As New AlreadyAssigned(KHWPFMatSearch.Globals.CaseLabel, KHWPFMatSearch.Globals.ClientLabel, KHWPFMatSearch.Globals.AssociateLabel)
                Dim oDS As DataSet = Nothing
                Try
                    oWin.sCaseCode = ""
                    oWin.sCaseDesc = ""
                    sSQLStatement = Globals.GetSQLStatement("ClientNameAndDescription", New String() {colAttachments(0).CaseCode})
                    oDS = oKH.FillDataSetFromStatementWithoutTransaction(sSQLStatement)

                    If Not oDS Is Nothing Then
                        If Not oDS.Tables Is Nothing Then
                            If oDS.Tables.Count > 0 Then
                                If Not oDS.Tables(0).Rows Is Nothing Then
                                    If oDS.Tables(0).Rows.Count > 0 Then
                                        Dim oDR As DataRow = oDS.Tables(0).Rows(0)
                                        oWin.sCaseCode = colAttachments(0).CaseCode
                                        oWin.sCaseDesc = oDR.Item("CLNAME").ToString.Trim & " / " & oDR.Item("Description").ToString.Trim
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                Finally
                    If Not oDS Is Nothing Then
                        Try
                            oDS.Dispose()
                        Catch ex As Exception
                        End Try
                        oDS = Nothing
                    End If
                End Try
                oWin.oAssigned = oMatters
                ' Reprocessing is paused only while the modal dialog is open.
                EventHandler.PauseReprocessing = True
                oWin.ShowDialog()
                EventHandler.PauseReprocessing = False
                If oWin.Cancelled Then
                    DBManager.KillKHDataObject(oKH)
                    oKH = Nothing
                    Return False
                End If
            End If
        End If

        ' free up Evlavel connection for COM-DLL operations
        DBManager.KillKHDataObject(oKH)
        ' The connection stays released for the rest of the function.
        oKH = Nothing

        Try
            oAttachmentEntry = colAttachments(0)

            Dim NewDiaryEntry As New KHEmail

            ' The diary entry takes its case and action code from the first attachment entry.
            NewDiaryEntry.CaseRef = oAttachmentEntry.CaseCode
            If bRegisterAsCompleted = True Then
                NewDiaryEntry.RegisterAsCompleted = "1"
            Else
                NewDiaryEntry.RegisterAsCompleted = "0"
            End If
            NewDiaryEntry.Handler = sHandlerCode
            NewDiaryEntry.HandlerTeam = sHandlerTeam
            NewDiaryEntry.EntryID = sEntryID
            NewDiaryEntry.FromName = sFromName
            NewDiaryEntry.ToName = sTo
            NewDiaryEntry.CC = sCC
            NewDiaryEntry.BCC = sBCC
            ' The subject is the first attachment entry's name, not the sSubject argument.
            NewDiaryEntry.Subject = CheckString(oAttachmentEntry.Name)
            NewDiaryEntry.Direction = sDirection
            NewDiaryEntry.SentDate = dtSentOn


            ' The precomputed message date is used only when bUseMailDateForAllAttachments is set
            ' and sMessageTime was filled, which needs the first entry to be the main mail file.
            ' Otherwise the first entry's file date or the assign date is used.
            If bUseMailDateForAllAttachments = False Or String.IsNullOrEmpty(sMessageTime) Then


                If bUseFileDate Then
                    NewDiaryEntry.MailDate = CType(oAttachmentEntry.FileDate, Date)
                    Try
                        ' This uses the same display-date plus last-nine-characters parse as
                        ' above, keeping FileDate if parsing fails.
                        NewDiaryEntry.MailDate = CType(oAttachmentEntry.FileDisplayDate & Right(oAttachmentEntry.FileDate, 9), Date)
                    Catch ex As Exception

                    End Try
                    NewDiaryEntry.MailTime = GetTime(NewDiaryEntry.MailDate)
                Else
                    NewDiaryEntry.MailDate = dtAssignDateTime
                    NewDiaryEntry.MailTime = GetTime(dtMailDateTime)
                End If
            Else
                ' need to assign date to dtMessageDate & sMessageTime
                ' otherwise it will remember from previous assignment

                NewDiaryEntry.MailDate = dtMessageDate
                NewDiaryEntry.MailTime = sMessageTime
            End If

            NewDiaryEntry.ActionCode = oAttachmentEntry.ActionCode
            sDiaryDescription = CheckString(sDiaryDescription)
            If sDiaryDescription.Trim <> "" Then
                NewDiaryEntry.Body = sDiaryDescription
            Else
                sBody = CheckString(sBody)
                ' A blank description falls back to the body, which is cut to 7900 characters once
                ' it passes 8000.
                If Len(sBody) > 8000 Then
                    NewDiaryEntry.Body = sBody.Substring(0, 7900)
                Else
                    NewDiaryEntry.Body = sBody
                End If
            End If
            If bSetGenerated = True Then
                NewDiaryEntry.WorkProcess = "1" 'True
            Else
                NewDiaryEntry.WorkProcess = "0" 'False
            End If

            oAttachmentEntry = colAttachments(0)

            NewDiaryEntry.Location = ""
            ' A read receipt has no location or time span, so fixed values are stored.
            NewDiaryEntry.Duration = 1

            ' Save the email to Evlavel
            Dim lDiaryID As Integer
            ' A diary ID of 0 is thrown as an error, so no attachments are saved and the function
            ' returns False.
            lDiaryID = SaveEmail(NewDiaryEntry, (Not (oAttachmentEntry.IsMainMailFile)), False, 0)

            If lDiaryID = 0 Then
                Throw New Exception("DiaryID is 0")
            End If


            ' The single NewDiaryEntry object is reused for every attachment, so each field read
            ' per file has to be set again on every pass.
            For Each oAttachmentEntry In colAttachments

                ' allow for mixed diary entries
                ' new DMS code
                NewDiaryEntry.DocumentClass = oAttachmentEntry.ClassCode
                ' The document class and the file extension come from each entry, so one diary
                ' entry can hold mixed document types.
                NewDiaryEntry.AttachmentType = GetExtension(oAttachmentEntry.FilePath)

                ' Tracker 1673
                ' Save Attachment
                NewDiaryEntry.AttachmentName = CheckString(oAttachmentEntry.Name)


                ' Each file gets its own ActualFileDate unless the same date is to be applied to
                ' all attachments and a message time was worked out earlier.
                If bUseMailDateForAllAttachments = False Or String.IsNullOrEmpty(sMessageTime) Then


                    NewDiaryEntry.MailDate = oAttachmentEntry.ActualFileDate
                Else
                    ' need to assign date to dtMessageDate & sMessageTime
                    ' otherwise these will be remembered from previous assignment
                    NewDiaryEntry.MailDate = dtMessageDate
                End If

                ' An empty attachment name is stored as "(no name)".
                If NewDiaryEntry.AttachmentName = "" Then
                    NewDiaryEntry.AttachmentName = "(no name)"
                End If
                ' Every attachment, including the main mail file, is saved as a non-main file
                ' against the diary ID already created.
                NewDiaryEntry.IsMainMailFile = False

                Dim sFileText As String = String.Empty
                Dim sTrackFilePath = oAttachmentEntry.FilePath

                ' File text is only passed when HasCreateDATXML is set. The main mail file uses
                ' the mail body; other entries use their own FileText.
                If HasCreateDATXML Then
                    If oAttachmentEntry.IsMainMailFile Then
                        sFileText = sBody
                    Else
                        sFileText = oAttachmentEntry.FileText
                    End If
                End If

                ' The diary ID, the reused entry and the tracking path are passed together; the
                ' TrackReference read on the next line is copied back onto the attachment entry.
                NewDiaryEntry.AttachmentLocation = SaveEmailAttachments(lDiaryID, NewDiaryEntry, Nothing, sFileText, sTrackFilePath)

                oAttachmentEntry.TrackReference = NewDiaryEntry.TrackReference

                Dim bCopied As Boolean = False
                Dim oEx As Exception = Nothing
                Try
                    ' The file is copied to sTrackFilePath only when that path is non-empty. If
                    ' the copy fails, the path is cleared so the cleanup after a successful save
                    ' skips it.
                    If String.IsNullOrEmpty(sTrackFilePath) = False Then
                        File.Copy(oAttachmentEntry.FilePath, sTrackFilePath)
                    End If
                Catch ex As Exception
                    sTrackFilePath = String.Empty
                End Try

                ' Remove original attachment if successfully saved to Evlavel
                Try
                    ' The file is copied to the entry's TrackReference, and bCopied and oEx are
                    ' then read as the outcome. An exception here counts as a failed copy.
                    NetworkSecurity.FileCopy(oAttachmentEntry.FilePath, NewDiaryEntry.TrackReference, Nothing, bCopied, oEx)

                Catch ex As Exception
                    bCopied = False
                    oEx = ex
                End Try
                If bCopied Then
                    Try
                        ' After a successful copy the file is also stored through IManageHandler
                        ' when it is active; a failure there turns the result into a failed save.
                        If IManageHandler.bIManageActive Then
                            IManageHandler.SetHandlerCode(sHandlerCode)

                            IManageHandler.StoreFile(oAttachmentEntry.TrackReference.ToString)
                        End If
                    Catch ex As Exception
                        bCopied = False
                        oEx = ex
                    End Try

                End If

                ' A failed save does not stop the loop; the user gets a message naming the file,
                ' and the remaining attachments are still processed.
                If bCopied = False Then
                    Dim strFileName As String = "(unknown file)"

                    Try
                        strFileName = Path.GetFileName(oAttachmentEntry.FilePath)
                    Catch ex As Exception
                        ' do nothing
                    End Try

                    ' When an exception was captured, its message is included in the log and in
                    ' the dialog; otherwise a generic unknown-error text is shown.
                    If Not oEx Is Nothing Then
                        Debug.DebugMessage(Debug.DebugType.Err, "Error in ImportAsMultipleDiaryEntries : " & oEx.Message)
                        MsgBox("An error occurred while trying to save the following document to Evlavel:" & vbCrLf & _
                               strFileName & vbCrLf & vbCrLf & _
                               "Error Message: " & oEx.Message & vbCrLf & vbCrLf & _
                               "Please check whether the document is present in Evlavel, and try again if you find it missing.", MsgBoxStyle.Exclamation, "Error saving document")
                    Else
                        Debug.DebugMessage(Debug.DebugType.Err, "Error in ImportAsMultipleDiaryEntries")

                        MsgBox("An unknown error occurred while trying to save the following document to Evlavel:" & vbCrLf & _
                               strFileName & vbCrLf & vbCrLf & _
                               "Please check whether the document is present in Evlavel, and try again if you find it missing.", MsgBoxStyle.Exclamation, "Error saving document")
                    End If
                Else
                    Try
                        ' On success, the copy at sTrackFilePath is deleted if one was made, and
                        ' any delete error is ignored.
                        If Not String.IsNullOrEmpty(sTrackFilePath) Then
                            NetworkSecurity.DeleteFileHard(sTrackFilePath)

                        End If
                    Catch ex As Exception
                    End Try
                    sTrackFilePath = String.Empty
                End If
            Next

            ' add UserProperty to keep track whether this appointment has been saved before
            ' this is to we know whether to update or insert appointment when stored from a different Outlook client
            Dim oUP As Outlook.UserProperties = Nothing
            Try
                ' UserProperties may be unreadable, in which case no case properties are added.
                oUP = oItem.UserProperties
            Catch ex As Exception
                ' do nothing
            End Try

            If Not (oUP Is Nothing) Then
                Try
                    Try
                        ' Case properties are added only when the first entry is the main mail
                        ' file. CaseReference also needs SAVECASECODE not to be "False".
                        If colAttachments(0).IsMainMailFile Then
                            If CheckString(DavSettings.GetDavValue("SAVECASECODE")) <> "False" Then
                                AddUserProperty("CaseReference", colAttachments(0).CaseCode, oUP)
                            End If

                            ' add optional user props
                            Try
                                AddOptionalUserProps(oUP, CheckString(colAttachments(0).CaseCode))
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                Finally
                    Try
                        ' The COM reference is released even when adding properties failed.
                        Marshal.ReleaseComObject(oUP)
                    Catch ex As Exception
                    End Try
                    oUP = Nothing
                End Try
            End If

            ' The function returns True once the diary entry exists, even if some attachment saves
            ' failed and were reported to the user.
            DBManager.KillKHDataObject(oKH)
            oKH = Nothing
            Return True
        Catch ex As Exception
            ' Errors from building or saving the entry are logged and turned into a False result.
            Debug.DebugMessage(Debug.DebugType.Err, "Error in ImportReadReceiptAsSingleDiaryEntry : " & ex.Message)
            DBManager.KillKHDataObject(oKH)
            oKH = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns "O" whenever the sender cannot be told apart from the user: missing data, a matching
    ''' name, or a matching mailbox token. It returns "I" only when the sender's token differs from
    ''' the user's.
    ''' </summary>
    Public Shared Function GetItemDirection(ByVal sSenderName As String, ByVal sSenderAddress As String) As String
        'This will return O or I
        If (sSenderName Is Nothing) OrElse (String.IsNullOrEmpty(sSenderName) OrElse (olUsername Is Nothing)) OrElse (String.IsNullOrEmpty(olUsername)) Then
            ' A missing sender name or a missing olUsername counts as outgoing.
            Return "O"
        Else
            ' The name comparison ignores case, so "Smith" and "SMITH" match.
            If sSenderName.ToLower = olUsername.ToLower Then
                Return "O"
            Else
                Dim sSenderMailBox As String
                ' A missing or empty sender address also counts as outgoing.
                If sSenderAddress Is Nothing Then
                    Return "O"
                Else
                    If String.IsNullOrEmpty(sSenderAddress) Then
                        Return "O"
                    End If
                End If
                ' compare mailbox or domain and not whole email address 
                If sSenderAddress.IndexOf("@") > -1 Then
                    sSenderMailBox = sSenderAddress.Substring(sSenderAddress.IndexOf("@") + 1)
                    If sSenderMailBox.IndexOf(".") > -1 Then
                        sSenderMailBox = sSenderMailBox.Substring(0, sSenderMailBox.IndexOf("."))
                    End If
                    ' make sure comparison works for all mail accounts
                    sSenderMailBox = sSenderMailBox.ToLower
                Else
                    sSenderMailBox = sSenderAddress.ToLower()
                    ' An address with no "@" and no "/o=" gives an empty token.
                    If sSenderMailBox.IndexOf("/o=") < 0 Then
                        sSenderMailBox = ""
                    Else
                        ' For an address containing "/o=", the token is the text after "/o=" up to
                        ' the next "/"; for example, "/o=Org/ou=x" gives "org".
                        sSenderMailBox = sSenderMailBox.Substring(sSenderMailBox.IndexOf("/o=") + 3)
                        If sSenderMailBox.IndexOf("/") > -1 Then
                            sSenderMailBox = sSenderMailBox.Substring(0, sSenderMailBox.IndexOf("/"))
                        End If
                    End If
                End If

                ' Without a MAPI namespace, current user or user address, nothing can be compared,
                ' so the item is treated as outgoing.
                If MAPINamespace Is Nothing Then
                    Return "O"
                End If
                If MAPINamespace.CurrentUser Is Nothing Then
                    Return "O"
                End If
                ' Try to determine address of user's mailbox
                If MAPINamespace.CurrentUser.Address Is Nothing Then
                    ' If all else fails, then no point in pursuing this further, just return 'O'
                    Return "O"
                Else
                    If String.IsNullOrEmpty(MAPINamespace.CurrentUser.Address) Then
                        ' If all else fails, then no point in pursuing this further, just return 'O'
                        Return "O"
                    End If
                End If
                ' sSenderAddress is reused here to hold the current user's address, since the
                ' sender token is already stored.
                sSenderAddress = MAPINamespace.CurrentUser.Address

                ' If the mailbox address is not an email address, use the user's own email address when it is valid.

                If sSenderAddress.IndexOf("@") < 0 Then
                    ' When the user's mailbox address has no "@", MyOwnEmailAddress is tried. Its
                    ' result replaces the address only if it contains "@", and any error leaves
                    ' the mailbox address in place.
                    Dim sEmailAddress As String = String.Empty
                    Try
                        sEmailAddress = MyOwnEmailAddress()
                    Catch ex As Exception
                        ' do nothing
                    End Try
                    If sEmailAddress.IndexOf("@") > -1 Then
                        sSenderAddress = sEmailAddress
                    End If
                End If

                ' compare mailbox or domain and not whole email address 
                Dim sUserMailBox As String
                ' The user's token is reduced with the same rules as the sender's, so like forms
                ' are compared.
                If sSenderAddress.IndexOf("@") > -1 Then
                    sUserMailBox = sSenderAddress.Substring(sSenderAddress.IndexOf("@") + 1)
                    If sUserMailBox.IndexOf(".") > -1 Then
                        sUserMailBox = sUserMailBox.Substring(0, sUserMailBox.IndexOf("."))
                    End If
                    ' make sure comparison works for all mail accounts
                    sUserMailBox = sUserMailBox.ToLower
                Else
                    sUserMailBox = sSenderAddress.ToLower()
                    If sUserMailBox.IndexOf("/o=") < 0 Then
                        sUserMailBox = ""
                    Else
                        sUserMailBox = sUserMailBox.Substring(sUserMailBox.IndexOf("/o=") + 3)
                        If sUserMailBox.IndexOf("/") > -1 Then
                            sUserMailBox = sUserMailBox.Substring(0, sUserMailBox.IndexOf("/"))
                        End If
                    End If
                End If

                ' Two empty tokens compare equal, so when neither address yields a token the
                ' result is "O".
                If sSenderMailBox = sUserMailBox Then
                    Return "O"
                Else
                    Return "I"
                End If
            End If
        End If
    End Function

End Class
End Namespace
