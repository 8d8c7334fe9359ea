' Wraps directory timestamp reads and writes, directory ACL changes for a configured
' client-documents account, and a document existence check driven by a database row. The timestamp
' methods and the existence check's helpers follow one pattern: create an ImpersonationClass from
' the path, run the I/O, park any exception in oRaise, dispose the impersonation, and only then
' rethrow. The two ACL methods build the ImpersonationClass only to read MustImpersonate and never
' start it from the path. Of the two, only the restrict method impersonates, and then as the
' configured client-documents account. FileExists asks a stored procedure about a tracked
' document, then picks a folder check, an Azure blob check or a plain file check.
Imports System
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports GalvoNix
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Security.Principal
Imports System.IO
Imports Aspose.Zip
Imports System.Security.AccessControl

Partial Public Class NetworkSecurity

#Region "DirectorySetLastAccessTimeUtc"

    ''' <summary>
    ''' Sets a directory's last access time in UTC. Impersonation starts before the path is
    ''' validated, so an empty path still creates and disposes an ImpersonationClass before the
    ''' error is raised.
    ''' </summary>
    Public Shared Sub DirectorySetLastAccessTimeUtc(sPath As String, oDate As DateTime)

        ' Holds the failure until the impersonation is disposed, so the caller gets the original
        ' exception without the thread still running under the impersonated identity.
        Dim oRaise As Exception = Nothing

        Dim oImp As New ImpersonationClass(sPath)
        oImp.StartImpersonation()

        ' An empty or Nothing path is logged and raised as a plain Exception; errors inside
        ' LogError are swallowed so they cannot replace this one.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New Exception("No path specified")
                Try
                    LogError(oError, String.Empty)
                Catch
                End Try
                oRaise = oError
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            ' Throwing the captured object here records this line as the throw point in the stack
            ' trace.
            If oRaise IsNot Nothing Then Throw oRaise
        Else
            Try
                ' .NET treats oDate as UTC here whatever its Kind, so a local time passed in is
                ' stored shifted by the UTC offset.
                System.IO.Directory.SetLastAccessTimeUtc(sPath, oDate)
            Catch ex As Exception
                ' Caught rather than thrown at once, so that Dispose below always runs before the
                ' error leaves the method.
                oRaise = ex
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
        End If

    End Sub

#End Region
#Region "DirectoryGetLastWriteTime"

    ''' <summary>
    ''' Returns the directory's last write time in local time, using the same impersonate, capture,
    ''' dispose, rethrow order as the setters.
    ''' </summary>
    Public Shared Function DirectoryGetLastWriteTime(sPath As String) As DateTime

        Dim oRet As DateTime
        Dim oRaise As Exception = Nothing

        Dim oImp As New ImpersonationClass(sPath)
        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New Exception("No path specified")
                Try
                    LogError(oError, String.Empty)
                Catch
                End Try
                oRaise = oError
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
            ' Reached only if building the error failed and oRaise stayed Nothing.
            Return DateTime.MinValue
        Else
            Try
                ' For a directory that does not exist, .NET returns a fixed placeholder time
                ' rather than throwing, so nothing reaches oRaise in that case.
                oRet = System.IO.Directory.GetLastWriteTime(sPath)
            Catch ex As Exception
                oRaise = ex
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
            Return oRet
        End If

    End Function

#End Region
#Region "DirectoryGetLastWriteTimeUtc"

    ''' <summary>
    ''' UTC counterpart of DirectoryGetLastWriteTime; same flow, and the same placeholder result for
    ''' a missing directory.
    ''' </summary>
    Public Shared Function DirectoryGetLastWriteTimeUtc(sPath As String) As DateTime

        Dim oRet As DateTime
        Dim oRaise As Exception = Nothing

        Dim oImp As New ImpersonationClass(sPath)
        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New Exception("No path specified")
                Try
                    LogError(oError, String.Empty)
                Catch
                End Try
                oRaise = oError
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
            ' As in the local-time version, this runs only when oRaise could not be set.
            Return DateTime.MinValue
        Else
            Try
                oRet = System.IO.Directory.GetLastWriteTimeUtc(sPath)
            Catch ex As Exception
                oRaise = ex
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
            Return oRet
        End If

    End Function

#End Region
#Region "DirectorySetLastWriteTime"

    ''' <summary>
    ''' Sets the last write time, interpreting oDate as local time.
    ''' </summary>
    Public Shared Sub DirectorySetLastWriteTime(sPath As String, oDate As DateTime)

        Dim oRaise As Exception = Nothing

        Dim oImp As New ImpersonationClass(sPath)
        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New Exception("No path specified")
                Try
                    LogError(oError, String.Empty)
                Catch
                End Try
                oRaise = oError
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
        Else
            Try
                ' .NET converts the local value to UTC before storing it, so this and the UTC
                ' setter store different instants for the same DateTime.
                System.IO.Directory.SetLastWriteTime(sPath, oDate)
            Catch ex As Exception
                oRaise = ex
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
        End If

    End Sub

