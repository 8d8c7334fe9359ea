' Implements the ribbon button that moves from the mail open in the active inspector to the next
' message in its case, plus a helper that loads associate types. The click handler checks settings
' and database compatibility, offers to reconnect when offline, and reads the case headers from
' the current mail. It then asks OutlookCode.ListExistingCases which cases the mail belongs to,
' and releases every COM reference it took along the way. From the first case's action it follows
' the database chain of adjacent messages until one has a stored file. It then closes the current
' inspector, copies that file to a temp folder, stamps it with case headers and displays it.
' Shared state it reads and changes includes gbOffline, AzureEmailAddress and
' LogonHandler.sHandler.
Imports GalvoNix.KHData
Imports GalvoNix
Imports System.Runtime.InteropServices
Imports GarlaZo
Imports DalvaNia.Globals
Imports DalvaNia.BL
Imports System.IO
Imports GalvoNix.DocFileInfos
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports Newtonsoft.Json
Imports ComponentLogon
Imports LorroRix
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Builds one AssociateType per row of the first rowset returned by the "FetchAssociateTypes"
    ''' statement. It returns an empty list when no data object is available, the query throws or no
    ''' rows come back, so callers never receive Nothing.
    ''' </summary>
    Public Shared Function GetAssociateTypes() As List(Of LorroRix.AssociateType)
        Dim lTypes As New List(Of LorroRix.AssociateType)
        Dim sSql As String = GetSQLStatement("FetchAssociateTypes")
        Dim ATType As LorroRix.AssociateType
        Dim cData As GalvoNix.KHData = Nothing

        ' The data object is only used when one was obtained, and it is handed back through
        ' KillKHDataObject after the read, whether or not the query worked.
        cData = DBManager.GetGalvoNixObject
        If Not cData Is Nothing Then
            Dim dsMain As DataSet = Nothing
            Try
                ' A failing query is swallowed, so dsMain stays Nothing and the list is returned
                ' empty.
                dsMain = cData.FillDataSetFromStatementWithoutTransaction(sSql)
            Catch
            End Try
            If Not dsMain Is Nothing Then
                Dim nRows As DataRowCollection = DBManager.GetFirstRowSetFromDS(dsMain)
                If Not nRows Is Nothing Then
                    For ptr As Integer = 0 To nRows.Count - 1
                        Dim nRow As DataRow = nRows(ptr)
                        ATType = New LorroRix.AssociateType
                        ' A DBNull column gives an empty string through ToString rather than
                        ' throwing.
                        ATType.TypeCode = nRow("Code").ToString
                        ATType.TypeDescription = nRow("Description").ToString
                        lTypes.Add(ATType)
                    Next ptr
                End If
                Try
                    dsMain.Dispose()
                Catch
                End Try
                dsMain = Nothing
            End If
            DBManager.KillKHDataObject(cData)
            cData = Nothing
        End If

        ' Assigning to the function name sets the return value.
        GetAssociateTypes = lTypes
    End Function

    ''' <summary>
    ''' Moves to the next message in the case of the mail currently open in an inspector, and opens
    ''' it in place of the current one.
    ''' </summary>
    Private Sub AdxMailUp_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxMailUp.OnClick

        ' If the global settings cannot be loaded, the click does nothing at all.
        If GetGlobalOutlookSettings() Then

            If Not DBManager.IsDBCompatible Then Exit Sub

            Dim objInspector As Outlook.Inspector = Nothing
            Dim objMail As Outlook.MailItem = Nothing
            Dim expectedFilename As String = ""
            Dim sFrom As String = ""
            Dim lThreadCase As List(Of AssignedMatter)

            Dim lResult As MsgBoxResult
            Dim thisFilename As String
            Dim PreviousActionID As Integer
            Dim lTrackReference As Integer
            Dim sSQL As String
            Dim sCaseReference As String = String.Empty

            Try
                ' A failure to set the add-in location is ignored; it is retried after a
                ' successful reconnect.
                SetAddinLocation()
            Catch ex As Exception

            End Try

            If gbOffline Then
                ' The default button is No, so pressing Enter leaves the user offline and ends the
                ' click.
                lResult = MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbNewLine & vbNewLine & "Do you wish to connect to Evlavel now?",
                    CInt(MsgBoxStyle.Question) +
                    CInt(MsgBoxStyle.YesNo) +
                    CInt(MsgBoxStyle.DefaultButton2),
                    "You are working Offline")

                If lResult = vbYes Then
                    ' Reconnecting clears the offline flag and the cached Azure address and resets
                    ' both the data layer and the logon state. It then repeats the settings,
                    ' compatibility and blob storage checks in the same order as a normal start,
                    ' and stops at the first one that fails.
                    gbOffline = False
                    AzureEmailAddress = String.Empty
                    GalvoNix.KHData.FullReset(True)

                    ComponentLogon.LogonHandler.Reset()

                    If Not GetGlobalOutlookSettings() Then Exit Sub
                    If Not DBManager.IsDBCompatible Then Exit Sub
                    If Not CheckAzureBlobStorage() Then
                        Exit Sub
                    End If

                    ' When no handler is known yet, the code first takes the handler code from a
                    ' fresh data object and falls back to an interactive logon. If neither gives a
                    ' handler, the click ends.
                    If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                        Dim cTestData As GalvoNix.KHData = Nothing
                        Dim bHaveHandler As Boolean = False
                        Try
                            cTestData = DBManager.GetGalvoNixObject
                            If Not String.IsNullOrEmpty(cTestData.CurrentHandlerCode) Then
                                LogonHandler.sHandler = cTestData.CurrentHandlerCode
                                bHaveHandler = True
                            Else
                                Try
                                    LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                    If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                        bHaveHandler = True
                                    End If
                                Catch
                                End Try
                            End If
                        Catch
                        Finally
                            ' The test data object is disposed in Finally, so it is released even
                            ' when the logon attempt throws.
                            If Not cTestData Is Nothing Then
                                Try
                                    cTestData.Dispose()
                                Catch
                                End Try
                                cTestData = Nothing
                            End If
                        End Try
                        If Not bHaveHandler Then Exit Sub
                    End If

                    Try
                        SetAddinLocation()
                    Catch ex As Exception

                    End Try

                Else
                    Exit Sub
                End If
            End If


            ' A failed connection sets gbOffline back to True, so after the message box the whole
            ' remaining body is skipped.
            If Not DBManager.OpenDBConnection Then
                MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, "Network or connectivity problem")
                gbOffline = True
            End If

            If Not gbOffline Then

                ' Get the current email first 

                Try
                    ' If there is no active inspector or its item cannot be read, the error is
                    ' only logged, at level 2, and only once debugging is initialised.
                    objInspector = OutlookCode.objOutlookApp.ActiveInspector
                    objMail = objInspector.CurrentItem
                Catch ex As Exception
                    Try
                        If BL.Debug.Initialised Then BL.Debug.DebugMessage(2, "Error in AdxMailUp_OnClick " & ex.Message)
                    Catch
                    End Try
                End Try

                Try
                    Dim messageID As String = ""
                    Dim sentOn As DateTime = DateTime.MinValue
                    ' These defaults are what ListExistingCases receives whenever the site check
                    ' below fails or a header is missing: track reference "0", empty stamp and
                    ' hash, and a MinValue send time.
                    Dim trackref As String = "0"
                    Dim sentStamp As String = String.Empty
                    Dim msgHash As String = String.Empty

                    Dim propAccessor As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing
                    Try
                        propAccessor = objMail.PropertyAccessor
                    Catch
                    End Try
                    If Not propAccessor Is Nothing Then
                        Try

                            Dim siteguid As String = String.Empty
                            Try
                                ' Each header is read first under its "X-" prefixed name and then
                                ' under the plain name. The stamp, hash, track reference and case
                                ' reference are only read when the mail carries this site's GUID.
                                siteguid = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                                If String.IsNullOrEmpty(siteguid) Then siteguid = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                                If siteguid = OutlookCode.SiteGuid Then

                                    sentStamp = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                                    If String.IsNullOrEmpty(sentStamp) Then sentStamp = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")

                                    msgHash = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                                    If String.IsNullOrEmpty(msgHash) Then msgHash = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")

                                    ' The raw header goes through GetTrackReferenceString, and the
                                    ' plain-name fallback is tried only if that result is empty.
                                    trackref = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}"))
                                    If String.IsNullOrEmpty(trackref) Then trackref = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}"))

                                    sCaseReference = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                                    If String.IsNullOrEmpty(sCaseReference) Then sCaseReference = OutlookCode.GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")

                                End If
                            Catch
                            End Try
                        Finally
                            Try
                                ' The accessor is released in Finally, so it is freed even when
                                ' one of the reads fails.
                                Marshal.ReleaseComObject(propAccessor)
                            Catch
                            End Try
                            propAccessor = Nothing
                        End Try
                    End If

                    Dim oDecryptedMessage As Object = Nothing
                    Dim oCurrentMessage As Object = Nothing

                    ' An encrypted item is detected by its type name containing "encrypted", in
                    ' any case. If it cannot be decrypted, both COM objects are released and the
                    ' click ends with no message.
                    oCurrentMessage = RedemptionCode.GetRDOItem(objMail)
                    If TypeName(oCurrentMessage).ToString.ToLower.Contains("encrypted") Then
                        Try
                            oDecryptedMessage = oCurrentMessage.GetDecryptedMessage
                        Catch
                        End Try
                        If oDecryptedMessage Is Nothing Then
                            Try
                                Marshal.FinalReleaseComObject(oCurrentMessage)
                            Catch
                            End Try
                            Try
                                If Not objMail Is Nothing Then Marshal.FinalReleaseComObject(objMail)
                            Catch
                            End Try
                            Exit Sub
                        End If
                    End If

                    ' Both the raw and the decrypted message go in with the header values, and the
                    ' result lists the cases the mail is already assigned to.
                    lThreadCase = OutlookCode.ListExistingCases(oCurrentMessage, oDecryptedMessage, False, messageID, GetUTCTime(sentOn), trackref, sentStamp, msgHash, sCaseReference)

                    Try
                        If Not oDecryptedMessage Is Nothing Then
                            Marshal.FinalReleaseComObject(oDecryptedMessage)
                        End If
                        oDecryptedMessage = Nothing
                    Catch
                    End Try

                    Try
                        If Not oCurrentMessage Is Nothing Then
                            Marshal.FinalReleaseComObject(oCurrentMessage)
                        End If
                        oCurrentMessage = Nothing
                    Catch
                    End Try

                Catch ex As System.Exception
                    ' Any failure while reading the current mail releases it, forces a collection
                    ' and ends the click quietly.
                    If Not objMail Is Nothing Then
                        Marshal.FinalReleaseComObject(objMail)
                        objMail = Nothing
                    End If
                    If Not objInspector Is Nothing Then
                        objInspector = Nothing
                    End If
                    GC.Collect()
                    Exit Sub
                End Try

                Try
                    ' The mail and inspector references are dropped before the database walk, so
                    ' no COM object from the current item is held during it.
                    If Not objMail Is Nothing Then
                        System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objMail)
                    End If
                Catch ex As Exception
                End Try
                objMail = Nothing
                objInspector = Nothing
                GC.Collect()

                ' Error checks before we start

                If lThreadCase Is Nothing Then
                    ' A Nothing result and an empty list both mean the mail is not filed, and both
                    ' get the same message.
                    MsgBox("Can't move up. This e-mail is not assigned to a Case", MsgBoxStyle.OkOnly, "Cannot navigate")
                    Exit Sub
                End If

                If lThreadCase.Count = 0 Then
                    MsgBox("Can't move up. This e-mail is not assigned to a Case", MsgBoxStyle.OkOnly, "Cannot navigate")
                    Exit Sub
                End If

                ' if i'm here, we're fine to proceed

                PreviousActionID = lThreadCase(0).ActionID

                ' The walk starts from the action of the first assigned case and uses one data
                ' object for every query in the loop.
                Dim cDecData As GalvoNix.KHData = DBManager.GetGalvoNixObject
                If Not cDecData Is Nothing Then

                    ' Each pass asks for the message after PreviousActionID and continues while a
                    ' next action exists but its file is not found. For example, from action 100
                    ' the query returns 105 whose file is missing, so it asks again with 105. That
                    ' returns 112 with a stored file, so the loop stops on 112.
                    Do
                        thisFilename = ""

                        Dim dsGet As DataSet = Nothing
                        sSQL = GetSQLStatement("GetAdjacentMessages", CType(PreviousActionID, String))
                        ' Zeroing before the query means a failed query or an empty result ends
                        ' the loop with no next action.
                        PreviousActionID = 0
                        Try
                            dsGet = cDecData.FillDataSetFromStatementWithoutTransaction(sSQL)
                        Catch ex As Exception

                        End Try
                        If Not dsGet Is Nothing Then
                            Dim mRows As DataRowCollection = DBManager.GetFirstRowSetFromDS(dsGet)
                            If Not mRows Is Nothing Then
                                If mRows.Count > 0 Then
                                    Dim mRow As DataRow = mRows(0)
                                    ' The next row supplies the track reference used to locate and
                                    ' copy the file, the action to continue from, the stored file
                                    ' name and the sender address later stored on the opened item.
                                    lTrackReference = CInt(mRow("NEXTTRACKREFERENCE"))
                                    PreviousActionID = CInt(mRow("NEXTACTIONID"))
                                    thisFilename = CStr(mRow("NEXTMESSAGE"))
                                    sFrom = CStr(mRow("NEXTEMAILADDRESS"))
                                End If
                            End If
                            Try
                                dsGet.Dispose()
                            Catch
                            End Try
                            dsGet = Nothing
                        End If
                    Loop While Not (PreviousActionID = 0 OrElse NetworkSecurity.FileExists(lTrackReference, 0, thisFilename))
                    DBManager.KillKHDataObject(cDecData)

                Else
                    MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, "Network or connectivity problem")
                    Exit Sub
                End If

                ' Zero here means the chain ran out before a message with a stored file was found.
                If PreviousActionID = 0 Then
                    MsgBox("You have reached the most recent message in this Case. You cannot go Up any further.", MsgBoxStyle.OkOnly, Nothing)
                    Exit Sub
                End If

                Try
                    objInspector = OutlookCode.objOutlookApp.ActiveInspector
                Catch ex As Exception
                    Try
                        If BL.Debug.Initialised Then BL.Debug.DebugMessage(2, "Error in AdxMailUp_OnClick " & ex.Message)
                    Catch
                    End Try
                End Try

                ' The current inspector is closed, discarding any unsaved changes, before the next
                ' message is opened in its place.
                CType(objInspector, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
                objInspector = Nothing

                Try

                    ' Only the file name part of the stored name is kept, inside a new temp
                    ' folder. Any copy already there is made writable and deleted first, and a
                    ' failed delete is ignored.
                    Dim sFolder As String = CreateATempFolder("", 0)
                    sFolder = Path.Combine(sFolder, Path.GetFileName(thisFilename))

                    If File.Exists(sFolder) Then
                        Try
                            File.SetAttributes(sFolder, FileAttributes.Normal)
                            File.Delete(sFolder)
                        Catch
                        End Try
                    End If

                    ' The file is fetched by its track reference rather than by the stored path.
                    NetworkSecurity.FileCopy(lTrackReference, 0, sFolder)

                    expectedFilename = sFolder

                    ' TryCast yields Nothing when the opened item is not a mail item. The
                    ' following member calls then throw into the catch below, which skips the
                    ' rest.
                    objMail = TryCast(OutlookCode.objOutlookApp.Session.OpenSharedItem(expectedFilename), Outlook.MailItem)

                    ' set the trackref property

                    Dim tracker As Outlook.PropertyAccessor = Nothing
                    Try
                        tracker = objMail.PropertyAccessor
                    Catch
                    End Try
                    If Not tracker Is Nothing Then
                        Try
                            Try
                                ' Writing the "X-" prefixed track and case references lets a later
                                ' Up click on this opened item read them back through the header
                                ' lookup above. The case reference is the one carried over from
                                ' the starting mail.
                                tracker.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}", CStr(lTrackReference))
                                tracker.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", sCaseReference)
                            Catch
                            End Try
                        Finally
                            Try
                                Marshal.ReleaseComObject(tracker)
                            Catch
                            End Try
                            tracker = Nothing
                        End Try
                    End If

                    Dim Hopper As Outlook.UserProperties = Nothing

                    Try
                        Hopper = objMail.UserProperties
                    Catch
                    End Try
                    If Not Hopper Is Nothing Then
                        Try
                            ' The sender address from the database row is kept as the
                            ' KHEmailAddress user property. A failure there does not stop the item
                            ' from being saved and shown.
                            OutlookCode.AddUserProperty("KHEmailAddress", sFrom, Hopper)
                        Catch
                        End Try
                        Try
                            Marshal.ReleaseComObject(Hopper)
                        Catch
                        End Try
                        Hopper = Nothing
                    End If

                    ' The item is saved before it is displayed so the stamped properties are kept.
                    ' Any error in this block is swallowed with no message.
                    objMail.Save()
                    CType(objMail, Outlook._MailItem).Display()

                Catch ex As System.Exception
                End Try

                ' The last reference to the opened mail is released whether or not it was
                ' displayed.
                If Not objMail Is Nothing Then
                    Try
                        Marshal.ReleaseComObject(objMail)
                    Catch
                    End Try
                End If

                objMail = Nothing

            End If
        End If

    End Sub

End Class
