' Ribbon handlers on the add-in module, centred on a "navigation down" click that replaces the
' e-mail open in the active inspector with the earlier message filed in the same Case. The handler
' first makes sure the add-in is online, and may reconnect and log on if the user agrees; it
' shares the global gbOffline, AzureEmailAddress and ComponentLogon.LogonHandler.sHandler with the
' rest of the add-in. It then works out the Case assignment from stamped MAPI properties and
' OutlookCode.ListExistingCases. Next it walks back through the "GetAdjacentMessages" query until
' it finds a message whose stored file exists, and opens a stamped temporary copy of that file.
' Three smaller methods act on a button of the "SendTop" form attached to the active inspector.
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports GarlaZo
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule



#Region "navigation down"

    ''' <summary>
    ''' Runs in a strict order: online checks, identify the current mail's Case action, find an
    ''' earlier action with a stored file, close the current inspector, then open that file. Every
    ''' early exit releases or drops the COM objects it has obtained.
    ''' </summary>
    Private Sub AdxMailDown_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxMailDown.OnClick

        Dim objIns As Outlook.Inspector = Nothing
        Dim objMailItem As Outlook.MailItem = Nothing
        Dim objSearchString As String
        Dim lngFileTrackReference As Integer
        Dim lngActionID As Integer
        Dim strNavCaseReference As String = String.Empty
        Dim strFilePath As String = ""
        Dim strAssignedEmailAddress As String = ""
        ' Holds the matters from ListExistingCases; only the ActionID of the first entry is used
        ' as the starting point.
        Dim l As List(Of LorroRix.AssignedMatter)

        ' Either check failing ends the click silently, before any Outlook object is touched.
        If GetGlobalOutlookSettings() = False Then Exit Sub
        If BL.DBManager.IsDBCompatible() = False Then Exit Sub

        ' Check nothing opening
        Try
            ' Any exception here is swallowed, so a failure does not stop navigation.
            SetAddinLocation()
        Catch ex As Exception

        End Try

        ' The prompt defaults to No (vbDefaultButton2); answering No ends the click.
        If gbOffline = True Then
            Dim res = MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbNewLine & vbNewLine & _
                             "Do you wish to connect to Evlavel now?", vbYesNo Or vbQuestion Or vbDefaultButton2, "You are working Offline")
            If res = vbYes Then
                'Logon to KH
                gbOffline = False
                ' The cached address and all logon state are cleared before the same checks are
                ' repeated, plus the blob storage check, so the reconnect starts from scratch.
                AzureEmailAddress = String.Empty
                GalvoNix.KHData.FullReset(True)
                ComponentLogon.LogonHandler.Reset()
                If GetGlobalOutlookSettings() = False Then Exit Sub
                If BL.DBManager.IsDBCompatible() = False Then Exit Sub
                If CheckAzureBlobStorage() = False Then Exit Sub

                'Try one logon attempt
                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = True Then
                    Dim objKHTemp As GalvoNix.KHData = Nothing
                    Dim blnOK As Boolean = False

                    Try
                        objKHTemp = BL.DBManager.GetGalvoNixObject()
                        If String.IsNullOrEmpty(objKHTemp.CurrentHandlerCode) = False Then
                            ComponentLogon.LogonHandler.sHandler = objKHTemp.CurrentHandlerCode
                            blnOK = True
                        Else
                            Try
                                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = False Then
                                    blnOK = True
                                End If
                            Catch
                            End Try
                        End If
                    Catch

                    Finally
                        ' The temporary data object is disposed in Finally, whichever branch ran,
                        ' and a dispose error is ignored.
                        If objKHTemp Is Nothing = False Then
                            Try
                                objKHTemp.Dispose()
                            Catch

                            End Try
                            objKHTemp = Nothing
                        End If
                    End Try

                    ' The click continues only if one of the two sources produced a handler code;
                    ' exceptions from either simply leave blnOK False.
                    If blnOK = False Then Exit Sub
                End If

                Try
                    SetAddinLocation()
                Catch ex As Exception

                End Try

            Else
                Exit Sub
            End If
        End If

        ' A failed connection sets gbOffline, so the next click goes through the reconnect prompt
        ' above.
        If BL.DBManager.OpenDBConnection() = False Then
            MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.Exclamation Or
                   MsgBoxStyle.DefaultButton1, "Network or connectivity problem")
            gbOffline = True
        End If

        If gbOffline = True Then Exit Sub

        'Check if not editing 
        Try
            ' If there is no inspector, or its item is not a MailItem, the error is only logged
            ' and objMailItem stays Nothing.
            objIns = BL.OutlookCode.objOutlookApp.ActiveInspector
            objMailItem = CType(objIns.CurrentItem, Outlook.MailItem)
        Catch ex As Exception
            Try
                If BL.Debug.Initialised = True Then BL.Debug.DebugMessage(2, "Error in AdxMailDown_OnClick " & ex.Message)
            Catch
            End Try
        End Try

        Try
            Dim strHash As String = ""
            Dim dteSent As Date = Nothing
            ' Defaults used when no stamped properties are read: track reference "0", empty stamp
            ' and hash. strHash stays empty and dteSent stays the default Date passed through
            ' GetUTCTime.
            Dim strTrackReference As String = "0"
            Dim strSentStamp As String = String.Empty
            Dim strMessageHash As String = String.Empty

            Dim acc As Outlook.PropertyAccessor = Nothing
            Try
                acc = objMailItem.PropertyAccessor
            Catch
            End Try
            If acc IsNot Nothing Then
                Try
                    Dim strTemp As String = String.Empty
                    strTemp = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                    If String.IsNullOrEmpty(strTemp) = True Then
                        strTemp = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                    End If
                    ' Stamped values are read only when the mail's site GUID equals
                    ' OutlookCode.SiteGuid; otherwise every reference keeps its default.
                    If strTemp = BL.OutlookCode.SiteGuid Then
                        ' Each value is read first under its X- name, then under the unprefixed
                        ' name when the first read is empty.
                        strSentStamp = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        If String.IsNullOrEmpty(strSentStamp) = True Then
                            strSentStamp = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        End If
                        strMessageHash = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                        If String.IsNullOrEmpty(strMessageHash) = True Then
                            strMessageHash = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                        End If
                        strTrackReference = BL.OutlookCode.GetTrackReferenceString(BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}"))
                        If String.IsNullOrEmpty(strTrackReference) = True Then
                            strTrackReference = BL.OutlookCode.GetTrackReferenceString(BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}"))
                        End If
                        strNavCaseReference = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                        If String.IsNullOrEmpty(strNavCaseReference) = True Then
                            strNavCaseReference = BL.OutlookCode.GetStringProperty(acc, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        End If
                    End If
                Catch
                Finally
                    Try
                        ' The accessor is released in Finally even if a property read threw.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(acc)
                    Catch
                    End Try
                    acc = Nothing
                End Try
            End If
            Dim objRDOItem As Object = Nothing
            Dim objDecryptedMsg As Object = Nothing
            objRDOItem = GetRDOItem(objMailItem)
            ' Encryption is detected by the RDO item's type name containing "encrypted", compared
            ' in lower case. If no decrypted message can be obtained, both COM objects are
            ' released and the click ends without a message.
            If TypeName(objRDOItem).ToString.ToLower.Contains("encrypted") = True Then
                Try
                    objDecryptedMsg = objRDOItem.GetDecryptedMessage
                Catch
                End Try
                If objDecryptedMsg Is Nothing Then
                    Try
                        Marshal.FinalReleaseComObject(objRDOItem)
                    Catch
                    End Try
                    Try
                        If Not objMailItem Is Nothing Then Marshal.FinalReleaseComObject(objMailItem)
                    Catch
                    End Try
                    Exit Sub
                End If
            End If
            ' objDecryptedMsg is Nothing for unencrypted mail, so ListExistingCases receives
            ' either the plain item alone or both items.
            l = BL.OutlookCode.ListExistingCases(objRDOItem, objDecryptedMsg, False, strHash, GetUTCTime(dteSent), strTrackReference, strSentStamp, strMessageHash, strNavCaseReference)

            Try
                If objDecryptedMsg Is Nothing = False Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objDecryptedMsg)
                End If
                objDecryptedMsg = Nothing
            Catch
            End Try

            Try
                If objRDOItem Is Nothing = False Then
                    System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objRDOItem)
                End If
                objRDOItem = Nothing
            Catch
            End Try

        Catch ex As Exception
            ' Any failure while identifying the Case releases the mail item, forces a collection
            ' and ends the click silently.
            If objMailItem Is Nothing = False Then
                Marshal.FinalReleaseComObject(objMailItem)
                objMailItem = Nothing
            End If
            If objIns Is Nothing = False Then
                objIns = Nothing
            End If
            ' Collecting after FinalReleaseComObject lets the released wrappers be cleaned up
            ' straight away rather than at some later collection.
            GC.Collect()
            Exit Sub
        End Try
        Try
            If objMailItem Is Nothing = False Then Runtime.InteropServices.Marshal.FinalReleaseComObject(objMailItem)
        Catch ex As Exception
        End Try
        objMailItem = Nothing
        GC.Collect()
        ' A Nothing list and an empty list both mean the mail has no Case assignment.
        If l Is Nothing Then
            MsgBox("Can't move down. This e-mail is not assigned to a Case", vbOKOnly, "Cannot navigate")
            Exit Sub
        End If

        If l.Count = 0 Then
            MsgBox("Can't move down. This e-mail is not assigned to a Case", vbOKOnly, "Cannot navigate")
            Exit Sub
        End If

        lngActionID = l(0).ActionID

        Dim objKH = BL.DBManager.GetGalvoNixObject()
        If objKH Is Nothing = False Then
            ' Each pass asks for the action preceding lngActionID. Example: starting at action 40
            ' whose predecessor is 35, if 35's file is missing then FileExists fails and the next
            ' pass queries from 35. This continues until an earlier action has a file or none is
            ' left.
            Do
                strFilePath = ""

                'ok now get the adjacent message in the file
                Dim dstemp As DataSet = Nothing
                objSearchString = GetSQLStatement("GetAdjacentMessages", {lngActionID.ToString})
                ' Reset before the query, so a failed query or a missing row leaves 0 and ends the
                ' walk.
                lngActionID = 0
                Try
                    dstemp = objKH.FillDataSetFromStatementWithoutTransaction(objSearchString)
                Catch ex As Exception
                End Try
                If dstemp Is Nothing = False Then
                    Dim drFirstRow = BL.DBManager.GetFirstRowSetFromDS(dstemp)
                    If drFirstRow Is Nothing = False AndAlso drFirstRow.Count > 0 Then
                        Dim dr As System.Data.DataRow = drFirstRow(0)
                        ' The PREVIOUS* columns are assigned straight into typed locals by
                        ' implicit conversion.
                        lngFileTrackReference = dr("PREVIOUSTRACKREFERENCE")
                        lngActionID = dr("PREVIOUSACTIONID")
                        strFilePath = dr("PREVIOUSMESSAGE")
                        strAssignedEmailAddress = dr("PREVIOUSEMAILADDRESS")
                    End If
                    Try
                        dstemp.Dispose()
                    Catch
                    End Try
                    dstemp = Nothing
                End If
                ' Leaving here skips the Until test, so FileExists is never called with values
                ' left over from the previous pass.
                If lngActionID = 0 Then Exit Do
            Loop Until NetworkSecurity.FileExists(lngFileTrackReference, 0, strFilePath)
            BL.DBManager.KillKHDataObject(objKH)
            objKH = Nothing
        Else
            MsgBox("Unable to connect to Evlavel Case. Check your network connection.", MsgBoxStyle.Exclamation Or
                   MsgBoxStyle.DefaultButton1, "Network or connectivity problem")
            Exit Sub
        End If

        ' A 0 here means the walk ran out of earlier actions before finding an existing file.
        If lngActionID = 0 Then
            MsgBox("You have reached the oldest message in this Case. You cannot go Down any further.")
            Exit Sub
        End If

        'Close this message
        Try
            objIns = BL.OutlookCode.objOutlookApp.ActiveInspector
        Catch ex As Exception
            Try
                If BL.Debug.Initialised = True Then BL.Debug.DebugMessage(2, "Error in AdxMailDown_OnClick " & ex.Message)
            Catch
            End Try
        End Try
        ' olDiscard closes the current message without saving any changes made in it.
        CType(objIns, Outlook._Inspector).Close(Outlook.OlInspectorClose.olDiscard)
        objIns = Nothing

        'and open new one...
        'but look around for the file first in case it's already been up/down loaded
        'so we know the filename in outlook won't clash
        Try
            ' Any old copy is made writable (attributes Normal) before deletion; a failed delete
            ' is ignored and the copy is still attempted.
            Dim strPath As String = CreateATempFolder(String.Empty, 0)
            strPath = System.IO.Path.Combine(strPath, System.IO.Path.GetFileName(strFilePath))
            If System.IO.File.Exists(strPath) = True Then
                Try
                    System.IO.File.SetAttributes(strPath, IO.FileAttributes.Normal)
                    System.IO.File.Delete(strPath)
                Catch
                End Try
            End If
            ' The stored file is fetched by its track reference into the temporary path, and
            ' Outlook then opens that local copy.
            NetworkSecurity.FileCopy(lngFileTrackReference, 0, strPath)
            strFilePath = strPath
            ' TryCast yields Nothing for a non-mail file; the property access below then fails
            ' into the empty Catch blocks.
            objMailItem = TryCast(BL.OutlookCode.objOutlookApp.Session.OpenSharedItem(strFilePath), Outlook.MailItem)
            Dim acc As Outlook.PropertyAccessor = Nothing
            Try
                acc = objMailItem.PropertyAccessor
            Catch
            End Try
            If acc IsNot Nothing Then
                Try
                    ' Writes the same X- names that the top of this handler reads, so the opened
                    ' copy carries its track and Case reference. Those values are read back only
                    ' if the file's site GUID matches.
                    acc.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}", lngFileTrackReference.ToString)
                    acc.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}", strNavCaseReference)
                Catch
                Finally
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(acc)
                    Catch
                    End Try
                    acc = Nothing
                End Try
            End If
            Dim ups As Outlook.UserProperties = Nothing
            Try
                ups = objMailItem.UserProperties
            Catch
            End Try
            If ups IsNot Nothing Then
                Try
                    ' Records the PREVIOUSEMAILADDRESS value from the query on the opened copy
                    ' under "KHEmailAddress".
                    BL.OutlookCode.AddUserProperty("KHEmailAddress", strAssignedEmailAddress, ups)
                Catch
                Finally
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(ups)
                    Catch
                    End Try
                    ups = Nothing
                End Try
            End If

            ' Save runs before Display so the properties just set are written to the opened item.
            ' Any failure in this block is swallowed, leaving no new window.
            objMailItem.Save()
            objMailItem.Display()

        Catch ex As Exception
        End Try

        ' Only ReleaseComObject is used here, unlike the FinalReleaseComObject calls above.
        If objMailItem Is Nothing = False Then
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(objMailItem)
            Catch
            End Try
        End If
        objMailItem = Nothing

    End Sub

#End Region

#Region "reply message"

    ''' <summary>
    ''' Finds the "SendTop" form attached to the active inspector, casts it to frmSendTop and passes
    ''' its select-Case button handle to SM with &amp;HF5 and two zero arguments. Any failure, such
    ''' as no inspector or no such form, is logged at level 2.
    ''' </summary>
    Private Sub DoSelectCase()

        ' Check nothing opening
        Try
            SetAddinLocation()
        Catch ex As Exception

        End Try

        Try
            SM(DirectCast(GetADXForm("SendTop").GetForm(BL.OutlookCode.objOutlookApp.ActiveInspector()), frmSendTop).btnSelectCase.Handle, &HF5, System.IntPtr.Zero, System.IntPtr.Zero)
        Catch ex As Exception
            BL.Debug.DebugMessage(2, "DoSelectCase, GetADXForm SendTop error", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as DoSelectCase, but with the select-attachments button handle.
    ''' </summary>
    Private Sub DoSelectAttachments()

        ' Check nothing opening
        Try
            SetAddinLocation()
        Catch ex As Exception

        End Try

        Try
            SM(DirectCast(GetADXForm("SendTop").GetForm(BL.OutlookCode.objOutlookApp.ActiveInspector()), frmSendTop).btnSelectAttachments.Handle, &HF5, System.IntPtr.Zero, System.IntPtr.Zero)
        Catch ex As Exception
            BL.Debug.DebugMessage(2, "DoSelectAttachments, GetADXForm SendTop error", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as DoSelectCase, but with the select-associates button handle.
    ''' </summary>
    Private Sub DoSelectAssociates()

        ' Check nothing opening
        Try
            SetAddinLocation()
        Catch ex As Exception

        End Try

        Try
            SM(DirectCast(GetADXForm("SendTop").GetForm(BL.OutlookCode.objOutlookApp.ActiveInspector()), frmSendTop).btnSelectAssociates.Handle, &HF5, System.IntPtr.Zero, System.IntPtr.Zero)
        Catch ex As Exception
            BL.Debug.DebugMessage(2, "DoSelectAssociates, GetADXForm SendTop error", ex)
        End Try
    End Sub

#End Region

End Class
