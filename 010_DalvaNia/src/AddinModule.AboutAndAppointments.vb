Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports GalvoNix
Imports Microsoft.Office.Interop
Imports System.Threading
Imports Microsoft.Win32
Imports LorroRix
Imports KHWPFMatSearch
Imports System.Windows.Forms
Imports System.Windows
Imports DalvaNia.BL

#Disable Warning BC42016, BC42016
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Enable Warning BC42016, BC42016
#Region "Class Level Fields"

#End Region
#Region "  Helper subs/functions"

    ''' <summary>
    ''' Display the about box.
    ''' </summary>
    Private Sub DoAboutBox()
        ' If the database needs to be reset then reset all items relevant to the logged on user of this machine, forcing a re-log on
        If DalvaNia.BL.DBManager.MustReset() Then
            ' A reset clears the stored Azure address and the saved state held by KHData,
            ' LogonHandler, SharedProc and NetworkSecurity. The log on that follows then starts
            ' from empty values rather than those kept for the previous session.
            AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            ' Any failure of the fresh log on is swallowed. The about box can still open, and the
            ' later steps run on whatever state the reset left behind.
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch ee As Exception
            End Try
        End If

        ' Nothing below runs unless GetGlobalOutlookSettings returns True, so a failure there
        ' means no form is built or shown.
        If GetGlobalOutlookSettings(True) Then
            ' The flag is True only when the database is compatible and CheckAzureBlobStorage also
            ' succeeds. Blob storage is checked only after the database check passes. The flag
            ' goes to the form's constructor, so an incompatible setup still opens the form.
            Dim bIsDBCompatible As Boolean = DalvaNia.BL.DBManager.IsDBCompatible
            If bIsDBCompatible Then bIsDBCompatible = CheckAzureBlobStorage()

            Dim sHandlerCode As String

            Try
                SetAddinLocation()
            Catch ex As Exception
                'We don't want the about button to be disabled if this fails
            End Try

            ' The form is built only while m_fAbout is Nothing. While an instance is held, a
            ' further call neither rebuilds the form nor shows it again.
            If m_fAbout Is Nothing Then
                ' get DAV settings
                DalvaNia.BL.DavSettings.LoadDavSettings()
                ' These start empty and are handed to SubjectLineSettings before being read. If
                ' they are still empty afterwards, SetSubjectLine becomes False and
                ' AppendToExistingSubjectLine becomes True, because neither equals "0".
                Dim sPrefix As String = ""
                Dim sSetSubjectLine As String = ""
                Dim sSubjectLine As String = ""
                Dim sAppendToExistingSubjectLine As String = ""

                SubjectLineSettings(sPrefix, sSetSubjectLine, sSubjectLine, sAppendToExistingSubjectLine)

                m_fAbout = New AboutThisAddin(My.Application.Info.Version.ToString(), CaseLabel, ClientLabel, AssociateLabel, bIsDBCompatible, BL.DBManager.IsEvlavel365)

                m_fAbout.SubjectPrefix = sPrefix
                m_fAbout.SubjectLine = sSubjectLine

                ' The two "0" tests map in opposite directions. "0" turns SetSubjectLine on but
                ' turns AppendToExistingSubjectLine off.
                If sSetSubjectLine = "0" Then
                    m_fAbout.SetSubjectLine = True
                Else
                    m_fAbout.SetSubjectLine = False
                End If

                If sAppendToExistingSubjectLine = "0" Then
                    m_fAbout.AppendToExistingSubjectLine = False
                Else
                    m_fAbout.AppendToExistingSubjectLine = True
                End If

                ' Each flag below has a default set by the literal it is compared with. A test
                ' against "False" leaves the option on when the value is missing or is any other
                ' text. A test against "True" leaves it off. For example, an absent
                ' ShowSaveNotifications gives True, while an absent TurnOffReprocessing gives
                ' False.
                If DavSettings.GetDavValue("ShowSaveNotifications") = "False" Then
                    m_fAbout.ShowSaveNotifications = False
                Else
                    m_fAbout.ShowSaveNotifications = True
                End If
                If DavSettings.GetDavValue("TurnOffReprocessing") = "True" Then
                    m_fAbout.TurnOffReprocessing = True
                Else
                    m_fAbout.TurnOffReprocessing = False
                End If
                If DavSettings.GetDavValue("ReprocessItemsChanges") = "True" Then
                    m_fAbout.ReprocessItemsChanges = True
                Else
                    m_fAbout.ReprocessItemsChanges = False
                End If
                If DavSettings.GetDavValue("SAVECASECODE") = "False" Then
                    m_fAbout.SaveCaseCode = False
                Else
                    m_fAbout.SaveCaseCode = True
                End If

                If DavSettings.GetDavValue("SAVECLIENTNAME") = "False" Then
                    m_fAbout.SaveClientName = False
                Else
                    m_fAbout.SaveClientName = True
                End If

                If DavSettings.GetDavValue("SAVECASEDESCRIPTION") = "False" Then
                    m_fAbout.SaveCaseDescription = False
                Else
                    m_fAbout.SaveCaseDescription = True
                End If

                ' Only the "False" case is handled here. For any other value, AllowOverride keeps
                ' whatever the constructor gave it.
                If DavSettings.GetDavValue("SAVEALLOWOVERRIDE") = "False" Then
                    m_fAbout.AllowOverride = False
                End If

                ' This is set to False every time, whatever the stored settings say.
                m_fAbout.ApplySaveCaseChanges = False

                If DavSettings.GetDavValue("STRIPEMAILCHAIN") = "True" Then
                    m_fAbout.StripEmailChain = True
                Else
                    m_fAbout.StripEmailChain = False
                End If

                If DavSettings.GetDavValue("AUTONAVIGATECASEDIARY") = "True" Then
                    m_fAbout.AutoNavigateCaseDiary = True
                Else
                    m_fAbout.AutoNavigateCaseDiary = False
                End If

                If DavSettings.GetDavValue("USEEMAILDATEFORATT") = "True" Then
                    m_fAbout.ApplyEmailDateToAllAttachments = True
                Else
                    m_fAbout.ApplyEmailDateToAllAttachments = False
                End If


                If DavSettings.GetDavValue("GROUPEMAILTOACTION") = "True" Then
                    m_fAbout.GroupEmailToAction = True
                Else
                    m_fAbout.GroupEmailToAction = False
                End If


                If DavSettings.GetDavValue("UncompleteActionsWithFollowon") = "True" Then
                    m_fAbout.UncompleteActionsWithFollowon = True
                Else
                    m_fAbout.UncompleteActionsWithFollowon = False
                End If

                If DavSettings.GetDavValue("UncompleteFutureAppointments") = "True" Then
                    m_fAbout.UncompleteFutureAppointments = True
                Else
                    m_fAbout.UncompleteFutureAppointments = False
                End If

                If DavSettings.GetDavValue("WarnPotentiallyMissing") = "False" Then
                    m_fAbout.WarnPotentiallyMissing = False
                Else
                    m_fAbout.WarnPotentiallyMissing = True
                End If

                ' When all addresses are ignored, local addresses are forced to be ignored too,
                ' and IGNORELOCALADDRESSES is not read. Otherwise the local setting is on unless
                ' it reads "False".
                If DavSettings.GetDavValue("IGNOREALLADDRESSES") = "True" Then
                    m_fAbout.IgnoreLocalAddresses = True
                    m_fAbout.IgnoreAllAddresses = True
                Else
                    m_fAbout.IgnoreAllAddresses = False
                    If DavSettings.GetDavValue("IGNORELOCALADDRESSES") = "False" Then
                        m_fAbout.IgnoreLocalAddresses = False
                    Else
                        m_fAbout.IgnoreLocalAddresses = True
                    End If
                End If

                If DavSettings.GetDavValue("CONVERTTOPDF") = "True" Then
                    m_fAbout.ConvertToPDF = True
                Else
                    m_fAbout.ConvertToPDF = False
                End If

                If DavSettings.GetDavValue("INCLUDETRACKCHANGES") = "True" Then
                    m_fAbout.IncludeTrackChanges = True
                Else
                    m_fAbout.IncludeTrackChanges = False
                End If

                ' The stored text picks exactly one of the three auto-save flags. Any value that
                ' does not match, including an empty one, falls to Case Else, which behaves the
                ' same as "Save with Options".
                sHandlerCode = DavSettings.GetDavValue("AUTOSAVESENTOPTION")

                Select Case sHandlerCode
                    Case "Save with Attachments"
                        m_fAbout.AutoSaveWithOptions = False
                        m_fAbout.AutoSaveWithAttToCase = True
                        m_fAbout.AutoSaveToCase = False

                    Case "Save with Options"
                        m_fAbout.AutoSaveToCase = False
                        m_fAbout.AutoSaveWithAttToCase = False
                        m_fAbout.AutoSaveWithOptions = True

                    ' Both the literal "Save to Case" and a version with the current label are
                    ' accepted. If CaseLabel were "Matter", both "Save to Matter" and "Save to
                    ' Case" would select AutoSaveToCase.
                    Case "Save to Case".Replace("Case", CaseLabel), "Save to Case"
                        m_fAbout.AutoSaveToCase = True
                        m_fAbout.AutoSaveWithAttToCase = False
                        m_fAbout.AutoSaveWithOptions = False

                    Case Else
                        m_fAbout.AutoSaveToCase = False
                        m_fAbout.AutoSaveWithAttToCase = False
                        m_fAbout.AutoSaveWithOptions = True
                End Select


                ' All three image options are on unless their stored value is exactly "False".
                If DavSettings.GetDavValue("IGNOREIMAGES") = "False" Then
                    m_fAbout.IgnoreImages = False
                Else
                    m_fAbout.IgnoreImages = True
                End If
                If DavSettings.GetDavValue("IGNOREIMAGESATT") = "False" Then
                    m_fAbout.IgnoreImagesAtt = False
                Else
                    m_fAbout.IgnoreImagesAtt = True
                End If
                If DavSettings.GetDavValue("IGNOREEMBEDDEDIMAGESONLY") = "False" Then
                    m_fAbout.IgnoreEmbeddedImagesOnly = False
                Else
                    m_fAbout.IgnoreEmbeddedImagesOnly = True
                End If

                ' The minimum width and height fall back to 1000 when the setting is empty.
                ' Otherwise Val reads the leading number, so "1200.5px" gives 1200.5, which rounds
                ' away from zero to 1201. Text with no leading number gives 0, not 1000. The inner
                ' Catch only triggers on a conversion failure, such as "1e20" overflowing CInt,
                ' and then 1000 is used.
                Try
                    Dim iVal As Integer

                    If String.IsNullOrEmpty(DavSettings.GetDavValue("IIMINWIDTH")) Then
                        m_fAbout.IIMinWidth = 1000
                    Else
                        Try
                            iVal = CInt(Math.Round(Val(DavSettings.GetDavValue("IIMINWIDTH")), 0, MidpointRounding.AwayFromZero))
                            m_fAbout.IIMinWidth = iVal
                        Catch
                            m_fAbout.IIMinWidth = 1000
                        End Try
                    End If

                    If String.IsNullOrEmpty(DavSettings.GetDavValue("IIMINHEIGHT")) Then
                        m_fAbout.IIMinHeight = 1000
                    Else
                        Try
                            iVal = CInt(Math.Round(Val(DavSettings.GetDavValue("IIMINHEIGHT")), 0, MidpointRounding.AwayFromZero))
                            m_fAbout.IIMinHeight = iVal
                        Catch
                            m_fAbout.IIMinHeight = 1000
                        End Try
                    End If
                Catch ex As Exception
                End Try

                ' This is set just before Show, and nothing in this method sets it back.
                EventHandler.PauseReprocessing = True

                m_fAbout.Show()
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The ribbon markup is edited only when the TabReadMessage tab carries the getVisible callback
    ''' in exactly this attribute order. That callback is then replaced by a fixed visible="true".
    ''' The second Replace runs over the whole markup, so every element marked visible="false"
    ''' anywhere in it becomes visible as well.
    ''' </summary>
    Private Sub AddinModule_OnRibbonBeforeLoad(sender As Object, e As AddinExpress.MSO.ADXRibbonBeforeLoadEventArgs) Handles Me.OnRibbonBeforeLoad
        Dim sXML As String = e.Xml

        If sXML.IndexOf("getVisible=""getVisible_Callback"" idMso=""TabReadMessage""") > -1 Then
            sXML = sXML.Replace("getVisible=""getVisible_Callback""", "visible=""true""")
            sXML = sXML.Replace("visible=""false""", "visible=""true""")
            e.Xml = sXML
        End If
    End Sub

#Region "AssignAppointments"

    ''' <summary>
    ''' The sequence is: re-log on after a required reset, handle the offline state, open the
    ''' database connection, and pass the active inspector's appointment to DoAssignAppointments as
    ''' a one-item list. If that succeeds, the AppointmentTop form region is refreshed with the
    ''' appointment's CaseReference.
    ''' </summary>
    Private Sub rbCalAssignToCase_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles rbCalAssignToCase.OnClick
        Dim oInspector As Microsoft.Office.Interop.Outlook.Inspector
        Dim oItem As Microsoft.Office.Interop.Outlook.AppointmentItem
        Dim bSuccess As Boolean

        ' If the database needs to be reset then reset all items relevant to the logged on user of this machine, forcing a re-log on
        If DalvaNia.BL.DBManager.MustReset() Then
            AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch ee As Exception
            End Try
            ' After the reset, three checks run in order. The first one to fail ends the click
            ' without any message.
            bSuccess = GetGlobalOutlookSettings()
            If bSuccess Then bSuccess = DalvaNia.BL.DBManager.IsDBCompatible
            If bSuccess Then bSuccess = CheckAzureBlobStorage()
            If Not bSuccess Then Exit Sub

            ' A handler code is needed only when LogonHandler has none. It is taken from the
            ' GalvoNix object's CurrentHandlerCode if that is set. Otherwise an explicit log on
            ' with the stored Azure address is tried, and success is judged by whether sHandler is
            ' now filled.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim khData As GalvoNix.KHData = Nothing
                Dim bIsLoggedIn As Boolean

                Try
                    khData = DalvaNia.BL.DBManager.GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(khData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = khData.CurrentHandlerCode
                        bIsLoggedIn = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)

                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then bIsLoggedIn = True

                        Catch ee As Exception
                        End Try
                    End If

                Catch ex As Exception

                Finally
                    ' The GalvoNix object is disposed in Finally, so it is released whether the
                    ' lookup succeeded, failed or threw.
                    If khData IsNot Nothing Then
                        Try
                            khData.Dispose()
                        Catch
                        End Try
                        khData = Nothing
                    End If
                End Try

                ' An exception from GetGalvoNixObject is swallowed and leaves bIsLoggedIn False,
                ' so the user sees the same "must be logged in" message as a failed log on.
                If Not bIsLoggedIn Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
        End If

        oInspector = Nothing
        oItem = Nothing

        Try
            SetAddinLocation()
        Catch ex As Exception
        End Try

        ' When offline, the user is asked whether to reconnect, and No is the default button.
        ' Answering No ends the click. Answering Yes repeats the reset, checks and handler log on,
        ' but resets only KHData and LogonHandler, not SharedProc or NetworkSecurity.
        If gbOffline Then
            Dim dlgResult As MsgBoxResult = MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & _
                                                    "Do you wish to connect to Evlavel now?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "You are working Offline")

            If dlgResult = MsgBoxResult.Yes Then
                gbOffline = False
                AddinModule.AzureEmailAddress = String.Empty

                GalvoNix.KHData.FullReset(True)
                ComponentLogon.LogonHandler.Reset()
                bSuccess = GetGlobalOutlookSettings()
                If bSuccess Then bSuccess = DalvaNia.BL.DBManager.IsDBCompatible
                If bSuccess Then bSuccess = CheckAzureBlobStorage()
                If Not bSuccess Then Exit Sub

                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    Dim khData As GalvoNix.KHData = Nothing
                    Dim bIsLoggedIn As Boolean

                    Try
                        khData = DalvaNia.BL.DBManager.GetGalvoNixObject()

                        If Not String.IsNullOrEmpty(khData.CurrentHandlerCode) Then
                            ComponentLogon.LogonHandler.sHandler = khData.CurrentHandlerCode
                            bIsLoggedIn = True
                        Else
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bIsLoggedIn = True
                                End If
                            Catch ee As Exception
                            End Try
                        End If

                    Catch ex As Exception

                    Finally
                        If khData IsNot Nothing Then
                            Try
                                khData.Dispose()
                            Catch
                            End Try
                            khData = Nothing
                        End If
                    End Try

                    If Not bIsLoggedIn Then
                        MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                        Exit Sub
                    End If
                End If

                Try
                    SetAddinLocation()
                Catch ex As Exception
                End Try
            Else
                Exit Sub
            End If
        End If

        ' If the connection cannot be opened, gbOffline is set and the assignment block below is
        ' skipped. The next click then goes through the reconnect prompt above.
        bSuccess = DBManager.OpenDBConnection()
        If Not bSuccess Then
            MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.Exclamation, "Network or connectivity problem")
            gbOffline = True
        End If

        If Not gbOffline Then
            Dim oRecips As List(Of Outlook.AppointmentItem) = Nothing

            Try
                ' Any exception in this block is only logged. Execution then carries on into the
                ' update block, whose own Try blocks absorb a missing inspector or item.
                oInspector = OutlookCode.objOutlookApp.ActiveInspector()

                oItem = TryCast(oInspector.CurrentItem, Outlook.AppointmentItem)

                ' A non-appointment item ends the click here, before the form region is refreshed.
                If oItem Is Nothing Then Exit Sub

                If Not oItem.Saved Then
                    oItem.Save()
                End If

                oRecips = New List(Of Outlook.AppointmentItem)
                oRecips.Add(oItem)

                ' If DoAssignAppointments reports failure, the list and references are dropped and
                ' the method returns. The form region is not refreshed.
                bSuccess = OutlookCode.DoAssignAppointments(oRecips, "", False)
                If Not bSuccess Then
                    If oRecips IsNot Nothing Then
                        oRecips.Clear()
                        oRecips = Nothing
                    End If

                    Try
                        If oItem IsNot Nothing Then
                            oItem = Nothing
                        End If
                    Catch ex As Exception
                    End Try

                    Try
                        If oInspector IsNot Nothing Then
                            oInspector = Nothing
                        End If
                    Catch ex As Exception
                    End Try

                    ' A forced collection lets the runtime release the Outlook wrappers whose last
                    ' managed references were just cleared.
                    GC.Collect()
                    Exit Sub
                End If

            Catch ex As Exception
                Try
                    ' Logging happens only when the debug component reports it is initialised. A
                    ' failure inside the logging is ignored too.
                    If DalvaNia.BL.Debug.Initialised Then
                        DalvaNia.BL.Debug.DebugMessage(2, "Error in comBtnAssignAttachment_Click(Insp) " & ex.Message)
                    End If
                Catch
                End Try
            End Try

            'Update appointment with Case data
            Try
                ' The case reference is read from the item's CaseReference user property. Any
                ' failure leaves it empty.
                Dim sCaseId As String = String.Empty
                Dim uProps As Outlook.UserProperties = Nothing

                Try
                    uProps = oItem.UserProperties
                Catch
                End Try
                If uProps IsNot Nothing Then
                    Try
                        sCaseId = RedemptionCode.CheckString(OutlookCode.GetOProp(uProps, "CaseReference"))
                    Catch
                    End Try
                    Try
                        ' The UserProperties collection is released explicitly once the value has
                        ' been read, whether or not the read succeeded.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(uProps)
                    Catch
                    End Try
                    uProps = Nothing
                End If
                ' This turns a Nothing result into String.Empty, so SetClientNameAndDescription
                ' always receives a string.
                If String.IsNullOrEmpty(sCaseId) Then
                    sCaseId = String.Empty
                End If

                ' The AppointmentTop form instance is looked up for the current active inspector
                ' and cast to frmAppointmentTop. If no form is found or the cast fails, the
                ' exception is swallowed and the display is simply not updated.
                CType(GetADXForm("AppointmentTop").GetForm(OutlookCode.objOutlookApp.ActiveInspector), frmAppointmentTop).SetClientNameAndDescription(sCaseId)
            Catch ex As Exception
            End Try

            Try
                If oRecips IsNot Nothing Then
                    oRecips.Clear()
                    oRecips = Nothing
                End If

                If oItem IsNot Nothing Then
                    oItem = Nothing
                End If

                If oInspector IsNot Nothing Then
                    oInspector = Nothing
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This handler runs once per arming. It takes the appointment from the timer's Tag and shuts
    ''' the timer down. It then saves the item if needed, works out the uncomplete flag, builds the
    ''' UpdateAppointment statement and runs it. Any failure along the way returns quietly.
    ''' </summary>
    Private Sub tmrItemPasted_Tick(sender As Object, e As EventArgs) Handles tmrItemPasted.Tick
        Dim oItem As Outlook.AppointmentItem = Nothing
        Dim bError As Boolean = False
        Dim iUncomplete As Integer
        Dim sSQL As String

        Try
            If tmrItemPasted IsNot Nothing Then
                If tmrItemPasted.Tag IsNot Nothing Then
                    ' The Tag is cleared straight after being read, so the same item is never
                    ' picked up twice.
                    oItem = TryCast(tmrItemPasted.Tag, Outlook.AppointmentItem)
                End If
                tmrItemPasted.Tag = Nothing
            End If
        Catch
        End Try

        Try
            If tmrItemPasted IsNot Nothing Then
                ' Each shutdown step has its own Try, so one failing does not skip the rest. Any
                ' failure sets bError and abandons the update. The interval of 1,000,000 ms is
                ' about 16.7 minutes.
                tmrItemPasted.Interval = 1000000
            End If
        Catch ex As Exception
            bError = True
        End Try

        Try
            If tmrItemPasted IsNot Nothing Then
                tmrItemPasted.Stop()
            End If
        Catch ex As Exception
            bError = True
        End Try

        Try
            If tmrItemPasted IsNot Nothing Then
                tmrItemPasted.Enabled = False
            End If
        Catch ex As Exception
            bError = True
        End Try

        Try
            ' Setting this WithEvents field to Nothing detaches this handler. Code that arms the
            ' timer again must assign a new timer to the field first.
            tmrItemPasted = Nothing
        Catch ex As Exception
            bError = True
        End Try

        If bError Then
            Try
                oItem = Nothing
            Catch
            End Try

            Exit Sub
        End If

        ' Both the compatibility check and the item check come after the timer is shut down, so an
        ' early exit still leaves the timer stopped.
        If Not IsDBCompatible() Then
            Exit Sub
        End If


        If oItem Is Nothing Then
            Exit Sub
        End If

        Try
            If Not oItem.Saved Then
                Try
                    oItem.Save()
                Catch ex As Exception
                    'This will occur if the appointment is still being created
                    oItem = Nothing
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            If oItem IsNot Nothing Then
                oItem = Nothing
            End If

            Exit Sub
        End Try

        Try
            'If we are not an organiser of this item then don't return a value
            If oItem.Organizer = DalvaNia.BL.OutlookCode.olUsername Then
                If oItem.ReminderSet = True Then
                    iUncomplete = 0
                Else
                    If DavSettings.GetDavValue("UncompleteFutureAppointments") = "True" Then
                        iUncomplete = 0
                    Else
                        iUncomplete = 1
                    End If
                End If
            Else
                iUncomplete = 0
            End If

        Catch ex As Exception
            Try
                If oItem IsNot Nothing Then
                    oItem = Nothing
                End If
            Catch
            End Try

            Exit Sub
        End Try

        sSQL = String.Empty
        Try
            ' The statement takes eleven values in this order: entry ID, UTC start twice, body,
            ' organiser, required attendees, optional attendees, subject, location, duration and
            ' the uncomplete flag. Duration is in whole minutes, so a start at 09:00 and an end at
            ' 10:30 gives "90". Text fields pass through CheckString first.
            sSQL = GetSQLStatement("UpdateAppointment", {GetAppointmentKHEntryID(oItem), Format(GetUTCTime(oItem.Start), "yyyyMMdd HH:mm:ss"), Format(GetUTCTime(oItem.Start), "yyyyMMdd HH:mm:ss"),
                                                         CheckString(oItem.Body), CheckString(oItem.Organizer), CheckString(oItem.RequiredAttendees), CheckString(oItem.OptionalAttendees), CheckString(oItem.Subject), CheckString(oItem.Location),
                                                         DateDiff(DateInterval.Minute, oItem.Start, oItem.End).ToString, iUncomplete.ToString()})
        Catch ex As Exception
            Try
                If oItem IsNot Nothing Then
                    oItem = Nothing
                End If
            Catch
            End Try

            Exit Sub
        End Try

        ' The item reference is dropped before the query runs, because the SQL text already holds
        ' every value it needs.
        Try
            If oItem IsNot Nothing Then
                oItem = Nothing
            End If
        Catch
        End Try

        Try
            ' Failures of the update are swallowed, so nothing tells the user that it was not
            ' applied.
            DBManager.ExecuteQuery(sSQL)
        Catch ex As Exception
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' This gives read-only access to the module's components container.
    ''' </summary>
    Public ReadOnly Property MyComponents As System.ComponentModel.IContainer
        Get
            Return components
        End Get
    End Property
End Class
