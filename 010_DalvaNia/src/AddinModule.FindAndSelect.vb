' Implements four ribbon button handlers, each starting with the same recovery gate: when
' DBManager.MustReset reports true, shared state is cleared, a logon is attempted, settings,
' database compatibility and blob storage are checked, and a handler code must be found before the
' button's work runs. The find handler then also handles the offline flag gbOffline, opens the
' database, and walks the current Explorer selection. For each mail item it reads stamp
' properties, gets the Redemption item (decrypting it if needed) and passes both to
' ListExistingCases. The first non-empty result is shown in CaseSearchForm. The three inspector
' handlers hand off to DoSelectCase, DoSelectAttachments and DoSelectAssociates once the gate
' passes.
Imports AddinExpress.MSO
Imports DalvaNia.Globals
Imports DalvaNia.BL
Imports Outlook = Microsoft.Office.Interop.Outlook


''' <summary>
''' DalvaNia
''' </summary>
''' <remarks>The main module for this addin</remarks>
Partial Public Class AddinModule
    Inherits ADXAddinModule




#Region "RibbonControlEvents"

    ''' <summary>
    ''' Searches for existing cases that match the selected Explorer items and shows the first set
    ''' of matches. The steps run in this order: optional reset, optional reconnect when offline,
    ''' database open, then the search loop.
    ''' </summary>
    Private Sub rbExpFindInCase_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles rbExpFindInCase.OnClick
        ' The resets run before the logon attempt so that the logon starts from cleared state. Any
        ' failing check below returns from the handler without a message from this method.
        If DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            ' Errors from this first logon are swallowed; whether it worked is judged only by
            ' LogonHandler.sHandler a few lines later.
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch

            End Try

            If Not GetGlobalOutlookSettings() Then Exit Sub
            If Not DBManager.IsDBCompatible() Then Exit Sub
            If Not CheckAzureBlobStorage() Then Exit Sub
            ' The handler code comes from CurrentHandlerCode of the object returned by
            ' GetGalvoNixObject. The second, named logon is tried only when that code is empty.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim kh As GalvoNix.KHData = Nothing
                Dim bHandler As Boolean = False
                Try
                    kh = DBManager.GetGalvoNixObject()
                    If Not String.IsNullOrEmpty(kh.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = kh.CurrentHandlerCode
                        bHandler = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                bHandler = True
                            End If
                        Catch

                        End Try
                    End If
                Catch

                Finally
                    ' This runs whether or not the lookup threw, so the object is always disposed.
                    ' Errors from Dispose are swallowed so they cannot stop the bHandler check.
                    If kh IsNot Nothing Then
                        Try
                            kh.Dispose()
                        Catch

                        End Try
                        kh = Nothing
                    End If

                End Try
                ' bHandler is True only when one of the two sources gave a non-empty handler code.
                ' An exception anywhere in the lookup leaves it False, and the user sees this
                ' message.
                If Not bHandler Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            ' A failure in SetAddinLocation is ignored, so the search still goes ahead after a
            ' reset.
            Try
                SetAddinLocation()
            Catch ex As Exception

            End Try

        End If
        ' Declared outside the loop and set back to Nothing on each pass, so a failed fetch cannot
        ' reuse the previous item.
        Dim vobj As Object = Nothing
        ' The reconnect below repeats the reset sequence but leaves the KHCommonControls and
        ' GarlaZo settings in place. Answering No ends the handler before any database
        ' call.
        If gbOffline Then
            ' DefaultButton2 makes No the default, so pressing Enter keeps the add-in offline and
            ' ends the handler.
            If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & "Do you wish to connect to Evlavel now?", MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, "You are working Offline") = vbYes Then
                gbOffline = False
                AzureEmailAddress = String.Empty
                GalvoNix.KHData.FullReset(True)
                ComponentLogon.LogonHandler.Reset()
                If Not GetGlobalOutlookSettings() Then Exit Sub
                If Not DBManager.IsDBCompatible() Then Exit Sub
                If Not CheckAzureBlobStorage() Then Exit Sub
                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    Dim kh As GalvoNix.KHData = Nothing
                    Dim bHandler As Boolean = False
                    Try
                        kh = DBManager.GetGalvoNixObject()
                        If Not String.IsNullOrEmpty(kh.CurrentHandlerCode) Then
                            ComponentLogon.LogonHandler.sHandler = kh.CurrentHandlerCode
                            bHandler = True
                        Else
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bHandler = True
                                End If
                            Catch

                            End Try
                        End If

                    Catch

                    Finally
                        If kh IsNot Nothing Then
                            Try
                                kh.Dispose()
                            Catch

                            End Try
                            kh = Nothing
                        End If

                    End Try
                    If Not bHandler Then
                        MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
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
        ' When the connection cannot be opened, gbOffline is set so that the search block below is
        ' skipped and the next click offers to reconnect.
        If Not DBManager.OpenDBConnection(True) Then
            MsgBox("Unable to connect to Evlavel Case. Check your network connection.", vbExclamation, "Network or connectivity problem")
            gbOffline = True
        End If
        If Not gbOffline Then
            Dim sHash As String = ""
            ' sHash and dItemDate are never assigned before being passed to
            ' ListExistingCases, so it always receives their initial values.
            Dim dItemDate As Date = Date.MinValue
            ' These are declared outside the Try so that the cleanup after the Catch can reach
            ' them whether or not the search threw.
            Dim objMail As Outlook.MailItem = Nothing
            Dim objSelect As Outlook.Selection = Nothing
            Dim objExpl As Outlook.Explorer = Nothing

            Try
                objExpl = BL.OutlookCode.objOutlookApp.ActiveExplorer()
                objSelect = objExpl.Selection
                ' An empty selection skips the loop. With 15 items selected, lTotalSelect becomes
                ' 10, the notice is shown, and only items 1 to 10 are searched.
                If objSelect.Count >= 1 Then
                    Dim lTotalSelect As Integer = objSelect.Count
                    Dim lSel As Integer = 0
                    If lTotalSelect > 10 Then
                        lTotalSelect = 10
                        MsgBox("Please do not apply a Find to more than 10 items at a time. We have restricted your Find to the first 10 items you selected", vbInformation, "Please Note")
                    End If
                    Do While lSel < lTotalSelect

                        ' The counter is raised before the item is read because Selection.Item is
                        ' 1-based, so lSel runs from 1 to lTotalSelect.
                        lSel = lSel + 1
                        vobj = Nothing
                        ' An item that cannot be fetched leaves vobj Nothing. TryCast then returns
                        ' Nothing and the item is skipped.
                        Try
                            vobj = objSelect.Item(lSel)
                        Catch

                        End Try

                        ' Only mail items are searched; any other kind of selected item fails the
                        ' cast and is passed over.
                        objMail = TryCast(vobj, Outlook.MailItem)
                        If objMail IsNot Nothing Then
                            Dim vCaseData = Nothing
                            ' These defaults are what ListExistingCases receives when the accessor
                            ' or the properties cannot be read.
                            Dim sTrackReference As String = "0"
                            Dim sSentStamp As String = String.Empty
                            Dim sMessageHash As String = String.Empty
                            Dim sCaseRef As String = String.Empty
                            Dim pa As Outlook.PropertyAccessor = Nothing
                            ' If the PropertyAccessor cannot be obtained, no properties are read
                            ' and the defaults above are kept.
                            Try
                                pa = objMail.PropertyAccessor
                            Catch

                            End Try
                            If pa IsNot Nothing Then
                                Try


                                    Dim sSiteGuid As String = String.Empty
                                    ' Each value is first read under its X- prefixed name and read
                                    ' again under the unprefixed name only when the first read is
                                    ' empty.
                                    sSiteGuid = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                                    If String.IsNullOrEmpty(sSiteGuid) Then sSiteGuid = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                                    ' Stamp values are read only when the item's site GUID equals
                                    ' this installation's SiteGuid; otherwise sTrackReference stays "0",
                                    ' the other three stay empty, and ListExistingCases is still
                                    ' called with those defaults.
                                    If sSiteGuid = BL.OutlookCode.SiteGuid Then
                                        sSentStamp = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                                        If String.IsNullOrEmpty(sSentStamp) Then sSentStamp = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                                        sMessageHash = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                                        If String.IsNullOrEmpty(sMessageHash) Then sMessageHash = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                                        ' The raw property passes through GetTrackReferenceString.
                                        ' The unprefixed fallback is used only when that converted
                                        ' result is empty.
                                        sTrackReference = BL.OutlookCode.GetTrackReferenceString(BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}"))
                                        If String.IsNullOrEmpty(sTrackReference) Then sTrackReference = BL.OutlookCode.GetTrackReferenceString(BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}"))
                                        sCaseRef = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                                        If String.IsNullOrEmpty(sCaseRef) Then sCaseRef = BL.OutlookCode.GetStringProperty(pa, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                                    End If
                                Catch ex As Exception

                                Finally
                                    ' The accessor's COM reference is released whatever happened
                                    ' during the reads, and any release error is ignored.
                                    Try
                                        Runtime.InteropServices.Marshal.ReleaseComObject(pa)
                                    Catch

                                    End Try
                                    pa = Nothing
                                End Try
                            End If
                            Dim objRDOItem As Object = Nothing
                            Dim objDecryptedMessage As Object = Nothing
                            ' The Redemption item is found from the Outlook mail item, and its
                            ' runtime type name decides whether decryption is needed.
                            objRDOItem = RedemptionCode.GetRDOItem(objMail)
                            ' The type name is compared in lower case, so any casing of
                            ' "encrypted" matches.
                            If TypeName(objRDOItem).ToString.ToLower.Contains("encrypted") Then
                                Try
                                    objDecryptedMessage = objRDOItem.GetDecryptedMessage()
                                Catch

                                End Try
                                ' When decryption fails, the whole handler returns at once, so the
                                ' remaining selected items are not searched.
                                If objDecryptedMessage Is Nothing Then
                                    Exit Sub
                                End If
                            End If

                            ' objDecryptedMessage is Nothing for items that are not encrypted. The
                            ' stamp values are either those read above or the defaults.
                            vCaseData = BL.OutlookCode.ListExistingCases(objRDOItem, objDecryptedMessage, False, sHash, GetUTCTime(dItemDate), sTrackReference, sSentStamp, sMessageHash, sCaseRef)

                            ' The first item with matches opens the form and Exit Do ends the
                            ' loop. For example, if items 1 and 2 return nothing and item 3
                            ' returns cases, the form shows item 3's cases and items 4 to 10 are
                            ' never searched.
                            If vCaseData IsNot Nothing AndAlso vCaseData.Count > 0 Then
                                ' The form runs on its own thread, so the ribbon click returns
                                ' without waiting for the window. vCaseData is declared inside the
                                ' loop, so the lambda captures only this item's result.
                                Dim sta As New Threading.Thread(Sub()
                                                                    Dim frm As New CaseSearchForm()
                                                                    frm.vCaseData = vCaseData
                                                                    frm.ShowWindow()
                                                                End Sub)
                                ' Windows Forms needs a single-threaded apartment, and a new
                                ' Thread is multithreaded by default. The apartment must be set
                                ' before Start.
                                sta.SetApartmentState(Threading.ApartmentState.STA)
                                sta.Start()
                                Exit Do
                            End If
                        End If
                    Loop
                End If
            Catch ex As Exception
                Try
                    ' Logging is attempted only after debug output is initialised. A failure in
                    ' logging is swallowed so that the error box below still appears.
                    If BL.Debug.Initialised Then BL.Debug.DebugMessage(2, "Error in rbExpFindInCase_OnClick" & ex.Message)
                Catch

                End Try

                ' The HResult is shown in hex next to the message, which helps tell COM errors
                ' apart.
                MsgBox("Error in rbExpFindInCase_OnClick: " & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            End Try

            Try
                ' Clearing these locals lets the Outlook COM wrappers they hold become collectable
                ' when GC.Collect runs below.
                If objMail IsNot Nothing Then objMail = Nothing
                If objSelect IsNot Nothing Then objSelect = Nothing
                If objExpl IsNot Nothing Then objExpl = Nothing
            Catch ex As Exception

            End Try

            Try
                GC.Collect()
            Catch ex As Exception

            End Try
        End If
    End Sub


    ''' <summary>
    ''' Opens case selection for the current inspector item. Unlike the find handler, it checks
    ''' neither gbOffline nor the database connection before calling DoSelectCase.
    ''' </summary>
    Private Sub rbInspSelectCase_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles rbInspSelectCase.OnClick

        If DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()

            Try
                ' As in the find handler, this first logon's outcome is checked only through
                ' sHandler further down.
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch

            End Try

            If Not GetGlobalOutlookSettings() Then Exit Sub
            If Not DBManager.IsDBCompatible() Then Exit Sub
            If Not CheckAzureBlobStorage() Then Exit Sub
            ' The GalvoNix handler code is preferred, and the named logon with AzureEmailAddress
            ' is the fallback.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim kh As GalvoNix.KHData = Nothing
                Dim bHandler As Boolean = False
                Try
                    kh = DBManager.GetGalvoNixObject
                    If Not String.IsNullOrEmpty(kh.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = kh.CurrentHandlerCode
                        bHandler = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                bHandler = True
                            End If
                        Catch

                        End Try
                    End If
                Catch

                Finally
                    ' The object is disposed even if reading CurrentHandlerCode threw.
                    If kh IsNot Nothing Then
                        Try
                            kh.Dispose()
                        Catch

                        End Try
                        kh = Nothing
                    End If

                End Try
                ' Returning here keeps DoSelectCase from running without a handler code when the
                ' reset path is taken.
                If Not bHandler Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
                    Exit Sub
                End If
            End If

        End If
        ' Reached directly when MustReset is False, without any handler-code check in this method.
        DoSelectCase()

    End Sub


    ''' <summary>
    ''' Runs the same reset gate as the other handlers and then calls DoSelectAttachments.
    ''' </summary>
    Private Sub rbInspSelectAttachments_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles rbInspSelectAttachments.OnClick
        If DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()

            Try
                ' Logon errors here are swallowed and judged only through sHandler.
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch

            End Try

            If Not GetGlobalOutlookSettings() Then Exit Sub
            If Not DBManager.IsDBCompatible() Then Exit Sub
            If Not CheckAzureBlobStorage() Then Exit Sub
            ' Handler lookup only runs when no handler code is already set after the resets and
            ' logon above.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim kh As GalvoNix.KHData = Nothing
                Dim bHandler As Boolean = False
                Try
                    kh = DBManager.GetGalvoNixObject
                    If Not String.IsNullOrEmpty(kh.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = kh.CurrentHandlerCode
                        bHandler = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                bHandler = True
                            End If
                        Catch

                        End Try
                    End If
                Catch

                Finally
                    ' Dispose errors are ignored so that the bHandler check still runs.
                    If kh IsNot Nothing Then
                        Try
                            kh.Dispose()
                        Catch

                        End Try
                        kh = Nothing
                    End If

                End Try
                ' Without a handler code from either source, the user is told to log in and
                ' attachment selection does not start.
                If Not bHandler Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
                    Exit Sub
                End If
            End If

        End If
        ' Called directly when no reset is required.
        DoSelectAttachments()
    End Sub


    ''' <summary>
    ''' Runs the same reset gate as the other handlers and then calls DoSelectAssociates.
    ''' </summary>
    Private Sub rbInspSelectAssociates_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles rbInspSelectAssociates.OnClick
        If DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()

            Try
                ' The result of this logon is seen only through LogonHandler.sHandler below.
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework")
            Catch

            End Try

            If Not GetGlobalOutlookSettings() Then Exit Sub
            If Not DBManager.IsDBCompatible() Then Exit Sub
            If Not CheckAzureBlobStorage() Then Exit Sub
            ' The GalvoNix handler code is tried first, and the named logon is used only when that
            ' code is empty.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim kh As GalvoNix.KHData = Nothing
                Dim bHandler As Boolean = False
                Try
                    kh = DBManager.GetGalvoNixObject
                    If Not String.IsNullOrEmpty(kh.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = kh.CurrentHandlerCode
                        bHandler = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                            If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                bHandler = True
                            End If
                        Catch

                        End Try
                    End If

                Catch

                Finally
                    ' The object is released in Finally whether the lookup succeeded or threw.
                    If kh IsNot Nothing Then
                        Try
                            kh.Dispose()
                        Catch

                        End Try
                        kh = Nothing
                    End If

                End Try
                ' Without a handler code, associate selection is not started.
                If Not bHandler Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation, "Cannot Proceed")
                    Exit Sub
                End If
            End If

        End If
        ' Reached directly when MustReset is False, and after a successful reset otherwise.
        DoSelectAssociates()
    End Sub


#End Region

End Class
