' Runs periodic and on-demand reprocessing of the Sent Items and Inbox folders, and handles reply
' and forward commands, a one-time tray icon and inline replies. The hourly timer and the ribbon
' button both open a modal CheckingItems dialog. That dialog's CheckItemsNow event runs the folder
' scan and then starts the first thread queued in moReprocessThreads. Reply, Reply All and Forward
' commands pass the single current mail item, taken from an inspector or the explorer selection,
' to FRHandler. An inline reply in the reading pane copies the site GUID and case reference from
' the selected message onto the new response when the message passes the site and case checks.
Imports System.Runtime.InteropServices
Imports AddinExpress.Main
Imports AddinExpress.MSO
Imports DalvaNia.BL
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports ComponentLogon
Imports GalvoNix
Imports GarlaZo
Imports KHCommonControls
Imports System.Threading

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Needs a live Outlook application with an active explorer and window and returns quietly
    ''' otherwise; every failure below is swallowed, so the dialog that raises this event is never
    ''' interrupted by an exception.
    ''' </summary>
    Private Sub CheckItemsNow()
        Try

            If BL.OutlookCode.objOutlookApp Is Nothing Then Return

            Dim oExp As Outlook.Explorer
            oExp = BL.OutlookCode.objOutlookApp.ActiveExplorer

            If oExp Is Nothing Then Return

            Dim oWin As Outlook.Window
            oWin = BL.OutlookCode.objOutlookApp.ActiveWindow

            If oWin Is Nothing Then Return

            BL.DavSettings.LoadDavSettings()            ' Load the Dav Settings.
            ' Each flag defaults to True and stays True when its setting is missing or CBool
            ' cannot convert it, e.g. a value of "yes" throws and leaves True, while "False" gives
            ' False.
            Dim saveCaseCode As Boolean = True
            Dim saveClientName As Boolean = True
            Dim saveCaseDesc As Boolean = True
            Try
                saveCaseCode = CBool(BL.DavSettings.GetDavValue("SAVECASECODE"))
            Catch
            End Try
            Try
                saveClientName = CBool(BL.DavSettings.GetDavValue("SAVECLIENTNAME"))
            Catch
            End Try
            Try
                saveCaseDesc = CBool(BL.DavSettings.GetDavValue("SAVECASEDESCRIPTION"))
            Catch
            End Try

            If moReprocessThreads Is Nothing Then
                moReprocessThreads = New List(Of System.Threading.Thread)
            End If

            ' A non-empty list means threads from an earlier run are still waiting, so this call
            ' does nothing until that list is emptied.
            If moReprocessThreads.Count > 0 Then
                Exit Sub
            End If

            If Globals.goEventHandler Is Nothing Then Exit Sub

            If Globals.goEventHandler.moSentItems IsNot Nothing Then
                Try
                    ' The second argument is Outlook's Descending flag, so items are sorted oldest
                    ' first by SentOn before processing.
                    Globals.goEventHandler.moSentItems.Sort("[SentOn]", False)
                    ProcessMailFolderItems(Globals.goEventHandler.moSentItems, saveCaseCode, saveClientName, saveCaseDesc, True, 10)
                Catch
                End Try
            End If

            If Globals.goEventHandler.moInbox IsNot Nothing Then
                Try
                    Globals.goEventHandler.moInbox.Sort("[SentOn]", False)
                    ProcessMailFolderItems(Globals.goEventHandler.moInbox, saveCaseCode, saveClientName, saveCaseDesc, True, 1440)
                Catch
                End Try
            End If

            Try

                ' Only the first queued thread is removed and started. Any others stay in the
                ' list, and the early return above keeps later calls out while they remain.
                If moReprocessThreads.Count > 0 Then
                    Dim oThread As Threading.Thread = Nothing
                    Try
                        oThread = moReprocessThreads(0)
                    Catch
                    End Try
                    Try
                        moReprocessThreads.RemoveAt(0)
                    Catch
                    End Try
                    If oThread Is Nothing Then
                    Else
                        oThread.Start()
                    End If
                End If
            Catch
            End Try

        Catch
        End Try
    End Sub

    Private Sub oReprocessItemsTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oReprocessItemsTimer.Tick

        If oReprocessItemsTimer Is Nothing Then Exit Sub

        ' While reprocessing is paused, the timer is re-armed at ten seconds so the check retries
        ' soon instead of waiting a full hour.
        If EventHandler.PauseReprocessing = True Then
            oReprocessItemsTimer.Interval = 10000 ' 10 Seconds.
            Exit Sub
        End If

        '// Check for composing here.

        If BL.OutlookCode.IsComposing = True Then
            oReprocessItemsTimer.Interval = 10000 ' 10 Seconds.
            Exit Sub
        End If


        ' Only check messages that are in the inbox and the Sent Items if the properties have been changed.
        ' Load the DavSettings
        If DavSettings.GetDavValue("ReprocessItemsChanges") = "True" Then

        Else
            ' The setting must be exactly the string "True"; any other value stops the timer and
            ' drops it. This method never recreates it, so the scheduled check ends there.
            If oReprocessItemsTimer Is Nothing = False Then
                Try
                    oReprocessItemsTimer.Stop()
                Catch
                End Try

                oReprocessItemsTimer = Nothing
                Exit Sub
            End If
        End If

        ' Otherwise go ahead and check...

        ' Only check once an hour.
        oReprocessItemsTimer.Interval = 3600000  ' (60 * 60 * 1000) - One hour
        ' The handler is attached only while the modal dialog is shown and is removed after
        ' ShowDialog returns, so the disposed dialog keeps no link back to this module.
        Dim oDialog As CheckingItems = New CheckingItems
        AddHandler oDialog.CheckItemsNow, AddressOf CheckItemsNow
        oDialog.ShowDialog()
        RemoveHandler oDialog.CheckItemsNow, AddressOf CheckItemsNow
        oDialog.Dispose()


    End Sub

    Private Sub rbExpReprocess_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbExpReprocess.OnClick

        ' This is the manual trigger and uses the same pause and composing guards as the timer,
        ' but it does not change any timer interval.
        If EventHandler.PauseReprocessing = True Then
            Exit Sub
        End If

        If BL.OutlookCode.IsComposing = True Then
            Exit Sub
        End If

        ' When a reset is flagged, the cached address, data, logon and security settings are
        ' cleared and the logon is repeated before scanning. A logon failure is ignored, so the
        ' dialog still opens.
        If DBManager.MustReset Then

            AzureEmailAddress = String.Empty

            GalvoNix.KHData.FullReset(True)
            LogonHandler.Reset()
            SharedProc.ResetSettings()
            NetworkSecurity.ResetSettings()
            Try
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
        End If

        Dim oDialog As CheckingItems = New CheckingItems
        AddHandler oDialog.CheckItemsNow, AddressOf CheckItemsNow
        oDialog.ShowDialog()
        RemoveHandler oDialog.CheckItemsNow, AddressOf CheckItemsNow
        oDialog.Dispose()
    End Sub

    ''' <summary>
    ''' Acts only when exactly one item is selected and it is a MailItem; an empty or multiple
    ''' selection, or a non-mail item (TryCast gives Nothing), returns without action.
    ''' </summary>
    Private Sub ExplorerRFRA()
        Dim oExp As Outlook.Explorer = Nothing
        Try
            oExp = BL.OutlookCode.objOutlookApp.ActiveExplorer
        Catch
        End Try
        If oExp Is Nothing Then Exit Sub

        If oExp.Selection Is Nothing Then Exit Sub

        If oExp.Selection.Count <= 0 Then
            Exit Sub
        Else
            If oExp.Selection.Count > 1 Then
                Exit Sub
            End If
        End If

        Dim oCurrentMsg As Outlook.MailItem = Nothing
        Try
            oCurrentMsg = TryCast(oExp.Selection.Item(1), Outlook.MailItem)
        Catch
        End Try

        If oCurrentMsg Is Nothing Then
            Exit Sub
        End If

        FRHandler(oCurrentMsg)
    End Sub

    ''' <summary>
    ''' Uses the item open in the active inspector; the explorer version above uses the explorer
    ''' selection instead.
    ''' </summary>
    Private Sub InspectorRFRA()
        Dim oInsp As Outlook.Inspector = Nothing
        Try
            oInsp = BL.OutlookCode.objOutlookApp.ActiveInspector
        Catch
        End Try
        If oInsp Is Nothing Then Exit Sub


        Dim oCurrentMsg As Outlook.MailItem = Nothing
        Try
            oCurrentMsg = TryCast(oInsp.CurrentItem, Outlook.MailItem)
        Catch
        End Try

        If oCurrentMsg Is Nothing Then
            Exit Sub
        End If

        FRHandler(oCurrentMsg)

    End Sub

    ''' <summary>
    ''' Commands on an open item's ribbon use the inspector path, and the Ex variants below use the
    ''' explorer selection.
    ''' </summary>
    Private Sub AdxRibbonCommandForward_OnAction(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean, ByVal e As AddinExpress.MSO.ADXCancelEventArgs) Handles AdxRibbonCommandForward.OnAction, AdxRibbonCommandReply.OnAction, AdxRibbonCommandReplyAll.OnAction
        InspectorRFRA()
    End Sub

    Private Sub AdxRibbonCommandForwardEx_OnAction(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean, ByVal e As AddinExpress.MSO.ADXCancelEventArgs) Handles AdxRibbonCommandForwardEx.OnAction, AdxRibbonCommandReplyEx.OnAction, AdxRibbonCommandReplyAllEx.OnAction
        ExplorerRFRA()
    End Sub

    ''' <summary>
    ''' Runs once: the first tick stops, disposes and clears the timer, then creates the tray icon
    ''' only if none exists yet.
    ''' </summary>
    Private Shared Sub mdtNotifyIcon_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtNotifyIcon.Tick

        If mdtNotifyIcon IsNot Nothing Then
            Try
                mdtNotifyIcon.Stop()
            Catch
            End Try
            Try
                mdtNotifyIcon.Dispose()
            Catch
            End Try
            mdtNotifyIcon = Nothing
        End If

        If nNotifyIcon Is Nothing Then
            nNotifyIcon = New NotifyIcon()
            Dim oImg As Bitmap = Nothing
            Try
                ' The resource image is scaled to a 16x16 thumbnail, made transparent and turned
                ' into an icon through a GDI handle. If any step throws, the icon keeps no image
                ' but is still made visible.
                oImg = TryCast(My.Resources.EvlavelCircle32.GetThumbnailImage(16, 16, Nothing, IntPtr.Zero), Bitmap)
                oImg.MakeTransparent()
                nNotifyIcon.Icon = Icon.FromHandle(oImg.GetHicon)
            Catch
            Finally
                ' The bitmap is disposed once the icon has been built from its handle, or after a
                ' failure.
                If oImg Is Nothing Then
                Else
                    Try
                        oImg.Dispose()
                    Catch
                    End Try
                    Try
                        oImg = Nothing
                    Catch
                    End Try
                End If
            End Try
            nNotifyIcon.BalloonTipText = "This application checks for documents that need to be opened Locally"

            nNotifyIcon.Visible = True

        End If
    End Sub

    Private Sub adxOutlookEvents_ExplorerInlineResponse(sender As Object, itemObject As Object) Handles adxOutlookEvents.ExplorerInlineResponse
    End Sub

    ''' <summary>
    ''' Fires when the user starts an inline reply in the reading pane. sourceObject is used
    ''' late-bound, and its Selection must hold exactly one MailItem.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerInlineResponseEx(sender As Object, itemObject As Object, sourceObject As Object) Handles adxOutlookEvents.ExplorerInlineResponseEx
        Dim oMailItem As Outlook.MailItem = Nothing
        Dim oProps As Outlook.PropertyAccessor = Nothing
        Dim sCaseRef As String = String.Empty
        Dim sSiteGuid As String = String.Empty
        Try
            If sourceObject.Selection Is Nothing Then Exit Sub
            If sourceObject.Selection.Count <> 1 Then Exit Sub
            oMailItem = TryCast(sourceObject.Selection.item(1), Outlook.MailItem)
            If oMailItem Is Nothing Then Exit Sub

            oProps = oMailItem.PropertyAccessor

            ' The site GUID is looked up as X-KHSiteGuid, then KHSiteGuid, then the current site's
            ' GUID. An untagged message therefore counts as this site's and passes the site
            ' comparison below.
            sSiteGuid = BL.OutlookCode.GetStringProperty(oProps, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
            If String.IsNullOrEmpty(sSiteGuid) Then
                sSiteGuid = BL.OutlookCode.GetStringProperty(oProps, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
            End If
            If String.IsNullOrEmpty(sSiteGuid) Then sSiteGuid = BL.OutlookCode.SiteGuid

            ' The case reference is read from the X- prefixed name first and then from the plain
            ' name.
            sCaseRef = BL.OutlookCode.GetStringProperty(oProps, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
            If String.IsNullOrEmpty(sCaseRef) Then
                sCaseRef = BL.OutlookCode.GetStringProperty(oProps, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
            End If

            Try
                Marshal.ReleaseComObject(oProps)
            Catch
            End Try

            ' Messages tagged with another site's GUID are left untouched.
            If sSiteGuid <> BL.OutlookCode.SiteGuid Then Exit Sub

            ' If neither named property holds a case reference, the user property is tried. If
            ' none is found there either, there is nothing to copy and the method returns.
            If String.IsNullOrEmpty(sCaseRef) Then
                Dim oOProps As Outlook.UserProperties = Nothing
                Try
                    oOProps = oMailItem.UserProperties

                    sCaseRef = BL.OutlookCode.GetOProp(oOProps, "CaseReference")

                Catch
                Finally
                    If oOProps Is Nothing Then
                    Else
                        Try
                            Marshal.ReleaseComObject(oOProps)
                        Catch ex As Exception
                        End Try
                        oOProps = Nothing
                    End If
                End Try

                If String.IsNullOrEmpty(sCaseRef) Then Exit Sub

            End If

            ' Both values are written to the response item only when HasExistingCasesItemOnly
            ' holds for the original. They are always written under the X- prefixed names, and
            ' each write fails independently without stopping the other.
            If BL.OutlookCode.HasExistingCasesItemOnly(oMailItem) Then

                oProps = itemObject.PropertyAccessor

                Try
                    oProps.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}", sSiteGuid)
                Catch
                End Try
                Try
                    oProps.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", sCaseRef)
                Catch
                End Try
            End If

            Exit Sub
        Catch ex As Exception

        Finally
            ' Releases the property accessor last assigned and the selected mail item on every
            ' exit path, including the early returns.
            If oProps Is Nothing Then
            Else
                Try
                    Marshal.ReleaseComObject(oProps)
                Catch
                End Try
                oProps = Nothing
            End If
            If oMailItem Is Nothing Then
            Else
                Try
                    Marshal.ReleaseComObject(oMailItem)
                Catch
                End Try
                oMailItem = Nothing
            End If
        End Try
    End Sub
End Class
