' Implements the inspector ribbon action that assigns the open e-mail and its attachments to
' Evlavel. The button handler debounces clicks, re-establishes settings and handler logon when the
' database layer asks for a reset, and then starts a Windows Forms timer carrying the button's
' tag. InspectorAssignAttachments checks connectivity and offers to reconnect when offline, opens
' the database, and sends any .khfs attachment to FileSharingImport instead. Otherwise it wraps
' the active mail item in an AttachmentObject and puts it in one of two lists, depending on
' whether its RDO item reports as encrypted. Both lists go to a modal fDoWork dialog run
' synchronously on the oDH dispatcher. Afterwards each entry's SaveFailed flag and track reference
' decide whether tracking properties are written back or the item is closed with changes
' discarded, and any case and track references found are shown on the ReadTop form.
Imports AddinExpress.LE
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports ComponentLogon
Imports GalvoNix
Imports DalvaNia.BL
Imports DalvaNia.BL.OutlookCode
Imports DalvaNia.ValuesAndSettings
Imports Microsoft.Office.Interop
Imports System.Net.Mail
Imports System.Threading
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Xml.XPath

Partial Public Class AddinModule

    Inherits ADXAddinModule

#Region "Ribbon Buttons"

    ''' <summary>
    ''' Assign the attachment(s) directly to Evlavel.
    ''' </summary>
    ''' <param name="nControlTag">Branding for Evlavel, UK, USA or Int.</param>
    Public Sub InspectorAssignAttachments(ByVal nControlTag As Integer)

        Dim oInsp As Outlook.Inspector = Nothing

        Dim omsg As Outlook.MailItem = Nothing
        Dim oRDOItem As Object = Nothing

        ' Holds plain mail items, which are passed to the dialog as they are; filled only when no
        ' encrypted RDO item is kept.
        Dim oAttachmentListExistingMsgSend As List(Of AttachmentObject) = Nothing
        ' Holds encrypted items as an RDO object paired with the original mail item; it is created
        ' for every run, so after the dialog it may be empty but is not Nothing.
        Dim oAttachmentListNewRDOSend As List(Of AttachmentObject) = Nothing

        ' Names the current step so the error box in the outer Catch can report how far the method
        ' got.
        Dim sMsg As String = ""


        ' Kept as a string with "0" meaning no track reference; it is later converted with CInt,
        ' so only numeric text is ever stored here.
        Dim iTRef As String = "0"

        Dim sCaseRef As String = String.Empty
        ' Errors from locating the add-in are ignored so that the connectivity checks below still
        ' run.
        Try
            SetAddinLocation()
        Catch ex As Exception

        End Try

        ' When offline the user may reconnect; choosing Yes repeats the full reset, settings,
        ' database-compatibility and blob-storage checks, and any failed check ends the method
        ' quietly.
        If gbOffline Then
            If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." + vbCrLf + vbCrLf +
                      "Do you wish to connect to Evlavel now?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "You are working Offline") = vbYes Then
                gbOffline = False
                AzureEmailAddress = String.Empty

                KHData.FullReset(True)
                LogonHandler.Reset()
                If Not GetGlobalOutlookSettings() Then Exit Sub
                If Not BL.DBManager.IsDBCompatible() Then Exit Sub

                If CheckAzureBlobStorage() = False Then Exit Sub

                ' A handler code is needed to continue: it comes from the GalvoNix object if one
                ' is stored, otherwise from an explicit logon, and any exception on either path
                ' just leaves bLogonOK False.
                If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                    Dim oData As KHData = Nothing
                    Dim bLogonOK As Boolean = False
                    Try
                        oData = BL.DBManager.GetGalvoNixObject()
                        If Not String.IsNullOrEmpty(oData.CurrentHandlerCode) Then
                            LogonHandler.sHandler = oData.CurrentHandlerCode

                            bLogonOK = True
                        Else
                            Try
                                LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                    bLogonOK = True
                                End If
                            Catch
                            End Try
                        End If
                    Catch
                    Finally
                        ' The KHData object is disposed whether or not the logon succeeded, and a
                        ' failing Dispose is ignored so it cannot mask the logon result.
                        If oData IsNot Nothing Then
                            Try
                                oData.Dispose()
                            Catch
                            End Try
                            oData = Nothing
                        End If
                    End Try
                    If Not bLogonOK Then
                        MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                        Exit Sub
                    End If
                End If
                Try
                    SetAddinLocation()
                Catch ex As Exception

                End Try
            Else
                ' Choosing No only writes a debug entry before leaving; no message is shown to the
                ' user.
                Try
                    If BL.Debug.Initialised Then BL.Debug.DebugMessage(EventLogEntryType.Error, "rbInspAssignAttachments_OnClick - 2A. Offline!")
                Catch

                End Try

                Exit Sub
            End If
        End If

        ' A failed connection shows a message and switches the add-in to offline, so the next
        ' check below only logs and the assignment is skipped.
        If Not BL.DBManager.OpenDBConnection() Then
            MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.Exclamation, "Network or connectivity problem")
            gbOffline = True
        End If

        If gbOffline Then
            Try
                If BL.Debug.Initialised Then BL.Debug.DebugMessage(EventLogEntryType.Error, "rbInspAssignAttachments_OnClick - 4A. Offline!")
            Catch

            End Try
        Else
            sMsg = "Clear items"


            oAttachmentListNewRDOSend = Nothing
            oAttachmentListExistingMsgSend = Nothing

            Try
                sMsg = "Get Active Inspector"


                ' The Outlook application reference may not be set yet on this path, so it is
                ' taken from the host and the add-in initialised before ActiveInspector is used.
                If OutlookCode.objOutlookApp Is Nothing Then
                    OutlookCode.SetOutlookApp(TryCast(Me.HostApplication, Outlook.Application))
                    Me.DoAddinInitialise()
                End If

                oInsp = OutlookCode.objOutlookApp.ActiveInspector()


                sMsg = "Get Mail Item"
                ' TryCast gives Nothing for items that are not mail items, such as appointments,
                ' and the method then ends silently.
                omsg = TryCast(oInsp.CurrentItem, Outlook.MailItem)
                If omsg Is Nothing Then
                    Exit Sub
                End If

                Try

                    ' A .khfs attachment takes the file-sharing import path instead of assignment,
                    ' and only the first such attachment is handled. Errors while scanning the
                    ' attachments are swallowed and assignment carries on.
                    For Each Att As Outlook.Attachment In omsg.Attachments

                        Dim idx As Integer = 0
                        idx = Att.FileName.IndexOf(".khfs", 0, StringComparison.CurrentCultureIgnoreCase)

                        ' The match must sit at the very end of the name. For example, for
                        ' "a.khfs.txt" IndexOf returns 1 but Length - 5 is 5, so the attachment is
                        ' not treated as a file-sharing package.
                        If idx >= 0 AndAlso idx = Att.FileName.Length - 5 Then
                            FileSharingImport(Att)
                            Exit Sub
                        End If
                    Next


                Catch

                End Try


                sMsg = "Add Mail Item to list"
                oAttachmentListNewRDOSend = New List(Of AttachmentObject)
                Try
                    ' The RDO item is kept only when its COM type name contains "encrypted"; for
                    ' any other type it is fully released right away so that no extra reference to
                    ' the message stays open.
                    oRDOItem = RedemptionCode.GetRDOItem(omsg)
                    If oRDOItem IsNot Nothing Then
                        If Not TypeName(oRDOItem).ToString.ToLower.Contains("encrypted") Then
                            Runtime.InteropServices.Marshal.FinalReleaseComObject(oRDOItem)
                            oRDOItem = Nothing
                        End If
                    End If
                Catch

                End Try
                ' Exactly one AttachmentObject is created: a plain item goes to the
                ' existing-message list, while an encrypted one goes to the RDO list together with
                ' the original Outlook item.
                If oRDOItem Is Nothing Then
                    oAttachmentListExistingMsgSend = New List(Of AttachmentObject)
                    Dim oAttach As New AttachmentObject
                    oAttach.oMailItem = omsg
                    oAttachmentListExistingMsgSend.Add(oAttach)
                Else
                    Dim oAttach As New AttachmentObject
                    oAttach.oRDOItem = oRDOItem
                    oAttach.oOrgMailItem = omsg

                    oAttachmentListNewRDOSend.Add(oAttach)
                End If

                ' The local is cleared because the RDO object is now owned by the
                ' AttachmentObject, and it is released later through that entry.
                oRDOItem = Nothing

                sMsg = "Assigning mail"

                Dim frm As WeakReference = Nothing

                Dim hWnd As IntPtr = IntPtr.Zero

                ' The inspector's window handle is tried first, falling back to the active window
                ' when the handle is zero or the call throws.
                Try
                    hWnd = OLEWindow.GetHwnd(oInsp)
                Catch ex As Exception
                    hWnd = IntPtr.Zero
                End Try
                If hWnd = IntPtr.Zero Then
                    Try
                        hWnd = OLEWindow.GetHwnd(objOutlookApp.ActiveWindow)
                    Catch ex As Exception
                        hWnd = IntPtr.Zero
                    End Try
                End If

                hWnd = IntPtr.Zero

                Dim bCancel As Boolean = False  '(userpressed cancel in AddinModule.Assign.Open CType dialog or on filenamewindow (frmSaveAttachmentsW))

                Dim bOK As Boolean = False

                ' Invoke is synchronous, so this thread waits until the dialog closes, and bOK is
                ' read only after that.
                oDH.Dispatcher.Invoke(New Action(
                    Sub()

                        ' FromHwnd returns Nothing for a handle that no WPF source owns, and the
                        ' resulting exception is caught, so the dialog may open without an owner
                        ' window.
                        Dim oOwner As Window = Nothing
                        Try
                            oOwner = TryCast(HwndSource.FromHwnd(hWnd).RootVisual, Window)
                        Catch
                            oOwner = Nothing

                        End Try

                        ' The dialog receives the inspector, both lists and the branding tag; its
                        ' results come back through the AttachmentObject entries, which later code
                        ' reads for SaveFailed and TrackReference.
                        Dim frm2 As New region.t_Class.fDoWork(oInsp, Nothing, False, oAttachmentListNewRDOSend, oAttachmentListExistingMsgSend, oOwner, nControlTag)


                        If frm2.ShowDialog() = True Then
                            bOK = True

                        End If

                    End Sub), DispatcherPriority.Normal)


                ' On cancel every RDO object is fully released and all local references are
                ' dropped before a forced collection, so no Outlook COM wrappers stay alive and no
                ' tracking properties are written.
                If Not bOK Then
                    If oAttachmentListNewRDOSend IsNot Nothing Then
                        For Each oAttach In oAttachmentListNewRDOSend
                            If oAttach.oRDOItem IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttach.oRDOItem)
                                oAttach.oRDOItem = Nothing
                            End If
                        Next
                        oAttachmentListNewRDOSend.Clear()
                        oAttachmentListNewRDOSend = Nothing
                    End If

                    If oAttachmentListExistingMsgSend IsNot Nothing Then
                        Try
                            oAttachmentListExistingMsgSend = Nothing
                        Catch
                        End Try
                    End If

                    If omsg IsNot Nothing Then
                        Try
                            omsg = Nothing
                        Catch
                        End Try
                    End If

                    Try
                        If oInsp IsNot Nothing Then
                            oInsp = Nothing
                        End If
                    Catch ex12 As Exception

                    End Try


                    GC.Collect()

                    Exit Sub

                End If

            Catch ex As System.Exception
                Try
                    If BL.Debug.Initialised Then BL.Debug.DebugMessage(EventLogEntryType.Warning, "Error in comBtnAssignAttachment_Click(Insp) " & ex.Message)
                Catch

                End Try

                MsgBox("Cannot currently assign e-mail. An unexpected error occurred." & vbCrLf & sMsg & vbCrLf & vbCrLf & ConvertHResultToHexString(ex.HResult) & vbCrLf & vbCrLf & ex.Message,
                        MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Cannot assign e-mail.")

            End Try

            'oAttachmentListNewRDOSend
            If oAttachmentListNewRDOSend IsNot Nothing Then
                Try
                    ' Entries with a failed save have their RDO object released and their original
                    ' item closed with changes discarded; the others are checked for a case
                    ' reference and a track reference.
                    For Each oAttach In oAttachmentListNewRDOSend

                        If oAttach.SaveFailed = False Then

                            If oAttach.oRDOItem IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttach.oRDOItem)
                                oAttach.oRDOItem = Nothing
                            End If

                            If oAttach.oOrgMailItem IsNot Nothing Then
                                Dim oPA As Outlook.PropertyAccessor = Nothing
                                Try
                                    oPA = oAttach.oOrgMailItem.PropertyAccessor
                                Catch
                                End Try
                                If oPA IsNot Nothing Then

                                    ' The prefixed X-CaseReference name is tried first, and the
                                    ' unprefixed CaseReference name is read only when the first
                                    ' gives an empty result.
                                    sCaseRef = OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                                    If String.IsNullOrEmpty(sCaseRef) Then
                                        sCaseRef = OutlookCode.GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                                    End If
                                    ' A zero track reference means nothing was tracked, so the
                                    ' item is saved only when a reference exists, and it is
                                    ' written under both the prefixed and the unprefixed property
                                    ' names.
                                    If oAttach.oAtt.TrackReference <> 0 Then
                                        iTRef = oAttach.oAtt.TrackReference.ToString
                                        oPA.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}", oAttach.oAtt.TrackReference.ToString)
                                        oPA.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}", oAttach.oAtt.TrackReference.ToString)
                                        Try
                                            oAttach.oOrgMailItem.Save()
                                        Catch

                                        End Try
                                    End If

                                    Try
                                        ' Only the PropertyAccessor wrapper is released here; the
                                        ' mail item itself is still referenced by the entry.
                                        Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                                    Catch

                                    End Try
                                    oPA = Nothing
                                End If

                            End If

                        Else
                            If oAttach.oRDOItem IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oAttach.oRDOItem)
                                oAttach.oRDOItem = Nothing
                            End If
                            If oAttach.oOrgMailItem IsNot Nothing Then
                                oAttach.oOrgMailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                            End If
                        End If

                    Next
                Catch

                End Try
            End If

            'oAttachmentListExistingMsgSend
            If oAttachmentListExistingMsgSend IsNot Nothing Then
                Try
                    ' For plain mail items the properties are written only when the item has an
                    ' EntryID, that is, when it has already been stored.
                    For Each oAttach In oAttachmentListExistingMsgSend
                        If Not oAttach.oMailItem Is Nothing Then
                            If oAttach.SaveFailed = False Then
                                If oAttach.oAtt.TrackReference <> 0 Then
                                    iTRef = oAttach.oAtt.TrackReference.ToString
                                    If oAttach.oMailItem.EntryID IsNot Nothing Then
                                        Dim oPA As Outlook.PropertyAccessor = Nothing
                                        Try
                                            oPA = oAttach.oMailItem.PropertyAccessor
                                        Catch
                                        End Try
                                        If oPA IsNot Nothing Then
                                            oPA.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}", oAttach.oAtt.TrackReference.ToString)
                                            oPA.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}", oAttach.oAtt.TrackReference.ToString)
                                            Try
                                                Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                                            Catch

                                            End Try
                                            oPA = Nothing
                                            Try
                                                oAttach.oMailItem.Save()
                                            Catch

                                            End Try

                                        End If
                                    End If

                                Else

                                    ' With no track reference, the case reference is read only
                                    ' when ThreadedAssignments is set; a failed read of the
                                    ' prefixed name falls back to the unprefixed one, and a second
                                    ' failure leaves sCaseRef unchanged.
                                    If oAttach.oMailItem.EntryID IsNot Nothing And ThreadedAssignments Then
                                        Dim oPA As Outlook.PropertyAccessor = Nothing
                                        Try
                                            oPA = oAttach.oMailItem.PropertyAccessor
                                        Catch
                                        End Try
                                        If oPA IsNot Nothing Then
                                            Try
                                                sCaseRef = CType(oPA.GetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}"), String)
                                            Catch
                                                Try
                                                    sCaseRef = CType(oPA.GetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}"), String)
                                                Catch

                                                End Try
                                            End Try

                                            Try
                                                Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                                            Catch

                                            End Try
                                            oPA = Nothing
                                        End If
                                    End If
                                End If
                            Else
                                ' AlreadyClosed ensures Close is called only once per entry, even
                                ' if this entry is processed again.
                                If oAttach.AlreadyClosed = False Then
                                    oAttach.AlreadyClosed = True
                                    oAttach.oMailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)

                                End If

                            End If
                        End If
                    Next
                Catch

                End Try

                Try
                    oAttachmentListExistingMsgSend = Nothing
                Catch

                End Try
            End If


            If omsg IsNot Nothing Then
                Try
                    omsg = Nothing
                Catch

                End Try
            End If

            Try

                ' The ReadTop form is refreshed only when a case or track reference was found. For
                ' example, a track reference of 12345 gives iTRef "12345", which is passed on as
                ' the integer 12345.
                If sCaseRef <> "" Or iTRef <> "0" Then
                    Dim oForm As frmReadTop = GetADXForm("ReadTop").GetForm(objOutlookApp.ActiveInspector)

                    oForm.SetClientNameAndDescription(sCaseRef, CInt(iTRef), True, String.Empty)
                End If

            Catch ex As Exception

            End Try

            ' Final cleanup drops every reference the method still holds and forces a collection
            ' so that the Outlook COM wrappers can be finalized; errors here are ignored.
            Try
                If oAttachmentListNewRDOSend IsNot Nothing Then
                    oAttachmentListNewRDOSend.Clear()
                    oAttachmentListNewRDOSend = Nothing
                End If

                If oAttachmentListExistingMsgSend IsNot Nothing Then
                    Try
                        oAttachmentListExistingMsgSend = Nothing
                    Catch

                    End Try
                End If

                If omsg IsNot Nothing Then
                    Try
                        omsg = Nothing
                    Catch

                    End Try
                End If


                If omsg IsNot Nothing Then
                    omsg = Nothing
                End If

                If oInsp IsNot Nothing Then
                    oInsp = Nothing
                End If

                GC.Collect()

            Catch ex As System.Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Debounces the two inspector assign buttons, refreshes the session when required, and starts
    ''' a fresh timer that carries the clicked button's tag.
    ''' </summary>
    Private Sub rbInspAssignAttachmentsNew_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As System.Boolean) Handles rbInspAssignAttachmentsNew.OnClick, rbInspAssignAttachmentsNew2.OnClick

        ' This literal equals the default Date value, so the first click is simply recorded. After
        ' that, a click within 2 seconds of the previous one is dropped: a click at 10.0 s after
        ' one at 9.0 s is ignored. The timestamp is updated even for a dropped click, so a steady
        ' run of clicks keeps being ignored until there is a 2-second pause.
        If mdLastInspectorAssign = #12:00:00 AM# Then
            mdLastInspectorAssign = Date.Now
        Else
            If mdLastInspectorAssign.AddSeconds(2) > Date.Now Then
                mdLastInspectorAssign = Date.Now
                Exit Sub
            Else
                mdLastInspectorAssign = Date.Now
            End If
        End If

        Dim oCallLog As ADXRibbonButton

        ' When the database layer asks for a reset, every cached setting and logon is cleared and
        ' re-established in the same order as the offline path above, and any failed step cancels
        ' the click.
        If BL.DBManager.MustReset() Then
            AzureEmailAddress = String.Empty

            KHData.FullReset(True)
            LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()

            If Not GetGlobalOutlookSettings() Then Exit Sub
            If Not BL.DBManager.IsDBCompatible() Then Exit Sub

            If CheckAzureBlobStorage() = False Then Exit Sub

            If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                Dim oData As KHData = Nothing
                Dim bLogonOK As Boolean = False
                Try
                    oData = BL.DBManager.GetGalvoNixObject()
                    If Not String.IsNullOrEmpty(oData.CurrentHandlerCode) Then
                        LogonHandler.sHandler = oData.CurrentHandlerCode
                        bLogonOK = True
                    Else
                        Try
                            LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                            If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                bLogonOK = True
                            End If
                        Catch
                        End Try
                    End If
                Catch
                Finally
                    If oData IsNot Nothing Then
                        Try
                            oData.Dispose()
                        Catch
                        End Try
                        oData = Nothing
                    End If
                End Try
                If Not bLogonOK Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            Try
                SetAddinLocation()
            Catch ex As Exception

            End Try
        End If

        ' Only a ribbon button sender starts the timer, because its Tag provides the value passed
        ' on.
        oCallLog = TryCast(sender, ADXRibbonButton)


        If oCallLog IsNot Nothing Then

            ' An earlier timer is neutralised in steps, each with its own guard. The interval is
            ' first raised to 1,000,000 ms, about 16.7 minutes, so that even if Stop or Enabled
            ' fails no tick can come soon.
            If Not oInspectorAssignAtt Is Nothing Then
                Try
                    oInspectorAssignAtt.Interval = 1000000
                Catch

                End Try
                Try
                    oInspectorAssignAtt.Stop()

                Catch

                End Try
                Try
                    oInspectorAssignAtt.Enabled = False
                Catch

                End Try
                Try
                    oInspectorAssignAtt = Nothing
                Catch

                End Try
            End If


            Try
                ' The new timer ticks after about 100 ms on the UI message loop, which lets the
                ' click handler return first; its Tag holds the button's tag as a string.
                oInspectorAssignAtt = New System.Windows.Forms.Timer
                oInspectorAssignAtt.Tag = CStr(oCallLog.Tag)
                oInspectorAssignAtt.Interval = 100
                oInspectorAssignAtt.Start()
            Catch
                ' If creating or starting the timer fails, it is shut down in the same guarded
                ' steps, so no half-started timer is left running.
                If Not oInspectorAssignAtt Is Nothing Then
                    Try
                        oInspectorAssignAtt.Interval = 1000000
                    Catch

                    End Try
                    Try
                        oInspectorAssignAtt.Stop()

                    Catch

                    End Try
                    Try
                        oInspectorAssignAtt.Enabled = False
                    Catch

                    End Try
                    Try
                        oInspectorAssignAtt = Nothing
                    Catch

                    End Try
                End If
            End Try

        End If
    End Sub

#End Region


End Class
