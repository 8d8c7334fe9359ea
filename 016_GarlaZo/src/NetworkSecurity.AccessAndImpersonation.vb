' Grants and revokes NTFS access for the process account on files and their parent folders, making
' each change while impersonating the account set for the folder that holds the path. Three of the
' four shared routines first read the process identity. Each routine then builds an
' ImpersonationClass for the path and starts impersonation. It edits the ACL only if impersonation
' took effect, then disposes the impersonation and rethrows any exception it captured.
' ImpersonationClass picks its credentials from NetworkSecurity settings when it is constructed
' and logs on through advapi32. The file also logs errors through KHData, clears DAT success
' records and formats HRESULTs as hex.
Imports System.Web
Imports System.Security.Permissions
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports GalvoNix
Imports CalvoTo
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports KHCommonControls
Imports KHAzureFunctions
Imports LanneVan
Imports System.IO.IsolatedStorage
Imports System.Security.Cryptography
Imports System.Data.SqlClient

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Callback signatures; the ByRef parameters let a handler pass a result back to the caller,
    ''' such as document text, elapsed milliseconds or whether a reconnect was tried.
    ''' </summary>
    Public Delegate Sub GetDocumentTextEventHandler(ByVal sFile As String, ByRef sDocumentText As String)
    Public Delegate Sub GetStopwatchMillisecondsEventHandler(ByRef nMilliSeconds As Integer)
    Public Delegate Sub LogDebugErrorEventHandler(ByVal ex As Exception, ByVal sProcedure As String, ByVal sCurrentAction As String)
    Public Delegate Sub LogHandledErrorEventHandler(ByVal ex As Exception)
    Public Delegate Sub MirrorCreatedEventHandler()
    Public Delegate Sub NavigateToOpenDocumentEventHandler(ByVal sFile As String, ByVal oOwnerWindow As Object)
    Public Delegate Sub ReconnectEventHandler(ByRef bTriedToReconnect As Boolean)
    Public Delegate Sub SetBusyEventHandler()
    Public Delegate Sub StartStopwatchEventHandler()

