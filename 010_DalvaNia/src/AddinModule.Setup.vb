' Starts and wires the Outlook add-in and reacts to mail events. The constructor starts a
' background initialisation thread and hooks data-layer events to handlers in Globals and in this
' class. It also routes sent-item, processing-complete and inbox notifications to RecheckSentItems
' and CheckInbox. Both of those read three DavSettings flags, pass them to ProcessMailFolderItems
' and may start one queued reprocess thread. GetGlobalOutlookSettings copies server settings into
' DavSettings and caches whether that worked. MailForward and SetMySendTop pass a case code or XML
' to the SendTop form of a compose window, and GetAppRegistryKey opens or creates a
' per-application key under the current user's Software hive.
Option Strict Off
Option Explicit On


Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports DalvaNia.BL
Imports GalvoNix
Imports System.Threading
Imports KHDocumentClassControls

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Private SW_RESTORE As Integer = 9
    ''' <summary>
    ''' One-shot timer for a delayed second recheck of sent items. SentItemAdded creates it only
    ''' while it is Nothing, and its Tick handler disposes it and sets it back to Nothing. So a
    ''' burst of sent-item events during one interval adds just one delayed recheck after the
    ''' immediate ones.
    ''' </summary>
    Private WithEvents dtRecheckSentItems As System.Windows.Forms.Timer = Nothing
    Private mbExplorerFunctionalityStarted As Boolean = False
    Private WithEvents mdtStartExplorerFunctionality As System.Windows.Forms.Timer = Nothing
