' Runs one deferred "assign items" action from an Outlook explorer when a one-shot timer fires. It
' first brings the add-in into a usable state: after a pending reset or while working offline it
' logs on again and re-checks settings, database compatibility and blob storage. Then it opens the
' database connection and gathers the selected mail and report items into an EnumListProgressCount
' held by a BackgroundThread. It runs that object's DoWork synchronously on the oDH dispatcher.
' Afterwards it may stamp a case reference onto the selection, writes track references back to
' each saved item, and releases the COM objects it opened.
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Net.Mail
Imports AttachmentSave.Data
Imports AttachmentSave.AddinHelper
Imports GalvoNix
Imports DalvaNia.BL
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports KHCommonControls.SharedProc
Imports KHAzureAuthentication
Imports KHFileShare.FileShareEncryption
Imports KHAzureFunctions
Imports GarlaZo
Imports Microsoft.Win32


Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Handles the tick of oExplorerAssignAtt, so the work runs once after the timer started
    ''' elsewhere elapses, not inside the event that started it. The timer is torn down first, so a
    ''' slow run (dialogs, logon, COM calls) cannot be re-entered by a second tick.
    ''' </summary>
    Private Sub oExplorerAssignAtt_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oExplorerAssignAtt.Tick
        If Not oExplorerAssignAtt Is Nothing Then
            ' The timer's Tag is read before the field is cleared. It is later handed on as
            ' elpc.nControlTag, so whoever starts the timer must put an integer there.
            Dim iEnumCount As Integer = oExplorerAssignAtt.Tag

            If Not oExplorerAssignAtt Is Nothing Then
                Try
                    ' Stretching the interval, stopping, disabling and finally dropping the
                    ' reference are each guarded separately, so a failure in one step does not
                    ' stop the rest. The field is Nothing afterwards, so this timer can never fire
                    ' this handler again.
                    oExplorerAssignAtt.Interval = 1000000
                Catch
                End Try
                Try
                    oExplorerAssignAtt.Stop()
                Catch
                End Try
                Try
                    oExplorerAssignAtt.Enabled = False
                Catch
                End Try
                Try
                    oExplorerAssignAtt = Nothing
                Catch
                End Try
            End If
            Dim it As Object = Nothing
            Dim oMI As Outlook.MailItem = Nothing
            Dim oRI As Outlook.ReportItem = Nothing
            Dim oSelection As Outlook.Selection = Nothing
            Dim oExplorer As Outlook.Explorer = Nothing

            ' A pending reset clears the cached Azure e-mail, the shared KHData state, the logon
            ' handler and both settings stores before logging on again. Every later check then
            ' runs against fresh state.
            If DBManager.MustReset Then
                AzureEmailAddress = String.Empty

                GalvoNix.KHData.FullReset(True)

                ComponentLogon.LogonHandler.Reset()

                ResetSettings()

                NetworkSecurity.ResetSettings()

                Try
                    ' A failed logon is swallowed here on purpose. Whether logon really succeeded
                    ' is decided further down by checking whether sHandler is still empty.
                    ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
                Catch objException As Exception

                End Try

                ' Each of these three checks ends the whole handler on failure, with no further
                ' message from this method. Nothing has been collected yet at this point, so
                ' nothing needs releasing.
                If Not GetGlobalOutlookSettings() Then Exit Sub

                If Not DBManager.IsDBCompatible() Then Exit Sub

                If Not CheckAzureBlobStorage() Then Exit Sub

                ' There is still no handler code after the logon attempt. Two fallbacks are tried
                ' in order: the current handler code already known to the KHData object, then a
                ' second logon that names the add-in and passes AzureEmailAddress.
                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    Dim objKD As KHData = Nothing
                    Dim bRetVal As Boolean = False
                    Try
                        objKD = DBManager.GetGalvoNixObject()

                        If Not String.IsNullOrEmpty(objKD.CurrentHandlerCode) Then
                            ComponentLogon.LogonHandler.sHandler = objKD.CurrentHandlerCode
                            bRetVal = True
                        Else
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bRetVal = True
                                End If
                            Catch objException2 As Exception

                            End Try
                        End If
                    Catch objException As Exception
                    Finally
                        ' The KHData object is disposed whether or not either fallback worked.
                        ' Only bRetVal carries the outcome out of this block.
                        If objKD IsNot Nothing Then
                            Try
                                objKD.Dispose()
                            Catch
                            End Try
                            objKD = Nothing
                        End If
                    End Try

                    ' If neither fallback produced a handler, the user is told to log in and the
                    ' assignment is abandoned.
                    If Not bRetVal Then
                        MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
                        Exit Sub
                    End If
                End If
                Try
                    ' Any failure in SetAddinLocation is ignored, so it cannot block the
                    ' assignment.
                    SetAddinLocation()
                Catch ex As Exception
                End Try
            End If

            ' The "No" button is the default (vbDefaultButton2), so pressing Enter keeps the user
            ' offline and ends the handler. Only an explicit Yes goes on to reconnect.
            If gbOffline = True Then
                If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbNewLine & vbNewLine & "Do you wish to connect to Evlavel now?", vbQuestion + vbDefaultButton2 + vbYesNo, "You are working Offline") <> vbYes Then Exit Sub
                ' The offline flag is cleared before reconnecting. This path repeats the
                ' reset-and-logon sequence, except that ResetSettings and
                ' NetworkSecurity.ResetSettings are not called.
                gbOffline = False
                AzureEmailAddress = String.Empty

                GalvoNix.KHData.FullReset(True)

                ComponentLogon.LogonHandler.Reset()

                Try
                    ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
                Catch objException As Exception

                End Try

                If Not GetGlobalOutlookSettings() Then Exit Sub

                If Not DBManager.IsDBCompatible() Then Exit Sub

                If Not CheckAzureBlobStorage() Then Exit Sub

                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    Dim objKD As KHData = Nothing
                    Dim bRetVal As Boolean = False
                    Try
                        objKD = DBManager.GetGalvoNixObject()

                        If Not String.IsNullOrEmpty(objKD.CurrentHandlerCode) Then
                            ComponentLogon.LogonHandler.sHandler = objKD.CurrentHandlerCode
                            bRetVal = True
                        Else
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bRetVal = True
                                End If
                            Catch objException2 As Exception

                            End Try
                        End If
                    Catch objException As Exception
                    Finally
                        If objKD IsNot Nothing Then
                            Try
                                objKD.Dispose()
                            Catch
                            End Try
                            objKD = Nothing
                        End If
                    End Try

                    If Not bRetVal Then
                        MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
                        Exit Sub
                    End If
                End If
                Try
                    SetAddinLocation()
                Catch ex As Exception
                End Try
            End If

            ' This compatibility check runs on every tick, even after the branches above have
            ' already checked it. If the check fails, the handler ends with no message from this
            ' method.
            If DBManager.IsDBCompatible() Then
                ' If the connection cannot be opened, the user is warned and the shared KHData
                ' state is fully reset, so the next attempt starts from scratch.
                If Not DBManager.OpenDBConnection() Then
                    MsgBox("Unable to connect to Evlavel Case. Check your network connection. Then try again.", vbExclamation, "Network or connectivity problem")
                    GalvoNix.KHData.FullReset(True)
                    Exit Sub
                End If

                ' The handler ends quietly if gbOffline is set again by the time the connection
                ' has been opened.
                If gbOffline Then Exit Sub
            Else
                Exit Sub
            End If

            oRI = Nothing
            oMI = Nothing
            oSelection = Nothing
            oExplorer = Nothing

            ' elpc carries everything the worker needs: the collected items, the Sent Items flag,
            ' the owner window handle and the timer's tag value. sCurrentAction is also read in
            ' the error message below.
            Dim elpc As New EnumListProgressCount
            elpc.colEnumList = Nothing
            elpc.sCurrentAction = ""
            elpc.bSentItems = False
            elpc.hWnd = IntPtr.Zero
            elpc.nControlTag = iEnumCount

            Try
                Try
                    ' Check for outbox
                    Dim sOutboxName As String = OutlookCode.OutboxFolder.Name
                    ' Outbox detection compares folder display names, not folder identity. Any
                    ' folder whose name matches the Outbox's name is refused too. If either name
                    ' cannot be read, the check is skipped and the assignment goes on.
                    Dim sCurrentFolder As String = OutlookCode.objOutlookApp.ActiveExplorer().CurrentFolder.Name
                    If sOutboxName = sCurrentFolder Then
                        MsgBox("You cannot assign items from your Outbox." & vbNewLine & vbNewLine & "Please wait until the item is sent", vbInformation, "Cannot assign e-mail")
                        Exit Sub
                    End If
                Catch
                End Try

                ' Pending Windows messages are pumped before the active explorer and its selection
                ' are read.
                System.Windows.Forms.Application.DoEvents()

                oExplorer = OutlookCode.objOutlookApp.ActiveExplorer()

                ' Two sources are tried for the owner window handle: first the active window, then
                ' the explorer itself. If both fail, hWnd stays IntPtr.Zero.
                If elpc.hWnd = IntPtr.Zero Then
                    Try
                        elpc.hWnd = OLEWindow.GetHwnd(OutlookCode.objOutlookApp.ActiveWindow())
                    Catch ex As Exception

                    End Try
                End If
                If elpc.hWnd = IntPtr.Zero Then
                    Try
                        elpc.hWnd = OLEWindow.GetHwnd(oExplorer)
                    Catch
                    End Try
                End If

                Try
                    ' The Sent Items flag is set only when the current folder's MAPIOBJECT is the
                    ' same reference as the Sent Items folder's. Any error leaves the flag False,
                    ' and the items are then handled as ordinary mail.
                    If oExplorer.CurrentFolder.MAPIOBJECT Is OutlookCode.SentItemsFolder.MAPIOBJECT Then
                        elpc.bSentItems = True
                    End If
                Catch ex As Exception

                End Try

                oSelection = oExplorer.Selection

                Dim bGotSentItem As Boolean = False

                ' With an empty selection nothing is collected and the dialog is not run.
                If oSelection.Count >= 1 Then
                    Dim oBT As BackgroundThread
                    oBT = New BackgroundThread
                    oBT.elpc = elpc

                    ' Mail items and report items go into separate lists. Later steps handle the
                    ' two kinds differently, and both lists are read again during cleanup.
                    oBT.elpc.colEnumList = New List(Of AttachmentObject)
                    oBT.elpc.colReportItemEnumList = New List(Of AttachmentObject)
                    For Each it In oSelection
                        ' Selected items that are neither MailItem nor ReportItem (for example
                        ' meetings or contacts) are silently skipped.
                        oMI = TryCast(it, Outlook.MailItem)
                        If oMI IsNot Nothing Then
                            bGotSentItem = False
                            Dim sEntryID As String = String.Empty
                            Try
                                ' If the EntryID cannot be read, it stays an empty string; the
                                ' item is still collected.
                                sEntryID = oMI.EntryID
                            Catch
                            End Try

                            Try
                                ' A single attached file ending in .khfs, in any letter case,
                                ' diverts the whole action to a file-sharing import. Errors while
                                ' walking the attachments are ignored.
                                For Each oAtt As Outlook.Attachment In oMI.Attachments
                                    'if we have an encrypted .khfs file attached to the email then we need to import this in to our lists
                                    If oAtt.FileName.EndsWith(".khfs", StringComparison.CurrentCultureIgnoreCase) Then
                                        OutlookCode.FileSharingImport(oAtt)
                                        ' This leaves the entire handler, not just the loop. Items
                                        ' already collected are never shown in the dialog, and the
                                        ' track-reference and release steps at the end are
                                        ' skipped.
                                        Exit Sub
                                    End If
                                Next
                            Catch
                            End Try

                            Dim oAttachObj As New AttachmentObject
                            oAttachObj.sEntryID = sEntryID
                            oAttachObj.oOrgMailItem = oMI
                            Try
                                ' The RDO item is fetched only to find out whether the message is
                                ' encrypted, judged by whether its COM type name contains
                                ' "encrypted" in any case.
                                oAttachObj.oRDOItem = RedemptionCode.GetRDOItem(oMI)

                                If Not oAttachObj.oRDOItem Is Nothing Then
                                    If TypeName(oAttachObj.oRDOItem).ToString.ToLower.Contains("encrypted") Then
                                        If oBT.elpc.bSentItems Then
                                            Dim orig As Object = Nothing
                                            Try
                                                ' In Sent Items an encrypted message is decrypted
                                                ' first, so the sent-item preparation works on
                                                ' readable content. If decryption fails, orig stays
                                                ' Nothing and that Nothing is what gets passed on.
                                                orig = oAttachObj.oRDOItem.GetDecryptedMessage
                                            Catch
                                            End Try
                                            ' Code further down treats a True result as meaning an
                                            ' entry was appended to
                                            ' goEventHandler.moSentItemsToProcess. That entry is
                                            ' later opened with OpenSharedItem.
                                            bGotSentItem = goEventHandler.GetSentItemReady(orig, oMI.EntryID, False)
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(orig)
                                            Catch ex As Exception
                                            End Try
                                            orig = Nothing
                                            ' Outside Sent Items, an encrypted item keeps its RDO
                                            ' object on oAttachObj. It is released later, in the
                                            ' stamping loop, if the item was not marked
                                            ' SaveFailed.
                                            oAttachObj.oRDOItem = Nothing
                                        End If
                                    Else
                                        ' A non-encrypted RDO item is not needed any more, so it
                                        ' is fully released at once.
                                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttachObj.oRDOItem)
                                        oAttachObj.oRDOItem = Nothing
                                        If oBT.elpc.bSentItems Then
                                            bGotSentItem = goEventHandler.GetSentItemReady(oMI, False)
                                        End If
                                    End If
                                End If
                            Catch
                            End Try
                            ' For a prepared sent item, the live Outlook item is released and
                            ' replaced by the shared copy opened from the newest queued entry.
                            ' Both oOrgMailItem and oMailItem then refer to that copy.
                            If oBT.elpc.bSentItems Then
                                If bGotSentItem Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oMI)
                                    Catch
                                    End Try

                                    oAttachObj.oOrgMailItem = OutlookCode.objOutlookApp.Session.OpenSharedItem(goEventHandler.moSentItemsToProcess.Item(goEventHandler.moSentItemsToProcess.Count - 1))

                                    oAttachObj.oMailItem = oAttachObj.oOrgMailItem
                                    ' Removing the entry just used keeps the last-entry lookup
                                    ' correct for the next selected item in this loop.
                                    goEventHandler.moSentItemsToProcess.RemoveAt(goEventHandler.moSentItemsToProcess.Count - 1)
                                End If
                            End If
                            ' Inside Sent Items, only items whose preparation returned True are
                            ' collected. For example, 3 selected sent items where one fails
                            ' preparation give 2 entries. Outside Sent Items, every mail item is
                            ' collected.
                            If Not oBT.elpc.bSentItems Or bGotSentItem Then
                                oBT.elpc.colEnumList.Add(oAttachObj)
                            End If
                        Else
                            oRI = TryCast(it, Outlook.ReportItem)
                            If oRI IsNot Nothing Then
                                Dim oRIObject As New AttachmentObject
                                oRIObject.oReportItem = oRI
                                ' Report items are collected without any encryption or sent-item
                                ' handling.
                                oBT.elpc.colReportItemEnumList.Add(oRIObject)
                            End If
                        End If
                    Next

                    ' Show assign dialog here and then retrieve details
                    oBT.oResult = Nothing
                    ' These result flags are reset before the worker runs. They are read back only
                    ' after it returns.
                    oBT.bSuccess = False
                    oBT.bNoCaseRef = False


                    ' Dispatcher.Invoke blocks until DoWork has finished on the oDH dispatcher's
                    ' thread. Everything below therefore sees the worker's final results and the
                    ' CaseReference and SaveFailed values it left on each AttachmentObject.
                    oDH.Dispatcher.Invoke(New Action(AddressOf oBT.DoWork), Windows.Threading.DispatcherPriority.Normal)

                    ' When the worker reports bNoCaseRef and threaded assignments are on, the
                    ' selection itself is stamped with a case reference.
                    If oBT.bNoCaseRef Then
                        If ThreadedAssignments Then
                            Dim sCaseRef As String = String.Empty
                            If oBT.elpc.colEnumList IsNot Nothing Then
                                If oBT.elpc.colEnumList.Count > 0 Then
                                    ' The case reference comes from the first collected mail item;
                                    ' if that is empty, from the first report item. Only that one
                                    ' value is used for every item stamped below.
                                    sCaseRef = oBT.elpc.colEnumList(0).CaseReference
                                End If
                            End If
                            If String.IsNullOrEmpty(sCaseRef) AndAlso oBT.elpc.colReportItemEnumList IsNot Nothing Then
                                If oBT.elpc.colReportItemEnumList.Count > 0 Then
                                    sCaseRef = oBT.elpc.colReportItemEnumList(0).CaseReference
                                End If
                            End If
                            If Not String.IsNullOrEmpty(sCaseRef) Then
                                ' This walks the original selection again, not the collected list.
                                ' Sent items that were left out above are stamped too.
                                For Each it In oSelection
                                    Dim oUserProps As Outlook.UserProperties = Nothing
                                    Try
                                        oMI = TryCast(it, Outlook.MailItem)
                                        If oMI IsNot Nothing Then
                                            ' Only items with an EntryID are stamped. The user
                                            ' properties are then saved onto the item.
                                            If Not oMI.EntryID Is Nothing Then
                                                'need to add the CaseReference to the item.
                                                oUserProps = oMI.UserProperties
                                                OutlookCode.AddUserProperty("CaseReference", sCaseRef, oUserProps)
                                                OutlookCode.AddOptionalUserProps(oUserProps, sCaseRef)

                                                oMI.Save()
                                            End If
                                        Else
                                            oRI = TryCast(it, Outlook.ReportItem)
                                            If oRI IsNot Nothing Then
                                                If Not oRI.EntryID Is Nothing Then
                                                    'need to add the CaseReference to the item.
                                                    oUserProps = oRI.UserProperties
                                                    OutlookCode.AddUserProperty("CaseReference", sCaseRef, oUserProps)
                                                    OutlookCode.AddOptionalUserProps(oUserProps, sCaseRef)

                                                    oRI.Save()
                                                End If
                                            End If
                                        End If
                                    Catch
                                    Finally
                                        ' Each pass releases its own user properties and item
                                        ' wrappers. A failure on one item does not stop the
                                        ' others.
                                        If Not oUserProps Is Nothing Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                                            Catch
                                            End Try
                                            oUserProps = Nothing
                                        End If
                                        If oMI IsNot Nothing Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oMI)
                                            Catch
                                            End Try
                                            oMI = Nothing
                                        End If
                                        If oRI IsNot Nothing Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRI)
                                            Catch
                                            End Try
                                            oRI = Nothing
                                        End If
                                    End Try
                                Next
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception

                Try
                    ' The error is logged only when the debug facility has been initialised. The
                    ' message includes the last action the worker recorded.
                    If BL.Debug.Initialised Then BL.Debug.DebugMessage(BL.Debug.DebugType.Err, "Error in rbExpAssignAttachments_OnClick" & vbNewLine & vbNewLine & "DoAssignAttachments Current Action: " & elpc.sCurrentAction & vbNewLine & vbNewLine & ex.Message)
                Catch
                End Try

                ' The HResult is shown in hex next to the message so COM failures can be
                ' identified.
                MsgBox("Error in rbExpAssignAttachments_OnClick: " & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            End Try

            ' Cleanup and track-reference stamping only happen if a list was collected. After an
            ' early exit from the loop above, none of this runs.
            If Not elpc.colEnumList Is Nothing Then
                Try
                    ' A combined copy is built so mail and report items go through one stamping
                    ' pass.
                    Dim colStampList As New List(Of AttachmentObject)(elpc.colEnumList)
                    If elpc.colReportItemEnumList IsNot Nothing Then colStampList.AddRange(elpc.colReportItemEnumList)
                    For Each oAttachObj As AttachmentObject In colStampList
                        ' Items the worker marked SaveFailed are left untouched. Their RDO object
                        ' is not released here either.
                        If Not oAttachObj.SaveFailed Then
                            If Not oAttachObj.oOrgMailItem Is Nothing Then
                                If Not oAttachObj.oRDOItem Is Nothing Then
                                    ' Any RDO object still held, such as one kept for an encrypted
                                    ' message outside Sent Items, is fully released before the
                                    ' item is written to.
                                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttachObj.oRDOItem)
                                    oAttachObj.oRDOItem = Nothing
                                End If
                                ' A track reference of 0 means nothing was recorded for this item,
                                ' so the item is neither stamped nor saved.
                                If oAttachObj.oAtt.TrackReference <> 0 Then
                                    Dim userprops As Outlook.PropertyAccessor = Nothing
                                    Try
                                        userprops = oAttachObj.oOrgMailItem.PropertyAccessor
                                    Catch
                                    End Try
                                    If Not userprops Is Nothing Then
                                        Try
                                            ' The same reference is written under two named string
                                            ' properties. A failure, for example because a
                                            ' property already exists, is ignored, and the item is
                                            ' still saved below.
                                            userprops.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}", oAttachObj.oAtt.TrackReference.ToString)
                                            userprops.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}", oAttachObj.oAtt.TrackReference.ToString)
                                        Catch
                                            'TrackReference may have already been added so ignore the error
                                        Finally
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(userprops)
                                            Catch
                                            End Try
                                            userprops = Nothing
                                        End Try
                                    End If
                                    Try
                                        oAttachObj.oOrgMailItem.Save()
                                    Catch
                                    End Try
                                End If
                            End If
                            ' Report items get the same two track-reference properties and the
                            ' same save as mail items.
                            If Not oAttachObj.oReportItem Is Nothing Then
                                If oAttachObj.oAtt.TrackReference <> 0 Then
                                    Dim userprops As Outlook.PropertyAccessor = Nothing
                                    Try
                                        userprops = oAttachObj.oReportItem.PropertyAccessor
                                    Catch
                                    End Try
                                    If Not userprops Is Nothing Then
                                        Try
                                            userprops.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}", oAttachObj.oAtt.TrackReference.ToString)
                                            userprops.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}", oAttachObj.oAtt.TrackReference.ToString)
                                        Catch
                                            'TrackReference may have already been added so ignore the error
                                        Finally
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(userprops)
                                            Catch
                                            End Try
                                            userprops = Nothing
                                        End Try
                                    End If
                                    Try
                                        oAttachObj.oReportItem.Save()
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    Next

                    ' Items opened as shared copies from Sent Items are owned by this method, so
                    ' every wrapper on each collected entry is fully released.
                    If elpc.bSentItems Then
                        For Each oAttachObj As AttachmentObject In elpc.colEnumList
                            If Not oAttachObj Is Nothing Then
                                Try
                                    If Not oAttachObj.oOrgMailItem Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttachObj.oOrgMailItem)
                                    End If
                                Catch
                                End Try
                                Try
                                    If Not oAttachObj.oMailItem Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttachObj.oMailItem)
                                    End If
                                Catch
                                End Try
                                Try
                                    If Not oAttachObj.oRDOItem Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttachObj.oRDOItem)
                                    End If
                                Catch
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' Any exception in the stamping or release loops ends those loops for the
                    ' remaining items. The user is shown the message unless it is the "moved or
                    ' deleted" error.
                    If ex.Message = "The item has been moved or deleted." Then
                        'This happens when saving the strack reference type and prob means the msg has already been saved but the attachment itself cannot be saved.
                    Else
                        MsgBox("error setting Track Reference: " & ex.Message, vbOKOnly, Nothing)
                    End If
                End Try
                Try
                    ' The list is emptied and dropped so the AttachmentObject entries and their
                    ' COM references are no longer reachable from here.
                    elpc.colEnumList.Clear()
                Catch ex As Exception

                End Try
                elpc.colEnumList = Nothing
            End If

            Try
                ' Dropping the local references lets the garbage collection below reclaim the
                ' Outlook wrappers they held.
                If Not oMI Is Nothing Then
                    oMI = Nothing
                End If
                If Not oSelection Is Nothing Then
                    oSelection = Nothing
                End If
                If Not oExplorer Is Nothing Then
                    oExplorer = Nothing
                End If
            Catch ex As Exception

            End Try

            Try
                ' A forced collection makes the runtime callable wrappers that are no longer
                ' referenced eligible to release their Outlook objects now, not at some later
                ' collection.
                System.GC.Collect()
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
