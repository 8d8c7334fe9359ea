' Builds the database connection settings for a KHData instance. The constructor first tries a
' stored API tenant and handler code kept in roaming values, and returns early if one is usable.
' Otherwise it locates the console and executable folder, reads sam.ini, and takes one of two
' paths. The Azure path does a REST master lookup, authenticates through the handler or through
' events, then falls back to sam.ini. The local SQL Server path reads credentials, server,
' database, isolation level and command timeout. Errors travel through mnErrorCode and msError,
' which ClearKHError and SetKHError maintain, and several early exits leave later fields at
' whatever they already held. The shared functions probe HKEY_CLASSES_ROOT for installed OLE DB
' providers in a fixed preference order, and the Azure path uses this to choose a provider name.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports KHOJWrap

Partial Public Class KHData
    Implements IDisposable
#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Command timeout set by the constructor. It comes from nSetCommandTimeout when that is zero
    ''' or more, otherwise from the sam.ini LockTimeOut entry, where zero, negative or unparsable
    ''' text ends up as 30.
    ''' </summary>
    Private mnCommandTimeout As Integer = 0
    ''' <summary>
    ''' Credentials decrypted from the sam.ini "evlavel" and "tdf" entries on the non-Azure path
    ''' only. They stay empty on the Azure path and when sam.ini is absent.
    ''' </summary>
    Private msEvlavelUser As String = String.Empty
    Private msEvlavelPassword As String = String.Empty

#Region "New Stuff"
    Private moExceptionList As New List(Of Exception)
#End Region
#Region "Global Connection Properties"
#Enable Warning CA2213 ' Disposable fields should be disposed
#End Region
#Region "New Azure Properties"
#Enable Warning CA2213 ' Disposable fields should be disposed
#Enable Warning CA2213 ' Disposable fields should be disposed
#End Region

    ''' <summary>
    ''' bCheckForConsole asks for the console location to be resolved. bWithReset lets an empty
    ''' Azure master be looked up again. bConnector sets the Persist Security Info suffix. A
    ''' negative nSetCommandTimeout means the timeout is read from sam.ini. oAuthenticationHandler
    ''' may be Nothing, in which case status reports are skipped and events are raised instead.
    ''' </summary>
    Public Sub New(ByVal bCheckForConsole As Boolean, ByVal bWithReset As Boolean, ByVal bConnector As Boolean,
                   ByVal nSetCommandTimeout As Integer, ByVal oAuthenticationHandler As IKHAuthenticationHandler)

        ' When the API is in use and sam.ini names AzureSQL, a stored handler code can satisfy
        ' construction on its own. If one is found, the constructor returns before any console,
        ' sam.ini or credential work.
        If UseAPI AndAlso GetSAMValue("database", "DBType") = "AzureSQL" Then
            mnIsAzure = 2
            ' The roaming values are consulted only while msTenantAPI is still empty.
            If String.IsNullOrEmpty(msTenantAPI) Then
                Try
                    ' RU holds the encrypted tenant API and RV the encrypted access token. RV is
                    ' read only if RU decrypted to something.
                    msTenantAPI = KDEncryption.Decrypt(GetRoamingValue("RU", String.Empty))
                    If Not String.IsNullOrEmpty(msTenantAPI) Then
                        ' Allows TLS 1.0 through 1.3 for the whole process before any web call
                        ' uses the tenant values.
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or
                                                               SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
                        msTenantAccessToken = KDEncryption.Decrypt(GetRoamingValue("RV", String.Empty))
                    End If
                Catch ex As Exception
                    ' A decryption failure blanks the in-memory tenant values and clears the three
                    ' roaming entries. Errors while clearing are ignored, so the next construction
                    ' starts without them.
                    msTenantAPI = String.Empty
                    msTenantAccessToken = String.Empty
                    Try
                        SetRoamingValue("RU", String.Empty)
                        SetRoamingValue("RV", String.Empty)
                        SetRoamingValue("RW", String.Empty)
                    Catch ex2 As Exception
                    End Try
                End Try

                If Not String.IsNullOrEmpty(msTenantAPI) Then
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or
                                                           SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
                    ' RW holds the encrypted handler code. It is accepted here only if
                    ' ky_NETFetchHandler returns a first row whose Retired column is "N".
                    Dim sCode As String = KDEncryption.Decrypt(GetRoamingValue("RW", String.Empty))
                    If Not String.IsNullOrEmpty(sCode) Then
                        Dim oParam As New OleDbParameter("@Code", OleDbType.VarChar, 10)
                        oParam.Value = sCode
                        Dim aoParams() As OleDbParameter = {oParam}
                        Dim oDS As DataSet = Nothing
                        Dim bSuccess As Boolean = False
                        Try
                            oDS = FillDataSetWithoutTransaction("[dbo].[ky_NETFetchHandler]", aoParams)
                            ' A missing table or row, or a Retired value other than "N", leaves
                            ' msCurrentHandlerCode empty. Errors from the query or from reading
                            ' the column are swallowed.
                            If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso
                               oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                                Try
                                    If oDS.Tables(0).Rows(0)("Retired") = "N" Then
                                        msCurrentHandlerCode = sCode
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                            bSuccess = True
                        Catch ex As Exception
                        Finally
                            If oDS IsNot Nothing Then
                                If bSuccess Then
                                    oDS.Dispose()
                                End If
                            End If
                            oDS = Nothing
                        End Try
                    End If
                End If

                ' Fallback when the database check produced nothing: RW is read again through the
                ' three-argument GetRoamingValue overload and its decrypted text becomes the
                ' handler code, with no Retired check. A decryption error is ignored.
                If String.IsNullOrEmpty(msCurrentHandlerCode) AndAlso UseAPI Then
                    Try
                        msCurrentHandlerCode = KDEncryption.Decrypt(GetRoamingValue("RW", String.Empty, False))
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or
                                                               SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
                    Catch ex As Exception
                    End Try
                End If

                ' A handler code from either route ends construction here. Otherwise RP, RQ, RU,
                ' RV and RW are all cleared and normal setup continues.
                If Not String.IsNullOrEmpty(msCurrentHandlerCode) Then
                    Exit Sub
                End If
                SetRoamingValue("RP", String.Empty)
                SetRoamingValue("RQ", String.Empty)
                SetRoamingValue("RU", String.Empty)
                SetRoamingValue("RV", String.Empty)
                SetRoamingValue("RW", String.Empty)
            End If
        End If

        If oAuthenticationHandler IsNot Nothing Then
            oAuthenticationHandler.ReportStatus("KHData: New KHData")
        End If

        If bConnector Then
            msPersistSecurityInfo = ";Persist Security Info=True"
        End If

        ' Error state is reset so that a stale code does not trigger the early exits below.
        ClearKHError()
        msError = ""

        ' The console location is resolved once and kept. A failure reported through mnErrorCode
        ' aborts construction. An empty result sets mnErrorCode to NoConsole, and the check after
        ' EvlavelExePath also sees that code.
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            If bCheckForConsole Then
                msEvlavelConsole = EvlavelConsole()
                If mnErrorCode <> 0 Then
                    If oAuthenticationHandler IsNot Nothing Then
                        oAuthenticationHandler.ReportStatus("KHData: EvlavelConsole() call failure: " & mnErrorCode.ToString())
                    End If
                    Exit Sub
                End If
                If String.IsNullOrEmpty(msEvlavelConsole) Then
                    msEvlavelConsole = ""
                    mnErrorCode = KHErrorCodes.NoConsole
                    msError = "Cannot locate Console"
                End If
            End If
        End If

        If String.IsNullOrEmpty(msExePath) Then
            msExePath = EvlavelExePath()
        End If

        ' This check covers errors from EvlavelExePath as well as any code left by the console
        ' step. In both cases construction stops here.
        If mnErrorCode <> 0 Then
            If oAuthenticationHandler IsNot Nothing Then
                oAuthenticationHandler.ReportStatus("KHData: EvlavelExePath() call failure: " & mnErrorCode.ToString())
            End If
            Exit Sub
        End If

        If String.IsNullOrEmpty(msExePath) Then
            msExePath = ""
        End If

        ' sam.ini must sit in the executable folder. A blank folder or a missing file blanks
        ' msEvlavelSAMIni, which selects the defaults below.
        If msExePath = "" Then
            msEvlavelSAMIni = ""
        ElseIf String.IsNullOrEmpty(msEvlavelSAMIni) Then
            msEvlavelSAMIni = Path.Combine(msExePath, "sam.ini")
            If Not File.Exists(msEvlavelSAMIni) Then
                msEvlavelSAMIni = ""
            End If
        End If

        mbWindowsLogon = False

        ' Without sam.ini, the connection fields are blank, the isolation text is READ
        ' UNCOMMITTED, and the timeout is the caller's value or 0. Construction then stops with no
        ' error code set.
        If msEvlavelSAMIni = "" Then
            If oAuthenticationHandler IsNot Nothing Then
                oAuthenticationHandler.ReportStatus("KHData: msEvlavelSAMIni is blank")
            End If
            msEvlavelServer = ""
            msGalvoNixbase = ""
            msEvlavelPort = ""
            msDocumentNamingMethod = ""
            msIsolationLevel = "READ UNCOMMITTED"
            If nSetCommandTimeout > -1 Then
                mnCommandTimeout = nSetCommandTimeout
            Else
                mnCommandTimeout = 0
            End If
            mbWindowsLogon = False
            Exit Sub
        End If

        ' DBType is read once, and a blank entry means plain SQL Server.
        If String.IsNullOrEmpty(msDBType) Then
            msDBType = GetSAMValue("database", "DBType")
            If String.IsNullOrEmpty(msDBType) Then
                msDBType = "SQL"
            End If
        End If

        If oAuthenticationHandler IsNot Nothing Then
            oAuthenticationHandler.ReportStatus("KHData: msDBType = " & msDBType)
        End If

        ' Any DBType other than "SQL" selects the Azure path. "AzureSQL" gives True, "SQL" gives
        ' False, and any other non-empty text also gives True.
        Dim bAzure As Boolean
        If String.IsNullOrEmpty(msDBType) Then
            bAzure = False
        Else
            bAzure = msDBType <> "SQL" Or msDBType = "AzureSQL"
        End If

        If bAzure Then
            mnIsAzure = 2
        End If

        If oAuthenticationHandler IsNot Nothing Then
            oAuthenticationHandler.ReportStatus("KHData: Azure = " & bAzure.ToString())
        End If

        ' These locals collect connection details from whichever source answers: authentication,
        ' the cached fields, or sam.ini.
        If bAzure Then
            Dim sValue As String = String.Empty
            Dim sServer As String = String.Empty
            Dim sPort As String = String.Empty
            Dim sDB As String = String.Empty
            Dim sUser As String = String.Empty
            Dim sPWD As String = String.Empty
            Dim sHandlerCode As String = String.Empty
            Dim sEmail As String = String.Empty

            ' And binds tighter than Or, so the master is looked up whenever msAzureMaster is
            ' Nothing, or when it is empty and bWithReset is True.
            If msAzureMaster Is Nothing Or String.IsNullOrEmpty(msAzureMaster) And bWithReset Then
                If oAuthenticationHandler IsNot Nothing Then
                    oAuthenticationHandler.ReportStatus("KHData: need to find Azure Master")
                End If
                msAzureMaster = String.Empty
                ' The master is the decrypted RestAPI entry, plus ":" and the decrypted RestPort
                ' when present, always ending in "/". For example, host H and port P give "H:P/".
                ' A RestPort decryption error is not caught and leaves the constructor.
                sValue = GetSAMValue("database", "RestAPI")
                If Not String.IsNullOrEmpty(sValue) Then
                    Try
                        msAzureMaster = KDEncryption.Decrypt(sValue)
                    Catch ex As Exception
                        If oAuthenticationHandler IsNot Nothing Then
                            oAuthenticationHandler.ReportStatus("KHData: Error Decrypting Azure Master", ex)
                        End If
                    End Try
                    sValue = GetSAMValue("database", "RestPort")
                    If Not String.IsNullOrEmpty(sValue) Then
                        sValue = KDEncryption.Decrypt(sValue)
                        msAzureMaster = msAzureMaster & ":" & sValue
                    End If
                    msAzureMaster &= "/"
                ElseIf oAuthenticationHandler IsNot Nothing Then
                    oAuthenticationHandler.ReportStatus("KHData: Azure Master not found")
                End If

                ' A provider name is looked up for the authenticator. If the lookup throws, an
                ' empty name is passed on.
                If Not String.IsNullOrEmpty(msAzureMaster) Then
                    Dim sProvider As String = String.Empty
                    Try
                        sProvider = GetSQLConnectionProvider()
                    Catch ex As Exception
                        If oAuthenticationHandler IsNot Nothing Then
                            oAuthenticationHandler.ReportStatus("KHData: Trying to get Connection Provider", ex)
                        End If
                    End Try

                    ' With a handler, authentication is delegated to it. The AzureAuthentication
                    ' event is raised only if sServer is still blank afterwards, which gives
                    ' subscribers a second chance.
                    If oAuthenticationHandler IsNot Nothing Then
                        oAuthenticationHandler.ReportStatus("KHData: about to perform Azure Authentication")
                        Try
                            oAuthenticationHandler.AzureAuthentication(msAzureMaster, sProvider, sServer, sPort, sDB, sUser, sPWD, sEmail)
                            oAuthenticationHandler.ReportStatus("KHData: Azure Authentication Complete")
                            If String.IsNullOrEmpty(sServer) Then
                                oAuthenticationHandler.ReportStatus("KHData: Azure Authentication returned a blank Server")
                            End If
                        Catch ex As Exception
                            oAuthenticationHandler.ReportStatus("KHData: error performing Azure Authentication", ex)
                        End Try
                        If String.IsNullOrEmpty(sServer) Then
                            RaiseEvent AzureAuthentication(msAzureMaster, sProvider, sServer, sPort, sDB, sUser, sPWD, sEmail)
                        End If
                    ElseIf Not String.IsNullOrEmpty(msAzureMaster) And Not String.IsNullOrEmpty(msAzureServer) And
                           Not String.IsNullOrEmpty(msAzureDBName) And Not String.IsNullOrEmpty(msAzureDBUserName) And
                           Not String.IsNullOrEmpty(msAzureDBUserPwd) Then
                        ' Without a handler but with a complete cached set, the connection string
                        ' is rebuilt and the cached values are copied into the locals, so the
                        ' merge below keeps them. A failed TryConnection raises IPChanged with
                        ' msAzureIP.
                        GetEvlavelConnectionString()
                        sValue = msAzureMaster
                        sProvider = msProvider
                        sServer = msAzureServer
                        sPort = msAzurePort
                        sDB = msAzureDBName
                        sUser = msAzureDBUserName
                        sPWD = msAzureDBUserPwd
                        sEmail = msAzureEmailAddress
                        sHandlerCode = msAzureHandler
                        If Not TryConnection() Then
                            RaiseEvent IPChanged(msAzureIP)
                        End If
                    Else
                        ' Otherwise, only the event can supply the details.
                        RaiseEvent AzureAuthentication(msAzureMaster, sProvider, sServer, sPort, sDB, sUser, sPWD, sEmail)
                    End If

                    ' Returned details are merged into the cached fields. The server is always
                    ' replaced, but other fields only when non-empty, so a blank answer never
                    ' erases a cached value. The String.Empty comparison on sPort also treats
                    ' Nothing as empty in Visual Basic.
                    If Not String.IsNullOrEmpty(sServer) Then
                        msAzureServer = sServer
                        If sPort <> String.Empty Then
                            msAzurePort = sPort
                        End If
                        If Not String.IsNullOrEmpty(sDB) Then
                            msAzureDBName = sDB
                        End If
                        If Not String.IsNullOrEmpty(sUser) Then
                            msAzureDBUserName = sUser
                        End If
                        If Not String.IsNullOrEmpty(sPWD) Then
                            msAzureDBUserPwd = sPWD
                        End If
                        If Not String.IsNullOrEmpty(sEmail) Then
                            msAzureEmailAddress = sEmail
                        End If
                        ' The handler code comes from the authentication handler first, and from
                        ' the AzureHandler event only if that leaves it blank.
                        If oAuthenticationHandler IsNot Nothing Then
                            oAuthenticationHandler.AzureHandler(sEmail, sHandlerCode)
                            If String.IsNullOrEmpty(sHandlerCode) Then
                                RaiseEvent AzureHandler(sEmail, sHandlerCode)
                            End If
                        Else
                            RaiseEvent AzureHandler(sEmail, sHandlerCode)
                        End If
                        If Not String.IsNullOrEmpty(sHandlerCode) Then
                            msAzureHandler = sHandlerCode
                        End If
                    Else
                        ' No server means the lookup failed. The master is emptied, so a later
                        ' construction with bWithReset tries again.
                        msAzureMaster = String.Empty
                    End If
                End If
            End If

            ' Each missing Azure field is filled by decrypting either the local value left by
            ' authentication or the encrypted sam.ini entry. Nothing later on this path clears the
            ' error set here, so a missing field leaves NoConnectionInfo with the last step's
            ' message.
            If String.IsNullOrEmpty(msAzureServer) Then
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure Server")
                If String.IsNullOrEmpty(sServer) Then
                    sServer = GetSAMValue("database", "AzureServer")
                End If
                If Not String.IsNullOrEmpty(sServer) Then
                    msAzureServer = KDEncryption.Decrypt(sServer)
                    ' Server and database name are mirrored into msEvlavelServer and
                    ' msGalvoNixbase only when they are read here.
                    msEvlavelServer = msAzureServer
                End If
            End If

            If String.IsNullOrEmpty(msAzureDBName) Then
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure DB Name")
                If String.IsNullOrEmpty(sDB) Then
                    sDB = GetSAMValue("database", "AzureDBName")
                End If
                If Not String.IsNullOrEmpty(sDB) Then
                    msAzureDBName = KDEncryption.Decrypt(sDB)
                    msGalvoNixbase = msAzureDBName
                End If
            End If

            If String.IsNullOrEmpty(msAzureDBUserName) Then
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure DB Username")
                If String.IsNullOrEmpty(sUser) Then
                    sUser = GetSAMValue("database", "AzureDBUserName")
                End If
                If Not String.IsNullOrEmpty(sUser) Then
                    msAzureDBUserName = KDEncryption.Decrypt(sUser)
                End If
            End If

            If String.IsNullOrEmpty(msAzureDBUserPwd) Then
                SetKHError(KHErrorCodes.NoConnectionInfo, "Check Azure User Password")
                If String.IsNullOrEmpty(sPWD) Then
                    sPWD = GetSAMValue("database", "AzureDBUserPwd")
                End If
                If Not String.IsNullOrEmpty(sPWD) Then
                    msAzureDBUserPwd = KDEncryption.Decrypt(sPWD)
                End If
            End If
        Else
            ' Non-Azure path: each SetKHError names the step in progress, so an early exit or
            ' exception leaves NoConnectionInfo with that step's message.
            SetKHError(KHErrorCodes.NoConnectionInfo, "Check Windows Logon Setting")
            ' Only the exact value "1" enables Windows logon.
            If GetSAMValue("database", "WindowsLogon") = "1" Then
                mbWindowsLogon = True
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Check Evlavel User")
            ' A blank evlavel or tdf entry is replaced by a built-in value, which is then
            ' decrypted the same way.
            Dim sEvlavel As String = GetSAMValue("database", "evlavel")
            If String.IsNullOrEmpty(sEvlavel) Then
                msEvlavelUser = KDEncryption.Decrypt("")
            Else
                msEvlavelUser = KDEncryption.Decrypt(sEvlavel)
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Check TDF")
            Dim sTDF As String = GetSAMValue("database", "tdf")
            If String.IsNullOrEmpty(sTDF) Then
                msEvlavelPassword = KDEncryption.Decrypt("<ENCRYPTED_DEFAULT_PASSWORD>")
            Else
                msEvlavelPassword = KDEncryption.Decrypt(sTDF)
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Server")
            ' Server and database are required. A blank value appends to msError and stops with
            ' the step's error still set, leaving isolation level and timeout unread.
            msEvlavelServer = GetSAMValue("database", "server")
            If msEvlavelServer = "" Then
                msError &= "Read was not successful. No error returned."
                Exit Sub
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Database")
            msGalvoNixbase = GetSAMValue("database", "database")
            If msGalvoNixbase = "" Then
                msError &= "Read was not successful. No error returned."
                Exit Sub
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Port")
            ' Port and document naming method are optional and may stay blank.
            msEvlavelPort = GetSAMValue("database", "port")

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Document Naming Method")
            msDocumentNamingMethod = GetSAMValue("case", "documentnamingmethod")

            ' Nothing is normalised to "", so these fields are never Nothing after this point.
            If String.IsNullOrEmpty(msEvlavelServer) Then
                msEvlavelServer = ""
            End If
            If String.IsNullOrEmpty(msGalvoNixbase) Then
                msGalvoNixbase = ""
            End If
            If String.IsNullOrEmpty(msEvlavelPort) Then
                msEvlavelPort = ""
            End If
            If String.IsNullOrEmpty(msDocumentNamingMethod) Then
                msDocumentNamingMethod = ""
            End If

            ' A successful GetEvlavelConnectionString clears the pending error. The flag is kept
            ' because the isolation and timeout steps set the error again, and it must be cleared
            ' a second time below.
            Dim bConnected As Boolean = False
            If GetEvlavelConnectionString() Then
                bConnected = True
                ClearKHError()
            End If

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Isolation Level")
            msIsolationLevel = GetSAMValue("database", "ISOLATION_LEVEL")
            ' Matching is made case-insensitive by upper-casing first. For example, "snapshot"
            ' maps to Snapshot, while a blank or unknown value becomes READ UNCOMMITTED for both
            ' the text and the enum.
            msIsolationLevel = msIsolationLevel.ToUpper()
            Select Case msIsolationLevel
                Case "READ COMMITTED"
                    moIsolationLevel = IsolationLevel.ReadCommitted
                Case "READ UNCOMMITTED"
                    moIsolationLevel = IsolationLevel.ReadUncommitted
                Case "REPEATABLE READ"
                    moIsolationLevel = IsolationLevel.RepeatableRead
                Case "SERIALIZABLE"
                    moIsolationLevel = IsolationLevel.Serializable
                Case "SNAPSHOT"
                    moIsolationLevel = IsolationLevel.Snapshot
                Case Else
                    msIsolationLevel = "READ UNCOMMITTED"
                    moIsolationLevel = IsolationLevel.ReadUncommitted
            End Select

            SetKHError(KHErrorCodes.NoConnectionInfo, "Trying to read Lock Timeout")
            ' A negative nSetCommandTimeout means LockTimeOut is read from sam.ini. Zero or more
            ' is used as given.
            If nSetCommandTimeout < 0 Then
                Dim sTimeout As String = "0"
                sTimeout = GetSAMValue("database", "LockTimeOut")
                If String.IsNullOrEmpty(sTimeout) Then
                    sTimeout = "0"
                End If
                ' A CInt failure leaves mnCommandTimeout at its current value, and values of zero
                ' or less become 0.
                Try
                    mnCommandTimeout = CInt(sTimeout)
                    If mnCommandTimeout <= 0 Then
                        mnCommandTimeout = 0
                    End If
                Catch ex As Exception
                End Try
            Else
                mnCommandTimeout = nSetCommandTimeout
            End If

            If bConnected Then
                ClearKHError()
            End If

            ' A sam.ini-derived 0 becomes 30. For example, "-5" gives 0 and then 30, and
            ' unparsable text with the initial 0 also gives 30. An explicit nSetCommandTimeout of
            ' 0 stays 0.
            If nSetCommandTimeout < 0 AndAlso mnCommandTimeout = 0 Then
                mnCommandTimeout = 30
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks HKEY_CLASSES_ROOT for the ACE OLE DB 16.0 key, then 12.0. When neither opens, the
    ''' 12.0 name is still returned, because sKey keeps the last name tried.
    ''' </summary>
    Public Shared Function GetAccessConnectionProvider() As String

        Dim oKey As RegistryKey = Nothing
        Dim sKey As String = String.Empty
        If oKey Is Nothing Then
            sKey = "Microsoft.ACE.OLEDB.16.0"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If
        If oKey Is Nothing Then
            sKey = "Microsoft.ACE.OLEDB.12.0"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If


        ' The key was opened only to test that it exists, so it is closed and released before
        ' returning.
        If oKey IsNot Nothing Then
            oKey.Close()
            oKey.Dispose()
            oKey = Nothing
        End If

        Return sKey

    End Function

    ''' <summary>
    ''' Probes HKEY_CLASSES_ROOT for SQL Server OLE DB provider keys from MSOLEDBSQL19 down to
    ''' SQLOLEDB. It returns the first one that opens, or an empty string when none does.
    ''' </summary>
    Public Shared Function GetSQLConnectionProvider() As String

        Dim oKey As RegistryKey = Nothing
        Dim sKey As String = String.Empty


        If oKey Is Nothing Then
            sKey = "MSOLEDBSQL19"
            ' An exception while opening a key counts as a missing key, so the search moves on to
            ' the next name.
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If
        If oKey Is Nothing Then
            sKey = "MSOLEDBSQL"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If

        If oKey Is Nothing Then
            sKey = "SQLNCLI12"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If
        If oKey Is Nothing Then
            sKey = "SQLNCLI11"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If
        If oKey Is Nothing Then
            sKey = "SQLNCLI10"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If

        If oKey Is Nothing Then
            sKey = "SQLNCLI9"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If

        If oKey Is Nothing Then
            sKey = "SQLNCLI"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If
        If oKey Is Nothing Then
            sKey = "SQLOLEDB"
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sKey,
                                                       RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                oKey = Nothing
            End Try
        End If

        ' A failed search returns empty here, and the constructor's Azure path passes that on as
        ' the provider name.
        If oKey IsNot Nothing Then
            oKey.Close()
            oKey.Dispose()
            oKey = Nothing
            Return sKey
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Lists every provider key that opens, in the same order as GetSQLConnectionProvider. While
    ''' the registry is unchanged, its first element matches that function's result, and an empty
    ''' list means none was found.
    ''' </summary>
    Public Shared Function ListAvailableOLEDBProviders() As List(Of String)

        Dim MSProviders As New List(Of String)
        Dim oKey As RegistryKey = Nothing

        Dim asProviders() As String = {"MSOLEDBSQL19", "MSOLEDBSQL", "SQLNCLI12", "SQLNCLI11",
                                       "SQLNCLI10", "SQLNCLI9", "SQLNCLI", "SQLOLEDB"}

        For Each sProvider As String In asProviders
            Try
                oKey = Registry.ClassesRoot.OpenSubKey(sProvider,
                                       RegistryKeyPermissionCheck.ReadSubTree)
                If oKey IsNot Nothing Then
                    MSProviders.Add(sProvider)
                End If

            Catch ex As Exception
                'do nothing

            Finally
                ' Each opened key is disposed in Finally and the variable is reset, so an error on
                ' one provider does not carry a key into the next iteration.
                If oKey IsNot Nothing Then
                    Try
                        oKey.Dispose()
                    Catch ex As Exception

                    End Try
                    oKey = Nothing
                End If
            End Try
        Next

        Return MSProviders
    End Function


End Class