#End Region
#Region "DirectorySetLastWriteTimeUtc"

    ''' <summary>
    ''' Sets the last write time with oDate taken as UTC.
    ''' </summary>
    Public Shared Sub DirectorySetLastWriteTimeUtc(sPath As String, oDate As DateTime)

        Dim oRaise As Exception = Nothing

        Dim oImp As New ImpersonationClass(sPath)
        oImp.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oError As New Exception("No path specified")
                Try
                    LogError(oError, String.Empty)
                Catch
                End Try
                oRaise = oError
            Catch
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
        Else
            Try
                System.IO.Directory.SetLastWriteTimeUtc(sPath, oDate)
            Catch ex As Exception
                oRaise = ex
            End Try
            If oImp IsNot Nothing Then
                Try
                    oImp.Dispose()
                Catch
                End Try
                oImp = Nothing
            End If
            If oRaise IsNot Nothing Then Throw oRaise
        End If

    End Sub

#End Region

#Region "DirectorySetAccessToCDUser"

    ''' <summary>
    ''' Grants the client-documents account FullControl on a folder, unless that account already has
    ''' an explicit Allow FullControl rule there. Nothing changes when MustImpersonate is set, when
    ''' the feature flag is off, or when ClientDocumentsSecurityUser is empty.
    ''' </summary>
    Private Shared Sub DirectorySetAccessToCDUser(sPath As String)

        Dim oRaise As Exception = Nothing
        ' The current identity is read before any other work; if reading it throws, that exception
        ' leaves at once and no ImpersonationClass is created.
        Try
            Dim sImpUser As String = WindowsIdentity.GetCurrent().Name
        Catch oLoadError As Exception
            oRaise = oLoadError
        End Try
        If oRaise IsNot Nothing Then Throw oRaise

        ' Built only to read MustImpersonate; StartImpersonation is never called, so the ACL work
        ' below runs under the caller's own identity.
        Dim oImp As New ImpersonationClass(sPath)

        If oImp.MustImpersonate Then
            'dont impersonate it, because impersonation by ImpersonationClass stops client doc access
            Try : oImp.Dispose() : Catch : End Try
        Else
            ' Disposed before the ACL work, so the early Exit Sub further down leaves nothing
            ' open.
            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing

            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim oError As New Exception("No path specified")
                    Try
                        LogError(oError, String.Empty)
                    Catch
                    End Try
                    oRaise = oError
                Catch
                End Try
                If oRaise IsNot Nothing Then Throw oRaise
            ElseIf UseClientDocumentFolderSecurity AndAlso Not String.IsNullOrEmpty(ClientDocumentsSecurityUser) Then

                Dim oDirInfo As DirectoryInfo = Nothing
                Dim oDirSec As DirectorySecurity = Nothing

                Try

                    oDirInfo = New DirectoryInfo(sPath)
                    Try
                        ' A failed ACL read is ignored and replaced below by an empty
                        ' DirectorySecurity.
                        oDirSec = oDirInfo.GetAccessControl
                    Catch
                    End Try
                    If oDirSec Is Nothing Then
                        'probably attempting to change the access rules for a root folder. Lets create a bare directory security
                        oDirSec = New DirectorySecurity
                    End If

                    Dim oRulesParent As AuthorizationRuleCollection = Nothing
                    If oDirSec IsNot Nothing Then
                        Try
                            ' Explicit rules only (inherited excluded), with identities translated
                            ' to NTAccount names so they can be compared with
                            ' ClientDocumentsSecurityUserName as strings.
                            oRulesParent = oDirSec.GetAccessRules(True, False, GetType(NTAccount))
                        Catch oRulesParentErr As Exception
                        End Try
                    End If
                    If oRulesParent IsNot Nothing AndAlso oRulesParent.Count > 0 Then
                        Dim i As Integer = oRulesParent.Count
                        ' Walks indexes Count-1 down to 0; with three rules it checks 2, 1, 0.
                        Do While i > 0
                            i -= 1
                            Dim oAR As AccessRule = Nothing
                            Try
                                oAR = TryCast(oRulesParent(i), AccessRule)
                            Catch
                            End Try
                            If oAR IsNot Nothing Then
                                If oAR.IdentityReference.Value = ClientDocumentsSecurityUserName AndAlso
                                oAR.AccessControlType = AccessControlType.Allow AndAlso
                                TypeOf oAR Is FileSystemAccessRule Then
                                    ' Exact equality: a rule holding only Modify or ReadAndExecute
                                    ' does not count, so the account is granted FullControl
                                    ' anyway.
                                    If CType(oAR, FileSystemAccessRule).FileSystemRights = FileSystemRights.FullControl Then
                                        'Has right we need - exit...
                                        oDirSec = Nothing
                                        oDirInfo = Nothing
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Loop
                    End If
                    ' The first rule covers the folder itself; the second, inherit-only, covers
                    ' child folders and files but not the folder. Together they give FullControl
                    ' over the whole tree.
                    oDirSec.AddAccessRule(New FileSystemAccessRule(ClientDocumentsSecurityUserName, FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow))
                    oDirSec.AddAccessRule(New FileSystemAccessRule(ClientDocumentsSecurityUserName, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow))

                    ' When the read above failed, the security object written here holds only the
                    ' two rules just added.
                    oDirInfo.SetAccessControl(oDirSec)

                Catch oLoadDirErr As Exception
                    oRaise = oLoadDirErr
                End Try

                oDirSec = Nothing
                oDirInfo = Nothing
                If oRaise IsNot Nothing Then Throw oRaise

            End If

        End If

    End Sub

