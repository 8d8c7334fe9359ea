' Finds per-user settings keys and detects installed helper programs through the Windows registry.
' Four key functions walk HKEY_CURRENT_USER\Software\Evlavel\<name>. Each opens every level with
' write access, creates any level that is missing, and hands the final open key to the caller, who
' must dispose it. The detection functions read HKEY_CLASSES_ROOT and HKEY_LOCAL_MACHINE once and
' keep the outcome in shared fields, so later calls return the cached answer without touching the
' registry. GhostScriptPath needs IsGhostscriptActive to have filled msGhostScriptPath first, and
' calls it itself to ensure that order.
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Registry helpers for the preview control. They detect the installed Outlook version, Acrobat and
''' Ghostscript, and open or create writable settings keys under
''' HKEY_CURRENT_USER\Software\Evlavel. The detection results are cached in shared fields for the
''' life of the process.
''' </summary>
Friend Class RegCode

    ''' <summary>
    ''' Set to True at the start of the first IsGhostscriptActive call, before any lookup, so
    ''' detection runs only once per process even when every lookup fails.
    ''' </summary>
    Private Shared mbGhostScriptChecked As Boolean
    Private Shared mbGhostScriptActive As Boolean
    ''' <summary>
    ''' Holds the install folder plus "\gswin64c" or "\gswin32c" with no file extension. It is empty
    ''' when the uninstall entry has no App Path value, and Nothing until detection finds the entry.
    ''' </summary>
    Private Shared msGhostScriptPath As String
    ''' <summary>
    ''' Tri-state cache for IsAcrobatActive: 0 means not yet checked, 1 means the registered
    ''' executable path passed the file check, and 2 means any other outcome.
    ''' </summary>
    Private Shared mnAcrobatActive As Integer = 0

    ''' <summary>
    ''' Returns the number after the last dot of the CurVer default value under the
    ''' Outlook.Application ProgID. It returns 0 when either key is missing or cannot be opened, or
    ''' when that text is not numeric. For example, a value ending in ".16" yields 16.
    ''' </summary>
    Friend Shared Function GetOfficeVersion() As Integer

        Dim OutlookVersion As String
        Dim oRegistryLocation As RegistryKey
        Try
            oRegistryLocation = Registry.ClassesRoot.OpenSubKey("Outlook.Application", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            Return 0
        End Try
        If oRegistryLocation Is Nothing Then Return 0
        Dim oProgIdKey As RegistryKey = oRegistryLocation
        Try
            oRegistryLocation = oRegistryLocation.OpenSubKey("CurVer", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            oProgIdKey.Dispose()
            Return 0
        End Try
        ' The ProgID key is closed as soon as its CurVer child is open, and the child handle stays
        ' usable on its own.
        oProgIdKey.Dispose()
        If oRegistryLocation Is Nothing Then Return 0

        ' The "0" default covers a CurVer key that has no default value, and that case then flows
        ' through to a result of 0.
        OutlookVersion = oRegistryLocation.GetValue("", "0").ToString
        oRegistryLocation.Dispose()
        Try
            ' With no dot, LastIndexOf returns -1, so Substring starts at 0 and keeps the whole
            ' text for CInt to try.
            OutlookVersion = OutlookVersion.Substring(OutlookVersion.LastIndexOf(".") + 1)
        Catch ex As Exception
        End Try
        Try
            ' CInt throws on text such as "abc", and the empty catch falls through to the final
            ' Return 0.
            Return CInt(OutlookVersion)
        Catch ex As Exception
        End Try
        Return 0
    End Function

    '------------------------------------------------------------------------------------
    Friend Shared Function GetAppRegistryKey() As RegistryKey

        ' Opens or creates HKEY_CURRENT_USER\Software\Evlavel\<assembly name> with write access
        ' and returns it. It returns Nothing if any level can neither be opened nor created, and
        ' the caller owns the returned key and must dispose it.
        Dim oParentRegKey As RegistryKey
        Dim oGroupRegKey As RegistryKey
        Dim oAppRegKey As RegistryKey
        Dim sAppName As String = ""

        Try
            ' GetName.ToString gives the full display name, such as "ZenroTro,
            ' Version=...". Only the part before the first comma is used as the key name.
            sAppName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            ' If the name has no comma, IndexOf returns -1 and Substring throws. The catch then
            ' leaves the full display name from the previous line in sAppName.
            sAppName = sAppName.Substring(0, sAppName.IndexOf(","))
        Catch ex As Exception
        End Try
        ' sAppName is only empty here if reading the assembly name itself failed.
        If String.IsNullOrEmpty(sAppName) Then
            sAppName = "Unknown"
        End If

        'Used the prior Registry Access Hive of CurrentUser as USERS is HKEY_USERS
        '	This user hive isn't available to the current users login...

        '// \\HKEY_CURRENT_USER\Software\XXXX Productions\YYYY
        oParentRegKey = Nothing
        Try
            oParentRegKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        ' Each level tries OpenSubKey first and falls back to CreateSubKey, which also opens the
        ' key if it already exists by then.
        If oParentRegKey Is Nothing Then
            Try
                oParentRegKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oParentRegKey Is Nothing Then Return Nothing

        oGroupRegKey = Nothing
        Try
            oGroupRegKey = oParentRegKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oGroupRegKey Is Nothing Then
            Try
                oGroupRegKey = oParentRegKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oParentRegKey.Dispose()
                Return Nothing
            End Try
        End If
        ' The parent is disposed on both the success path and the failure path above, so the
        ' caller only ever holds the innermost key.
        oParentRegKey.Dispose()

        If oGroupRegKey Is Nothing Then Return Nothing

        oAppRegKey = Nothing
        Try
            oAppRegKey = oGroupRegKey.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oAppRegKey Is Nothing Then
            Try
                oAppRegKey = oGroupRegKey.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oGroupRegKey.Dispose()
                Return Nothing
            End Try
        End If
        ' The returned app key stays valid after its group key is disposed.
        oGroupRegKey.Dispose()

        If oAppRegKey Is Nothing Then Return Nothing

        Return oAppRegKey

    End Function
    '------------------------------------------------------------------------------------
    Friend Shared Function GetLauncherRegistryKey() As RegistryKey

        ' Same open-or-create walk as GetAppRegistryKey, but with the fixed leaf name
        ' KHLocalFrameworkLauncher, so every calling assembly gets the same key.
        Dim oParentRegKey As RegistryKey
        Dim oGroupRegKey As RegistryKey
        Dim oAppRegKey As RegistryKey
        Dim sAppName As String = "KHLocalFrameworkLauncher"

        'Used the prior Registry Access Hive of CurrentUser as USERS is HKEY_USERS
        '	This user hive isn't available to the current users login...

        '// \\HKEY_CURRENT_USER\Software\XXXX Productions\YYYY
        oParentRegKey = Nothing
        Try
            oParentRegKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oParentRegKey Is Nothing Then
            Try
                oParentRegKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oParentRegKey Is Nothing Then Return Nothing

        oGroupRegKey = Nothing
        Try
            oGroupRegKey = oParentRegKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oGroupRegKey Is Nothing Then
            Try
                oGroupRegKey = oParentRegKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oParentRegKey.Dispose()
                Return Nothing
            End Try
        End If
        oParentRegKey.Dispose()

        If oGroupRegKey Is Nothing Then Return Nothing

        oAppRegKey = Nothing
        Try
            oAppRegKey = oGroupRegKey.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oAppRegKey Is Nothing Then
            Try
                oAppRegKey = oGroupRegKey.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oGroupRegKey.Dispose()
                Return Nothing
            End Try
        End If
        oGroupRegKey.Dispose()

        If oAppRegKey Is Nothing Then Return Nothing

        Return oAppRegKey

    End Function

    ''' <summary>
    ''' Same walk, ending at Software\Evlavel\KHDesign. It returns Nothing on failure, and the
    ''' caller must dispose any key it gets.
    ''' </summary>
    Friend Shared Function GetDesignRegistryKey() As RegistryKey

        Dim oParentRegKey As RegistryKey
        Dim oGroupRegKey As RegistryKey
        Dim oAppRegKey As RegistryKey
        Dim sAppName As String = ""

        '// \\HKEY_CURRENT_USER\Software\XXXX Productions\YYYY
        sAppName = "KHDesign"
        oParentRegKey = Nothing
        Try
            oParentRegKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oParentRegKey Is Nothing Then
            Try
                oParentRegKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oParentRegKey Is Nothing Then Return Nothing

        oGroupRegKey = Nothing
        Try
            oGroupRegKey = oParentRegKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oGroupRegKey Is Nothing Then
            Try
                oGroupRegKey = oParentRegKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oParentRegKey.Dispose()
                Return Nothing
            End Try
        End If
        oParentRegKey.Dispose()

        If oGroupRegKey Is Nothing Then Return Nothing

        oAppRegKey = Nothing
        Try
            oAppRegKey = oGroupRegKey.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oAppRegKey Is Nothing Then
            Try
                oAppRegKey = oGroupRegKey.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oGroupRegKey.Dispose()
                Return Nothing
            End Try
        End If
        oGroupRegKey.Dispose()

        If oAppRegKey Is Nothing Then Return Nothing

        Return oAppRegKey

    End Function

    ''' <summary>
    ''' Reports whether the default value of Software\Adobe\Acrobat\Exe under HKEY_CLASSES_ROOT
    ''' names a file that the file check accepts. The result is cached in mnAcrobatActive, so only
    ''' the first call reads the registry.
    ''' </summary>
    Public Shared Function IsAcrobatActive() As Boolean

        ' The loop body runs at most once, because every exit leaves mnAcrobatActive non-zero. Do
        ' While is used so that Exit Do can skip the remaining steps after any failed lookup.
        Do While mnAcrobatActive = 0
            Dim oAcro As RegistryKey = Nothing
            Try
                oAcro = Registry.ClassesRoot.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                mnAcrobatActive = 2
                Exit Do
            End Try
            If oAcro Is Nothing Then
                mnAcrobatActive = 2
                Exit Do
            End If

            Try
                oAcro = oAcro.OpenSubKey("Adobe", RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                mnAcrobatActive = 2
                Exit Do
            End Try
            If oAcro Is Nothing Then
                mnAcrobatActive = 2
                Exit Do
            End If

            Try
                oAcro = oAcro.OpenSubKey("Acrobat", RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                mnAcrobatActive = 2
                Exit Do
            End Try
            If oAcro Is Nothing Then
                mnAcrobatActive = 2
                Exit Do
            End If

            Try
                oAcro = oAcro.OpenSubKey("Exe", RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                mnAcrobatActive = 2
                Exit Do
            End Try
            If oAcro Is Nothing Then
                mnAcrobatActive = 2
                Exit Do
            End If

            Dim sValue As String = String.Empty
            Try
                ' GetValue returns Nothing when there is no default value. ToString then throws,
                ' and the empty catch leaves sValue empty, which counts as not found.
                sValue = oAcro.GetValue("").ToString.Trim
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(sValue) Then
                mnAcrobatActive = 2
                Exit Do
            End If

            ' Set to 2 before the file check so that a throw inside the Try still ends the loop
            ' with a definite result.
            mnAcrobatActive = 2
            Try
                ' Strips one pair of surrounding quotes, so "X:\dir\app.exe" in quotes becomes
                ' X:\dir\app.exe. A lone quote character passes both tests, then Substring(1, -1)
                ' throws and the result stays 2.
                If sValue.Substring(0, 1) = """" AndAlso sValue.Substring(sValue.Length - 1, 1) = """" Then
                    sValue = sValue.Substring(1, sValue.Length - 2)
                    If String.IsNullOrEmpty(sValue) Then
                        mnAcrobatActive = 2
                        Exit Do
                    End If
                End If
                ' Only a True from GarlaZo.NetworkSecurity.FileExists turns the cached state into
                ' 1.
                If GarlaZo.NetworkSecurity.FileExists(sValue) = True Then
                    mnAcrobatActive = 1
                End If
            Catch ex As Exception
            End Try

        Loop
        If mnAcrobatActive = 1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Looks up the uninstall entry "GPL Ghostscript Lite_is1" under HKEY_LOCAL_MACHINE and, if
    ''' found, records the install folder and console executable name. The answer is computed once
    ''' per process. The key existing is enough to make it True, even when the path value is
    ''' missing.
    ''' </summary>
    Public Shared Function IsGhostscriptActive() As Boolean
        If mbGhostScriptChecked = False Then
            mbGhostScriptChecked = True
            '//HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1
            '//(1)Inno Setup:: USE THIS ONE - App Path	Path	c:\Program Files (x86)\gs\gs9.52
            '//(2)Inno Setup : : Icon Files	Path	c:\Program Files(x86)\gs\gs9.52\lib
            '//> InstallLocation REG_SZ	c:\Program Files(x86)\gs\gs9.52<\gs\gs9.52\bin\ 64 - bit
            '//(3) InstallLocation REG_SZ   C:\Program Files (x86)\gs\gs9.52<\gs\gs9.52\bin\ 64 - bit
            '//(4)Inno Setup: Setup Version	9.52
            '//(5)DisplayIcon	REG_SZ	"C:\Program Files (x86)\gs\gs9.52\gui\ghostscript.ico"
            '//(6)DisplayName REG_SZ	GPL Ghostscript Lite 9.52
            '--- 3 views MSWIN32 USE THIS ONE
            '// (32-bit) && (AllUsers)
            '//HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1
            '// (64-bit) && (AllUsers)
            '//HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1
            Dim oGS As RegistryKey = Nothing
            Dim oLM As RegistryKey = Registry.LocalMachine
            Try
                ' The first try uses the default registry view, which a 32-bit process sees
                ' redirected to the Wow6432Node branch.
                oGS = oLM.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
            Catch ex As Exception
                oGS = Nothing
            End Try
            If oGS Is Nothing Then
                Try
                    ' The second try names the Wow6432node branch directly.
                    oGS = oLM.OpenSubKey("Software\Wow6432node\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", RegistryKeyPermissionCheck.ReadSubTree)
                Catch ex As Exception
                    oGS = Nothing
                End Try
            End If
            If oGS Is Nothing Then
                Try
                    ' The last attempt opens the 64-bit view explicitly, so a 32-bit process can
                    ' still see an entry written under the 64-bit branch.
                    oGS = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    oGS = oGS.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1", False)
                Catch ex As Exception
                End Try
            End If
            If oGS IsNot Nothing Then
                'key exists
                mbGhostScriptActive = True
                '//HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\GPL Ghostscript Lite_is1
                Dim sGS As String = oGS.GetValue("Inno Setup: App Path", "").ToString
                If String.IsNullOrEmpty(sGS) = True Then
                    'bad setup ?????
                    msGhostScriptPath = ""
                Else
                    msGhostScriptPath = sGS
                    ' Prefers the 64-bit console binary when gswin64c.exe exists in the folder.
                    ' Otherwise the 32-bit name is stored without checking that it exists.
                    ' Path.Combine is used for the check, but plain concatenation builds the
                    ' stored value.
                    If System.IO.File.Exists(Path.Combine(msGhostScriptPath, "gswin64c.exe")) = True Then
                        msGhostScriptPath = msGhostScriptPath & "\gswin64c"
                    Else
                        msGhostScriptPath = msGhostScriptPath & "\gswin32c"
                    End If
                End If
                ' The key is disposed only here, after the value has been read, whichever of the
                ' three lookups produced it.
                oGS.Dispose()
                oGS = Nothing
            End If
        End If
        Return mbGhostScriptActive
    End Function

    ''' <summary>
    ''' Calls IsGhostscriptActive first so that detection has run before msGhostScriptPath is read.
    ''' </summary>
    Public Shared Function GhostScriptPath() As String
        If IsGhostscriptActive() = False Then
            ' When no entry was found the field was never assigned, so setting it to "" returns an
            ' empty string rather than Nothing.
            msGhostScriptPath = ""
            Return msGhostScriptPath
        End If

        ' An entry with an empty App Path still counts as active, so callers must check the
        ' returned path for empty as well as calling IsGhostscriptActive.
        If String.IsNullOrEmpty(msGhostScriptPath) = True Then
            Return ""
        End If
        Return msGhostScriptPath
    End Function

    ''' <summary>
    ''' Same open-or-create walk, ending at Software\Evlavel\Skin. It returns Nothing if any level
    ''' fails, otherwise a writable key that the caller must dispose.
    ''' </summary>
    Friend Shared Function GetEvlavelSkinRegistryKey() As RegistryKey

        Dim oRegParent As RegistryKey
        Dim oRegGroup As RegistryKey
        Dim oRegApp As RegistryKey
        Dim sAppName As String = "Skin"

        'Used the prior Registry Access Hive of CurrentUser as USERS is HKEY_USERS
        '	This user hive isn't available to the current users login...

        '// \\HKEY_CURRENT_USER\Software\XXXX Productions\YYYY

        oRegParent = Nothing
        Try
            oRegParent = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegParent Is Nothing Then
            Try
                oRegParent = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If

        If oRegParent Is Nothing Then Return Nothing

        oRegGroup = Nothing
        Try
            oRegGroup = oRegParent.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegGroup Is Nothing Then
            Try
                oRegGroup = oRegParent.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oRegParent.Dispose()
                Return Nothing
            End Try
        End If
        ' The parent is released once the group key is open, matching the other three key
        ' functions.
        oRegParent.Dispose()

        If oRegGroup Is Nothing Then Return Nothing

        oRegApp = Nothing
        Try
            oRegApp = oRegGroup.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegApp Is Nothing Then
            Try
                oRegApp = oRegGroup.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oRegGroup.Dispose()
                Return Nothing
            End Try
        End If
        oRegGroup.Dispose()

        If oRegApp Is Nothing Then Return Nothing

        Return oRegApp

    End Function

End Class
