' Holds process-wide settings and helpers in Shared fields. Settings such as the Azure Blob
' Storage account and folders, the site GUID, the matter label, the read-only flag and the naming
' method are read once through GetConfigurationSetting and cached. A cache field holding Nothing,
' empty or 0 means "not loaded yet". ResetSettings returns the Azure and site-GUID caches to that
' state so their next read goes back to configuration. The temp-folder, 32Bit and UNC helpers
' build and cache paths, and the two diary methods set the ATTACHMENTS flag around stored
' procedure calls. Most failures are swallowed and become defaults, empty strings, 0 or Nothing.
Imports GalvoNix.KHData
Imports KHCommonControls.SharedProc

Friend Class Globals
    ''' <summary>
    ''' ANSI form of the Windows API that maps a local drive name such as "X:" to its remote name.
    ''' It writes into the caller's string buffer, takes the buffer size by reference and returns 0
    ''' on success. GetUNCPath is its only caller here.
    ''' </summary>
    Private Declare Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer

    ''' <summary>
    ''' Tri-state cache for MakeFileReadonlyWhenComplete: 0 means not read yet, 1 means on and 2
    ''' means off. ResetSettings does not clear it, so the first value read lasts while the class is
    ''' loaded.
    ''' </summary>
    Private Shared mnMakeFileReadonlyWhenComplete As Integer = 0
    ''' <summary>
    ''' Nothing means not loaded. Once DocumentNamingMethod fills it, it is never cleared here.
    ''' </summary>
    Private Shared msDocumentNamingMethod As String = Nothing
    ''' <summary>
    ''' Empty until EvlavelTempFolderPath has created every level of the path. Only then is the full
    ''' path stored, so a failed build is retried on the next read.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String = String.Empty
    Private Shared msFrameworkTempFolderPath As String = String.Empty
    ''' <summary>
    ''' Empty means not loaded. Once the getter has run it holds either the configured label or
    ''' "Matter".
    ''' </summary>
    Private Shared msMatterLabel As String = String.Empty

    ''' <summary>
    ''' Same encoding as mnMakeFileReadonlyWhenComplete: 0 not loaded, 1 on, 2 off. The
    ''' UseAzureBlobStorage setter and ResetSettings put it back to 0, and
    ''' SetAzureBlobStorageWithoutUpdate sets it directly.
    ''' </summary>
    Private Shared mnUseAzureBlobStorage As Integer = 0
    ''' <summary>
    ''' For these string caches only Nothing means "load from configuration". An empty string is a
    ''' loaded value and is returned as is, which is how SetAzureBlobStorageWithoutUpdate(False)
    ''' keeps the getters from falling back to their defaults.
    ''' </summary>
    Private Shared msAzureBlobStorageAccountName As String = Nothing
    Private Shared msAzureBlobStorageAccountKey As String = Nothing
    Private Shared msAzureBlobStorageClientFolder As String = Nothing
    Private Shared msAzureBlobStorageClientVersionsFolder As String = Nothing
    Private Shared msAzureBlobStorageBriefMirrors As String = Nothing
    Private Shared msAzureBlobStorageBriefs As String = Nothing
    Private Shared msAzureBlobStorageTemplatesFolder As String = Nothing
    ''' <summary>
    ''' Nothing means not loaded. The SiteGuid getter sets it to empty before reading, so a failed
    ''' read does not cause a retry until ResetSettings.
    ''' </summary>
    Private Shared msSiteGuid As String = Nothing

    ''' <summary>
    ''' Maps the lower-cased first three characters of a drive path, such as "x:\", to the UNC
    ''' prefix that replaces them, ending in a backslash. Only GetUNCPath adds entries, and
    ''' ResetSettings does not clear it.
    ''' </summary>
    Private Shared moUNCDrives As New Dictionary(Of String, String)

    ''' <summary>
    ''' Holds the located 32Bit folder. It is set only to a folder that existed when S32BitPath
    ''' checked it.
    ''' </summary>
    Private Shared ms32BitPath As String = String.Empty

    ''' <summary>
    ''' Makes sure the action's diary rows carry ATTACHMENTS = 'Y' before running
    ''' ky_NETSPCreateDiaryAttachmentXML, and returns that procedure's DataSet. If no row was
    ''' flagged beforehand, this method sets the flag and clears it again to 'N' should the
    ''' procedure fail. The caller owns oKHD and it is not disposed here. Nothing is returned on any
    ''' failure that reaches the outer Catch.
    ''' </summary>
    Public Shared Function CreateDiaryAttachmentFromXML(ByVal oKHD As GalvoNix.KHData, ByVal nActionID As Integer, ByVal opParms() As OleDb.OleDbParameter) As DataSet
        Dim bForceAttachmentsYFlag As Boolean = False
        Dim bRevertAttachmentsYFlag As Boolean = False
        Dim sStatement As String

        Try
            ' %01 is a placeholder that is replaced by the action ID's integer text, giving for
            ' example "... [ACTIONID] = 1234 AND ...".
            sStatement = "SELECT COUNT(1) AS [TOTAL] FROM [dbo].[diary] WITH (NOLOCK) WHERE [ACTIONID] = %01 AND [ATTACHMENTS] = 'Y'"
            sStatement = sStatement.Replace("%01", nActionID.ToString)
            Dim oDS As DataSet = Nothing
            Try
                oDS = oKHD.FillDataSetFromStatementWithoutTransaction(sStatement)
                ' Under late binding the TOTAL value is compared as a number. For example, two
                ' rows already flagged give 2 > 0, so the update below is skipped. If the query
                ' throws or returns no row, the Catch leaves the flag False and the update runs.
                If oDS.Tables(0).Rows(0).Item("TOTAL") > 0 Then bRevertAttachmentsYFlag = True
            Catch
                'Do nothing
            Finally
                ' The count DataSet is disposed whether or not the count succeeded, and a failing
                ' Dispose is ignored.
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                        'Do nothing
                    End Try
                    oDS = Nothing
                End If
            End Try

            ' The 'Y' update runs only when the count found no diary row for the action that is
            ' already flagged 'Y', or
            ' when the count itself failed.
            If Not bRevertAttachmentsYFlag Then
                ' Every diary row with this ACTIONID gets 'Y', not just one.
                sStatement = "UPDATE [DIA] SET [DIA].[ATTACHMENTS] = 'Y' FROM [dbo].[diary] [DIA] WHERE [DIA].[ACTIONID] = %01"
                sStatement = sStatement.Replace("%01", nActionID.ToString)
                oKHD.ExecuteStatement(sStatement, True)
                ' This flag is set only after the update returned. If the update itself throws,
                ' the outer Catch sees False and leaves the rows as they are.
                bForceAttachmentsYFlag = True
            End If

            ' opParms is passed through unchanged. Any exception from the procedure goes to the
            ' Catch below, which undoes the forced flag.
            Return oKHD.FillDataSet("[dbo].[ky_NETSPCreateDiaryAttachmentXML]", opParms)
        Catch ex As Exception
            ' The flag is reverted only when this call set it. Rows that were 'Y' before the call
            ' are never turned to 'N' here, and a failing revert is ignored.
            If bForceAttachmentsYFlag Then
                Try
                    sStatement = "UPDATE [DIA] SET [DIA].[ATTACHMENTS] = 'N' FROM [dbo].[diary] [DIA] WHERE [DIA].[ACTIONID] = %01"
                    sStatement = sStatement.Replace("%01", nActionID.ToString)
                    oKHD.ExecuteStatement(sStatement, True)
                Catch
                End Try
            End If
            ' Nothing is the only failure signal the caller gets, because the exception is not
            ' rethrown.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same flag-then-call pattern as CreateDiaryAttachmentFromXML around
    ''' ky_NETSPCopyDiaryAttachment, and returns the integer from ExecuteNonQuery. Any failure in
    ''' the outer block returns 0 after clearing a flag this call set. The caller keeps ownership of
    ''' oKHD.
    ''' </summary>
    Public Shared Function CopyDiaryAttachment(ByVal oKHD As GalvoNix.KHData, ByVal nActionID As Integer, ByVal opParms() As OleDb.OleDbParameter) As Integer
        Dim bForceAttachmentsYFlag As Boolean = False
        Dim bRevertAttachmentsYFlag As Boolean = False
        Dim sStatement As String

        Try
            sStatement = "SELECT COUNT(1) AS [TOTAL] FROM [dbo].[diary] WITH (NOLOCK) WHERE [ACTIONID] = %01 AND [ATTACHMENTS] = 'Y'"
            sStatement = sStatement.Replace("%01", nActionID.ToString)
            Dim oDS As DataSet = Nothing
            Try
                oDS = oKHD.FillDataSetFromStatementWithoutTransaction(sStatement)
                ' A count above zero means the rows are already flagged, so no update is made and
                ' there is nothing to revert. A failed count leaves the flag False.
                If oDS.Tables(0).Rows(0).Item("TOTAL") > 0 Then bRevertAttachmentsYFlag = True
            Catch
                'Do nothing
            Finally
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                        'Do nothing
                    End Try
                    oDS = Nothing
                End If
            End Try

            ' Runs when no row was flagged or the count failed. bForceAttachmentsYFlag is set only
            ' after the update succeeds.
            If Not bRevertAttachmentsYFlag Then
                sStatement = "UPDATE [DIA] SET [DIA].[ATTACHMENTS] = 'Y' FROM [dbo].[diary] [DIA] WHERE [DIA].[ACTIONID] = %01"
                sStatement = sStatement.Replace("%01", nActionID.ToString)
                oKHD.ExecuteStatement(sStatement, True)
                bForceAttachmentsYFlag = True
            End If

            ' The third argument True is passed as in the other stored-procedure calls here. Its
            ' integer result goes straight back to the caller.
            Return oKHD.ExecuteNonQuery("[dbo].[ky_NETSPCopyDiaryAttachment]", opParms, True)
        Catch ex As Exception
            ' Reverts to 'N' only the flag this call turned on. Errors from the revert are
            ' ignored.
            If bForceAttachmentsYFlag Then
                Try
                    sStatement = "UPDATE [DIA] SET [DIA].[ATTACHMENTS] = 'N' FROM [dbo].[diary] [DIA] WHERE [DIA].[ACTIONID] = %01"
                    sStatement = sStatement.Replace("%01", nActionID.ToString)
                    oKHD.ExecuteStatement(sStatement, True)
                Catch
                End Try
            End If
            ' A failure returns 0, which the caller cannot tell apart from a call that reported 0.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Looks first for a "32Bit" folder beside the executing assembly, then beside
    ''' EvlavelExePath. Only a folder that exists is cached. When none is found, "" is returned
    ''' and the search repeats on the next call.
    ''' </summary>
    Public Shared ReadOnly Property S32BitPath() As String
        Get
            ' Returns at once after a successful search. An empty cache means either the first
            ' call or a search that found nothing.
            If String.IsNullOrEmpty(ms32BitPath) = False Then Return ms32BitPath

            Dim sPath As String = String.Empty

            Dim oKHD As GalvoNix.KHData = Nothing
            Try
                ' If GetKHD throws, the Catch skips the whole search and the property returns the
                ' current, still empty, cache.
                oKHD = NetworkSecurity.GetKHD()

                ' Location can be an empty string, for example for an assembly loaded from memory,
                ' and then only the EvlavelExePath fallback is tried.
                sPath = System.Reflection.Assembly.GetExecutingAssembly().Location
                If String.IsNullOrEmpty(sPath) = False Then
                    sPath = System.IO.Path.GetDirectoryName(sPath)

                    ' For an assembly at C:\App\Main.dll this gives C:\App, then C:\App\32Bit.
                    If System.IO.Directory.Exists(sPath) Then sPath = System.IO.Path.Combine(sPath, "32Bit")
                    ' Clears the path when the assembly folder has no 32Bit subfolder, so the
                    ' EvlavelExePath fallback is tried.
                    If System.IO.Directory.Exists(sPath) = False Then sPath = String.Empty
                End If

                If String.IsNullOrEmpty(sPath) Then
                    ' Reached when the assembly location was empty or had no 32Bit subfolder. oKHD
                    ' is needed only for this fallback.
                    sPath = oKHD.EvlavelExePath()

                    ' If EvlavelExePath is not an existing folder, sPath keeps that value,
                    ' and the existence check below stops it from being cached.
                    If System.IO.Directory.Exists(sPath) Then
                        sPath = System.IO.Path.Combine(sPath, "32Bit")
                        If System.IO.Directory.Exists(sPath) = False Then sPath = String.Empty
                    End If
                End If

                ' A last existence check makes sure only a real folder is cached. An
                ' EvlavelExePath value that is not a folder is dropped here.
                If System.IO.Directory.Exists(sPath) Then ms32BitPath = sPath
            Catch
                'Do nothing
            Finally
                ' The KHData obtained above is always disposed, including when the search threw.
                If oKHD IsNot Nothing Then
                    Try
                        oKHD.Dispose()
                    Catch
                        'Do nothing
                    End Try
                    oKHD = Nothing
                End If
            End Try

            Return ms32BitPath
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the shared flag on GalvoNix.KHData.
    ''' </summary>
    Public Shared ReadOnly Property IsAzureDatabase() As Boolean
        Get
            Return GalvoNix.KHData.IsAzureDatabase
        End Get
    End Property
    ''' <summary>
    ''' Converts to UTC only when the database is Azure and otherwise returns the value untouched.
    ''' ToUniversalTime treats a Local or Unspecified date as local time, so 10:00 on a UTC+1
    ''' machine becomes 09:00. A date already of Utc kind is returned unchanged.
    ''' </summary>
    Friend Shared Function GetUTCTime(ByVal dDate As Date) As Date
        If Not IsAzureDatabase Then Return dDate
        Return dDate.ToUniversalTime
    End Function

    Public Shared ReadOnly Property SiteGuid() As String
        Get
            ' The cache is set to empty before reading. If saving a new GUID below throws, the
            ' exception leaves the property and later reads return the empty cache without
            ' retrying.
            If msSiteGuid Is Nothing Then
                msSiteGuid = String.Empty

                Dim sKHSiteGuid As String
                Try
                    ' A stored blank value is returned as blank. A new GUID is generated only when
                    ' the read throws.
                    sKHSiteGuid = GetConfigurationSetting("SiteGuid")
                Catch
                    ' The new GUID uses the default hyphenated format and is saved at once, so
                    ' later reads, and later runs that find the setting, get the same value.
                    sKHSiteGuid = (Guid.NewGuid).ToString
                    SetConfigurationSetting("SiteGuid", sKHSiteGuid)
                End Try

                msSiteGuid = sKHSiteGuid
            End If

            Return msSiteGuid
        End Get
    End Property

    ''' <summary>
    ''' Checks sys.objects for the stored procedure ky_NETSPGetAzureDATInfo and creates it with the
    ''' body below only when it is absent. An existing procedure is never replaced. It is run from
    ''' the UseAzureBlobStorage getter each time the cached flag is 0, and does nothing when no
    ''' KHData can be obtained.
    ''' </summary>
    Private Shared Sub CreateDummyAzureProcedure()
        Dim oKHD As GalvoNix.KHData = Nothing
        Try
            oKHD = NetworkSecurity.GetKHD()
        Catch
        End Try

        If oKHD Is Nothing Then Exit Sub

        Dim sStatement As String = String.Empty
        ' The batch returns one row whose EXISTS column is the text '1' or '0'.
        sStatement &= vbCrLf & "IF EXISTS (SELECT TOP 1 1 FROM SYS.objects [SO] WHERE [SO].[name] = 'ky_NETSPGetAzureDATInfo' AND [SO].[type] = 'P')"
        sStatement &= vbCrLf & "  BEGIN"
        sStatement &= vbCrLf & "    SELECT '1' AS [EXISTS]"
        sStatement &= vbCrLf & "  END"
        sStatement &= vbCrLf & "ELSE"
        sStatement &= vbCrLf & "  BEGIN"
        sStatement &= vbCrLf & "    SELECT '0' AS [EXISTS]"
        sStatement &= vbCrLf & "  END"

        Dim bExists As Boolean = False
        Try
            Dim oDS As DataSet = Nothing
            Try
                oDS = oKHD.FillDataSetFromStatementWithoutTransaction(sStatement)
            Catch
                'Do nothing
            End Try
            If oDS IsNot Nothing Then
                If oDS.Tables Is Nothing = False Then
                    If oDS.Tables.Count > 0 Then
                        If oDS.Tables(0).Rows Is Nothing = False Then
                            If oDS.Tables(0).Rows.Count > 0 Then
                                ' The text "1" or "0" is compared with the number 1 through VB's
                                ' late-bound conversion. If the check fails or returns no row,
                                ' bExists stays False and the create below is attempted, and its
                                ' error is ignored if the procedure is in fact there.
                                If oDS.Tables(0).Rows(0).Item("EXISTS") = 1 Then bExists = True
                            End If
                        End If
                    End If
                End If

                Try
                    oDS.Dispose()
                Catch
                    'Do nothing
                End Try
                oDS = Nothing
            End If
        Catch
            'Do nothing
        End Try

        ' The procedure is already in the database, so the connection is released without creating
        ' anything.
        If bExists Then
            Try
                oKHD.Dispose()
            Catch
                'Do nothing
            End Try
            oKHD = Nothing
            Exit Sub
        End If

        sStatement = String.Empty
        ' Errors from this create are ignored, so UseAzureBlobStorage's getter still reads
        ' its setting and oKHD is disposed.
        sStatement &= vbCrLf & "Create Procedure"
        ' The procedure takes a TrackReference and a Version and returns one row describing where
        ' to fetch that attachment version.
        sStatement &= vbCrLf & "       [dbo].[ky_NETSPGetAzureDATInfo]"
        sStatement &= vbCrLf & "      (@TrackReference INT,"
        sStatement &= vbCrLf & "       @Version        INT)"
        sStatement &= vbCrLf & "AS"
        sStatement &= vbCrLf & "/*************************************************************************************************************"
        sStatement &= vbCrLf & " *                                                                                                           *"
        sStatement &= vbCrLf & " * [dbo].[ky_NETSPGetAzureDATInfo]                                                                           *"
        sStatement &= vbCrLf & " *                                                                                                           *"
        sStatement &= vbCrLf & " * Gets the information Azure needs to retrieve a Diary Attachment                                           *"
        sStatement &= vbCrLf & " *                                                                                                           *"
        sStatement &= vbCrLf & " * Compatibility information - PLEASE update older versions if necessary to ensure the compatible software   *"
        sStatement &= vbCrLf & " *                                    remains fully functional                                               *"
        sStatement &= vbCrLf & " *   *****************************************************************************************************   *"
        sStatement &= vbCrLf & " *   *                                                                                                   *   *"
        sStatement &= vbCrLf & " *   * Supersedes:                              -                                                        *   *"
        sStatement &= vbCrLf & " *   * First compatible version:                -                                                        *   *"
        sStatement &= vbCrLf & " *   * Last compatible software version:        -                                                        *   *"
        sStatement &= vbCrLf & " *   * Superseded by:                           -                                                        *   *"
        sStatement &= vbCrLf & " *   *                                                                                                   *   *"
        sStatement &= vbCrLf & " *   *****************************************************************************************************   *"
        sStatement &= vbCrLf & " *                                                                                                           *"
        sStatement &= vbCrLf & " * Modification History                                                                                      *"
        sStatement &= vbCrLf & " * 2018-11-23   Dana Fields       Placeholder to be used until Database is updated                           *"
        sStatement &= vbCrLf & " *                                                                                                           *"
        sStatement &= vbCrLf & " *************************************************************************************************************/"
        sStatement &= vbCrLf & "BEGIN"
        ' @MatterUniqueID is always returned as 0 by this body.
        sStatement &= vbCrLf & "  DECLARE @FilePath       VARCHAR(500)"
        sStatement &= vbCrLf & "  DECLARE @Document       VARCHAR(100)"
        sStatement &= vbCrLf & "  DECLARE @DotPos         INT"
        sStatement &= vbCrLf & "  DECLARE @SlashPos       INT"
        sStatement &= vbCrLf & "  DECLARE @FileExtension  VARCHAR(10)"
        sStatement &= vbCrLf & "  DECLARE @MatterUniqueID INT"
        sStatement &= vbCrLf & "  DECLARE @IsCurrent      BIT"
        sStatement &= vbCrLf & "  DECLARE @Type           VARCHAR(10)"
        sStatement &= vbCrLf & ""
        ' When DiaryAttachmentVersioning has a row for the requested Version, its file path is
        ' used and IsCurrent is 0. Otherwise the DiaryAttachments path is used, Version becomes
        ' the highest stored version plus one and IsCurrent is 1. For example, with versions 1 and
        ' 2 stored, a request for 5 returns Version 3. The inner joins need matching diary and
        ' matters rows, otherwise nothing is assigned.
        sStatement &= vbCrLf & "  SELECT @TrackReference = [DAT].[TrackReference],"
        sStatement &= vbCrLf & "         @Document = RTRIM(ISNULL([DAT].[DOCUMENT], '')),"
        ' The path is reversed so that CHARINDEX, which searches from the start, finds the last
        ' dot and the last backslash of the real path.
        sStatement &= vbCrLf & "         @FilePath = REVERSE(RTRIM(ISNULL([DAV].[Filepath], ISNULL([DAT].[FILEPATH], '')))),"
        sStatement &= vbCrLf & "         @MatterUniqueID = 0,"
        sStatement &= vbCrLf & "         @Version = CASE WHEN [DAV].[Version] IS NULL"
        sStatement &= vbCrLf & "                              THEN [CV].[CurrentVersion]"
        sStatement &= vbCrLf & "                         ELSE [DAV].[Version] END,"
        sStatement &= vbCrLf & "         @IsCurrent = CASE WHEN [DAV].[Version] IS NULL"
        sStatement &= vbCrLf & "                               THEN 1"
        sStatement &= vbCrLf & "                          ELSE 0 END,"
        sStatement &= vbCrLf & "         @Type = [DAT].[TYPE]"
        sStatement &= vbCrLf & "    FROM [dbo].[DiaryAttachments] [DAT]"
        sStatement &= vbCrLf & "         INNER JOIN [dbo].[diary] [DIA]"
        sStatement &= vbCrLf & "                    INNER JOIN [dbo].[matters] [MAT]"
        sStatement &= vbCrLf & "                            ON [MAT].[Code] = [DIA].[CASECODE]"
        sStatement &= vbCrLf & "                 ON [DIA].[ACTIONID] = [DAT].[DiaryID]"
        sStatement &= vbCrLf & "         LEFT OUTER JOIN [dbo].[DiaryAttachmentVersioning] [DAV]"
        sStatement &= vbCrLf & "                      ON [DAV].[TrackReference] = [DAT].[TrackReference]"
        sStatement &= vbCrLf & "                     AND [DAV].[Version] = @Version"
        sStatement &= vbCrLf & "         CROSS APPLY (SELECT ISNULL(MAX([DAV2].[Version]), 0) + 1 AS [CurrentVersion]"
        sStatement &= vbCrLf & "                        FROM [dbo].[DiaryAttachmentVersioning] [DAV2]"
        sStatement &= vbCrLf & "                       WHERE [DAV2].[TrackReference] = [DAT].[TrackReference]) [CV]"
        sStatement &= vbCrLf & "   WHERE [DAT].[TrackReference] = @TrackReference"
        sStatement &= vbCrLf & ""
        ' For C:\Docs\Letter_42.docx the reversed text gives @DotPos 5 and @SlashPos 15. Since 5 <
        ' 15, the extension is REVERSE of the first 5 characters, ".docx", with the dot included.
        ' A dot that appears only in a folder name lies past the first backslash and gives no
        ' extension.
        sStatement &= vbCrLf & "  SET @DotPos = CHARINDEX('.', @FilePath)"
        sStatement &= vbCrLf & "  SET @SlashPos = CHARINDEX('\', @FilePath)"
        sStatement &= vbCrLf & ""
        sStatement &= vbCrLf & "  IF @DotPos < 1"
        sStatement &= vbCrLf & "    BEGIN"
        sStatement &= vbCrLf & "      SET @FileExtension = ''"
        sStatement &= vbCrLf & "    END"
        sStatement &= vbCrLf & "  ELSE"
        sStatement &= vbCrLf & "    IF @DotPos < @SlashPos"
        sStatement &= vbCrLf & "      BEGIN"
        sStatement &= vbCrLf & "        SET @FileExtension = REVERSE(SUBSTRING(@FilePath, 1, @DotPos))"
        sStatement &= vbCrLf & "      END"
        sStatement &= vbCrLf & "    ELSE"
        sStatement &= vbCrLf & "      BEGIN"
        sStatement &= vbCrLf & "        SET @FileExtension = ''"
        sStatement &= vbCrLf & "      END"
        sStatement &= vbCrLf & ""
        ' With no stored document name, the name is taken from the file name without its
        ' extension. In the example, "Letter_42.docx" loses 5 characters to become "Letter_42",
        ' and with TrackReference 42 its "_42" suffix is then removed, giving "Letter". A path
        ' with no backslash gives "File".
        sStatement &= vbCrLf & "  IF @Document = ''"
        sStatement &= vbCrLf & "    BEGIN"
        sStatement &= vbCrLf & "      IF @SlashPos > 0"
        sStatement &= vbCrLf & "        BEGIN"
        sStatement &= vbCrLf & "          SET @Document = REVERSE(SUBSTRING(@FilePath, 1, @SlashPos - 1))"
        sStatement &= vbCrLf & "          SET @Document = SUBSTRING(@Document, 1, LEN(@Document) - LEN(@FileExtension))"
        sStatement &= vbCrLf & "          IF @Document LIKE '%[_]' + CONVERT(VARCHAR(10), @TrackReference)"
        sStatement &= vbCrLf & "            BEGIN"
        sStatement &= vbCrLf & "              SET @Document = SUBSTRING(@Document, 1, LEN(@Document) - LEN('_' + CONVERT(VARCHAR(10), @TrackReference)))"
        sStatement &= vbCrLf & "            END"
        sStatement &= vbCrLf & "        END"
        sStatement &= vbCrLf & "      ELSE"
        sStatement &= vbCrLf & "        BEGIN"
        sStatement &= vbCrLf & "          SET @Document = 'File'"
        sStatement &= vbCrLf & "        END"
        sStatement &= vbCrLf & "    END"
        sStatement &= vbCrLf & ""
        ' Puts the path back in its normal order. When the second character is ':', the drive
        ' letter and colon are replaced by that drive's UNCAlias entry. For example,
        ' "C:\Docs\a.txt" with alias \\server\share for C becomes \\server\share\Docs\a.txt.
        sStatement &= vbCrLf & "  SET @FilePath = REVERSE(@FilePath)"
        sStatement &= vbCrLf & "  IF LEN(@FilePath) > 1"
        sStatement &= vbCrLf & "    BEGIN"
        sStatement &= vbCrLf & "      IF SUBSTRING(@FilePath, 2, 1) = ':'"
        sStatement &= vbCrLf & "        BEGIN"
        sStatement &= vbCrLf & "          SELECT @FilePath = ISNULL((SELECT [UNC].[UNC] FROM [dbo].[UNCAlias] [UNC] WHERE [UNC].[Drive] = SUBSTRING(@FilePath, 1, 1)), SUBSTRING(@FilePath, 1, 1)) + SUBSTRING(@FilePath, 3, LEN(@FilePath) - 2)"
        sStatement &= vbCrLf & "        END"
        sStatement &= vbCrLf & "    END"
        sStatement &= vbCrLf & ""
        ' These column names are the result shape that readers of ky_NETSPGetAzureDATInfo receive.
        sStatement &= vbCrLf & "  SELECT @TrackReference AS [TrackReference],"
        sStatement &= vbCrLf & "         @Document       AS [Document],"
        sStatement &= vbCrLf & "         @FileExtension  AS [FileExtension],"
        sStatement &= vbCrLf & "         @MatterUniqueID AS [MatterUniqueID],"
        sStatement &= vbCrLf & "         @FilePath       AS [FilePath],"
        sStatement &= vbCrLf & "         @Version        AS [RetrievedVersion],"
        sStatement &= vbCrLf & "         @IsCurrent      AS [IsCurrent],"
        sStatement &= vbCrLf & "         @Type           AS [Type]"
        sStatement &= vbCrLf & "END"
        Try
            ' The create's result is ignored. The connection is disposed next in every case.
            oKHD.ExecuteStatement(sStatement, False)
        Catch
            'Do nothing
        End Try

        Try
            oKHD.Dispose()
        Catch
            'Do nothing
        End Try
        oKHD = Nothing
    End Sub

    ''' <summary>
    ''' Fills the Azure caches directly without writing configuration, so the values last only until
    ''' ResetSettings or a setter changes them. With bValue False every string cache becomes empty
    ''' rather than Nothing, so the getters return "" instead of reading configuration or using
    ''' their folder defaults.
    ''' </summary>
    Public Shared Sub SetAzureBlobStorageWithoutUpdate(ByVal bValue As Boolean, ByVal sAzureBlobStorageAccountName As String, ByVal sAzureBlobStorageAccountKey As String, ByVal sAzureBlobStorageBriefMirrors As String, ByVal sAzureBlobStorageBriefs As String, ByVal sAzureBlobStorageClientFolder As String, ByVal sAzureBlobStorageClientVersionsFolder As String, ByVal sAzureBlobStorageTemplatesFolder As String)
        If bValue = False Then
            mnUseAzureBlobStorage = 2
            msAzureBlobStorageAccountName = String.Empty
            msAzureBlobStorageAccountKey = String.Empty
            msAzureBlobStorageBriefMirrors = String.Empty
            msAzureBlobStorageBriefs = String.Empty
            msAzureBlobStorageClientFolder = String.Empty
            msAzureBlobStorageClientVersionsFolder = String.Empty
            msAzureBlobStorageTemplatesFolder = String.Empty
        Else
            mnUseAzureBlobStorage = 1
            msAzureBlobStorageAccountName = sAzureBlobStorageAccountName
            msAzureBlobStorageAccountKey = sAzureBlobStorageAccountKey
            msAzureBlobStorageBriefMirrors = sAzureBlobStorageBriefMirrors
            msAzureBlobStorageBriefs = sAzureBlobStorageBriefs
            msAzureBlobStorageClientFolder = sAzureBlobStorageClientFolder
            msAzureBlobStorageClientVersionsFolder = sAzureBlobStorageClientVersionsFolder
            msAzureBlobStorageTemplatesFolder = sAzureBlobStorageTemplatesFolder
        End If
    End Sub

    ''' <summary>
    ''' On first load the getter makes sure the stored procedure exists, then reads the setting.
    ''' Only the exact text "False" turns the feature off, and any other non-empty text turns it on.
    ''' A failed or empty read returns True without caching, so the next read repeats the procedure
    ''' check and the configuration read.
    ''' </summary>
    Public Shared Property UseAzureBlobStorage() As Boolean
        Get
            If mnUseAzureBlobStorage = 0 Then
                CreateDummyAzureProcedure()

                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("UseAzureBlobStorage")
                Catch
                    Return True
                End Try
                If String.IsNullOrEmpty(sValue) Then Return True

                If sValue = "False" Then
                    mnUseAzureBlobStorage = 2
                Else
                    mnUseAzureBlobStorage = 1
                End If
            End If

            ' Runs on every read once the flag is cached, and pushes the account name and key into
            ' the shared KHAzureFunctions.AzureFunctions properties. Reading them loads and caches
            ' those settings as a side effect. The early Return True paths above skip this push.
            Try
                KHAzureFunctions.AzureFunctions.AccountName = AzureBlobStorageAccountName
            Catch
                'Do nothing
            End Try
            Try
                KHAzureFunctions.AzureFunctions.AccountKey = AzureBlobStorageAccountKey
            Catch
                'Do nothing
            End Try

            ' 1 means on. The value 2 set elsewhere, or anything else, reads as off.
            If mnUseAzureBlobStorage = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            ' The setting is written as the text "True" or "False", and the cache goes back to 0
            ' so the next read reloads it and checks the procedure again.
            If value Then
                SetConfigurationSetting("UseAzureBlobStorage", "True")
            Else
                SetConfigurationSetting("UseAzureBlobStorage", "False")
            End If
            mnUseAzureBlobStorage = 0
        End Set
    End Property

    ''' <summary>
    ''' The account name is stored through Encryption.Encrypt and read back through
    ''' Encryption.Decrypt. If the read or the decrypt throws, an empty string is cached and no
    ''' retry happens until ResetSettings.
    ''' </summary>
    Public Shared Property AzureBlobStorageAccountName() As String
        Get
            If msAzureBlobStorageAccountName Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("AzureBlobStorageAccountName")
                    If String.IsNullOrEmpty(sValue) = False Then
                        sValue = Encryption.Decrypt(sValue)
                    End If
                Catch
                    sValue = String.Empty
                End Try
                ' Nothing is turned into "" so that the cache no longer reads as "not loaded".
                If String.IsNullOrEmpty(sValue) Then sValue = String.Empty
                msAzureBlobStorageAccountName = sValue
            End If

            Return msAzureBlobStorageAccountName
        End Get
        Set(ByVal value As String)
            ' The plain value is cached before encrypting and saving. If the save throws, the
            ' cache already holds the new value.
            msAzureBlobStorageAccountName = value
            value = Encryption.Encrypt(value)
            SetConfigurationSetting("AzureBlobStorageAccountName", value)
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other getters, this read has no Try, so an exception reaches the caller and the
    ''' cache stays Nothing for the next attempt. The UseAzureBlobStorage getter catches such an
    ''' exception.
    ''' </summary>
    Public Shared Property AzureBlobStorageAccountKey() As String
        Get
            If msAzureBlobStorageAccountKey Is Nothing Then
                Dim sValue As String = String.Empty
                sValue = GetConfigurationSetting("AzureBlobStorageAccountKey", String.Empty, True)
                If String.IsNullOrEmpty(sValue) Then sValue = String.Empty
                msAzureBlobStorageAccountKey = sValue
            End If

            Return msAzureBlobStorageAccountKey
        End Get
        Set(ByVal value As String)
            ' The cache is updated before saving, so a failing save still leaves the new key in
            ' memory.
            msAzureBlobStorageAccountKey = value
            SetConfigurationSetting("AzureBlobStorageAccountKey", msAzureBlobStorageAccountKey, True)
        End Set
    End Property

    ''' <summary>
    ''' Uses "clientdocuments" when the read fails or returns empty. The chosen value is cached
    ''' until ResetSettings or the setter.
    ''' </summary>
    Public Shared Property AzureBlobStorageClientFolder() As String
        Get
            If msAzureBlobStorageClientFolder Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("AzureBlobStorageClientFolder")
                Catch
                    sValue = "clientdocuments"
                End Try
                If String.IsNullOrEmpty(sValue) Then sValue = "clientdocuments"
                msAzureBlobStorageClientFolder = sValue
            End If

            Return msAzureBlobStorageClientFolder
        End Get
        Set(ByVal value As String)
            ' The value is saved first and cached second. A failing save throws before the cache
            ' changes, so memory and configuration stay in step. The other folder setters follow
            ' the same order.
            SetConfigurationSetting("AzureBlobStorageClientFolder", value)
            msAzureBlobStorageClientFolder = value
        End Set
    End Property
    ''' <summary>
    ''' Same load-and-default pattern as AzureBlobStorageClientFolder, with "clientdocumentversions"
    ''' as the default.
    ''' </summary>
    Public Shared Property AzureBlobStorageClientVersionsFolder() As String
        Get
            If msAzureBlobStorageClientVersionsFolder Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("AzureBlobStorageClientVersionsFolder")
                Catch
                    sValue = "clientdocumentversions"
                End Try
                If String.IsNullOrEmpty(sValue) Then sValue = "clientdocumentversions"
                msAzureBlobStorageClientVersionsFolder = sValue
            End If

            Return msAzureBlobStorageClientVersionsFolder
        End Get
        Set(ByVal value As String)
            SetConfigurationSetting("AzureBlobStorageClientVersionsFolder", value)
            msAzureBlobStorageClientVersionsFolder = value
        End Set
    End Property
    ''' <summary>
    ''' Same pattern, with "templates" as the default.
    ''' </summary>
    Public Shared Property AzureBlobStorageTemplatesFolder() As String
        Get
            If msAzureBlobStorageTemplatesFolder Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("AzureBlobStorageTemplatesFolder")
                Catch
                    sValue = "templates"
                End Try
                If String.IsNullOrEmpty(sValue) Then sValue = "templates"
                msAzureBlobStorageTemplatesFolder = sValue
            End If

            Return msAzureBlobStorageTemplatesFolder
        End Get
        Set(ByVal value As String)
            SetConfigurationSetting("AzureBlobStorageTemplatesFolder", value)
            msAzureBlobStorageTemplatesFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern, with "briefmirrors" as the default.
    ''' </summary>
    Public Shared Property AzureBlobStorageBriefMirrors() As String
        Get
            If msAzureBlobStorageBriefMirrors Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("AzureBlobStorageBriefMirrors")
                Catch
                    sValue = "briefmirrors"
                End Try
                If String.IsNullOrEmpty(sValue) Then sValue = "briefmirrors"
                msAzureBlobStorageBriefMirrors = sValue
            End If

            Return msAzureBlobStorageBriefMirrors
        End Get
        Set(ByVal value As String)
            SetConfigurationSetting("AzureBlobStorageBriefMirrors", value)
            msAzureBlobStorageBriefMirrors = value
        End Set
    End Property
    ''' <summary>
    ''' Same pattern, with "briefs" as the default.
    ''' </summary>
    Public Shared Property AzureBlobStorageBriefs() As String
        Get
            If msAzureBlobStorageBriefs Is Nothing Then
                Dim sValue As String = String.Empty
                Try
                    sValue = GetConfigurationSetting("AzureBlobStorageBriefs")
                Catch
                    sValue = "briefs"
                End Try
                If String.IsNullOrEmpty(sValue) Then sValue = "briefs"
                msAzureBlobStorageBriefs = sValue
            End If

            Return msAzureBlobStorageBriefs
        End Get
        Set(ByVal value As String)
            SetConfigurationSetting("AzureBlobStorageBriefs", value)
            msAzureBlobStorageBriefs = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the setting once. Only "1", or "true" or "y" in any letter case, turn it on, so "Y" is
    ''' on and "yes" is off.
    ''' </summary>
    Public Shared ReadOnly Property MakeFileReadonlyWhenComplete() As Boolean
        Get
            If mnMakeFileReadonlyWhenComplete = 0 Then
                ' Setting 2 before reading means a failed read leaves the flag off, and it is not
                ' read again while the class is loaded.
                mnMakeFileReadonlyWhenComplete = 2
                Dim sSetting As String = "0"
                Try
                    sSetting = GetConfigurationSetting("MakeFileReadonlyWhenComplete")
                Catch
                End Try
                If sSetting = "1" Then
                    mnMakeFileReadonlyWhenComplete = 1
                ElseIf sSetting.ToLower = "true" Then
                    mnMakeFileReadonlyWhenComplete = 1
                ElseIf sSetting.ToLower = "y" Then
                    mnMakeFileReadonlyWhenComplete = 1
                End If
            End If

            If mnMakeFileReadonlyWhenComplete = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Takes the naming method from KHData on the first read. When no KHData can be obtained, "D"
    ''' is cached instead, and neither value is refreshed later, including by ResetSettings.
    ''' </summary>
    Public Shared ReadOnly Property DocumentNamingMethod() As String
        Get
            If msDocumentNamingMethod Is Nothing Then
                Dim oKHD As GalvoNix.KHData = Nothing
                Try
                    oKHD = NetworkSecurity.GetKHD()
                Catch
                End Try
                If oKHD Is Nothing Then
                    msDocumentNamingMethod = "D"
                    Return msDocumentNamingMethod
                End If
                msDocumentNamingMethod = oKHD.DocumentNamingMethod
                Try
                    oKHD.Dispose()
                Catch
                End Try
                oKHD = Nothing
            End If
            Return msDocumentNamingMethod
        End Get
    End Property
    ''' <summary>
    ''' Returns a new, empty, uniquely named folder under EvlavelTempFolderPath, or "" if it
    ''' cannot be created. With bClear set, it first deletes every existing subfolder there.
    ''' </summary>
    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String
        Dim sFolderPath As String
        Dim sFolder As String

        ' If the temp path is "", the Local check is skipped, any bClear loop fails inside its own
        ' Catch, and "" is returned below.
        sFolderPath = EvlavelTempFolderPath

        ' When the temp path lies under "\Local\", the subfolders of the matching "\Roaming\"
        ' path are always deleted, whatever bClear says. For example,
        ' ...\AppData\Local\Evlavel\App\Temp maps to ...\AppData\Roaming\Evlavel\App\Temp.
        If sFolderPath.IndexOf("\Local\", 0, System.StringComparison.CurrentCultureIgnoreCase) > -1 Then
            Dim sCurrent As String = sFolderPath
            ' The 7 characters actually matched are used, with their original letter case, because
            ' String.Replace is case-sensitive. For example, "\local\" in the path is what gets
            ' replaced.
            Dim sLocal As String = sCurrent.Substring(sCurrent.IndexOf("\Local\", 0, System.StringComparison.CurrentCultureIgnoreCase), 7)
            sCurrent = sCurrent.Replace(sLocal, "\Roaming\")

            If System.IO.Directory.Exists(sCurrent) Then
                Try
                    ' Each subfolder is cleared and deleted on its own, so one folder that cannot
                    ' be removed does not stop the others.
                    For Each sFolder In NetworkSecurity.DirectoryGetDirectories(sCurrent)
                        Try
                            ClearFolder(sFolder, True)
                        Catch
                        End Try
                    Next
                Catch ex As Exception

                End Try
            End If
        End If

        If bClear Then
            Try
                ' Deletes every existing subfolder of the temp root, including folders made by
                ' earlier calls. Files lying directly in the root are left.
                For Each sFolder In NetworkSecurity.DirectoryGetDirectories(sFolderPath)
                    Try
                        ClearFolder(sFolder, True)
                    Catch
                    End Try
                Next
            Catch ex As Exception

            End Try
        End If

        If String.IsNullOrEmpty(sFolderPath) Then Return ""

        ' The GUID without hyphens gives a 32-character folder name, so concurrent callers get
        ' distinct folders.
        sFolder = sFolderPath & "\" & Guid.NewGuid.ToString.Replace("-", "")
        Try
            ' If the folder cannot be created, "" is returned rather than a path that does not
            ' exist.
            NetworkSecurity.DirectoryCreate(sFolder)
        Catch ex As Exception
            Return ""
        End Try

        Return sFolder
    End Function

    ''' <summary>
    ''' Builds LocalApplicationData\Evlavel\&lt;run name&gt;\Temp, falling back to the system
    ''' temp path, and creates each level. Only a fully created path is cached. Any failure
    ''' returns "" and the next call tries again.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String

        Get
            Dim bOK As Boolean
            Dim sEvlavelTempBasePath As String = ""

            If String.IsNullOrEmpty(msEvlavelTempFolderPath) = False Then Return msEvlavelTempFolderPath

            Try
                ' GetFolderPath returns "" when the folder is not available, and that triggers the
                ' system temp fallback.
                sEvlavelTempBasePath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try

            If sEvlavelTempBasePath = "" Then
                Try
                    sEvlavelTempBasePath = System.IO.Path.GetTempPath()
                Catch ex As Exception

                End Try
            End If


            bOK = False

            If sEvlavelTempBasePath = "" Then
                Return ""
            End If

            Try
                ' GetTempPath ends in a backslash. It is stripped so that the existence check and
                ' Path.Combine see a plain folder path.
                If Right(sEvlavelTempBasePath, 1) = "\" Then
                    sEvlavelTempBasePath = sEvlavelTempBasePath.Substring(0, sEvlavelTempBasePath.Length - 1)
                End If
            Catch ex As Exception

            End Try

            Try
                bOK = NetworkSecurity.DirectoryExists(sEvlavelTempBasePath)
            Catch ex As Exception

            End Try

            If bOK = False Then
                Return ""
            End If

            sEvlavelTempBasePath = System.IO.Path.Combine(sEvlavelTempBasePath, "Evlavel")

            Try
                If NetworkSecurity.DirectoryExists(sEvlavelTempBasePath) = False Then
                    NetworkSecurity.DirectoryCreate(sEvlavelTempBasePath)
                End If
            Catch ex As Exception
                Return ""
            End Try

            ' The run name makes the folder per executable, so different programs do not share or
            ' clear each other's temp folders.
            sEvlavelTempBasePath = System.IO.Path.Combine(sEvlavelTempBasePath, GetMyRunName())

            Try
                If NetworkSecurity.DirectoryExists(sEvlavelTempBasePath) = False Then
                    NetworkSecurity.DirectoryCreate(sEvlavelTempBasePath)
                End If
            Catch ex As Exception
                Return ""
            End Try

            sEvlavelTempBasePath = System.IO.Path.Combine(sEvlavelTempBasePath, "Temp")

            Try
                If NetworkSecurity.DirectoryExists(sEvlavelTempBasePath) = False Then
                    NetworkSecurity.DirectoryCreate(sEvlavelTempBasePath)
                End If
            Catch ex As Exception
                Return ""
            End Try

            ' Cached only after all three levels exist, so any earlier return of "" leaves the
            ' cache empty and the next read tries again.
            msEvlavelTempFolderPath = sEvlavelTempBasePath

            Return sEvlavelTempBasePath
        End Get
    End Property

    ''' <summary>
    ''' Same build as EvlavelTempFolderPath, but with the fixed segment "KHFramework" instead
    ''' of the process run name, so every process shares one folder.
    ''' </summary>
    Public Shared ReadOnly Property FrameworkTempFolderPath() As String

        Get
            Dim bOK As Boolean
            Dim sFrameworkTempBasePath As String = ""

            If String.IsNullOrEmpty(msFrameworkTempFolderPath) = False Then
                Return msFrameworkTempFolderPath
            End If

            Try
                sFrameworkTempBasePath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception

            End Try

            If sFrameworkTempBasePath = "" Then
                Try
                    sFrameworkTempBasePath = System.IO.Path.GetTempPath()
                Catch ex As Exception

                End Try
            End If

            bOK = False

            If sFrameworkTempBasePath = "" Then
                Return ""
            End If

            Try
                If Right(sFrameworkTempBasePath, 1) = "\" Then
                    sFrameworkTempBasePath = sFrameworkTempBasePath.Substring(0, sFrameworkTempBasePath.Length - 1)
                End If
            Catch ex As Exception

            End Try

            Try
                bOK = NetworkSecurity.DirectoryExists(sFrameworkTempBasePath)
            Catch ex As Exception

            End Try

            If bOK = False Then
                Return ""
            End If

            sFrameworkTempBasePath = System.IO.Path.Combine(sFrameworkTempBasePath, "Evlavel")

            Try
                If NetworkSecurity.DirectoryExists(sFrameworkTempBasePath) = False Then
                    NetworkSecurity.DirectoryCreate(sFrameworkTempBasePath)
                End If
            Catch ex As Exception
                Return ""
            End Try

            ' This fixed segment takes the place of the run name used by EvlavelTempFolderPath.
            sFrameworkTempBasePath = System.IO.Path.Combine(sFrameworkTempBasePath, "KHFramework")

            Try
                If NetworkSecurity.DirectoryExists(sFrameworkTempBasePath) = False Then
                    NetworkSecurity.DirectoryCreate(sFrameworkTempBasePath)
                End If
            Catch ex As Exception
                Return ""
            End Try

            sFrameworkTempBasePath = System.IO.Path.Combine(sFrameworkTempBasePath, "Temp")

            Try
                If NetworkSecurity.DirectoryExists(sFrameworkTempBasePath) = False Then
                    NetworkSecurity.DirectoryCreate(sFrameworkTempBasePath)
                End If
            Catch ex As Exception
                Return ""
            End Try

            ' As with EvlavelTempFolderPath, the path is cached only after every level has been
            ' created.
            msFrameworkTempFolderPath = sFrameworkTempBasePath

            Return sFrameworkTempBasePath
        End Get

    End Property

    ''' <summary>
    ''' Deletes files first, then recurses into each subfolder, where each subfolder deletes itself,
    ''' and finally removes sPath only when bDeleteFolderItself is True. With False the folder is
    ''' left in place, emptied as far as deletion allowed. A path that does not exist does nothing,
    ''' and single failed deletions are ignored.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)
        Dim sFolder As String
        Dim sFolders As New List(Of String)
        Dim sFile As String
        Dim sFiles As New List(Of String)
        Dim i As Integer
        Dim j As Integer

        If NetworkSecurity.DirectoryExists(sPath) = False Then Exit Sub

        ' The names are copied into a list before anything is deleted, so no enumeration is
        ' running while its folder changes. An exception from the enumeration itself is not caught
        ' here and reaches the caller.
        For Each sFile In NetworkSecurity.DirectoryEnumerateFiles(sPath)
            sFiles.Add(sFile)
        Next

        For i = 0 To sFiles.Count - 1
            Try
                NetworkSecurity.DeleteFileHard(sFiles.Item(i), False)
            Catch
            End Try
        Next

        For Each sFolder In NetworkSecurity.DirectoryEnumerateDirectories(sPath)
            sFolders.Add(sFolder)
        Next

        ' Each subfolder is removed with its own Try, so a locked subtree does not stop the
        ' remaining ones.
        For j = 0 To sFolders.Count - 1
            Try
                ClearFolder(sFolders.Item(j), True)
            Catch ex As Exception

            End Try
        Next

        Try
            If bDeleteFolderItself Then
                ' A failure to remove the folder itself is ignored, for example when a file left
                ' behind keeps it non-empty.
                NetworkSecurity.DirectoryDelete(sPath, True)
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' ProcessName has no ".exe". Anything from the first dot on is also cut, so "Main.vshost"
    ''' gives "Main".
    ''' </summary>
    Public Shared Function GetMyRunName() As String
        Dim sMyRunName As String
        Dim j As Integer

        sMyRunName = Process.GetCurrentProcess.ProcessName
        j = sMyRunName.IndexOf(".")
        If j > -1 Then
            sMyRunName = sMyRunName.Substring(0, j)
        End If

        Return sMyRunName

    End Function

    ''' <summary>
    ''' Turns a drive path into a UNC path. A path already starting with "\\" is returned as is. The
    ''' order of lookups is: the moUNCDrives cache, then the KY_NETGetUNCAliasPath procedure, then
    ''' the Windows mapping of a network drive. When nothing matches, the path comes back unchanged.
    ''' A KHData with empty EvlavelServer or GalvoNixbase returns the input at once, without trying
    ''' the Windows mapping.
    ''' </summary>
    Public Shared Function GetUNCPath(ByVal sFilePath As String) As String
        Dim drvC As System.IO.DriveInfo
        Dim drvCs As System.IO.DriveInfo()
        Dim nDriveType As Integer
        Dim i As Integer
        Dim j As Integer
        Dim nSize As Integer
        Dim sDriveStart As String
        Dim sUNCPath As String
        Dim sBuffer As String
        Dim sBufferChar As String

        drvCs = System.IO.DriveInfo.GetDrives()

        'Return sFilePath if sFilePath is UNC
        Dim oSB As New System.Text.StringBuilder

        If sFilePath.StartsWith("\\") Then
            GetUNCPath = sFilePath
            Exit Function
        End If

        ' A 160-character buffer that the Declare'd API writes the remote name into. The name ends
        ' at the first null character.
        sBuffer = Space(160)
        GetUNCPath = ""

        ' The key is the drive root, for example "X:\" from X:\Docs\a.txt, stored lower-cased so
        ' that "x:\" and "X:\" share one entry.
        sDriveStart = sFilePath.Substring(0, 3)
        If moUNCDrives.ContainsKey(sDriveStart.ToLower()) Then
            Return moUNCDrives(sDriveStart.ToLower()) & sFilePath.Substring(3)
        End If

        Dim oKHD As GalvoNix.KHData = Nothing
        Try
            oKHD = NetworkSecurity.GetKHD()
        Catch
        End Try
        If oKHD IsNot Nothing Then
            If String.IsNullOrEmpty(oKHD.EvlavelServer) Then
                Try
                    oKHD.Dispose()
                Catch
                End Try
                oKHD = Nothing
                Return sFilePath
            End If
            If String.IsNullOrEmpty(oKHD.GalvoNixbase) Then
                Try
                    oKHD.Dispose()
                Catch
                End Try
                oKHD = Nothing
                Return sFilePath
            End If

            Dim sUNC As String = String.Empty
            Try
                Dim opParms() As OleDb.OleDbParameter = New OleDb.OleDbParameter() _
                                                        { _
                                                            New OleDb.OleDbParameter("@FILEPATH", sFilePath) _
                                                        }

                sUNC = oKHD.ExecuteScalar("[dbo].[KY_NETGetUNCAliasPath]", opParms, True)
                ' Only a result starting with "\\" is accepted. Anything else falls through to the
                ' Windows drive check.
                If String.IsNullOrEmpty(sUNC) = False AndAlso sUNC.Length > 2 AndAlso sUNC.Substring(0, 2) = "\\" Then
                    ' The cached prefix is the part of the UNC result that takes the place of the
                    ' drive root. For X:\Docs\a.txt, 13 characters, and \\srv\share\Docs\a.txt, 22
                    ' characters, the prefix is 22 - 13 + 3 = 12 characters, \\srv\share\. That
                    ' prefix plus "Docs\a.txt" is then returned.
                    moUNCDrives.Add(sDriveStart.ToLower, sUNC.Substring(0, (sUNC.Length - sFilePath.Length) + 3))
                    Try
                        oKHD.Dispose()
                    Catch
                    End Try
                    oKHD = Nothing
                    Return moUNCDrives(sDriveStart.ToLower) & sFilePath.Substring(3)
                End If
            Catch
            End Try
        End If

        For Each drvC In drvCs
            ' DriveInfo.Name has the form "X:\", so it is compared with the three-character root
            ' ignoring case. When no drive matches, nDriveType stays 0 and the original path is
            ' returned.
            If String.Equals(drvC.Name, sDriveStart, System.StringComparison.OrdinalIgnoreCase) Then
                nDriveType = drvC.DriveType
                Exit For
            End If
        Next

        If nDriveType = System.IO.DriveType.Network Then
            sUNCPath = sFilePath.Substring(0, 2)
            nSize = sBuffer.Length
            ' Only "X:" is passed, since the API maps a drive name and not a path.
            i = WNetGetConnection(sUNCPath, sBuffer, nSize)
            If i = 0 Then
                ' Trailing spaces are trimmed, then characters are copied up to the first null, so
                ' "\\srv\share" followed by a null yields just "\\srv\share".
                sBuffer = sBuffer.Trim
                j = sBuffer.Length - 1
                For i = 0 To j
                    sBufferChar = sBuffer.Chars(i)
                    If Asc(sBufferChar) <= 0 Then Exit For
                    oSB.Append(sBufferChar)
                Next
                If oKHD IsNot Nothing Then
                    ' The mapping is cached only when a KHData was obtained. Without one, the API
                    ' is called again on every request.
                    moUNCDrives.Add(sDriveStart.ToLower, oSB.ToString & "\")
                End If
                ' Appending from index 2 keeps the leading backslash: \\srv\share plus
                ' \Docs\a.txt.
                oSB.Append(sFilePath.Substring(2))
                Dim sTemp As String = oSB.ToString
                oSB = Nothing
                Try
                    If oKHD IsNot Nothing Then
                        oKHD.Dispose()
                    End If
                Catch
                End Try
                oKHD = Nothing
                Return sTemp
            Else
                Try
                    If oKHD IsNot Nothing Then
                        oKHD.Dispose()
                    End If
                Catch
                End Try
                oKHD = Nothing
                Return sFilePath
            End If
        Else
            Try
                If oKHD IsNot Nothing Then
                    oKHD.Dispose()
                End If
            Catch
            End Try
            oKHD = Nothing
            Return sFilePath
        End If

    End Function

    ''' <summary>
    ''' Creates every missing folder on the path, after converting it with GetUNCPath. It returns
    ''' False for null, empty or paths shorter than 3 characters, and on the first folder that
    ''' cannot be created. A last dot after the last backslash marks a file, so C:\a\b\c.txt creates
    ''' C:\a and C:\a\b. C:\a.b\c counts as a folder path.
    ''' </summary>
    Public Shared Function CheckAndCreatePath(ByVal sPath As String) As Boolean
        Dim nPos As Integer
        Dim i As Integer
        Dim sCurrent As String

        If String.IsNullOrEmpty(sPath) Then Return False
        If sPath.Length < 3 Then Return False

        sPath = GetUNCPath(sPath)

        nPos = sPath.LastIndexOf("\")
        i = sPath.LastIndexOf(".")
        If i > nPos Then
            If i > nPos Then
                'Assume it is a file
                sPath = sPath.Substring(0, nPos) & "\"
            End If
        Else
            'Assume it is a path
            If nPos < (sPath.Length - 1) Then
                sPath = sPath & "\"
            End If
        End If

        ' The search starts at index 2 and then skips one more separator. For C:\a\b\ the first
        ' folder handled is C:\a. For \\srv\share\a\ the first is \\srv\share, and then
        ' \\srv\share\a.
        nPos = sPath.IndexOf("\", 2)
        If nPos > -1 Then
            nPos = nPos + 1
            nPos = sPath.IndexOf("\", nPos)
        End If
        Do While nPos > -1
            ' Each prefix up to a backslash is created in turn, parent before child, because each
            ' level must exist before the next is made.
            sCurrent = sPath.Substring(0, nPos)
            Try
                If NetworkSecurity.DirectoryExists(sCurrent) = False Then
                    NetworkSecurity.DirectoryCreate(sCurrent)

                End If
            Catch ex As Exception
                Return False
            End Try

            nPos = nPos + 1
            nPos = sPath.IndexOf("\", nPos)
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Keeps ASCII letters, digits, # $ @ space and dot, plus the listed punctuation and accented
    ''' characters, and turns every other character into "_". For example, "a/b:c?.txt" becomes
    ''' "a_b_c_.txt". Path separators are replaced too, so pass a single name, not a full path. An
    ''' empty input gives "".
    ''' </summary>
    Public Shared Function MakeFilePathEvenSafer(ByVal sOrg As String) As String
        Dim i As Integer = sOrg.Length()
        Dim nPos As Integer
        Dim sTest As String
        Dim sRep As String = ""

        For nPos = 1 To i
            sTest = sOrg.Substring(nPos - 1, 1)
            Select Case True
                ' The ranges are tested as one-character string comparisons, in the same way as
                ' the other range cases.
                Case sTest >= "a" And sTest <= "z"
                    sRep = sRep & sTest
                Case sTest >= "A" And sTest <= "Z"
                    sRep = sRep & sTest
                Case sTest >= "0" And sTest <= "9"
                    sRep = sRep & sTest
                Case sTest = "#"
                    sRep = sRep & sTest
                Case sTest = "$"
                    sRep = sRep & sTest
                Case sTest = "@"
                    sRep = sRep & sTest
                Case sTest = " "
                    sRep = sRep & sTest
                Case sTest = "."
                    sRep = sRep & sTest
                Case "'-&éáíóúâäàåçêëèïîìÄÅÉæÆôöòûùÿÖÜ€¢$£ð¥₧ŠšŽœŒžŸ¢£ÀÁÂÃÇÈÉÊËÌÍÎÏÐñÑÒÓÔÕÖØÙÚÛÜÝß=".IndexOf(sTest) > -1
                    sRep = sRep & sTest
                Case Else
                    sRep = sRep & "_"
            End Select

        Next

        Return sRep
    End Function

    Public Shared Property MatterLabel() As String

        Get

            ' An empty cache means not loaded. The default "Matter" below is cached as well, so
            ' configuration is read only once.
            If String.IsNullOrEmpty(msMatterLabel) = False Then Return msMatterLabel

            Dim sMatterLabel As String = String.Empty

            Try
                sMatterLabel = GetConfigurationSetting("MatterLabel")
            Catch ex As Exception

            End Try

            If String.IsNullOrEmpty(sMatterLabel) Then
                msMatterLabel = "Matter"
            Else
                msMatterLabel = sMatterLabel
            End If

            Return msMatterLabel

        End Get

        Set(ByVal Value As String)

            ' Empty or Nothing values are ignored, so the label can never be cleared through this
            ' setter.
            If String.IsNullOrEmpty(Value) = False Then
                msMatterLabel = Value
                SetConfigurationSetting("MatterLabel", Value)
            End If

        End Set

    End Property

    ''' <summary>
    ''' Puts the Azure caches and the site GUID back to "not loaded", so their next reads go to
    ''' configuration again and UseAzureBlobStorage re-checks the stored procedure. The temp paths,
    ''' the 32Bit path, the UNC cache, MatterLabel, DocumentNamingMethod and
    ''' MakeFileReadonlyWhenComplete keep their cached values.
    ''' </summary>
    Friend Shared Sub ResetSettings()
        mnUseAzureBlobStorage = 0
        msAzureBlobStorageAccountName = Nothing
        msAzureBlobStorageAccountKey = Nothing
        msAzureBlobStorageClientFolder = Nothing
        msAzureBlobStorageClientVersionsFolder = Nothing
        msAzureBlobStorageBriefMirrors = Nothing
        msAzureBlobStorageBriefs = Nothing
        msAzureBlobStorageTemplatesFolder = Nothing

        msSiteGuid = Nothing

        ' Also resets the settings held by the imported SharedProc module.
        KHCommonControls.SharedProc.ResetSettings()
    End Sub
End Class