#Region "Shared Security Code"
    'Throws ArgumentException, UnauthorizedAccessException, IOException, FileNotFoundException, NotSupportedException, Exception
    Public Shared Sub FileGetAccess(ByVal sPath As String)
        ' Holds the first failure so that impersonation can be undone before the failure is
        ' rethrown to the caller.
        Dim exThrown As Exception = Nothing

        Dim sProcessWindowsIdentityName As String = Nothing
        Try
            ' Read before impersonation starts, so the name belongs to the process account, which
            ' is the account given access, not the impersonated user.
            sProcessWindowsIdentityName = WindowsIdentity.GetCurrent.Name
        Catch exWindowsIdentity As Exception
            exThrown = exWindowsIdentity
        End Try

        Dim ImpersonatedIdentity As ImpersonationClass = Nothing
        If exThrown Is Nothing Then
            ' The constructor decides from the path whether credentials apply; when none do,
            ' StartImpersonation does nothing and IsImpersonated stays False.
            ImpersonatedIdentity = New ImpersonationClass(sPath)
            ImpersonatedIdentity.StartImpersonation()
            ' A null or empty path is logged and raised as a plain Exception, but only after the
            ' impersonation has been disposed.
            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim ex As New Exception("No path specified")
                    Try
                        ' A failure while logging is ignored, so the "No path specified" exception
                        ' is still the one thrown.
                        LogError(ex, String.Empty)
                    Catch
                    End Try

                    exThrown = ex
                Catch
                End Try

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            Else
                ' With an empty account name no rule is added, and the method returns without
                ' error.
                If sProcessWindowsIdentityName IsNot Nothing AndAlso Not String.IsNullOrEmpty(sProcessWindowsIdentityName) Then
                    Dim fi As FileInfo = Nothing
                    Dim fs As FileSecurity = Nothing
                    Try
                        ' ACL work runs only while impersonating, so for a path outside the
                        ' configured secured folders the method returns without changing anything.
                        If ImpersonatedIdentity.IsImpersonated Then
                            fi = New FileInfo(sPath)

                            Try
                                ' If the ACL cannot be read, fs stays Nothing and the write below
                                ' is skipped rather than failing.
                                fs = fi.GetAccessControl
                            Catch
                            End Try

                            ' If the current ACL cannot be read, nothing is written, so the
                            ' file's existing permissions are kept.
                            If fs IsNot Nothing Then
                                'Give the process' account full access.
                                fs.AddAccessRule(New FileSystemAccessRule(sProcessWindowsIdentityName, FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow))
                                ' Writes the updated ACL under the impersonated account; a failure
                                ' here is kept in exThrown and rethrown after cleanup.
                                fi.SetAccessControl(fs)
                            End If
                        End If

                    Catch ex As Exception
                        exThrown = ex
                    End Try
                    fs = Nothing
                    fi = Nothing
                End If

                ' Disposing reverts the thread to the process identity; this runs on both success
                ' and failure before any rethrow.
                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            End If
        Else
            Throw exThrown
        End If
    End Sub

    'Throws ArgumentException, UnauthorizedAccessException, IOException, DirectoryNotFoundException, NotSupportedException, Exception
    Public Shared Sub FileGetFolderAccess(ByVal sPath As String)
        Dim exThrown As Exception = Nothing

        Dim sProcessWindowsIdentityName As String = Nothing
        Try
            ' Taken before impersonation so the rules below name the process account.
            sProcessWindowsIdentityName = WindowsIdentity.GetCurrent.Name
        Catch exWindowsIdentity As Exception
            exThrown = exWindowsIdentity
        End Try

        Dim ImpersonatedIdentity As ImpersonationClass = Nothing
        If exThrown Is Nothing Then
            ImpersonatedIdentity = Nothing
            ImpersonatedIdentity = New ImpersonationClass(sPath)
            ImpersonatedIdentity.StartImpersonation()
            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim ex As New Exception("No path specified")
                    Try
                        LogError(ex, String.Empty)
                    Catch
                    End Try

                    exThrown = ex
                Catch
                End Try

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            Else
                If sProcessWindowsIdentityName IsNot Nothing AndAlso Not String.IsNullOrEmpty(sProcessWindowsIdentityName) Then
                    Dim di As DirectoryInfo = Nothing
                    Dim ds As DirectorySecurity = Nothing
                    Try
                        ' Same gate as for files: without impersonation the folder ACL is left
                        ' untouched.
                        If ImpersonatedIdentity.IsImpersonated Then
                            Try
                                ' Works on the folder that contains sPath, not on sPath itself, so
                                ' the path is expected to name a file inside that folder.
                                di = New DirectoryInfo(Path.GetDirectoryName(sPath))

                                Try
                                    ds = di.GetAccessControl
                                Catch
                                End Try

                                ' If the current ACL cannot be read, nothing is written, so the
                                ' folder's existing permissions are kept.
                                If ds Is Nothing Then Exit Try

                                ' Modify with ContainerInherit and no propagation limit applies to
                                ' the folder itself and to its subfolders.
                                ds.AddAccessRule(New FileSystemAccessRule(sProcessWindowsIdentityName, FileSystemRights.Modify, InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow))
                                ' Modify with ObjectInherit and InheritOnly reaches files inside
                                ' the folder but adds nothing to the folder's own entry.
                                ds.AddAccessRule(New FileSystemAccessRule(sProcessWindowsIdentityName, FileSystemRights.Modify, InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))

                                ' Any exception in this inner block, including from this write, is
                                ' discarded, so exThrown stays Nothing and the method returns
                                ' normally.
                                di.SetAccessControl(ds)
                            Catch ex As Exception
                            End Try
                        End If

                    Catch ex As Exception
                        exThrown = ex
                    End Try
                    ds = Nothing
                    di = Nothing
                End If

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try
                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            End If
        Else
            Throw exThrown
        End If
    End Sub

    'Throws ArgumentException, UnauthorizedAccessException, IOException, FileNotFoundException, NotSupportedException, Exception
    Public Shared Sub FileRevokeAccess(ByVal sPath As String)
        Dim exThrown As Exception = Nothing
        If exThrown Is Nothing Then

            ' Unlike the other routines, this one reads no process identity, because it removes
            ' rules for every account rather than one.
            Dim ImpersonatedIdentity As New ImpersonationClass(sPath)
            ImpersonatedIdentity.StartImpersonation()

            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim ex As New Exception("No path specified")
                    Try
                        LogError(ex, String.Empty)
                    Catch
                    End Try

                    exThrown = ex
                Catch
                End Try

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            Else
                Dim fis As FileInfo = Nothing
                Dim fileSec As FileSecurity = Nothing
                Try

                    ' Without impersonation nothing is read or written.
                    If ImpersonatedIdentity.IsImpersonated Then
                        fis = New FileInfo(sPath)
                        Dim acl As AuthorizationRuleCollection = Nothing

                        Try
                            fileSec = fis.GetAccessControl
                        Catch
                        End Try

                        If fileSec IsNot Nothing Then
                            Try
                                ' Explicit rules only (inherited ones are excluded), with
                                ' identities resolved as NTAccount names.
                                acl = fileSec.GetAccessRules(True, False, GetType(NTAccount))
                            Catch ex As Exception
                            End Try
                        End If

                        If acl IsNot Nothing AndAlso acl.Count > 0 Then
                            ' Walks from the last index down to 0; for example, a Count of 3
                            ' visits 2, 1 and then 0.
                            Dim nAuthorizationRuleIndex As Integer = acl.Count
                            While nAuthorizationRuleIndex > 0
                                nAuthorizationRuleIndex -= 1
                                Dim accessRule As AccessRule = Nothing
                                Try
                                    accessRule = TryCast(acl.Item(nAuthorizationRuleIndex), AccessRule)
                                Catch
                                End Try

                                If accessRule IsNot Nothing Then
                                    ' Every explicit rule is removed whatever its identity or
                                    ' allow/deny type, so after the write only inherited entries
                                    ' remain on the file.
                                    fileSec.RemoveAccessRule(DirectCast(accessRule, FileSystemAccessRule))
                                End If
                            End While
                        End If

                        If fileSec IsNot Nothing Then
                            ' Written back whenever the ACL was read, even if no rules were found
                            ' to remove.
                            fis.SetAccessControl(fileSec)
                        End If
                    End If

                Catch ex As Exception
                    exThrown = ex
                End Try
                fileSec = Nothing
                fis = Nothing

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            End If
        Else
            Throw exThrown
        End If
    End Sub

    'Throws ArgumentException, UnauthorizedAccessException, IOException, DirectoryNotFoundException, NotSupportedException, Exception
    Public Shared Sub FileRevokeFolderAccess(ByVal sPath As String)
        Dim exThrown As Exception = Nothing

        Dim sProcessWindowsIdentityName As String = Nothing
        Try
            sProcessWindowsIdentityName = WindowsIdentity.GetCurrent.Name
        Catch exWindowsIdentity As Exception
            exThrown = exWindowsIdentity
        End Try

        Dim ImpersonatedIdentity As ImpersonationClass = Nothing
        If exThrown Is Nothing Then
            ImpersonatedIdentity = Nothing
            ImpersonatedIdentity = New ImpersonationClass(sPath)
            ImpersonatedIdentity.StartImpersonation()
            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim ex As New Exception("No path specified")
                    Try
                        LogError(ex, String.Empty)
                    Catch
                    End Try

                    exThrown = ex
                Catch
                End Try

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            Else
                If sProcessWindowsIdentityName IsNot Nothing AndAlso Not String.IsNullOrEmpty(sProcessWindowsIdentityName) Then
                    Dim di As DirectoryInfo = Nothing
                    Dim ds As DirectorySecurity = Nothing
                    Try
                        If ImpersonatedIdentity.IsImpersonated Then
                            Try
                                di = New DirectoryInfo(Path.GetDirectoryName(sPath))

                                Try
                                    ds = di.GetAccessControl
                                Catch
                                End Try

                                Dim acl As AuthorizationRuleCollection = Nothing
                                If ds IsNot Nothing Then
                                    Try
                                        ' Explicit rules only, so access that the folder inherits
                                        ' from its parent is left alone.
                                        acl = ds.GetAccessRules(True, False, GetType(NTAccount))
                                    Catch ex As Exception
                                    End Try
                                End If

                                If acl IsNot Nothing AndAlso acl.Count > 0 Then
                                    Dim nAuthorizationRuleIndex As Integer = acl.Count
                                    While nAuthorizationRuleIndex > 0
                                        nAuthorizationRuleIndex -= 1
                                        Dim accessRule As AccessRule = Nothing
                                        Try
                                            accessRule = TryCast(acl.Item(nAuthorizationRuleIndex), AccessRule)
                                        Catch
                                        End Try

                                        If accessRule IsNot Nothing Then
                                            If TypeOf accessRule Is FileSystemAccessRule Then
                                                ' Only entries whose account name equals the process
                                                ' identity name are removed; other accounts keep
                                                ' their explicit rules.
                                                If DirectCast(accessRule, FileSystemAccessRule).IdentityReference.Value = sProcessWindowsIdentityName Then
                                                    ds.RemoveAccessRule(DirectCast(accessRule, FileSystemAccessRule))
                                                End If
                                            End If
                                        End If
                                    End While
                                End If

                                If ds IsNot Nothing Then
                                    ' An exception from this write falls into the inner Catch and
                                    ' is dropped, so the caller is not told of it.
                                    di.SetAccessControl(ds)
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                    Catch ex As Exception
                        exThrown = ex
                    End Try
                    ds = Nothing
                    di = Nothing
                End If

                If ImpersonatedIdentity IsNot Nothing Then
                    Try
                        ImpersonatedIdentity.Dispose()
                    Catch
                    End Try

                    ImpersonatedIdentity = Nothing
                End If

                If exThrown IsNot Nothing Then
                    Throw exThrown
                End If
            End If
        Else
            Throw exThrown
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Logs through a KHData instance from GetKHD, tagging the entry with an assembly name and
    ''' version; every failure is swallowed, so callers can log without their own error handling.
    ''' </summary>
    Private Shared Sub LogError(ByVal ex As Exception, ByVal sErrorMessage As String)
        Dim FuncErrHandlerSecurity As KHData = Nothing

        Try
            FuncErrHandlerSecurity = GetKHD()
        Catch
        End Try

        If FuncErrHandlerSecurity IsNot Nothing Then
            Dim strAssembly As String = String.Empty
            Try
                ' GetCallingAssembly names the assembly that called LogError; if that fails, the
                ' executing assembly's name is used instead.
                strAssembly = System.Reflection.Assembly.GetCallingAssembly().GetName.Name
            Catch
                Try
                    strAssembly = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name
                Catch
                End Try
            End Try
            Dim strAssemblyVersion As String = String.Empty
            Try
                strAssemblyVersion = System.Reflection.Assembly.GetCallingAssembly().GetName.Version.ToString()
            Catch
                Try
                    strAssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString()
                Catch
                End Try
            End Try
            Try
                ' The KHData instance is disposed after one log call whether or not the call
                ' succeeded.
                FuncErrHandlerSecurity.LogError(ex, sErrorMessage, strAssembly, strAssemblyVersion)
            Catch
            End Try
            Try
                FuncErrHandlerSecurity.Dispose()
            Catch
            End Try

            FuncErrHandlerSecurity = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Looks up the DAT record for a track reference and version, then deletes the matching
    ''' DATSuccess rows when FileExists confirms the file; every exception is swallowed and the data
    ''' objects are disposed in Finally.
    ''' </summary>
    Shared Sub ClearSuccessfulDiaryAttachment(nTrackreference As Integer, nVersion As Integer)
        'if the dat is current make version 0 so that the file is checked in both sucessfuldiary and imagedocuments, otherwise clear the version

        'get the DAT filepath
        Dim piTrackreference As New System.Data.OleDb.OleDbParameter("TrackReference", OleDbType.Integer)
        piTrackreference.Value = nTrackreference
        Dim piVersion As New System.Data.OleDb.OleDbParameter("Version", OleDbType.Integer)
        piVersion.Value = nVersion
        Dim aparamList() As OleDbParameter = {piTrackreference, piVersion}

        Dim sPath As String = String.Empty
        Dim ds As DataSet = Nothing
        Dim khd As KHData = Nothing
        Try
            khd = GetKHD()
            ' Both integers are passed as OLE DB parameters; only the first row of the first table
            ' is used.
            ds = khd.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", aparamList)
            If ds IsNot Nothing AndAlso ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso
                ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                sPath = dr("FilePath").ToString.Trim
                ' A null IsCurrent counts as current, so the version is reset to 0.
                Dim bIsCurrent As Boolean = True
                If Not IsDBNull(dr("IsCurrent")) Then
                    bIsCurrent = CType(dr("IsCurrent"), Boolean)
                End If
                If bIsCurrent Then
                    ' Example: track reference 1234 with version 3 and IsCurrent true checks and
                    ' deletes rows for version 0, not 3.
                    nVersion = 0
                End If
                dr = Nothing
            End If
            ' When no row comes back, sPath stays empty and nVersion keeps the value passed in.
            If FileExists(nTrackreference, nVersion, sPath) Then
                ' The statement is built by concatenation, but both values are Integers, so only
                ' digits and a possible minus sign enter the text.
                Dim sClearQuery As String = "DELETE [dbo].[DATSuccess] WHERE [TrackReference] = " & nTrackreference.ToString & " AND [Version] = " & nVersion.ToString
                khd.ExecuteStatement(sClearQuery, True)
            End If
        Catch
        Finally
            ' Runs whether the lookup, the check or the delete succeeded or threw.
            If ds IsNot Nothing Then
                Try
                    ds.Dispose()
                Catch
                End Try
            End If
            ds = Nothing
            If khd IsNot Nothing Then
                Try
                    khd.Dispose()
                Catch

                End Try
            End If
            khd = Nothing
        End Try
    End Sub

#Region "Hexadecimal conversion"

    ''' <summary>
    ''' Formats a 32-bit HRESULT as "0x" plus eight uppercase or table-given hex digits, treating
    ''' negative values as unsigned; digits come from sHexDigits indexed by digit value 0 to 15.
    ''' </summary>
    Friend Shared Function ConvertHResultToHexString(ByVal nHResult As Integer) As String
        Dim hResult As Long = nHResult
        Dim sHResultHexString As String = String.Empty
        If hResult < 0 Then
            ' Widened to Long, a negative value is sign-extended; XOR with -&H100000000 (upper 32
            ' bits set) clears those bits. Example: -2147024891 becomes 2147942405, that is
            ' 0x80070005.
            hResult = hResult Xor -&H100000000
        End If

        ' Peels off base-16 digits from the lowest upward, prepending each one; for 2147942405 the
        ' remainders are 5, 0, 0, 0, 7, 0, 0, 8, giving "80070005". For zero the loop does not
        ' run.
        Do While hResult > 0
            Dim modulo As Long = hResult Mod 16
            sHResultHexString = sHexDigits(CInt(modulo)) & sHResultHexString
            hResult -= modulo
            hResult = hResult \ 16
        Loop

        ' Left-pads to eight digits, so 5 gives "00000005" and 0 gives "00000000".
        Do While Len(sHResultHexString) < 8
            sHResultHexString = "0" & sHResultHexString
        Loop

        sHResultHexString = "0x" & sHResultHexString

        Return sHResultHexString
    End Function

#End Region

End Class

''' <summary>
''' Wraps one Windows logon and impersonation for the current thread; construct it with a path, call
''' StartImpersonation, then Dispose to revert. Disposing is what ends the impersonation.
''' </summary>
Friend Class ImpersonationClass
    Implements IDisposable
    ''' <summary>
    ''' Identity built from the logon token; kept so it can be disposed together with the context.
    ''' </summary>
    Private ImpersonatedIdentity As WindowsIdentity = Nothing
    ''' <summary>
    ''' Non-Nothing only while impersonation is active, which is what IsImpersonated reports.
    ''' </summary>
    Private MyImpersonation As WindowsImpersonationContext = Nothing

    Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As Integer, ByVal dwLogonProvider As Integer, ByRef phToken As IntPtr) As Boolean
    Private Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Set to True by the constructor only when the path lies in a secured folder whose security is
    ''' enabled.
    ''' </summary>
    Public Property MustImpersonate As Boolean = False
    Private Property ImpersonationUser As String = String.Empty
    Private Property ImpersonationDomain As String = String.Empty
    ''' <summary>
    ''' Credentials copied from NetworkSecurity by CheckIfMustImpersonate, or passed in through the
    ''' three-argument StartImpersonation.
    ''' </summary>
    Private Property ImpersonationPassword As String = String.Empty

    Public ReadOnly Property IsImpersonated As Boolean
        Get
            If MyImpersonation IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the credentials chosen in the constructor; when MustImpersonate is False it does
    ''' nothing and IsImpersonated stays False.
    ''' </summary>
    Public Sub StartImpersonation()
        If MustImpersonate Then
            Dim bIsImpersonated As Boolean = False
            Dim tokenHandle As New IntPtr(0)
            Try
                Dim cReturnValue As Boolean = LogonUser(ImpersonationUser, ImpersonationDomain, ImpersonationPassword, 2, 0, tokenHandle)
                ' A token may be returned even when LogonUser reports failure; impersonation then
                ' starts but is cleared below, because only a True result keeps it.
                If tokenHandle <> IntPtr.Zero Then
                    ImpersonatedIdentity = New WindowsIdentity(tokenHandle)
                    MyImpersonation = ImpersonatedIdentity.Impersonate
                    If cReturnValue Then
                        bIsImpersonated = True
                    End If
                End If
            Catch
            Finally
                ' The WindowsIdentity is created from the handle before the handle is closed here,
                ' on success and on failure alike.
                If tokenHandle <> IntPtr.Zero Then
                    CloseHandle(tokenHandle)
                End If
            End Try
            ' On any failure, including an exception, partly started state is undone so
            ' IsImpersonated reads False.
            If Not bIsImpersonated Then
                ClearImpersonation()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always attempts a logon with the given credentials and ignores MustImpersonate; the stored
    ''' credentials are replaced by those given.
    ''' </summary>
    Public Sub StartImpersonation(ByVal sImpersonationUser As String, ByVal sImpersonationDomain As String, ByVal sImpersonationPassword As String)
        Dim bIsImpersonated As Boolean = False
        ImpersonationUser = sImpersonationUser
        ImpersonationDomain = sImpersonationDomain
        ImpersonationPassword = sImpersonationPassword
        Dim tokenHandle As New IntPtr(0)
        Try
            Dim cReturnValue As Boolean = LogonUser(ImpersonationUser, ImpersonationDomain, ImpersonationPassword, 2, 0, tokenHandle)
            If tokenHandle <> IntPtr.Zero Then
                ImpersonatedIdentity = New WindowsIdentity(tokenHandle)
                MyImpersonation = ImpersonatedIdentity.Impersonate
                If cReturnValue Then
                    bIsImpersonated = True
                End If
            End If
        Catch
        Finally
            If tokenHandle <> IntPtr.Zero Then
                CloseHandle(tokenHandle)
            End If
        End Try
        If Not bIsImpersonated Then
            ClearImpersonation()
        End If
    End Sub

    ''' <summary>
    ''' Selects the credentials for sPath from NetworkSecurity settings; nothing is set unless
    ''' folder security is on and the path matches a secured folder.
    ''' </summary>
    Private Sub CheckIfMustImpersonate(ByVal sPath As String)
        If NetworkSecurity.UseAnyFolderSecurity Then

            'be careful to put this in the correct order.
            If NetworkSecurity.UseClientDocumentFolderSecurity AndAlso NetworkSecurity.CheckPath(NetworkSecurity.SCWPFolder, sPath) Then
                MustImpersonate = True
                ImpersonationUser = NetworkSecurity.ClientDocumentsSecurityUser
                ImpersonationDomain = NetworkSecurity.ClientDocumentsSecurityDomain
                ImpersonationPassword = NetworkSecurity.ClientDocumentsSecurityPassword
            ElseIf NetworkSecurity.UsePrecedentsFolderSecurity AndAlso NetworkSecurity.CheckPath(NetworkSecurity.PrecedentsFolder, sPath) Then
                MustImpersonate = True
                ImpersonationUser = NetworkSecurity.PrecedentsSecurityUser
                ImpersonationDomain = NetworkSecurity.PrecedentsSecurityDomain
                ImpersonationPassword = NetworkSecurity.PrecedentsSecurityPassword
            End If
        End If
    End Sub

    ''' <summary>
    ''' Undo restores the thread's previous identity before the context and identity are disposed;
    ''' each step ignores its own failure so that the later steps still run.
    ''' </summary>
    Private Sub ClearImpersonation()
        If MyImpersonation IsNot Nothing Then
            Try
                MyImpersonation.Undo()
            Catch
            End Try
            Try
                MyImpersonation.Dispose()
            Catch

            End Try
            MyImpersonation = Nothing
        End If

        If ImpersonatedIdentity IsNot Nothing Then
            Try
                ImpersonatedIdentity.Dispose()
            Catch
            End Try
            ImpersonatedIdentity = Nothing
        End If
    End Sub


    ' IDisposable
    Private disposedValue As Boolean
    ''' <summary>
    ''' Only an explicit Dispose clears the impersonation; a second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ClearImpersonation()
            End If
        End If
        ' Set even when disposing is False, so a later explicit Dispose will not clear the
        ' impersonation.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only picks the credentials; no logon happens until StartImpersonation is called.
    ''' </summary>
    Public Sub New(ByVal sPath As String)
        CheckIfMustImpersonate(sPath)
    End Sub

End Class
