' Gives process-wide shared access to two database-backed key/value stores: per-handler user
' settings and global configuration settings. Each store is cached in a shared dictionary that the
' first read loads through KHData. Writers send their change to the database and then either patch
' the cache or set it to Nothing, so the next read reloads it. Configuration values longer than
' 100 characters are written as numbered 100-character chunks plus a COUNT row, and the loader
' joins them back under the base key. Database and parse failures are swallowed, so getters return
' defaults. The class also derives abbreviations from the fee-earner label, normalises phone
' numbers and relays handled-error events.
Imports GalvoNix
Imports System.Data.OleDb
Imports System.Text.RegularExpressions

Public Class SharedProc

    ''' <summary>
    ''' Cached label strings, each filled on its first read. An empty value means it has not been
    ''' worked out yet, because the getters test with IsNullOrEmpty.
    ''' </summary>
    Private Shared msFeeEarnerLabel As String
    Private Shared msFSlashELabel As String
    Private Shared msFELabel As String

    ''' <summary>
    ''' Cache for the handler code that CurrentHandlerCode resolves. An empty value sends the next
    ''' read back to the GetCurrentHandler event.
    ''' </summary>
    Private Shared msCurrentHandlerCode As String
    ''' <summary>
    ''' Raised with the cache field passed ByRef, so a subscriber supplies the handler code by
    ''' assigning to the argument.
    ''' </summary>
    Public Shared Event GetCurrentHandler(ByRef sHandlerCode As Object)

    Private Shared ReadOnly Property CurrentHandlerCode() As Object
        Get
            ' The lookup runs only while the cache is empty. The field is reset to an empty string
            ' before raising, so a handler that leaves the argument alone still hits the fallback
            ' below.
            If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                msCurrentHandlerCode = String.Empty
                RaiseEvent GetCurrentHandler(msCurrentHandlerCode)
                If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                    ' If no subscriber provided a code, "ADM" is cached and reused by every later
                    ' read.
                    msCurrentHandlerCode = "ADM"
                End If
            End If
            Return msCurrentHandlerCode
        End Get
    End Property

    ' get a user setting, e.g. for subject line and more.
    Private Shared mcolUserSettings As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Same lookup with an empty default, so an unknown key yields an empty string.
    ''' </summary>
    Public Shared Function GetUserSetting(ByVal sKey As String) As Object
        Return GetUserSetting(sKey, String.Empty)
    End Function

    ''' <summary>
    ''' The first call loads every UserSettings row for the current handler into mcolUserSettings,
    ''' and later calls read only the dictionary. SetUserSetting clears the dictionary so the next
    ''' call reloads it. If the load fails, the dictionary stays Nothing and the load is tried again
    ''' on the following call.
    ''' </summary>
    Public Shared Function GetUserSetting(ByVal sKey As String, ByVal sDefault As String) As Object
        If mcolUserSettings Is Nothing Then
            mcolUserSettings = New Dictionary(Of String, String)
            Dim oData As KHData = Nothing
            Dim oDS As DataSet = Nothing
            Dim sHandlerCode As String = String.Empty
            Try
                Dim sSQL As String = "SET NOCOUNT ON" & vbNewLine & vbNewLine &
                                     "SELECT [SET].[Key]," & vbNewLine &
                                     "       [SET].[Value]" & vbNewLine &
                                     "  FROM [dbo].[UserSettings] [SET]" & vbNewLine &
                                     " WHERE [SET].[Handler] = %01"
                oData = New GalvoNix.KHData

                ' The handler comes from the KHData instance, not from this class's
                ' CurrentHandlerCode property. When it is empty, the SQL calls the database
                ' function for the logged-on handler instead of using a literal.
                sHandlerCode = oData.CurrentHandlerCode
                If String.IsNullOrEmpty(sHandlerCode) Then
                    sHandlerCode = "[dbo].[ky_NETFNGetLoggedOnHandler]()"
                Else
                    ' Embedded quotes are doubled, so a handler code such as O'B becomes the
                    ' literal 'O''B' inside the statement.
                    sHandlerCode = "'" & sHandlerCode.Replace("'", "''") & "'"
                End If
                ' The placeholder is replaced with either the quoted literal or the function call.
                ' The WHERE clause therefore compares Handler with whichever one was chosen.
                sSQL = sSQL.Replace("%01", sHandlerCode)

                oDS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)

                If oDS IsNot Nothing Then
                    For Each dRow As DataRow In oDS.Tables(0).Rows
                        ' If a key appears more than once in the result, the later row overwrites
                        ' the earlier one instead of raising from Add.
                        If mcolUserSettings.ContainsKey(CStr(dRow("Key"))) Then
                            mcolUserSettings(CStr(dRow("Key"))) = CStr(dRow("Value"))
                        Else
                            mcolUserSettings.Add(CStr(dRow("Key")), CStr(dRow("Value")))
                        End If
                    Next dRow
                Else
                    ' A null dataset counts as a failed load. The cache stays Nothing so the next
                    ' call queries again.
                    mcolUserSettings = Nothing
                End If
            Catch
                ' Any exception, including a bad cast on a NULL Key or Value, drops the partly
                ' filled dictionary so it is not kept as the cache.
                mcolUserSettings = Nothing
            Finally
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If
                If oData IsNot Nothing Then
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing
                End If
            End Try
        End If

        Try
            ' A value stored for the handler always takes precedence over the SubjectLine fallback
            ' and the default below.
            If mcolUserSettings IsNot Nothing AndAlso mcolUserSettings.ContainsKey(sKey) Then
                Return mcolUserSettings(sKey)
            End If
        Catch
        End Try
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Bespoke setting to retrieve a subject line, should this be provided

        Try
            ' For the SubjectLine key only, the site-wide configuration setting Site_SubjectLine
            ' is tried next. Its value is used only when it differs from sDefault.
            Dim sSubjectLine = sDefault
            If sKey = "SubjectLine" Then
                sSubjectLine = GetConfigurationSetting("Site_SubjectLine", sDefault)
                If sSubjectLine <> sDefault Then
                    ' A found subject line is cached under SubjectLine, so later calls return it
                    ' from the dictionary. If that key were already present, Add would throw, and
                    ' the empty Catch would swallow it before the Return, so the value would not
                    ' be returned here.
                    If mcolUserSettings IsNot Nothing Then mcolUserSettings.Add(sKey, sSubjectLine)
                    Return sSubjectLine
                End If
            End If

        Catch ex As Exception

        End Try

        Try
            ' A Nothing default is normalised to an empty string, so callers never get Nothing
            ' back.
            If String.IsNullOrEmpty(sDefault) Then Return String.Empty
        Catch
            Return String.Empty
        End Try

        Return sDefault

    End Function

    ''' <summary>
    ''' Upserts one key/value row for the current handler. It checks for an existing row first: if
    ''' one exists it updates it, otherwise it inserts a new one. Any exception is swallowed, and on
    ''' success the user-settings cache is cleared.
    ''' </summary>
    Public Shared Sub SetUserSetting(ByVal sKey As String, ByVal sValue As String)
        Dim sHandlerCode As String = String.Empty

        Dim sSQL As String = ("DECLARE @KEY NVARCHAR(100)" & vbNewLine &
                              "DECLARE @VALUE NVARCHAR(MAX)" & vbNewLine &
                              "DECLARE @HANDLER VARCHAR(10)" & vbNewLine & vbNewLine &
                              "SET @KEY = N'%01'" & vbNewLine &
                              "SET @VALUE = N'%02'" & vbNewLine &
                              "SET @HANDLER = %03" & vbNewLine & vbNewLine &
                              "IF EXISTS" & vbNewLine &
                              "  (SELECT TOP 1 1" & vbNewLine &
                              "     FROM [dbo].[UserSettings] [SET]" & vbNewLine &
                              "    WHERE [SET].[Handler] = @HANDLER" & vbNewLine &
                              "      AND [SET].[Key] = @KEY)" & vbNewLine &
                              "  BEGIN" & vbNewLine &
                              "    UPDATE [SET]" & vbNewLine &
                              "       SET [SET].[Value] = RTRIM(ISNULL(@VALUE, N''))" & vbNewLine &
                              "      FROM [dbo].[UserSettings] [SET]" & vbNewLine &
                              "     WHERE [SET].[Handler] = @HANDLER" & vbNewLine &
                              "       AND [SET].[Key] = @KEY" & vbNewLine &
                              "  END" & vbNewLine &
                              "ELSE" & vbNewLine &
                              "  BEGIN" & vbNewLine &
                              "    INSERT" & vbNewLine &
                              "      INTO [dbo].[UserSettings]" & vbNewLine &
                              "          ([Handler]," & vbNewLine &
                              "           [Key]," & vbNewLine &
                              "           [Value])" & vbNewLine &
                              "    VALUES(@HANDLER," & vbNewLine &
                              "           @KEY," & vbNewLine &
                              "           @VALUE)" & vbNewLine &
                              "  END")
        ' Quotes are doubled because both values are spliced into the N'...' literals of the
        ' template, not passed as parameters.
        Dim sKeySQL As String = sKey.Replace("'", "''")
        Dim sValueSQL As String = sValue.Replace("'", "''")

        Dim oData As KHData = Nothing
        Try
            oData = New KHData
            sHandlerCode = oData.CurrentHandlerCode
            If String.IsNullOrEmpty(sHandlerCode) Then
                sHandlerCode = "[dbo].[ky_NETFNGetLoggedOnHandler]()"
            Else
                sHandlerCode = "'" & sHandlerCode.Replace("'", "''") & "'"
            End If
            ' All three placeholders are replaced in a single regex pass. A key containing the
            ' text %02 is therefore inserted literally and not substituted again, as it would be
            ' with chained Replace calls. A null handler is turned into the function call, in the
            ' same way as GetUserSetting.
            sSQL = Regex.Replace(sSQL, "%0[123]", Function(m) If(m.Value = "%01", sKeySQL, If(m.Value = "%02", sValueSQL, sHandlerCode)))

            oData.ExecuteStatement(sSQL, True)
            ' The cache is cleared only after the statement has run, so the next GetUserSetting
            ' reloads and sees the new value.
            mcolUserSettings = Nothing
        Catch
        Finally
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The value is read once from the FeeEarnerLabel configuration setting and falls back to "Fee
    ''' Earner" when that is empty or the read throws. The setter ignores empty values, and it
    ''' updates both the cache and the stored setting.
    ''' </summary>
    Public Shared Property FeeEarnerLabel() As String
        Get

            If Not String.IsNullOrEmpty(msFeeEarnerLabel) Then Return msFeeEarnerLabel

            Dim sLabel As String = String.Empty
            Try
                sLabel = GetConfigurationSetting("FeeEarnerLabel")
            Catch warning As Exception
            End Try

            If String.IsNullOrEmpty(sLabel) Then
                msFeeEarnerLabel = "Fee Earner"
            Else
                msFeeEarnerLabel = sLabel
            End If

            Return msFeeEarnerLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msFeeEarnerLabel = value
                ' The derived labels in msFELabel and msFSlashELabel are not cleared here, so they
                ' keep any value already worked out from the old label.
                SetConfigurationSetting("FeeEarnerLabel", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Two-letter abbreviation of the fee-earner label. With a space, it takes the first letter
    ''' plus the first letter after the first space, both upper-cased: "Fee Earner" gives "FE".
    ''' Without a space it takes the first two characters: "Solicitor" gives "So". A trimmed label
    ''' shorter than 2 characters is used whole.
    ''' </summary>
    Public Shared ReadOnly Property FELabel() As String
        Get
            If Not String.IsNullOrEmpty(msFELabel) Then Return msFELabel

            Dim sLabel As String = String.Empty

            Try
                ' Reading FeeEarnerLabel also fills msFeeEarnerLabel, which the branches below
                ' take their substrings from.
                sLabel = FeeEarnerLabel.Trim
            Catch exErrorFELabel As Exception
            End Try

            If sLabel.Length < 2 Then
                msFELabel = msFeeEarnerLabel
            ElseIf sLabel.IndexOf(" ") < 0 Then
                msFELabel = msFeeEarnerLabel.Substring(0, 2)
            Else
                msFELabel = msFeeEarnerLabel.Substring(0, 1).ToUpper &
                            msFeeEarnerLabel.Substring(msFeeEarnerLabel.IndexOf(" ") + 1, 1).ToUpper
            End If
            Return msFELabel
        End Get
    End Property

    ''' <summary>
    ''' Abbreviation in the form letter/letter. With a space, it upper-cases the first letter and
    ''' lower-cases the letter after the first space: "Fee Earner" gives "F/e". Without a space it
    ''' takes the first three characters: "Solicitor" gives "Sol". A trimmed label shorter than 3
    ''' characters is used whole.
    ''' </summary>
    Public Shared ReadOnly Property FSlashELabel() As String
        Get
            If Not String.IsNullOrEmpty(msFSlashELabel) Then Return msFSlashELabel

            Dim sLabel As String = String.Empty

            Try
                sLabel = FeeEarnerLabel.Trim
            Catch warning As Exception
            End Try

            If sLabel.Length < 3 Then
                msFSlashELabel = msFeeEarnerLabel
            ElseIf sLabel.IndexOf(" ") < 0 Then
                msFSlashELabel = msFeeEarnerLabel.Substring(0, 3)
            Else
                msFSlashELabel = msFeeEarnerLabel.Substring(0, 1).ToUpper & "/" &
                                 msFeeEarnerLabel.Substring(msFeeEarnerLabel.IndexOf(" ") + 1, 1).ToLower
            End If
            Return msFSlashELabel
        End Get
    End Property

    ' get the setting without encryption
    Public Shared Function GetConfigurationSetting(ByVal sName As String) As String
        ' Plain lookup: unknown keys return an empty string and no decryption is done.
        Return GetConfigurationSetting(sName, String.Empty, False)
    End Function

    ' get the setting with default, without encryption
    Public Shared Function GetConfigurationSetting(ByVal sName As String, ByVal sDefaultValue As String) As String
        ' Lookup with a caller-supplied fallback, again without decryption.
        Return GetConfigurationSetting(sName, sDefaultValue, False)
    End Function

    ' Get the correct setting with boolean option to encrypt.  Stripped back version 
    Public Shared Function GetConfigurationSetting(ByVal sName As String, ByVal sDefaultValue As String, ByVal bWithEncryption As Boolean) As String
        ' A Nothing default becomes an empty string, so every failure path below returns a
        ' non-null string.
        If String.IsNullOrEmpty(sDefaultValue) Then sDefaultValue = String.Empty

        ' if the default setting has not yet been populated then do so, 2 datasets;
        Dim oData As KHData = Nothing
        Dim oDT As DataTable = Nothing
        Dim oDS As DataSet = Nothing
        ' The first call loads the whole Settings table through spGetSettings into mcolSettings.
        ' Any failure leaves the cache as Nothing and returns the default, and the next call tries
        ' the load again.
        If mcolSettings Is Nothing Then
            Try ' now add all the default settings from the table
                oData = New KHData
                If oData IsNot Nothing Then
                    oDS = oData.FillDataSetWithoutTransaction("[dbo].[spGetSettings]", False, True)
                    If oDS IsNot Nothing Then
                        oDT = oDS.Tables(0)
                    Else
                        mcolSettings = Nothing
                        Return sDefaultValue
                    End If

                    mcolSettings = New Dictionary(Of String, String)
                    Dim sKey As String, sValue As String
                    Dim colCountList As New List(Of String)

                    If oDT IsNot Nothing Then
                        For Each dRow As DataRow In oDT.Rows
                            If IsDBNull(dRow("KeyName")) Then
                                sKey = ""
                            Else
                                sKey = CStr(dRow("KeyName"))
                            End If
                            ' Keys ending in COUNT are noted by their base name for reassembly
                            ' later. For example, SigCOUNT records the base Sig.
                            If sKey.LastIndexOf("COUNT") > -1 AndAlso sKey.LastIndexOf("COUNT") = sKey.Length - 5 Then colCountList.Add(sKey.Substring(0, sKey.Length - 5))
                            If IsDBNull(dRow("KeyValue")) Then
                                sValue = ""
                            Else
                                sValue = CStr(dRow("KeyValue"))
                            End If
                            ' Rows with a NULL or empty KeyName are skipped. A duplicate key makes
                            ' Add throw, and the outer Catch then discards the whole cache.
                            If Not String.IsNullOrEmpty(sKey) Then mcolSettings.Add(sKey, sValue)
                        Next dRow
                    Else
                        mcolSettings = Nothing
                        Return sDefaultValue
                    End If

                    ' Each chunked value is rebuilt by joining base0 up to base(count-1) in order.
                    ' For example, SigCOUNT=3 joins Sig0, Sig1 and Sig2 into Sig. If a chunk key
                    ' is missing, the lookup throws and the outer Catch abandons the load.
                    For Each sBaseKey In colCountList
                        Dim sCountValue As String = mcolSettings(sBaseKey & "COUNT")
                        Dim iCount As Integer = 0
                        Dim jCount As Integer = 0
                        Dim sJoinedValue As String = String.Empty

                        Try
                            ' A count that cannot be converted leaves iCount at 0. The base key
                            ' then gets an empty joined value, unless a row for the base key
                            ' already exists.
                            iCount = CInt(sCountValue)
                        Catch
                        End Try

                        While jCount < iCount
                            sJoinedValue += mcolSettings(sBaseKey & jCount.ToString)
                            jCount += 1
                        End While
                        ' A stored base key comes from a later short write, so it wins over
                        ' chunks left from an earlier long value.
                        If Not mcolSettings.ContainsKey(sBaseKey) Then
                            mcolSettings.Add(sBaseKey, sJoinedValue)
                        End If
                    Next sBaseKey
                Else
                    mcolSettings = Nothing
                    Return sDefaultValue
                End If
            Catch
                ' Setting the cache to Nothing here means a half-built dictionary is never served
                ' to later callers.
                mcolSettings = Nothing
                Return sDefaultValue
            Finally
                If oDT IsNot Nothing Then
                    Try
                        oDT.Dispose()
                    Catch
                    End Try
                    oDT = Nothing
                End If
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If

                If oData IsNot Nothing Then
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing
                End If
            End Try
        End If

        ' finally return the requested setting
        If mcolSettings Is Nothing Then
            Return sDefaultValue
        Else
            If mcolSettings.ContainsKey(sName) Then
                ' A key that exists with an empty value returns an empty string, not the default,
                ' and is never passed to Decrypt.
                If String.IsNullOrEmpty(mcolSettings.Item(sName)) Then
                    Return String.Empty
                ElseIf bWithEncryption Then
                    ' Decryption happens only on read. The cache holds the stored, encrypted form
                    ' written by SetConfigurationSetting.
                    Return Encryption.Decrypt(mcolSettings.Item(sName))
                Else
                    Return mcolSettings.Item(sName)
                End If
            Else
                ' A missing key is the only case where a loaded cache gives back the caller's
                ' default.
                Return sDefaultValue
            End If
        End If
    End Function

    ' Add the ability to store settings in the database under the SAM
    Public Shared Function GetConfigurationSetting(ByVal sSAMSection As String,
                                                   ByVal sName As String,
                                                   ByVal sDefaultValue As String,
                                                   ByVal bWithEncryption As Boolean) As String

        ' Looks up a value by section and name. It first checks the Settings table under the key
        ' Section_Name. If nothing is found there, it asks KHData.GetSAMValue, and then writes the
        ' result back under Section_Name.
        Dim sReturnValue As String = String.Empty
        Dim sSAMKeyName As String = String.Empty

        ' If it is already stored under the full SAM name then fetch it.
        Try
            ' The composed key matches the one used by the sectioned SetConfigurationSetting. For
            ' example, section Mail and name Host give Mail_Host.
            sSAMKeyName = sSAMSection & "_" & sName

            sReturnValue = GetConfigurationSetting(sSAMKeyName, String.Empty, bWithEncryption)
            ' Only a non-empty cached value short-circuits. An empty stored value falls through
            ' and triggers the GetSAMValue lookup.
            If Not String.IsNullOrEmpty(sReturnValue) Then Return sReturnValue
        Catch
        End Try

        ' Get the SAM value
        Dim oData As KHData = Nothing
        Try
            oData = New KHData
            ' An empty result or an exception from this call leads to sDefaultValue. A non-empty
            ' result is decrypted when bWithEncryption is True.
            sReturnValue = oData.GetSAMValue(sSAMSection, sName)

            If String.IsNullOrEmpty(sReturnValue) Then
                sReturnValue = sDefaultValue
            Else
                If bWithEncryption Then sReturnValue = Encryption.Decrypt(sReturnValue)
            End If
        Catch
            sReturnValue = sDefaultValue
        Finally
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
            End If
        End Try

        If String.IsNullOrEmpty(sReturnValue) Then sReturnValue = sDefaultValue
        ' The result, including a default, is written back under Section_Name, so the next call is
        ' answered from the Settings cache. bWithEncryption makes the write encrypt the plain text
        ' again before storing it.
        SetConfigurationSetting(sSAMKeyName, sReturnValue, bWithEncryption)

        Return sReturnValue
    End Function


    ' Expose a public method so that for main occasions where you are only storing very small 
    ' simple values then why not just use the settings table.
    Public Shared Sub SetConfigurationSetting(ByVal sKeyName As String, ByVal sKeyValue As String)
        ' Unencrypted write through the main overload.
        SetConfigurationSetting(sKeyName, sKeyValue, False)
    End Sub

    ''' <summary>
    ''' Values of up to 100 characters, measured after encryption, are written as one row through
    ''' ky_NETSetSettings. Longer values are split into chunks after the old chunks are deleted. The
    ''' cache is then patched, or reloaded after a chunked write. Exceptions are swallowed.
    ''' </summary>
    Public Shared Sub SetConfigurationSetting(ByVal sKeyName As String, ByVal sKeyValue As String, ByVal bWithEncryption As Boolean)
        Dim bLongSetting As Boolean = False

        If mcolSettings Is Nothing Then
            ' The cache is primed first. If it cannot be loaded, the check below leaves without
            ' writing anything.
            GetConfigurationSetting(sKeyName)
        End If

        If String.IsNullOrEmpty(sKeyValue) Then
            sKeyValue = String.Empty
        Else
            ' Encryption comes before the length test, so the 100-character limit applies to the
            ' encrypted text.
            If bWithEncryption Then sKeyValue = Encryption.Encrypt(sKeyValue)
        End If

        If mcolSettings Is Nothing Then
            Exit Sub
        ElseIf sKeyValue.Length > 100 Then
            bLongSetting = True
        End If

        Dim oData As KHData = Nothing

        Try
            oData = New KHData
            If oData IsNot Nothing Then
                ' Add a single setting
                If Not bLongSetting Then
                    Dim oPrmArray() As OleDbParameter = Nothing
                    Dim param1 As New OleDbParameter("@KeyName", OleDbType.VarChar, 50)
                    param1.Value = sKeyName
                    Dim param2 As New OleDbParameter("@KeyValue", OleDbType.VarChar, 100)
                    param2.Value = sKeyValue
                    oPrmArray = {param1, param2}
                    oData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", oPrmArray, True)
                Else
                    ' If first time as part of a series of settings to store it then 
                    ' empty out all settings related to the settings before saving.
                    mcolSettings = Nothing

                    ' The delete removes the base key, base followed by any numeric suffix, and
                    ' baseCOUNT. For key Sig it removes Sig, Sig0, Sig12 and SigCOUNT but keeps
                    ' Signature, because ISNUMERIC('nature') is 0. Removing old rows stops stale
                    ' chunks from a longer earlier value being joined in.
                    Dim sSQL As String = "DECLARE @KeyName VARCHAR(45)" & vbNewLine & vbNewLine &
                                         "SET @KeyName = '" & sKeyName.Replace("'", "''") & "'" & vbNewLine & vbNewLine &
                                         "DELETE [SET]" & vbNewLine &
                                         "  FROM [dbo].[Settings] [SET]" & vbNewLine &
                                         " WHERE CASE WHEN [SET].[KeyName] NOT LIKE @KeyName + '%'" & vbNewLine &
                                         "                 THEN 0" & vbNewLine &
                                         "            WHEN [SET].[KeyName] = @KeyName" & vbNewLine &
                                         "                 THEN 1" & vbNewLine &
                                         "            WHEN ISNUMERIC(SUBSTRING([SET].[KeyName], LEN(@KeyName) + 1, LEN([SET].[KeyName]) - LEN(@KeyName))) = 1" & vbNewLine &
                                         "                 THEN 1" & vbNewLine &
                                         "            WHEN SUBSTRING([SET].[KeyName], LEN(@KeyName) + 1, LEN([SET].[KeyName]) - LEN(@KeyName)) = 'COUNT'" & vbNewLine &
                                         "                 THEN 1" & vbNewLine &
                                         "            ELSE 0 END = 1"
                    oData.ExecuteStatement(sSQL, True)

                    Dim oPrmArray() As OleDbParameter = Nothing
                    Dim param1 As OleDbParameter, param2 As OleDbParameter
                    Dim iChunkCount As Integer = 0
                    Dim sActualKey As String, sActualValue As String
                    ' Values are split into 100-character pieces with suffixes counting up from 0.
                    ' For example, 250 characters become Sig0 (100), Sig1 (100) and Sig2 (50),
                    ' then SigCOUNT is written with the value 3.
                    While Not String.IsNullOrEmpty(sKeyValue)
                        sActualKey = sKeyName & iChunkCount.ToString
                        If sKeyValue.Length > 100 Then
                            sActualValue = sKeyValue.Substring(0, 100)
                        Else
                            sActualValue = sKeyValue
                        End If

                        param1 = New OleDbParameter("@KeyName", OleDbType.VarChar, 50)
                        param1.Value = sActualKey
                        param2 = New OleDbParameter("@KeyValue", OleDbType.VarChar, 100)
                        param2.Value = sActualValue
                        oPrmArray = {param1, param2}
                        oData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", oPrmArray, True)

                        If sKeyValue.Length > 100 Then
                            sKeyValue = sKeyValue.Substring(100)
                        Else
                            sKeyValue = String.Empty
                        End If
                        iChunkCount += 1
                    End While
                    ' Add count setting as well
                    sActualKey = sKeyName & "COUNT"
                    sActualValue = iChunkCount.ToString

                    param1 = New OleDbParameter("@KeyName", OleDbType.VarChar, 50)
                    param1.Value = sActualKey
                    param2 = New OleDbParameter("@KeyValue", OleDbType.VarChar, 100)
                    param2.Value = sActualValue
                    oPrmArray = {param1, param2}
                    oData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", oPrmArray, True)

                End If
            End If

            ' A short write patches the cache in place. After a chunked write the cache is
            ' Nothing, and sKeyValue has been used up to an empty string, so the cache is reloaded
            ' from the database instead. The reload joins the chunks.
            If mcolSettings IsNot Nothing AndAlso mcolSettings.ContainsKey(sKeyName) Then
                mcolSettings.Item(sKeyName) = sKeyValue
            Else
                ' if we haven't pre-loaded settings, then attempt to do so.
                If mcolSettings Is Nothing Then
                    GetConfigurationSetting(sKeyName)
                Else
                    mcolSettings.Add(sKeyName, sKeyValue)
                End If
            End If

        Catch
        Finally
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
            End If
        End Try
    End Sub

    ' Set the configuration setting where the section is denoted and passed in
    Public Shared Sub SetConfigurationSetting(ByVal sSAMSection As String,
                                              ByVal sKeyName As String,
                                              ByVal sKeyValue As String,
                                              ByVal bWithEncryption As Boolean)

        ' Same write path as the two-part-key overload, but the key is first prefixed with the
        ' section.
        Dim bLongSetting As Boolean = False
        ' The key is composed as Section_Name, matching the name the sectioned
        ' GetConfigurationSetting reads.
        sKeyName = sSAMSection & "_" & sKeyName

        ' The cache is primed in the same way, and the method exits without writing if the load
        ' fails.
        If mcolSettings Is Nothing Then GetConfigurationSetting(sKeyName)

        If String.IsNullOrEmpty(sKeyValue) Then
            sKeyValue = String.Empty
        Else
            ' The 100-character chunk limit is checked against this encrypted form.
            If bWithEncryption Then sKeyValue = Encryption.Encrypt(sKeyValue)
        End If

        If mcolSettings Is Nothing Then
            Exit Sub
        ElseIf sKeyValue.Length > 100 Then
            bLongSetting = True
        End If

        Dim oData As KHData = Nothing

        Try
            oData = New KHData
            If oData IsNot Nothing Then
                ' Add a single setting
                If Not bLongSetting Then
                    Dim oPrmArray() As OleDbParameter = Nothing
                    Dim param1 As New OleDbParameter("@KeyName", OleDbType.VarChar, 50)
                    param1.Value = sKeyName
                    Dim param2 As New OleDbParameter("@KeyValue", OleDbType.VarChar, 100)
                    param2.Value = sKeyValue
                    oPrmArray = {param1, param2}
                    oData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", oPrmArray, True)
                Else
                    ' If first time as part of a series of settings to store it then
                    ' empty out all settings related to the settings before saving
                    mcolSettings = Nothing

                    ' The same delete of the base key, numeric-suffixed chunks and COUNT row,
                    ' applied to the prefixed key.
                    Dim sSQL As String = "DECLARE @KeyName VARCHAR(45)" & vbNewLine & vbNewLine &
                                         "SET @KeyName = '" & sKeyName.Replace("'", "''") & "'" & vbNewLine & vbNewLine &
                                         "DELETE [SET]" & vbNewLine &
                                         "  FROM [dbo].[Settings] [SET]" & vbNewLine &
                                         " WHERE CASE WHEN [SET].[KeyName] NOT LIKE @KeyName + '%'" & vbNewLine &
                                         "                 THEN 0" & vbNewLine &
                                         "            WHEN [SET].[KeyName] = @KeyName" & vbNewLine &
                                         "                 THEN 1" & vbNewLine &
                                         "            WHEN ISNUMERIC(SUBSTRING([SET].[KeyName], LEN(@KeyName) + 1, LEN([SET].[KeyName]) - LEN(@KeyName))) = 1" & vbNewLine &
                                         "                 THEN 1" & vbNewLine &
                                         "            WHEN SUBSTRING([SET].[KeyName], LEN(@KeyName) + 1, LEN([SET].[KeyName]) - LEN(@KeyName)) = 'COUNT'" & vbNewLine &
                                         "                 THEN 1" & vbNewLine &
                                         "            ELSE 0 END = 1"

                    oData.ExecuteStatement(sSQL, True)

                    Dim oPrmArray() As OleDbParameter = Nothing
                    Dim param1 As OleDbParameter, param2 As OleDbParameter
                    Dim iChunkCount As Integer = 0
                    Dim sActualKey As String, sActualValue As String
                    ' Chunking is the same as in the other overload: pieces of 100 characters with
                    ' suffixes from 0, then a COUNT row holding the number of pieces.
                    While Not String.IsNullOrEmpty(sKeyValue)
                        sActualKey = sKeyName & iChunkCount.ToString
                        If sKeyValue.Length > 100 Then
                            sActualValue = sKeyValue.Substring(0, 100)
                        Else
                            sActualValue = sKeyValue
                        End If

                        param1 = New OleDbParameter("@KeyName", OleDbType.VarChar, 50)
                        param1.Value = sActualKey
                        param2 = New OleDbParameter("@KeyValue", OleDbType.VarChar, 100)
                        param2.Value = sActualValue
                        oPrmArray = {param1, param2}
                        oData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", oPrmArray, True)

                        If sKeyValue.Length > 100 Then
                            sKeyValue = sKeyValue.Substring(100)
                        Else
                            sKeyValue = String.Empty
                        End If
                        iChunkCount += 1
                    End While
                    ' Add count setting as well
                    sActualKey = sKeyName & "COUNT"
                    sActualValue = iChunkCount.ToString

                    param1 = New OleDbParameter("@KeyName", OleDbType.VarChar, 50)
                    param1.Value = sActualKey
                    param2 = New OleDbParameter("@KeyValue", OleDbType.VarChar, 100)
                    param2.Value = sActualValue
                    oPrmArray = {param1, param2}
                    oData.ExecuteNonQuery("[dbo].[ky_NETSetSettings]", oPrmArray, True)

                End If
            End If

            ' The cache is either patched in place or reloaded, for the same reason as in the
            ' other overload.
            If mcolSettings IsNot Nothing AndAlso mcolSettings.ContainsKey(sKeyName) Then
                mcolSettings.Item(sKeyName) = sKeyValue
            Else
                ' if we haven't pre-loaded settings, then attempt to do so.
                If mcolSettings Is Nothing Then
                    GetConfigurationSetting(sKeyName)
                Else
                    mcolSettings.Add(sKeyName, sKeyValue)
                End If
            End If

        Catch
        Finally
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared cache of the Settings table, keyed by KeyName, with chunked values already joined
    ''' under their base key. Nothing means it is not loaded yet or the last load failed.
    ''' </summary>
    Private Shared mcolSettings As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Drops the cache so the next configuration read reloads it from the database.
    ''' </summary>
    Public Shared Sub ResetSettings()
        mcolSettings = Nothing
    End Sub

    ' take a phone number, and strip everything but the digits out of it
    Public Shared Function TryConvertToMobileNo(sMobileNo As String) As String
        ' Returns digits only. Input shorter than 5 characters gives an empty string.
        Dim sResult As String = ""
        If String.IsNullOrEmpty(sMobileNo) Then Return sResult
        If sMobileNo.Length < 5 Then Return sResult
        ' Every non-digit is removed. For example, "+353 (87) 123-4567" becomes "353871234567".
        sResult = New String(sMobileNo.Where(Function(c) Char.IsDigit(c)).ToArray)

        ' Fewer than 5 digits are returned as they are, without any prefix handling.
        If String.IsNullOrEmpty(sResult) Or sResult.Length < 5 Then
            Return sResult
        End If

        ' A leading "00" is removed. Otherwise a single leading "0" is replaced with the prefix
        ' "353", so "0871234567" becomes "353871234567".
        If sResult.Substring(0, 2) = "00" Then
            ' strip off 00 from full international format
            sResult = sResult.Substring(2, sResult.Length - 2)
        ElseIf sResult.Substring(0, 1) = "0" Then
            sResult = "353" & sResult.Substring(1, sResult.Length - 1)
        End If

        Return sResult
    End Function

#Region "Non-secure User-Code handled error logging"

#Region "Event definitions"
    ''' <summary>
    ''' Shared event that lets host code log exceptions that callers caught and handled themselves.
    ''' </summary>
    Public Shared Event LogHandledError(ByVal ex As Exception)
#End Region

#Region "Raise event methods"
    ''' <summary>
    ''' Lets outside code raise the shared event, since Visual Basic allows RaiseEvent only inside
    ''' the declaring class. Without subscribers, nothing happens.
    ''' </summary>
    Public Shared Sub RaiseLogHandledError(ByVal ex As Exception)
        RaiseEvent LogHandledError(ex)
    End Sub
#End Region

#End Region

End Class
