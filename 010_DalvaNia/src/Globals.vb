Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Public Class Globals
    Public Shared goEventHandler As EventHandler
    Public Shared ApplicationName As String = "Evlavel Outlook Integration"
    ''' <summary>
    ''' When True, SubjectLineSettings does not ask for a data object and returns at once, leaving
    ''' all four of its ByRef outputs as the caller passed them.
    ''' </summary>
    Public Shared gbOffline As Boolean

    Private Shared msAzureHandler As String = String.Empty
    Private Shared msAzureEmailAddress As String = String.Empty

    ''' <summary>
    ''' Cache for IsAzureDatabase: 0 means not yet checked, 1 means not Azure and 2 means Azure.
    ''' </summary>
    Private Shared mnIsAzureDatabase As Integer = 0
    ''' <summary>
    ''' Returns False only when the UseAzureBlobStorage setting is on but the account name or key
    ''' read from configuration is empty. Every other path returns True, including a failed settings
    ''' query and an exception while reading or applying the values. When the setting is on and both
    ''' credentials are present, all seven values are handed to GarlaZo.NetworkSecurity after the
    ''' shared settings have been reset.
    ''' </summary>
    Public Shared Function CheckAzureBlobStorage() As Boolean
        Dim oKHD As GalvoNix.KHData = Nothing
        Dim oDS As DataSet = Nothing
        Dim bUseAzureBlobStorage As Boolean = True
        Try
            oKHD = BL.DBManager.GetGalvoNixObject()
            oDS = oKHD.FillDataSetFromStatementWithoutTransaction("SELECT [KeyValue] FROM [dbo].[Settings] WHERE [KeyName] = 'UseAzureBlobStorage'")
            ' A missing Settings row turns blob storage off, as does a KeyValue that compares
            ' equal to False; any other stored value leaves bUseAzureBlobStorage at its default of
            ' True.
            If oDS.Tables(0).Rows.Count = 0 Then
                bUseAzureBlobStorage = False
            ElseIf oDS.Tables(0).Rows(0)("KeyValue") = False Then
                bUseAzureBlobStorage = False
            End If
        Catch ex As Exception
            Try
                BL.Debug.DebugMessage(BL.NLogLogger.LogLevels.levError, "CheckAzureBlobStorage - Error reading UseAzureBlobStorage" & vbNewLine & ex.Message)
            Catch
            End Try
            ' A failed settings read counts as success: Finally still disposes oDS and oKHD before
            ' the value is returned, and ResetSettings below is never reached, so blob storage
            ' stays as it was.
            Return True
        Finally
            If Not oDS Is Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
            If Not oKHD Is Nothing Then
                Try
                    oKHD.Dispose()
                Catch
                End Try
                oKHD = Nothing
            End If
        End Try

        If bUseAzureBlobStorage Then
            Try
                ' Reset blob storage info
                KHCommonControls.SharedProc.ResetSettings()

                ' Each value is read in its own Try, so one failing key leaves only that value
                ' empty; the account key and name reads pass True as an extra third argument,
                ' which the five folder reads do not.
                Dim sAccountName As String = String.Empty
                Dim sAccountKey As String = String.Empty
                Dim sClientBriefMirrors As String = String.Empty
                Dim sClientBriefs As String = String.Empty
                Dim sClientFolder As String = String.Empty
                Dim sVersionsFolder As String = String.Empty
                Dim sTemplatesFolder As String = String.Empty

                Try
                    sAccountKey = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey", String.Empty, True)
                Catch ex As Exception
                End Try
                Try
                    sAccountName = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName", String.Empty, True)
                Catch ex As Exception
                End Try
                Try
                    sClientBriefMirrors = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageBriefMirrors", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sClientBriefs = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageBriefs", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sClientFolder = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientFolder", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sVersionsFolder = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientVersionsFolder", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sTemplatesFolder = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageTemplatesFolder", String.Empty)
                Catch ex As Exception
                End Try

                ' Name and key are both required; the five folder values may be empty and are
                ' passed on exactly as read.
                If String.IsNullOrEmpty(sAccountKey) Then
                    Return False
                ElseIf String.IsNullOrEmpty(sAccountName) Then
                    Return False
                Else
                    GarlaZo.NetworkSecurity.SetAzureBlobStorageWithoutUpdate( _
                        True, _
                        sAccountName, _
                        sAccountKey, _
                        sClientBriefMirrors, _
                        sClientBriefs, _
                        sClientFolder, _
                        sVersionsFolder, _
                        sTemplatesFolder)
                    Return True
                End If
            Catch ex As Exception
                Try
                    BL.Debug.DebugMessage(BL.NLogLogger.LogLevels.levError, "CheckAzureBlobStorage - Error reading Account And Key" & vbNewLine & ex.Message)
                Catch
                End Try
                ' An exception while resetting or applying the values is logged and still reported
                ' as True, so callers see False only for missing credentials.
                Return True
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Finds the diary action linked to an Outlook appointment through OLApptXref, keyed by the
    ''' value BL.OutlookCode.GetAppointmentKHEntryID returns for it. Returns the first row's
    ''' ACTIONID and sets nStatus to that diary row's STATUS, with a null status read as 0. Returns
    ''' 0 when no data object can be made, the key is empty, the query fails or no row joins to
    ''' Diary; nStatus is reset to 0 only once the query has run, so on the earlier returns the
    ''' caller's value is left unchanged.
    ''' </summary>
    Public Shared Function GetAppointmentActionID(ByVal oAppt As Outlook.AppointmentItem, ByRef nStatus As Integer) As Integer

        Dim oKHD As GalvoNix.KHData = Nothing
        Try
            oKHD = BL.DBManager.GetGalvoNixObject()
        Catch
            oKHD = Nothing
        End Try
        If oKHD Is Nothing Then
            Return 0
        End If
        Dim sSQL As String = String.Empty

        Dim sConversationIndex As String = String.Empty
        Try
            sConversationIndex = BL.OutlookCode.GetAppointmentKHEntryID(oAppt)
        Catch
        End Try
        If String.IsNullOrEmpty(sConversationIndex) Then
            Return 0
        End If
        ' Single quotes in the key are doubled so it stays one SQL literal, e.g. ab'c is sent as
        ' 'ab''c'. The INNER JOIN means a cross-reference whose Diary row is gone yields no row,
        ' and the method then returns 0.
        sSQL = "SELECT [OLA].[ACTIONID]," & vbNewLine _
            & "       ISNULL([DIA].[STATUS], 0) AS [STATUS]" & vbNewLine _
            & "  FROM [dbo].[OLApptXref] [OLA]" & vbNewLine _
            & "       INNER JOIN [dbo].[Diary] [DIA]" & vbNewLine _
            & "               ON [DIA].[ACTIONID] = [OLA].[ACTIONID]" & vbNewLine _
            & " WHERE [OLA].[ConversationIndex] = '" & sConversationIndex.Replace("'", "''") & "'"
        Dim oDS As DataSet = Nothing
        Try
            oDS = oKHD.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch
        End Try
        If oDS Is Nothing Then
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            Return 0
        End If
        Dim bResult As Boolean = False
        nStatus = 0
        Dim nActionID As Integer = 0

        ' If converting either column throws, bResult stays False and 0 is returned; nStatus is
        ' still 0 then, because STATUS is assigned after ACTIONID and a failed assignment stores
        ' nothing.
        Try
            If Not oDS.Tables Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    If Not oDS.Tables(0).Rows Is Nothing Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            nActionID = oDS.Tables(0).Rows(0).Item("ACTIONID")
                            nStatus = oDS.Tables(0).Rows(0).Item("STATUS")
                            bResult = True
                        End If
                    End If
                End If
            End If
        Catch
        End Try
        ' Both exits dispose the DataSet and the data object; only the success path returns the
        ' action ID.
        If Not bResult Then
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
            Return 0
        End If
        Try
            oDS.Dispose()
        Catch
        End Try
        oDS = Nothing
        Try
            oKHD.Dispose()
        Catch
        End Try
        oKHD = Nothing
        Return nActionID

    End Function
    ''' <summary>
    ''' Runs the caller's statement strCDA inside a transaction on the caller's oKHD and returns the
    ''' resulting DataSet, or Nothing when anything fails. oKHD stays owned by the caller and is not
    ''' disposed here, and the returned DataSet also passes to the caller. Before strCDA runs, the
    ''' diary row for nActionID is made to carry the attachments flag, as the comment further down
    ''' explains.
    ''' </summary>
    Public Shared Function CreateDiaryAttachmentFromStatement(ByVal oKHD As GalvoNix.KHData, ByVal nActionID As Integer, ByVal strCDA As String) As DataSet

        Dim bStatusChanged As Boolean = False
        Dim bHasAttachment As Boolean = False
        Dim strSQL As String
        Dim oDS As DataSet
        Try
            ' %01 is replaced by the integer ID, so no quoting is needed; nActionID 42 gives WHERE
            ' [ACTIONID] = 42. NOLOCK lets the count read the row without waiting on other
            ' transactions' locks.
            strSQL = "SELECT COUNT(1) AS [TOTAL] FROM [dbo].[diary] WITH (NOLOCK) WHERE [ACTIONID] = %01 AND [ATTACHMENTS] = 'Y'"
            strSQL = strSQL.Replace("%01", nActionID.ToString)
            oDS = Nothing
            Try
                oDS = oKHD.FillDataSetFromStatementWithoutTransaction(strSQL)
                ' A count above zero means the flag is already Y. A failed query or an unreadable
                ' count is swallowed and leaves bHasAttachment False, which sends the code down
                ' the flagging path.
                If oDS.Tables(0).Rows(0).Item("TOTAL") > 0 Then
                    bHasAttachment = True
                End If
            Catch
            Finally
                If Not oDS Is Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If
            End Try
            ' When the action is not yet flagged or the count could not be read, its ATTACHMENTS
            ' flag is set to 'Y' before strCDA runs. bStatusChanged lets the Catch put it back to
            ' 'N' if strCDA fails.
            If Not bHasAttachment Then
                strSQL = "UPDATE [DIA] SET [DIA].[ATTACHMENTS] = 'Y' " _
                    & "FROM [dbo].[diary] [DIA] " _
                    & "WHERE [DIA].[ACTIONID] = %01"
                strSQL = strSQL.Replace("%01", nActionID.ToString)
                oKHD.ExecuteStatement(strSQL, True)
                ' If the UPDATE itself throws, bStatusChanged is still False, so the Catch returns
                ' Nothing without writing N back.
                bStatusChanged = True
            End If

            oDS = oKHD.FillDataSetFromStatementWithTransaction(strCDA)
            Return oDS

        Catch

            If bStatusChanged Then
                Try
                    strSQL = "UPDATE [DIA] SET [DIA].[ATTACHMENTS] = 'N' " _
                        & "FROM [dbo].[diary] [DIA] " _
                        & "WHERE [DIA].[ACTIONID] = %01"
                    strSQL = strSQL.Replace("%01", nActionID.ToString)
                    oKHD.ExecuteStatement(strSQL, True)
                Catch
                End Try
            End If
            ' Every failure, whether in the flag update or in strCDA, ends here with Nothing, and
            ' the caller cannot tell which step failed.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Cache for ThreadedAssignments: 0 means not yet read, 1 means threaded (the default) and 2
    ''' means not threaded.
    ''' </summary>
    Private Shared mnThreadedAssignments As Integer = 0
    ''' <summary>
    ''' True unless the ThreadedAssignments row in Settings holds the text False. The database is
    ''' asked at most once per process: the field is set to 1 before the query, so a failed query
    ''' also settles on True and is not retried.
    ''' </summary>
    Public Shared ReadOnly Property ThreadedAssignments() As Boolean
        Get
            If mnThreadedAssignments = 0 Then

                Dim SqlDS As DataSet = Nothing
                Dim oKHD As GalvoNix.KHData = Nothing

                mnThreadedAssignments = 1

                Try
                    oKHD = BL.DBManager.GetGalvoNixObject()
                    SqlDS = oKHD.FillDataSetFromStatementWithoutTransaction("SELECT [SET].[KeyValue] FROM [dbo].[SETTINGS] [SET] WHERE [SET].[KeyName] = 'ThreadedAssignments'")
                    If Not SqlDS Is Nothing AndAlso Not SqlDS.Tables Is Nothing AndAlso SqlDS.Tables.Count > 0 AndAlso Not SqlDS.Tables(0).Rows Is Nothing AndAlso SqlDS.Tables(0).Rows.Count > 0 Then
                        ' Any other stored value, and a missing row, keep the default of threaded.
                        If SqlDS.Tables(0).Rows(0).Item("KeyValue") = "False" Then
                            mnThreadedAssignments = 2
                        End If
                    End If
                Catch
                Finally
                    If Not SqlDS Is Nothing Then
                        Try
                            SqlDS.Dispose()
                        Catch
                        End Try
                        SqlDS = Nothing
                    End If
                    If Not oKHD Is Nothing Then
                        Try
                            ' The connection is closed explicitly before Dispose, and each call
                            ' has its own Try so a failure in one still lets the other run.
                            oKHD.CloseConnection()
                        Catch
                        End Try
                        Try
                            oKHD.Dispose()
                        Catch
                        End Try
                        oKHD = Nothing
                    End If
                End Try

            End If

            If mnThreadedAssignments = 2 Then
                Return False
            Else
                Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Removes every null character from the checked string, then re-encodes the result as 7-bit
    ''' ASCII. Characters ASCII cannot hold are replaced by Encoding.ASCII's fallback, a question
    ''' mark, so café comes back as caf?.
    ''' </summary>
    Public Shared Function ConvertToAscii(ByVal sOriginal As String) As String

        Dim strHold As String = RedemptionCode.CheckString(sOriginal)
        Dim nHoldZero As Integer = strHold.IndexOf(vbNullChar)
        ' Each pass cuts out the first remaining null by joining the text before it with the text
        ' after it, and the tail is empty when the null is the last character; a, null, b, null
        ' becomes ab after two passes.
        Do Until nHoldZero = -1
            Dim strHold2 As String = String.Empty
            Try
                If nHoldZero < strHold.Length - 1 Then
                    strHold2 = strHold.Substring(nHoldZero + 1)
                End If
            Catch
            End Try
            strHold = strHold.Substring(0, nHoldZero) & strHold2
            nHoldZero = strHold.IndexOf(vbNullChar)
        Loop

        Dim baBufferIn As Byte()
        Dim baBufferOut As Byte()

        baBufferIn = Encoding.Unicode.GetBytes(strHold)
        baBufferOut = Encoding.Convert(Encoding.Unicode, Encoding.ASCII, baBufferIn)
        strHold = Encoding.ASCII.GetString(baBufferOut)
        Return strHold

    End Function
    ''' <summary>
    ''' Strips nulls the same way as ConvertToAscii, then round-trips the text through code page 850
    ''' instead of ASCII, so characters that page holds survive and others are replaced by the
    ''' encoding's fallback. An empty result after null stripping is returned at once, and any
    ''' exception during conversion yields an empty string.
    ''' </summary>
    Public Shared Function ConvertToAsciiSimple(ByVal sOriginal As String) As String

        Dim strHold As String = RedemptionCode.CheckString(sOriginal)
        Dim nHoldZero As Integer = strHold.IndexOf(vbNullChar)
        Do Until nHoldZero = -1
            Dim strHold2 As String = String.Empty
            Try
                If nHoldZero < strHold.Length - 1 Then
                    strHold2 = strHold.Substring(nHoldZero + 1)
                End If
            Catch
            End Try
            strHold = strHold.Substring(0, nHoldZero) & strHold2
            nHoldZero = strHold.IndexOf(vbNullChar)
        Loop
        If String.IsNullOrEmpty(strHold) Then
            Return strHold
        End If

        Try
            ' The euro sign is swapped for the plain-ASCII marker **EURO**, which passes through
            ' code page 850 unchanged, and is swapped back afterwards. As a side effect, input
            ' that already contains the text **EURO** also comes back as €.
            strHold = Replace(strHold, "€", "**EURO**")
            Dim baBufferIn As Byte()
            Dim baBufferOut As Byte()

            baBufferIn = Encoding.Unicode.GetBytes(strHold)
            baBufferOut = Encoding.Convert(Encoding.Unicode, Encoding.GetEncoding(850), baBufferIn)
            strHold = Encoding.GetEncoding(850).GetString(baBufferOut)
            strHold = Replace(strHold, "**EURO**", "€")
        Catch
            strHold = String.Empty
        End Try

        Return strHold

    End Function

    ''' <summary>
    ''' Caches the sent-items folder path; while it is set, the property returns it without touching
    ''' the disk.
    ''' </summary>
    Private Shared msSentItemsTempfolder As String = String.Empty
    ''' <summary>
    ''' Returns the folder KHSentItems under the user's temp path, creating it when missing. On the
    ''' first read of the process only, it also deletes each subfolder created two or more whole
    ''' hours ago, or whose creation time cannot be read. Later reads return the cached path with no
    ''' clean-up.
    ''' </summary>
    Public Shared ReadOnly Property SentItemsTempFolder()
        Get
            If Not String.IsNullOrEmpty(msSentItemsTempfolder) Then
                Return msSentItemsTempfolder
            End If

            msSentItemsTempfolder = System.IO.Path.Combine( _
                System.IO.Path.GetTempPath(), _
                "KHSentItems")
            If Not System.IO.Directory.Exists(msSentItemsTempfolder) Then
                System.IO.Directory.CreateDirectory(msSentItemsTempfolder)
            End If
            Dim sFolders() As String = System.IO.Directory.GetDirectories(msSentItemsTempfolder)
            For Each sFolder As String In sFolders
                Dim dDirDate As DateTime = Nothing
                Dim bExists As Boolean = False
                Try
                    bExists = System.IO.Directory.Exists(sFolder)
                Catch
                End Try
                If bExists Then
                    Try
                        dDirDate = System.IO.Directory.GetCreationTime(sFolder)
                    Catch
                        dDirDate = Nothing
                    End Try
                    ' A creation time that could not be read stays Nothing, the minimum DateTime,
                    ' and that folder is deleted without an age check.
                    If dDirDate = Nothing Then
                        Try
                            GarlaZo.NetworkSecurity.DirectoryDelete(sFolder, True, True)
                        Catch
                        End Try
                    Else
                        ' DateDiff by hour counts whole elapsed hours, so a folder made 1 hour 59
                        ' minutes ago gives 1 and is kept, while one made 2 hours ago gives 2 and
                        ' is deleted.
                        If DateDiff(DateInterval.Hour, dDirDate, Now) > 1 Then
                            Try
                                GarlaZo.NetworkSecurity.DirectoryDelete(sFolder, True, True)
                            Catch
                            End Try
                        End If
                    End If
                End If
            Next

            Return msSentItemsTempfolder

        End Get
    End Property

    Private Shared ms32BitPath As String = String.Empty
    ''' <summary>
    ''' Looks for a "32Bit" folder beside this assembly, then under EvlavelExePath. Only a found
    ''' folder is cached, so an empty result makes the next call search again.
    ''' </summary>
    Public Shared ReadOnly Property S32BitPath() As String
        Get
            If Not String.IsNullOrEmpty(ms32BitPath) Then
                Return ms32BitPath
            End If

            Dim sPath As String = String.Empty
            Try
                ' The assembly's own folder is tried first; when Location is empty that step is
                ' skipped and the EvlavelExePath fallback below runs.
                sPath = Reflection.Assembly.GetExecutingAssembly.Location
                If Not String.IsNullOrEmpty(sPath) Then
                    sPath = System.IO.Path.GetDirectoryName(sPath)
                    If System.IO.Directory.Exists(sPath) Then
                        sPath = System.IO.Path.Combine(sPath, "32Bit")
                    End If
                    ' When the assembly folder exists but has no 32Bit subfolder, sPath names the
                    ' missing folder and is cleared here so the fallback runs.
                    If Not System.IO.Directory.Exists(sPath) Then
                        sPath = String.Empty
                    End If
                End If
                If String.IsNullOrEmpty(sPath) Then
                    Dim oKHD As GalvoNix.KHData = Nothing
                    Try
                        oKHD = BL.DBManager.GetGalvoNixObject()
                        ' EvlavelExePath comes from a fresh data object that is disposed at once;
                        ' if the call fails, sPath stays empty and nothing is cached.
                        sPath = oKHD.EvlavelExePath()
                    Catch
                    Finally
                        If Not oKHD Is Nothing Then
                            Try
                                oKHD.Dispose()
                            Catch
                            End Try
                            oKHD = Nothing
                        End If
                    End Try
                    If System.IO.Directory.Exists(sPath) Then
                        sPath = System.IO.Path.Combine(sPath, "32Bit")
                        If Not System.IO.Directory.Exists(sPath) Then
                            sPath = String.Empty
                        End If
                    End If
                End If
                ' Only a folder that exists on disk is stored; a missing one leaves ms32BitPath as
                ' it was and the empty cached value is returned.
                If System.IO.Directory.Exists(sPath) Then
                    ms32BitPath = sPath
                End If

            Catch
            End Try

            Return ms32BitPath

        End Get
    End Property

    ''' <summary>
    ''' Cache for CurrentFramework: 0 means unknown, 1 means current and 2 means older or
    ''' undetermined.
    ''' </summary>
    Private Shared mnCurrentFramework As Integer = 0
    ''' <summary>
    ''' True when the KHFramework file version is above 5.7.1.100. The version is read from the
    ''' first running KHFramework process, or else from KHFramework.exe in the console ExePath
    ''' folder. The answer is worked out once and cached for the process; when neither source yields
    ''' a version, the ident stays 0 and the result is False.
    ''' </summary>
    Public Shared ReadOnly Property CurrentFramework() As Boolean
        Get

            If mnCurrentFramework = 0 Then
                Dim osbProcesses() As Process = Nothing
                Dim lFrameworkVersionIdent As Long = 0
                Try
                    osbProcesses = Process.GetProcessesByName("KHFramework")
                Catch ex As Exception
                End Try
                Dim oFramework As FileVersionInfo = Nothing
                If Not osbProcesses Is Nothing Then
                    If osbProcesses.Length > 0 Then
                        Try
                            ' Reading MainModule can throw, for example for a process this one is
                            ' not allowed to inspect; the exception is swallowed and the
                            ' file-based fallback below is used instead.
                            oFramework = osbProcesses(0).MainModule.FileVersionInfo
                        Catch ex As Exception
                        End Try
                    End If
                    osbProcesses = Nothing
                End If
                If oFramework Is Nothing Then
                    Dim oKHD As GalvoNix.KHData = Nothing
                    Dim sExePath As String = String.Empty
                    Try
                        oKHD = BL.DBManager.GetGalvoNixObject()
                    Catch
                    End Try
                    If Not oKHD Is Nothing Then
                        ' The console ExePath value is taken as the folder holding
                        ' KHFramework.exe; an empty value leaves sExePath empty, File.Exists then
                        ' returns False and no version is found.
                        sExePath = oKHD.GetConsoleValue("console", "ExePath")
                    End If
                    Try
                        oKHD.Dispose()
                    Catch
                    End Try
                    oKHD = Nothing
                    If Not String.IsNullOrEmpty(sExePath) Then
                        sExePath = Path.Combine(sExePath, "KHFramework.exe")
                    End If
                    If File.Exists(sExePath) Then
                        oFramework = FileVersionInfo.GetVersionInfo(sExePath)
                    End If
                End If
                If Not oFramework Is Nothing Then
                    ' The version is packed into one number as major*100+minor, then *100+build,
                    ' then *10000+private, jumping to 508010000 as soon as a part already goes
                    ' above 5.7.1.100. Parts 5, 7, 1, 150 give 507 (not above 507), then 50701
                    ' (not above 50701), then 507010150, which is above 507010100, so the result
                    ' is current; with a private part of 50 the last step gives 507010050 and the
                    ' result is False.
                    If oFramework.FileMajorPart > 5 Then
                        lFrameworkVersionIdent = 508010000
                    Else
                        lFrameworkVersionIdent = (100 * oFramework.FileMajorPart) + oFramework.FileMinorPart
                        If lFrameworkVersionIdent > 507 Then
                            lFrameworkVersionIdent = 508010000
                        Else
                            lFrameworkVersionIdent = (100 * lFrameworkVersionIdent) + oFramework.FileBuildPart
                            If lFrameworkVersionIdent > 50701 Then
                                lFrameworkVersionIdent = 508010000
                            Else
                                lFrameworkVersionIdent = (10000 * lFrameworkVersionIdent) + oFramework.FilePrivatePart
                                If lFrameworkVersionIdent > 507010100 Then
                                    lFrameworkVersionIdent = 508010000
                                End If
                            End If
                        End If
                    End If
                End If
                If lFrameworkVersionIdent >= 508010000 Then
                    mnCurrentFramework = 1
                Else
                    mnCurrentFramework = 2
                End If

            End If
            If mnCurrentFramework = 1 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Passes a new IP address to Evlavel365Authentication.AuthenticateIPAddress, ignoring both its
    ''' result and any exception.
    ''' </summary>
    Public Shared Sub IPChanged(ByVal sIPAddress As String)

        Try
            KHAzureAuthentication.Evlavel365Authentication.AuthenticateIPAddress(sIPAddress)
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' Looks up the handler code for an Azure e-mail address through
    ''' ky_NETSPGetHandlerFromEmailAddress and returns it in sAzureHandlerCode, which is cleared
    ''' first so an empty value means none was found. When the query returns no DataSet and the data
    ''' object reports an AzureIP, it tries to get that IP authorised and retries, showing message
    ''' boxes to the user. When no data object can be made, nothing happens beyond clearing the
    ''' output.
    ''' </summary>
    Public Shared Sub SetAzureHandler(ByVal sAzureEmailAddress As String, ByRef sAzureHandlerCode As String)

        sAzureHandlerCode = String.Empty

        Dim oDS As DataSet = Nothing
        Dim oParam(0) As OleDb.OleDbParameter
        ' The address is sent as an OLE DB VarChar parameter of size 100, not pasted into SQL
        ' text, and the parameter is rebuilt the same way before each retry.
        Dim oParam0 As OleDb.OleDbParameter = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
        oParam0.Value = sAzureEmailAddress
        oParam(0) = oParam0

        Dim oKHD As GalvoNix.KHData = BL.DBManager.GetGalvoNixObject
        If Not oKHD Is Nothing Then
            Try
                oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerFromEmailAddress]", oParam, False)
            Catch
            End Try
            ' A Nothing DataSet is taken as a refused connection; the IP recovery below runs only
            ' when AzureIP is non-empty.
            If oDS Is Nothing AndAlso Not oKHD Is Nothing AndAlso Not String.IsNullOrEmpty(oKHD.AzureIP) Then
                Try
                    Dim bResult As Boolean = False
                    Try
                        bResult = KHAzureAuthentication.Evlavel365Authentication.AuthenticateIPAddress(oKHD.AzureIP)
                    Catch
                    End Try
                    ' When authorisation did not succeed, the code waits one second, reconnects,
                    ' runs the query again and, if it still gets nothing, asks for authorisation
                    ' once more.
                    If Not bResult Then
                        Try
                            oKHD.Dispose()
                        Catch
                        End Try
                        oKHD = Nothing
                        Thread.Sleep(1000)
                        oKHD = BL.DBManager.GetGalvoNixObject
                        oParam0 = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
                        oParam0.Value = sAzureEmailAddress
                        oParam(0) = oParam0
                        Try
                            oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerFromEmailAddress]", oParam, False)
                        Catch
                        End Try
                        If oDS Is Nothing AndAlso Not oKHD Is Nothing AndAlso Not String.IsNullOrEmpty(oKHD.AzureIP) Then
                            Try
                                bResult = KHAzureAuthentication.Evlavel365Authentication.AuthenticateIPAddress(oKHD.AzureIP)
                            Catch
                            End Try
                        End If
                    End If
                    ' After a successful authorisation, each pass asks the user to wait and, on
                    ' OK, reconnects and reruns the query until a DataSet comes back or 10 minutes
                    ' have passed since the loop began. The time is checked only at the top of
                    ' each pass, so time spent at an open message box counts toward the 10 minutes
                    ' but cannot end a pass early.
                    If bResult Then
                        Dim dStartTime As Date = Date.Now
                        Do Until Date.Now > dStartTime.AddMinutes(10)
                            Try
                                oKHD.Dispose()
                            Catch
                            End Try
                            oKHD = Nothing
                            MsgBox("Please Note:" & vbNewLine _
                                & vbNewLine _
                                & "The system is currently granting access to your IP address" & vbNewLine _
                                & vbNewLine _
                                & "It may be a couple of minutes before your system can be used" & vbNewLine _
                                & vbNewLine _
                                & "Please wait a minute and click OK to proceed", _
                                MsgBoxStyle.Information, _
                                "Please wait while we get you connected")

                            oKHD = BL.DBManager.GetGalvoNixObject
                            oParam0 = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
                            oParam0.Value = sAzureEmailAddress
                            oParam(0) = oParam0
                            Try
                                oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerFromEmailAddress]", oParam, False)
                            Catch
                            End Try
                            If Not oDS Is Nothing Then
                                Exit Do
                            End If
                        Loop
                    Else
                        MsgBox("Your IP address " & oKHD.AzureIP & " has not been authorised to access this service. Please contact your administrator.", _
                            MsgBoxStyle.Exclamation, _
                            "Cannot log in")
                    End If
                Catch ex As Exception
                End Try
            End If
            ' Only the first row's HandlerCode is used; a DataSet with no rows leaves the output
            ' empty and shows no message.
            If Not oDS Is Nothing Then
                If Not oDS.Tables Is Nothing Then
                    If oDS.Tables.Count > 0 Then
                        If Not oDS.Tables(0).Rows Is Nothing Then
                            If oDS.Tables(0).Rows.Count > 0 Then
                                sAzureHandlerCode = oDS.Tables(0).Rows(0)("HandlerCode")
                            End If
                        End If
                    End If
                End If
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            ElseIf Not String.IsNullOrEmpty(oKHD.AzureIP) Then
                MsgBox("Your IP address " & oKHD.AzureIP & " has not been authorised to access this service. Please contact your administrator.", _
                    MsgBoxStyle.Exclamation, _
                    "Cannot log in")
            End If
            oKHD.Dispose()
            oKHD = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Asks GalvoNix.KHData.IsAzureDatabase once and caches the answer. The field is set to 1
    ''' before the call, so if that call throws, the exception reaches the caller and every later
    ''' read reports False.
    ''' </summary>
    Public Shared ReadOnly Property IsAzureDatabase() As Boolean
        Get
            If mnIsAzureDatabase = 0 Then
                mnIsAzureDatabase = 1
                If GalvoNix.KHData.IsAzureDatabase = True Then
                    mnIsAzureDatabase = 2
                End If
            End If
            If mnIsAzureDatabase = 2 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Converts only for an Azure database and otherwise returns the value as given. ToLocalTime
    ''' treats a value whose Kind is Unspecified as UTC and leaves a Local value unchanged, so the
    ''' Kind the caller passes decides the result.
    ''' </summary>
    Public Shared Function GetLocalTime(ByVal dDate As DateTime) As DateTime
        If IsAzureDatabase = False Then
            Return dDate
        Else
            Return dDate.ToLocalTime
        End If
    End Function
    ''' <summary>
    ''' The reverse of GetLocalTime: on Azure, ToUniversalTime treats an Unspecified value as local
    ''' time and leaves a Utc value unchanged; elsewhere the value is returned as given.
    ''' </summary>
    Public Shared Function GetUTCTime(ByVal dDate As DateTime) As DateTime
        If IsAzureDatabase = False Then
            Return dDate
        Else
            Return dDate.ToUniversalTime
        End If
    End Function

    ''' <summary>
    ''' Collects the handles of the non-child windows owned by each thread of the given process,
    ''' calling EnumThreadWindows with a callback that adds each handle and returns True to keep
    ''' enumerating. GetProcessById throws when the process has already gone, and the list is built
    ''' anew on each call, thread by thread.
    ''' </summary>
    Private Shared Function EnumerateProcessWindowHandles(
        ByVal processID As Integer) As IEnumerable(Of IntPtr)

        Dim [handles] As New List(Of IntPtr)()

        For Each oThread As ProcessThread In Process.GetProcessById(processID).Threads
            EnumThreadWindows(CUInt(oThread.Id), _
                Function(hWnd, param)
                    [handles].Add(hWnd)
                    Return True
                End Function, IntPtr.Zero)
        Next

        Return [handles]

    End Function
    ''' <summary>
    ''' Matches the EnumThreadWindows callback: a window handle and the lParam passed through,
    ''' returning True to continue.
    ''' </summary>
    Private Delegate Function EnumThreadDelegate(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
    ''' <summary>
    ''' The ANSI entry point copies at most cch minus one characters of the title plus a terminator
    ''' into the StringBuilder.
    ''' </summary>
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal cch As Integer) As Integer
    Private Declare Function EnumThreadWindows Lib "User32.dll" (ByVal dwThreadId As UInteger, ByVal lpfn As EnumThreadDelegate, ByVal lParam As IntPtr) As Boolean

#Region "Evlavel Temp Folders"

    ''' <summary>
    ''' Writes an INI value into the preallocated lpReturnedString and returns the number of
    ''' characters copied, not counting the terminator; SubjectLineSettings cuts its 256-space
    ''' buffer to that length.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    Private Declare Function PostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageW" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Backing field for EvlavelTempFolderPath; empty means the path has not been set up yet, and
    ''' LoadINIFileLocation or the setter fills it.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String = ""
    ''' <summary>
    ''' The first read with no path set records the Outlook user name, loads the DAV settings and
    ''' calls LoadINIFileLocation, which assigns the path and starts the clean-up thread. If the
    ''' path is still empty after that, it is built here as Evlavel\OutlookAddin\Temp under local
    ''' application data, creating each level. A level that cannot be created stops the descent, so
    ''' the value returned may be that missing level rather than Temp.
    ''' </summary>
    Public Shared Property EvlavelTempFolderPath() As String
        Get
            If String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                ' These calls go through the Outlook session, so the first read needs
                ' BL.OutlookCode's MAPI namespace and its current user to be available.
                BL.OutlookCode.olUsername = BL.OutlookCode.MAPINamespace.CurrentUser.Name
                BL.DavSettings.LoadDavSettings()
                LoadINIFileLocation()
            End If
            If String.IsNullOrEmpty(msEvlavelTempFolderPath) Then

                Dim strPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                If Directory.Exists(strPath) = True Then
                    strPath = strPath & "\Evlavel"
                    If Directory.Exists(strPath) = False Then
                        Try
                            Directory.CreateDirectory(strPath)
                        Catch
                        End Try
                    End If
                End If

                If Directory.Exists(strPath) = True Then
                    strPath = strPath & "\OutlookAddin"
                    If Directory.Exists(strPath) = False Then
                        Try
                            Directory.CreateDirectory(strPath)
                        Catch
                        End Try
                    End If
                End If
                If Directory.Exists(strPath) = True Then
                    strPath = strPath & "\Temp"
                    If Directory.Exists(strPath) = False Then
                        Try
                            Directory.CreateDirectory(strPath)
                        Catch
                        End Try
                    End If
                End If

                msEvlavelTempFolderPath = strPath
            End If
            Return msEvlavelTempFolderPath
        End Get
        Set(ByVal value As String)
            msEvlavelTempFolderPath = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the same Evlavel\OutlookAddin\Temp path under local application data as the
    ''' property's fallback, creating missing levels, and stores it in EvlavelTempFolderPath. On the
    ''' first call only, it starts TempClear on a separate STA thread. Any exception is logged
    ''' through BL.Debug and not rethrown.
    ''' </summary>
    Friend Shared Sub LoadINIFileLocation()
        Try
            Dim strPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If Directory.Exists(strPath) = True Then
                strPath = strPath & "\Evlavel"
                If Directory.Exists(strPath) = False Then
                    Try
                        Directory.CreateDirectory(strPath)
                    Catch
                    End Try
                End If
            End If
            If Directory.Exists(strPath) = True Then
                strPath = strPath & "\OutlookAddin"
                If Directory.Exists(strPath) = False Then
                    Try
                        Directory.CreateDirectory(strPath)
                    Catch
                    End Try
                End If
            End If
            If Directory.Exists(strPath) = True Then
                strPath = strPath & "\Temp"
                If Directory.Exists(strPath) = False Then
                    Try
                        Directory.CreateDirectory(strPath)
                    Catch
                    End Try
                End If
            End If
            ' The path is assigned before the clean-up thread starts, so TempClear's read of
            ' EvlavelTempFolderPath returns this value instead of re-entering
            ' LoadINIFileLocation.
            EvlavelTempFolderPath = strPath
            ' mbTempClear is set before the thread is created, so a start that fails is not tried
            ' again.
            If mbTempClear = False Then
                mbTempClear = True
                Try

                    Dim oThread As System.Threading.Thread = New System.Threading.Thread(AddressOf TempClear)
                    ' IsBackground is left at its default of False, so the clean-up thread is a
                    ' foreground thread and can keep the process alive until it finishes.
                    oThread.SetApartmentState(ApartmentState.STA)
                    oThread.Start()

                Catch
                Finally
                End Try
            End If
        Catch err As Exception
            BL.Debug.DebugMessage(BL.NLogLogger.LogLevels.levError, "Error in LoadINIFileLocation :-" & err.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Set once by LoadINIFileLocation, so the clean-up thread starts at most once per process.
    ''' </summary>
    Private Shared mbTempClear As Boolean = False
    ''' <summary>
    ''' Runs on the clean-up thread and removes subfolders not accessed for an hour, first from the
    ''' add-in temp folder and then from Evlavel\OUTLOOK\Temp under local application data. Each
    ''' call has its own Try, so a failure in the first does not stop the second.
    ''' </summary>
    Private Shared Sub TempClear()
        Dim sPath As String = String.Empty
        Try
            ClearOldSubdirectories(EvlavelTempFolderPath)

        Catch
        End Try
        Try
            ClearOldSubdirectories(Path.Combine( _
                System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                "Evlavel", "OUTLOOK", "Temp"))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Deletes each immediate subfolder of sPath whose LastAccessTime is more than 60 minutes ago,
    ''' together with its contents, and leaves files lying directly in sPath alone. A missing sPath
    ''' returns quietly, and each subfolder has its own Try so one failure does not stop the rest.
    ''' </summary>
    Private Shared Sub ClearOldSubdirectories(ByVal sPath As String)
        Dim bPathExists As Boolean = False
        Try
            bPathExists = Directory.Exists(sPath)
        Catch ex As Exception
        End Try
        If Not bPathExists Then
            Exit Sub
        End If
        Dim arDirs() As String = Directory.GetDirectories(sPath)
        For Each strDir As String In arDirs
            Try
                If Directory.Exists(strDir) Then
                    Dim oDir As DirectoryInfo = Nothing
                    Try
                        oDir = New DirectoryInfo(strDir)
                    Catch
                    End Try
                    If Not oDir Is Nothing Then
                        ' Last access time decides, not write or creation time: a folder last
                        ' accessed 61 minutes ago is deleted and one accessed 59 minutes ago is
                        ' kept.
                        If oDir.LastAccessTime < Date.Now.AddMinutes(-60) Then
                            Try
                                GarlaZo.NetworkSecurity.DirectoryDelete(strDir, True)
                            Catch
                            End Try
                        End If
                    End If
                End If
            Catch
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Reads a named statement from the DalvaNia.SQL resources and fills its placeholders. Returns
    ''' an empty string when the identifier is empty or the resources cannot be read.
    ''' </summary>
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String

        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If
        Dim oResources As System.Resources.ResourceManager = Nothing
        Try
            oResources = New System.Resources.ResourceManager("DalvaNia.SQL", System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Return ""
        End Try
        Dim sSQL As String
        Try
            sSQL = oResources.GetString(sIdentifier)
        Catch ex As Exception
            Return ""
        End Try

        ' Placeholders take the form %01, %02 and so on, and value n replaces every %nn, working
        ' from the last value down to the first. Each value has its quotes doubled and Nothing
        ' becomes empty text, so values A and it's turn %01 into A and %02 into it''s. With more
        ' than 99 values the two-digit cut makes the 100th replace %00.
        Dim nParams As Integer = sValues.Length
        Dim sParam As String

        Do While nParams >= 1
            Dim sValue As String = sValues(nParams - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            sValue = sValue.Replace("'", "''")
            sParam = Strings.Right("00" & nParams.ToString, 2)
            sSQL = sSQL.Replace("%" & sParam, sValue)
            nParams -= 1
        Loop

        Return sSQL

    End Function

    ''' <summary>
    ''' Creates and returns a working folder under EvlavelTempFolderPath, named sTempFolderRoot or,
    ''' when that is empty, a 14-digit yyyyMMddHHmmss timestamp, and returns an empty string if the
    ''' folder does not exist afterwards. Before that it prunes old folders: subfolders of the
    ''' matching Roaming path whenever the temp path contains \Local\, and the add-in's own
    ''' subfolders on a new job with an empty root and item 0. Pruning uses ClearFolder with a
    ''' 2-hour limit, so a folder holding a file written in the last 2 hours survives.
    ''' </summary>
    Public Shared Function CreateATempFolder(ByVal sTempFolderRoot As String, _
                               ByVal nItemNo As Integer) As String

        If Not String.IsNullOrEmpty(EvlavelTempFolderPath) Then
            If EvlavelTempFolderPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                Dim sCurrentPath As String = EvlavelTempFolderPath
                ' The 7 characters taken are the \Local\ text exactly as it is cased in the path,
                ' since the Replace that follows is case-sensitive and must match it. Every
                ' occurrence is replaced, so ...\AppData\Local\Evlavel\... becomes
                ' ...\AppData\Roaming\Evlavel\....
                Dim sLocalPath As String = sCurrentPath.Substring(sCurrentPath.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
                sCurrentPath = sCurrentPath.Replace(sLocalPath, "\Roaming\")
                Try
                    Dim arDirs() As String = Nothing
                    Try
                        If Directory.Exists(sCurrentPath) Then
                            arDirs = Directory.GetDirectories(sCurrentPath)
                        End If
                    Catch
                    End Try
                    If Not arDirs Is Nothing Then
                        For Each strDir As String In arDirs
                            Try
                                If Directory.Exists(strDir.ToString) = True Then
                                    Try
                                        ClearFolder(strDir.ToString, True, 2)
                                    Catch
                                    End Try
                                End If
                            Catch
                            End Try
                        Next
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
        sTempFolderRoot = RedemptionCode.CheckString(sTempFolderRoot)
        ' Only this combination prunes the add-in's own temp subfolders; calls that pass a root or
        ' a non-zero item number skip it.
        If sTempFolderRoot = "" And nItemNo = 0 Then
            'New process - first job
            Try
                Dim arDirs() As String = Nothing
                Try
                    arDirs = Directory.GetDirectories(EvlavelTempFolderPath)
                Catch
                End Try
                If Not arDirs Is Nothing Then
                    For Each strDir As String In arDirs
                        Try
                            If Directory.Exists(strDir.ToString) = True Then
                                Try
                                    ClearFolder(strDir.ToString, True, 2)
                                Catch
                                End Try
                            End If
                        Catch
                        End Try
                    Next
                End If
            Catch ex As Exception
            End Try
        End If
        If sTempFolderRoot = "" Then
            ' Two calls with an empty root in the same second get the same name and so share one
            ' folder, because CreateDirectory succeeds on a folder that already exists.
            sTempFolderRoot = Format(Now(), "yyyyMMddHHmmss")
        End If
        Dim strTempFolder As String = EvlavelTempFolderPath & "\" & sTempFolderRoot
        Try
            Directory.CreateDirectory(strTempFolder)
        Catch ex As Exception

        End Try
        Try
            If Not Directory.Exists(strTempFolder) Then
                strTempFolder = ""
            End If
        Catch ex As Exception
            strTempFolder = ""
        End Try
        Return strTempFolder

    End Function
    ''' <summary>
    ''' Applies ClearFolder with a 2-hour limit to each subfolder of EvlavelTempFolderPath, removing
    ''' old files and any subfolder left empty; a subfolder holding a file written in the last 2
    ''' hours keeps that level's files, and files lying directly in the temp folder are not touched.
    ''' </summary>
    Public Shared Sub ClearTempFolders()

        Try
            Dim arDirs() As String = Nothing
            Try
                arDirs = Directory.GetDirectories(EvlavelTempFolderPath)
            Catch
            End Try
            If Not arDirs Is Nothing Then
                For Each strDir As String In arDirs
                    Try
                        ClearFolder(strDir.ToString, True, 2)
                    Catch
                    End Try
                Next
            End If

        Catch err As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the text one character at a time, keeping letters and digits in the a-z, A-Z and
    ''' 0-9 ranges, the characters # $ @, space and dot, and those in the list below, and writing an
    ''' underscore for anything else. For example a/b:c?.txt becomes a_b_c_.txt. The result always
    ''' has the same length as the input, and sOrg must not be Nothing because its Length is read
    ''' first.
    ''' </summary>
    Public Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String

        Dim strReturn As String
        Dim nCount As Integer
        Dim strChar As String
        Dim nLen As Integer

        nLen = sOrg.Length
        strReturn = ""
        For nCount = 1 To nLen
            strChar = sOrg.Substring(nCount - 1, 1)

            Select Case True
                Case strChar >= "a" And strChar <= "z"
                    strReturn = strReturn & strChar
                Case strChar >= "A" And strChar <= "Z"
                    strReturn = strReturn & strChar
                Case strChar >= "0" And strChar <= "9"
                    strReturn = strReturn & strChar
                Case strChar = "#"
                    strReturn = strReturn & strChar
                Case strChar = "$"
                    strReturn = strReturn & strChar
                Case strChar = "@"
                    strReturn = strReturn & strChar
                Case strChar = " "
                    strReturn = strReturn & strChar
                Case strChar = "."
                    strReturn = strReturn & strChar
                ' The list also admits apostrophe, hyphen, ampersand and equals; a character not
                ' in it, such as a slash, colon or backslash, becomes an underscore.
                Case "'-&éáíóúâäàåçêëèïîìÄÅÉæÆôöòûùÿÖÜ€¢$£ð¥₧ŠšŽœŒžŸ¢£ÀÁÂÃÇÈÉÊËÌÍÎÏÐñÑÒÓÔÕÖØÙÚÛÜÝß=".IndexOf(strChar) > -1
                    strReturn = strReturn & strChar
                Case Else
                    strReturn = strReturn & "_"
            End Select

        Next

        Return strReturn

    End Function

    ''' <summary>
    ''' Makes a PDF by copying the document into sTempFolder and driving Outlook, Word, PowerPoint
    ''' or Excel through COM; it returns the PDF's path, or an empty string on failure. strExtension
    ''' is matched against upper-case names with no dot. Any other extension returns the path of the
    ''' copy unconverted, or the original path if the copy failed, and an empty input returns empty.
    ''' The PDF sits beside the copy, named by replacing everything from the last dot with .PDF, and
    ''' success is judged by that file existing afterwards.
    ''' </summary>
    Public Shared Function ConvertToPDF(ByVal strOriginalFileDoc As String, _
                                    ByVal sTempFolder As String, _
                                    ByVal strExtension As String, _
                                    ByVal bIncludeTrackChanges As Boolean) As String

        Dim strFileName As String = ""

        Dim strBase As String = ""
        If strOriginalFileDoc <> "" Then
            Try
                strBase = strOriginalFileDoc.Substring(strOriginalFileDoc.LastIndexOf("\") + 1)
            Catch err As Exception
                strBase = strOriginalFileDoc
            End Try
            Try
                ' From here on strOriginalFileDoc points at the copy; if copying throws, the
                ' original path is kept and the PDF is written next to the original file instead.
                GarlaZo.NetworkSecurity.FileCopy(strOriginalFileDoc, sTempFolder & "\" & strBase, True)
                strOriginalFileDoc = sTempFolder & "\" & strBase
            Catch err As Exception
            End Try
        End If

        Select Case strExtension
            ' Outlook opens the .msg and saves it as RTF beside it with .RTF appended, then Word
            ' converts that RTF. The PDF name is still taken from the .msg path, so C:\T\x.msg
            ' leads to C:\T\x.msg.RTF and then to C:\T\x.PDF.
            Case "MSG"
                Dim objWord As Object = Nothing
                Dim bWordRunning As Boolean = False
                Try

                    Dim oMailItem As Outlook._MailItem = BL.OutlookCode.objOutlookApp.Session.OpenSharedItem(strOriginalFileDoc)
                    oMailItem.SaveAs(strOriginalFileDoc & ".RTF", Outlook.OlSaveAsType.olRTF)
                    oMailItem.Close(Outlook.OlInspectorClose.olDiscard)

                    Try
                    Catch ex As Exception
                    End Try

                    ' bWordRunning records whether Word already had documents open; only when it
                    ' had none is Word quit afterwards, both here and in the Catch.
                    objWord = EventHandler.GetOrCreateCOMObject("Word.Application")
                    If Not objWord Is Nothing Then
                        If Not objWord.Documents Is Nothing Then
                            If objWord.Documents.Count > 0 Then
                                bWordRunning = True
                            End If
                        End If
                    End If
                    ' With bIncludeTrackChanges the export includes markup; otherwise only the
                    ' document content is exported. Saved is forced True around the export and the
                    ' document is closed with wdDoNotSaveChanges, so the opened file is not
                    ' written back.
                    If bIncludeTrackChanges Then
                        With objWord.Documents.Open(strOriginalFileDoc & ".RTF")
                            .Saved = True
                            .ExportAsFixedFormat(OutputFileName:=strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", _
                                     ExportFormat:=Word.WdExportFormat.wdExportFormatPDF, Item:=Word.WdExportItem.wdExportDocumentWithMarkup)
                            .Saved = True
                            .Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                        End With
                    Else
                        With objWord.Documents.Open(strOriginalFileDoc & ".RTF")
                            .Saved = True
                            .ExportAsFixedFormat(OutputFileName:=strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", _
                                     ExportFormat:=Word.WdExportFormat.wdExportFormatPDF, Item:=Word.WdExportItem.wdExportDocumentContent)
                            .Saved = True
                            .Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                        End With
                    End If
                    If bWordRunning = False Then
                        objWord.Quit(0)
                    End If
                    Try
                        objWord = Nothing
                    Catch err As Exception
                    End Try
                    Dim bResult1 As Boolean = False
                    Try
                        bResult1 = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        ' An exception while checking for the PDF also counts as failure and
                        ' returns an empty string.
                        Return ""
                    End Try
                    If bResult1 Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If

                Catch ex As Exception
                    Try
                        If Not objWord Is Nothing AndAlso Not bWordRunning Then
                            objWord.Quit(0)
                        End If
                    Catch
                    End Try
                    Try
                        objWord = Nothing
                    Catch err As Exception
                    End Try
                    Return ""
                End Try

            ' Word-readable formats are opened directly and exported the same way as the RTF in
            ' the MSG branch, with the same rule for quitting Word.
            Case "DOC", "DOCX", "RTF", "TXT", "HTM", "HTML", "ODT", "MHT", "MHTML"

                Dim objWord As Object = Nothing
                Dim bWordRunning As Boolean = False

                Try

                    objWord = EventHandler.GetOrCreateCOMObject("Word.Application")
                    If Not objWord Is Nothing Then
                        If Not objWord.Documents Is Nothing Then
                            If objWord.Documents.count > 0 Then
                                bWordRunning = True
                            End If
                        End If
                    End If

                    If bIncludeTrackChanges Then
                        With objWord.Documents.Open(strOriginalFileDoc)
                            .Saved = True
                            .ExportAsFixedFormat(OutputFileName:=strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", _
                                     ExportFormat:=Word.WdExportFormat.wdExportFormatPDF, Item:=Word.WdExportItem.wdExportDocumentWithMarkup)
                            .Saved = True
                            .Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                        End With
                    Else
                        With objWord.Documents.Open(strOriginalFileDoc)
                            .Saved = True
                            .ExportAsFixedFormat(OutputFileName:=strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", _
                                     ExportFormat:=Word.WdExportFormat.wdExportFormatPDF, Item:=Word.WdExportItem.wdExportDocumentContent)
                            .Saved = True
                            .Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                        End With
                    End If
                    If bWordRunning = False Then
                        objWord.Quit(0)
                    End If
                    Try
                        objWord = Nothing
                    Catch err As Exception
                    End Try
                    Dim bResult1 As Boolean = False
                    Try
                        bResult1 = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bResult1 Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If

                Catch ex As Exception
                    Try
                        If Not objWord Is Nothing AndAlso Not bWordRunning Then
                            objWord.Quit(0)
                        End If
                    Catch
                    End Try
                    Try
                        objWord = Nothing
                    Catch err As Exception
                    End Try
                    Return ""
                End Try

            Case "PPT", "PPTX"

                Dim oPowerPoint As PowerPoint.Application = Nothing
                Dim oPresentation As PowerPoint.Presentation = Nothing

                Try

                    ' The application object is created from the class ID; unlike the Word and
                    ' Excel branches, this branch does not check for work already open and quits
                    ' PowerPoint in every outcome.
                    oPowerPoint = Activator.CreateInstance(System.Runtime.InteropServices.Marshal.GetTypeFromCLSID(New Guid("91493441-5A91-11CF-8700-00AA0060263B")))
                    System.Windows.Forms.Application.DoEvents()

                    Dim nVersionIdent As Integer = 0
                    Try
                        Dim sVersion As String = RedemptionCode.CheckString(oPowerPoint.Version)
                        ' The major version is the text before the first dot of Version, so 14.0
                        ' gives 14; an unreadable version leaves 0, and anything below 14 quits
                        ' and returns an empty string without converting.
                        nVersionIdent = CInt(sVersion.Substring(0, sVersion.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    If nVersionIdent < 14 Then
                        Try
                            If Not oPowerPoint Is Nothing Then
                                oPowerPoint.Quit()
                            End If
                            oPowerPoint = Nothing
                        Catch
                        End Try
                        Return ""
                    Else
                        With oPowerPoint.Presentations
                            ' Per the Presentations.Open argument order, the file is opened with
                            ' ReadOnly and Untitled set to msoFalse and WithWindow set to msoTrue.
                            oPresentation = .Open(strOriginalFileDoc, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue)
                            System.Windows.Forms.Application.DoEvents()
                            Try
                                ' Export errors are shown in a message box with the HRESULT in 0x
                                ' hex form and then ignored; whether a PDF came out is decided by
                                ' the file check at the end.
                                oPresentation.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", _
                                                                  PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, _
                                                                  PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                  PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, _
                                                                  PowerPoint.PpPrintOutputType.ppPrintOutputSlides, _
                                                                  Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                  Nothing, _
                                                                  PowerPoint.PpPrintRangeType.ppPrintAll, "", False, True, True, True, False)
                            Catch ex As Exception
                                MsgBox("damn you powerpoint " & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                            End Try
                            ' Messages are pumped after each step and the thread sleeps 500 ms
                            ' twice, adding about a second to every PowerPoint conversion.
                            System.Windows.Forms.Application.DoEvents()
                            Thread.Sleep(500)
                            Try
                                oPresentation.Close()
                            Catch
                            End Try
                            System.Windows.Forms.Application.DoEvents()
                            Try
                                oPowerPoint.Quit()
                            Catch
                            End Try
                            System.Windows.Forms.Application.DoEvents()
                            Thread.Sleep(500)
                        End With
                    End If

                Catch ex As Exception
                    Try
                        oPresentation = Nothing
                    Catch
                    End Try
                    Try
                        If Not oPowerPoint Is Nothing Then
                            Try
                                oPowerPoint.Quit()
                            Catch
                            End Try
                        End If
                        oPowerPoint = Nothing
                    Catch
                    End Try
                    Return ""
                End Try

                ' These clean-up steps run again after the success path, where PowerPoint has
                ' already been quit; a second Quit that throws is caught and ignored.
                Try
                    oPresentation = Nothing
                Catch
                End Try
                Try
                    If Not oPowerPoint Is Nothing Then
                        Try
                            oPowerPoint.Quit()
                        Catch
                        End Try
                    End If
                    oPowerPoint = Nothing
                Catch
                End Try
                Dim bResult As Boolean = False
                Try
                    bResult = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                Catch ex As Exception
                    Return ""
                End Try
                If bResult Then
                    Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                Else
                    Return ""
                End If
            Case "XLS", "XLSX", "CSV", "ODC", "ODS"

                Dim oE As Excel.Application = Nothing
                Dim oW As Excel.Workbook = Nothing
                Dim bExcelRunning As Boolean = False

                Try
                    ' bExcelRunning records whether Excel already had workbooks open; Excel is
                    ' quit and its COM object released only when it had none, while the workbook
                    ' is always closed without saving and released.
                    oE = EventHandler.GetOrCreateCOMObject("Excel.Application")
                    If Not oE Is Nothing Then
                        If Not oE.Workbooks Is Nothing Then
                            If oE.Workbooks.Count > 0 Then
                                bExcelRunning = True
                            End If
                        End If
                    End If

                    oW = oE.Workbooks.Open(strOriginalFileDoc)
                    oW.Saved = True
                    ' The PDF type and output name are the first two arguments, and 0 is passed as
                    ' the Quality argument.
                    oW.ExportAsFixedFormat(Excel.XlFixedFormatType.xlTypePDF, strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", 0)
                    oW.Saved = True
                    oW.Close(False)
                    Try
                        If Not oW Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oW)
                        End If
                        oW = Nothing
                    Catch ex As Exception
                    End Try
                    If bExcelRunning = False Then
                        oE.Quit()
                        Try
                            If Not oE Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oE)
                            End If
                            oE = Nothing
                        Catch ex As Exception
                        End Try
                    End If
                    Dim bResult As Boolean = False
                    Try
                        bResult = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bResult Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If

                Catch ex As Exception
                    Try
                        If Not oW Is Nothing Then
                            oW.Close(False)
                        End If
                    Catch
                    End Try
                    Try
                        If Not oW Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oW)
                        End If
                        oW = Nothing
                    Catch ex1 As Exception
                    End Try
                    Try
                        If Not oE Is Nothing AndAlso Not bExcelRunning Then
                            oE.Quit()
                        End If
                    Catch
                    End Try
                    Try
                        If Not oE Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oE)
                        End If
                        oE = Nothing
                    Catch ex1 As Exception
                    End Try
                    Return ""
                End Try

            Case Else
                ' Unlisted extensions, PDF among them, come back as the file path without
                ' conversion.
                strFileName = strOriginalFileDoc

        End Select

        Return strFileName

    End Function

    Friend Shared Sub SetAddinLocation()

    End Sub

    ''' <summary>
    ''' Moves sPath to the front of this process's PATH, dropping an existing copy found by a
    ''' case-insensitive search for sPath followed by a semicolon. For a PATH of A;B;C and sPath B,
    ''' the search text is A;B;C; and the result is B;A;C;, keeping the added trailing semicolon. An
    ''' empty sPath changes nothing, and only the process copy of PATH is changed.
    ''' </summary>
    Private Shared Sub AddPathToEnvPath(ByVal sPath As String)

        Dim sEnvPath As String
        Dim lPos1 As Integer
        Dim lPos2 As Integer
        Dim sPre As String = ""
        Dim sPost As String = ""

        Try
            If sPath <> "" Then
                ' Get the existing path    
                sEnvPath = Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
                sEnvPath = sEnvPath & ";"
                lPos1 = sEnvPath.ToLower.IndexOf((sPath & ";").ToLower)
                If lPos1 > -1 Then
                    lPos2 = sEnvPath.IndexOf(";", lPos1)
                    sPre = sEnvPath.Substring(0, lPos1)
                    Try
                        sPost = sEnvPath.Substring(lPos2 + 1)
                    Catch ex As Exception
                    End Try
                Else
                    sPre = sEnvPath
                    sPost = ""
                End If
                sEnvPath = sPath & ";" & sPre & sPost
                Environment.SetEnvironmentVariable("PATH", sEnvPath, EnvironmentVariableTarget.Process)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills four ByRef values: the site prefix, the SetSubject flag and, when that flag is 0, the
    ''' subject-line template and the AppendSubject flag, which are otherwise cleared. Each value is
    ''' looked for as a user setting, then a site setting, then the EmailSettings key in emails.ini
    ''' next to the console file, then in the Evlavel exe folder, and finally a default, with
    ''' **notset** marking not found between steps. The winning value is written back to the user
    ''' settings and usually to the site settings, so later calls stop at the first step.
    ''' </summary>
    Public Shared Sub SubjectLineSettings(ByRef strPrefix As String, ByRef strSS As String, _
    ByRef strSL As String, ByRef strSA As String)

        Dim lStatus As Integer
        Dim lStrLen As Integer
        Dim strModuleDefault As String
        Dim strModuleKey As String
        Dim strSetting As String
        Dim strValue As String
        Dim strConsole As String

        Dim oKHD As GalvoNix.KHData = Nothing
        If gbOffline = False Then
            oKHD = BL.DBManager.GetGalvoNixObject()
        End If
        If oKHD Is Nothing Then
            Exit Sub
        End If

        ' The exe folder with sam.ini appended and the console path are captured before the data
        ' object is killed; both serve only as templates for emails.ini paths by text replacement.
        strConsole = oKHD.EvlavelExePath()
        If Strings.Right(strConsole, 1) <> "\" Then
            strConsole = strConsole & "\"
        End If
        strConsole = strConsole & "sam.ini"

        strValue = oKHD.EvlavelConsole

        BL.DBManager.KillKHDataObject(oKHD)
        oKHD = Nothing

        'Prefix---------------------------------------------------------------------------------

        strPrefix = KHCommonControls.SharedProc.GetConfigurationSetting("Site_PREFIX", "**notset**")
        ' The prefix falls back from the flat Site_PREFIX key to the PREFIX key of the Site
        ' section with an empty default, and it is resolved whatever SetSubject holds.
        If strPrefix = "**notset**" Then
            strPrefix = KHCommonControls.SharedProc.GetConfigurationSetting("Site", "PREFIX", String.Empty, False)
        End If

        '--------------------Set Subject----------------------------------------------------------

        strSS = KHCommonControls.SharedProc.GetUserSetting("SetSubject", "**notset**")
        If strSS = "**notset**" Then
            strSS = KHCommonControls.SharedProc.GetConfigurationSetting("Site_SetSubject", "**notset**")
            If strSS <> "**notset**" Then
                KHCommonControls.SharedProc.SetUserSetting("SetSubject", strSS)
            End If
        End If
#Region "End Legacy code"
        ' The INI fallback runs only when neither a user nor a site setting exists. The first file
        ' is the console path with console.ini changed to emails.ini, read with an empty default;
        ' only if that gives nothing is emails.ini in the exe folder read, this time defaulting to
        ' 0.
        If strSS = "**notset**" Then
            strSS = Space(256)
            lStrLen = 256
            strModuleDefault = "EmailSettings"
            strModuleKey = "SetSubject"
            strSetting = ""
            ' The return value is the count of characters copied into the 256-space buffer, and
            ' Substring keeps only those; an INI value of 0 returns 1 and the buffer is cut to the
            ' text 0.
            lStatus = GetPrivateProfileString(strModuleDefault, strModuleKey, strSetting, strSS, lStrLen, Replace(strValue, "console.ini", "emails.ini"))
            Try
                strSS = strSS.Substring(0, lStatus)
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(strSS) Then
                strSS = ""
            End If
            If strSS = "" Then
                strSS = Space(256)
                lStrLen = 256
                strModuleDefault = "EmailSettings"
                strModuleKey = "SetSubject"
                strSetting = "0"
                lStatus = GetPrivateProfileString(strModuleDefault, strModuleKey, strSetting, strSS, lStrLen, Replace(strConsole, "sam.ini", "emails.ini"))
                Try
                    strSS = strSS.Substring(0, lStatus)
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(strSS) Then
                    strSS = ""
                End If
            End If
            ' Any INI result, even an empty one, replaces the sentinel and is saved as both the
            ' user and the site value.
            If strSS <> "**notset**" Then
                KHCommonControls.SharedProc.SetUserSetting("SetSubject", strSS)
                KHCommonControls.SharedProc.SetConfigurationSetting("Site_SetSubject", strSS)
            End If
        End If
#End Region
        If strSS = "**notset**" Then
            strSS = "0"
            KHCommonControls.SharedProc.SetUserSetting("SetSubject", strSS)
            KHCommonControls.SharedProc.SetConfigurationSetting("Site_SetSubject", strSS)
        End If

        ' The template and the append flag are looked up only when SetSubject is 0; any other
        ' value clears both outputs.
        If strSS = "0" Then
            '--------------------Subject Line---------------------------------------------------------

            strSL = KHCommonControls.SharedProc.GetUserSetting("SubjectLine", "**notset**")
            If strSL = "**notset**" Then
                strSL = KHCommonControls.SharedProc.GetConfigurationSetting("Site_SubjectLine", "**notset**")
                If strSL <> "**notset**" Then
                    KHCommonControls.SharedProc.SetUserSetting("SubjectLine", strSL)
                End If
            End If
            ' The template uses the same two-file INI fallback, with an empty default in both
            ' reads, so a key missing from both files stores an empty template.
            If strSL = "**notset**" Then
                strSL = Space(256)
                lStrLen = 256
                strModuleDefault = "EmailSettings"
                strModuleKey = "SubjectLine"
                strSetting = ""
                lStatus = GetPrivateProfileString(strModuleDefault, strModuleKey, strSetting, strSL, lStrLen, Replace(strValue, "console.ini", "emails.ini"))
                Try
                    strSL = strSL.Substring(0, lStatus)
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(strSL) Then
                    strSL = ""
                End If
                If strSL = "" Then
                    strSL = Space(256)
                    lStrLen = 256
                    strModuleDefault = "EmailSettings"
                    strModuleKey = "SubjectLine"
                    strSetting = ""
                    lStatus = GetPrivateProfileString(strModuleDefault, strModuleKey, strSetting, strSL, lStrLen, Replace(strConsole, "sam.ini", "emails.ini"))
                    Try
                        strSL = strSL.Substring(0, lStatus)
                    Catch ex As Exception
                    End Try
                    If String.IsNullOrEmpty(strSL) Then
                        strSL = ""
                    End If
                End If
                If strSL <> "**notset**" Then
                    KHCommonControls.SharedProc.SetUserSetting("SubjectLine", strSL)
                    KHCommonControls.SharedProc.SetConfigurationSetting("Site_SubjectLine", strSL)
                End If
            End If
            If strSL = "**notset**" Then
                strSL = ""
                KHCommonControls.SharedProc.SetUserSetting("SubjectLine", strSL)
                KHCommonControls.SharedProc.SetConfigurationSetting("Site_SubjectLine", strSL)
            End If
            '-------------strAppendSubject------------------------------------------------------------

            strSA = KHCommonControls.SharedProc.GetUserSetting("AppendSubject", "**notset**")
            If strSA = "**notset**" Then
                strSA = KHCommonControls.SharedProc.GetConfigurationSetting("Site_AppendSubject", "**notset**")
                If strSA <> "**notset**" Then
                    KHCommonControls.SharedProc.SetUserSetting("AppendSubject", strSA)
                End If
            End If
            ' AppendSubject uses the same two-file fallback with the second read defaulting to 1,
            ' so a key missing from both files ends up as 1.
            If strSA = "**notset**" Then
                strSA = Space(256)
                lStrLen = 256
                strModuleDefault = "EmailSettings"
                strModuleKey = "AppendSubject"
                strSetting = ""
                lStatus = GetPrivateProfileString(strModuleDefault, strModuleKey, strSetting, strSA, lStrLen, Replace(strValue, "console.ini", "emails.ini"))
                Try
                    strSA = strSA.Substring(0, lStatus)
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(strSA) Then
                    strSA = ""
                End If
                If strSA = "" Then
                    strSA = Space(256)
                    lStrLen = 256
                    strModuleDefault = "EmailSettings"
                    strModuleKey = "AppendSubject"
                    strSetting = "1"
                    lStatus = GetPrivateProfileString(strModuleDefault, strModuleKey, strSetting, strSA, lStrLen, Replace(strConsole, "sam.ini", "emails.ini"))
                    Try
                        strSA = strSA.Substring(0, lStatus)
                    Catch ex As Exception
                    End Try
                    If String.IsNullOrEmpty(strSA) Then
                        strSA = ""
                    End If
                End If
                If strSA <> "**notset**" Then
                    KHCommonControls.SharedProc.SetUserSetting("AppendSubject", strSA)
                    KHCommonControls.SharedProc.SetConfigurationSetting("Site_AppendSubject", strSA)
                End If
            End If
            If strSA = "**notset**" Then
                strSA = "1"
                KHCommonControls.SharedProc.SetUserSetting("AppendSubject", strSA)
                KHCommonControls.SharedProc.SetConfigurationSetting("Site_AppendSubject", strSA)
            End If

        Else
            strSL = ""
            strSA = ""
        End If

        ' The template is flattened to one line: each CR LF pair becomes a space, then any lone CR
        ' or LF is removed, so A CR LF B gives A B while A LF B gives AB.
        strSL = strSL.Replace(vbNewLine, " ").Replace(vbCr, "").Replace(vbLf, "")

    End Sub

    ''' <summary>
    ''' Writes all three values as user settings every time, but writes a site setting only where
    ''' none exists yet, so the first save seeds the site defaults and later saves leave them alone.
    ''' </summary>
    Public Shared Sub SaveSubjectLineSettings(ByVal strSS As String, ByVal strSL As String, ByVal strSA As String)

        KHCommonControls.SharedProc.SetUserSetting("SetSubject", strSS)
        If KHCommonControls.SharedProc.GetConfigurationSetting("Site_SetSubject", "**notset**") = "**notset**" Then
            KHCommonControls.SharedProc.SetConfigurationSetting("Site_SetSubject", strSS)
        End If
        KHCommonControls.SharedProc.SetUserSetting("SubjectLine", strSL)
        If KHCommonControls.SharedProc.GetConfigurationSetting("Site_SubjectLine", "**notset**") = "**notset**" Then
            KHCommonControls.SharedProc.SetConfigurationSetting("Site_SubjectLine", strSL)
        End If
        KHCommonControls.SharedProc.SetUserSetting("AppendSubject", strSA)
        If KHCommonControls.SharedProc.GetConfigurationSetting("Site_AppendSubject", "**notset**") = "**notset**" Then
            KHCommonControls.SharedProc.SetConfigurationSetting("Site_AppendSubject", strSA)
        End If

    End Sub

    ''' <summary>
    ''' Builds the default subject line for a matter. SubjectLineSettings supplies the prefix and
    ''' template and returns AppendSubject through strSA, then the resource statement GetSubjectLine
    ''' runs with the matter code, prefix and template as %01, %02 and %03. The first row's
    ''' SubjectLine is the result, with a null read as empty. An empty template, which includes
    ''' SetSubject not being 0, skips the query and returns an empty string, as do a missing data
    ''' object and an empty result.
    ''' </summary>
    Public Shared Function GetDefaultSubjectLine(ByVal sMatterCode As String, ByRef strSA As String) As String

        Dim strPrefix As String = String.Empty
        Dim strSA2 As String = String.Empty
        Dim strSL As String = String.Empty
        strSA = String.Empty
        SubjectLineSettings(strPrefix, strSA2, strSL, strSA)

        Dim oKHD As GalvoNix.KHData = BL.DBManager.GetGalvoNixObject()
        If oKHD Is Nothing Then
            Return ""
        End If

        If strSL <> "" Then
            Dim sSQLStatement As String = GetSQLStatement("GetSubjectLine", sMatterCode, strPrefix, strSL)
            Dim oDS As DataSet = oKHD.FillDataSetFromStatementWithoutTransaction(sSQLStatement)

            ' A result with no tables or no rows returns empty text; GC.Collect is forced on both
            ' paths before the data object is killed.
            If oDS.Tables.Count = 0 Then
                oDS = Nothing
                System.GC.Collect()
                BL.DBManager.KillKHDataObject(oKHD)
                oKHD = Nothing
                Return ""
            End If

            If oDS.Tables(0).Rows.Count = 0 Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                System.GC.Collect()
                BL.DBManager.KillKHDataObject(oKHD)
                oKHD = Nothing
                Return ""
            End If
            Dim oRow As DataRow = oDS.Tables(0).Rows(0)

            Try
                If Not IsDBNull(oRow.Item("SubjectLine")) Then
                    strSL = oRow.Item("SubjectLine")
                Else
                    strSL = ""
                End If
            Catch ex As Exception
            End Try

        End If
        strSL = strSL.Replace(vbNewLine, " ").Replace(vbCr, "").Replace(vbLf, "")
        BL.DBManager.KillKHDataObject(oKHD)
        oKHD = Nothing
        Return strSL

    End Function
    ''' <summary>
    ''' Returns the site prefix by the same two-key lookup SubjectLineSettings uses, or an empty
    ''' string when no data object can be made.
    ''' </summary>
    Public Shared Function GetSitePrefix() As String
        Dim oKHD As GalvoNix.KHData = BL.DBManager.GetGalvoNixObject()
        If oKHD Is Nothing Then
            Return ""
        End If
        Dim strPrefix As String
        Dim strConsole As String = oKHD.EvlavelExePath()
        If Strings.Right(strConsole, 1) <> "\" Then
            strConsole = strConsole & "\"
        End If
        strConsole = strConsole & "sam.ini"
        Dim strValue As String = oKHD.EvlavelConsole
        BL.DBManager.KillKHDataObject(oKHD)
        oKHD = Nothing
        strPrefix = KHCommonControls.SharedProc.GetConfigurationSetting("Site_PREFIX", "**notset**")
        If strPrefix = "**notset**" Then
            strPrefix = KHCommonControls.SharedProc.GetConfigurationSetting("Site", "PREFIX", String.Empty, False)
        End If
        Return strPrefix
    End Function
    ''' <summary>
    ''' Encodes text for HTML by keeping letters and digits in the a-z, A-Z and 0-9 ranges plus a
    ''' short list of punctuation and writing every other character as a decimal entity &amp;#n;
    ''' from AscW. For example a &amp; b's becomes a &amp;#38; b&amp;#39;s. Nothing or an empty
    ''' string returns empty.
    ''' </summary>
    Public Shared Function HTMLEncode(ByVal sOriginal As String) As String

        Dim strReturn As String = ""
        Dim strInput As String = ""

        If String.IsNullOrEmpty(sOriginal) Then
            Return ""
        End If

        For sChar As Integer = 0 To sOriginal.Length - 1
            strInput = sOriginal.Substring(sChar, 1)
            Select Case True
                Case strInput >= "a" And strInput <= "z"
                    strReturn = strReturn & strInput
                Case strInput >= "A" And strInput <= "Z"
                    strReturn = strReturn & strInput
                Case strInput >= "0" And strInput <= "9"
                    strReturn = strReturn & strInput
                Case strInput = " "
                    strReturn = strReturn & strInput
                Case strInput = "."
                    strReturn = strReturn & strInput
                Case strInput = ","
                    strReturn = strReturn & strInput
                Case strInput = "("
                    strReturn = strReturn & strInput
                Case strInput = ")"
                    strReturn = strReturn & strInput
                Case strInput = "+"
                    strReturn = strReturn & strInput
                Case strInput = "-"
                    strReturn = strReturn & strInput
                Case strInput = "="
                    strReturn = strReturn & strInput
                Case strInput = "#"
                    strReturn = strReturn & strInput
                Case strInput = "$"
                    strReturn = strReturn & strInput
                Case strInput = "£"
                    strReturn = strReturn & strInput
                Case strInput = "!"
                    strReturn = strReturn & strInput
                Case strInput = "?"
                    strReturn = strReturn & strInput
                Case Else
                    strReturn = strReturn & "&#" & AscW(strInput).ToString & ";"
            End Select
        Next

        ' The CR LF pair is replaced before the single codes so it yields one <br> rather than
        ' two; the entity for U+FFFD, the Unicode replacement character, then becomes a plain
        ' space.
        strReturn = strReturn.Replace("&#13;&#10;", "<br>")
        strReturn = strReturn.Replace("&#13;", "<br>")
        strReturn = strReturn.Replace("&#10;", "<br>")
        strReturn = strReturn.Replace("&#65533;", " ")

        Return strReturn

    End Function

    ''' <summary>
    ''' Posts a message to a window, retrying every 200 ms until PostMessage returns non-zero, 25
    ''' attempts have been made or 5 seconds have passed, whichever comes first; lParam is always 0.
    ''' Returns True once a post succeeds. With 25 attempts and 200 ms sleeps the two limits nearly
    ''' coincide, so at most about 5 seconds are spent.
    ''' </summary>
    Public Shared Function TryToPostMessage(ByVal nHandle As Integer, ByVal nMessage As Integer, ByVal nParm As Integer) As Boolean

        Dim nReturn As Integer
        Dim dTimeStart As Date
        Dim nStuckInALoop As Integer = 25

        dTimeStart = Now()

        Do While DateDiff(DateInterval.Second, dTimeStart, Now()) < 5 And nStuckInALoop > 0

            nReturn = 0
            nStuckInALoop = nStuckInALoop - 1
            Try
                nReturn = PostMessage(nHandle, nMessage, nParm, 0)
            Catch ex As Exception
            End Try
            If nReturn <> 0 Then
                Exit Do
            End If
            Thread.Sleep(200)
        Loop
        If nReturn = 0 Then
            Return False
        Else

            Return True
        End If

    End Function
    ''' <summary>
    ''' Asks a running KHFramework process to open a diary entry by posting message 4097 with the
    ''' diary ID as wParam. The target is the first KHFramework process, or KHFramework.vshost if
    ''' there is none, that runs in this session and is not this process; if none matches, nothing
    ''' is sent and the user is not told. A zero ID only shows a message box.
    ''' </summary>
    Public Shared Sub OpenFrameworkDiaryID(ByVal nDiaryID As Integer)
        If nDiaryID = 0 Then
            MsgBox("Cannot establish Action ID. This message may have been deleted from the Case Diary since it has been assigned.", _
                MsgBoxStyle.Information, "Cannot navigate to Diary")
            Exit Sub
        End If
        ' we need to send a message to the framework
        Dim Current As Process
        Dim CurrentId As Integer
        Current = Process.GetCurrentProcess()
        CurrentId = Current.Id

        Dim framework As Process
        Dim iCnt As Integer
        Dim fwarr() As Process

        framework = Nothing
        iCnt = 0
        fwarr = Process.GetProcessesByName("KHFramework")
        ' The .vshost name is tried only when no plain KHFramework process exists at all, not when
        ' all the plain ones belong to other sessions.
        If fwarr.Length = 0 Then
            fwarr = Process.GetProcessesByName("KHFramework.vshost")
        End If

        Do Until iCnt >= fwarr.Length

            ' Must be on the same desktop
            ' Cannot use a framework which is already the current process
            If (fwarr(iCnt).SessionId = Current.SessionId) AndAlso (fwarr(iCnt).Id <> CurrentId) Then
                framework = fwarr(iCnt)
                Exit Do
            End If
            iCnt = iCnt + 1
        Loop

        If Not framework Is Nothing Then
            Dim [handles] As List(Of IntPtr) = EnumerateProcessWindowHandles(framework.Id)
            For Each windowHandle As IntPtr In [handles]
                Dim strWinText As New System.Text.StringBuilder(256)
                GetWindowText(windowHandle, strWinText, strWinText.Capacity)
                ' The first thread window whose title contains "evlavel", in any case, gets the
                ' message; if none matches, the main window is used. Titles are read up to 256
                ' characters.
                If strWinText.ToString.ToLower.IndexOf("evlavel") > -1 Then
                    TryToPostMessage(windowHandle, 4097, nDiaryID)
                    Exit Sub
                End If
            Next
            TryToPostMessage(framework.MainWindowHandle, 4097, nDiaryID)
        End If

    End Sub
    ''' <summary>
    ''' Produces a 32-character lower-case hex MD5 of a normalised form of the text, so bodies that
    ''' differ only in cid: references, bracketed mailto, http or ftp links, spaces, line breaks or
    ''' punctuation hash the same. Nothing is treated as empty text, and the normalised text is
    ''' turned into bytes with Encoding.Default before hashing.
    ''' </summary>
    Public Shared Function GetHashKey(ByVal sOriginal As String) As String
        If String.IsNullOrEmpty(sOriginal) Then
            sOriginal = ""
        End If
        ' Each case-sensitive cid: token is cut from its start up to, but not including, the next
        ' space or CR LF; if neither follows, everything from cid: to the end is dropped. For
        ' example see cid:img1 here becomes see  here, with two spaces.
        Dim nPos As Integer = sOriginal.IndexOf("cid:")
        Dim sNew As String
        Do While nPos > -1
            sNew = sOriginal.Substring(0, nPos)
            Do While nPos < sOriginal.Length
                If sOriginal.Substring(nPos, 1) = " " Then
                    sNew = sNew & sOriginal.Substring(nPos)
                    Exit Do
                End If
                If nPos < sOriginal.Length - 1 Then
                    If sOriginal.Substring(nPos, 2) = vbNewLine Then
                        sNew = sNew & sOriginal.Substring(nPos)
                        Exit Do
                    End If
                End If
                nPos += 1
            Loop
            sOriginal = sNew
            nPos = sOriginal.IndexOf("cid:")
        Loop
        ' Bracketed links are removed whole, from the < through the next >, matching
        ' case-insensitively; a <mailto: with no closing > ends that loop and the rest of the text
        ' stays.
        nPos = sOriginal.IndexOf("<mailto:", 0, StringComparison.CurrentCultureIgnoreCase)
        Do While nPos > -1
            sNew = sOriginal.Substring(0, nPos)
            nPos = sOriginal.IndexOf(">", nPos)
            If nPos < 0 Then
                Exit Do
            End If
            sOriginal = sNew & sOriginal.Substring(nPos + 1)
            nPos = sOriginal.IndexOf("<mailto:", 0, StringComparison.CurrentCultureIgnoreCase)
        Loop
        nPos = sOriginal.IndexOf("<http", 0, StringComparison.CurrentCultureIgnoreCase)
        Do While nPos > -1
            sNew = sOriginal.Substring(0, nPos)
            nPos = sOriginal.IndexOf(">", nPos)
            If nPos < 0 Then
                Exit Do
            End If
            sOriginal = sNew & sOriginal.Substring(nPos + 1)
            nPos = sOriginal.IndexOf("<http", 0, StringComparison.CurrentCultureIgnoreCase)
        Loop
        nPos = sOriginal.IndexOf("<ftp", 0, StringComparison.CurrentCultureIgnoreCase)
        Do While nPos > -1
            sNew = sOriginal.Substring(0, nPos)
            nPos = sOriginal.IndexOf(">", nPos)
            If nPos < 0 Then
                Exit Do
            End If
            sOriginal = sNew & sOriginal.Substring(nPos + 1)
            nPos = sOriginal.IndexOf("<ftp", 0, StringComparison.CurrentCultureIgnoreCase)
        Loop
        ' After the removals, CR LF pairs and spaces are dropped, then only characters in the a-z,
        ' A-Z and 0-9 ranges are kept, so Hi, all! becomes Hiall.
        sOriginal = sOriginal.Replace(vbNewLine, "")
        sOriginal = sOriginal.Replace(" ", "")

        Dim sb1 As New StringBuilder ' For the alphanumeric characters

        For sChar As Integer = 0 To sOriginal.Length - 1
            Dim sInput As String = sOriginal.Substring(sChar, 1)
            If sInput >= "a" And sInput <= "z" Then
                sb1.Append(sInput)
            ElseIf sInput >= "A" And sInput <= "Z" Then
                sb1.Append(sInput)
            ElseIf sInput >= "0" And sInput <= "9" Then
                sb1.Append(sInput)
            End If
        Next
        sOriginal = sb1.ToString

        ' Each of the 16 hash bytes is written as two lower-case hex digits, giving the
        ' 32-character key.
        Dim oSB As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
        Dim hash() As Byte = oSB.ComputeHash(System.Text.Encoding.Default.GetBytes(sOriginal))
        Dim checksumstring As New StringBuilder()
        For Each b As Byte In hash
            checksumstring.Append(b.ToString("x2"))
        Next
        Return checksumstring.ToString()

    End Function
    ''' <summary>
    ''' Cached bitmap; it stays Nothing until the resource loads, so a failed load is tried again on
    ''' the next read.
    ''' </summary>
    Private Shared moCircle56 As Bitmap
    ''' <summary>
    ''' Loads the embedded DalvaNia.KHCircle56.png once and caches it. The image is copied into a
    ''' new Bitmap inside Using, so the copy does not depend on the stream, which GDI+ otherwise
    ''' needs open for the bitmap's lifetime, and the stream can then be closed. When the resource
    ''' is missing, the stream is Nothing, the Close call raises, and the Catch makes the property
    ''' return Nothing without caching.
    ''' </summary>
    Public Shared ReadOnly Property Circle56() As Bitmap
        Get
            If Not moCircle56 Is Nothing Then
                Return moCircle56
            End If
            Dim oImportStream As IO.Stream = Nothing
            Dim oBitmap As Bitmap = Nothing
            Try
                oImportStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DalvaNia.KHCircle56.png")
                If Not oImportStream Is Nothing Then
                    Using oSource As New Bitmap(oImportStream)
                        oBitmap = New Bitmap(oSource)
                    End Using
                End If
                oImportStream.Close()
                oImportStream.Dispose()
                moCircle56 = oBitmap
                Return moCircle56
            Catch
            End Try
            Return Nothing
        End Get
    End Property

    Private Shared moOpen32 As Bitmap
    ''' <summary>
    ''' Same load, copy and cache steps as Circle56, for DalvaNia.Open32.png, kept in moOpen32.
    ''' </summary>
    Public Shared ReadOnly Property Open32() As Bitmap
        Get
            If Not moOpen32 Is Nothing Then
                Return moOpen32
            End If
            Dim oImportStream As IO.Stream = Nothing
            Dim oBitmap As Bitmap = Nothing
            Try
                oImportStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DalvaNia.Open32.png")
                If Not oImportStream Is Nothing Then
                    Using oSource As New Bitmap(oImportStream)
                        oBitmap = New Bitmap(oSource)
                    End Using
                End If
                oImportStream.Close()
                oImportStream.Dispose()
                moOpen32 = oBitmap
                Return moOpen32
            Catch
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Clears with no age limit: every file and subfolder is deleted whatever its age, and the
    ''' folder itself goes only when bDeleteFolderItself is True.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)
        ClearFolder(sPath, bDeleteFolderItself, 0)
    End Sub
    ''' <summary>
    ''' Deletes the files in sPath, then clears each subfolder recursively with the same limit, then
    ''' optionally removes sPath. With nOnlyIfOlderThanXHours above 0, one file written more
    ''' recently than that many hours makes this call return before deleting anything, and each
    ''' subfolder is judged on its own files. With a limit of 2, a file written 90 minutes ago puts
    ''' its last-write time plus 2 hours after now, so the whole level is kept.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean, ByVal nOnlyIfOlderThanXHours As Integer)

        If Not Directory.Exists(sPath) Then
            Exit Sub
        End If

        ' We must do all the file stuff before all the folder as we will want to
        '  check if any file is LESS THAN an hour old and if it is then exit without
        '  deleting ANYTHING at all

        Dim oFiles As System.Collections.Generic.IEnumerable(Of String) = Directory.EnumerateFiles(sPath)
        Dim arFiles As New List(Of String)
        Dim nFCounter As Integer = 0
        Do While nFCounter < oFiles.Count
            If nOnlyIfOlderThanXHours > 0 Then
                Try
                    ' A file whose write time cannot be read still goes into the list and is later
                    ' deleted, as if it were old enough.
                    If File.GetLastWriteTime(oFiles(nFCounter)).AddHours(nOnlyIfOlderThanXHours) > Date.Now Then
                        Exit Sub
                    End If
                Catch
                End Try
            End If
            arFiles.Add(oFiles(nFCounter))
            nFCounter = nFCounter + 1
        Loop

        nFCounter = 0
        Do While nFCounter < arFiles.Count
            Try
                ' Each file is deleted through DeleteFileHard in its own Try, so one locked file
                ' does not stop the rest.
                GarlaZo.NetworkSecurity.DeleteFileHard(arFiles(nFCounter))
            Catch ex As Exception
            End Try
            nFCounter = nFCounter + 1
        Loop

        Dim oFoldersA As System.Collections.Generic.IEnumerable(Of String) = Directory.EnumerateDirectories(sPath)
        Dim arFolders As New List(Of String)

        Dim nDCounter As Integer = 0
        Do While nDCounter < oFoldersA.Count
            arFolders.Add(oFoldersA(nDCounter))
            nDCounter = nDCounter + 1
        Loop

        nDCounter = 0
        Do While nDCounter < arFolders.Count
            Try
                ' Subfolders are always cleared and then deleted themselves, whatever
                ' bDeleteFolderItself says for this level.
                ClearFolder(arFolders(nDCounter), True, nOnlyIfOlderThanXHours)
            Catch ex As Exception
            End Try
            nDCounter = nDCounter + 1
        Loop

        Try
            ' With an age limit, the folder is removed only when nothing is left below it.
            If bDeleteFolderItself Then
                Directory.Delete(sPath, nOnlyIfOlderThanXHours = 0)
            End If
        Catch ex As Exception
        End Try

    End Sub
#End Region
#Region "Subject Line Code"
    ''' <summary>
    ''' Decides whether an attachment, identified by its DiaryAttachments track reference, may be
    ''' attached, and sets bCheckedOut to True only when it is checked out and the user answers No
    ''' to the warning. When the current handler holds the checkout and the file type is not one of
    ''' the listed document and spreadsheet types, the checkout is ignored unless a copy in the
    ''' MoveActionTemp folder exists and is in use. A checkout by anyone else always brings up the
    ''' prompt naming that handler.
    ''' </summary>
    Public Shared Sub CheckCheckout(ByVal nTrackReference As Integer, ByRef bCheckedOut As Boolean)

        Dim sCheckHandlerCode As String = String.Empty
        Dim sCheckHandlerName As String = String.Empty
        Dim sFilePath As String = String.Empty

        ' The track reference is an Integer, so the concatenation adds only digits; RTRIM and
        ' ISNULL turn a missing name or path into an empty string rather than a null.
        Dim sSQL As String = vbNewLine _
            & "SELECT RTRIM(ISNULL([DAC].[Handler], ''))  AS [HandlerCode], " & vbNewLine _
            & "       RTRIM(ISNULL([HN].[NAME], ''))      AS [NAME]," & vbNewLine _
            & "       RTRIM(ISNULL([DAT].[FILEPATH], '')) AS [FILEPATH]" & vbNewLine _
            & "  FROM [dbo].[DiaryAttachmentCheckouts] [DAC]" & vbNewLine _
            & "       INNER JOIN [dbo].[DiaryAttachments] [DAT]" & vbNewLine _
            & "               ON [DAT].[TrackReference] = [DAC].[TrackReference]" & vbNewLine _
            & "       LEFT OUTER JOIN [dbo].[HandlerNames] [HN]" & vbNewLine _
            & "                    ON [HN].[CODE] = [DAC].[Handler]" & vbNewLine _
            & " WHERE [DAC].[TrackReference] = " & nTrackReference.ToString

        Dim oDS As DataSet = Nothing
        Dim oKHD As GalvoNix.KHData = BL.DBManager.GetGalvoNixObject()
        Try
            oDS = oKHD.FillDataSetFromStatementWithoutTransaction(sSQL)
            If Not oDS Is Nothing Then
                If Not oDS.Tables Is Nothing Then
                    If oDS.Tables.Count > 0 Then
                        If Not oDS.Tables(0).Rows Is Nothing Then
                            If oDS.Tables(0).Rows.Count > 0 Then
                                Dim oRow As DataRow = oDS.Tables(0).Rows(0)
                                sCheckHandlerCode = oRow.Item("HandlerCode")
                                sCheckHandlerName = oRow.Item("NAME")
                                sFilePath = oRow.Item("FILEPATH")
                            End If
                        End If
                    End If
                End If
            End If
        Catch
        Finally
            If Not oDS Is Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
        End Try

        ' Check whether the file is actually open

        If Not String.IsNullOrEmpty(sCheckHandlerCode) Then
            ' This check applies only to the current handler's own checkout: a .pdf with no copy
            ' in LocalAppData\Evlavel\KHFramework\Temp\MoveActionTemp, or a copy that is not in
            ' use, is treated as not checked out, while listed types such as .docx stay checked
            ' out.
            If sCheckHandlerCode = oKHD.CurrentHandlerCode Then
                Try
                    Dim sExtension As String = System.IO.Path.GetExtension(sFilePath).ToLower
                    Select Case sExtension
                        Case ".doc", ".docx", ".txt", ".rtf", _
                            ".xls", ".xlsx", ".csv", _
                            ".odc", ".ods"
                        Case Else
                            Dim sChangesToSave As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
                            sChangesToSave = System.IO.Path.Combine(sChangesToSave, "Evlavel", "KHFramework", "Temp", "MoveActionTemp")
                            sChangesToSave = System.IO.Path.Combine(sChangesToSave, System.IO.Path.GetFileName(sFilePath))

                            If Not System.IO.File.Exists(sChangesToSave) Then
                                sCheckHandlerCode = String.Empty
                            Else
                                If Not GarlaZo.NetworkSecurity.FileIsInUse(sChangesToSave) Then
                                    sCheckHandlerCode = String.Empty
                                End If
                            End If
                    End Select
                Catch
                End Try
            End If
        End If

        ' If they have is checked out 

        If Not String.IsNullOrEmpty(sCheckHandlerCode) Then
            Dim sFMessage As String
            If sCheckHandlerCode = oKHD.CurrentHandlerCode Then
                sFMessage = "You are currently working on this document. You should save your changes and close the document before you try to attach it." & vbNewLine _
                    & vbNewLine _
                    & "Do you want to attach it anyway?"
            Else
                sFMessage = "%01 is currently working on this document. You should ask them to save their changes and close the document before you try to attach it." & vbNewLine _
                    & vbNewLine _
                    & "Do you want to attach it anyway?"
                sFMessage = sFMessage.Replace("%01", sCheckHandlerName)
            End If

            Dim oOptions As New List(Of String)
            oOptions.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' No is the default button, so pressing Enter keeps the attachment blocked; Yes falls
            ' through and reports the attachment as not checked out.
            If MsgBox(sFMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Document appears to be checked out") = MsgBoxResult.No Then
                bCheckedOut = True
                If Not oKHD Is Nothing Then
                    BL.DBManager.KillKHDataObject(oKHD)
                End If
                Exit Sub
            End If
        End If

        If Not oKHD Is Nothing Then
            BL.DBManager.KillKHDataObject(oKHD)
        End If
        bCheckedOut = False

    End Sub

    ''' <summary>
    ''' Hex digit characters, indexed by a value from 0 to 15.
    ''' </summary>
    Private Shared sHexDigits() As String = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
    ''' <summary>
    ''' Formats an HRESULT as 0x followed by exactly eight upper-case hex digits. A negative value
    ''' is widened to Int64 and its upper 32 bits cleared by the Xor, leaving the unsigned 32-bit
    ''' value, and digits are then peeled off the low end. For example -2147467259 becomes
    ''' 2147500037 and then 0x80004005, while 0 skips the loop and is padded to 0x00000000.
    ''' </summary>
    Public Shared Function ConvertHResultToHexString(ByVal nHResult As Integer) As String
        Dim lValue As Int64 = nHResult
        Dim lBase As Int64
        Dim sHexString As String = String.Empty

        If lValue < 0 Then
            lValue = lValue Xor &HFFFFFFFF00000000
        End If

        Do While lValue > 0
            lBase = lValue Mod 16
            sHexString = sHexDigits(lBase) & sHexString
            lValue = lValue - lBase
            lValue = lValue \ 16
        Loop

        Do While Len(sHexString) < 8
            sHexString = "0" & sHexString
        Loop
        sHexString = "0x" & sHexString
        Return sHexString
    End Function
#End Region

End Class
