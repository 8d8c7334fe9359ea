Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports Microsoft.Win32.Registry
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading

Imports Microsoft.Office.Interop.Outlook
Imports DalvaNia.BL

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Outlook Events"

    ''' <summary>
    ''' Runs for each new inspector and acts only on a new, unsaved, unsent MailItem. It drops the
    ''' user's own address from the recipients and starts a timer. When the subject marks a reply or
    ''' forward, it finds the source mail from the explorer selection, or else from the active
    ''' inspector, and copies its site guid and case reference onto the new mail.
    ''' </summary>
    Private Sub adxOutlookEvents_NewInspector(sender As Object, inspector As Object, folderName As String) Handles adxOutlookEvents.NewInspector

        '************************************************************************************************************************
        '*** Event triggered by the opening of a new window. This is used to check for "Reply" or "Forward" emails to stamp with
        '*** the Evlavel properties of the original email.
        '*** NOTE: If the new or previously saved draft email already has a stored Evlavel Case Reference then do nothing, as it
        '*** will be taken care of when the email is sent and/or saved.
        '*** NOTE: "Reply" or "Forward" are detected by the Conversation Topic of the selected email being exactly matched
        '*** by the conversation topic of the new email and if the Conversation Index is listed at the start of the New mail's
        '*** Conversation Index.
        '***
        '*** *********************** VERY IMPORTANT ********************************************************************************
        '*** Because of the way Anytime Ew handles Cue Cards, it is imperitive that code within an "inspector" event like this
        '*** NEVER causes a security prompt to occur. This is because the code insists on a worker thread for an inspector Open
        '*** event. Security prompts do not work well within worker threads.
        '*** ********************** VERY IMPORTANT ********************************************************************************
        '***
        '*** THEORY ONLY BELOW ***********************************************************************************************
        '*** WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!!
        '*** With the coming of Anytime Ew, this actually may not be possible. This is because the Open Inspector event appears to
        '*** occur within a worker thread. Not that it existed prior to Anytime Ew, this code now actually is appearing to be fired
        '*** in a temporary thread. Haven't been able to prove it, but the standard operations I use to link the action to the
        '*** "Active Explorer" in the main-line do not work (or perhaps, the explorer window for the previous "thread" has been
        '*** destroyed? No way of telling). HOWEVER !!!!!! Assuming that the thread is replaced with an exact copy with the same
        '*** Conversation Index and Subject Line, then it *might* be possible to replace the old copy with the new copy. The new
        '*** copy could then be altered without raising any specific events, so may be possible to search through a recently
        '*** added mailboxes collection to find a new email exactly matching the same conversation index and subject line. A
        '*** 100% guarantee cannot be 100% guaranteed for very old emails due to distinct possibility of a matching conversation
        '*** index, but this problem should only crop up for matters 7+ years old.
        '*** WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!! WARNING !!!!
        '*** THEORY ONLY ABOVE ***********************************************************************************************
        '****************************************************************************************************
        '*** REVISION HISTORY                                                                             ***
        '***                                                                                              ***
        '*** 09Dec2014-01 - Ensured that the very latest save details were picked up.                     ***
        '*** 02Jul2014-01 - Added guard to ensure that mail being inspected was not recently sent!        ***
        '*** 01Jul2014-01 - Added email removal if "Sent" flagged prior to opening as an "inspector"     ***
        '*** 03Feb2012-01 - ADDED: Ensure the "Inspector" having an "OnOpen" is not the *active*          ***
        '***              - ADDED: window in case this is an extra thread fired by the "OnSend" event.    ***
        '*** 03Feb2012-02 - ADDED: try to find the source mail as the "active inspector"                 ***
        '****************************************************************************************************
        Dim myExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim itemObject As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim myMailItem As MailItem = Nothing
        Dim myActiveInspector As Inspector = Nothing

        Dim actingMailItem As MailItem = Nothing

        Dim myPropertyAccessor As PropertyAccessor = Nothing

        Dim sCaseReference As String = String.Empty
        Dim sCaseReference_U As String = String.Empty
        Dim sSiteGuid_U As String = String.Empty
        Dim myUserProperties As Microsoft.Office.Interop.Outlook.UserProperties = Nothing

        Dim bOKtoRun As Boolean = False

        Dim sMyStep As String = "Entering NewInspector"
        DalvaNia.BL.Debug.DebugMessage(2, sMyStep)
        Try

            sMyStep = "Get itemobject"
            itemObject = TryCast(inspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
            If itemObject Is Nothing Then
                DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": no ItemObject")
                Exit Sub
            End If

            ' A non-empty EntryID means the item has been saved before, so only brand-new
            ' compositions go on.
            If Not String.IsNullOrEmpty(itemObject.EntryID) Then
                DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": New Mail has Entry ID")
                Exit Sub
            End If

            ' An item already marked as sent is never stamped.
            If itemObject.Sent Then
                DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": New Mail flagged as ""already sent""")
                Exit Sub
            End If
            '****************************************************************************************************************
            '*** Eliminate multiple recipients to avoid unitentional reply to self, as observed in Aug2013 events
            '****************************************************************************************************************
            Try
                ' Removing the user's own address only runs when the mail has no sender address or
                ' the sender is the user. Any other sender sets the count to 0 and skips the loop.
                ' The loop also needs more than one recipient at the start.
                Dim iRecipCount As Integer = itemObject.Recipients.Count
                Dim i As Integer = iRecipCount
                ' If the own address is Nothing or cannot be read, the outer Catch skips the whole
                ' removal silently.
                Dim sMyOwnEmailAddress As String = OutlookCode.MyOwnEmailAddress.ToLower
                If Not String.IsNullOrEmpty(itemObject.SenderEmailAddress) Then
                    If sMyOwnEmailAddress <> itemObject.SenderEmailAddress.ToLower Then
                        iRecipCount = 0
                    End If
                End If
                If iRecipCount > 1 Then
                    ' Walks from the last recipient down to 1 because Recipients is 1-based and
                    ' Remove shifts later entries down. Counting upwards would skip the entry
                    ' after each removal.
                    Do While i > 0
                        Dim sMylatestSMTP As String = String.Empty
                        Try
                            ' A recipient whose SMTP address cannot be read is left in place.
                            sMylatestSMTP = OutlookCode.GetSMTPAddress(itemObject.Recipients.Item(i)).ToLower
                        Catch ex As System.Exception
                            sMylatestSMTP = String.Empty
                        End Try
                        If Not String.IsNullOrEmpty(sMylatestSMTP) Then
                            ' Both sides are lower-cased, so the match ignores case. Every match
                            ' is removed, so if all recipients are the user's own address the mail
                            ' ends up with none.
                            If sMylatestSMTP = sMyOwnEmailAddress Then
                                itemObject.Recipients.Remove(i)
                            End If
                        End If
                        i = i - 1
                    Loop
                End If
            Catch
                ' Ignore errors
            End Try
            '****************************************************************************************************************
            '*** Put a timer in place to check occasionally in case the sender has chaned the recipients 
            '****************************************************************************************************************
            Dim oDrillTimer As New System.Windows.Forms.Timer()
            ' The timer starts before the reply test. It therefore runs for every new unsaved,
            ' unsent mail, including ones that leave at the subject check below. A Windows Forms
            ' timer ticks through the message loop of the thread that created it.
            AddHandler oDrillTimer.Tick, New System.EventHandler(AddressOf mtComposer_Tick)
            ' Tagged with the inspector, the tick keeps it running while a composer is open.
            oDrillTimer.Tag = inspector
            ' monitor the item once every two seconds
            oDrillTimer.Interval = 2000
            oDrillTimer.Start()
            '****************************************************************************************************************
            Try
                '****************************************************************************************************************
                '*** If this is a Reply or Forward then am going to need a copy of the Conversation Topic to continue
                '****************************************************************************************************************
                sMyStep = "check the subject to see whether this is a ""forward"" or a  ""reply"""
                If Not itemObject.Subject Is Nothing Then
                    ' The subject must start with "re:" or "fw:", ignoring case under the current
                    ' culture, or the method exits. "RE: Lease" and "FW: Lease" pass, but "Fwd:
                    ' Lease" and localized prefixes do not. A Nothing subject, or an error here,
                    ' skips the test and carries on.
                    If itemObject.Subject.IndexOf("re:", 0, System.StringComparison.CurrentCultureIgnoreCase) <> 0 AndAlso _
                            itemObject.Subject.IndexOf("fw:", 0, System.StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                        '****************************************************************************************************************
                        '*** Must be a Reply or Forward to auto-insert email properties
                        '****************************************************************************************************************
                        DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": New Mail is not a ""forward"" or a  ""reply""")
                        Exit Sub
                    End If
                End If
            Catch
                '****************************************************************************************************************
                '*** If can't successfully check subject line then continue searching for the original mail item
                '****************************************************************************************************************
            End Try
            bOKtoRun = True

            sMyStep = "Check active window"
            Try
                ' Setting bOKtoRun to False here does not end processing. It skips the explorer
                ' path and falls through to the ActiveInspector attempt below.
                If TypeName(HostApplication.ActiveWindow) = "Inspector" Then
                    ' Careful !!! Inspector may have already been opened, may be the active window when inspector opens due to a send, 
                    ' and multiple "inspector" events may be raised for the new window
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": Active Window is already an Inspector, don't continue checking")
                    bOKtoRun = False
                End If
            Catch

            End Try

            sMyStep = "Check active explorer"
            If bOKtoRun Then
                If HostApplication.ActiveExplorer Is Nothing Then
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": No Active Explorer")
                    bOKtoRun = False
                End If
            End If

            sMyStep = "Check active explorer object type"
            If bOKtoRun Then
                myExplorer = TryCast(HostApplication.ActiveExplorer, Microsoft.Office.Interop.Outlook.Explorer)

                If myExplorer Is Nothing Then
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": No Active Explorer")
                    bOKtoRun = False
                End If
            End If

            sMyStep = "Ensure single selection"
            If bOKtoRun Then
                ' The source is taken from the explorer only when exactly one item is selected.
                If myExplorer.Selection.Count <> 1 Then
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": Zero or Multiple selected items in Active Explorer")
                    bOKtoRun = False
                End If
            End If

            sMyStep = "Ensure selected item is a mailitem"
            If bOKtoRun Then

                ' Need to make sure that the latest version is being used - 9 dec 2014
                If Not inspector Is Nothing AndAlso TypeOf inspector Is Inspector AndAlso _
                        Not (TryCast(inspector, Microsoft.Office.Interop.Outlook.Inspector)).CurrentItem Is Nothing AndAlso _
                        TypeOf (TryCast(inspector, Microsoft.Office.Interop.Outlook.Inspector)).CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                    ' The selected item is taken only when the new mail already has a subject and
                    ' a conversation index. Otherwise myMailItem stays Nothing and the explorer
                    ' path fails.
                    Dim imMailItem As MailItem = TryCast(CType(inspector, Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                    If Not String.IsNullOrEmpty(imMailItem.Subject) And Not String.IsNullOrEmpty(imMailItem.ConversationIndex) Then
                        myMailItem = TryCast(myExplorer.Selection(1), Microsoft.Office.Interop.Outlook.MailItem)
                    End If
                    imMailItem = Nothing
                End If

                If myMailItem Is Nothing Then
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": Selected Item is not a MailItem")
                    bOKtoRun = False
                End If
            End If

            sMyStep = "Check Conversation Topic"
            If bOKtoRun Then
                If Not myMailItem Is Nothing AndAlso Not itemObject Is Nothing AndAlso _
                        Not myMailItem.ConversationTopic Is Nothing AndAlso Not itemObject.ConversationTopic Is Nothing AndAlso _
                        Not String.IsNullOrEmpty(myMailItem.ConversationTopic) Then
                    ' The topics must match exactly. A missing or empty source topic, or a Nothing
                    ' topic on the new mail, also fails this path.
                    If itemObject.ConversationTopic <> myMailItem.ConversationTopic Then
                        DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": Conversation Topic does not match")
                        bOKtoRun = False
                    End If
                Else
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": unable to get Conversation Topic as some objects are not set")
                    bOKtoRun = False
                End If
            End If

            If bOKtoRun Then
                If Not myMailItem Is Nothing AndAlso Not itemObject Is Nothing AndAlso _
                       Not myMailItem.ConversationIndex Is Nothing AndAlso Not itemObject.ConversationIndex Is Nothing AndAlso _
                       Not String.IsNullOrEmpty(myMailItem.ConversationIndex) Then
                    ' The new mail's conversation index must begin with the source's. A source
                    ' index of "01AB" matches a new index of "01AB0C" but not "0C01AB". An empty
                    ' source index fails this path.
                    If itemObject.ConversationIndex.IndexOf(myMailItem.ConversationIndex) <> 0 Then
                        DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": Conversation Index does not matcj")
                        bOKtoRun = False
                    End If
                Else
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": unable to get Conversation Index as some objects are not set")
                    bOKtoRun = False
                End If
            End If

            '****************************************************************************************************************
            '****************************************************************************************************************
            '*** If I manage to find the orginal email successfully at this point then fetch the KH Properties and apply to the
            '*** email being inspected. If not successul then try again using "ActiveInspector". If a reply is being typed, the
            '*** "ActiveInspector" may succeed (if the original is in a separate window). If a reply to a meeting request or a
            '*** forward is being typed, the "ActiveInspector" will not successfully find the original mail and autoKH property
            '*** stamping will not occur for a REPLY to a meeting request or for a FORWARD. This was working and the
            '*** myMailItem was correctly set as we fall through into the "fetch of the Property Accessor"
            '****************************************************************************************************************
            sMyStep = "Fetch Property Accessor"
            If bOKtoRun Then
                '****************************************************************************************************************
                '*** Already known to be correctly set (see preceding code lines)
                '****************************************************************************************************************
                myPropertyAccessor = myMailItem.PropertyAccessor
            Else
                ' Fallback: the item in the active inspector is tried as the source, which covers
                ' a reply started from an open mail window.
                sMyStep = "Try Again using ""ActiveInspector"""
                '****************************************************************************************************************
                '*** Try again using "ActiveInspector"!!!!
                '****************************************************************************************************************
                bOKtoRun = True
                Try
                    myActiveInspector = HostApplication.ActiveInspector
                Catch

                End Try

                If myActiveInspector Is Nothing Then
                    bOKtoRun = False
                End If

                If bOKtoRun Then
                    Try
                        If Not inspector Is Nothing AndAlso TypeOf inspector Is Inspector AndAlso _
                                Not (TryCast(inspector, Microsoft.Office.Interop.Outlook.Inspector)).CurrentItem Is Nothing AndAlso _
                                TypeOf (TryCast(inspector, Microsoft.Office.Interop.Outlook.Inspector)).CurrentItem Is Microsoft.Office.Interop.Outlook.MailItem Then
                            Dim imMailItem As MailItem = TryCast(CType(inspector, Inspector).CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                            If Not String.IsNullOrEmpty(imMailItem.Subject) And Not String.IsNullOrEmpty(imMailItem.ConversationIndex) Then
                                actingMailItem = TryCast(myActiveInspector.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem)
                            End If
                            imMailItem = Nothing
                        End If
                    Catch
                        '****************************************************************************************************************
                        '*** Error fetching MailItem from myActiveInspector.CurrentItem
                        '****************************************************************************************************************
                    End Try
                    If actingMailItem Is Nothing Then
                        bOKtoRun = False
                    End If
                End If

                ' If the active inspector already shows the new mail, there is no separate
                ' original, and the send routine is left to handle it.
                If bOKtoRun AndAlso actingMailItem Is itemObject Then
                    '****************************************************************************************************************
                    '*** If find itemObject as the "source inspector" then this cannot be a "reply" and we'll let the "send"
                    '*** routine pick up changes if necessary.
                    '****************************************************************************************************************
                    bOKtoRun = False
                End If

                If bOKtoRun Then
                    If itemObject.ConversationTopic Is Nothing Then
                        '****************************************************************************************************************
                        '*** Must have a conversation topic to find the source email
                        '****************************************************************************************************************
                        bOKtoRun = False
                    ElseIf Not actingMailItem.ConversationTopic Is Nothing AndAlso _
                            itemObject.ConversationTopic <> actingMailItem.ConversationTopic Then
                        '****************************************************************************************************************
                        '*** Must have the EXACT same conversation topic to be a reply or a forward
                        '****************************************************************************************************************
                        bOKtoRun = False
                    End If
                End If

                If bOKtoRun Then
                    If itemObject.ConversationIndex Is Nothing Then
                        '****************************************************************************************************************
                        '*** Must have a conversation index to find the source email
                        '****************************************************************************************************************
                        bOKtoRun = False
                    ElseIf Not actingMailItem.ConversationIndex Is Nothing AndAlso _
                        itemObject.ConversationIndex.IndexOf(actingMailItem.ConversationIndex) <> 0 Then
                        '****************************************************************************************************************
                        '*** Must have the same conversation index or the same start to the conversation index to be either a
                        '*** reply or forward
                        '****************************************************************************************************************
                        bOKtoRun = False
                    End If
                End If

                If bOKtoRun Then
                    sMyStep = "Fetch Property Accessor"
                    myPropertyAccessor = actingMailItem.PropertyAccessor
                    If Not myMailItem Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(myMailItem)
                        Catch
                        End Try
                        myMailItem = Nothing
                    End If
                End If
            End If

            If bOKtoRun Then

                ' Without an accessor the header properties cannot be read, so the method exits.
                If myPropertyAccessor Is Nothing Then
                    DalvaNia.BL.Debug.DebugMessage(2, sMyStep + ": No Property Accessor retrieved")
                    Exit Sub
                End If
                '***********************************************************************************
                '*** Get properties if they exist and update Call Reference on decision letter
                '***********************************************************************************
                sMyStep = "Get and Set Evlavel Properties"
                ' The X- prefixed name is read first, and the unprefixed one only when it is
                ' empty. These property names, closing brace included, must match the strings used
                ' for writing and deleting below character for character.
                sSiteGuid_U = BL.OutlookCode.GetStringProperty(myPropertyAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                If String.IsNullOrEmpty(sSiteGuid_U) Then
                    sSiteGuid_U = BL.OutlookCode.GetStringProperty(myPropertyAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                End If
                sCaseReference_U = BL.OutlookCode.GetStringProperty(myPropertyAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                If String.IsNullOrEmpty(sCaseReference_U) Then
                    sCaseReference_U = BL.OutlookCode.GetStringProperty(myPropertyAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                End If

            End If

            ' A source without a site guid stamp is treated as coming from this site, so it takes
            ' the first branch below.
            If String.IsNullOrEmpty(sSiteGuid_U) Then
                sSiteGuid_U = BL.OutlookCode.SiteGuid
            End If
            ' The source is read only when the reply checks above passed, and the explorer
            ' selection is read before the ActiveInspector item. A CaseReference user property
            ' overrides the header value.
            If sSiteGuid_U = BL.OutlookCode.SiteGuid Then
                If bOKtoRun AndAlso Not myMailItem Is Nothing Then
                    Try
                        myUserProperties = myMailItem.UserProperties
                    Catch
                    End Try
                    Try
                        sCaseReference = BL.OutlookCode.GetOProp(myUserProperties, "CaseReference")
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(sCaseReference) Then
                        sCaseReference_U = sCaseReference
                    End If
                    If Not myUserProperties Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(myUserProperties)
                        Catch ex As System.Exception
                            System.Diagnostics.Debug.Print(ex.Message)
                        End Try
                        myUserProperties = Nothing
                    End If
                ElseIf bOKtoRun AndAlso Not actingMailItem Is Nothing Then
                    Try
                        myUserProperties = actingMailItem.UserProperties
                    Catch
                    End Try
                    Try
                        sCaseReference = BL.OutlookCode.GetOProp(myUserProperties, "CaseReference")
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(sCaseReference) Then
                        sCaseReference_U = sCaseReference
                    End If
                    If Not myUserProperties Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(myUserProperties)
                        Catch ex As System.Exception
                            System.Diagnostics.Debug.Print(ex.Message)
                        End Try
                        myUserProperties = Nothing
                    End If
                End If
            Else
                ' Foreign site guid: a CaseReference user property on the source replaces both the
                ' case reference and the site guid with local values. The mail is then treated as
                ' this site's and is not cleared below.
                If Not myMailItem Is Nothing Then
                    Try
                        myUserProperties = myMailItem.UserProperties
                    Catch
                    End Try
                    Try
                        sCaseReference = BL.OutlookCode.GetOProp(myUserProperties, "CaseReference")
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(sCaseReference) Then
                        sCaseReference_U = sCaseReference
                        sSiteGuid_U = BL.OutlookCode.SiteGuid
                    End If
                    If Not myUserProperties Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(myUserProperties)
                        Catch ex As System.Exception
                            System.Diagnostics.Debug.Print(ex.Message)
                        End Try
                        myUserProperties = Nothing
                    End If
                ElseIf Not actingMailItem Is Nothing Then
                    Try
                        myUserProperties = actingMailItem.UserProperties
                    Catch
                    End Try
                    Try
                        sCaseReference = BL.OutlookCode.GetOProp(myUserProperties, "CaseReference")
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(sCaseReference) Then
                        sCaseReference_U = sCaseReference
                        sSiteGuid_U = BL.OutlookCode.SiteGuid
                    End If
                    If Not myUserProperties Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(myUserProperties)
                        Catch ex As System.Exception
                            System.Diagnostics.Debug.Print(ex.Message)
                        End Try
                        myUserProperties = Nothing
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(sSiteGuid_U) Then
                If sSiteGuid_U <> BL.OutlookCode.SiteGuid Then
                    '*************************************************************************************************
                    '*** MUST NOT inherit properties from a DIFFERENT VERSION of KHOutLook!!!! It's old / clapped out!!
                    '*************************************************************************************************
                    Try
                        ' A site guid other than the local one can only come from the property
                        ' accessor reads above, so myPropertyAccessor is set here. It belongs to
                        ' the source mail, not to the new one.
                        myPropertyAccessor.DeleteProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                    Catch
                    End Try
                    Try
                        myPropertyAccessor.DeleteProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                    Catch
                    End Try
                    Try
                        ' myPropertyAccessor is not set to Nothing after this release, so the
                        ' Finally block releases it again inside its own Try. Keep that Try if
                        ' this changes.
                        Marshal.ReleaseComObject(myPropertyAccessor)
                    Catch
                    End Try

                    ' The new mail's own user properties are all cleared so nothing from a foreign
                    ' site's stamp stays on it. The method then exits without stamping.
                    Try
                        Try
                            myUserProperties = itemObject.UserProperties
                        Catch
                        End Try
                        If Not myUserProperties Is Nothing Then
                            Try
                                ' Removing index 1 until Count reaches 0 avoids skipping entries
                                ' as the 1-based collection shifts down after each removal. Any
                                ' error ends the loop and leaves the rest in place.
                                While myUserProperties.Count > 0
                                    myUserProperties.Remove(1)
                                End While
                            Catch
                            End Try
                            Try
                                Marshal.ReleaseComObject(myUserProperties)
                            Catch
                            End Try
                            myUserProperties = Nothing
                        End If
                    Catch

                    End Try
                    Exit Sub
                End If
            End If

            Try
                If Not myPropertyAccessor Is Nothing Then
                    Marshal.ReleaseComObject(myPropertyAccessor)
                End If
            Catch
            End Try

            ' Without a case reference there is nothing to stamp.
            If String.IsNullOrEmpty(sCaseReference_U) Then
                '*************************************************************************************************
                '*** No Case Reference = no key case properties = no point continuing!
                '*************************************************************************************************
                Exit Sub
            End If
            '*************************************************************************************************
            '*** Key Reference exists so find the Property Accessor again (most likely to replace exact property
            '*** as it appears it may be removed or replaced by the Outlook API!!!!!!!
            '*************************************************************************************************
            myPropertyAccessor = itemObject.PropertyAccessor

            ' When no CaseReference user property was found, the reference came only from the
            ' header properties. Stamping then needs HasExistingCasesItemOnly to return True for
            ' the source item, and both checks apply when both items are set.
            If Not myMailItem Is Nothing Then
                If String.IsNullOrEmpty(sCaseReference) AndAlso Not OutlookCode.HasExistingCasesItemOnly(myMailItem) Then
                     Exit Sub
                End If
            End If
            If Not actingMailItem Is Nothing Then
                If String.IsNullOrEmpty(sCaseReference) AndAlso Not OutlookCode.HasExistingCasesItemOnly(actingMailItem) Then
                     Exit Sub
                End If
            End If
            Try
                ' Only the X- prefixed names are written, although both spellings are read above.
                ' Errors are ignored and nothing is saved here, so the values stay on the unsaved
                ' draft.
                myPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}", sSiteGuid_U)
            Catch

            End Try
            Try
                myPropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", sCaseReference_U)
            Catch

            End Try
            '**********************************************************
            '*** Save latest CaseReference
            '**********************************************************
            frmSendTop.RFRACaseCode = sCaseReference_U
            DalvaNia.BL.Debug.DebugMessage(2, "frmSendTop.RFRACaseCode set to " + RedemptionCode.CheckString(sCaseReference_U))

        Catch ex As System.Exception
            DalvaNia.BL.Debug.DebugMessage(2, sMyStep, ex)
        Finally
            ' Every Exit Sub inside the Try passes through here, so each COM reference taken above
            ' is released on every path.
            DalvaNia.BL.Debug.DebugMessage(2, "Releasing COM objects - START")
            If Not myUserProperties Is Nothing Then
                Try
                    Marshal.ReleaseComObject(myUserProperties)
                Catch
                End Try
                myUserProperties = Nothing
            End If
            If Not myPropertyAccessor Is Nothing Then
                Try
                    Marshal.ReleaseComObject(myPropertyAccessor)
                Catch
                End Try
                myPropertyAccessor = Nothing
            End If
            If Not actingMailItem Is Nothing Then
                Try
                    Marshal.ReleaseComObject(actingMailItem)
                Catch
                End Try
                actingMailItem = Nothing
            End If
            If Not myActiveInspector Is Nothing Then
                Try
                    Marshal.ReleaseComObject(myActiveInspector)
                Catch
                End Try
                myActiveInspector = Nothing
            End If
            If Not myMailItem Is Nothing Then
                Try
                    Marshal.ReleaseComObject(myMailItem)
                Catch
                End Try
                myMailItem = Nothing
            End If
            If Not myExplorer Is Nothing Then
                Try
                    Marshal.ReleaseComObject(myExplorer)
                Catch
                End Try
                myExplorer = Nothing
            End If
            If Not itemObject Is Nothing Then
                Try
                    Marshal.ReleaseComObject(itemObject)
                Catch
                End Try
                itemObject = Nothing
            End If
            DalvaNia.BL.Debug.DebugMessage(2, "Releasing COM objects - END")
        End Try

    End Sub

    ''' <summary>
    ''' Runs on each selection change. It drops the tracked CurrentAppt, then strips "[EXTERNAL]"
    ''' from the subject of a single selected Inbox mail when the user's own address has the domain
    ''' tested below.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerSelectionChange(sender As Object, explorer As Object) Handles adxOutlookEvents.ExplorerSelectionChange
        '*************************************************************************************************************************
        '*** Selected another Appointment or Mail in Outlook? Can null the currently tracked CurrentAppt and re-assign
        '*************************************************************************************************************************
        If Not Globals.goEventHandler.CurrentAppt Is Nothing Then
            Try
                ' The tracked appointment is released and cleared on every selection change,
                ' whatever is now selected.
                Marshal.ReleaseComObject(Globals.goEventHandler.CurrentAppt)
            Catch
            End Try
            Globals.goEventHandler.CurrentAppt = Nothing
        End If
        '*************************************************************************************************************************
        '*** 30Nov2016 HACK - for DrabeVel ONLY - remove "EXTERNAL" but leave space for it!
        '*************************************************************************************************************************
        If Not explorer Is Nothing AndAlso Not explorer.CurrentFolder() Is Nothing AndAlso Not Globals.goEventHandler Is Nothing Then
            Dim myCurrNAme As String = String.Empty
            Try
                myCurrNAme = explorer.CurrentFolder.Name
            Catch
            End Try
            ' The folder display name must equal "Inbox" exactly, case included.
            If Not String.IsNullOrEmpty(myCurrNAme) AndAlso myCurrNAme = "Inbox" Then
                If Not explorer.Selection Is Nothing AndAlso explorer.selection.count = 1 Then
                    ' Matches when the domain appears anywhere in the own address, ignoring case.
                    If BL.OutlookCode.MyOwnEmailAddress.IndexOf("@drabevel.com", 0, System.StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        Try
                            Dim v As MailItem = TryCast(explorer.Selection.Item(1), Microsoft.Office.Interop.Outlook.MailItem)
                            ' The tag match is case-sensitive. Every occurrence is removed and
                            ' only the ends are trimmed, so "[EXTERNAL] Re: Lease" becomes "Re:
                            ' Lease", but "Re: [EXTERNAL] Lease" becomes "Re:  Lease" with two
                            ' spaces. A Nothing subject throws and is ignored.
                            If Not v Is Nothing AndAlso v.Subject.IndexOf("[EXTERNAL]") >= 0 Then
                                v.Subject = v.Subject.Replace("[EXTERNAL]", "").Trim()
                                ' Save runs only when the tag was found, so after the first
                                ' cleanup the same mail is not saved again on later selections.
                                v.Save()
                            End If
                        Catch
                        End Try
                    End If
                End If
            ElseIf Not String.IsNullOrEmpty(myCurrNAme) AndAlso myCurrNAme = "Calendar" Then
                Try
                    If explorer.Selection Is Nothing Then
                        Exit Sub
                    End If

                    If explorer.Selection.Count <> 1 Then
                        Exit Sub
                    End If

                    ' A selected item that is not an appointment makes CType throw, and the Catch
                    ' ignores it.
                    Dim myAppt As AppointmentItem = CType(explorer.selection.item(1), Microsoft.Office.Interop.Outlook.AppointmentItem)
                    If Not myAppt Is Nothing Then
                        Dim myTempSubject As String = myAppt.Subject
                    End If

                Catch
                End Try
            End If
        End If
    End Sub

#End Region

End Class
