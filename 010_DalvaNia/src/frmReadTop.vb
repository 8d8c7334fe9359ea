' Shows the case, client and filing status of the mail item open in an Outlook inspector, using a
' LorroRix.ReadTopControl hosted in ElementHost1, and handles that control's logo, case-number and
' print events. SetClientNameAndDescription looks the case up through a GalvoNix.KHData query,
' builds a warning about whether the filed document still exists, and passes the result to the
' control. Most paths through that lookup, and every Resize, end in DoSetSize. DoSetSize debounces
' into dtSetSize_Tick, which makes the form's height follow the control's measured height. Closing
' the watched inspector sets mbInspectorUnloaded; the next inspector activation then rebuilds the
' control if needed and restarts the load timer.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports DalvaNia.BL
Imports DalvaNia.BL.Debug

''' <summary>
''' Form and control events arrive on the UI thread, so fields such as oRTC, dtSetSize and
''' moAssignedMatter are used without locking. The only code here that runs elsewhere is the
''' diary-opening thread started in oRTC_CaseNumberClicked, and it reads moAssignedMatter.
''' </summary>
Public Class frmReadTop

    ''' <summary>
    ''' Matter found for the open item by oRTC_CaseNumberClicked. Once set, it is reused for later
    ''' clicks, and this class assigns it in only one place and never clears it.
    ''' </summary>
    Private moAssignedMatter As LorroRix.AssignedMatter

    ''' <summary>
    ''' Created by DoLoad with a 500 ms interval and its Tag set to the start time as text.
    ''' KillLoadTimer tears it down.
    ''' </summary>
    Private WithEvents dtLoadTimer As Windows.Forms.Timer = Nothing
    Private dStartCheckingForReload As Date
    ''' <summary>
    ''' Declared WithEvents so that the control's LogoClicked, CaseNumberClicked and PrintClicked
    ''' events reach the handlers below. Replacing the instance rewires those handlers to the new
    ''' control.
    ''' </summary>
    Private WithEvents oRTC As LorroRix.ReadTopControl

    ''' <summary>
    ''' One-shot timer that debounces resizing. DoSetSize replaces it and dtSetSize_Tick clears it,
    ''' so a non-Nothing value means a resize is still pending.
    ''' </summary>
    Private WithEvents dtSetSize As Windows.Forms.Timer

    Private msLastCheckedSubject As String = String.Empty
    Private mdtLastCheckedSentDate As Date = Nothing

    ''' <summary>
    ''' Set when the watched inspector closes and cleared on the next inspector activation, which
    ''' then reloads the form.
    ''' </summary>
    Private mbInspectorUnloaded As Boolean = False
    ''' <summary>
    ''' Only the Close event is handled, and it feeds mbInspectorUnloaded.
    ''' </summary>
    Private WithEvents moInspector As Outlook.InspectorEvents_10_Event

    Private mnLogonAttempts As Integer = 0

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        oRTC = New LorroRix.ReadTopControl
        ' The control is attached before DoLoad, so later size updates measure it rather than fall
        ' back to the host's own height.
        ElementHost1.Child = oRTC
        DoLoad()
    End Sub

    Private Sub frmReadTop_ADXInspectorActivate(ByVal sender As Object, ByVal args As AddinExpress.OL.ADXOlForm.ADXInspectorActivateEventArgs) Handles Me.ADXInspectorActivate
        ' Reloads only after moInspector_Close has flagged the inspector as unloaded. Any other
        ' activation leaves the form exactly as it is.
        If mbInspectorUnloaded Then
            mbInspectorUnloaded = False
            ' A new control is built only if the field is empty; an existing control is kept and
            ' reattached as it is.
            If oRTC Is Nothing Then
                oRTC = New LorroRix.ReadTopControl
                ElementHost1.Child = oRTC
            End If

            DoLoad()
        End If
    End Sub

    Private Sub frmReadTop_Load(sender As Object, e As EventArgs)

    End Sub

    Private Sub DoLoad()
        ' Any running load timer is stopped and disposed first, so repeated calls never leave two
        ' of them ticking.
        If dtLoadTimer IsNot Nothing Then
            dtLoadTimer.Stop()
            dtLoadTimer.Dispose()
            dtLoadTimer = Nothing
        End If
        dtLoadTimer = New Windows.Forms.Timer
        dtLoadTimer.Interval = 500
        ' The tag records the local time at which loading began, stored as text.
        dtLoadTimer.Tag = Date.Now.ToString
        dtLoadTimer.Start()
    End Sub

    ''' <summary>
    ''' Fills the banner in two passes. First it shows caseRef (or "*") with no warning, so the
    ''' banner is never blank. Then it replaces that with the database row found by track reference
    ''' or case reference. bFound comes from the caller and may be overridden by a setting, by an
    ''' unsaved mail item or by the creation-details lookup. sNotFoundTooltip is shown as it is only
    ''' when bFound stays False. Query and field errors are swallowed, so the placeholder stays on
    ''' failure.
    ''' </summary>
    Friend Sub SetClientNameAndDescription(caseRef As String, nTrackReference As Integer, bFound As Boolean, sNotFoundTooltip As String)
        Dim oResults As DataSet = Nothing
        Dim oRow As DataRow = Nothing
        Dim sSQL As String
        Dim oKHData As GalvoNix.KHData = Nothing

        Try
            If Not String.IsNullOrEmpty(caseRef) Then
                oRTC.SetClientAndMatter(caseRef, "*", "*", True, String.Empty)
            Else
                oRTC.SetClientAndMatter("*", "*", "*", True, String.Empty)
            End If

            ' When offline, the placeholder values stay and only the size is refreshed; no
            ' database work is attempted.
            If gbOffline Then
                DoSetSize()
                Exit Sub
            End If

            Try
                sSQL = ""
                ' For an Integer, comparing with Nothing is comparing with 0. A track reference of
                ' 0 therefore means "none", and the case reference is used instead.
                If nTrackReference <> Nothing Then
                    sSQL = GetSQLStatement("ClientNameAndDescriptionFromTrackReference", New String() {nTrackReference.ToString})
                Else
                    ' With no track reference, an empty or wildcard case reference gives nothing
                    ' to look up, so the placeholder stays. These exits happen before oKHData is
                    ' created.
                    If String.IsNullOrEmpty(caseRef) Then Exit Sub
                    If caseRef = "*" Then Exit Sub
                    sSQL = GetSQLStatement("ClientNameAndDescription", New String() {caseRef})
                End If
                ' From here on, every path releases this object through KillKHDataObject, either
                ' in one of the early exits or in the cleanup after the outer Try.
                oKHData = BL.DBManager.GetGalvoNixObject()
                Try
                    ' A failing query is ignored and leaves oResults as Nothing; the next check
                    ' turns that into an exit.
                    oResults = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                Catch
                End Try
                If oResults Is Nothing Then
                    ' Exit Try jumps to the cleanup at the end of the method. That cleanup
                    ' disposes, releases the data object and resizes, just as the explicit exits
                    ' below do.
                    Exit Try
                End If
                ' Each of the four checks below guards one level of the result (tables collection,
                ' table count, rows collection, row count). Each ends the same way and leaves the
                ' placeholder banner in place.
                If oResults.Tables Is Nothing Then
                    Try
                        oResults.Dispose()
                    Catch
                    End Try
                    oResults = Nothing
                    DoSetSize()
                    BL.DBManager.KillKHDataObject(oKHData)
                    Exit Sub
                End If
                If oResults.Tables.Count = 0 Then
                    Try
                        oResults.Dispose()
                    Catch
                    End Try
                    oResults = Nothing
                    DoSetSize()
                    BL.DBManager.KillKHDataObject(oKHData)
                    Exit Sub
                End If
                If oResults.Tables(0).Rows Is Nothing Then
                    Try
                        oResults.Dispose()
                    Catch
                    End Try
                    oResults = Nothing
                    DoSetSize()
                    BL.DBManager.KillKHDataObject(oKHData)
                    Exit Sub
                End If

                If oResults.Tables(0).Rows.Count = 0 Then
                    Try
                        oResults.Dispose()
                    Catch
                    End Try
                    oResults = Nothing
                    DoSetSize()
                    BL.DBManager.KillKHDataObject(oKHData)
                    Exit Sub
                End If

                Dim sCaseRef As String = String.Empty
                Dim sClient As String = String.Empty
                Dim sDescription As String = String.Empty

                ' Only the first row is used, even if the query returns several.
                oRow = oResults.Tables(0).Rows(0)

                Try
                    ' Each column is read separately, so a missing column leaves only that field
                    ' empty; a DBNull value also gives an empty string.
                    sCaseRef = oRow("CaseRef").ToString.Trim
                Catch
                End Try

                Try
                    sClient = oRow.Item("CLNAME").ToString.Trim
                Catch
                End Try

                Try
                    sDescription = oRow.Item("Description").ToString.Trim
                Catch
                End Try

                ' bAdd marks a mail item that has never been saved. When set, it suppresses all
                ' warning text further down.
                Dim bAdd As Boolean

                ' A value of exactly "False" forces bFound to True whatever the caller passed.
                ' bAdd stays False in this case, so the creation-details lookup below still runs
                ' and can set bFound back to False.
                If BL.DavSettings.GetDavValue("WarnPotentiallyMissing") = "False" Then
                    'always assume that the file attachments are OK to see
                    bFound = True

                ElseIf InspectorObj IsNot Nothing _
                    AndAlso TypeOf (InspectorObj) Is Outlook.Inspector _
                    AndAlso CType(InspectorObj, Outlook.Inspector).CurrentItem IsNot Nothing _
                    AndAlso TypeOf CType(InspectorObj, Outlook.Inspector).CurrentItem Is Outlook.MailItem _
                    AndAlso String.IsNullOrEmpty(CType(CType(InspectorObj, Outlook.Inspector).CurrentItem, Outlook.MailItem).EntryID) Then
                    ' An empty EntryID means the inspector's mail item has never been saved to a
                    ' store, so there is no filed copy to warn about yet.
                    bFound = True

                    bAdd = True

                End If

                Try
                    ' The first result set is finished with here; oResults is reused for the
                    ' creation-details query.
                    oResults.Dispose()
                Catch
                End Try
                oResults = Nothing

                Dim sNotFoundWarning As String = String.Empty

                If Not bAdd Then
                    If Not bFound Then
                        'May have been amended in the Frameless Send and File - in which case the Env object is showing an INCOMPLETE (red) mark but the file is there. In this case we are given sNotFoundTooltip - do not bother getting the Diary information just display that
                        sNotFoundWarning = sNotFoundTooltip
                    Else
                        sNotFoundWarning = String.Empty
                        ' Creation details are keyed only by track reference. With a reference of
                        ' 0 no query runs, and because oResults was cleared above, the warning
                        ' stays empty.
                        If nTrackReference <> Nothing Then
                            sSQL = GetSQLStatement("GetDATCreationDetails", New String() {nTrackReference.ToString.Trim})
                            Try
                                oResults = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                            Catch
                            End Try
                        End If
                        If oResults IsNot Nothing Then
                            If oResults.Tables IsNot Nothing AndAlso oResults.Tables.Count > 0 _
                                AndAlso oResults.Tables(0).Rows IsNot Nothing AndAlso oResults.Tables(0).Rows.Count > 0 Then
                                Try
                                    ' The three parts are built in one expression. A missing
                                    ' column, or a CreatedOn that will not convert to Date,
                                    ' therefore drops the whole "Assigned by" line rather than
                                    ' part of it. The date is shown as a two-digit day, an
                                    ' abbreviated month name and a four-digit year.
                                    sNotFoundWarning = "Assigned by " & oResults.Tables(0).Rows(0)("CreatedBy").ToString.Trim & " on " & CType(oResults.Tables(0).Rows(0)("CreatedOn"), Date).ToString("dd MMM yyyy") & " from: " & oResults.Tables(0).Rows(0)("SOURCE").ToString.Trim
                                Catch
                                End Try
                                Try
                                    ' FileExists is read as three cases: -1 and 0 each append
                                    ' their own note, and any other value appends nothing.
                                    If oResults.Tables(0).Rows(0)("FileExists") = -1 Then
                                        'The file existence is not checked
                                        sNotFoundWarning &= vbCrLf & vbCrLf & "Please Note: Your database is not configured to check file existence."
                                    ElseIf oResults.Tables(0).Rows(0)("FileExists") = 0 Then
                                        ' A 0 overrides any earlier True, whether it came from the
                                        ' caller or from WarnPotentiallyMissing, so the banner
                                        ' reports the file as missing.
                                        bFound = False

                                        sNotFoundWarning &= vbCrLf & vbCrLf & "Please Note: While the email was assigned and information was written to the Diary,"
                                        sNotFoundWarning &= vbCrLf & "the system can no longer find the document in its location:"
                                        ' The stored FilePath follows on its own line, so the user
                                        ' sees where the document was expected.
                                        sNotFoundWarning = sNotFoundWarning + vbCrLf + oResults.Tables(0).Rows(0)("FilePath")

                                        sNotFoundWarning &= vbCrLf & vbCrLf & "In order to prevent loss of data we recommend that you re-assign this email."
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                            Try
                                oResults.Dispose()
                            Catch
                            End Try
                            oResults = Nothing
                        End If
                    End If
                End If

                ' Replaces the placeholder values set at the start with the looked-up case
                ' reference, client, description, final bFound and warning text.
                oRTC.SetClientAndMatter(sCaseRef, sClient, sDescription, bFound, sNotFoundWarning)


            Catch ex As Exception
                BL.Debug.DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "Error in SetClientNameAndDescription : " & ex.Message)
            End Try

        Catch ex As Exception
            ' Reached only if the first placeholder call throws, because the inner handler catches
            ' everything after it. In both cases execution continues to the cleanup below.
            BL.Debug.DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "Error in SetClientNameAndDescription : " & ex.Message)
        End Try

        ' Shared cleanup for Exit Try, for exceptions and for the normal path: any result still
        ' held is disposed, the data object is released, and a resize is scheduled for the new
        ' banner content.
        If oResults IsNot Nothing Then
            Try
                oResults.Dispose()
            Catch
            End Try
            Try
                oResults = Nothing
            Catch
            End Try
        End If
        BL.DBManager.KillKHDataObject(oKHData)
        DoSetSize()
    End Sub

    ''' <summary>
    ''' Runs the attach-attachments action from the banner logo. When the data layer reports that it
    ''' must reset, the cached logon and settings state is reset and rebuilt first. If the global
    ''' settings, database compatibility or blob storage check then fails, the click ends.
    ''' </summary>
    Private Sub oRTC_LogoClicked() Handles oRTC.LogoClicked
        If BL.DBManager.MustReset Then
            DalvaNia.AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                ' A failed logon here is ignored; the handler check below decides whether the user
                ' may go on.
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            If Not DalvaNia.AddinModule.GetGlobalOutlookSettings() Then Exit Sub
            If Not BL.DBManager.IsDBCompatible() Then Exit Sub
            If Not CheckAzureBlobStorage() Then Exit Sub
            ' A handler code is needed to continue. The code KHData already holds is used first;
            ' only if it is empty is an interactive logon tried with the Azure address.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHD As GalvoNix.KHData = Nothing
                Dim bDone As Boolean = False
                Try
                    oKHD = BL.DBManager.GetGalvoNixObject
                    If Not String.IsNullOrEmpty(oKHD.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHD.CurrentHandlerCode
                        bDone = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)
                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                bDone = True
                            End If
                        Catch
                        End Try
                    End If
                Catch
                Finally
                    ' The temporary data object is disposed whether or not a handler was found.
                    If oKHD IsNot Nothing Then
                        Try
                            oKHD.Dispose()
                        Catch
                        End Try
                        oKHD = Nothing
                    End If
                End Try
                ' Without a handler code, the user is told to log in and the action is abandoned.
                If Not bDone Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
        End If

        Try
            ' Unlike in oRTC_CaseNumberClicked, this runs on every click, not only after a reset,
            ' and its errors are ignored.
            SetAddinLocation()
        Catch ex As Exception

        End Try

        ' The running add-in instance is fetched by TryCast. If it is not this project's
        ' AddinModule, nothing further happens.
        Dim oModule As AddinModule = TryCast(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule)

        If oModule IsNot Nothing Then
            oModule.InspectorAssignAttachments(1)
        End If

    End Sub

    ''' <summary>
    ''' Opens the diary entry for the matter the open mail item was filed to. It repeats the
    ''' reset-and-logon sequence of oRTC_LogoClicked. It then finds the matter from the item's own
    ''' properties and caches it in moAssignedMatter.
    ''' </summary>
    Private Sub oRTC_CaseNumberClicked() Handles oRTC.CaseNumberClicked

        If BL.DBManager.MustReset Then
            DalvaNia.AddinModule.AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            If Not DalvaNia.AddinModule.GetGlobalOutlookSettings() Then Exit Sub
            If Not BL.DBManager.IsDBCompatible() Then Exit Sub
            If Not CheckAzureBlobStorage() Then Exit Sub

            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHD As GalvoNix.KHData = Nothing
                Dim bDone As Boolean = False
                Try
                    oKHD = BL.DBManager.GetGalvoNixObject
                    If Not String.IsNullOrEmpty(oKHD.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHD.CurrentHandlerCode
                        bDone = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)
                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                bDone = True
                            End If
                        Catch
                        End Try
                    End If
                Catch
                Finally
                    If oKHD IsNot Nothing Then
                        Try
                            oKHD.Dispose()
                        Catch
                        End Try
                        oKHD = Nothing
                    End If
                End Try
                If Not bDone Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            ' Here the add-in location is set only inside the reset branch.
            Try
                SetAddinLocation()
            Catch ex As Exception

            End Try

        End If

        ' The lookup runs until it first finds a matter. If none is found, the click does nothing
        ' and the next click tries again.
        If moAssignedMatter Is Nothing Then

            Try
                ' Treats InspectorObj as an Inspector. Any cast or lookup failure below drops to
                ' the outer Catch and silently ends the click.
                Dim [oItem] As Object = CType(InspectorObj, Outlook.Inspector).CurrentItem
                Dim lExistingCases As List(Of LorroRix.AssignedMatter)

                Dim sImmValue As String = ""
                Dim dImmTime As Date = Nothing

                'Get the case, description and client values from UserProperties if they exist
                Dim sTrackReference As String = String.Empty
                Dim sSentStamp As String = String.Empty
                Dim sHash As String = String.Empty
                Dim sCaseCode As String = String.Empty

                ' If PropertyAccessor is not available, every identifier stays empty when it is
                ' passed to ListExistingCases.
                Dim oMAPI As Outlook.PropertyAccessor = Nothing
                Try
                    oMAPI = [oItem].PropertyAccessor
                Catch
                End Try

                Dim sSiteGuid As String

                If oMAPI IsNot Nothing Then
                    Try

                        ' --- Get MAPI property ---

                        'Check site Guid is this database

                        sSiteGuid = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                        ' Each identifier is read first from an X-prefixed named property and, if
                        ' that is empty, from the unprefixed name, so an item carrying either
                        ' naming is accepted.
                        If String.IsNullOrEmpty(sSiteGuid) Then
                            sSiteGuid = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                        End If

                        ' The stamp, hash, track reference and case code are read only when the
                        ' item's site GUID matches OutlookCode.SiteGuid. An item from another site
                        ' contributes no identifiers.
                        If sSiteGuid = OutlookCode.SiteGuid Then

                            'this is within our database

                            sSentStamp = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                            If String.IsNullOrEmpty(sSentStamp) Then
                                sSentStamp = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                            End If

                            sHash = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                            If String.IsNullOrEmpty(sHash) Then
                                sHash = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                            End If

                            ' The raw property passes through GetTrackReferenceString before the
                            ' emptiness test, so the fallback also applies when that conversion
                            ' yields an empty string.
                            sTrackReference = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}"))
                            If String.IsNullOrEmpty(sTrackReference) Then
                                sTrackReference = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}"))
                            End If

                            sCaseCode = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            If String.IsNullOrEmpty(sCaseCode) Then
                                sCaseCode = OutlookCode.GetStringProperty(oMAPI, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                            End If

                        Else
                            'Email from an unknown database - just forget about it
                        End If


                    Catch
                        'Get Store might not be available for emails from our database
                    Finally
                        Try
                            ' The accessor is a COM object. It is released as soon as the reads
                            ' finish, whether or not they failed.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oMAPI)
                        Catch
                        End Try
                        oMAPI = Nothing
                    End Try
                End If

                Dim oItemRDO As Object = Nothing
                Dim oMsg As Object = Nothing

                ' The Redemption RDO wrapper lets encrypted messages be opened. For an item whose
                ' type name contains "encrypted", the decrypted message is passed on as well;
                ' otherwise oMsg stays Nothing.
                oItemRDO = RedemptionCode.GetRDOItem([oItem])
                If TypeName(oItemRDO).ToString.ToLower.Contains("encrypted") Then
                    Try
                        oMsg = oItemRDO.GetDecryptedMessage
                    Catch
                    End Try
                    ' An encrypted item that cannot be decrypted gives nothing to match on, so the
                    ' click ends here.
                    If oMsg Is Nothing Then
                        'empty message body
                        Exit Sub
                    End If
                End If

                Dim objItem As Object = oItemRDO
                Dim objMsg As Object = oMsg

                Dim bSentItem As Boolean = False

                ' dImmTime is still the default Date here, so the sent date passed on is that
                ' default run through GetUTCTime. bSentItem is False and sImmValue is empty.
                Dim dateSent As Date = Globals.GetUTCTime(dImmTime)

                lExistingCases = OutlookCode.ListExistingCases(objItem, objMsg, bSentItem, sImmValue, dateSent, sTrackReference, sSentStamp, sHash, sCaseCode)
                ' When several cases match, the first one in the list is kept.
                If lExistingCases.Count > 0 Then
                    moAssignedMatter = lExistingCases(0)
                Else
                    Exit Sub
                End If

            Catch
                Exit Sub
            End Try

        End If

        ' The diary is opened on a separate thread after a 5 second pause, so the click handler
        ' returns at once. The thread reads moAssignedMatter when it wakes, not when it starts.
        Dim oT As New Threading.Thread(
            Sub()
                Threading.Thread.Sleep(5000)
                Globals.OpenFrameworkDiaryID(moAssignedMatter.ActionID)
            End Sub)

        ' A single-threaded apartment is required for code on the thread that works with COM
        ' objects or shows windows.
        oT.SetApartmentState(Threading.ApartmentState.STA)
        oT.Start()

    End Sub

    ''' <summary>
    ''' Shuts the load timer down step by step. Each step is guarded so that one failure does not
    ''' stop the rest, and the field ends up Nothing so that DoLoad creates a fresh timer.
    ''' </summary>
    Private Sub KillLoadTimer()
        If dtLoadTimer IsNot Nothing Then
            Try
                dtLoadTimer.Enabled = False
            Catch
            End Try
            Try
                dtLoadTimer.Stop()
            Catch
            End Try

            Try
                dtLoadTimer.Dispose()
            Catch
            End Try

            Try
                dtLoadTimer = Nothing
            Catch
            End Try

        End If
    End Sub

    Private Sub frmReadTop_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Every resize goes through the debounced path, including those that dtSetSize_Tick itself
        ' causes by changing the height.
        DoSetSize()
    End Sub

    ''' <summary>
    ''' Debounces size updates: any pending timer is stopped and dropped, then a new one starts, so
    ''' a burst of calls produces one tick 500 ms after the last. Assigning to the WithEvents field
    ''' detaches the Tick handler from the old timer.
    ''' </summary>
    Private Sub DoSetSize()
        If dtSetSize IsNot Nothing Then
            dtSetSize.Interval = 1000000
            dtSetSize.Stop()
            dtSetSize.Enabled = False
            dtSetSize = Nothing
        End If

        dtSetSize = New Windows.Forms.Timer
        dtSetSize.Interval = 500
        dtSetSize.Start()
    End Sub

    Private Sub dtSetSize_Tick(sender As Object, e As EventArgs) Handles dtSetSize.Tick
        ' The timer stops and clears itself first, so each DoSetSize produces at most one tick.
        If dtSetSize IsNot Nothing Then
            dtSetSize.Interval = 1000000
            dtSetSize.Stop()
            dtSetSize.Enabled = False
            dtSetSize = Nothing
        End If

        ' Without a control, the form is simply fitted to the bottom edge of the host.
        If oRTC Is Nothing Then
            Me.Height = ElementHost1.Top + ElementHost1.Height
        Else
            ' The host takes the control's measured height, and the form follows only when the two
            ' differ by more than 2 pixels.
            ElementHost1.Height = oRTC.GetActualHeight

            ' Example: with a host Top of 0 and a control height of 40, a form height of 41 is
            ' left alone, but a form height of 60 is set to 40. That change raises Resize and
            ' schedules one more tick, which finds a difference of 0 and stops.
            If Math.Abs(Me.Height - ElementHost1.Top - ElementHost1.Height) > 2 Then
                Me.Height = ElementHost1.Top + ElementHost1.Height
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prints the open mail item without the filing user properties. It records and deletes them,
    ''' prints, puts back those the settings allow, and then either saves the item or closes it
    ''' unsaved. A compatibility check that throws is only logged and printing goes ahead; a check
    ''' that returns False stops the print.
    ''' </summary>
    Private Sub oRTC_PrintClicked() Handles oRTC.PrintClicked
        Dim bSentItemChecked As Boolean = False
        Dim sReceivedItemChecked As String = String.Empty
        DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "Evlavel Print Button Clicked")
        Try
            If Not DBManager.IsDBCompatible() Then
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Incompatible Database - exiting")
                Exit Sub
            End If
        Catch ex As Exception
            DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Database Compatibility Check Error: " & ex.Message)
        End Try
        Try
            Try
                ' Settings are reloaded before the SAVE values below are read, so the settings as
                ' loaded here decide what is put back.
                DavSettings.LoadDavSettings()
            Catch ex As Exception
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - LoadDavSettings Error: " & ex.Message)
            End Try

            If InspectorObj Is Nothing Then
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - No InspectorObj")
                Exit Sub
            End If

            Dim oInsp As Outlook.Inspector = Nothing
            Try
                oInsp = TryCast(InspectorObj, Outlook.Inspector)
            Catch ex As Exception
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to Cast Inspector: " & ex.Message)
                Exit Sub
            End Try

            If oInsp Is Nothing Then
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - No Inspector Found")
                Exit Sub
            End If

            If oInsp.CurrentItem Is Nothing Then
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - No Current Item on Inspector")
                Exit Sub
            End If

            Dim oMI As Outlook.MailItem = Nothing
            Try
                ' TryCast yields Nothing for any item that is not a MailItem, and the check below
                ' catches that.
                oMI = TryCast(oInsp.CurrentItem, Outlook.MailItem)
            Catch ex As Exception
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to Cast CurrentItem: " & ex.Message)
                Exit Sub
            End Try

            If oMI Is Nothing Then
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Inspector.CurrentItem is not a Mail Item")
                Exit Sub
            End If
            Dim sCaseReference As String = ""
            Dim oUserProps As Outlook.UserProperties = Nothing
            Try
                oUserProps = oMI.UserProperties
            Catch
            End Try

            Dim sClientName As String = ""
            Dim sCaseDescription As String = ""

            Dim bAddedOptional As Boolean = False
            If Not oUserProps Is Nothing Then
                'get the value of the Case Reference (Legacy Account) & Description (eg Fees) USER Properties (if present)
                'and delete them PRIOR to printing
                'then re-add them after the printing is completed and SAVE the MailItem

                Dim oUP As Outlook.UserProperty = Nothing
                Try

                    ' Each of the five named properties is handled the same way. The value is
                    ' read, then the property is deleted and released, whether or not the read
                    ' failed. If Find itself throws, nothing is deleted.
                    oUP = oUserProps.Find("CaseReference")
                    If Not oUP Is Nothing Then
                        'we don't need to worry if this property does not exist
                        sCaseReference = oUP.Value
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to get CaseReference property: " & ex.Message)
                End Try
                'always remove the case reference - as we are using the old style messages

                If Not oUP Is Nothing Then
                    Try
                        oUP.Delete()
                    Catch
                    End Try
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                    Catch
                    End Try
                    oUP = Nothing
                End If

                Try
                    oUP = oUserProps.Find("ClientName")
                    If Not oUP Is Nothing Then
                        'we don't need to worry if this property does not exist
                        sClientName = oUP.Value
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to get ClientName property: " & ex.Message)
                End Try
                'always remove the case reference - as we are using the old style messages

                If Not oUP Is Nothing Then
                    Try
                        oUP.Delete()
                    Catch
                    End Try
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                    Catch
                    End Try
                    oUP = Nothing
                End If

                Try
                    oUP = oUserProps.Find("Case")
                    If Not oUP Is Nothing Then
                        'we don't need to worry if this property does not exist
                        sCaseDescription = oUP.Value
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to get Case property: " & ex.Message)
                End Try
                'always remove the case reference - as we are using the old style messages

                If Not oUP Is Nothing Then
                    Try
                        oUP.Delete()
                    Catch
                    End Try
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                    Catch
                    End Try
                    oUP = Nothing
                End If

                Try
                    oUP = oUserProps.Find("ReceivedItemChecked")
                    If Not oUP Is Nothing Then
                        'we don't need to worry if this property does not exist
                        sReceivedItemChecked = oUP.Value
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to get ReceivedItemChecked property: " & ex.Message)
                End Try
                'always remove the case reference - as we are using the old style messages

                If Not oUP Is Nothing Then
                    Try
                        oUP.Delete()
                    Catch
                    End Try
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                    Catch
                    End Try
                    oUP = Nothing
                End If

                Try
                    ' SentItemChecked is recorded only as present or absent; its value is not
                    ' kept.
                    oUP = oUserProps.Find("SentItemChecked")
                    If Not oUP Is Nothing Then
                        bSentItemChecked = True
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to delete SentItemChecked property: " & ex.Message)
                End Try
                'always remove the case reference - as we are using the old style messages

                If Not oUP Is Nothing Then
                    Try
                        oUP.Delete()
                    Catch
                    End Try
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                    Catch
                    End Try
                    oUP = Nothing
                End If


                Try
                    ' Optional properties are also removed before printing.
                    BL.OutlookCode.DeleteOptionalUserProps(oUserProps)
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Trying to delete Optional User Properties: " & ex.Message)
                End Try

                'and then print the item

                Try
                    oMI.PrintOut()
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error Raised during Printout Command: " & ex.Message)
                End Try

                Try
                    ' Each recorded value is put back only if it was non-empty and its setting is
                    ' not "False". With the setting "False", the value is lost from the item once
                    ' the save below runs.
                    If Not String.IsNullOrEmpty(sCaseReference) AndAlso CheckString(DavSettings.GetDavValue("SAVECASECODE")) <> "False" Then
                        oUP = oUserProps.Add("CaseReference", Outlook.OlUserPropertyType.olText)
                        oUP.Value = sCaseReference
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to add back Case Reference: " & ex.Message)
                Finally
                    If oUP IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                        Catch
                        End Try
                        oUP = Nothing
                    End If
                End Try

                Try
                    If Not String.IsNullOrEmpty(sClientName) AndAlso CheckString(DavSettings.GetDavValue("SAVECLIENTNAME")) <> "False" Then
                        oUP = oUserProps.Add("ClientName", Outlook.OlUserPropertyType.olText)
                        oUP.Value = sClientName
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to add back ClientName: " & ex.Message)
                Finally
                    If oUP IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                        Catch
                        End Try
                        oUP = Nothing
                    End If
                End Try

                Try
                    If Not String.IsNullOrEmpty(sCaseDescription) AndAlso CheckString(DavSettings.GetDavValue("SAVECASEDESCRIPTION")) <> "False" Then
                        oUP = oUserProps.Add("Case", Outlook.OlUserPropertyType.olText)
                        oUP.Value = sCaseDescription
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to add back Case: " & ex.Message)
                Finally
                    If oUP IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                        Catch
                        End Try
                        oUP = Nothing
                    End If
                End Try

                Try

                    ' ReceivedItemChecked and SentItemChecked have no setting and come back
                    ' whenever they were present. SentItemChecked is recreated without a value.
                    If Not String.IsNullOrEmpty(sReceivedItemChecked) Then
                        oUP = oUserProps.Add("ReceivedItemChecked", Outlook.OlUserPropertyType.olText)
                        oUP.Value = sReceivedItemChecked
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to add back ReceivedItemChecked: " & ex.Message)
                Finally
                    If oUP IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                        Catch
                        End Try
                        oUP = Nothing
                    End If
                End Try

                Try
                    If bSentItemChecked Then
                        oUP = oUserProps.Add("SentItemChecked", Outlook.OlUserPropertyType.olText)
                    End If
                Catch ex As Exception
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to add back SentItemChecked: " & ex.Message)
                Finally
                    If oUP IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                        Catch
                        End Try
                        oUP = Nothing
                    End If
                End Try

            End If

            'and then we must re-add the properties that were removed to the properties collection
            Try
                If Not oUserProps Is Nothing Then
                    'this might also add optional props - in which case we must move them back to the front AFTER all else has completed
                    bAddedOptional = BL.OutlookCode.AddOptionalUserProps(oUserProps, sCaseReference)
                End If
            Catch ex As Exception
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to add back Optional User Properties: " & ex.Message)

            Finally
                If oUserProps IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                    Catch
                    End Try
                    oUserProps = Nothing
                End If
            End Try


            'Do a SAVE on the mail item (or just close it, it will prompt to save?

            Try
                ' Saves if the case reference, client name or description had a value, or if
                ' optional properties were added. Otherwise the item is closed with olDiscard,
                ' which drops the unsaved deletions instead of saving them. A ReceivedItemChecked
                ' or SentItemChecked alone does not force a save.
                If (Not String.IsNullOrEmpty(sCaseReference)) Or (Not String.IsNullOrEmpty(sClientName)) Or (Not String.IsNullOrEmpty(sCaseDescription)) Or bAddedOptional Then
                    oMI.Save()
                Else
                    DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Nothing added back in! MailItem does not need to be Saved.")
                    Try
                        oMI.Close(Outlook.OlInspectorClose.olDiscard)
                    Catch
                    End Try
                End If
            Catch ex As Exception
                DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Error trying to Save mail item with changed user properties: " & ex.Message)
            End Try

            oMI = Nothing
            oInsp = Nothing

        Catch ex As Exception
            DebugMessage(MSG_ERROR_OR_WARNING.MSG_WARNING, "    - Evlavel Print Button - Unexpected Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only marks the form for reload; the reload itself waits for the next ADXInspectorActivate.
    ''' </summary>
    Private Sub moInspector_Close() Handles moInspector.Close
        mbInspectorUnloaded = True
    End Sub

End Class
