' Finds Outlook keys in the current user's registry and reads stored connection details for the
' master database. When those details are incomplete or fail to connect, it falls back to the
' Azure sign-in. It also handles add-in startup, shutdown and ribbon clicks. AzureAuthentication
' fills its ByRef arguments from encrypted roaming values, tests them with an OleDbConnection and
' publishes the address in the shared AzureEmailAddress. The About click and Reconnect run the
' same reset sequence when BL.DBManager.MustReset is True, then log on to Evlavel again. The
' registry helpers pass each opened key along a chain through ReleaseParentKey, so that only the
' returned key stays open.
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports AddinExpress.MSO
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ComponentLogon
Imports KHCommonControls
Imports GalvoNix
Imports GarlaZo
Imports KHAzureAuthentication

''' <summary>
''' The add-in module contains components and declares the events.
''' </summary>
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ' Return the valid Outlook Registry Key
    Friend Shared Function GetOutlookRegistryKey() As RegistryKey
        ' Walks HKCU\Software\Microsoft\Office\Outlook\Settings\Data one level at a time. If any
        ' level is absent, Nothing passes down the chain and is returned, and any exception also
        ' becomes Nothing.
        Dim oOfficeKey As RegistryKey = Nothing
        Dim oOutlookKey As RegistryKey = Nothing
        oOfficeKey = Nothing
        Try
            ' Keys are opened for writing, so the returned key can be written to. The caller owns
            ' the returned key. Every other key opened here is disposed here.
            oOfficeKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If oOfficeKey Is Nothing Then
                Return Nothing
            End If
            ' The Software key stays in oOfficeKey for the Finally block, while each deeper key
            ' replaces its parent in oOutlookKey, so only the current level below Software stays
            ' open.
            oOutlookKey = oOfficeKey.OpenSubKey("Microsoft", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If oOutlookKey IsNot Nothing Then
                oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey("Office", RegistryKeyPermissionCheck.ReadWriteSubTree))
            End If
            If oOutlookKey IsNot Nothing Then
                oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey("Outlook", RegistryKeyPermissionCheck.ReadWriteSubTree))
            End If
            If oOutlookKey IsNot Nothing Then
                oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey("Settings", RegistryKeyPermissionCheck.ReadWriteSubTree))
            End If
            If oOutlookKey IsNot Nothing Then
                oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey("Data", RegistryKeyPermissionCheck.ReadWriteSubTree))
            End If

            Return oOutlookKey
        Catch
            Return Nothing
        Finally
            ' Runs on every exit path, including the early Return Nothing, so the Software key is
            ' disposed before the call ends.
            If oOfficeKey IsNot Nothing Then
                Try
                    oOfficeKey.Dispose()
                Catch
                End Try
                oOfficeKey = Nothing
            End If
        End Try
    End Function

    ' Disposes the parent key and returns the child key that was opened from it.
    Private Shared Function ReleaseParentKey(ByVal oParent As RegistryKey, ByVal oChild As RegistryKey) As RegistryKey
        ' Dispose failures are swallowed so a chain step always yields the child. The child is
        ' Nothing when the subkey does not exist, and the callers check for that before going
        ' deeper.
        Try
            oParent.Dispose()
        Catch
        End Try
        Return oChild
    End Function
    ''' <summary>
    ''' Looks under HKCU\Software\Microsoft\Office for the first numbered version, in the order
    ''' GetSubKeyNames lists them, that has an Outlook\Addins subkey, and returns that version's
    ''' Outlook key. The version and Outlook keys are opened with single-argument OpenSubKey, so
    ''' unlike GetOutlookRegistryKey the returned key is read-only. If no version qualifies,
    ''' oOutlookKey is never replaced and the Office key itself is returned. The caller owns
    ''' whichever key comes back.
    ''' </summary>
    Friend Shared Function GetCurrentOutlookRegistryKey() As RegistryKey
        Dim oOfficeKey As RegistryKey = Nothing
        Dim oOutlookKey As RegistryKey = Nothing
        oOfficeKey = Nothing
        Try
            oOfficeKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If oOfficeKey Is Nothing Then
                Return Nothing
            End If
            oOutlookKey = oOfficeKey.OpenSubKey("Microsoft", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If oOutlookKey IsNot Nothing Then
                oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey("Office", RegistryKeyPermissionCheck.ReadWriteSubTree))
            End If
            For Each sSubkey As String In oOutlookKey.GetSubKeyNames
                ' An error on one subkey is swallowed, so the scan moves on to the next name.
                Try
                    Dim dVersion As Decimal
                    ' Only names that parse as Decimal under the current culture, such as "16.0",
                    ' are treated as versions.
                    If Decimal.TryParse(sSubkey, dVersion) Then
                        ' oVersionKey is only a probe, walked down to Outlook\Addins to test that
                        ' the path exists. The Finally below disposes whatever level it reached,
                        ' including the Addins key on success.
                        Dim oVersionKey As RegistryKey = oOutlookKey.OpenSubKey(sSubkey)
                        If oVersionKey IsNot Nothing Then
                            Try
                                oVersionKey = ReleaseParentKey(oVersionKey, oVersionKey.OpenSubKey("Outlook"))
                                If oVersionKey IsNot Nothing Then
                                    oVersionKey = ReleaseParentKey(oVersionKey, oVersionKey.OpenSubKey("Addins"))
                                    If oVersionKey IsNot Nothing Then
                                        ' The probe succeeded, so the same path is reopened on
                                        ' oOutlookKey. This disposes the Office key and then the
                                        ' version key, leaving this version's Outlook key to be
                                        ' returned.
                                        oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey(sSubkey))
                                        oOutlookKey = ReleaseParentKey(oOutlookKey, oOutlookKey.OpenSubKey("Outlook"))
                                        ' Exit For still runs the inner Finally, so the probe key
                                        ' is disposed before the return.
                                        Exit For
                                    End If
                                End If
                            Catch
                            Finally
                                If oVersionKey IsNot Nothing Then
                                    Try
                                        oVersionKey.Dispose()
                                    Catch
                                    End Try
                                End If
                            End Try
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next

            Return oOutlookKey
        Catch
            Return Nothing
        Finally
            If oOfficeKey IsNot Nothing Then
                Try
                    oOfficeKey.Dispose()
                Catch
                End Try
                oOfficeKey = Nothing
            End If
        End Try
    End Function

#Region " Authentication "

#Region " Functions"
    ''' <summary>
    ''' Fills its outputs from roaming values read through Evlavel365Authentication and decrypted
    ''' with Encryption.Decrypt; a failed read or decrypt just leaves that value empty. Server,
    ''' port, database, user and password keep their incoming values unless the stored connection
    ''' string supplies a non-empty replacement. The e-mail address is always overwritten.
    ''' </summary>
    Public Shared Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)

        Dim sAzureMasterConnection As String = String.Empty
        Dim sAzureMasterCode As String = String.Empty
        ' Try to get AzureMaster
        Try
            sAzureMasterCode = Evlavel365Authentication.GetRoamingValue("RP", String.Empty)
        Catch
            sAzureMasterCode = String.Empty
        End Try

        If Not String.IsNullOrEmpty(sAzureMasterCode) Then
            Try
                sAzureMasterCode = Encryption.Decrypt(sAzureMasterCode)
            Catch
                sAzureMasterCode = String.Empty
            End Try
        End If

        ' The connection string is read only when the first value was non-empty and decrypted.
        ' Otherwise sAzureMasterConnection stays empty.
        If sAzureMasterCode <> String.Empty Then
            Try
                sAzureMasterConnection = Evlavel365Authentication.GetRoamingValue("RQ", String.Empty)
            Catch
                sAzureMasterConnection = String.Empty
            End Try

        End If

        If Not String.IsNullOrEmpty(sAzureMasterConnection) Then
            Try
                sAzureMasterConnection = Encryption.Decrypt(sAzureMasterConnection)
            Catch
                sAzureMasterConnection = String.Empty
            End Try
        End If

        ' Adds a provider when none is present, as OleDbConnection needs one. For an empty stored
        ' string the result is just "Provider=" plus sAzureProvider and ";", so no clause below
        ' can replace the incoming values.
        If sAzureMasterConnection.IndexOf("Provider=", 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
            sAzureMasterConnection = "Provider=" & sAzureProvider & ";" & sAzureMasterConnection
        End If

        ' Each clause is matched by its lowercased prefix, and its value is the trimmed text after
        ' the first "=". A clause with no "=" yields the whole clause, because IndexOf returns -1
        ' and Substring(0) is taken.
        For Each sConnectionClause As String In sAzureMasterConnection.Split(";"c)
            Dim sValue As String = String.Empty
            If sConnectionClause.ToLower.IndexOf("server") = 0 Then
                Try
                    sValue = sConnectionClause.Substring(sConnectionClause.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then

                    ' For example, "Server=tcp:host.example,1433" gives sValue
                    ' "tcp:host.example,1433". The "tcp:" prefix is dropped, then splitting at the
                    ' last comma sets sAzureServer to "host.example" and sAzurePort to ",1433",
                    ' comma included.
                    If sValue.ToLower.IndexOf("tcp:") = 0 Then
                        sValue = sValue.Substring(4)
                    End If

                    If sValue.LastIndexOf(",") > -1 Then
                        sAzurePort = sValue.Substring(sValue.LastIndexOf(","))
                        sAzureServer = sValue.Substring(0, sValue.LastIndexOf(","))
                    Else
                        sAzurePort = String.Empty
                        sAzureServer = sValue
                    End If
                End If
            ElseIf sConnectionClause.ToLower.IndexOf("initial catalog") = 0 Or sConnectionClause.ToLower.IndexOf("database") = 0 Then
                Try
                    sValue = sConnectionClause.Substring(sConnectionClause.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    sAzureDatabase = sValue
                End If
            ElseIf sConnectionClause.ToLower.IndexOf("user") = 0 Then
                Try
                    sValue = sConnectionClause.Substring(sConnectionClause.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    sAzureUsername = sValue
                End If
            ElseIf sConnectionClause.ToLower.IndexOf("password") > -1 Or sConnectionClause.ToLower.IndexOf("pwd") > -1 Then
                Try
                    sValue = sConnectionClause.Substring(sConnectionClause.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    sAzurePassword = sValue
                End If
            End If
        Next
        ' The address is read and decrypted on its own, separately from the connection string, so
        ' an incoming value is discarded even when nothing is stored.
        sAzureEmailAddress = String.Empty
        Try
            sAzureEmailAddress = Evlavel365Authentication.GetRoamingValue("RR", String.Empty)
        Catch ex As Exception
            sAzureEmailAddress = String.Empty
        End Try

        If Not String.IsNullOrEmpty(sAzureEmailAddress) Then
            Try
                sAzureEmailAddress = Encryption.Decrypt(sAzureEmailAddress)
            Catch ex As Exception
                sAzureEmailAddress = String.Empty
            End Try
        End If

        ' bCanTryAzure becomes True at the first of server, database, e-mail, username or password
        ' found empty. Each later check is skipped once it is set.
        Dim bCanTryAzure As Boolean = False

        If String.IsNullOrEmpty(sAzureServer) Then
            bCanTryAzure = True
        End If
        If Not bCanTryAzure Then
            If String.IsNullOrEmpty(sAzureDatabase) Then
                bCanTryAzure = True
            End If
        End If
        If Not bCanTryAzure Then
            If String.IsNullOrEmpty(sAzureEmailAddress) Then
                bCanTryAzure = True
            End If
        End If
        If Not bCanTryAzure Then
            If String.IsNullOrEmpty(sAzureUsername) Then
                bCanTryAzure = True
            End If
        End If
        If Not bCanTryAzure Then
            If String.IsNullOrEmpty(sAzurePassword) Then
                bCanTryAzure = True
            End If
        End If

        ' The stored details are tested by actually opening an OleDbConnection. Any exception
        ' while creating or opening it sends the call to the sign-in path, and the connection is
        ' closed and disposed either way.
        If Not bCanTryAzure Then
            Dim oCon As OleDbConnection = Nothing
            Try
                oCon = New OleDbConnection
                oCon.ConnectionString = sAzureMasterConnection
                oCon.Open()

            Catch ex As Exception
                bCanTryAzure = True
            Finally
                If oCon IsNot Nothing Then
                    Try
                        If oCon.State = ConnectionState.Open Then
                            oCon.Close()
                        End If
                    Catch
                    End Try
                    Try
                        oCon.Dispose()
                    Catch
                    End Try
                    oCon = Nothing
                End If
            End Try
        End If

        If bCanTryAzure Then
            KHAzureAuthentication.AzureAuthentication.AzureAuthentication(sAzureMaster, sAzureProvider, sAzureServer, sAzurePort, sAzureDatabase, sAzureUsername, sAzurePassword, sAzureEmailAddress)
        End If
        ' The shared AzureEmailAddress is updated only with a non-empty address, so an empty
        ' result leaves any earlier value in place.
        If Not String.IsNullOrEmpty(sAzureEmailAddress) Then
            AzureEmailAddress = sAzureEmailAddress
        End If
    End Sub

#End Region

#End Region

    Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
        Get
            ' Shadows the base property to return this module's own type, cast with CType from the
            ' base instance.
            Return CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    Private Sub AddinModule_AddinBeginShutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.AddinBeginShutdown
        ' The selected item is a COM object, so its reference is released explicitly at shutdown.
        ' A failed release is ignored, and the field is cleared either way.
        If moSelectedItem IsNot Nothing Then
            Try
                Marshal.ReleaseComObject(moSelectedItem)
            Catch
            End Try
            moSelectedItem = Nothing
        End If
        If m_fAbout IsNot Nothing Then
            ' The field is cleared before Close is called, so m_fAbout no longer refers to the
            ' form while it closes.
            Dim fAbout As LorroRix.AboutThisAddin = m_fAbout
            m_fAbout = Nothing
            fAbout.Close()
        End If
    End Sub

    Private Sub AddinModule_AddinInitialize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.AddinInitialize
        ' Attaches the explorer-activation handler with AddHandler when the add-in initializes,
        ' rather than through Handles.
        AddHandler adxOutlookEvents.ExplorerActivate, AddressOf adxOutlookEvents_ExplorerActivateForTheFirstTime
    End Sub

    Private Sub rbExpAbout_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles rbExpAbout.OnClick
        ' When a reset is required, cached session state is cleared in turn and the Evlavel logon
        ' is retried. A logon failure is ignored, so the About box can still be attempted.
        If BL.DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            KHData.FullReset(True)
            LogonHandler.Reset()
            SharedProc.ResetSettings()
            NetworkSecurity.ResetSettings()
            Try
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
        End If
        ' The flag is cleared before GetGlobalOutlookSettings runs. When Globals.gbOffline is
        ' True, OrElse skips that call and the About box opens directly.
        bGlobalOutlookSettingsGot = False
        If Globals.gbOffline OrElse GetGlobalOutlookSettings(True) Then
            DoAboutBox()
        End If
    End Sub

    Private Sub rbExpAssignAttachments_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles rbExpAssignAttachments.OnClick, rbExpAssignAttachments2.OnClick
        ' Drops double clicks: a click within two seconds of the previous one is ignored, and the
        ' timestamp moves forward even then. Clicks at 0 s, 1 s, 2.5 s and 5 s run only the first
        ' and last, since each middle click comes under two seconds after the one before it.
        If mdLastInspectorAssign = DateTime.MinValue Then
            mdLastInspectorAssign = DateTime.Now
        Else
            If mdLastInspectorAssign.AddSeconds(2) > DateTime.Now Then
                mdLastInspectorAssign = DateTime.Now
                Exit Sub
            End If
            mdLastInspectorAssign = DateTime.Now
        End If
        If GetGlobalOutlookSettings() Then
            ' Any timer left from an earlier click is shut down before a new one is made. It gets
            ' a huge interval, Stop and Enabled = False, each in its own Try so one failure does
            ' not skip the rest, and then the reference is dropped.
            If oExplorerAssignAtt IsNot Nothing Then
                Try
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
            ' The work is deferred to a 100 ms Windows Forms timer that carries the clicked
            ' button's Tag. If the sender is not an ADXRibbonButton, no timer is started.
            Dim oButton As ADXRibbonButton = TryCast(sender, ADXRibbonButton)
            If oButton IsNot Nothing Then
                Try
                    oExplorerAssignAtt = New System.Windows.Forms.Timer()
                    oExplorerAssignAtt.Tag = oButton.Tag
                    oExplorerAssignAtt.Interval = 100
                    oExplorerAssignAtt.Start()
                Catch
                    ' If creating or starting the timer fails, the half-built timer is shut down
                    ' the same way and discarded.
                    If oExplorerAssignAtt IsNot Nothing Then
                        Try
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
                End Try
            End If
        End If
    End Sub

    Private Shared Sub Reconnect(ByRef bTriedToReconnect As Boolean)
        ' Set first, so the caller sees that an attempt was made even when no reset is needed and
        ' nothing else happens.
        bTriedToReconnect = True
        If BL.DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            KHData.FullReset(True)
            LogonHandler.Reset()
            SharedProc.ResetSettings()
            NetworkSecurity.ResetSettings()
            Try
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            ' Logon continues only when settings load, the database is compatible and the blob
            ' storage check passes. AndAlso tests these in that order and skips the later checks
            ' after a failure.
            If GetGlobalOutlookSettings() AndAlso BL.DBManager.IsDBCompatible() AndAlso Globals.CheckAzureBlobStorage() Then
                ' A handler code is sought only when none is set. It comes from the data object's
                ' CurrentHandlerCode, or else from an Evlavel logon with the stored address, and a
                ' non-empty code counts as success.
                If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                    Dim oData As KHData = Nothing
                    Dim bLoggedOn As Boolean = False
                    Try
                        oData = BL.DBManager.GetGalvoNixObject()
                        If Not String.IsNullOrEmpty(oData.CurrentHandlerCode) Then
                            LogonHandler.sHandler = oData.CurrentHandlerCode
                            bLoggedOn = True
                        Else
                            Try
                                LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                    bLoggedOn = True
                                End If
                            Catch
                            End Try
                        End If
                    Catch
                    Finally
                        ' The data object is disposed on every path, including when
                        ' GetGalvoNixObject or the logon throws.
                        If oData IsNot Nothing Then
                            Try
                                oData.Dispose()
                            Catch
                            End Try
                            oData = Nothing
                        End If
                    End Try
                    ' Without a handler code the user is told, and the method returns before
                    ' Globals.SetAddinLocation runs.
                    If Not bLoggedOn Then
                        MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                        Exit Sub
                    End If
                End If
                Try
                    Globals.SetAddinLocation()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
End Class
