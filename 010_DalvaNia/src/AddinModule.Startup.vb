' Runs the add-in's startup in Outlook as a chain of Windows Forms timers, each stopped and
' released after its first tick. The first explorer activation starts a 10 ms timer, and its tick
' binds the host Outlook application and runs the initialisation: folder item collections, user
' name, settings and event subscriptions. That initialisation defers the item-paste subscription
' through a two-second timer. The oProcReminders tick can first reset logon and settings state. It
' then starts reminder linking on an STA thread unless configuration turns it off. Most steps sit
' in their own Try, so one failure does not stop the later ones.
Imports System.Threading
Imports AddinExpress.MSO
Imports DalvaNia.BL

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ' store a global email account

    Private Sub oProcReminders_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles oProcReminders.Tick
        ' The interval is raised first, to 1000000 ms (about 16.7 minutes), so the timer stays
        ' quiet even if Stop fails. Setting the WithEvents field to Nothing unhooks the Handles
        ' clause, so this handler runs once for each timer assigned to the field.
        If oProcReminders IsNot Nothing Then
            Try
                oProcReminders.Interval = 1000000
            Catch
            End Try

            Try
                oProcReminders.Stop()
            Catch
            End Try

            Try
                oProcReminders.Enabled = False
            Catch
            End Try

            Try
                oProcReminders = Nothing
            Catch
            End Try
        End If

        ' On a reset the cached email, data, logon and settings are cleared, in that order, before
        ' logging on again. The logon therefore starts from an empty state.
        If DalvaNia.BL.DBManager.MustReset Then
            AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            ' AndAlso stops at the first check that fails. If any check fails, the Else branch
            ' exits, and reminder linking is skipped for this tick.
            If GetGlobalOutlookSettings() AndAlso
                DalvaNia.BL.DBManager.IsDBCompatible() AndAlso
                Globals.CheckAzureBlobStorage() Then
                ' A handler code is looked for only when none is known. The data object is tried
                ' first, then a logon with AzureEmailAddress. bHandlerSet records whether either
                ' path supplied a code.
                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    ' Try to retrieve a handler code from the database.
                    Dim oKHDataObj As GalvoNix.KHData = Nothing
                    Dim bHandlerSet As Boolean = False
                    Try
                        ' If this returns Nothing, the next line throws and the empty Catch leaves
                        ' bHandlerSet False.
                        oKHDataObj = DalvaNia.BL.DBManager.GetGalvoNixObject()
                        If Not String.IsNullOrEmpty(oKHDataObj.CurrentHandlerCode) Then
                            ComponentLogon.LogonHandler.sHandler = oKHDataObj.CurrentHandlerCode
                            bHandlerSet = True
                        Else
                            ' Try Logging onto Evlavel only using the AzureEmailAddress
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bHandlerSet = True
                                End If
                            Catch
                            End Try
                        End If
                    Catch
                    Finally
                        ' Finally disposes the data object whether the lookup succeeded or threw.
                        If oKHDataObj IsNot Nothing Then
                            Try
                                oKHDataObj.Dispose()
                            Catch
                            End Try
                            oKHDataObj = Nothing
                        End If
                    End Try
                    ' Without a handler code, the sub returns before SetAddinLocation and before
                    ' reminder linking.
                    If Not bHandlerSet Then Exit Sub
                End If

                Try
                    Globals.SetAddinLocation()
                Catch ex As Exception

                End Try
            Else
                Exit Sub
            End If
        End If
        ' The field acts as a lazily filled flag: 0 means not read yet, 1 means linking is on, 2
        ' means it is off. The setting is read only on the first tick. Only the exact value
        ' "False" gives 2; a missing setting defaults to "True" and gives 1.
        If AddinModule.mnLinkOutlookAppointments = 0 Then
            AddinModule.mnLinkOutlookAppointments = 1
            If KHCommonControls.SharedProc.GetConfigurationSetting("LinkOutlookAppointments", "True") = "False" Then
                AddinModule.mnLinkOutlookAppointments = 2
            End If
        End If
        If Not AddinModule.mnLinkOutlookAppointments = 2 Then
            Try
                ' The apartment state has to be set before Start, because a .NET thread's
                ' apartment cannot change once it is running.
                Dim LinkReminders As New Thread(AddressOf DoProcReminders)
                LinkReminders.SetApartmentState(ApartmentState.STA)
                LinkReminders.Start()
            Catch
            End Try
        End If

    End Sub

