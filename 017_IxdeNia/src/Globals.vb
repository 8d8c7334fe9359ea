Option Explicit On
Option Infer Off

Imports System.IO
Imports GarlaZo
Imports GarlaZo.NetworkSecurity

Friend Class Globals

    ''' <summary>
    ''' Cache filled by EvlavelTempFolderPath once its folder chain exists; while empty, each read
    ''' rebuilds the chain.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String
    Private Shared msAzureHandler As String = String.Empty
    Private Shared msAzureEmailAddress As String = String.Empty

    ''' <summary>
    ''' Cache for SCWPFolder, set only after the authentication and connection checks pass.
    ''' </summary>
    Private Shared msSCWPFolder As String = String.Empty

    Shared Property EstablishingConnection() As Boolean = False
    ''' <summary>
    ''' GetGalvoNixObject sets this to True after a connection test passes; nothing in this class
    ''' sets it back to False.
    ''' </summary>
    Shared Property SuccessfulConnectionEstablished() As Boolean = False

    ''' <summary>
    ''' Returns True, after calling AddinModule.DoReset, unless a logon handler exists and either
    ''' NetworkSecurity.UseAzureBlobStorage is set or the Settings row is absent or false. Any
    ''' failure, including no connection or no handler, leaves the result True.
    ''' </summary>
    Shared Function MustReset() As Boolean
        Dim MySQLData As GalvoNix.KHData = Nothing
        Dim MySQLDataset As DataSet = Nothing
        Dim bCheckVersionAnyway As Boolean = True

        Try
            MySQLData = GetGalvoNixObject()
            ' If GetGalvoNixObject returned Nothing, this call throws, the empty Catch absorbs it,
            ' and the flag stays True so a reset follows. A nonzero error code skips the checks
            ' and also leads to a reset.
            If MySQLData.KHErrorCode() = 0 Then
                '
                ' 24/06/2022
                ' Variable "AzureEmailAddress" is not setup yet when this event is called.
                '
                If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    Try
                        ' Logon is attempted only while no handler exists; its failure is ignored
                        ' because the handler is tested again just below.
                        ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin", AddinModule.AzureEmailAddress)
                    Catch
                    End Try
                End If
                '
                ' 23/06/2022
                ' With Azure Authentication, we cannot get beyond this point
                ' to connect to the database for the check whether Azure is used.
                '
                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    ' When NetworkSecurity already reports blob storage, the database query is
                    ' skipped.
                    If NetworkSecurity.UseAzureBlobStorage Then
                        bCheckVersionAnyway = False
                    Else
                        ' A missing dataset or table leaves True. With no row the result is False;
                        ' otherwise it follows the row's KeyValue through CBool, and a value CBool
                        ' cannot convert throws into the Catch, leaving True.
                        MySQLDataset = MySQLData.FillDataSetFromStatementWithoutTransaction("SELECT [KeyValue] FROM [dbo].[Settings] WHERE [KeyName] = 'UseAzureBlobStorage'")
                        If MySQLDataset IsNot Nothing Then
                            If MySQLDataset.Tables IsNot Nothing Then
                                If MySQLDataset.Tables.Count > 0 Then
                                    If MySQLDataset.Tables(0).Rows.Count = 0 Then
                                        bCheckVersionAnyway = False
                                    ElseIf Not CBool(MySQLDataset.Tables(0).Rows(0).Item("KeyValue")) Then
                                        bCheckVersionAnyway = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch
        Finally
            ' Runs on every path, including after an exception, and disposal errors are swallowed
            ' so they cannot change the result.
            If MySQLDataset IsNot Nothing Then
                Try
                    MySQLDataset.Dispose()
                Catch
                End Try
                MySQLDataset = Nothing
            End If
            If MySQLData IsNot Nothing Then
                Try
                    MySQLData.Dispose()
                Catch
                End Try
                MySQLData = Nothing
            End If
        End Try

        If bCheckVersionAnyway Then
            AddinModule.DoReset()
        End If
        Return bCheckVersionAnyway

    End Function

    ''' <summary>
    ''' Until authentication and a connection check pass, returns an empty string without caching,
    ''' so later calls try again.
    ''' </summary>
    Public Shared Function SCWPFolder() As String
        If String.IsNullOrEmpty(msSCWPFolder) Then
            Dim bAuthenticated As Boolean = False
            AddinModule.CheckAzureAuthentication(bAuthenticated)
            If Not bAuthenticated Then
                Return String.Empty
            End If
            If Not AddinModule.CheckConnectionValid(Nothing, Nothing) Then
                Return String.Empty
            End If

            ' If NetworkSecurity.SCWPFolder gives an empty value, the cache stays empty and the
            ' checks run again on the next call.
            msSCWPFolder = NetworkSecurity.SCWPFolder

        End If
        Return msSCWPFolder
    End Function

    ''' <summary>
    ''' Hands the address to the authentication library and discards any exception, so callers never
    ''' learn of a failure.
    ''' </summary>
    Public Shared Sub IPChanged(sIPAddress As String)

        Try
            KHAzureAuthentication.Evlavel365Authentication.AuthenticateIPAddress(sIPAddress)
        Catch ex As Exception

        End Try

    End Sub

    Public Shared Sub SetAzureHandler(sAzureEmailAddress As String, ByRef sAzureHandlerCode As String)

    End Sub

    ''' <summary>
    ''' Takes the process name up to its first dot, so "App.Addin" gives "App"; a name without a dot
    ''' is returned unchanged. EvlavelTempFolderPath uses it as one folder level.
    ''' </summary>
    Public Shared Function GetMyRunName() As String
        Dim MyProcessName As String = Process.GetCurrentProcess().ProcessName
        Dim nIndex As Integer = MyProcessName.IndexOf(".")
        If nIndex > -1 Then
            MyProcessName = MyProcessName.Substring(0, nIndex)
        End If
        Return MyProcessName
    End Function

    ''' <summary>
    ''' Builds and caches a Temp folder three levels below the local application data folder,
    ''' creating each missing level in turn. It falls back to the system temp path when that folder
    ''' can't be read. If the base doesn't exist or any level can't be created, it returns an empty
    ''' string, which is not cached.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath As String
        Get
            Dim LocalAppDataPath As String = ""

            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                Return msEvlavelTempFolderPath
            End If

            Try
                LocalAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
            End Try
            If LocalAppDataPath = "" Then
                Try
                    LocalAppDataPath = System.IO.Path.GetTempPath()
                Catch ex As Exception
                End Try
            End If

            Dim bFound As Boolean = False
            If LocalAppDataPath = "" Then
                Return ""
            End If
            Try
                ' Cuts one trailing backslash so the existence check gets a plain folder path;
                ' "C:\Temp\" becomes "C:\Temp".
                If Right(LocalAppDataPath, 1) = "\" Then
                    LocalAppDataPath = LocalAppDataPath.Substring(0, LocalAppDataPath.Length - 1)
                End If
            Catch ex As Exception
            End Try
            Try
                bFound = NetworkSecurity.DirectoryExists(LocalAppDataPath)
            Catch ex As Exception
            End Try

            If Not bFound Then
                Return ""
            End If

            LocalAppDataPath = Path.Combine(LocalAppDataPath, "Evlavel")
            Try
                If Not NetworkSecurity.DirectoryExists(LocalAppDataPath) Then
                    NetworkSecurity.DirectoryCreate(LocalAppDataPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            ' Adds the run name as a level of its own, so a process named "App" gets a separate
            ' temp tree from every other program.
            LocalAppDataPath = Path.Combine(LocalAppDataPath, GetMyRunName())
            Try
                If Not NetworkSecurity.DirectoryExists(LocalAppDataPath) Then
                    NetworkSecurity.DirectoryCreate(LocalAppDataPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            LocalAppDataPath = Path.Combine(LocalAppDataPath, "Temp")
            Try
                If Not NetworkSecurity.DirectoryExists(LocalAppDataPath) Then
                    NetworkSecurity.DirectoryCreate(LocalAppDataPath)
                End If
            Catch ex As Exception
                Return ""
            End Try
            msEvlavelTempFolderPath = LocalAppDataPath
            Return LocalAppDataPath
        End Get
    End Property

    ''' <summary>
    ''' Empties sPath recursively and, if asked, removes it. With a cutoff date, the whole folder is
    ''' kept when any file beneath it was last accessed at or after that date.
    ''' </summary>
    Public Shared Sub ClearFolder(sPath As String, bDeleteFolderItself As Boolean, dClearOlderThan As Date)
        If DirectoryExists(sPath) Then
            ' Compares against the default Date value, which the two-argument overload passes to
            ' skip the age check.
            If dClearOlderThan <> Nothing Then
                Try
                    Dim Filenames As IEnumerable(Of String) = DirectoryEnumerateFiles(sPath, "*.*", SearchOption.AllDirectories)
                    For Each FullFilename As String In Filenames
                        ' One recent file is enough to abandon the clear, leaving all files and
                        ' subfolders in place. If the scan itself throws, the error is swallowed
                        ' and the clear goes ahead.
                        If System.IO.File.GetLastAccessTime(FullFilename) >= dClearOlderThan Then
                            Exit Sub
                        End If
                    Next
                Catch
                End Try
            End If
            ' Names are copied into a list before anything is deleted, so deletions can't disturb
            ' the enumeration. No Try surrounds this enumeration, so its failure reaches the
            ' caller.
            Dim FolderFileNames As IEnumerable(Of String) = DirectoryEnumerateFiles(sPath)
            Dim FolderFileNameList As New List(Of String)
            Dim nFileIndex As Integer
            For nFileIndex = 0 To FolderFileNames.Count - 1
                FolderFileNameList.Add(FolderFileNames(nFileIndex))
            Next
            For nFileIndex = 0 To FolderFileNameList.Count - 1
                Try
                    DeleteFileHard(FolderFileNameList(nFileIndex))
                Catch ex As Exception
                End Try
            Next
            Dim DirectoryNames As IEnumerable(Of String) = DirectoryEnumerateDirectories(sPath)
            Dim DirectoryNameList As New List(Of String)
            Dim nDirectoryIndex As Integer
            For nDirectoryIndex = 0 To DirectoryNames.Count - 1
                DirectoryNameList.Add(DirectoryNames(nDirectoryIndex))
            Next
            For nDirectoryIndex = 0 To DirectoryNameList.Count - 1
                Try
                    ' Each subfolder is always removed after being cleared, and it repeats the
                    ' cutoff check on its own contents with the same date.
                    ClearFolder(DirectoryNameList(nDirectoryIndex), True, dClearOlderThan)
                Catch ex As Exception
                End Try
            Next
            Try
                If bDeleteFolderItself Then
                    ' The recursive delete also removes anything the per-file passes could not.
                    DirectoryDelete(sPath, True)
                End If
            Catch
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Clears without an age check by passing the default Date value.
    ''' </summary>
    Public Shared Sub ClearFolder(sPath As String, bDeleteFolderItself As Boolean)

        ClearFolder(sPath, bDeleteFolderItself, Nothing)

    End Sub

    ''' <summary>
    ''' Creates a new, uniquely named folder under EvlavelTempFolderPath and returns its path. It
    ''' returns an empty string if the base path is empty or creation fails. With bClear, existing
    ''' sibling folders are cleared first.
    ''' </summary>
    Public Shared Function CreateATempFolder(bClear As Boolean) As String

        Dim sTempFolderPath As String = EvlavelTempFolderPath
        Dim sGuid As String

        If bClear Then
            Try
                Dim sDirectories() As String = DirectoryGetDirectories(sTempFolderPath)
                Dim nIndex As Integer
                For nIndex = 0 To sDirectories.Count - 1
                    Dim sDirectory As String = sDirectories(nIndex)
                    Try
                        ' A folder is deleted only if none of its files was accessed in the last
                        ' 14 days. One last touched 15 days ago goes, one touched yesterday stays.
                        ClearFolder(sDirectory.ToString(), True, Date.Now.AddDays(-14))
                    Catch
                    End Try
                Next
            Catch ex As Exception
            End Try

        End If
        If String.IsNullOrEmpty(sTempFolderPath) Then
            Return ""
        End If
        ' A GUID without hyphens is 32 hex characters, which gives each call its own folder name
        ' beneath the temp path.
        sGuid = sTempFolderPath + "\" + Guid.NewGuid().ToString().Replace("-", "")
        Try
            DirectoryCreate(sGuid)
        Catch ex As Exception
            Return ""
        End Try
        Return sGuid
    End Function

    ''' <summary>
    ''' Returns a data object that has passed a connection test, or Nothing. The caller owns a
    ''' non-Nothing result and must dispose it, as the Finally blocks in MustReset and
    ''' CheckAzureBlobStorage do.
    ''' </summary>
    Public Shared Function GetGalvoNixObject() As GalvoNix.KHData

        Dim bEventActive As Boolean = False

        Try
            ' The AzureAuthentication handler is attached only while construction and the test
            ' query run. The Finally removes it on every exit, and bEventActive keeps it from
            ' removing a handler that was never added.
            AddHandler GalvoNix.KHData.AzureAuthentication, AddressOf AddinModule.AzureAuthentication
            bEventActive = True

            Dim GalvoNixObject As GalvoNix.KHData = Nothing

            Try
                GalvoNixObject = New GalvoNix.KHData(True, True)
                ' For error code 4, the user is shown whatever KHError and AzureError text exists,
                ' then the object is disposed and Nothing is returned.
                If GalvoNixObject IsNot Nothing AndAlso GalvoNixObject.KHErrorCode() = 4 Then
                    Try
                        Dim sErr As String = "4 - "
                        Try
                            If Not String.IsNullOrEmpty(GalvoNixObject.KHError()) Then
                                sErr &= GalvoNixObject.KHError().Trim()
                            Else
                                sErr &= "No KHError Returned"
                            End If
                        Catch
                        End Try
                        Try
                            If Not String.IsNullOrEmpty(GalvoNixObject.AzureError) Then
                                sErr &= "; AzureError=" & GalvoNixObject.AzureError
                            End If
                        Catch
                        End Try
                        AddinModule.ShowUserInfo("Cannot connect to Evlavel", sErr)

                    Catch
                    End Try

                    Try
                        GalvoNixObject.Dispose()
                    Catch
                    End Try
                    GalvoNixObject = Nothing
                End If
                If GalvoNixObject IsNot Nothing Then
                    GalvoNixObject.ApplicationName("KHFramework")
                    Dim bOK As Boolean = False
                    Dim MySQLDataset As DataSet = Nothing
                    Try
                        Try
                            ' A trivial query proves the connection works. If it throws, the
                            ' connection checker's authentication and validity checks can still
                            ' mark it as working.
                            MySQLDataset = GalvoNixObject.FillDataSetFromStatementWithoutTransaction("select 1 as [success]", False, True)
                            If MySQLDataset.Tables(0).Rows(0).Item("success") = 1 Then
                                bOK = True
                            End If
                        Catch ex As Exception
                            Try
                                Dim bAuthenticated As Boolean = False
                                KHConnectionChecker.ConnectionChecker.CheckAzureAuthentication(bAuthenticated)
                                If bAuthenticated AndAlso KHConnectionChecker.ConnectionChecker.CheckConnectionValid() Then
                                    bOK = True
                                End If
                            Catch ex2 As Exception
                            End Try
                        End Try
                    Finally
                        If MySQLDataset IsNot Nothing Then
                            Try
                                MySQLDataset.Dispose()
                            Catch
                            End Try
                            MySQLDataset = Nothing
                        End If
                    End Try
                    ' A failed test shows the lost-connection message and discards the object, so
                    ' callers only receive objects that answered.
                    If bOK Then
                        SuccessfulConnectionEstablished = True
                    Else
                        AddinModule.ShowUserInfo("Cannot connect to Evlavel", "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists.")
                        Try
                            GalvoNixObject.Dispose()
                        Catch
                        End Try
                        GalvoNixObject = Nothing
                    End If
                End If
            Catch
            End Try

            Return GalvoNixObject
        Catch
        Finally
            If bEventActive Then
                RemoveHandler GalvoNix.KHData.AzureAuthentication, AddressOf AddinModule.AzureAuthentication
            End If
        End Try
        ' Reached only when the outer Try fails, for example if AddHandler throws.
        Return Nothing
    End Function

    ''' <summary>
    ''' A configuration value of exactly "True" returns True at once. Otherwise the database
    ''' Settings row decides, and when it allows blob storage the account settings are loaded into
    ''' NetworkSecurity. A failed query or load returns True; a missing account name or key returns
    ''' False.
    ''' </summary>
    Public Shared Function CheckAzureBlobStorage() As Boolean
        Try
            ' The comparison is case-sensitive, so "true" falls through to the database check.
            If KHCommonControls.SharedProc.GetConfigurationSetting("UseAzureBlobStorage", "False") = "True" Then
                Return True
            End If
        Catch
        End Try

        Dim MySQLData As GalvoNix.KHData = Nothing
        Dim MySQLDataset As DataSet = Nothing
        Dim bCheckAzureBlobStorage As Boolean = True

        Try
            ' A Nothing object makes the query throw, which returns True; the Finally still
            ' disposes whatever was created.
            MySQLData = GetGalvoNixObject()
            MySQLDataset = MySQLData.FillDataSetFromStatementWithoutTransaction("SELECT [KeyValue] FROM [dbo].[Settings] WHERE [KeyName] = 'UseAzureBlobStorage'", False, True)
            If MySQLDataset.Tables(0).Rows.Count = 0 Then
                bCheckAzureBlobStorage = False
            Else
                ' A missing row or a false KeyValue turns the blob setup off, and the method then
                ' returns False.
                If MySQLDataset.Tables(0).Rows(0).Item("KeyValue") = False Then
                    bCheckAzureBlobStorage = False
                End If
            End If
        Catch ex As Exception
            Return True
        Finally
            If MySQLDataset IsNot Nothing Then
                Try
                    MySQLDataset.Dispose()
                Catch
                End Try
                MySQLDataset = Nothing
            End If
            If MySQLData IsNot Nothing Then
                Try
                    MySQLData.Dispose()
                Catch
                End Try
                MySQLData = Nothing
            End If
        End Try
        '
        ' Do we want to check Azure Blob Storage?
        '
        If bCheckAzureBlobStorage Then
            Try
                KHCommonControls.SharedProc.ResetSettings()

                Dim sAzureBlobStorageAccountName As String = String.Empty
                Dim sAzureBlobStorageAccountKey As String = String.Empty
                Dim sAzureBlobStorageBriefMirrors As String = String.Empty
                Dim sAzureBlobStorageBriefs As String = String.Empty
                Dim sAzureBlobStorageClientFolder As String = String.Empty
                Dim sAzureBlobStorageClientVersionsFolder As String = String.Empty
                Dim sAzureBlobStorageTemplatesFolder As String = String.Empty

                Try
                    ' Each read has its own Try, so one failing read leaves only its own value
                    ' empty. Only the account key and name are required; the five folder settings
                    ' may stay empty.
                    sAzureBlobStorageAccountKey = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey", String.Empty, True)
                Catch ex As Exception
                End Try
                Try
                    sAzureBlobStorageAccountName = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName", String.Empty, True)
                Catch ex As Exception
                End Try

                Try
                    sAzureBlobStorageBriefMirrors = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageBriefMirrors", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sAzureBlobStorageBriefs = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageBriefs", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sAzureBlobStorageClientFolder = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientFolder", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sAzureBlobStorageClientVersionsFolder = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientVersionsFolder", String.Empty)
                Catch ex As Exception
                End Try
                Try
                    sAzureBlobStorageTemplatesFolder = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageTemplatesFolder", String.Empty)
                Catch ex As Exception
                End Try
                If String.IsNullOrEmpty(sAzureBlobStorageAccountKey) Then
                    Return False
                End If
                If String.IsNullOrEmpty(sAzureBlobStorageAccountName) Then
                    Return False
                End If

                ' All seven values are handed over in one call, with True as the first argument,
                ' and the method then reports True.
                GarlaZo.NetworkSecurity.SetAzureBlobStorageWithoutUpdate(True, sAzureBlobStorageAccountName, sAzureBlobStorageAccountKey, sAzureBlobStorageBriefMirrors, sAzureBlobStorageBriefs, sAzureBlobStorageClientFolder, sAzureBlobStorageClientVersionsFolder, sAzureBlobStorageTemplatesFolder)

                Return True
            Catch ex As Exception
                ' A failure anywhere in the loading still reports True.
                Return True
            End Try
        Else
            ' Reached when the Settings row is missing or its KeyValue is false.
            Return False
        End If
    End Function

End Class
