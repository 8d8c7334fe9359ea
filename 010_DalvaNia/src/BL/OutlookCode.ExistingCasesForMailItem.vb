Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms
Imports MSXML2
Imports System.IO
Imports System.Net.WebRequestMethods
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports LorroRix.OutlookService
Imports DalvaNia.EvlavelWebServices
Imports System.Runtime.CompilerServices

Namespace BL
Partial Class OutlookCode


#Region "Generic match checks"

#Region "File save functions"

#Region "Save attachments"
    ''' <summary>
    ''' Looks up the existing case records that already hold an Outlook mail item and returns them
    ''' as AssignedMatter objects. It first reads the item's custom MAPI named properties: a site
    ''' guid, a sent stamp, a message hash and a case reference. The last three are kept only when
    ''' the site guid equals OutlookCode.SiteGuid. It then builds its own hash from the subject and
    ''' body and works out the send date, returning both through the ByRef parameters. It runs up to
    ''' three database passes in order, and each later pass runs only while the list is still empty:
    ''' the stored message hash with the sent date, then the computed hash with the sent date, then
    ''' the computed hash with the received date. Each pass tries the NETSPCheckExistingCases
    ''' statement first and falls back to NETSPCheckExistingCasesVersion1 when no dataset comes
    ''' back. Returned rows are kept only if they pass the hash, subject or case-reference checks;
    ''' any unhandled error yields an empty list.
    ''' </summary>
    Public Shared Function ListExistingCasesForMailItem(ByRef oItem As Outlook.MailItem, bSentItem As Boolean, ByRef sHash As String, ByRef dateSent As DateTime, sTrackReference As String) As List(Of LorroRix.AssignedMatter)
        Dim oDS As DataSet = Nothing
        Dim sSentStamp As String = String.Empty
        Dim sMessageHash As String = String.Empty
        Dim sCaseReference As String = String.Empty
        Dim oProperties As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing
        Try
            ' If reading PropertyAccessor throws, oProperties stays Nothing, the whole property
            ' block below is skipped, and the stamp, hash and case reference remain empty.
            oProperties = oItem.PropertyAccessor
        Catch : End Try

        Try
            If Not oProperties Is Nothing Then
                ' Each value is read first under its "X-" prefixed name and then under the plain
                ' name when the first read comes back null or empty.
                Dim sSiteGuid As String = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                If String.IsNullOrEmpty(sSiteGuid) = True Then
                    sSiteGuid = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                End If
                ' If the site guid is missing or belongs to another site, the stored values are
                ' ignored, and later code falls back to the computed hash and the item's own
                ' SentOn time.
                If sSiteGuid = OutlookCode.SiteGuid Then
                    sSentStamp = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                    If String.IsNullOrEmpty(sSentStamp) = True Then
                        sSentStamp = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                    End If
                    sMessageHash = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                    If String.IsNullOrEmpty(sMessageHash) = True Then
                        sMessageHash = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                    End If
                    sCaseReference = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                    If String.IsNullOrEmpty(sCaseReference) = True Then
                        sCaseReference = GetStringProperty(oProperties, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                    End If
                End If
            End If
        Catch : Finally
            ' The release sits in Finally so the COM accessor is freed even when one of the
            ' property reads throws part-way.
            If Not oProperties Is Nothing Then
                Try
                    ReleaseComObject(oProperties)
                Catch : End Try
                oProperties = Nothing
            End If
        End Try

        ' Both ByRef outputs are reset here so they never carry the caller's old values into the
        ' hash concatenation below.
        sHash = ""
        dateSent = Nothing

        ' If ReceivedTime cannot be read, this stays at the DateTime default, and that default is
        ' what the third pass will format and send.
        Dim dateReceived As DateTime = Nothing

        Try
            dateReceived = oItem.ReceivedTime
        Catch : End Try

        ' This data object is released by KillKHDataObject in the outer Finally, which runs on
        ' every exit, including the early return and the error path.
        Dim oKHData As GalvoNix.KHData = DBManager.GetGalvoNixObject()
        Dim sBody As String = String.Empty
        Try
            ' The ASCII-converted body is passed only to the newer statement, as its sixth
            ' argument; if reading the body fails, an empty string is sent instead.
            sBody = ConvertToAsciiSimple(oItem.Body)
        Catch ex As Exception
            sBody = String.Empty
        End Try
        Try
            Try
                ' The raw subject and body are joined before hashing. A part whose read throws is
                ' skipped, so a failed body read gives the hash of the subject alone.
                sHash = sHash & CheckString(oItem.Subject)
            Catch : End Try
            Try
                sHash = sHash & CheckString(oItem.Body)
            Catch : End Try
            sHash = GetHashKey(sHash)


            Dim uiProperties As Outlook.UserProperties = Nothing
            Dim uiCaseReference As String = ""

            ' Without a stored stamp, SentOn is converted to UTC and formatted as "yyyyMMdd
            ' HH:mm:ss". A stored stamp must parse in exactly that format with the invariant
            ' culture; otherwise ParseExact throws and the outer Catch returns an empty list.
            If String.IsNullOrEmpty(sSentStamp) = True Then
                dateSent = oItem.SentOn
                dateSent = GetUTCTime(dateSent)
                sSentStamp = dateSent.ToString("yyyyMMdd HH:mm:ss")
            Else
                dateSent = DateTime.ParseExact(sSentStamp, "yyyyMMdd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None)
            End If

            Dim aMatter As LorroRix.AssignedMatter
            Dim subjectComp As String = ""
            Try
                subjectComp = CheckString(oItem.Subject)
            Catch ex1 As Exception
            End Try
            Dim aMatterList As New List(Of LorroRix.AssignedMatter)
            'no point continuing
            'If Date Sent and Recieved year is greater 3000
            If dateSent.Year > 3000 AndAlso dateReceived.Year > 3000 Then Return aMatterList
            ' Received items take their case reference from the "CaseReference" user property.
            ' Sent items start with an empty reference.
            If bSentItem = False Then
                Try
                    Try
                        uiProperties = oItem.UserProperties
                        uiCaseReference = GetOProp(uiProperties, "CaseReference")
                    Catch : Finally
                        If Not uiProperties Is Nothing Then
                            Try
                                ReleaseComObject(uiProperties)
                            Catch : End Try
                        End If
                    End Try
                    uiProperties = Nothing
                Catch : End Try
            Else
                uiCaseReference = ""
            End If
            ' A case reference from the named MAPI properties overrides the user-property value
            ' for every query below.
            If String.IsNullOrEmpty(sCaseReference) = False Then uiCaseReference = sCaseReference
            ' The first pass runs only when the item carried its own stored message hash, meaning
            ' the site guid matched and the property was set.
            If String.IsNullOrEmpty(sMessageHash) = False Then
                ' The arguments are, in order: the formatted send date, the hash, the case
                ' reference, an empty fourth value, the track reference and the body. The fallback
                ' statement omits the body.
                Dim sSql As String = GetSQLStatement("NETSPCheckExistingCases", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), sMessageHash, uiCaseReference, "", sTrackReference, sBody})
                Try
                    oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSql, 2, True)
                Catch : End Try
                ' The fallback runs both when the newer statement throws, since the exception is
                ' swallowed, and when it returns Nothing.
                If oDS Is Nothing Then
                    sSql = GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), sMessageHash, uiCaseReference, "", sTrackReference})
                    Try
                        oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSql, 2, True)
                    Catch : End Try
                End If
                If Not oDS Is Nothing Then
                    Dim bHasHash As Boolean = False
                    ' Without a Hash column, no row can match by hash, and each row falls through
                    ' to the subject and case-reference checks.
                    If oDS.Tables(0).Columns.Contains("Hash") Then bHasHash = True
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        aMatter = New LorroRix.AssignedMatter
                        aMatter.ClientCode = oRow("ClientCode").ToString
                        aMatter.ClientName = oRow("ClientName").ToString
                        aMatter.MatterCode = oRow("MatterCode").ToString
                        aMatter.MatterDescription = oRow("MatterDescription").ToString
                        ' CInt and CStr throw on DBNull values, which sends control to the outer
                        ' Catch and discards the rows already collected.
                        aMatter.ActionID = CInt(oRow("ACTIONID"))
                        aMatter.TrackReference = CInt(oRow("TrackReference"))
                        aMatter.Subject = CStr(oRow("SUBJECT"))
                        If bHasHash = True Then
                            aMatter.Hash = CType(oRow("Hash"), String)
                        Else
                            aMatter.Hash = String.Empty
                        End If

                        ' The branches are tried in order and the first one that passes adds the
                        ' row. Subjects are compared after trimming and ClearIllegalChars; the
                        ' case-reference checks use the MAPI value sCaseReference, not
                        ' uiCaseReference.
                        If bHasHash = True AndAlso String.IsNullOrEmpty(sMessageHash) = False AndAlso sMessageHash = aMatter.Hash Then
                            aMatterList.Add(aMatter)
                        ElseIf ClearIllegalChars(Trim(CheckString(aMatter.Subject))) = ClearIllegalChars(Trim(CheckString(subjectComp))) Then
                            aMatterList.Add(aMatter)
                            'name checks out, so check the case reference
                        ElseIf sCaseReference = aMatter.MatterCode Then
                            aMatterList.Add(aMatter)
                            'case reference is correct against this match
                        ElseIf sCaseReference = String.Empty Then
                            aMatterList.Add(aMatter)
                            'no case reference has been entered perhaps? 
                        ElseIf ClearIllegalChars(CheckString(aMatter.Subject)) = "(no subject)" And ClearIllegalChars(subjectComp) = "" Then
                            'exact subject as well
                            aMatterList.Add(aMatter)
                        End If
                    Next
                    ' The dataset is disposed and then set to Nothing, so the next pass's Nothing
                    ' check reflects only its own query.
                    Try
                        oDS.Dispose()
                    Catch : End Try
                End If
                Try
                    oDS = Nothing
                Catch : End Try
            End If
            ' The second pass runs when the first pass was skipped or kept nothing. It uses the
            ' computed subject-and-body hash and has no empty-case-reference branch, so rows must
            ' match by hash, subject, matter code or the "(no subject)" rule.
            If aMatterList.Count = 0 Then
                Dim sSql As String = GetSQLStatement("NETSPCheckExistingCases", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), sHash, uiCaseReference, "", sTrackReference, sBody})
                Try
                    oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSql, 2, True)
                Catch : End Try
                If oDS Is Nothing Then
                    sSql = GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), sHash, uiCaseReference, "", sTrackReference})
                    Try
                        oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSql, 2, True)
                    Catch : End Try
                End If
                If Not oDS Is Nothing Then
                    Dim bHasHash As Boolean = False
                    If oDS.Tables(0).Columns.Contains("Hash") Then bHasHash = True
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        aMatter = New LorroRix.AssignedMatter
                        aMatter.ClientCode = oRow("ClientCode").ToString
                        aMatter.ClientName = oRow("ClientName").ToString
                        aMatter.MatterCode = oRow("MatterCode").ToString
                        aMatter.MatterDescription = oRow("MatterDescription").ToString
                        aMatter.ActionID = CInt(oRow("ACTIONID"))
                        aMatter.TrackReference = CInt(oRow("TrackReference"))
                        aMatter.Subject = CStr(oRow("SUBJECT"))
                        If bHasHash = True Then
                            aMatter.Hash = CType(oRow("Hash"), String)
                        Else
                            aMatter.Hash = String.Empty
                        End If

                        ' A row matches by hash only when the Hash column exists and its value
                        ' equals the hash computed from this item's subject and body.
                        If bHasHash = True AndAlso String.IsNullOrEmpty(sHash) = False AndAlso sHash = aMatter.Hash Then
                            aMatterList.Add(aMatter)
                        ElseIf ClearIllegalChars(Trim(CheckString(aMatter.Subject))) = ClearIllegalChars(Trim(CheckString(subjectComp))) Then
                            aMatterList.Add(aMatter)
                            'name checks out, so check the case reference
                        ElseIf sCaseReference = aMatter.MatterCode Then
                            aMatterList.Add(aMatter)
                            'case reference is correct against this match
                        ElseIf ClearIllegalChars(CheckString(aMatter.Subject)) = "(no subject)" And ClearIllegalChars(subjectComp) = "" Then
                            'exact subject as well
                            aMatterList.Add(aMatter)
                        End If
                    Next
                End If
            End If
            ' Clearing oDS before the third pass matters: otherwise the "oDS Is Nothing" test
            ' below would see the previous dataset and skip the fallback statement.
            Try
                If Not oDS Is Nothing Then oDS.Dispose()
            Catch ex As Exception
            End Try
            Try
                oDS = Nothing
            Catch ex As Exception
            End Try

            ' The third pass repeats the second but sends the received time instead of the sent
            ' time. Because each pass runs only when the list is empty, the returned rows always
            ' come from a single pass.
            If aMatterList.Count = 0 Then
                Dim sSql As String = GetSQLStatement("NETSPCheckExistingCases", New String() {Format(dateReceived, "yyyyMMdd HH:mm:ss"), sHash, uiCaseReference, "", sTrackReference, sBody})
                Try
                    oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSql, 2, True)
                Catch : End Try
                If oDS Is Nothing Then
                    sSql = GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(dateReceived, "yyyyMMdd HH:mm:ss"), sHash, uiCaseReference, "", sTrackReference})
                    Try
                        oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSql, 2, True)
                    Catch : End Try
                End If
                If Not oDS Is Nothing Then
                    Dim bHasHash As Boolean = False
                    If oDS.Tables(0).Columns.Contains("Hash") Then bHasHash = True
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        aMatter = New LorroRix.AssignedMatter
                        aMatter.ClientCode = oRow("ClientCode").ToString
                        aMatter.ClientName = oRow("ClientName").ToString
                        aMatter.MatterCode = oRow("MatterCode").ToString
                        aMatter.MatterDescription = oRow("MatterDescription").ToString
                        aMatter.ActionID = CInt(oRow("ACTIONID"))
                        aMatter.TrackReference = CInt(oRow("TrackReference"))
                        aMatter.Subject = CStr(oRow("SUBJECT"))
                        If bHasHash = True Then
                            aMatter.Hash = CType(oRow("Hash"), String)
                        Else
                            aMatter.Hash = String.Empty
                        End If

                        If bHasHash = True AndAlso String.IsNullOrEmpty(sHash) = False AndAlso sHash = aMatter.Hash Then
                            aMatterList.Add(aMatter)
                        ElseIf ClearIllegalChars(Trim(CheckString(aMatter.Subject))) = ClearIllegalChars(Trim(CheckString(subjectComp))) Then
                            aMatterList.Add(aMatter)
                            'name checks out, so check the case reference
                        ElseIf sCaseReference = aMatter.MatterCode Then
                            aMatterList.Add(aMatter)
                            'case reference is correct against this match
                        ElseIf ClearIllegalChars(CheckString(aMatter.Subject)) = "(no subject)" And ClearIllegalChars(subjectComp) = "" Then
                            'exact subject as well
                            aMatterList.Add(aMatter)
                        End If
                    Next
                End If
            End If
            ' Any dataset left from the third pass is disposed here; the Finally below repeats the
            ' check for the other exit paths.
            Try
                If Not oDS Is Nothing Then oDS.Dispose()
            Catch ex As Exception
            End Try
            Try
                oDS = Nothing
            Catch : End Try

            Return aMatterList
        Catch ex As Exception
            Try
                If Not oDS Is Nothing Then oDS.Dispose()
            Catch : End Try
            ' An error is logged at Err level and an empty list is returned, so callers cannot
            ' tell a failure apart from "no existing cases".
            Debug.DebugMessage(DebugLevel.Err,
                "Error in CheckExistingCases : " & ex.Message)
            Return New List(Of LorroRix.AssignedMatter)
        Finally
            If Not oDS Is Nothing Then
                Try
                    oDS.Dispose()
                Catch : End Try
                oDS = Nothing
            End If
            ' The data object is killed after every return, including the early return for
            ' far-future dates and the error return.
            DBManager.KillKHDataObject(oKHData)
        End Try
    End Function

#End Region

#End Region
#End Region

End Class
End Namespace