#Region "Explorer start up"

    ''' <summary>
    ''' This handler is attached with AddHandler rather than Handles, so it removes itself first to
    ''' stop repeat ticks. It then goes through the same guarded stop sequence used for the
    ''' reminders timer.
    ''' </summary>
    Private Sub dtAddinInitialise_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Try and kill the timer in its tracks
        Try
            RemoveHandler dtAddinInitialise.Tick, AddressOf dtAddinInitialise_Tick
        Catch

        End Try

        Try
            dtAddinInitialise.Interval = 1000000
        Catch

        End Try

        Try
            dtAddinInitialise.Stop()
        Catch

        End Try

        Try
            dtAddinInitialise.Enabled = False
        Catch

        End Try

        Try
            dtAddinInitialise = Nothing
        Catch

        End Try

        Try
            ' The application is set only once. TryCast yields Nothing if the host is not an
            ' Outlook Application.
            If Not OutlookCode.OutlookAppSet Then
                OutlookCode.SetOutlookApp(TryCast(Me.HostApplication, Microsoft.Office.Interop.Outlook.Application))
            End If
        Catch

        End Try

        ' Initialisation runs even if the teardown or the application binding above failed.
        DoAddinInitialise()

    End Sub

    Private Sub DoAddinInitialise()

        ' The value is discarded; only the property read happens before the debug level is set.
        Dim dummy As Boolean = DalvaNia.BL.Debug.Initialised
        BL.Debug.SetDebugLevel()

        AddHandler LorroRix.Globals.AskToLog, AddressOf EventHandler.AskedToLog

        Try
            Globals.SetAddinLocation()
        Catch ex As Exception
        End Try

        Globals.gbOffline = False
        'Replace the word 'Case' with 'Evlavel' in the button captions
        Try
            ' String.Replace is case-sensitive, so "Select Case" becomes "Select Evlavel" but a
            ' lowercase "case" is left alone. The five captions share one Try, so a failure stops
            ' the captions after it.
            rbExpAssignAttachments.Caption = rbExpAssignAttachments.Caption.Replace("Case", "Evlavel")
            rbExpFindInCase.Caption = rbExpFindInCase.Caption.Replace("Case", "Evlavel")
            rbInspAssignAttachmentsNew.Caption = rbInspAssignAttachmentsNew.Caption.Replace("Case", "Evlavel")
            rbInspSelectCase.Caption = rbInspSelectCase.Caption.Replace("Case", "Evlavel")
            rbCalAssignToCase.Caption = rbCalAssignToCase.Caption.Replace("Case", "Evlavel")
        Catch
        End Try

        'In case the deleted items list becomes unvailable
        'trigger a refresh (prob is due to the way oulook holds
        'an instance of this collection in cache)

        Try
            Try
                ' Each folder has its own Try, so one unavailable folder does not block the
                ' others. Failures are only logged, at level 1, and only once Debug is
                ' initialised.
                Globals.goEventHandler.moDeletedItems = OutlookCode.DeletedItemsFolder.Items
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error setting DeletedItems object: " & ex.Message)
                Catch

                End Try
            End Try

            Try
                Globals.goEventHandler.moSentItems = OutlookCode.SentItemsFolder.Items
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error setting SentItems object: " & ex.Message)
                Catch

                End Try
            End Try

            Try
                Globals.goEventHandler.moInbox = OutlookCode.InboxFolder.Items
                ' The inbox monitor starts only if the Items assignment above succeeded, because
                ' an exception jumps straight to the Catch.
                Globals.goEventHandler.DelayStartInboxMonitor()
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error instantiation InboxFolder object: " & ex.Message)
                Catch

                End Try
            End Try

            Try
                ' Name is read only to exercise the folder reference. A failure is logged, and
                ' nothing else changes.
                Dim objOutboxFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = OutlookCode.OutboxFolder
                Dim dummy2 As String = objOutboxFolder.Name
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error instantiation OutboxFolder object: " & ex.Message)
                Catch

                End Try
            End Try

            Try
                Dim objDeletedItemsFolder As Microsoft.Office.Interop.Outlook.MAPIFolder = OutlookCode.DeletedItemsFolder
                Dim dummy2 As String = objDeletedItemsFolder.Name
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error instantiation DeletedItemsFolder object: " & ex.Message)
                Catch

                End Try
            End Try
            '           Set the current username
            Try
                OutlookCode.olUsername = OutlookCode.MAPINamespace.CurrentUser.Name
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error getting current username object: " & ex.Message)
                Catch

                End Try
            End Try

            ' If we are using dead letter we need Settings.xml filled
            Try
                ' A load failure is logged and startup carries on without the settings.
                DalvaNia.BL.DavSettings.LoadDavSettings()
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error Loading Settings.xml: " & ex.Message)
                Catch

                End Try
            End Try

            'Check that we have a view that we can use to store the
            'static configuration file in
            Try
                OutlookCode.CheckEvlavelView()
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error checking Evlavel View: " & ex.Message)
                Catch

                End Try
            End Try

            Try
                Globals.LoadINIFileLocation()
            Catch ex As Exception
                Try
                    If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error loading INI File Location: " & ex.Message)
                Catch

                End Try
            End Try
        Catch ex As Exception
            ' This outer Catch logs anything that escapes the inner blocks. Event subscription
            ' below still runs afterwards.
            Try
                If DalvaNia.BL.Debug.Initialised Then DalvaNia.BL.Debug.DebugMessage(1, "Error in addin initialize : " & ex.Message)
            Catch

            End Try

        End Try

        ' In Outlook 2003, there's a bug that the ItemPaste event does not fire for explorers that
        ' are open when Outlook starts up. If we open a new Explorer, it fires OK, but for the Explorer
        ' that's open by default it doesn't. The way we get around this is by delaying starting the monitoring
        ' for a short period of time - in this case two seconds.

        AddHandler adxOutlookEvents.ItemSend, AddressOf adxOutlookEvents_ItemSend

        ' AddHandler does not check for an existing subscription, so each run of this method adds
        ' another reminder handler.
        AddHandler adxOutlookEvents.Reminder, AddressOf adxOutlookEvents_Reminder
        AddHandler adxOutlookEvents.ReminderRemove, AddressOf adxOutlookEvents_ReminderRemove

        ' Once the explorer functionality has started, no timer is scheduled again. Otherwise a
        ' pending timer is disposed first, so only one can be waiting. Assigning the new timer to
        ' the WithEvents field hooks its Tick handler.
        If Not Me.mbExplorerFunctionalityStarted Then
            If Me.mdtStartExplorerFunctionality IsNot Nothing Then
                Try
                    Me.mdtStartExplorerFunctionality.Stop()
                Catch
                End Try
                Try
                    Me.mdtStartExplorerFunctionality.Dispose()
                Catch
                End Try
                Me.mdtStartExplorerFunctionality = Nothing
            End If

            Me.mdtStartExplorerFunctionality = New System.Windows.Forms.Timer
            Me.mdtStartExplorerFunctionality.Interval = 2000
            Me.mdtStartExplorerFunctionality.Start()
        End If

    End Sub

    Private Sub mdtStartExplorerFunctionality_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mdtStartExplorerFunctionality.Tick
        ' The flag is set before anything else, so a later initialisation will not schedule
        ' another timer.
        Me.mbExplorerFunctionalityStarted = True

        If Me.mdtStartExplorerFunctionality IsNot Nothing Then
            Try
                Me.mdtStartExplorerFunctionality.Stop()
            Catch
            End Try
            Try
                Me.mdtStartExplorerFunctionality.Dispose()
            Catch
            End Try
            Me.mdtStartExplorerFunctionality = Nothing
        End If

        ' The paste handler is attached here, two seconds after initialisation, rather than during
        ' it.
        AddHandler adxOutlookEvents.ExplorerBeforeItemPaste, AddressOf adxOutlookEvents_ExplorerBeforeItemPaste

    End Sub

#End Region

    Private Sub adxOutlookEvents_ExplorerActivateForTheFirstTime(ByVal sender As System.Object, ByVal explorer As System.Object)
        ' The handler detaches itself, so it runs only on the first explorer activation.
        RemoveHandler adxOutlookEvents.ExplorerActivate, AddressOf adxOutlookEvents_ExplorerActivateForTheFirstTime

        ' The 500 ms timer is created only while nNotifyIcon is Nothing. Any earlier timer is
        ' disposed first.
        If nNotifyIcon Is Nothing Then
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
            mdtNotifyIcon = New System.Windows.Forms.Timer
            mdtNotifyIcon.Interval = 500
            mdtNotifyIcon.Start()
        End If

        dtAddinInitialise = New System.Windows.Forms.Timer()
        ' Tag holds the activated explorer, or Nothing if the object is not an Explorer.
        dtAddinInitialise.Tag = TryCast(explorer, Microsoft.Office.Interop.Outlook.Explorer)
        dtAddinInitialise.Interval = 10
        dtAddinInitialise.Start()

        ' Adding the handler after Start is still in time. A Windows Forms timer raises Tick
        ' through this thread's message loop, which cannot run until this method returns.
        AddHandler dtAddinInitialise.Tick, AddressOf dtAddinInitialise_Tick

    End Sub

End Class
