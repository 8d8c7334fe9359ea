' Handles Outlook's ItemSend event for mail items tied to a case. It first captures the body in
' its current format and reads a case reference from the item's named properties or from the
' SendTop form on the compose window. If the form isn't there yet, it cancels the send and
' re-sends on a timer. With a reference in hand it handles offline and reconnect prompts, looks up
' the case's client and description, and checks each recipient against the case associates, asking
' the user about any that don't match. Finally it records the send in the database, stamps the
' item, saves it as a temporary .msg, files it through HandleSentItem, and marks the Outlook item
' for deletion after submit.
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports AddinExpress.OL
Imports AddinExpress.MSO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports ComponentLogon
Imports DalvaNia.BL
Imports LorroRix
Imports GalvoNix
Imports DalvaNia.BL.Debug

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Individual mail Item Handlers"

    ''' <summary>
    ''' Runs for each item Outlook is about to send. Setting e.Cancel to True stops the send. Every
    ''' Exit Sub that leaves e.Cancel alone lets Outlook send the item as it stands, without filing.
    ''' Filing only happens when a case reference is found and the case can be read from the
    ''' database.
    ''' </summary>
    Private Sub adxOutlookEvents_ItemSend(sender As Object, e As AddinExpress.MSO.ADXOlItemSendEventArgs)

    #Region "Filing and saving sent items"

        Dim Message As Outlook.MailItem = Nothing
        Dim SendTopFormCaseReference As String = String.Empty
        Dim SendTopFormCaseSiteName As String = String.Empty

        ' Never changed in this method. It is passed as the last argument to HandleSentItem.
        Dim SetDocDate As Boolean = False

        Try
            ' TryCast gives Nothing for items that are not mail items, such as meeting requests or
            ' tasks, so those return at once and send normally.
            Message = TryCast(e.Item, Outlook.MailItem)
            If Message Is Nothing Then
                Exit Sub
            End If
        Catch ex As System.Exception
            'Probably not a mail item... But there could be a change here if IM and a mail item are available!
        End Try

        Dim oMSGInspector As Outlook.Inspector
        Dim sHTMLBody As String
        Dim sRTFBody As Byte()
        Dim sRTFText As String
        Dim sPlainTextBody As String

        ' The body variables start as empty values rather than Nothing, so the later IsNullOrEmpty
        ' tests and comparisons still work when a read below fails.
        sHTMLBody = String.Empty
        sRTFBody = New Byte() {}
        sRTFText = String.Empty
        sPlainTextBody = String.Empty

        Try
            ' Only the body matching the item's current format is captured here, and each read is
            ' guarded on its own. These copies are used later to restore the item's body before
            ' saving, and they are passed to HandleSentItem.
            If Message.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                sHTMLBody = Message.HTMLBody
            End If
        Catch ex As Exception

        End Try
        Try
            If Message.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                sRTFBody = Message.RTFBody
                ' RTFBody is a byte array. Decoding it as UTF-8 gives a string that is only used
                ' to test for emptiness and to compare with the item's RTF later.
                sRTFText = System.Text.Encoding.UTF8.GetString(sRTFBody)
            End If
        Catch ex As Exception

        End Try
        Try
            ' The plain-text body is read whatever the format, so there is always a fallback copy.
            sPlainTextBody = Message.Body
        Catch ex As Exception

        End Try

        Dim thisProps As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing

        Try
            thisProps = Message.PropertyAccessor
            Try
                ' Reads the site GUID and case reference stamped on the item by an earlier save.
                ' The site value only matters in the check below.
                SendTopFormCaseSiteName = GetStringProperty(thisProps, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
            Catch ex As Exception
            End Try

            Try
                SendTopFormCaseReference = GetStringProperty(thisProps, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
            Catch ex As Exception
            End Try

            ' A reference stamped by a different site is dropped. An empty site value keeps the
            ' reference, so items stamped without a site GUID still count as case items.
            If Not String.IsNullOrEmpty(SendTopFormCaseSiteName) AndAlso SendTopFormCaseSiteName <> SiteGuid Then
                SendTopFormCaseReference = String.Empty
            End If
        Catch ex As Exception

        Finally
            ' Released in Finally so the COM reference to the property accessor is freed even when
            ' a read fails.
            If thisProps IsNot Nothing Then
                Try
                    ReleaseComObject(thisProps)
                Catch ex As Exception
                End Try
                thisProps = Nothing
            End If
        End Try

        Dim sClientNameAndDescription As String = ""

        ' Collects the recipients who are not listed as associates of the case; these are shown to
        ' the user in the check dialog.
        Dim oSuspiciousAddresses As New List(Of LorroRix.SuspiciousEmailAddress)

        Dim msMyOwnDomain As String = ""
        Dim test As String = ""
        'Is this a Case email or from the Addin?

        Try
            Globals.SetAddinLocation()
        Catch ex As System.Exception

        End Try
        ' Settings are loaded before any GetDavValue call below; the values are compared with the
        ' exact string "True".
        DavSettings.LoadDavSettings()
        Dim bSkipAllAddresses As Boolean
        Dim bSkipCaseRelatedAddresses As Boolean

        ' IGNOREALLADDRESSES switches off both checks, and in that case IGNORELOCALADDRESSES is
        ' not read. IGNORELOCALADDRESSES on its own only stops unmatched recipients in the
        ' sender's own domain from being listed.
        If DavSettings.GetDavValue("IGNOREALLADDRESSES") = "True" Then
            bSkipAllAddresses = True
            bSkipCaseRelatedAddresses = True
        Else
            bSkipAllAddresses = False
            If DavSettings.GetDavValue("IGNORELOCALADDRESSES") = "True" Then
                bSkipCaseRelatedAddresses = True
            Else
                bSkipCaseRelatedAddresses = False
            End If
        End If

        Dim bSetDocDateFromOutlook As Boolean = (DavSettings.GetDavValue("CONVERTTOPDF") = "True")
        Dim bUseTrackChanges As Boolean = (DavSettings.GetDavValue("INCLUDETRACKCHANGES") = "True")

        Try

            If (Not (RedemptionCode.g_rdSession Is Nothing)) Then
                msMyOwnDomain = RedemptionCode.g_rdOutlookEmailAddress.Substring(RedemptionCode.g_rdOutlookEmailAddress.IndexOf("@") + 1).ToLower()
            End If
        Catch ex As System.Exception

        End Try

        'It's a send, so...
        'The SendTop form, if present, will give us the Case Reference, just like a Reply or a Forward
        oMSGInspector = Nothing
        Try
            oMSGInspector = Message.GetInspector
        Catch ex As Exception

        End Try

        If (Not oMSGInspector Is Nothing) Then
            Dim SendTopForm As frmSendTop = Nothing
            Try
                ' Looks up the SendTop form attached to this compose window. If the lookup fails,
                ' it is logged and the form is treated as missing.
                SendTopForm = CType(Me.GetADXForm("SendTop").GetForm(oMSGInspector), frmSendTop)
            Catch exGetSendTop As Exception
                DebugMessage(DebugLevel.Warning, "adxOutlookEvents_ItemSend, GetADXForm SendTop error", exGetSendTop)
            End Try
            If Not SendTopForm Is Nothing Then

                Try
                    ' When the form exists, its reference replaces any value read from the
                    ' properties. An empty reference on the form therefore ends processing at the
                    ' check below.
                    SendTopFormCaseReference = SendTopForm.CaseReference
                Catch ex As Exception

                End Try
            Else
                ' A reference read from the properties lets processing continue without the form.
                ' Only when there is neither a form nor a reference is the send held and retried.
                If String.IsNullOrEmpty(SendTopFormCaseReference) Then
                    'There is no sendTop form, Cancel the Send,
                    'start a timer that will effectively reinstate the Send in 1/10th of a second
                    DebugMessage(DebugLevel.Warning, "adxOutlookEvents_ItemSend, No SendTop Found, retry mtComposer")
                    e.Cancel = True
                    Dim tInspTimer As New System.Windows.Forms.Timer
                    AddHandler tInspTimer.Tick, AddressOf Me.mtComposer_Tick
                    ' The tick sends the held item again once its SendTop form exists.
                    tInspTimer.Tag = Message
                    tInspTimer.Interval = 100
                    tInspTimer.Start()
                    Exit Sub
                End If
            End If
        End If

        Try
            ' With no case reference the mail is not a case mail, and it is sent normally without
            ' filing.
            If String.IsNullOrEmpty(SendTopFormCaseReference) Then
                Exit Sub
            End If
        Catch ex As Exception
            Exit Sub
        End Try

        'Add this message to the list of sent messages, even if we do nothing with them (such as filing externally sent to Cases)
        Dim aNewMessage As New SentMessage()
        ' The record is added before the offline and recipient checks, so sends that are later
        ' cancelled or not filed still appear in moSentMessages. dSentOn holds local time here and
        ' is replaced with UTC before filing.
        aNewMessage.sSubject = RedemptionCode.CheckString(Message.Subject)

        'Case reference should already have been substituted
        aNewMessage.sCaseReference = SendTopFormCaseReference
        aNewMessage.dSentOn = Now
        EventHandler.moSentMessages.Add(aNewMessage)

        'First check the 'Offline' status
        If gbOffline Then
            ' Offline: answering Yes resets the logon state and runs the settings, database
            ' compatibility and blob storage checks again. Any failed check exits without
            ' cancelling, so the mail is sent unfiled. Answering No leads to a second prompt.
            Dim iResult As Microsoft.VisualBasic.MsgBoxResult = Microsoft.VisualBasic.MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & ControlChars.NewLine & ControlChars.NewLine & "Do you wish to connect to Evlavel now?", Microsoft.VisualBasic.MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "You are working Offline")
            If iResult = MsgBoxResult.Yes Then
                gbOffline = False
                AzureEmailAddress = String.Empty
                KHData.FullReset(True)
                ComponentLogon.LogonHandler.Reset()
                If Not GetGlobalOutlookSettings() Then Exit Sub
                If Not DBManager.IsDBCompatible() Then Exit Sub
                If Not Globals.CheckAzureBlobStorage() Then
                    Exit Sub
                End If
                ' A handler code is needed to carry on. It is taken first from the data object's
                ' current handler and otherwise from an interactive logon. oKhData is disposed in
                ' Finally on both paths.
                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    Dim oKhData As KHData = Nothing
                    Dim bHaveHandler As Boolean = False
                    Try
                        oKhData = DBManager.GetGalvoNixObject()
                        If Not String.IsNullOrEmpty(oKhData.CurrentHandlerCode) Then
                            ComponentLogon.LogonHandler.sHandler = oKhData.CurrentHandlerCode
                            bHaveHandler = True
                        Else
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bHaveHandler = True
                                End If
                            Catch ex As Exception
                                'not logged in
                            End Try
                        End If
                    Catch ex As Exception
                    Finally
                        If Not oKhData Is Nothing Then
                            Try
                                oKhData.Dispose()
                            Catch ex As Exception
                            End Try
                            oKhData = Nothing
                        End If
                    End Try
                    ' Without a handler the user is told, and the mail is sent unfiled because
                    ' e.Cancel is left unchanged.
                    If Not bHaveHandler Then
                        Microsoft.VisualBasic.MsgBox("You need to be logged in to Evlavel to use this functionality", Microsoft.VisualBasic.MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Cannot Proceed")
                        Exit Sub
                    End If
                End If
                Try
                    Globals.SetAddinLocation()
                Catch ex As System.Exception

                End Try
            Else
                ' The user stays offline, so the only choice left is whether the mail goes out at
                ' all; either answer exits without filing.
                Dim iResult2 As Microsoft.VisualBasic.MsgBoxResult = Microsoft.VisualBasic.MsgBox("The system will not be able to check whether your recipients are associated to this Case." & ControlChars.NewLine & ControlChars.NewLine & "Do you wish to send this e-mail anyway?", Microsoft.VisualBasic.MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Sending e-mail")
                If iResult2 = MsgBoxResult.No Then
                    e.Cancel = True
                Else
                    e.Cancel = False
                End If
                Exit Sub
            End If
        End If

        ' A Nothing result means the database could not be reached. The add-in is switched to
        ' offline, which leads straight to the send-anyway prompt below.
        Dim KHDataClass As KHData = DBManager.GetGalvoNixObject()

        If KHDataClass Is Nothing Then
            MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Network or connectivity problem")
            gbOffline = True
        End If

        'Now check the 'Offline' status
        If gbOffline Then
            Dim iResult As Microsoft.VisualBasic.MsgBoxResult = Microsoft.VisualBasic.MsgBox("The system will not be able to check whether your recipients are associated to this Case." & ControlChars.NewLine & ControlChars.NewLine & "Do you wish to send this e-mail anyway?", Microsoft.VisualBasic.MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Sending e-mail")
            If iResult = MsgBoxResult.No Then
                e.Cancel = True
            Else
                e.Cancel = False
            End If
            Exit Sub
        End If

        sClientNameAndDescription = ""

        ' The named statement is filled in with the case reference to fetch the client name and
        ' the case description.
        Dim sCmd As String = GetSQLStatement("ClientNameAndDescription", {SendTopFormCaseReference})

        Dim dsCaseDetails As DataSet = Nothing

        Try
            dsCaseDetails = KHDataClass.FillDataSetFromStatementWithoutTransaction(sCmd)
        Catch ex As Exception

        End Try

        If Not dsCaseDetails Is Nothing Then
            ' Only the first row is used. CLNAME and Description are trimmed and joined with " /
            ' ", so "Client A " and "Lease" give "Client A / Lease".
            Dim oResult As DataRowCollection = DalvaNia.BL.DBManager.GetFirstRowSetFromDS(dsCaseDetails)
            If Not oResult Is Nothing Then
                If oResult.Count > 0 Then
                    Dim oRowResult As DataRow = oResult(0)
                    sClientNameAndDescription = oRowResult.Item("CLNAME").ToString.Trim + " / " + oRowResult.Item("Description").ToString.Trim
                    oRowResult = Nothing
                End If
            End If
            Try
                dsCaseDetails.Dispose()
            Catch ex As Exception

            End Try
            dsCaseDetails = Nothing
        End If

        ' The data object is released here because GetAssociates and the later steps work without
        ' it. A new one is obtained again before the database insert.
        DalvaNia.BL.DBManager.KillKHDataObject(KHDataClass)
        KHDataClass = Nothing

        ' An empty description means no case row was found or the query failed. The mail is then
        ' treated as not belonging to a case and is sent unfiled.
        If sClientNameAndDescription = "" Then
            SendTopFormCaseReference = ""
            Exit Sub
        End If

        Dim oAssociates As List(Of CaseAssociate) = Nothing
        Try
            ' A failure to load the associates also lets the mail go out unfiled. A Nothing list
            ' skips to the end of the method with the same result.
            oAssociates = DalvaNia.BL.DBManager.GetAssociates(SendTopFormCaseReference)
        Catch ex As Exception
            Exit Sub
        End Try

        If oAssociates IsNot Nothing Then

            Dim MatchFound As Boolean

            ' Each recipient is resolved to an SMTP address and compared with every associate's
            ' address. The inner loop does not stop early, so MatchFound only says whether any
            ' associate matched.
            For Each sRecipient As Microsoft.Office.Interop.Outlook.Recipient In Message.Recipients
                Dim sTestRecipient As String = String.Empty
                sTestRecipient = DalvaNia.BL.OutlookCode.GetRecipientSMTPAddress(sRecipient)

                MatchFound = False

                For Each oAssociate As CaseAssociate In oAssociates
                    Try
                        If oAssociate.Email.ToLower = sTestRecipient Then
                            MatchFound = True
                        End If
                    Catch ex As Exception

                    End Try
                Next

                If Not MatchFound Then
                    'The emailer creates an extra SuspiciousEmailAddress for each suspicious address found
                    Dim oSuspiciousEmailAddress As New LorroRix.SuspiciousEmailAddress
                    oSuspiciousEmailAddress.AllowNewAssociate = DalvaNia.BL.DBManager.CanListAssociatesForNewProf()
                    oSuspiciousEmailAddress.Address = ""
                    Try
                        oSuspiciousEmailAddress.Address = sTestRecipient
                    Catch ex As Exception

                    End Try
                    test = ""
                    Try
                        ' The recipient's domain is derived the same way as the own domain. If
                        ' that fails, test stays "", which differs from any non-empty own domain,
                        ' so the address counts as external.
                        test = oSuspiciousEmailAddress.Address.Substring(oSuspiciousEmailAddress.Address.IndexOf("@") + 1).ToLower()
                    Catch ex As System.Exception

                    End Try
                    If msMyOwnDomain = "" Then
                        If Not bSkipAllAddresses Then
                            oSuspiciousAddresses.Add(oSuspiciousEmailAddress)
                            DalvaNia.BL.DBManager.GetSuggestedCaseAssociates(oSuspiciousEmailAddress)
                        End If
                    ElseIf msMyOwnDomain <> test Then
                        If Not bSkipAllAddresses Then
                            oSuspiciousAddresses.Add(oSuspiciousEmailAddress)
                            DalvaNia.BL.DBManager.GetSuggestedCaseAssociates(oSuspiciousEmailAddress)
                        End If
                    ElseIf Not bSkipCaseRelatedAddresses Then
                        oSuspiciousAddresses.Add(oSuspiciousEmailAddress)
                        DalvaNia.BL.DBManager.GetSuggestedCaseAssociates(oSuspiciousEmailAddress)
                    End If
                End If

            Next sRecipient

            If oSuspiciousAddresses.Count > 0 Then

                ' The dialog is only shown when at least one address was listed. Its three
                ' handlers are added before ShowDialog and removed after it closes, each
                ' AddHandler matched by a RemoveHandler.
                Dim oPleaseCheck As New LorroRix.PleaseCheckRecipients(KHWPFMatSearch.Globals.CaseLabel, DBManager.CanAddClientContact)
                oPleaseCheck.msDBVersion = DBManager.DatabaseVersion
                oPleaseCheck.AllowNewAssociate = DBManager.CanListAssociatesForNewProf
                oPleaseCheck.CaseCode = SendTopFormCaseReference
                oPleaseCheck.CaseDescription = sClientNameAndDescription
                oPleaseCheck.SuspiciousAddresses = oSuspiciousAddresses

                AddHandler oPleaseCheck.SuggestedCaseAssociateSelected, AddressOf SuggestedCaseAssociateSelected
                'Implement LoadAssociateNames for new prof. detail screen
                AddHandler oPleaseCheck.LoadAssociateNames, AddressOf DBManager.ListAssociatesForNewProf

                AddHandler oPleaseCheck.QuickCaseAssociate, AddressOf QuickCaseAssociate

                oPleaseCheck.oTypes = GetAssociateTypes()

                ' PauseReprocessing stays True only while the modal dialog is open. It is reset
                ' after the loop, and also before a rethrow, so it does not stay True when the
                ' dialog fails.
                EventHandler.PauseReprocessing = True
                Dim bMustTry As Boolean = True
                ' ShowDialog is retried while the loop keeps bMustTry True. That happens only for
                ' the preview error, where the dialog is hidden and shown again.
                While bMustTry
                    Try
                        oPleaseCheck.ShowDialog()
                        bMustTry = False
                    Catch ex As System.Exception
                        ' For this HResult, a message without "closed" is treated as a preview
                        ' failure: the user is told and the dialog is shown again. The same
                        ' HResult with "closed" ends the loop as a normal close. Any other
                        ' exception is rethrown.
                        If (ex.HResult = &H80131509) And (ex.Message.ToLower.IndexOf("closed") = -1) Then
                            Microsoft.VisualBasic.MsgBox("The document you selected cannot currently be Previewed." + ControlChars.NewLine + ControlChars.NewLine + "You can continue without previewing." + ControlChars.NewLine + ControlChars.NewLine + "If your version of Outlook allows, go to File - Options and select" + ControlChars.NewLine + """Optimize for Compatibility""" + ControlChars.NewLine + "in the User Interface Options section on the General tab", MsgBoxStyle.Information, "Cannot Preview")
                            oPleaseCheck.Hide()
                        ElseIf ex.HResult = &H80131509 Then
                            'just closed
                            bMustTry = False
                        Else
                            bMustTry = False
                            EventHandler.PauseReprocessing = False
                            Throw ex
                        End If
                    End Try
                End While
                EventHandler.PauseReprocessing = False

                RemoveHandler oPleaseCheck.QuickCaseAssociate, AddressOf QuickCaseAssociate
                RemoveHandler oPleaseCheck.LoadAssociateNames, AddressOf DBManager.ListAssociatesForNewProf
                RemoveHandler oPleaseCheck.SuggestedCaseAssociateSelected, AddressOf SuggestedCaseAssociateSelected
                ' Cancelling the dialog logs the subject and cancels the send, so the draft stays
                ' open for the user to change its recipients.
                If oPleaseCheck.Cancelled Then
                    Try
                        If DalvaNia.BL.Debug.Initialised Then
                            DalvaNia.BL.Debug.DebugMessage(DalvaNia.BL.Debug.DebugLevel.Warning, "User Cancelled from Please Select Recipients: " & RedemptionCode.CheckString(Message.Subject) & " - sent at " & Message.SentOn.ToString("yyyyMMdd HH:mm:ss"))
                        End If
                    Catch ex As Exception

                    End Try
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            ' From here on dSentOn holds the UTC time used for the database row, the item's stamps
            ' and the filing call.
            aNewMessage.dSentOn = GetUTCTime(Now())

            ' The script inserts the hash, sender and time into SentItemsInProgress only when that
            ' table exists. It always ends by selecting SUCCESS = 1, so databases without the
            ' table still pass the check below. %01 to %03 are replaced as plain text before
            ' running.
            Dim sCommand As String =
"SET NOCOUNT ON

DECLARE @MessageHash  VARCHAR(32)
DECLARE @EmailAddress VARCHAR(255)
DECLARE @SentOn       DATETIME
DECLARE @NCOMMAND     NVARCHAR(2000)

SET @MessageHash = '%01'
SET @EmailAddress = '%02'
SET @SentOn = CONVERT(DATETIME, '%03')

IF EXISTS
  (SELECT TOP 1 1
     FROM sys.objects [SO]
    WHERE [SO].[name] = 'SentItemsInProgress'
      AND [SO].[type] = 'U')
  BEGIN
    SET @NCOMMAND = N'    INSERT
      INTO [dbo].[SentItemsInProgress]
          ([Hash],
           [EmailAddress],
           [SentOn])
    VALUES(@MessageHash,
           @EmailAddress,
           @SentOn)'

    EXEC sp_executesql @NCOMMAND,
                       N'@MessageHash VARCHAR(32),
                         @EmailAddress VARCHAR(255),
                         @SentOn DATETIME',
                       @MessageHash,
                       @EmailAddress,
                       @SentOn
  END

SELECT 1 AS [SUCCESS]

SET NOCOUNT OFF"

            Try

                Dim sMessageHash As String = String.Empty

                sMessageHash = RedemptionCode.CheckString(Message.Subject)
                sMessageHash += RedemptionCode.CheckString(Message.Body)

                ' The hash is built from subject plus body, so the database row and the
                ' KHMessageHash stamp written below carry the same key for this message.
                sMessageHash = GetHashKey(sMessageHash)

                ' Single quotes are doubled because the values are placed inside quoted SQL
                ' literals. The time uses the yyyyMMdd HH:mm:ss pattern in both the SQL and the
                ' item stamps.
                sCommand = sCommand.Replace("%01", sMessageHash.Replace("'", "''"))
                sCommand = sCommand.Replace("%02", MyOwnEmailAddress().Replace("'", "''"))
                sCommand = sCommand.Replace("%03", GetUTCTime(aNewMessage.dSentOn).ToString("yyyyMMdd HH:mm:ss"))

                dsCaseDetails = Nothing

                ' This data object is released in the Finally below on every exit path.
                KHDataClass = DalvaNia.BL.DBManager.GetGalvoNixObject()
                dsCaseDetails = KHDataClass.FillDataSetFromStatementWithoutTransaction(sCommand)

                ' The send is cancelled if the first row's SUCCESS value is not 1.
                If dsCaseDetails.Tables(0).Rows(0).Item("SUCCESS") <> 1 Then
                    e.Cancel = True
                    Exit Sub
                End If

                Dim oPropAccess As Outlook.PropertyAccessor = Nothing

                Try
                    oPropAccess = Message.PropertyAccessor
                Catch exProb As Exception
                End Try

                If Not oPropAccess Is Nothing Then
                    Try
                        With oPropAccess
                            Try
                                ' Each value is written twice, under a name with the X- prefix and
                                ' one without it. A single Try covers all the writes, so one
                                ' failure skips the writes after it, and the send still carries
                                ' on.
                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", SendTopFormCaseReference)
                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}", SendTopFormCaseReference)

                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentBy}", MyOwnEmailAddress())
                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentBy}", MyOwnEmailAddress())

                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}", SiteGuid)
                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}", SiteGuid)

                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}", GetUTCTime(aNewMessage.dSentOn).ToString("yyyyMMdd HH:mm:ss"))
                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}", GetUTCTime(aNewMessage.dSentOn).ToString("yyyyMMdd HH:mm:ss"))

                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}", sMessageHash)
                                .SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}", sMessageHash)
                            Catch ex As Exception
                                'Probably already exist

                            End Try
                        End With
                    Finally
                        Try
                            ReleaseComObject(oPropAccess)
                        Catch ex As Exception

                        End Try
                        oPropAccess = Nothing
                    End Try
                End If

                Try

                    ' This runs only for unsaved items. A body that was empty at the start is read
                    ' again. The copy from the start is then written back if the item's body
                    ' differs, checking HTML first, then RTF, then plain text. The item is saved
                    ' so that SaveAs writes its current state.
                    If Message.Saved = False Then
                        'Make sure there is something in the HTML and Body of the email
                        If String.IsNullOrEmpty(sHTMLBody) Then
                            If Message.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                                sHTMLBody = Message.HTMLBody
                                DebugMessage(DebugLevel.Information, "adxOutlookEvents_ItemSend, sHTMLBody was blank")
                            End If
                        End If
                        If String.IsNullOrEmpty(sPlainTextBody) Then
                            sPlainTextBody = Message.Body
                            DebugMessage(DebugLevel.Information, "adxOutlookEvents_ItemSend, sPlainTextBody was blank")
                        End If
                        If String.IsNullOrEmpty(sRTFText) Then
                            Try
                                If Message.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                                    DebugMessage(DebugLevel.Information, "adxOutlookEvents_ItemSend, sRTFBody was blank")
                                    sRTFBody = Message.RTFBody
                                    sRTFText = System.Text.Encoding.UTF8.GetString(sRTFBody)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                        Try
                            If Not String.IsNullOrEmpty(sHTMLBody) And Not Message.HTMLBody = sHTMLBody Then
                                Message.HTMLBody = sHTMLBody
                            ElseIf Not String.IsNullOrEmpty(sRTFText) And Not System.Text.Encoding.UTF8.GetString(Message.RTFBody) = sRTFText Then
                                Message.RTFBody = sRTFBody
                            ElseIf Not String.IsNullOrEmpty(sPlainTextBody) And Not Message.Body = sPlainTextBody Then
                                Message.Body = sPlainTextBody
                            End If
                        Catch ex As Exception

                        End Try

                        Try
                            Message.Save()
                        Catch ex As Exception

                        End Try

                    End If
                Catch exSaveSettings As Exception

                End Try

                'In case the item was already a .msg (i.e., the only way we identified it as an outgoing email), we're going we can UPLOAD this item right here and now, and skip the rest of the code

                Try
                    'Create a permanent temp file so that it can be attached via Outlook
                    If File.Exists(Path.Combine(Path.GetTempPath, "assignmail.msg")) Then File.Delete(Path.Combine(Path.GetTempPath, "assignmail.msg"))
                    If File.Exists(Path.Combine(Path.GetTempPath, "assignmail2.msg")) Then File.Delete(Path.Combine(Path.GetTempPath, "assignmail2.msg"))
                    If File.Exists(Path.Combine(Path.GetTempPath, "assignmail.eml")) Then File.Delete(Path.Combine(Path.GetTempPath, "assignmail.eml"))

                    ' The item is saved under fixed names in the temp folder. Leftover files from
                    ' an earlier send are deleted first, and after filing all three are deleted
                    ' again.
                    Message.SaveAs(Path.Combine(Path.GetTempPath, "assignmail.msg"))

                    Dim msSender As String = String.Empty
                    Dim sSenderDisplayAs As String = String.Empty
                    Try
                        ' Sender resolution: use the item's sender address, looking up the SMTP
                        ' address when it has no "@". Fall back to the user's own address when
                        ' that is empty. The display name comes from SentOnBehalfOfName, then
                        ' SenderName, then the part before "@", then the user's Outlook name.
                        If String.IsNullOrEmpty(Message.SenderEmailAddress) Then
                            msSender = MyOwnEmailAddress()
                            sSenderDisplayAs = MyOwnOutlookName()
                        Else
                            msSender = String.Empty
                            Try
                                msSender = Message.SenderEmailAddress
                            Catch ex As Exception
                            End Try
                            Try
                                If msSender.IndexOf("@") < 0 Then
                                    msSender = GetSMTPAddress(Message)
                                End If
                            Catch ex As Exception

                            End Try
                            If String.IsNullOrEmpty(msSender) Then
                                msSender = MyOwnEmailAddress()
                                sSenderDisplayAs = MyOwnOutlookName()
                            End If
                            Dim sSentOnBehalfOfName As String = String.Empty
                            Try
                                sSentOnBehalfOfName = Message.SentOnBehalfOfName
                            Catch ex As Exception
                            End Try
                            Dim sSenderName As String = String.Empty
                            Try
                                sSenderName = Message.SenderName
                            Catch ex As Exception
                            End Try
                            If String.IsNullOrEmpty(sSentOnBehalfOfName) Then
                                If String.IsNullOrEmpty(sSenderName) Then
                                    If String.IsNullOrEmpty(sSenderDisplayAs) Then
                                        If msSender.IndexOf("@") > -1 Then
                                            sSenderDisplayAs = msSender.Substring(0, msSender.IndexOf("@"))
                                        Else
                                            sSenderDisplayAs = MyOwnOutlookName()
                                        End If

                                    End If
                                Else
                                    sSenderDisplayAs = sSenderName
                                End If
                            Else
                                sSenderDisplayAs = sSentOnBehalfOfName
                                If sSenderDisplayAs.IndexOf("@") > -1 Then
                                    sSenderDisplayAs = sSenderDisplayAs.Substring(0, sSenderDisplayAs.IndexOf("@"))
                                End If
                            End If
                        End If
                        ' The Sender object is only consulted when no sender address was found
                        ' above. It gives the user's own address when its name matches the user's
                        ' Outlook name.
                        If Not Message.Sender Is Nothing AndAlso String.IsNullOrEmpty(msSender) Then
                            If MyOwnOutlookName() = Message.Sender.Name Then
                                msSender = MyOwnEmailAddress()
                                sSenderDisplayAs = MyOwnOutlookName()
                            Else
                                msSender = GetSMTPAddress(Message)
                                sSenderDisplayAs = Message.Sender.Name
                            End If
                        End If
                    Catch ex As Exception
                        ' Any failure while working out the sender falls back to the user's own
                        ' address and Outlook name.
                        msSender = MyOwnEmailAddress()
                        sSenderDisplayAs = MyOwnOutlookName()
                    End Try
                    Dim saveSentAt As DateTime = DateTime.MinValue
                    Try
                        saveSentAt = aNewMessage.dSentOn
                    Catch ex As Exception
                        saveSentAt = DateTime.Now
                    End Try
                    ' A sent time that is still MinValue is replaced with the current local time
                    ' before the .msg is converted.
                    If saveSentAt = DateTime.MinValue Then
                        saveSentAt = DateTime.Now
                    End If
                    ' The temp .msg is changed in place using the resolved sender, display name
                    ' and time before it is handed over for filing.
                    LanneVan.Pose.SaveSendingMsgToSentMsg(Path.Combine(Path.GetTempPath, "assignmail.msg"), msSender,
                                          sSenderDisplayAs, saveSentAt)

                    Dim bNoError As Boolean = False
                    ' HandleSentItem receives the temp file, the sender, the UTC stamp text, the
                    ' case reference and all captured bodies. bNoError is set by reference, and a
                    ' False value cancels the send.
                    HandleSentItem(Path.Combine(Path.GetTempPath, "assignmail.msg"), msSender, GetUTCTime(aNewMessage.dSentOn).ToString("yyyyMMdd HH:mm:ss"), SendTopFormCaseReference,
                                    String.Empty, sHTMLBody, sRTFBody, sRTFText, sPlainTextBody, bNoError, SetDocDate)

                    If Not bNoError Then
                        e.Cancel = True
                    End If
                    ' The temp files are deleted whether filing succeeded or not. Each delete has
                    ' its own guard, so a missing file does not stop the others.
                    Try
                        File.Delete(Path.Combine(Path.GetTempPath, "assignmail2.msg"))
                    Catch ex As Exception
                    End Try
                    Try
                        File.Delete(Path.Combine(Path.GetTempPath, "assignmail.msg"))
                    Catch ex As Exception
                    End Try
                    Try
                        File.Delete(Path.Combine(Path.GetTempPath, "assignmail.eml"))
                    Catch ex As Exception
                    End Try
                    If e.Cancel Then
                        Exit Sub
                    End If

                    Try
                        Dim GoogleWorkspace As Boolean = False
                        Try
                            ' The Google Workspace case is detected only when there is exactly one
                            ' account and its display name is exactly "google workspace" once
                            ' lower-cased. In every other case DeleteAfterSubmit is set, so
                            ' Outlook does not keep its own copy in Sent Items after sending.
                            If DalvaNia.BL.OutlookCode.objOutlookApp.Session.Accounts.Count = 1 AndAlso DalvaNia.BL.OutlookCode.objOutlookApp.Session.Accounts.Item(1).DisplayName.ToLower = "google workspace" Then
                                GoogleWorkspace = True
                            End If
                        Catch ex As Exception

                        End Try
                        If Not GoogleWorkspace Then
                            DirectCast(e.Item, Outlook.MailItem).DeleteAfterSubmit = True
                        End If
                    Catch exDelete As Exception

                    End Try

                Catch ex As Exception

                    ' Any failure while saving, converting or filing the .msg cancels the send.
                    e.Cancel = True

                End Try

                ' The send is allowed with the item already filed. The Finally below still runs on
                ' this exit.
                Exit Sub
            Catch ex As Exception
                e.Cancel = True
                Exit Sub
            Finally
                ' The dataset and the data object from the insert are released here on every exit
                ' path, including the early cancels.
                If Not dsCaseDetails Is Nothing Then
                    Try
                        dsCaseDetails.Dispose()
                    Catch ex As Exception
                    End Try
                    dsCaseDetails = Nothing
                End If

                If Not KHDataClass Is Nothing Then
                    DalvaNia.BL.DBManager.KillKHDataObject(KHDataClass)
                    KHDataClass = Nothing
                End If
            End Try
        End If

    #End Region

    End Sub


#End Region

End Class
