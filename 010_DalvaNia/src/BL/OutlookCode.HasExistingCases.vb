' Shared helpers on the partial OutlookCode class that check whether an Outlook mail or
' appointment is already filed against a matter, plus small file-name and time-formatting helpers.
' HasExistingCasesItemOnly reads custom MAPI string properties (site id, sent stamp, message hash,
' track reference) from the mail. Where those are missing it falls back to values computed from
' the subject, body and sent time, then queries the database first by track reference and then by
' hash near the sent time. The appointment lookup builds a key with GetAppointmentKHEntryID and
' passes it to a named SQL statement, turning each row into an AssignedMatter. Outlook COM objects
' are released in Finally blocks, and the data object is disposed after each lookup.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop
Imports System.Collections.Generic
Imports DalvaNia.BL
Imports DalvaNia.SharedClasses
Imports LorroRix
Imports System.IO

Namespace BL
Partial Friend Class OutlookCode

    ''' <summary>
    ''' Returns True when the database already holds an attachment for this mail, matched by its
    ''' track reference or by its content hash close to its sent time. A different site id, a failed
    ''' query or any exception while querying ends in False.
    ''' </summary>
    Public Shared Function HasExistingCasesItemOnly(ByRef oItem As Outlook.MailItem) As Boolean
        Dim sentStamp As String = String.Empty
        Dim hashKey As String = String.Empty
        Dim khSiteGuid As String = String.Empty
        Dim trackReference As String = String.Empty
        Dim oPA As Outlook.PropertyAccessor = Nothing
        ' Reading PropertyAccessor has its own Try, so a failure leaves oPA as Nothing and the
        ' method continues with the computed fallbacks below.
        Try
            oPA = oItem.PropertyAccessor
        Catch
        End Try
        Try
            If Not oPA Is Nothing Then
                khSiteGuid = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                If String.IsNullOrEmpty(khSiteGuid) Then khSiteGuid = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                ' A mail with no site id property is treated as belonging to the current site and
                ' is still checked. A different non-empty site id returns False at once, and the
                ' Finally block still releases oPA.
                If String.IsNullOrEmpty(khSiteGuid) Then khSiteGuid = OutlookCode.SiteGuid
                If khSiteGuid <> OutlookCode.SiteGuid Then Return False
                If khSiteGuid = OutlookCode.SiteGuid Then
                    ' Each property is read first under its X- prefixed name, then under the plain
                    ' name, and the first non-empty value is kept.
                    sentStamp = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                    If String.IsNullOrEmpty(sentStamp) Then
                        sentStamp = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                    End If

                    If String.IsNullOrEmpty(GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentBy}")) Then
                        Dim sentBy As String = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentBy}")
                    End If

                    hashKey = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                    If String.IsNullOrEmpty(hashKey) Then
                        hashKey = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                    End If
                    ' The track reference text is parsed as an Integer further down, so any value
                    ' that is not numeric ends up as 0.
                    trackReference = GetTrackReferenceString(GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}"))
                    If String.IsNullOrEmpty(trackReference) Then
                        trackReference = GetTrackReferenceString(GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}"))
                    End If

                End If
            End If
        Catch
        Finally
            ' The accessor is released explicitly so the Outlook COM reference is not held until
            ' garbage collection; a failed release is ignored.
            If oPA IsNot Nothing Then
                Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(oPA)
                Catch

                End Try
                oPA = Nothing
            End If
        End Try

        ' With no stored hash, the key is rebuilt from the subject followed by the body and passed
        ' through GetHashKey. Each part is read in its own Try, so an unreadable body still leaves
        ' the subject in the key.
        If String.IsNullOrEmpty(hashKey) Then
            hashKey = String.Empty
            Try
                hashKey &= CheckString(oItem.Subject)
            Catch

            End Try

            Try
                hashKey &= CheckString(oItem.Body)
            Catch

            End Try

            hashKey = GetHashKey(hashKey)

        End If

        If String.IsNullOrEmpty(sentStamp) Then
            Try
                ' The stamp is formatted as yyyyMMdd HH:mm:ss after GetUTCTime, and this exact
                ' text is later given to SQL CONVERT(DATETIME, ...).
                sentStamp = GetUTCTime(oItem.SentOn).ToString("yyyyMMdd HH:mm:ss")
            Catch

            End Try
        End If
        Dim nTrackReference As Integer = 0
        Try
            ' An empty or non-numeric track reference becomes 0, which skips the track reference
            ' query entirely.
            If Not Integer.TryParse(trackReference, nTrackReference) Then
                nTrackReference = 0
            End If

        Catch

        End Try

        Dim oData As GalvoNix.KHData = Nothing
        Dim oDataSet As DataSet = Nothing

        Try
            oData = GetGalvoNixObject()

            If nTrackReference <> 0 Then

                ' Because nTrackReference is an Integer, its text holds only digits and an
                ' optional sign, and it replaces the %01 marker directly.
                Dim sSQL As String = "SELECT COUNT(1) AS [TOTAL] FROM [dbo].[DiaryAttachments] [DAT] where [DAT].[TrackReference] = %01".Replace("%01", nTrackReference.ToString())

                oDataSet = oData.FillDataSetFromStatementWithoutTransaction(sSQL)

                ' Option Strict Off lets the Object value of TOTAL be compared with 0 through late
                ' binding.
                If oDataSet.Tables(0).Rows(0).Item("TOTAL") > 0 Then
                    Return True
                End If
            End If

            ' The first DataSet is disposed and cleared before the variable is reused for the hash
            ' query, so the Finally block only has the second one to handle.
            If oDataSet IsNot Nothing Then

                oDataSet.Dispose()

            End If

            oDataSet = Nothing

            If Not String.IsNullOrEmpty(hashKey) Then
                ' Single quotes are doubled so the stamp can sit inside a SQL string literal, and
                ' If(...) turns a Nothing stamp into an empty string.
                Dim sentStampSql As String = If(sentStamp, String.Empty).Replace("'", "''")
                ' The batch runs three counts in order and returns at the first non-zero one:
                ' first the hash with MessageHashXRef.Sent, then the diary Date, then the diary
                ' TxmDate, each within ±600 seconds of the stamp. For example, a stamp of 12:00:00
                ' matches times from 11:50:00 to 12:10:00. The inner joins mean an attachment only
                ' counts when its diary entry links to a matter whose client exists in contacts.
                ' Every path ends by selecting one TOTAL row.
                Dim sSQL As String = "DECLARE @TOTAL INT" & vbCrLf &
                                 vbCrLf &
                                 "SELECT @TOTAL = COUNT(1)" & vbCrLf &
                                 "  FROM [dbo].[MessageHashXRef] [H]" & vbCrLf &
                                 "       INNER JOIN [dbo].[DiaryAttachments] [DAT]" & vbCrLf &
                                 "                  INNER JOIN [dbo].[diary] [DIA]" & vbCrLf &
                                 "                             INNER JOIN [dbo].[matters] [MAT]" & vbCrLf &
                                 "                                        INNER JOIN [dbo].[contacts] [CON]" & vbCrLf &
                                 "                                                ON [CON].[code] = [MAT].[ClientCode]" & vbCrLf &
                                 "                                     ON [MAT].[code] = [DIA].[CASECODE]" & vbCrLf &
                                 "                          ON [DIA].[ACTIONID] = [DAT].[DIARYID]" & vbCrLf &
                                 "               ON [DAT].[TRACKREFERENCE] = [H].[TrackReference]" & vbCrLf &
                                 " WHERE [H].[Hash] = '" & hashKey.Replace("'", "''") & "'" & vbCrLf &
                                 "   AND [H].[Sent] >= DATEADD(SS, -600, CONVERT(DATETIME, '" & sentStampSql & "'))" & vbCrLf &
                                 "   AND [H].[Sent] <= DATEADD(SS, 600, CONVERT(DATETIME, '" & sentStampSql & "'))" & vbCrLf &
                                 vbCrLf &
                                 "IF @TOTAL > 0" & vbCrLf &
                                 "  BEGIN" & vbCrLf &
                                 "    SELECT @TOTAL AS [TOTAL]" & vbCrLf &
                                 "    RETURN" & vbCrLf &
                                 "  END" & vbCrLf &
                                 vbCrLf &
                                 "SELECT @TOTAL = COUNT(1)" & vbCrLf &
                                 "  FROM [dbo].[MessageHashXRef] [H]" & vbCrLf &
                                 "       INNER JOIN [dbo].[DiaryAttachments] [DAT]" & vbCrLf &
                                 "                  INNER JOIN [dbo].[diary] [DIA]" & vbCrLf &
                                 "                             INNER JOIN [dbo].[matters] [MAT]" & vbCrLf &
                                 "                                        INNER JOIN [dbo].[contacts] [CON]" & vbCrLf &
                                 "                                                ON [CON].[code] = [MAT].[ClientCode]" & vbCrLf &
                                 "                                     ON [MAT].[code] = [DIA].[CASECODE]" & vbCrLf &
                                 "                          ON [DIA].[ACTIONID] = [DAT].[DIARYID]" & vbCrLf &
                                 "                         AND [DIA].[Date] >= DATEADD(SS, -600, CONVERT(DATETIME, '" & sentStampSql & "'))" & vbCrLf &
                                 "                         AND [DIA].[DATE] <= DATEADD(SS, 600, CONVERT(DATETIME, '" & sentStampSql & "'))" & vbCrLf &
                                 "               ON [DAT].[TRACKREFERENCE] = [H].[TrackReference]" & vbCrLf &
                                 " WHERE [H].[Hash] = '" & hashKey.Replace("'", "''") & "'" & vbCrLf &
                                 vbCrLf &
                                 "IF @TOTAL > 0" & vbCrLf &
                                 "  BEGIN" & vbCrLf &
                                 "    SELECT @TOTAL AS [TOTAL]" & vbCrLf &
                                 "    RETURN" & vbCrLf &
                                 "  END" & vbCrLf &
                                 vbCrLf &
                                 "SELECT @TOTAL = COUNT(1)" & vbCrLf &
                                 "  FROM [dbo].[MessageHashXRef] [H]" & vbCrLf &
                                 "       INNER JOIN [dbo].[DiaryAttachments] [DAT]" & vbCrLf &
                                 "                  INNER JOIN [dbo].[diary] [DIA]" & vbCrLf &
                                 "                             INNER JOIN [dbo].[matters] [MAT]" & vbCrLf &
                                 "                                        INNER JOIN [dbo].[contacts] [CON]" & vbCrLf &
                                 "                                                ON [CON].[code] = [MAT].[ClientCode]" & vbCrLf &
                                 "                                     ON [MAT].[code] = [DIA].[CASECODE]" & vbCrLf &
                                 "                          ON [DIA].[ACTIONID] = [DAT].[DIARYID]" & vbCrLf &
                                 "                         AND [DIA].[TxmDate] >= DATEADD(SS, -600, CONVERT(DATETIME, '" & sentStampSql & "'))" & vbCrLf &
                                 "                         AND [DIA].[TxmDate] <= DATEADD(SS, 600, CONVERT(DATETIME, '" & sentStampSql & "'))" & vbCrLf &
                                 "               ON [DAT].[TRACKREFERENCE] = [H].[TrackReference]" & vbCrLf &
                                 " WHERE [H].[Hash] = '" & hashKey.Replace("'", "''") & "'" & vbCrLf &
                                 vbCrLf &
                                 "SELECT @TOTAL AS [TOTAL]"

                oDataSet = oData.FillDataSetFromStatementWithoutTransaction(sSQL)

                ' Reads the single TOTAL row that the batch always returns.
                If oDataSet.Tables(0).Rows(0).Item("TOTAL") > 0 Then
                    Return True
                End If
            End If
        Catch ex As System.Exception
        Finally
            If oDataSet IsNot Nothing Then
                Try
                    oDataSet.Dispose()
                Catch

                End Try
                oDataSet.Dispose()
            End If

            ' The data object is disposed and cleared here on every exit path, including the early
            ' Return True.
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch

                End Try
                oData = Nothing
            End If
        End Try

        ' Reached when neither query found a match or when an exception was swallowed above.
        Return False

    End Function

    ''' <summary>
    ''' Returns the trimmed KHEntryID user property of the appointment. When it is missing or empty,
    ''' the result is the creation time as fourteen yyyyMMddHHmmss digits followed by the organizer
    ''' text, so the same appointment yields the same key on every call.
    ''' </summary>
    Public Shared Function GetAppointmentKHEntryID(ByRef oItem As Outlook.AppointmentItem) As String

        GetAppointmentKHEntryID = String.Empty
        Try
            Dim oProps As Outlook.UserProperties = Nothing
            Dim oProp As Outlook.UserProperty = Nothing
            Try
                oProps = oItem.UserProperties
                If Not oProps Is Nothing Then
                    Try
                        ' Find has its own Try, so a failure leaves oProp as Nothing and leads to
                        ' the fallback key.
                        oProp = oProps.Find("KHEntryID")
                    Catch

                    End Try
                    If Not oProp Is Nothing Then
                        ' A Nothing Value throws here; the outer Catch absorbs it, the result
                        ' stays empty, and the fallback below is used.
                        GetAppointmentKHEntryID = oProp.Value.ToString.Trim
                    End If
                End If
            Catch
            Finally
                If oProp IsNot Nothing Then
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oProp)
                    Catch
                    End Try
                    oProp = Nothing
                End If

                If oProps IsNot Nothing Then
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oProps)
                    Catch
                    End Try
                    oProps = Nothing
                End If
            End Try

        Catch ex As System.Exception

        End Try

        ' The function name serves as the result variable, so this tests what the property lookup
        ' produced.
        If String.IsNullOrEmpty(GetAppointmentKHEntryID) Then

            Dim s As String = ""
            Try
                s = Format(oItem.CreationTime, "yyyyMMddHHmmss") & oItem.Organizer
                GetAppointmentKHEntryID = s
            Catch ex As System.Exception

            End Try

        End If

    End Function

    ''' <summary>
    ''' Lists the matters already linked to the appointment by running the named statement
    ''' CheckExistingCases3 with the entry key as its only argument. On any error it logs at level 2
    ''' and returns an empty list rather than a partial one. KillKHDataObject always runs in
    ''' Finally.
    ''' </summary>
    Public Shared Function ListExistingCasesForAppointment(ByRef olItem As Outlook.AppointmentItem) As List(Of AssignedMatter)
        Dim oData As GalvoNix.KHData = GetGalvoNixObject
        Try

            Dim entryid As String = ""

            entryid = GetAppointmentKHEntryID(olItem)
            Dim iAct As AssignedMatter
            Dim aReturnList As New List(Of AssignedMatter)
            Dim sSQL As String = GetSQLStatement("CheckExistingCases3", {entryid})
            Dim objData As DataSet = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
            If objData IsNot Nothing Then
                Dim hasHash As Boolean = False
                ' The Hash column is optional in the result set; when it is absent, each item gets
                ' an empty Hash.
                If objData.Tables(0).Columns.Contains("Hash") Then
                    hasHash = True
                End If
                For Each objRow As DataRow In objData.Tables(0).Rows
                    iAct = New AssignedMatter
                    iAct.ClientCode = objRow.Item("ClientCode").ToString
                    iAct.ClientName = objRow.Item("ClientName").ToString
                    iAct.MatterCode = objRow.Item("MatterCode").ToString
                    iAct.MatterDescription = objRow.Item("MatterDescription").ToString
                    ' CInt throws on a DBNull ACTIONID or TrackReference. That sends the whole
                    ' call to the Catch, so it returns an empty list.
                    iAct.ActionID = CInt(objRow.Item("ACTIONID"))
                    iAct.TrackReference = CInt(objRow.Item("TrackReference"))

                    If hasHash Then
                        iAct.Hash = CStr(objRow.Item("Hash"))
                    Else
                        iAct.Hash = String.Empty
                    End If
                    aReturnList.Add(iAct)
                Next
            End If

            Try
                ' When objData is Nothing, this call throws, and the Try absorbs it so the list is
                ' still returned.
                objData.Dispose()
            Catch

            End Try
            Return aReturnList

        Catch ex As System.Exception
            Debug.DebugMessage(2, "Error in CheckExistingCases : " + ex.Message)
            Return New List(Of AssignedMatter)
        Finally
            KillKHDataObject(oData)
        End Try

    End Function

    ''' <summary>
    ''' Removes the directory part after the last backslash, then the text from the last dot onward.
    ''' For example, C:\docs\report.final.pdf gives report.final.pdf, whose last dot is at position
    ''' 13, so the result is report.final. A name with no backslash or no dot skips that step, and
    ''' an empty string returns empty.
    ''' </summary>
    Public Shared Function GetFileName(ByVal flName As String) As String
        Dim I As Integer = 0
        Dim nPosition As Integer = 0
        Dim nCounter As Integer = Len(flName)
        For I = 1 To nCounter
            If Mid(flName, I, 1) = "\" Then
                nPosition = I
            End If

        Next I
        GetFileName = Right(flName, Len(flName) - nPosition)
        nPosition = 0
        nCounter = Len(GetFileName)
        For I = 1 To nCounter

            If Mid(GetFileName, I, 1) = "." Then
                nPosition = I
            End If

        Next I
        If nPosition <> 0 Then
            GetFileName = Left(GetFileName, nPosition - 1)
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last dot, so archive.tar.gz gives gz, and a name with no dot
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetExtension(ByVal extName As String) As String

        Dim nLength As Integer = CheckString(extName).LastIndexOf(".")

        If nLength >= 0 Then
            Return extName.Substring(nLength + 1)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Maps an extension without its dot, in any letter case, to a display label. A leading dot, an
    ''' empty value or any unlisted extension returns Other.
    ''' </summary>
    Public Shared Function GetVerboseType(extName As String) As String
        extName = CheckString(extName).ToUpper

        Select Case extName
            Case "DOC", "DOCX", "RTF"
                Return "Word Document"
            Case "JPG", "JPEG", "GIF", "PNG", "BMP", "TIF", "TIFF"
                Return "Image File"
            Case "MSG"
                Return "Outlook Message"
            Case "PDF"
                Return "Adobe PDF"
            Case "PPT", "PPTX"
                Return "PowerPoint"
            Case "WAV", "MP3", "MP4", "MKV", "AVI", "MPG", "MPEG", "WMV", "M4V", "OGG", "AC3", "FLAC"
                Return "Multimedia File"
            Case "XLS", "XLSX", "CSV"
                Return "Excel Spreadsheet"
            Case "ZIP", "ZIPX", "RAR", "7Z", "S7Z", "CAB"
                Return "WinZip (archive)"
            Case Else
                Return "Other"
        End Select


    End Function

    ''' <summary>
    ''' Parses the text with CDate and reuses the Date overload. Text that cannot be parsed returns
    ''' 1, which is the same value the Date overload gives for midnight.
    ''' </summary>
    Public Shared Function GetTime(ByVal strValue As String) As String

        Try
            GetTime = GetTime(CDate(strValue))
        Catch
            GetTime = "1"
        End Try

    End Function

    ''' <summary>
    ''' Encodes the time of day as seconds since midnight, times 100, plus 1. For example, 01:02:03
    ''' is 3723 seconds, giving 372301. The largest value, 86399 * 100 + 1 = 8639901, fits in an
    ''' Integer.
    ''' </summary>
    Public Shared Function GetTime(ByVal dtDateTime As Date) As String
        Dim nSecsDif As Integer
        nSecsDif = DateDiff(DateInterval.Second, dtDateTime.Date, dtDateTime)
        nSecsDif = 100 * nSecsDif + 1
        GetTime = nSecsDif.ToString
    End Function

End Class

End Namespace
