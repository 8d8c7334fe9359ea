' Reads the registry to find the Outlook version and whether Ghostscript is installed, and opens
' or creates per-user settings keys under HKCU\Software\Evlavel. The four key getters repeat the
' same walk: open or create Software, then Evlavel, then one named subkey, closing each parent and
' handing the last key to the caller. GetOfficeVersion parses the number after the last dot of the
' CurVer default value. IsGhostscriptActive probes up to three uninstall key locations once per
' process and caches the result and the executable path in shared fields, which GhostScriptPath
' reads.
Imports Microsoft.Win32
Imports System.IO

Class RegCode
    'this class uses the registry to to determine the office version of the machine
    'registry entries used are:
    'HKEY_CLASSES_ROOT\Outlook.Application\CurVer (this value will be 0.11 for office 2003 and 0.12 for office 2007)

    Private Shared mbGhostScriptChecked As Boolean
    ''' <summary>
    ''' Set True only when an uninstall key was found. After the first check, every call returns it
    ''' directly without touching the registry again.
    ''' </summary>
    Private Shared mbGhostScriptActive As Boolean
    ''' <summary>
    ''' Holds the install folder joined with the console executable name, with no extension, or an
    ''' empty string when the key had no app path.
    ''' </summary>
    Private Shared msGhostScriptPath As String

    ''' <summary>
    ''' Returns 0 when the key is missing, unreadable or not numeric. A default value ending in
    ''' ".12" gives 12. A value with no dot is parsed whole, because LastIndexOf returns -1 and
    ''' Substring(0) keeps the full string.
    ''' </summary>
    Friend Shared Function GetOfficeVersion() As Integer
        Dim rk As RegistryKey
        Dim rkLatest As RegistryKey
        Dim skey As String

        Try
            rk = Registry.ClassesRoot.OpenSubKey("Outlook.Application", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            Return 0
        End Try

        If rk Is Nothing Then Return 0

        Try
            rkLatest = rk.OpenSubKey("CurVer", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            rkLatest = Nothing
        End Try
        ' The parent is closed whether or not CurVer opened, so no path leaks the handle to rk.
        rk.Close()

        If rkLatest Is Nothing Then Return 0

        ' The "0" fallback covers a CurVer key with no default value, so the parse below yields 0
        ' instead of failing on Nothing.
        skey = rkLatest.GetValue("", "0").ToString
        rkLatest.Close()

        Try
            skey = skey.Substring(skey.LastIndexOf(".") + 1)
        Catch ex As Exception

        End Try

        Try
            ' A non-numeric tail makes CInt throw. The empty catch then falls through to Return 0.
            Return CInt(skey)
        Catch ex As Exception
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Opens HKCU\Software\Evlavel\&lt;assembly name&gt; for read and write, creating any missing
    ''' level. Returns Nothing if any level cannot be opened or created. The caller gets the open
    ''' key.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey() As Microsoft.Win32.RegistryKey
        Dim rkCompany As Microsoft.Win32.RegistryKey
        Dim rkEvlavel As Microsoft.Win32.RegistryKey
        Dim rkApp As Microsoft.Win32.RegistryKey
        Dim sApplication As String = ""

        Try
            ' GetName().ToString gives the display name, "Name, Version=..., ...", and the cut
            ' below keeps the part before the first comma. With no comma, Substring throws and
            ' sApplication keeps the full display name.
            sApplication = System.Reflection.Assembly.GetExecutingAssembly.GetName().ToString
            sApplication = sApplication.Substring(0, sApplication.IndexOf(","))
        Catch ex As Exception

        End Try

        ' Reached when reflection failed before the first assignment, so the key path never ends
        ' in an empty segment.
        If String.IsNullOrEmpty(sApplication) Then sApplication = "Unknown"
        rkCompany = Nothing

        Try
            ' Opening first and creating only on failure means an existing key is reused.
            ' CreateSubKey would also open an existing key, so it serves here as the fallback for
            ' either case.
            rkCompany = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkCompany Is Nothing Then
            Try
                rkCompany = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If rkCompany Is Nothing Then Return Nothing

        rkEvlavel = Nothing
        Try
            rkEvlavel = rkCompany.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkEvlavel Is Nothing Then
            Try
                rkEvlavel = rkCompany.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkEvlavel = Nothing
            End Try
        End If
        ' The parent is closed as soon as the child is obtained. The child handle stays usable on
        ' its own, so only the final key stays open.
        rkCompany.Close()
        If rkEvlavel Is Nothing Then Return Nothing


        rkApp = Nothing
        Try
            rkApp = rkEvlavel.OpenSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkApp Is Nothing Then
            Try
                rkApp = rkEvlavel.CreateSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkApp = Nothing
            End Try
        End If
        rkEvlavel.Close()
        ' Every failed level returns Nothing instead of throwing, so callers must check for
        ' Nothing before using the key.
        If rkApp Is Nothing Then Return Nothing


        ' The caller owns this open read/write key and must close or dispose it.
        Return rkApp
    End Function


    ''' <summary>
    ''' Follows the same open-or-create walk as GetAppRegistryKey, but the last level is a fixed
    ''' name instead of the assembly name. It returns Nothing on any failure.
    ''' </summary>
    Friend Shared Function GetLauncherRegistryKey() As Microsoft.Win32.RegistryKey
        Dim rkCompany As Microsoft.Win32.RegistryKey
        Dim rkEvlavel As Microsoft.Win32.RegistryKey
        Dim rkApp As Microsoft.Win32.RegistryKey
        Dim sApplication As String = "KHLocalFrameworkLauncher"

        rkCompany = Nothing

        Try
            rkCompany = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkCompany Is Nothing Then
            Try
                rkCompany = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If rkCompany Is Nothing Then Return Nothing

        rkEvlavel = Nothing
        Try
            rkEvlavel = rkCompany.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkEvlavel Is Nothing Then
            Try
                rkEvlavel = rkCompany.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkEvlavel = Nothing
            End Try
        End If
        rkCompany.Close()
        If rkEvlavel Is Nothing Then Return Nothing


        rkApp = Nothing
        Try
            rkApp = rkEvlavel.OpenSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkApp Is Nothing Then
            Try
                rkApp = rkEvlavel.CreateSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkApp = Nothing
            End Try
        End If
        rkEvlavel.Close()
        If rkApp Is Nothing Then Return Nothing


        Return rkApp
    End Function

    ''' <summary>
    ''' Follows the same three-level open-or-create walk with a fixed final subkey. The caller
    ''' receives and owns the open key.
    ''' </summary>
    Friend Shared Function GetDesignRegistryKey() As Microsoft.Win32.RegistryKey
        Dim rkCompany As Microsoft.Win32.RegistryKey
        Dim rkEvlavel As Microsoft.Win32.RegistryKey
        Dim rkApp As Microsoft.Win32.RegistryKey
        Dim sApplication As String = ""

        sApplication = "KHDesign"

        rkCompany = Nothing

        Try
            rkCompany = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkCompany Is Nothing Then
            Try
                rkCompany = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If rkCompany Is Nothing Then Return Nothing

        rkEvlavel = Nothing
        Try
            rkEvlavel = rkCompany.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkEvlavel Is Nothing Then
            Try
                rkEvlavel = rkCompany.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkEvlavel = Nothing
            End Try
        End If
        rkCompany.Close()
        If rkEvlavel Is Nothing Then Return Nothing


        rkApp = Nothing
        Try
            rkApp = rkEvlavel.OpenSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkApp Is Nothing Then
            Try
                rkApp = rkEvlavel.CreateSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkApp = Nothing
            End Try
        End If
        rkEvlavel.Close()
        If rkApp Is Nothing Then Return Nothing


        Return rkApp
    End Function


    ''' <summary>
    ''' The checked flag is set before probing, so a failed probe is cached too. Later calls return
    ''' False even if Ghostscript is installed after the first call.
    ''' </summary>
    Public Shared Function IsGhostscriptActive() As Boolean
        If mbGhostScriptChecked = True Then Return mbGhostScriptActive

        mbGhostScriptChecked = True

        Dim rk As RegistryKey = Nothing
        Try
            ' The first probe uses the process's default registry view.
            rk = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
        Catch ex As Exception
            rk = Nothing
        End Try


        If rk Is Nothing Then
            Try
                ' The second probe reads the Wow6432Node copy, where 32-bit installers register,
                ' for when the process sees the 64-bit view.
                rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432node\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                rk = Nothing
            End Try
        End If

        If rk Is Nothing Then
            Try
                ' The third probe asks explicitly for the 64-bit view, so a 32-bit process can
                ' still find a 64-bit install. If OpenSubKey returns Nothing, rk stays Nothing and
                ' detection reports False.
                rk = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry64)
                rk = rk.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
            Catch ex As Exception

            End Try
        End If

        ' Finding the key is enough to report Ghostscript as active, even when the app path value
        ' below turns out to be empty.
        If rk Is Nothing = False Then
            mbGhostScriptActive = True
            'we could find Ghostscript at a particular location. We can find it where ever we want to install an app by reading its Inno Setup entry.
            Dim stemp As String = rk.GetValue("Inno Setup: App Path", "").ToString
            If String.IsNullOrEmpty(stemp) = True Then
                msGhostScriptPath = ""
            Else
                msGhostScriptPath = stemp
                ' The 64-bit console executable is preferred when it exists in the folder.
                ' Otherwise the 32-bit name is used without checking that file. For example,
                ' "<folder>" containing gswin64c.exe becomes "<folder>\gswin64c".
                If File.Exists(System.IO.Path.Combine(msGhostScriptPath, "gswin64c.exe")) = True Then
                    msGhostScriptPath = msGhostScriptPath & "\" & "gswin64c"
                Else
                    msGhostScriptPath = msGhostScriptPath & "\" & "gswin32c"
                End If

            End If
            rk.Dispose()
            rk = Nothing
        End If


        Return mbGhostScriptActive
    End Function


    ''' <summary>
    ''' Runs detection on the first call if nothing has called IsGhostscriptActive yet. It returns
    ''' an empty string when Ghostscript was not found or no app path was recorded.
    ''' </summary>
    Public Shared Function GhostScriptPath() As String
        If IsGhostscriptActive() = False Then
            ' Clears the cached path, so the field agrees with the inactive result for any later
            ' reader.
            msGhostScriptPath = ""
            Return msGhostScriptPath
        End If

        If String.IsNullOrEmpty(msGhostScriptPath) = True Then
            Return ""
        End If

        Return msGhostScriptPath
    End Function

    ''' <summary>
    ''' Follows the same open-or-create walk under HKCU\Software\Evlavel, ending at the Skin subkey.
    ''' It returns Nothing if any level cannot be opened or created, and otherwise an open
    ''' read/write key the caller must close.
    ''' </summary>
    Friend Shared Function GetEvlavelSkinRegistryKey() As Microsoft.Win32.RegistryKey
        Dim rkCompany As Microsoft.Win32.RegistryKey
        Dim rkEvlavel As Microsoft.Win32.RegistryKey
        Dim rkApp As Microsoft.Win32.RegistryKey
        Dim sApplication As String = "Skin"

        rkCompany = Nothing

        Try
            rkCompany = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkCompany Is Nothing Then
            Try
                rkCompany = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If rkCompany Is Nothing Then Return Nothing

        rkEvlavel = Nothing
        Try
            rkEvlavel = rkCompany.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkEvlavel Is Nothing Then
            Try
                rkEvlavel = rkCompany.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkEvlavel = Nothing
            End Try
        End If
        rkCompany.Close()
        If rkEvlavel Is Nothing Then Return Nothing


        rkApp = Nothing
        Try
            rkApp = rkEvlavel.OpenSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If rkApp Is Nothing Then
            Try
                rkApp = rkEvlavel.CreateSubKey(sApplication, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                rkApp = Nothing
            End Try
        End If
        rkEvlavel.Close()
        If rkApp Is Nothing Then Return Nothing


        Return rkApp
    End Function


End Class
