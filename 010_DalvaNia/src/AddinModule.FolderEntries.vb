' Reprocesses a list of Outlook mail items by entry ID. For each item it reads tracking values
' stored in named string properties and, when one or more save flags are set, looks up the
' matching assigned matters. It then rewrites or removes the case-related user properties on the
' item and saves it if anything changed or was pending. An Outlook MAPI namespace and an RDO
' session share one MAPI logon and serve every item in the loop. Almost every step swallows its
' own exceptions, so a failure affects only that step or that item. When the loop finishes, the
' next reprocess thread is started through a delegate.
Imports System.Text
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports DalvaNia.BL
Imports DalvaNia.RedemptionInternal.RedemptionLoader
Imports System.Collections.Generic
Imports System.Globalization
Imports GalvoNix

Partial Public Class AddinModule
    Inherits ADXAddinModule


    ''' <summary>
    ''' Walks oListOfEntries in order and handles each entry ID independently. The three flags
    ''' choose which of CaseReference, ClientName and Case are written from the first matching
    ''' matter; with all three False no lookup happens, and every case-related user property the
    ''' item carries is removed. Errors are swallowed per step, so the method does not throw to its
    ''' caller. The only exception to the final LaunchNextReprocessThread call is the early exit
    ''' taken when oOutlook is Nothing.
    ''' </summary>
    Public Shared Sub ProcessMailFolderEntries(ByVal oOutlook As Outlook.Application, ByVal oListOfEntries As List(Of String), _
                                            ByVal bSaveCaseCode As Boolean, ByVal bSaveClientName As Boolean, _
                                            ByVal bSaveCaseDescription As Boolean)
        Dim oNameSpace As Outlook.NameSpace = Nothing
        ' Obtained before anything else and disposed in the outer Finally; nothing else in this
        ' method reads it.
        Dim oDBManager As KHData = Nothing
        Dim oRDOSession As Object = Nothing
        ' Declared outside the loop, so it keeps its value between items. It is reassigned before
        ' use whenever a PropertyAccessor is available.
        Dim sSiteGuid As String = String.Empty

        Try
            oDBManager = DBManager.GetGalvoNixObject()

            ' Exit Sub inside the Try still runs the Finally, so the database object is disposed.
            ' Control then leaves the method, so the LaunchNextReprocessThread call after End Try
            ' is skipped in this case only.
            If oOutlook Is Nothing Then Exit Sub

            oNameSpace = oOutlook.GetNamespace("MAPI")

            ' The RDO session is late bound as Object. Its members are resolved at run time, so
            ' misspelled members fail only when called.
            oRDOSession = new_RDOSession()

            ' Handing the Outlook namespace's MAPIOBJECT to the RDO session makes it use the same
            ' logged-on profile. This lets GetMessageFromID resolve the same entry IDs that
            ' Outlook's GetItemFromID does.
            oRDOSession.MAPIOBJECT = oNameSpace.MAPIOBJECT

            ' A Nothing list makes Count throw. The outer Catch absorbs that, the Finally releases
            ' the COM objects, and the next reprocess thread is still launched.
            For Idx As Integer = 0 To oListOfEntries.Count - 1 Step 1

                Dim sEntryID As String = String.Empty

                Try

                    ' If this read fails, sEntryID stays empty. GetItemFromID then throws and the
                    ' item is skipped through the enclosing Catch.
                    sEntryID = oListOfEntries(Idx)

                Catch
                End Try

                Dim oItem As Object = Nothing

                Try

                    ' Everything from here to the save runs inside one Try. Any unhandled failure
                    ' skips straight to releasing oItem and moves on to the next entry ID.
                    oItem = oNameSpace.GetItemFromID(sEntryID)

                    ' These snapshots of the item's body are taken before the user properties are
                    ' edited. Just before saving they are compared with the item's current body
                    ' and written back where they differ.
                    Dim sHTMLBody As String = String.Empty
                    Dim sRTFBody As Byte() = New Byte() {}
                    Dim sRTFBodyString As String = String.Empty
                    Dim sPlainTextBody As String = String.Empty
                    Dim oUserProperties As Outlook.UserProperties = Nothing
                    Dim bSaveItem As Boolean = False

                    Try

                        Try

                            ' Keeps the value "0" whenever the accessor is unavailable or the site
                            ' GUID does not match. In those cases sSentStamp, sMessageHash and
                            ' sCaseReference also stay empty.
                            Dim sTrackReference = "0"
                            Dim sSentStamp As String = String.Empty
                            Dim sMessageHash As String = String.Empty
                            Dim sCaseReference As String = String.Empty
                            Dim oPropertyAccessor As Outlook.PropertyAccessor = Nothing

                            Try

                                ' Late-bound access. If it throws, the accessor stays Nothing and
                                ' all tracking values keep their defaults.
                                oPropertyAccessor = oItem.PropertyAccessor

                            Catch
                            End Try

                            If oPropertyAccessor IsNot Nothing Then

                                Try

                                    ' Each tracking value is read first under its "X-" prefixed
                                    ' name and then under the bare name when the first read comes
                                    ' back empty.
                                    sSiteGuid = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                        "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                                    If String.IsNullOrEmpty(sSiteGuid) Then
                                        sSiteGuid = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                            "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                                    End If

                                    ' The stored values are trusted only when the item's site GUID
                                    ' equals this add-in's OutlookCode.SiteGuid. Items from
                                    ' another site fall back to the date-based path below.
                                    If sSiteGuid = OutlookCode.SiteGuid Then

                                        sSentStamp = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                            "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                                        If String.IsNullOrEmpty(sSentStamp) Then
                                            sSentStamp = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                                "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                                        End If

                                        sMessageHash = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                            "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                                        If String.IsNullOrEmpty(sMessageHash) Then
                                            sMessageHash = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                                "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                                        End If

                                        ' The raw property goes through GetTrackReferenceString
                                        ' before the empty check. The fallback name is tried only
                                        ' when that function's result is empty.
                                        sTrackReference = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(oPropertyAccessor, _
                                            "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}"))
                                        If String.IsNullOrEmpty(sTrackReference) Then
                                            sTrackReference = OutlookCode.GetTrackReferenceString(OutlookCode.GetStringProperty(oPropertyAccessor, _
                                                "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}"))
                                        End If

                                        sCaseReference = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                            "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                                        If String.IsNullOrEmpty(sCaseReference) Then
                                            sCaseReference = OutlookCode.GetStringProperty(oPropertyAccessor, _
                                                "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                                        End If

                                    End If

                                Catch
                                Finally
                                    Try

                                        ' Released in the Finally so the accessor's COM reference
                                        ' is dropped even when a property read throws partway
                                        ' through.
                                        Marshal.ReleaseComObject(oPropertyAccessor)

                                    Catch
                                    End Try

                                    oPropertyAccessor = Nothing

                                End Try

                            End If

                            ' Stays Nothing unless the lookup below runs and succeeds. Nothing
                            ' leads to the branch that strips the case properties.
                            Dim oEmailCases As Generic.List(Of LorroRix.AssignedMatter) = Nothing

                            'Get the case code, client and description

                            oEmailCases = Nothing

                            ' Or evaluates all three flags. With all of them False the matter
                            ' lookup is skipped, oEmailCases stays Nothing, and the removal branch
                            ' runs later.
                            If bSaveCaseCode Or bSaveClientName Or bSaveCaseDescription Then

                                Dim oMailItem As Object = Nothing
                                Dim oMessageFromID As Object = Nothing

                                Try

                                    Dim sConversationTopic As String = ""
                                    Dim dDate As Date = Nothing

                                    'Get the actual email so we can get the dates and so on.

                                    Try

                                        ' Opens the same entry ID through RDO so the encryption
                                        ' check and the lookup work on the RDO message rather than
                                        ' the Outlook item.
                                        oMessageFromID = oRDOSession.GetMessageFromID(sEntryID)

                                    Catch
                                    End Try

                                    If (Not oMessageFromID Is Nothing) Then

                                        ' Only messages whose RDO type name contains "encrypted"
                                        ' get a decrypted copy in oMailItem. For every other
                                        ' message oMailItem stays Nothing.
                                        If TypeName(oMessageFromID).ToString.ToLower.Contains("encrypted") Then

                                            Try

                                                oMailItem = oMessageFromID.GetDecryptedMessage

                                            Catch
                                            End Try

                                            If oMailItem Is Nothing Then

                                                ' An encrypted message that cannot be decrypted is
                                                ' skipped entirely. The Finally blocks still release
                                                ' the RDO objects and oItem, but the item is not
                                                ' saved even if it had pending changes.
                                                Continue For

                                            End If

                                        End If

                                    End If

                                    ' Without a stored stamp, the sent time is taken from the
                                    ' decrypted message, then the Outlook item, then the RDO
                                    ' message. The first that yields a date wins.
                                    If String.IsNullOrEmpty(sSentStamp) Then

                                        'Use the sent time from the email.

                                        If (Not oMailItem Is Nothing) Then

                                            ' The decrypted copy's SentOn is converted to UTC here
                                            ' directly. The other sources are converted after the
                                            ' fallback chain.
                                            dDate = Globals.GetUTCTime(CDate(oMailItem.SentOn))

                                        Else

                                            Try
                                                dDate = CDate(oItem.SentOn)
                                            Catch
                                            End Try

                                            ' A Date assigned Nothing holds the type's default
                                            ' value, so this comparison detects that no source
                                            ' produced a sent time yet.
                                            If dDate = Nothing Then
                                                Try
                                                    dDate = CDate(oMessageFromID.SentOn)
                                                Catch
                                                End Try
                                            End If

                                        End If

                                        ' Only a date actually read from the message is converted.
                                        ' The default value is left untouched.
                                        If dDate <> Nothing Then
                                            dDate = Globals.GetUTCTime(dDate)
                                        End If

                                        ' Produces the same fixed pattern that stored stamps are
                                        ' parsed with below. When no sent time was found, the
                                        ' default Date value is formatted and passed on as the
                                        ' stamp.
                                        sSentStamp = dDate.ToString("yyyyMMdd HH:mm:ss")

                                    Else

                                        ' A stored stamp that does not match the pattern exactly
                                        ' throws here. The Catch below absorbs it, no lookup
                                        ' happens, and the item then goes through the property
                                        ' removal branch.
                                        dDate = DateTime.ParseExact(sSentStamp, "yyyyMMdd HH:mm:ss", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None)

                                    End If

                                    Try
                                        ' The topic is passed empty and the third argument is
                                        ' always False. oMailItem is the decrypted copy or
                                        ' Nothing, and the remaining values come from the tracking
                                        ' properties or the derived sent time.
                                        oEmailCases = OutlookCode.ListExistingCases(oMessageFromID, oMailItem, False, sConversationTopic, dDate, sTrackReference, sSentStamp, sMessageHash, sCaseReference)
                                    Catch
                                        ' Unlike a parse failure, a failed lookup skips the item
                                        ' completely, so neither its user properties nor its save
                                        ' are touched.
                                        Continue For
                                    End Try

                                Catch
                                Finally

                                    ' Both RDO objects are released here whether the lookup
                                    ' succeeded, threw, or left through Continue For.
                                    If oMailItem IsNot Nothing Then
                                        Try

                                            Marshal.ReleaseComObject(oMailItem)

                                        Catch
                                        End Try

                                        oMailItem = Nothing
                                    End If

                                    If oMessageFromID IsNot Nothing Then
                                        Try

                                            Marshal.ReleaseComObject(oMessageFromID)

                                        Catch
                                        End Try

                                        oMessageFromID = Nothing


                                    End If

                                End Try

                            End If

                            oUserProperties = Nothing

                            Try
                                ' Late-bound read. If it fails, oUserProperties stays Nothing and
                                ' the whole property rewrite below is skipped, though the item may
                                ' still be saved.
                                oUserProperties = oItem.UserProperties
                            Catch
                            End Try

                            If Not (oItem Is Nothing) Then

                                Try
                                    ' HTML is captured only for HTML-format items. A failure
                                    ' leaves the snapshot empty, and it is retried before saving.
                                    If oItem.BodyFormat = OlBodyFormat.olFormatHTML Then sHTMLBody = oItem.HTMLBody
                                Catch
                                End Try

                                Try
                                    If oItem.BodyFormat = OlBodyFormat.olFormatRichText Then
                                        sRTFBody = oItem.RTFBody
                                        ' The RTF bytes are kept for writing back. The UTF-8
                                        ' string form exists only so the snapshot can be compared
                                        ' with the item's current RTF later.
                                        sRTFBodyString = Encoding.UTF8.GetString(sRTFBody)
                                    End If
                                Catch
                                End Try

                                Try
                                    ' The plain text body is captured for every format, so it
                                    ' serves as the last fallback in the write-back comparison.
                                    sPlainTextBody = oItem.Body
                                Catch
                                End Try

                            End If

                            If (Not oUserProperties Is Nothing) Then

                                ' An empty result is treated the same as a failed or skipped
                                ' lookup.
                                If (Not oEmailCases Is Nothing) AndAlso oEmailCases.Count < 1 Then
                                    oEmailCases = Nothing
                                End If

                                'With the new KH saving method they can have a case but no code, ie description saved but no code, keep the props out of the UDF
                                'and uninformed users will not be able to save the email
                                If oEmailCases Is Nothing Then
                                    ' With no matter to apply, eight named user properties are
                                    ' removed. Each Find that returns a property sets bSaveItem,
                                    ' so an item carrying none of them is left unmodified by this
                                    ' branch.
                                    Dim oCustProp As Outlook.UserProperty = Nothing

                                    Try

                                        ' Every Find and Delete pair has its own Try. A failure on
                                        ' one property does not stop the removal of the others,
                                        ' and the Finally always releases the found property.
                                        oCustProp = oUserProperties.Find("Case")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("CaseReference")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("EvlavelClient")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("EvlavelClientName")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("EvlavelCaseDescription")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("ClientName")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("EvlavelMatter")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try

                                        oCustProp = oUserProperties.Find("SentItemChecked")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    Try
                                        ' The optional properties are removed only when at least
                                        ' one of the named properties above was actually found and
                                        ' deleted.
                                        If bSaveItem = True Then
                                            OutlookCode.DeleteOptionalUserProps(oUserProperties)
                                        End If
                                    Catch
                                    End Try

                                End If

                                ' Only the first matter in the list supplies values, however many
                                ' the lookup returned.
                                If Not (oEmailCases Is Nothing) Then

                                    Dim oCustProp As Outlook.UserProperty = Nothing

                                    Try

                                        ' Case is removed before the flags are checked. It comes
                                        ' back only when bSaveCaseDescription is True, where the
                                        ' description is added.
                                        oCustProp = oUserProperties.Find("Case")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    ' With the case-code flag off, any existing CaseReference is
                                    ' removed and the add is jumped over. With it on, the property
                                    ' is written from the first matter's MatterCode.
                                    If bSaveCaseCode = False Then
                                        Try

                                            oCustProp = oUserProperties.Find("CaseReference")
                                            If (Not oCustProp Is Nothing) Then
                                                bSaveItem = True
                                                oCustProp.Delete()
                                            End If

                                        Catch
                                        Finally
                                            If (Not oCustProp Is Nothing) Then
                                                Marshal.ReleaseComObject(oCustProp)
                                            End If
                                            oCustProp = Nothing
                                        End Try

                                        GoTo AfterCaseCode
                                    End If

                                    ' Reaching this branch needs a lookup, and a lookup needs at
                                    ' least one flag set, so at least one of the three flag paths
                                    ' here sets bSaveItem. The item is therefore always saved when
                                    ' a matter was found.
                                    bSaveItem = True

                                    OutlookCode.AddUserProperty("CaseReference", oEmailCases.Item(0).MatterCode, oUserProperties)

AfterCaseCode:
                                    ' The client name follows the same pattern: removed when the
                                    ' flag is off, otherwise written from the first matter's
                                    ' ClientName.
                                    If bSaveClientName = False Then

                                        Try

                                            oCustProp = oUserProperties.Find("ClientName")
                                            If (Not oCustProp Is Nothing) Then
                                                bSaveItem = True
                                                oCustProp.Delete()
                                            End If

                                        Catch
                                        Finally
                                            If (Not oCustProp Is Nothing) Then
                                                Marshal.ReleaseComObject(oCustProp)
                                            End If
                                            oCustProp = Nothing
                                        End Try

                                        GoTo AfterClientName

                                    End If

                                    bSaveItem = True

                                    OutlookCode.AddUserProperty("ClientName", oEmailCases.Item(0).ClientName, oUserProperties)

AfterClientName:

                                    'Un-Sync the email because we don't know which case this was synched to.

                                    Try

                                        ' SentItemChecked is removed whenever a matter is applied,
                                        ' regardless of the flags, and the item is re-saved.
                                        oCustProp = oUserProperties.Find("SentItemChecked")
                                        If (Not oCustProp Is Nothing) Then
                                            bSaveItem = True
                                            oCustProp.Delete()
                                        End If

                                    Catch
                                    Finally
                                        If (Not oCustProp Is Nothing) Then
                                            Marshal.ReleaseComObject(oCustProp)
                                        End If
                                        oCustProp = Nothing
                                    End Try

                                    ' The description flag decides whether Case is re-added from
                                    ' the first matter's MatterDescription or left removed.
                                    If bSaveCaseDescription = False Then

                                        Try

                                            oCustProp = oUserProperties.Find("Case")
                                            If (Not oCustProp Is Nothing) Then
                                                bSaveItem = True
                                                oCustProp.Delete()
                                            End If

                                        Catch
                                        Finally
                                            If (Not oCustProp Is Nothing) Then
                                                Marshal.ReleaseComObject(oCustProp)
                                            End If
                                            oCustProp = Nothing
                                        End Try

                                        GoTo AfterCaseDescription

                                    End If

                                    bSaveItem = True

                                    OutlookCode.AddUserProperty("Case", oEmailCases.Item(0).MatterDescription, oUserProperties)

AfterCaseDescription:

                                    Try
                                        If bSaveItem = True Then
                                            ' By the invariant above, bSaveItem is always True in
                                            ' this branch. The optional properties are therefore
                                            ' always added, keyed by the first matter's
                                            ' MatterCode.
                                            OutlookCode.AddOptionalUserProps(oUserProperties, oEmailCases.Item(0).MatterCode)
                                        End If
                                    Catch
                                    End Try

                                End If

                                If Not (oUserProperties Is Nothing) Then
                                    Try
                                        ' Released and cleared here on the normal path. Clearing
                                        ' it keeps the Finally below from releasing the same
                                        ' reference a second time.
                                        Marshal.ReleaseComObject(oUserProperties)
                                    Catch
                                    End Try
                                End If

                                oUserProperties = Nothing

                            End If

                        Catch
                        End Try

                    Catch
                    Finally
                        ' Covers the paths where an exception left the collection unreleased.
                        If oUserProperties IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oUserProperties)
                            Catch
                            End Try
                            oUserProperties = Nothing
                        End If
                    End Try

                    ' The item is saved when a property was added or removed, or when Outlook
                    ' already reports unsaved changes. A Nothing item makes Saved throw, and the
                    ' enclosing Catch skips it.
                    If bSaveItem Or (Not oItem.Saved) Then

                        ' Snapshots that came back empty, for example because their earlier read
                        ' threw, are read again here so the comparison below has something to
                        ' compare with.
                        If (String.IsNullOrEmpty(sHTMLBody)) Then
                            If oItem.BodyFormat = OlBodyFormat.olFormatHTML Then
                                sHTMLBody = oItem.HTMLBody
                                BL.Debug.DebugMessage(1, "ProcessMailFolderEntries, sHTMLBody was blank")
                            End If
                        End If

                        If (String.IsNullOrEmpty(sPlainTextBody)) Then
                            sPlainTextBody = oItem.Body
                            BL.Debug.DebugMessage(1, "ProcessMailFolderEntries, sPlainTextBody was blank")
                        End If

                        If (String.IsNullOrEmpty(sRTFBodyString)) Then
                            Try
                                If oItem.BodyFormat = OlBodyFormat.olFormatRichText Then
                                    BL.Debug.DebugMessage(1, "ProcessMailFolderEntries, sRTFBody was blank")
                                    sRTFBody = oItem.RTFBody
                                    sRTFBodyString = Encoding.UTF8.GetString(sRTFBody)
                                End If
                            Catch
                            End Try
                        End If

                        Try

                            ' Only the first differing format is written back, in the order HTML,
                            ' RTF, plain text. Because And evaluates both sides, the current body
                            ' is read even when the snapshot is empty. A failure here skips the
                            ' write-back but not the save.
                            If (Not String.IsNullOrEmpty(sHTMLBody)) And (oItem.HTMLBody <> sHTMLBody) Then
                                oItem.HTMLBody = sHTMLBody
                            ElseIf (Not String.IsNullOrEmpty(sRTFBodyString)) And (Encoding.UTF8.GetString(oItem.RTFBody) <> sRTFBodyString) Then
                                oItem.RTFBody = sRTFBody
                            ElseIf (Not String.IsNullOrEmpty(sPlainTextBody)) And (oItem.Body <> sPlainTextBody) Then
                                oItem.Body = sPlainTextBody
                            End If

                        Catch
                        End Try

                        BL.Debug.DebugMessage(1, "ProcessMailFolderEntries, saving oItem")

                        ' Not wrapped in its own Try. A failed save goes to the per-item Catch,
                        ' and the loop continues with the next entry ID.
                        oItem.Save()

                    End If

                Catch
                Finally
                    If oItem IsNot Nothing Then
                        Try

                            ' Every item obtained by GetItemFromID is released here, including
                            ' items skipped through Continue For.
                            Marshal.ReleaseComObject(oItem)

                        Catch
                        End Try

                        oItem = Nothing
                    End If

                End Try

            Next

        Catch

        Finally

            ' The namespace, the database object and the RDO session are cleaned up in this order
            ' after the loop, or after any exception outside the per-item blocks.
            If Not oNameSpace Is Nothing Then
                Try
                    Marshal.ReleaseComObject(oNameSpace)
                Catch
                End Try
            End If

            If (Not oDBManager Is Nothing) Then
                Try
                    oDBManager.Dispose()
                Catch
                End Try

                oDBManager = Nothing
            End If

            If oRDOSession IsNot Nothing Then
                Try
                    ' The RDO session is released after the namespace even though it holds that
                    ' namespace's MAPIOBJECT. Each release is guarded separately, so one failure
                    ' does not stop the others.
                    Marshal.ReleaseComObject(oRDOSession)
                Catch
                End Try
                oRDOSession = Nothing
            End If

        End Try

        ' Invoke on this delegate runs LaunchNextReprocessThread synchronously on the current
        ' thread, after all COM objects for this batch have been released.
        Call New Del_LaunchNextReprocessThread(AddressOf LaunchNextReprocessThread).Invoke()

    End Sub

End Class