#Region " Add-in Express automatic code "

    ''' <summary>
    ''' Runs when moSelectedItem is forwarded and gets its case code from two places. The MAPI named
    ''' properties are read first, and the CaseReference user property is the fallback.
    ''' frmSendTop.RFRACaseCode is set only when the item's site GUID equals OutlookCode.SiteGuid
    ''' and OutlookCode.HasExistingCasesItemOnly returns True for the item.
    ''' </summary>
    Private Shared Sub MailForward(ByVal Forward As Object, ByRef Cancel As Boolean)
        If TypeOf moSelectedItem Is Microsoft.Office.Interop.Outlook.MailItem Then
            Dim oUserProps As Microsoft.Office.Interop.Outlook.UserProperties = Nothing
            Dim sExistingCaseCode As String = String.Empty
            Dim propAccessor As Object
            Dim sSiteGuid As String = String.Empty
            Dim sCaseCode As String = String.Empty

            Try
                ' Reading UserProperties can throw for some item types. A failure leaves
                ' oUserProps as Nothing, and the user-property lookup is skipped.
                oUserProps = moSelectedItem.UserProperties
            Catch
            End Try
            If Not oUserProps Is Nothing Then
                sExistingCaseCode = OutlookCode.GetOProp(oUserProps, "CaseReference")
                Try
                    ' The COM wrapper is released as soon as the value is read, and release errors
                    ' are ignored.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                Catch
                End Try
                oUserProps = Nothing
            End If

            propAccessor = moSelectedItem.PropertyAccessor
            sSiteGuid = String.Empty
            If Not propAccessor Is Nothing Then
                ' The X-prefixed property name is tried first; the unprefixed name is read only
                ' when that returns nothing.
                sSiteGuid = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                If String.IsNullOrEmpty(sSiteGuid) Then
                    sSiteGuid = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                End If
                ' An item with no site GUID property but with a CaseReference user property counts
                ' as belonging to the current site, so the site check further down passes for it.
                If String.IsNullOrEmpty(sSiteGuid) AndAlso Not String.IsNullOrEmpty(sExistingCaseCode) Then
                    sSiteGuid = OutlookCode.SiteGuid
                End If
                ' Same lookup order as the site GUID: the X-prefixed name first, then the plain
                ' name.
                sCaseCode = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                If String.IsNullOrEmpty(sCaseCode) Then
                    sCaseCode = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                End If
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(propAccessor)
                Catch
                End Try
                propAccessor = Nothing
            End If
            ' Example: named-property code "C1" and user-property code "C2" give "C1". With an
            ' empty named-property code, "C2" is used. With both empty, RFRACaseCode is left as it
            ' is.
            If sSiteGuid = OutlookCode.SiteGuid Then
                If Not String.IsNullOrEmpty(sCaseCode) Then
                    If OutlookCode.HasExistingCasesItemOnly(moSelectedItem) Then
                        frmSendTop.RFRACaseCode = sCaseCode
                    End If
                ElseIf Not String.IsNullOrEmpty(sExistingCaseCode) Then
                    If OutlookCode.HasExistingCasesItemOnly(moSelectedItem) Then
                        frmSendTop.RFRACaseCode = sExistingCaseCode
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets Add-in Express Container.
    ''' </summary>
    ''' <returns>IContainer value</returns>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        ' The container is created on first request, and later calls return the same instance.
        If components Is Nothing Then
            components = New System.ComponentModel.Container
        End If
        GetContainer = components
    End Function

    ''' <summary>
    ''' Add-in Express automatic code
    ''' Required by Add-in Express - do not modify
    ''' </summary>
    <ComRegisterFunctionAttribute()> Public Shared Sub AddinRegister(ByVal t As System.Type)
        AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
    End Sub

    ''' <summary>
    ''' Add-in Express automatic code
    ''' Required by Add-in Express - do not modify
    ''' </summary>
    <ComUnregisterFunctionAttribute()> Public Shared Sub AddinUnregister(ByVal t As System.Type)
        AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
    End Sub

    ''' <summary>
    ''' Add-in Express automatic code
    ''' Required by Add-in Express - do not modify
    ''' </summary>
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

    Public Function IsNewAddin() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Instance entry point that hands straight to the shared SetMySendTop, so callers without an
    ''' instance can use the shared form.
    ''' </summary>
    Public Sub SetSendTop(ByVal oInspector As Microsoft.Office.Interop.Outlook.Inspector, ByVal sXML As String)

        SetMySendTop(oInspector, sXML)

    End Sub

    Public Shared Sub SetMySendTop(ByVal oInspector As Microsoft.Office.Interop.Outlook.Inspector, ByVal sXML As String)

        Dim oSendTop As frmSendTop = Nothing

        Try
            ' Any failure here gives Nothing and leads to the deferred path below, for example
            ' when the inspector has no SendTop form yet or the form is of another type.
            oSendTop = CType(GetADXForm("SendTop").GetForm(oInspector), frmSendTop)
        Catch
        End Try
        If Not oSendTop Is Nothing Then
            oSendTop.SetDataFromXML(sXML)
        Else
            ' No form is available yet, so the XML is carried in a SendTopSetter on the timer's
            ' Tag. mtComposer_Tick gets it from there after 2000 ms.
            BL.Debug.DebugMessage(DebugLevels.SendMail_RFRA, "SetSendTop: No SendTop, start mtComposer")
            ' A Windows Forms timer ticks through the message loop of the thread that starts it,
            ' so this path needs to run on the UI thread.
            Dim mt As New System.Windows.Forms.Timer
            AddHandler mt.Tick, AddressOf mtComposer_Tick
            Dim mts As New SendTopSetter
            mts.sXML = sXML
            mt.Tag = mts
            mt.Interval = 2000
            mt.Start()
        End If
        oSendTop = Nothing


    End Sub

    Public Shared Function GetGlobalOutlookSettings() As Boolean
        Return GetGlobalOutlookSettings(False)
    End Function

    ''' <summary>
    ''' Loads the global Outlook settings row into DavSettings. It returns True unless an Azure
    ''' connection error was reported or an exception was thrown.
    ''' </summary>
    Public Shared Function GetGlobalOutlookSettings(ByVal bAfterReset As Boolean) As Boolean
        Dim oGalvoNix As KHData
        Dim sSQLStatement As String
        Dim dsOutlookSettings As DataSet = Nothing
        Dim rsOutlookSettings As DataRowCollection
        Dim oRowOutlookSettings As DataRow = Nothing
        Dim bNotReady As Boolean = False

        ' While bGlobalOutlookSettingsGot is set, later calls return the cached result without
        ' touching the database.
        If bGlobalOutlookSettingsGot Then
            Return bGlobalOutlookSettingsValid
        End If
        ' The flag is set before any work is done, so a failed load is not retried by later calls.
        ' They keep getting False until the flag is cleared.
        bGlobalOutlookSettingsGot = True
        Try
            oGalvoNix = Nothing
            Try
                oGalvoNix = DBManager.GetGalvoNixObject(bAfterReset)
            Catch
                oGalvoNix = Nothing
            End Try
            If Not oGalvoNix Is Nothing Then
                ' When the database type is azuresql and the data object already reports an Azure
                ' error, all KHData state is reset. The object is then disposed and replaced once,
                ' always with False as the argument.
                If (oGalvoNix.GetSAMValue("database", "DBType").ToLower = "azuresql") Then
                    If Not String.IsNullOrEmpty(oGalvoNix.AzureError) Then
                        Try
                            KHData.FullReset(True)
                        Catch
                        End Try
                        Try
                            oGalvoNix.Dispose()
                        Catch

                        End Try
                        Try
                            oGalvoNix = BL.DBManager.GetGalvoNixObject(False)
                        Catch
                            oGalvoNix = Nothing
                        End Try
                    End If
                End If
            End If
            If Not oGalvoNix Is Nothing Then
                ' Records msAddinLocation under section console, key OutlookExePath, in the
                ' console settings file the data object points to. This is skipped when either
                ' value is empty.
                If msAddinLocation <> "" Then
                    If oGalvoNix.EvlavelConsole <> "" Then
                        WritePrivateProfileString("console", "OutlookExePath", msAddinLocation, oGalvoNix.EvlavelConsole)
                    End If
                End If
                sSQLStatement = Globals.GetSQLStatement("GetGlobalOutlookSettings")
                dsOutlookSettings = oGalvoNix.FillDataSetFromStatementWithoutTransaction(sSQLStatement)
                ' An Azure error after the query shows a message box, which adds the client IP and
                ' restart advice when an IP is known. The result is marked not ready, but any
                ' returned dataset is still applied below.
                If Not String.IsNullOrEmpty(oGalvoNix.AzureError) Then
                    Dim sMessage As String
                    sMessage = String.Empty
                    sMessage = oGalvoNix.AzureError
                    If Not String.IsNullOrEmpty(oGalvoNix.AzureIP) Then
                        sMessage &= vbCrLf & vbCrLf & "Your IP Address: (" & oGalvoNix.AzureIP & ")"
                        sMessage &= vbCrLf & vbCrLf & "Please ask your IT support to grant this access to you."
                        sMessage &= vbCrLf & vbCrLf & "Once access has been granted you must restart Outlook"
                    End If
                    MsgBox(sMessage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Cannot connect to Evlavel")
                    bNotReady = True
                End If
                If Not dsOutlookSettings Is Nothing Then
                    ' Only the first row of the first table is used. An empty table leaves
                    ' oRowOutlookSettings as Nothing, so no values change, but the settings are
                    ' still saved.
                    rsOutlookSettings = DBManager.GetFirstRowSetFromDS(dsOutlookSettings)
                    If Not rsOutlookSettings Is Nothing Then
                        If rsOutlookSettings.Count > 0 Then
                            oRowOutlookSettings = rsOutlookSettings(0)
                        End If
                    End If
                    If Not oRowOutlookSettings Is Nothing Then
                        ' Each of the three flags takes the server value when the local value is
                        ' missing or AllowOverride is off. Example: AllowOverride False,
                        ' StoreCaseCode True and local SAVECASECODE "False" give "True". With
                        ' AllowOverride True and a local value present, the local value stays.
                        If Not DavSettings.HasDavValue("SAVECASECODE") Or Not oRowOutlookSettings.Item("AllowOverride") Then
                            If CBool(oRowOutlookSettings.Item("StoreCaseCode")) Then
                                DavSettings.SetDavValue("SAVECASECODE", "True")
                            Else
                                DavSettings.SetDavValue("SAVECASECODE", "False")
                            End If
                        End If
                        If Not DavSettings.HasDavValue("SAVECLIENTNAME") Or Not oRowOutlookSettings.Item("AllowOverride") Then
                            If CBool(oRowOutlookSettings.Item("StoreClientName")) Then
                                DavSettings.SetDavValue("SAVECLIENTNAME", "True")
                            Else
                                DavSettings.SetDavValue("SAVECLIENTNAME", "False")
                            End If
                        End If
                        If Not DavSettings.HasDavValue("SAVECASEDESCRIPTION") Or Not oRowOutlookSettings.Item("AllowOverride") Then
                            If CBool(oRowOutlookSettings.Item("StoreCaseDescription")) Then
                                DavSettings.SetDavValue("SAVECASEDESCRIPTION", "True")
                            Else
                                DavSettings.SetDavValue("SAVECASEDESCRIPTION", "False")
                            End If
                        End If
                        ' SAVEALLOWOVERRIDE always mirrors the server row, whatever the local
                        ' value was.
                        If CBool(oRowOutlookSettings.Item("AllowOverride")) Then
                            DavSettings.SetDavValue("SAVEALLOWOVERRIDE", "True")
                        Else
                            DavSettings.SetDavValue("SAVEALLOWOVERRIDE", "False")
                        End If
                    End If
                    DavSettings.SaveDavSettings()
                    Try
                        dsOutlookSettings.Dispose()
                    Catch ex As Exception

                    End Try
                    dsOutlookSettings = Nothing
                End If
                ' The data object is released through DBManager once the settings are applied.
                DBManager.KillKHDataObject(oGalvoNix)
                oGalvoNix = Nothing
            Else
                ' With no data object, the add-in is marked offline. bNotReady stays False, so the
                ' call still returns True.
                Globals.gbOffline = True
            End If
        Catch ex As Exception
            ' Any exception in the load makes the cached result False.
            bNotReady = True
        End Try
        bGlobalOutlookSettingsValid = Not bNotReady
        Return bGlobalOutlookSettingsValid
    End Function

    ''' <summary>
    ''' Answers KHData's GetCurrentHandler event. sHandler is overwritten only when a logged-on
    ''' handler exists; otherwise the caller's value is left as it is.
    ''' </summary>
    Private Shared Sub GetLoggedOnHandler(ByRef sHandler As String)
        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
            sHandler = ComponentLogon.LogonHandler.sHandler
        End If
    End Sub
    ''' <summary>
    ''' Answers DocumentClassSelectGrid's request for a data object. When the object has no current
    ''' handler code, it is filled from IOManager. Errors while doing so are swallowed, and the
    ''' object is still returned.
    ''' </summary>
    Private Sub GetGalvoNix(ByRef oKHD As KHData)
        Dim sHandlerCode As String = String.Empty

        oKHD = DBManager.GetGalvoNixObject
        Try
            If String.IsNullOrEmpty(oKHD.CurrentHandlerCode) Then
                sHandlerCode = IOManager.GetHandlerCode()
                If Not String.IsNullOrEmpty(sHandlerCode) Then
                    oKHD.CurrentHandlerCode = sHandlerCode
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Public Sub New()
        MyBase.New()

        Try
            ' Initialisation runs on its own thread and is not joined, so the constructor does not
            ' wait for it.
            Dim oInitThread As New Thread(New ThreadStart(Sub() LanneVan.Pose.StartInitialise()))
            oInitThread.Start()
        Catch
        End Try
        ' These static event hooks are attached before InitializeComponent, so data-layer events
        ' raised during designer setup already reach their handlers.
        AddHandler KHData.AzureHandler, AddressOf Globals.SetAzureHandler
        AddHandler KHData.IPChanged, AddressOf Globals.IPChanged
        AddHandler KHData.GetCurrentHandler, AddressOf GetLoggedOnHandler
        AddHandler DocumentClassSelectGrid.GetGalvoNix, AddressOf GetGalvoNix
        AddHandler LorroRix.AddCaseAttachmentsFmw.CheckCheckout, AddressOf Globals.CheckCheckout
        System.Windows.Forms.Application.EnableVisualStyles()

        'This call is required by the Add-in Express Add-in Module Designer.
        InitializeComponent()
        ' goEventHandler is created after InitializeComponent. CheckInbox and RecheckSentItems
        ' read its moInbox and moSentItems.
        Globals.goEventHandler = New EventHandler
        AddHandler EventHandler.SentItemAdded, AddressOf SentItemAdded
        ' ProcessingComplete from OutlookCode takes the same path as a new sent item.
        AddHandler BL.OutlookCode.ProcessingComplete, AddressOf SentItemAdded
        AddHandler EventHandler.CheckInbox, AddressOf CheckInbox
    End Sub

    ''' <summary>
    ''' Processes inbox items with the three DavSettings flags, then starts a queued reprocess
    ''' thread when exactly one is waiting. All errors are swallowed.
    ''' </summary>
    Private Sub CheckInbox()
        Dim bProcessAttachments As Boolean
        Dim bProcessSubjects As Boolean
        Dim bProcessBodies As Boolean
        Try
            ' Nothing happens until Outlook has an application object, an active explorer and an
            ' active window.
            If BL.OutlookCode.objOutlookApp Is Nothing Then Exit Sub
            If BL.OutlookCode.objOutlookApp.ActiveExplorer Is Nothing Then Exit Sub
            If BL.OutlookCode.objOutlookApp.ActiveWindow Is Nothing Then Exit Sub
            BL.DavSettings.LoadDavSettings()
            ' Each flag defaults to True and keeps that value when its setting can't be converted.
            ' For example, an empty string makes CBool throw, so the flag stays True.
            bProcessAttachments = True
            bProcessSubjects = True
            bProcessBodies = True
            Try
                bProcessAttachments = CBool(BL.DavSettings.GetDavValue("SAVECASECODE"))
            Catch
            End Try
            Try
                bProcessSubjects = CBool(BL.DavSettings.GetDavValue("SAVECLIENTNAME"))
            Catch
            End Try
            Try
                bProcessBodies = CBool(BL.DavSettings.GetDavValue("SAVECASEDESCRIPTION"))
            Catch
            End Try

            Try
                ' The folder is sorted by SentOn before ProcessMailFolderItems walks it.
                Globals.goEventHandler.moInbox.Sort("[SentOn]")
                ProcessMailFolderItems(Globals.goEventHandler.moInbox, bProcessAttachments, bProcessSubjects, bProcessBodies, True, 10)
            Catch
            End Try
            ' The single queued thread is taken off the list before it starts. With zero or two or
            ' more threads queued, none is started here.
            If moReprocessThreads.Count = 1 Then
                Dim oThread2 As Thread = Nothing
                Try
                    oThread2 = moReprocessThreads.Item(0)
                Catch
                End Try
                Try
                    moReprocessThreads.RemoveAt(0)
                Catch
                End Try
                If Not oThread2 Is Nothing Then
                    oThread2.Start()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as CheckInbox, applied to the sent items folder.
    ''' </summary>
    Private Sub RecheckSentItems()
        Dim bProcessAttachments As Boolean
        Dim bProcessSubjects As Boolean
        Dim bProcessBodies As Boolean
        Try
            If BL.OutlookCode.objOutlookApp Is Nothing Then Exit Sub
            If BL.OutlookCode.objOutlookApp.ActiveExplorer Is Nothing Then Exit Sub
            If BL.OutlookCode.objOutlookApp.ActiveWindow Is Nothing Then Exit Sub
            BL.DavSettings.LoadDavSettings()
            bProcessAttachments = True
            bProcessSubjects = True
            bProcessBodies = True
            Try
                bProcessAttachments = CBool(BL.DavSettings.GetDavValue("SAVECASECODE"))
            Catch
            End Try
            Try
                bProcessSubjects = CBool(BL.DavSettings.GetDavValue("SAVECLIENTNAME"))
            Catch
            End Try
            Try
                bProcessBodies = CBool(BL.DavSettings.GetDavValue("SAVECASEDESCRIPTION"))
            Catch
            End Try

            Try
                Globals.goEventHandler.moSentItems.Sort("[SentOn]")
                ProcessMailFolderItems(Globals.goEventHandler.moSentItems, bProcessAttachments, bProcessSubjects, bProcessBodies, True, 10)
            Catch
            End Try
            If moReprocessThreads.Count = 1 Then
                Dim oThread2 As Thread = Nothing
                Try
                    oThread2 = moReprocessThreads.Item(0)
                Catch
                End Try
                Try
                    moReprocessThreads.RemoveAt(0)
                Catch
                End Try
                If Not oThread2 Is Nothing Then
                    oThread2.Start()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' An exact "True" in ReprocessItemsChanges suppresses all rechecking. Otherwise one recheck
    ''' runs now and another after 1000 ms, unless a delayed recheck is already pending.
    ''' </summary>
    Public Sub SentItemAdded()
        If DavSettings.GetDavValue("ReprocessItemsChanges") = "True" Then
            'do nothing
        Else
            RecheckSentItems()
            If dtRecheckSentItems Is Nothing Then
                dtRecheckSentItems = New System.Windows.Forms.Timer
                dtRecheckSentItems.Interval = 1000
                dtRecheckSentItems.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped, disposed and cleared before the recheck. This makes each timer fire
    ''' once and lets the next SentItemAdded create a new one.
    ''' </summary>
    Private Sub dtRecheckSentItems_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtRecheckSentItems.Tick
        If Not dtRecheckSentItems Is Nothing Then
            Try
                dtRecheckSentItems.Stop()
            Catch
            End Try
            Try
                dtRecheckSentItems.Dispose()
            Catch
            End Try
            dtRecheckSentItems = Nothing
        End If
        RecheckSentItems()
    End Sub

    ''' <summary>
    ''' AzureAuthentication is subscribed only while a KHData object is built and named, so only
    ''' events raised in that span reach it. Exceptions are caught, so the handler is always removed
    ''' afterwards.
    ''' </summary>
    Public Shared Sub CheckAzureAuthentication()
        AddHandler KHData.AzureAuthentication, AddressOf AzureAuthentication
        Dim oGalvoNix As KHData = Nothing
        Try
            oGalvoNix = New KHData(True, True)
            oGalvoNix.ApplicationName("KHFramework")
        Catch ex As Exception

        Finally
            If Not oGalvoNix Is Nothing Then
                Try
                    oGalvoNix.Dispose()
                Catch

                End Try
                oGalvoNix = Nothing
            End If
        End Try
        RemoveHandler KHData.AzureAuthentication, AddressOf AzureAuthentication
    End Sub


    ''' <summary>
    ''' Get the registry key for the application (also create it if it does not exist)
    ''' </summary>
    Friend Shared Function GetAppRegistryKey(ByVal sApplicationName As String) As Microsoft.Win32.RegistryKey
        ' Returns HKCU\Software\Evlavel\<sApplicationName> opened for writing, creating any
        ' missing level. For example, "Console" gives HKCU\Software\Evlavel\Console. Any open or
        ' create failure returns Nothing. The caller owns the returned key and must close it.
        Dim swkApp, swkEvlavel As Microsoft.Win32.RegistryKey
        Dim swkBackUp As Microsoft.Win32.RegistryKey
        swkBackUp = Nothing
        Try
            swkApp = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            'assume key does not exist
            swkApp = Nothing
        End Try
        ' Software is created only when it can't be opened; failure to create it returns Nothing.
        If swkApp Is Nothing Then
            Try
                swkApp = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                'assume Access Denied
                Return Nothing
            End Try
        End If
        If swkApp Is Nothing Then
            'assume Access Denied
            Return Nothing
        End If
        swkEvlavel = Nothing
        Try
            swkEvlavel = swkApp.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            'assume key does not exist
            swkEvlavel = Nothing
        End Try
        If swkEvlavel Is Nothing Then
            Try
                swkEvlavel = swkApp.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                'assume Access Denied
                swkApp.Close()
                Return Nothing
            End Try
        End If
        ' The parent key is closed once the child has been obtained; only the innermost key is
        ' returned open.
        swkApp.Close()
        If swkEvlavel Is Nothing Then
            'assume Access Denied
            Return Nothing
        End If
        swkBackUp = Nothing
        Try
            swkBackUp = swkEvlavel.OpenSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            'assume key does not exist
        End Try
        ' As with the parent keys, the application key is opened first and created only when that
        ' gives Nothing.
        If swkBackUp Is Nothing Then
            Try
                swkBackUp = swkEvlavel.CreateSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                'assume Access Denied
                swkEvlavel.Close()
                Return Nothing
            End Try
        End If
        swkEvlavel.Close()
        If swkBackUp Is Nothing Then
            'assume Access Denied
            Return Nothing
        End If
        Return swkBackUp
    End Function


End Class