#End Region

#Region "DirectoryRestrictAccessToCDUser"

    ''' <summary>
    ''' Cuts a folder's access down to the client-documents account. Inheritance is turned off, and
    ''' every rule other than that account's Allow FullControl is removed. It is skipped under the
    ''' same conditions as DirectorySetAccessToCDUser.
    ''' </summary>
    Private Shared Sub DirectoryRestrictAccessToCDUser(sPath As String)

        Dim oRaise As Exception = Nothing
        Try
            Dim sImpUser As String = WindowsIdentity.GetCurrent().Name
        Catch oLoadError As Exception
            oRaise = oLoadError
        End Try
        If oRaise IsNot Nothing Then Throw oRaise

        Dim oImp As ImpersonationClass = Nothing
        ' As in the grant method, this instance is only queried for MustImpersonate and is
        ' disposed without being started.
        oImp = New ImpersonationClass(sPath)

        If oImp.MustImpersonate Then
            'dont attempt to remove access - it is most likely the logged in user
            Try : oImp.Dispose() : Catch : End Try
        Else

            Try : oImp.Dispose() : Catch : End Try
            oImp = Nothing

            If String.IsNullOrEmpty(sPath) Then
                Try
                    Dim oError As New Exception("No path specified")
                    Try
                        LogError(oError, String.Empty)
                    Catch
                    End Try
                    oRaise = oError
                Catch
                End Try
                If oRaise IsNot Nothing Then Throw oRaise
            ElseIf UseClientDocumentFolderSecurity AndAlso Not String.IsNullOrEmpty(ClientDocumentsSecurityUser) Then

                ' A second instance impersonates the configured account with its domain and
                ' password, so the ACL is read and written as that account. It is disposed after
                ' the Try block and before any rethrow.
                oImp = New ImpersonationClass(String.Empty)
                oImp.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)

                Dim oDirInfo As DirectoryInfo = Nothing
                Dim oDirSec As DirectorySecurity = Nothing

                Try

                    oDirInfo = New DirectoryInfo(sPath)
                    Try
                        oDirSec = oDirInfo.GetAccessControl
                    Catch
                    End Try
                    If oDirSec Is Nothing Then
                        'probably attempting to change the access rules for a root folder. Lets create a bare directory security
                        oDirSec = New DirectorySecurity
                    End If

                    Dim oRulesParent As AuthorizationRuleCollection = Nothing
                    If oDirSec IsNot Nothing Then
                        ' Protects the folder from inheritance without copying inherited rules, so
                        ' parent grants stop applying once the ACL is written.
                        oDirSec.SetAccessRuleProtection(True, False)
                        Try
                            ' Asks for explicit and inherited rules, so any rule still visible is
                            ' also considered for removal.
                            oRulesParent = oDirSec.GetAccessRules(True, True, GetType(NTAccount))
                        Catch oRulesParentErr As Exception
                        End Try
                    End If
                    If oRulesParent IsNot Nothing AndAlso oRulesParent.Count > 0 Then
                        Dim i As Integer = oRulesParent.Count
                        ' Counting down keeps the remaining indexes valid while rules are removed
                        ' from oDirSec.
                        Do While i > 0
                            i -= 1
                            Dim oAR As AccessRule = Nothing
                            Try
                                oAR = TryCast(oRulesParent(i), AccessRule)
                            Catch
                            End Try
                            If oAR IsNot Nothing Then
                                ' Example: rules for Administrators (FullControl), the client
                                ' account (FullControl) and the client account (Read) leave only
                                ' the client FullControl rule. If no rule matches exactly, every
                                ' rule seen is removed.
                                Dim bRemove As Boolean = True
                                If oAR.IdentityReference.Value = ClientDocumentsSecurityUserName AndAlso
                                oAR.AccessControlType = AccessControlType.Allow AndAlso
                                TypeOf oAR Is FileSystemAccessRule Then
                                    If CType(oAR, FileSystemAccessRule).FileSystemRights = FileSystemRights.FullControl Then
                                        'Has right we need - dont remove...
                                        bRemove = False
                                    End If
                                End If
                                If bRemove Then
                                    oDirSec.RemoveAccessRule(oAR)
                                End If
                            End If
                        Loop
                    End If

                    ' Writes the pruned, protected ACL while still impersonating the
                    ' client-documents account.
                    oDirInfo.SetAccessControl(oDirSec)

                Catch oLoadDirErr As Exception
                    oRaise = oLoadDirErr
                End Try

                oDirSec = Nothing
                oDirInfo = Nothing
                Try : oImp.Dispose() : Catch : End Try
                oImp = Nothing
                If oRaise IsNot Nothing Then Throw oRaise

            End If

        End If

    End Sub

#End Region

#Region "FileExists"

    ''' <summary>
    ''' Reports whether a tracked document exists. A zero track reference skips the lookup and
    ''' checks sPath directly. Otherwise the stored procedure's first row supplies the stored path,
    ''' type, matter, version and current flag. These decide between a folder check, an Azure blob
    ''' check and a plain file check.
    ''' </summary>
    Public Shared Function FileExists(nSourceMatterUniqueID As Integer, nSourceTrackreference As Integer, nSourceVersion As Integer, sPath As String) As Boolean

        Dim bRet As Boolean = False
        Dim bVPath As Boolean = False

        If nSourceTrackreference <> 0 Then

            Dim fullsTrackRef As String = String.Empty
            Dim fullsPath As String = String.Empty
            Dim sType As String = String.Empty
            ' OleDb binds parameters by position, so TrackReference must stay before Version.
            Dim aParams(1) As OleDb.OleDbParameter
            Dim oTrackRef As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            oTrackRef.Value = nSourceTrackreference
            aParams(0) = oTrackRef
            Dim oVersion As New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
            oVersion.Value = nSourceVersion
            aParams(1) = oVersion
            Dim KHD As KHData = Nothing
            Try
                KHD = GetKHD()
            Catch
            End Try
            ' With no data access object, the method returns False without checking the file
            ' system.
            If KHD Is Nothing Then Return False
            Dim oDS As System.Data.DataSet = Nothing
            Try
                oDS = KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", aParams, False)
            Catch
            End Try
            If oDS IsNot Nothing Then
                If oDS.Tables IsNot Nothing Then
                    If oDS.Tables.Count > 0 Then
                        If oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                            Dim [oR] As DataRow = oDS.Tables(0).Rows(0)
                            Dim sPathExt As String = String.Empty
                            Dim sFullPathExt As String = String.Empty
                            Try
                                ' Path.GetExtension can throw on characters invalid in a path. The
                                ' fallback then rebuilds sPath as folder + track reference +
                                ' original extension: "C:\d\a|b.docx" with track 123 becomes
                                ' "C:\d\123.docx". The rebuilt sPath is also what the later
                                ' existence checks use.
                                sFullPathExt = Path.GetExtension(sPath).ToLower
                            Catch
                                Try
                                    If sPath.LastIndexOf(".") < 0 Then
                                        sPath = sPath.Substring(0, sPath.LastIndexOf("\") + 1) & nSourceTrackreference.ToString
                                    Else
                                        sPath = sPath.Substring(0, sPath.LastIndexOf("\") + 1) & nSourceTrackreference.ToString & sPath.Substring(sPath.LastIndexOf("."))
                                    End If
                                    sFullPathExt = Path.GetExtension(sPath).ToLower
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Try
                            fullsPath = [oR].Item("FilePath").ToString.Trim
                            Try
                                ' Same fallback for the stored FilePath, whose lowercased
                                ' extension is compared with the caller's below.
                                sPathExt = Path.GetExtension(fullsPath).ToLower
                            Catch
                                Try
                                    If fullsPath.LastIndexOf(".") < 0 Then
                                        fullsPath = fullsPath.Substring(0, fullsPath.LastIndexOf("\") + 1) & nSourceTrackreference.ToString
                                    Else
                                        fullsPath = fullsPath.Substring(0, fullsPath.LastIndexOf("\") + 1) & nSourceTrackreference.ToString & fullsPath.Substring(fullsPath.LastIndexOf("."))
                                    End If
                                    sPathExt = Path.GetExtension(fullsPath).ToLower
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Try
                            ' Builds the blob key "matter\track". With matter 45, track 123 and a
                            ' stored ".pdf" path, a current row gives "45\123.pdf". A non-current
                            ' row with RetrievedVersion 3 gives "45\123_V3.pdf" and sets bVPath to
                            ' select the versions container.
                            If nSourceMatterUniqueID = 0 Then
                                fullsTrackRef = [oR].Item("MatterUniqueID").ToString.Trim & "\" & [oR].Item("TrackReference").ToString.Trim
                            Else
                                fullsTrackRef = nSourceMatterUniqueID.ToString.Trim & "\" & [oR].Item("TrackReference").ToString.Trim
                            End If
                            sType = [oR].Item("Type").ToString.Trim.ToLower
                            Dim bIsCurrent As Boolean = True
                            ' A DBNull IsCurrent is treated as current.
                            If Not IsDBNull([oR].Item("IsCurrent")) Then bIsCurrent = [oR].Item("IsCurrent")
                            If bIsCurrent Then
                                ' Asking for a version newer than the one retrieved clears the
                                ' key, which makes the Azure branch return False.
                                If nSourceVersion > [oR].Item("RetrievedVersion") Then
                                    fullsTrackRef = String.Empty
                                Else
                                    fullsTrackRef &= Path.GetExtension(fullsPath)
                                End If
                            Else
                                fullsTrackRef &= "_V" & [oR].Item("RetrievedVersion").ToString.Trim & Path.GetExtension(fullsPath)
                                bVPath = True
                            End If
                            ' Both extensions are lowercased, so ".PDF" against ".pdf" matches.
                            ' When sPath has no extension the check is skipped.
                            If Not String.IsNullOrEmpty(sFullPathExt) AndAlso sFullPathExt <> sPathExt Then
                                fullsTrackRef = String.Empty
                            End If
                            [oR] = Nothing
                        End If
                    End If
                End If
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
            Try : KHD.Dispose() : Catch : End Try
            KHD = Nothing

            ' An empty type means no row, or a failed query, and falls through to the plain path
            ' check at the end.
            If Not String.IsNullOrEmpty(sType) Then
                ' "fol" rows are treated as folders and checked with the possibly rebuilt sPath.
                If sType = "fol" Then
                    'folder
                    Return DirectoryExists(sPath)
                Else
                    If Globals.UseAzureBlobStorage Then
                        'if azure is being used, will notbe accessed here... but just in case...
                        If String.IsNullOrEmpty(fullsTrackRef) Then
                            Return False
                        Else
                            Dim oRes As KHAzureFunctions.AzureResult
                            If bVPath Then
                                oRes = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(fullsTrackRef, Globals.AzureBlobStorageClientVersionsFolder)
                            Else
                                oRes = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(fullsTrackRef, Globals.AzureBlobStorageClientFolder)
                            End If
                            ' Only Success counts as found; every other result code yields False.
                            If oRes.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    Else
                        ' Without Azure the stored row is used only for its type; existence is
                        ' taken from sPath itself.
                        If NetworkSecurity.FileExists(sPath) Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            End If

        End If

        Return NetworkSecurity.FileExists(sPath)

    End Function

    ''' <summary>
    ''' Passes 0 as the matter ID, so the matter ID in the key comes from the database row.
    ''' </summary>
    Public Shared Function FileExists(nSourceTrackreference As Integer, nSourceVersion As Integer, sPath As String) As Boolean
        Return FileExists(0, nSourceTrackreference, nSourceVersion, sPath)
    End Function

#End Region

End Class
