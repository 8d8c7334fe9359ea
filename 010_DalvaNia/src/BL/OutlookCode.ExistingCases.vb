Imports GalvoNix
Imports LorroRix
Imports System.Text
Imports KHAzureAuthentication
Imports GarlaZo
Imports DalvaNia.BL

Namespace BL
Partial Friend Class OutlookCode

    ''' <summary>
    ''' Looks up existing matters for a mail item by asking the database up to three times: by sent
    ''' time with the hash and case reference, then by received time, then by sender address. Each
    ''' row returned is kept only if it passes an ordered set of match rules. Any failure yields an
    ''' empty list, never an exception. sHash and dateSent are ByRef outputs, so the caller receives
    ''' the hash and the normalised sent time that were used.
    ''' </summary>
    Public Shared Function ListExistingCases(ByVal orItem As Object,
                                             ByVal orDecryptedItem As Object,
                                             ByVal bSentItem As Boolean,
                                             ByRef sHash As String,
                                             ByRef dateSent As Date,
                                             ByVal sTrackReference As String,
                                             ByVal sSentStamp As String,
                                             ByVal sMessageHash As String,
                                             ByVal sCaseCode As String) As List(Of AssignedMatter)

        ' Reused for the probe and for every later query, so each use must dispose it before the
        ' next fill replaces it.
        Dim ds As DataSet = Nothing

        ' This data object is used for every query below and is handed to KillKHDataObject in the
        ' outer Finally on every path past the probe.
        Dim oKHData As KHData = DBManager.GetGalvoNixObject

        ' Stays False unless the probe query returns a row whose success column equals 1. Any
        ' exception from the probe also leaves it False.
        Dim bConnectionSuccess As Boolean = False
        Dim sSenderEmailAddress As String = String.Empty

        Try
            ' Cheap round trip to the server, so an unreachable database ends the lookup early
            ' instead of failing on each later query.
            ds = oKHData.FillDataSetFromStatementWithoutTransaction("select 1 as [success]")

            If ds.Tables(0).Rows(0).Item("success") = 1 Then
                bConnectionSuccess = True
            Else
                'no server connection
            End If
        Catch

        Finally
            ' The probe DataSet is disposed and cleared here so the later queries start with ds
            ' set to Nothing.
            If Not ds Is Nothing Then
                Try
                    If Not ds Is Nothing Then
                        ds.Dispose()
                    End If
                Catch

                End Try
                ds = Nothing
            End If
        End Try

        ' The probe failed, so the data object is disposed directly here because the outer Finally
        ' that kills it is never reached.
        If bConnectionSuccess = False Then
            'now try to get rid of the connection
            Try
                oKHData.Dispose()
            Catch

            End Try
            oKHData = Nothing

            ' An empty list means "no server" to the caller, the same result as "no match".
            Return New List(Of AssignedMatter)
        Else
            'valid object
            sHash = ""
            ' Resets the ByRef outputs so a caller never sees values left over from an earlier
            ' item.
            dateSent = Date.MinValue
            ' Stays MinValue only if it is never assigned below. Every path that follows sets it
            ' to a UTC converted received time or to DateTime.Now.
            Dim receivedDate As Date = Date.MinValue

            sSenderEmailAddress = String.Empty

            'now get the sender's email address
            If Not orItem Is Nothing Then

                Try
                    ' Late bound COM access. A missing sender or an item type without one throws,
                    ' and the sender address then stays empty. orItem takes priority over
                    ' orDecryptedItem.
                    sSenderEmailAddress = orItem.sender.SMTPAddress
                Catch
                    sSenderEmailAddress = String.Empty
                End Try

            ElseIf Not orDecryptedItem Is Nothing Then

                Try
                    sSenderEmailAddress = orDecryptedItem.sender.SMTPAddress
                Catch
                    sSenderEmailAddress = String.Empty
                End Try
            End If

            Try
                ' A hash supplied by the caller is used as is. Otherwise the hash is computed from
                ' the subject of orItem followed by a body, and the decrypted item's body is
                ' preferred over orItem's.
                If Not sMessageHash = String.Empty Then
                    sHash = sMessageHash
                Else

                    If Not orItem Is Nothing Then
                        Try
                            ' A failed read only leaves that part out of the hash. With both items
                            ' Nothing, the text passed to GetHashKey is empty.
                            sHash = sHash & CheckString(orItem.Subject)
                        Catch

                        End Try
                    End If

                    Try
                        If Not orDecryptedItem Is Nothing Then
                            sHash = sHash & CheckString(orDecryptedItem.Body)
                        ElseIf Not orItem Is Nothing Then
                            sHash = sHash & CheckString(orItem.Body)
                        End If
                    Catch

                    End Try

                    ' The result is what the rows' Hash column is compared with, and it is
                    ' returned through the ByRef sHash.
                    sHash = Globals.GetHashKey(sHash)
                End If

                Dim bIsAConfidentialLink As Boolean = False

                If bIsAConfidentialLink = True Then
                    Return New List(Of AssignedMatter)
                Else

                    Dim objUserProperties As Object = Nothing
                    Dim sCaseReference As String = ""

                    If Not orItem Is Nothing Then
                        Try
                            ' SentOn is converted to UTC so it is comparable with the stored
                            ' times. If the read fails, local Date.Now is used without any UTC
                            ' conversion.
                            dateSent = orItem.SentOn
                            dateSent = Globals.GetUTCTime(dateSent)
                        Catch
                            dateSent = Date.Now
                        End Try
                    Else
                        dateSent = Date.Now
                    End If

                    Try
                        If Not orItem Is Nothing Then
                            ' Same handling for the received time, which drives the second query
                            ' pass.
                            receivedDate = orItem.ReceivedTime
                            receivedDate = Globals.GetUTCTime(receivedDate)
                        Else
                            receivedDate = DateTime.Now
                        End If
                    Catch
                        receivedDate = DateTime.Now
                    End Try

                    Try
                        ' A non-empty stamp overrides the item's sent time. Any exception in
                        ' parsing it is swallowed, and the earlier value stays.
                        If Not sSentStamp = String.Empty Then
                            ' Reads the stamp in the same layout as the yyyyMMdd HH:mm:ss format
                            ' used below. The first four characters become the year and the next
                            ' two pairs the month and day. The character at index 8 is skipped and
                            ' the rest is kept as the time, so an eight-digit date, a space and a
                            ' time become yyyy-MM-dd HH:mm:ss before the implicit conversion to
                            ' Date.
                            dateSent = sSentStamp.Substring(0, 4) & "-" & sSentStamp.Substring(4, 2) & "-" & sSentStamp.Substring(6, 2) & " " & sSentStamp.Substring(9)
                        End If
                    Catch

                    End Try

                    Dim oAssignedMatter As AssignedMatter

                    Dim sMessageSubject As String = String.Empty
                    Dim sEmailBody As String = String.Empty

                    Try

                        If Not orItem Is Nothing Then
                            ' Kept separately from the hash because the match rules compare
                            ' subjects directly.
                            sMessageSubject = CheckString(orItem.Subject)
                        Else
                            sMessageSubject = String.Empty
                        End If
                    Catch ex As Exception
                        sMessageSubject = String.Empty
                    End Try


                    Try

                        If Not orItem Is Nothing Then
                            'it is not possible to use the decrypted html body as it the message is plain html and not confidential
                            'so, make sure that the body is converted to ascii
                            sEmailBody = Globals.ConvertToAsciiSimple(CStr(orItem.Body))
                        Else
                            ' Without orItem the body parameter is sent empty, and nothing is
                            ' taken from the decrypted item.
                            sEmailBody = String.Empty
                        End If
                    Catch ex As Exception
                        sEmailBody = String.Empty
                    End Try

                    Dim oAssignedMatters As New List(Of LorroRix.AssignedMatter)

                    ' Both times must be past year 3000 to stop here. If only one is, the passes
                    ' continue.
                    If dateSent.Year > 3000 AndAlso receivedDate.Year > 3000 Then
                        Return oAssignedMatters
                    End If

                    Dim teaser As String = ""

                    ' For sent items the case reference user property is ignored, so teaser stays
                    ' empty.
                    If Not bSentItem Then

                        If Not orItem Is Nothing Then
                            Try
                                objUserProperties = orItem.UserProperties
                                ' GetRDOProp reads the CaseReference user property, and its value
                                ' becomes the teaser parameter and a match-rule input.
                                teaser = GetRDOProp(objUserProperties, "CaseReference")
                            Catch ex As Exception

                            End Try

                            If Not objUserProperties Is Nothing Then
                                Try
                                    ' Releases the COM UserProperties object at once instead of
                                    ' waiting for garbage collection.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(objUserProperties)
                                Catch

                                End Try
                            End If

                            Try
                                objUserProperties = Nothing
                            Catch

                            End Try
                        End If
                    Else
                        teaser = ""
                    End If

                    ' First pass. The parameters, in order, are the sent time, the hash, the
                    ' teaser, an empty sender, the track reference and the ASCII body.
                    Dim sProcedureSQL As String = Globals.GetSQLStatement("NETSPCheckExistingCases", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), (sHash), (teaser), "", sTrackReference, sEmailBody})

                    Try
                        ' A Nothing result from this call is treated as a failed statement and
                        ' triggers the fallback below.
                        ds = oKHData.FillDataSetFromStatementWithoutTransaction(sProcedureSQL, 10, True, True, True)
                    Catch

                    End Try

                    ' The Version1 statement takes the same parameters without the body, for
                    ' databases where the fuller statement fails.
                    If ds Is Nothing Then
                        'try without the callwithsubject
                        sProcedureSQL = Globals.GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), (sHash), (teaser), "", sTrackReference})

                        Try
                            ds = oKHData.FillDataSetFromStatementWithoutTransaction(sProcedureSQL, 10, True, True, True)
                        Catch

                        End Try
                    End If

                    Dim bHashColumnExists As Boolean

                    If Not ds Is Nothing Then
                        bHashColumnExists = False
                        ' The Hash column is optional in the result, and without it the hash rule
                        ' can never match.
                        If ds.Tables(0).Columns.Contains("Hash") Then
                            bHashColumnExists = True
                        End If
                        ' Every row becomes an AssignedMatter, but it is added to the list only if
                        ' one of the rules below accepts it.
                        For Each dr As DataRow In ds.Tables(0).Rows

                            oAssignedMatter = New AssignedMatter

                            oAssignedMatter.ClientCode = dr("ClientCode").ToString
                            oAssignedMatter.ClientName = dr("ClientName").ToString
                            oAssignedMatter.MatterCode = dr("MatterCode").ToString
                            oAssignedMatter.MatterDescription = dr("MatterDescription").ToString
                            oAssignedMatter.ActionID = dr("ACTIONID")
                            oAssignedMatter.TrackReference = dr("TrackReference")
                            oAssignedMatter.Subject = dr("SUBJECT")

                            If bHashColumnExists = True Then
                                oAssignedMatter.Hash = dr("Hash")
                            Else
                                oAssignedMatter.Hash = String.Empty
                            End If

                            ' Rules are tried in order and the first one that matches adds the
                            ' row. The order is an exact hash match, then an equal subject after
                            ' trimming and removing illegal characters, then a matching case code,
                            ' and then the two special cases below.
                            If bHashColumnExists = True AndAlso Not String.IsNullOrEmpty(sHash) AndAlso sHash = oAssignedMatter.Hash Then

                                oAssignedMatters.Add(oAssignedMatter)

                                'matter name exact match
                            ElseIf ClearIllegalChars(Trim(CheckString(oAssignedMatter.Subject))) = ClearIllegalChars(Trim(CheckString(sMessageSubject))) Then

                                oAssignedMatters.Add(oAssignedMatter)
                                ' Prioritise case code match
                            ElseIf sCaseCode = oAssignedMatter.MatterCode Then
                                oAssignedMatters.Add(oAssignedMatter)
                            ElseIf sCaseCode = String.Empty And teaser = String.Empty Then
                                oAssignedMatters.Add(oAssignedMatter)
                            ElseIf ClearIllegalChars(CheckString(oAssignedMatter.Subject)) = "(no subject)" And ClearIllegalChars(sMessageSubject) = "" Then
                                oAssignedMatters.Add(oAssignedMatter)

                            Else

                                'the rule exists but there is no match
                                'filter by teaser can result in no match
                            End If

                        Next
                    Else
                        'check for error
                        If Not ds Is Nothing Then
                            Try
                                ds.Dispose()
                            Catch

                            End Try
                        End If

                        ' Builds the error code and text from the data object's last error.
                        Dim sErrorDisplayed As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError

                        ' Error code 6 is the one that triggers the connection-lost message to the
                        ' user.
                        If oKHData.KHErrorCode = 6 Then
                            'lost connection
                            If AzureAuthentication.IsAzure Then
                                sErrorDisplayed = sErrorDisplayed & vbCrLf & vbCrLf & "Please check your Internet connection." & vbCrLf & vbCrLf & "If this error persists, please restart Outlook" & vbCrLf & "and try again."
                            End If

                            AddinModule.ShowUserInfo("Cannot connect to Evlavel", "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists.")
                        End If

                    End If

                    ' Disposed here, so the next pass fills ds again before using it.
                    Try
                        If Not ds Is Nothing Then
                            ds.Dispose()
                        End If
                    Catch ex As Exception

                    End Try

                    'if no matter returned, try the received time
                    If oAssignedMatters.Count = 0 AndAlso Not receivedDate = Date.MinValue Then
                        ' Second pass, tried only if the first accepted nothing. It repeats the
                        ' same query with the received time in place of the sent time and keeps
                        ' the hash and teaser.
                        sProcedureSQL = Globals.GetSQLStatement("NETSPCheckExistingCases", New String() {Format(receivedDate, "yyyyMMdd HH:mm:ss"), (sHash), (teaser), "", sTrackReference, sEmailBody})

                        Try
                            ds = oKHData.FillDataSetFromStatementWithoutTransaction(sProcedureSQL, 10, True, True, True)
                        Catch

                        End Try

                        If ds Is Nothing Then
                            'try without the callwithsubject
                            sProcedureSQL = Globals.GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(receivedDate, "yyyyMMdd HH:mm:ss"), (sHash), (teaser), "", sTrackReference})

                            Try
                                ds = oKHData.FillDataSetFromStatementWithoutTransaction(sProcedureSQL, 10, True, True, True)
                            Catch

                            End Try
                        End If

                        If Not ds Is Nothing Then
                            bHashColumnExists = False
                            If ds.Tables(0).Columns.Contains("Hash") Then
                                bHashColumnExists = True
                            End If
                            For Each dr As DataRow In ds.Tables(0).Rows

                                oAssignedMatter = New AssignedMatter

                                oAssignedMatter.ClientCode = dr("ClientCode").ToString
                                oAssignedMatter.ClientName = dr("ClientName").ToString
                                oAssignedMatter.MatterCode = dr("MatterCode").ToString
                                oAssignedMatter.MatterDescription = dr("MatterDescription").ToString
                                oAssignedMatter.ActionID = dr("ACTIONID")
                                oAssignedMatter.TrackReference = dr("TrackReference")
                                oAssignedMatter.Subject = dr("SUBJECT")

                                If bHashColumnExists = True Then
                                    oAssignedMatter.Hash = dr("Hash")
                                Else
                                    oAssignedMatter.Hash = String.Empty
                                End If

                                ' Same rule order as the first pass except the catch-all: with an
                                ' empty case code and teaser, a row here must still match by hash,
                                ' subject or case code.
                                If bHashColumnExists = True AndAlso Not String.IsNullOrEmpty(sHash) AndAlso sHash = oAssignedMatter.Hash Then

                                    oAssignedMatters.Add(oAssignedMatter)

                                    'matter name exact match
                                ElseIf ClearIllegalChars(Trim(CheckString(oAssignedMatter.Subject))) = ClearIllegalChars(Trim(CheckString(sMessageSubject))) Then

                                    oAssignedMatters.Add(oAssignedMatter)
                                    ' Case code match
                                ElseIf sCaseCode = oAssignedMatter.MatterCode Then
                                    oAssignedMatters.Add(oAssignedMatter)
                                ElseIf ClearIllegalChars(CheckString(oAssignedMatter.Subject)) = "(no subject)" And ClearIllegalChars(sMessageSubject) = "" Then
                                    oAssignedMatters.Add(oAssignedMatter)
                                Else

                                    'the rule exists but there is no match
                                End If

                            Next
                        Else
                            'check for error
                            If Not ds Is Nothing Then
                                Try
                                    ds.Dispose()
                                Catch

                                End Try
                            End If

                            Dim sErrorDisplayed As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError

                            ' Same connection-lost handling as in the first pass.
                            If oKHData.KHErrorCode = 6 Then
                                'lost connection
                                If AzureAuthentication.IsAzure Then
                                    sErrorDisplayed = sErrorDisplayed & vbCrLf & vbCrLf & "Please check your Internet connection." & vbCrLf & vbCrLf & "If this error persists, please restart Outlook" & vbCrLf & "and try again."
                                End If
                                AddinModule.ShowUserInfo("Cannot connect to Evlavel", "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists.")
                            End If

                        End If

                        ' Disposed before the sender-address pass refills ds.
                        Try
                            If Not ds Is Nothing Then
                                ds.Dispose()
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    'if no match found, try again using the sender's email address
                    If oAssignedMatters.Count = 0 AndAlso Not dateSent = Date.MinValue Then
                        ' Third pass, only if nothing matched yet. It sends empty hash and teaser
                        ' and the sender's SMTP address instead, so the server matches on sent
                        ' time, sender and track reference.
                        sProcedureSQL = Globals.GetSQLStatement("NETSPCheckExistingCases", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), String.Empty, String.Empty, sSenderEmailAddress, sTrackReference, sEmailBody})

                        Try
                            ds = oKHData.FillDataSetFromStatementWithoutTransaction(sProcedureSQL, 10, True, True, True)
                        Catch

                        End Try

                        If ds Is Nothing Then
                            'try without the callwithsubject
                            sProcedureSQL = Globals.GetSQLStatement("NETSPCheckExistingCasesVersion1", New String() {Format(dateSent, "yyyyMMdd HH:mm:ss"), String.Empty, String.Empty, sSenderEmailAddress, sTrackReference})

                            Try
                                ' Version1 fallback for the sender query, again without the body.
                                ds = oKHData.FillDataSetFromStatementWithoutTransaction(sProcedureSQL, 10, True, True, True)
                            Catch

                            End Try
                        End If

                        If Not ds Is Nothing Then
                            bHashColumnExists = False
                            If ds.Tables(0).Columns.Contains("Hash") Then
                                bHashColumnExists = True
                            End If
                            For Each dr As DataRow In ds.Tables(0).Rows

                                oAssignedMatter = New AssignedMatter

                                oAssignedMatter.ClientCode = dr("ClientCode").ToString
                                oAssignedMatter.ClientName = dr("ClientName").ToString
                                oAssignedMatter.MatterCode = dr("MatterCode").ToString
                                oAssignedMatter.MatterDescription = dr("MatterDescription").ToString
                                oAssignedMatter.ActionID = dr("ACTIONID")
                                oAssignedMatter.TrackReference = dr("TrackReference")
                                oAssignedMatter.Subject = dr("SUBJECT")

                                If bHashColumnExists = True Then
                                    oAssignedMatter.Hash = dr("Hash")
                                Else
                                    oAssignedMatter.Hash = String.Empty
                                End If

                                ' The local sHash is still the computed hash, so the hash rule can
                                ' still accept rows even though the query was sent without it.
                                If bHashColumnExists = True AndAlso Not String.IsNullOrEmpty(sHash) AndAlso sHash = oAssignedMatter.Hash Then

                                    oAssignedMatters.Add(oAssignedMatter)

                                    'matter name exact match
                                ElseIf ClearIllegalChars(Trim(CheckString(oAssignedMatter.Subject))) = ClearIllegalChars(Trim(CheckString(sMessageSubject))) Then

                                    oAssignedMatters.Add(oAssignedMatter)
                                    ' Case code match
                                ElseIf sCaseCode = oAssignedMatter.MatterCode Then
                                    oAssignedMatters.Add(oAssignedMatter)
                                ElseIf ClearIllegalChars(CheckString(oAssignedMatter.Subject)) = "(no subject)" And ClearIllegalChars(sMessageSubject) = "" Then
                                    oAssignedMatters.Add(oAssignedMatter)
                                Else

                                    'the rule exists but there is no match
                                End If

                            Next
                        Else
                            'check for error
                            If Not ds Is Nothing Then
                                Try
                                    ds.Dispose()
                                Catch

                                End Try
                            End If

                            Dim sErrorDisplayed As String = oKHData.KHErrorCode.ToString & " - " & oKHData.KHError

                            ' Error code 6 again shows the connection-lost message.
                            If oKHData.KHErrorCode = 6 Then
                                'lost connection
                                If AzureAuthentication.IsAzure Then
                                    sErrorDisplayed = sErrorDisplayed & vbCrLf & vbCrLf & "Please check your Internet connection." & vbCrLf & vbCrLf & "If this error persists, please restart Outlook" & vbCrLf & "and try again."
                                End If
                                AddinModule.ShowUserInfo("Cannot connect to Evlavel", "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists.")
                            End If

                        End If

                        Try
                            If Not ds Is Nothing Then
                                ds.Dispose()
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    ' May be empty if all three passes matched nothing or every query failed.
                    Return oAssignedMatters
                End If

            Catch ex As Exception

                ' Any exception in the lookup, including one from reading a row's columns, ends
                ' here.
                Try
                    If Not ds Is Nothing Then
                        ds.Dispose()
                    End If
                Catch

                End Try

                ' The failure is logged at level 2 and the caller just gets an empty list.
                DalvaNia.BL.Debug.DebugMessage(2, "Error in CheckExistingCases : " & ex.Message)
                Return New List(Of AssignedMatter)
            Finally

                If Not ds Is Nothing Then
                    Try
                        If Not ds Is Nothing Then
                            ds.Dispose()
                        End If
                    Catch

                    End Try
                    ds = Nothing
                End If

                ' Runs after every Return inside the Try as well, so the data object from
                ' GetGalvoNixObject is always released once the probe succeeded.
                DBManager.KillKHDataObject(oKHData)
            End Try
        End If
    End Function

End Class
End Namespace
