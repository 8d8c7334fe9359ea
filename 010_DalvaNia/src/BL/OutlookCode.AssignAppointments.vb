' Assigns a list of Outlook appointments to a matter and imports each one as a diary entry with a
' saved .msg copy attached. It first drops appointments that are already assigned or whose lookup
' fails. It then reads the handler, the email action, the client name, the default work type, the
' work types and the action codes through one KHData object from DBManager, and each failure path
' releases that object and returns False. Each remaining appointment is saved into its own temp
' subfolder and reopened through RedemptionCode's session to prove it is readable. It is then
' wrapped in an AttachmentEntry and handed to ImportAppointmentAsSingleDiaryEntry, after which its
' folder is cleared.
Imports LorroRix
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace BL
Partial Friend Class OutlookCode

#Region "AppointmentImport"

    ''' <summary>
    ''' The caller's list is changed in place: already-assigned appointments are removed from oItems
    ''' before any import happens. The matter is taken from sSelectedMatter when that is non-blank,
    ''' and otherwise looked up from the joined subjects.
    ''' </summary>
    Public Shared Function DoAssignAppointments(oItems As List(Of Microsoft.Office.Interop.Outlook.AppointmentItem), sSelectedMatter As String, bUseAutoSaveSentOptions As Boolean) As Boolean
        ' Every early Return in this method first passes this object to DBManager.KillKHDataObject
        ' and sets it to Nothing, so a new exit path must do the same.
        Dim oGalvoNix As GalvoNix.KHData = DBManager.GetGalvoNixObject
        Dim sMatter As String = ""
        Dim sClientName As String = ""
        If oItems Is Nothing Then
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            Return False
        End If
        Globals.SetAddinLocation()
        Dim lW As List(Of WorkType)
        Dim lTW As List(Of TemplateAction)
        Dim oAction As TemplateAction
        Dim oW As WorkType
        Dim sAppointmentAuthor As String
        Dim sOldAuthorName As String
        Dim sOldAuthorEmail As String
        Dim sNewAuthorName As String = ""
        Dim sNewAuthorUserID As String = ""
        Dim sAppointmentSubject As String
        Dim sAppointmentBody As String
        Dim dStart As Date
        Dim dActualAppointmentDate As Date
        Dim oAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem
        Dim iEmailCount As Integer
        Dim sTempFolder As String
        Dim iAttachment As Integer

        Dim lDocumentClasses As List(Of DocumentClass) = Nothing

        ' One timestamp is shared by the whole run, so all temp subfolders created below share a
        ' prefix and differ only by the appointment counter.
        Dim sDateForKey As String

        If 1 = 1 Then
            'remove completed
            Dim iCompleted As Integer = 0
            ' The index advances only when an item is kept; a removal shifts the next item into
            ' the same slot. Example with A (assigned), B (unassigned) and C (lookup throws): A is
            ' removed (count 2), B is kept (index 1), C is removed because lOutput stays Nothing,
            ' leaving [B].
            Dim iCountAppointments As Integer = oItems.Count
            While iCompleted < iCountAppointments
                Dim lOutput As List(Of AssignedMatter) = Nothing
                Try
                    lOutput = ListExistingCasesForAppointment(oItems(iCompleted))
                Catch ex As Exception
                End Try
                If lOutput Is Nothing Then
                    oItems.RemoveAt(iCompleted)
                    iCountAppointments -= 1
                Else
                    If lOutput.Count > 0 Then
                        oItems.RemoveAt(iCompleted)
                        iCountAppointments -= 1
                    Else
                        iCompleted += 1
                    End If
                End If
            End While
            ' Reaching zero here means every appointment was already assigned or could not be
            ' checked; the same message covers both cases.
            If oItems.Count = 0 Then
                MsgBox("You cannot re-assign appointments that are already assigned", MsgBoxStyle.Information, "Cannot proceed")
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
                Return False
            End If

        End If

        sSelectedMatter = CheckString(sSelectedMatter)
        ' The format gives a 14-digit sortable key with no separators, which is safe to use in a
        ' folder name.
        sDateForKey = Format(Microsoft.VisualBasic.Now, "yyyyMMddHHmmss")

        Dim iNoItems As Integer
        iNoItems = 0
        Try
            If oItems Is Nothing Then
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
                Return False
            End If
            iNoItems = oItems.Count
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            Return False
        End Try
        If iNoItems = 0 Then
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            Return False
        End If

        Dim sDefaultHandlerCode As String
        Dim sDefaultTeam As String

        Dim sDefaultWorkType As String = ""
        Dim dr As DataRow = Nothing
        Dim ds As DataSet = Nothing

        Dim sManageTemplatesAction As String
        Dim sManageTemplatesWorktype As String

        Try
            Dim eodSQL As String
            ' Only the first row is read. If no handler matches the logon, Rows(0) throws, and the
            ' Catch reports it and returns False.
            eodSQL = Globals.GetSQLStatement("GetHandlerFromLogin", {IOManager.GetHandlerLogon()})
            ds = oGalvoNix.FillDataSetFromStatementWithoutTransaction(eodSQL)
            dr = ds.Tables(0).Rows(0)
            sDefaultHandlerCode = dr("CODE").ToString
            sDefaultTeam = dr("TEAM").ToString
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            MsgBox("Error in DoAssignAppointments, GetHandlerFromLogin: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            Return False
        Finally
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If

        End Try

        Try
            Dim eodSQL As String
            ' The single "ADMAP" row supplies the work type and action code that become each
            ' entry's default ActionCode and ActionWorkType, and that decide the order of the
            ' action list below.
            eodSQL = Globals.GetSQLStatement("GetEmailAction", {"ADMAP"})
            ds = oGalvoNix.FillDataSetFromStatementWithoutTransaction(eodSQL)
            dr = ds.Tables(0).Rows(0)
            sManageTemplatesWorktype = dr("WKTCODE").ToString
            sManageTemplatesAction = dr("ACTIONCODE").ToString
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            MsgBox("Error in DoAssignAppointments, GetEmailAction: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            Return False
        Finally
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If

        End Try

        ' Each subject is trimmed and prefixed with "-", so subjects "Call " and "Review" give
        ' "-Call-Review". The result is used only when no matter was passed in.
        Dim sConsolMailBoxSubjects As String = ""
        For Each oAppointment In oItems
            sConsolMailBoxSubjects = sConsolMailBoxSubjects & "-" & CheckString(oAppointment.Subject).Trim
        Next

        Dim sActivityCode As String = "P"
        Dim sHandlerCodeActivity As String = IOManager.GetHandlerCode
        ' A caller-supplied matter skips the WDManager lookup entirely; a blank matter from that
        ' lookup ends the method with False and no message.
        If sSelectedMatter <> "" Then
            sMatter = sSelectedMatter
        Else
            Try
                sMatter = WDManager.GetMatterNumberForAppointment(sConsolMailBoxSubjects, sActivityCode, sHandlerCodeActivity)
                sMatter = CheckString(sMatter)
            Catch ex As Exception
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
                MsgBox("Error in DoAssignAppointments, GetMatterNumber: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            End Try
        End If

        If sMatter = "" Then
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            Return False
        End If

        Dim bIgnoreSmallImages As Boolean
        ' Only the exact string "False" turns these flags off. An empty or missing setting leaves
        ' them True.
        If DavSettings.GetDavValue("IGNOREIMAGES") = "False" Then
            bIgnoreSmallImages = False
        Else
            bIgnoreSmallImages = True
        End If

        Dim bIsIgnoringEmbeddedImagesOnly As Boolean
        If DavSettings.GetDavValue("IGNOREEMBEDDEDIMAGESONLY") = "False" Then
            bIsIgnoringEmbeddedImagesOnly = False
        Else
            bIsIgnoringEmbeddedImagesOnly = True
        End If

        Dim iMinWidthPixels As Integer
        If Not String.IsNullOrEmpty(DavSettings.GetDavValue("IIMINWIDTH")) Then
            Try
                ' Val reads the leading number and rounds halves away from zero, so "12.5" becomes
                ' 13 and "abc" becomes 0. A blank setting leaves the value at 0.
                iMinWidthPixels = CType(Math.Round(Val(DavSettings.GetDavValue("IIMINWIDTH")), 0, MidpointRounding.AwayFromZero), Integer)
            Catch ex As Exception

            End Try
        End If

        Dim iMinHeightPixels As Integer
        If Not String.IsNullOrEmpty(DavSettings.GetDavValue("IIMINHEIGHT")) Then
            Try
                iMinHeightPixels = CType(Math.Round(Val(DavSettings.GetDavValue("IIMINHEIGHT")), 0, MidpointRounding.AwayFromZero), Integer)
            Catch ex As Exception

            End Try
        End If

        sClientName = ""
        Try
            Dim cnSQL As String
            cnSQL = Globals.GetSQLStatement("ClientNameAndDescription", {sMatter})
            ds = oGalvoNix.FillDataSetFromStatementWithoutTransaction(cnSQL)
            ' Each level is checked so that a missing row yields an empty client name rather than
            ' an exception. The name is built as "CLNAME / Description".
            If ds IsNot Nothing AndAlso ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                dr = ds.Tables(0).Rows(0)
                sClientName = dr("CLNAME").ToString.Trim & " / " & dr("Description").ToString.Trim
            End If
            ' A matter with no client row is treated as invalid. Clearing sMatter makes the check
            ' after this block return False.
            If sClientName = "" Then
                sMatter = ""
            End If
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            MsgBox("Error in DoAssignAppointments, ClientNameAndDescription: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            Return False
        Finally
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If

        End Try

        If sMatter = "" Then
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            Return False
        End If

        Try
            Dim dwtSQL As String
            dwtSQL = Globals.GetSQLStatement("DefaultWorkType", {sMatter})
            ds = oGalvoNix.FillDataSetFromStatementWithoutTransaction(dwtSQL)
            dr = ds.Tables(0).Rows(0)
            ' A missing row or a DBNull code throws here, and that is reported as a
            ' DefaultWorkType error.
            sDefaultWorkType = dr("CSWKTCODE")
            ds.Dispose()
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            MsgBox("Error in DoAssignAppointments, DefaultWorkType: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            Return False
        Finally
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If
        End Try

        lW = New List(Of WorkType)
        'gather the work types related to active case type
        Try
            Dim ewtSQL As String
            ' Both the email-action work type and the matter's default work type are passed. Rows
            ' whose WKCODE is blank are left out of the list that every entry shares.
            ewtSQL = Globals.GetSQLStatement("WorkTypes", {sManageTemplatesWorktype, sDefaultWorkType})
            ds = oGalvoNix.FillDataSetFromStatementWithoutTransaction(ewtSQL)
            Dim c As Integer
            For c = 0 To ds.Tables(0).Rows.Count - 1
                dr = ds.Tables(0).Rows(c)
                If dr("WKCODE") <> "" Then
                    oW = New LorroRix.WorkType
                    oW.WKCODE = dr("WKCODE")
                    oW.WKDESC = dr("WKDESC")
                    lW.Add(oW)
                End If
            Next
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            MsgBox("Error in DoAssignAppointments, WorkTypes: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            Return False
        Finally
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If
        End Try

        lTW = New List(Of TemplateAction)
        'gather the template/action codes related to current case type
        Try
            Dim iResult As Integer
            Dim eactSQL As String
            eactSQL = Globals.GetSQLStatement("SelectActionCodes", {sMatter, sManageTemplatesWorktype, ""})
            ds = oGalvoNix.FillDataSetFromStatementWithoutTransaction(eactSQL)
            ' With no action rows, one blank action is added so that the shared list is never
            ' empty.
            If ds.Tables(0).Rows.Count = 0 Then
                oAction = New LorroRix.TemplateAction
                oAction.ActionCode = ""
                oAction.Desc = ""
                lTW.Add(oAction)
            End If


            ' Two passes put the default action first and then every other non-blank action in
            ' query order. Rows X, default and "" therefore give [default, X].
            For iResult = 0 To ds.Tables(0).Rows.Count - 1
                dr = ds.Tables(0).Rows(iResult)
                If dr("ACTIONCODE") = sManageTemplatesAction Then
                    oAction = New LorroRix.TemplateAction
                    oAction.ActionCode = dr("ACTIONCODE")
                    oAction.Desc = dr("DESC")
                    lTW.Add(oAction)
                End If
            Next

            For iResult = 0 To ds.Tables(0).Rows.Count - 1
                dr = ds.Tables(0).Rows(iResult)
                Select Case dr("ACTIONCODE")
                    Case "", sManageTemplatesAction
                    Case Else
                        oAction = New LorroRix.TemplateAction
                        oAction.ActionCode = dr("ACTIONCODE")
                        oAction.Desc = dr("DESC")
                        lTW.Add(oAction)
                End Select
            Next
        Catch ex As Exception
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing
            MsgBox("Error in DoAssignAppointments, SelectActionCodes: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            Return False
        Finally
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch ex As Exception
                End Try
                ds = Nothing
            End If
        End Try

        'see if the temp folder has files in from previous abandoned imports
        Try
            Dim directories As String() = Nothing
            Try
                ' Leftover subfolders from earlier runs are cleared before importing. A failure to
                ' list or clear them is ignored and does not stop the import.
                directories = System.IO.Directory.GetDirectories(Globals.EvlavelTempFolderPath)
            Catch ex As Exception
            End Try
            If directories IsNot Nothing Then
                For Each tempFolder In directories
                    If System.IO.Directory.Exists(tempFolder.ToString) Then
                        Try
                            Globals.ClearFolder(tempFolder.ToString, True, 2)
                        Catch ex As Exception
                        End Try

                    End If
                Next
            End If

        Catch ex As Exception
        End Try

        iEmailCount = 0

        ' The counter starts at 1, so the folders are named "<timestamp>_1", "<timestamp>_2" and
        ' so on, one per appointment.
        For Each oAppointment In oItems

            iEmailCount += 1

            sTempFolder = sDateForKey & "_" & iEmailCount.ToString
            sAppointmentAuthor = GetAppointmentKHEntryID(oAppointment)
            ' The organizer, required attendees and optional attendees are passed on unchanged as
            ' the old author name, old author email and new author name.
            sOldAuthorName = oAppointment.Organizer
            sOldAuthorName = CheckString(sOldAuthorName)
            sOldAuthorEmail = CheckString(oAppointment.RequiredAttendees)
            sNewAuthorName = CheckString(oAppointment.OptionalAttendees)
            sNewAuthorUserID = ""
            sAppointmentSubject = CheckString(oAppointment.Subject)
            dStart = oAppointment.Start
            dActualAppointmentDate = oAppointment.Start
            sAppointmentBody = CheckString(oAppointment.Body)

            'appointment appears to be converting to invitation in outlook -- temporary fix.
            Dim oTest As Object
            Try
                oTest = oAppointment.Attachments
            Catch ex As Exception

                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
                MsgBox("Error in DoAssignAppointments, Iterating Through Items: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            End Try


            'Check the existence of temp folder in the system

            sTempFolder = Globals.EvlavelTempFolderPath & "\" & sTempFolder

            ' A folder with the same name is emptied first, so files saved for this appointment
            ' are never mixed with earlier content.
            Try
                If Not String.IsNullOrEmpty(sTempFolder) Then
                    If System.IO.Directory.Exists(sTempFolder) Then
                        Globals.ClearFolder(sTempFolder, True, 2)
                    End If
                End If
            Catch ex As Exception

            End Try

            Dim sErr As String = ""
            Try
                ' A creation error is only recorded here. The existence check below decides
                ' whether to continue.
                System.IO.Directory.CreateDirectory(sTempFolder)
            Catch ex As Exception
                sErr = ex.Message
            End Try

            Dim bTempExists As Boolean

            Try
                bTempExists = System.IO.Directory.Exists(sTempFolder)
            Catch ex As Exception
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
                MsgBox("Error in DoAssignAppointments, Checking Temp Folder: " & vbCrLf & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            End Try

            ' Without its temp folder the appointment cannot be saved, so the whole run stops.
            ' Appointments imported earlier in the loop stay imported.
            If bTempExists = False Then
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
                If sErr <> "" Then
                End If
                Return False
            End If
            Dim bCanOpen As Boolean = False
            sErr = ""
            Dim oMailbox As Object = Nothing
            ' An unsaved item has no EntryID; saving it gives it one, which the session lookup
            ' below needs.
            If oAppointment.EntryID Is Nothing Then
                oAppointment.Save()
            End If
            Dim sStoreID As String = ""
            Try
                ' The store ID is optional: if reading the parent fails, the lookup uses only the
                ' EntryID.
                sStoreID = oAppointment.Parent.StoreID
            Catch
            End Try

            ' Reading Attachments on the returned object proves it can be opened. Any failure
            ' leaves bCanOpen False with the error text kept for the message.
            Try
                If sStoreID = "" Then
                    oMailbox = RedemptionCode.g_rdSession.GetMessageFromID(oAppointment.EntryID)
                Else
                    oMailbox = RedemptionCode.g_rdSession.GetMessageFromID(oAppointment.EntryID, sStoreID)

                End If


                oTest = oMailbox.Attachments
                bCanOpen = True
            Catch ex As Exception
                sErr = ex.Message
            End Try

            If bCanOpen = False Then
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing


                MsgBox(sErr)


                Try
                    If Not String.IsNullOrEmpty(sTempFolder) Then
                        If System.IO.Directory.Exists(sTempFolder) Then
                            Globals.ClearFolder(sTempFolder, True, 2)
                        End If
                    End If
                Catch ex As Exception
                End Try
                Return False
            End If

            Dim lAttachments As List(Of AttachmentEntry)
            lAttachments = New List(Of AttachmentEntry)
            ' Starting at 1000001 and dropping the first digit gives a zero-padded prefix:
            ' "1000001".Substring(1) is "000001".
            iAttachment = 1000001
            Dim bEmailAttachmentWasSaved As Boolean = False
            Dim sAttachmentFileName As String = ""
            Dim sAttachmentLongFileName As String = ""

            Dim sTempFile As String = ""


            Try
                sAttachmentFileName = iAttachment.ToString.Substring(1)

                sAttachmentLongFileName = CheckString(oAppointment.Subject)
                sAttachmentLongFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(sAttachmentLongFileName))

                ' The subject-based name is cut to 80 characters before ".msg" is added. A
                ' 100-character subject becomes "000001" followed by its first 80 safe characters,
                ' then ".msg".
                If sAttachmentLongFileName.Length > 80 Then
                    sAttachmentLongFileName = sAttachmentLongFileName.Substring(0, 80)
                End If

                sAttachmentLongFileName = sAttachmentLongFileName & ".msg"


                sTempFile = sTempFolder & "\" & sAttachmentFileName & sAttachmentLongFileName

                Try
                    ' A SaveAs failure is swallowed, and the flag below is still set. The
                    ' file-length check further down is what keeps an unsaved file out of the
                    ' list.
                    CType(oAppointment, Outlook._AppointmentItem).SaveAs(sTempFile, Outlook.OlSaveAsType.olMSG)
                Catch ex As Exception
                End Try
                iAttachment = iAttachment + 1
                bEmailAttachmentWasSaved = True
            Catch ex As Exception
            End Try

            If bEmailAttachmentWasSaved = True Then
                Try

                    Dim eaa As New AttachmentEntry
                    eaa.Selected = True
                    eaa.CaseCode = sMatter
                    eaa.SaveName = sAttachmentFileName & sAttachmentLongFileName
                    eaa.Name = CheckString(oAppointment.Subject)
                    ' Document classes are loaded once for the matter and reused for every later
                    ' appointment. The first class becomes the default, and an empty list throws
                    ' into the surrounding Catch, so the entry is dropped.
                    If lDocumentClasses Is Nothing Then
                        lDocumentClasses = ListDocumentClassesForMatter(sMatter, oGalvoNix)
                    End If
                    eaa.ClassCode = lDocumentClasses.Item(0).Code
                    eaa.ClassDescription = lDocumentClasses.Item(0).Description
                    eaa.ActualFileDate = dActualAppointmentDate
                    eaa.FilePath = sTempFile
                    eaa.Type = GetExtension(sTempFile)
                    eaa.VerboseType = GetVerboseType(eaa.Type)
                    eaa.colDocumentClasses = lDocumentClasses
                    eaa.colWorkTypes = lW
                    eaa.colTemplateActions = lTW
                    eaa.ActionCode = sManageTemplatesAction
                    eaa.ActionWorkType = sManageTemplatesWorktype
                    eaa.IsMainMailFile = True
                    Try
                        eaa.OriginalSubject = sAppointmentSubject
                    Catch ex As Exception
                    End Try
                    ' Only a file that exists and has bytes is added. A missing file makes
                    ' FileInfo.Length throw, and the Catch skips the entry.
                    Try
                        Dim oInfo As New System.IO.FileInfo(sTempFile)
                        If oInfo.Length > 0 Then
                            lAttachments.Add(eaa)
                        End If
                    Catch

                    End Try
                Catch ex As Exception
                End Try
            End If

            Dim bCompleteAppointment As Boolean = False
            Dim dateReminder As Date = oAppointment.Start

            Dim bIsCompleteAppointment As Boolean = False
            ' The appointment is marked complete only when no reminder is set, the organizer
            ' equals olUsername, and the UncompleteFutureAppointments setting is not exactly
            ' "True".
            If oAppointment.ReminderSet = False Then
                If oAppointment.Organizer = olUsername Then
                    If DavSettings.GetDavValue("UncompleteFutureAppointments") = "True" Then

                    Else
                        bIsCompleteAppointment = True
                    End If
                End If
            End If

            Dim bIsOutbound As Boolean = False
            Dim bIsDeleteAppointmentAfterImport As Boolean = False

            Dim sAppointmentType As String = ""
            ' The data object is released inside the loop, during the first appointment. For every
            ' later appointment, and at the final release below, oGalvoNix is Nothing.
            DBManager.KillKHDataObject(oGalvoNix)
            oGalvoNix = Nothing

            ' When no handler code was found for the current user, the code from the logon lookup
            ' is used together with activity code "P".
            If String.IsNullOrEmpty(sHandlerCodeActivity) Then
                sHandlerCodeActivity = sDefaultHandlerCode
                sActivityCode = "P"
            End If

            ' The author, subject and date values taken from the appointment, the attachment list,
            ' the completion flag and the handler values are all passed on to the import step.
            ImportAppointmentAsSingleDiaryEntry(oAppointment, lAttachments, sAppointmentAuthor, sOldAuthorName, sOldAuthorEmail, sNewAuthorName, sNewAuthorUserID, sAppointmentSubject, sAppointmentBody, dStart, dActualAppointmentDate, dateReminder, sHandlerCodeActivity, sDefaultTeam, bIsCompleteAppointment, bCompleteAppointment, bIsOutbound, sAppointmentType, sActivityCode)


            'deal with the next appointment
            Try
                ' The appointment is saved again after the import. Errors here are ignored so that
                ' the temp folder is still cleared and the loop goes on.
                oAppointment.Save()
                If bIsDeleteAppointmentAfterImport = True Then
                    oAppointment.Delete()
                End If
            Catch ex As Exception

            End Try

            ' Each appointment's folder is emptied once its import is done, so temp files do not
            ' build up across a long list.
            Try
                If Not String.IsNullOrEmpty(sTempFolder) Then
                    If System.IO.Directory.Exists(sTempFolder) Then
                        Globals.ClearFolder(sTempFolder, True, 2)
                    End If
                End If
            Catch ex As Exception

            End Try

        Next


        DBManager.KillKHDataObject(oGalvoNix)
        oGalvoNix = Nothing


        ' True means every remaining appointment got through its per-item checks. A failure
        ' partway through returns False after the earlier appointments were already imported.
        Return True

    End Function

#End Region

End Class
End Namespace
