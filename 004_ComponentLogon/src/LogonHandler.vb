Imports System.Security.Principal
Imports GalvoNix
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Globalization.CultureInfo

''' <summary>
''' Holds the logged-on handler code, privilege bits and connection details in shared state.
''' LogonToEvlavel fills this state and Reset clears it.
''' </summary>
Public Class LogonHandler
    ''' <summary>
    ''' Represents Users Rights to what features they can access.
    ''' Each user has access to different supervisor codes so every user
    ''' has a different set of rights.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property nPrivileges As Long = 0
    ''' <summary>
    ''' Handler code resolved by LogonToEvlavel; if it is still empty once the search is done, the
    ''' logon returns False.
    ''' </summary>
    Public Shared Property sHandler As String = ""
    ''' <summary>
    ''' Set by the caller before logon; launcher mode is used only when it equals the encrypted
    ''' token built from today's local date in yyyyMMdd form, so a value set on one day stops
    ''' matching after midnight.
    ''' </summary>
    Public Shared Property sLauncher As String = String.Empty

    ''' <summary>
    ''' Re-raised from KHData.CheckInternetDown, but only while LogonToEvlavel is running, because
    ''' the forwarding handler is attached and removed inside that call.
    ''' </summary>
    Public Shared Event CheckInternetDown()

    Private Shared Sub DoCheckInternetDown()
        RaiseEvent CheckInternetDown()
    End Sub

    ''' <summary>
    ''' Puts every shared value back to its start state and resets DBCode, so the connection
    ''' properties report "nothing" until the next logon.
    ''' </summary>
    Public Shared Sub Reset()
        nPrivileges = 0
        sHandler = String.Empty
        sLauncher = String.Empty
        oConnectionInfo = Nothing
        ComponentLogon.DBCode.Reset()
    End Sub

    ''' <summary>
    ''' Returns the Database type.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DBType() As String
        Get
            ' Each connection property returns the literal text "nothing" rather than a null
            ' reference while oConnectionInfo is unset.
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.DBType
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the SQL Server.
    ''' </summary>
    ''' <remarks>nothing if the Connection Type is Access.</remarks>
    Public Shared ReadOnly Property Server() As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.Server
        End Get
    End Property

    ''' <summary>
    ''' Returns the Port on which the SQL Database can be reached.
    ''' </summary>
    ''' <remarks>nothing if the Connection Type is Access.</remarks>
    Public Shared ReadOnly Property Port() As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.Port
        End Get
    End Property

    ''' <summary>
    ''' Returns the SQL Database name or the full path to the Access Database.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Database() As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.Database
        End Get
    End Property

    ''' <summary>
    ''' Returns the actual connection string used to connect to the evlavel database
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property ConnectionString() As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Taken from DBCode.ConnectionInfo during LogonToEvlavel and cleared only by Reset, so it
    ''' stays set even when the logon later returns False.
    ''' </summary>
    Private Shared oConnectionInfo As ConnectionInfo


    ''' <summary>
    ''' this function will logon the current user to the evlavel database
    ''' </summary>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String) As Boolean
        ' The shorter overloads pass empty strings, which the three-argument version treats as not
        ' supplied.
        Return LogonToEvlavel(sApplicationName, String.Empty, String.Empty)
    End Function

    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String, sSetApplicationName As String) As Boolean
        Return LogonToEvlavel(sApplicationName, sSetApplicationName, String.Empty)
    End Function

    ''' <summary>
    ''' Resolves a handler code, loads that handler's logon row and checks the row against hashed
    ''' Active and confirmation values. It returns False when no handler is found, when the
    ''' connection is missing, when the lookup returns no tables, when Active matches the hash of
    ''' "No", or when the stored confirmation does not match. Shared sHandler and nPrivileges keep
    ''' whatever values were set along the way.
    ''' </summary>
    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String, sSetApplicationName As String, sSetAzureEmailAddress As String) As Boolean
        ' Per-application key under HKCU\Software\Evlavel. It is Nothing when any level cannot be
        ' opened or created, and the outer Finally closes it.
        Dim m_SYSGEN As Microsoft.Win32.RegistryKey = GetAppRegistryKey(sApplicationName)
        Dim bIsLauncher As Boolean = False

        If sLauncher = Encryption.Encrypt("LCH" + Today.ToString("yyyyMMdd") + "evlavel") Then bIsLauncher = True

        Dim sPassword As String = ""
        Dim sActive As String = ""
        Dim oDataSet As DataSet = Nothing
        Dim oDataRow As DataRow = Nothing
        Dim sCK As String = ""
        Dim kh As KHData = Nothing
        Dim m_KHLAPTOP As Microsoft.Win32.RegistryKey = Nothing
        Dim m_KHLOGIN As Microsoft.Win32.RegistryKey = Nothing
        Dim m_CURRENTLY As Microsoft.Win32.RegistryKey = Nothing

        ' Every early return removes this handler, and the outer Finally removes it again, so the
        ' forwarding never outlasts this call.
        AddHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
        Try

        ' A set-application name, when given, picks the connection to open; the registry key is
        ' still chosen by sApplicationName.
        If Not String.IsNullOrEmpty(sSetApplicationName) Then
            ComponentLogon.DBCode.OpenDBConnection(sSetApplicationName, kh, bIsLauncher)
        Else
            ComponentLogon.DBCode.OpenDBConnection(sApplicationName, kh, bIsLauncher)
        End If

        ' Cached whether or not the open worked; when it is Nothing, the CK lookup below is
        ' skipped.
        oConnectionInfo = ComponentLogon.DBCode.ConnectionInfo

        If Not oConnectionInfo Is Nothing Then
            '*** Get CK
            Try
                ' Takes CK from the first row of the first table; any failure is swallowed and
                ' leaves sCK empty.
                If Not kh Is Nothing Then oDataSet = kh.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]", False, True)
                If Not oDataSet Is Nothing Then oDataRow = oDataSet.Tables(0).Rows(0)
            Catch ex As Exception
            End Try
        End If
        Try
            If Not oDataRow Is Nothing Then
                ' Converting a DBNull column to String throws here; that exception is swallowed
                ' too.
                sCK = oDataRow("CK")
                oDataRow = Nothing
            End If
        Catch ex As Exception

        End Try
        Try
            If Not oDataSet Is Nothing Then
                oDataSet.Dispose()
                oDataSet = Nothing
            End If
        Catch ex As Exception

        End Try

        ' An explicit email argument overrides the one from KHData; when neither is set,
        ' msAzureEmailAddress is left unchanged.
        If Not String.IsNullOrEmpty(sSetAzureEmailAddress) Then
            DBCode.msAzureEmailAddress = sSetAzureEmailAddress
        Else
            If Not String.IsNullOrEmpty(KHData.AzureEmailAddress) Then DBCode.msAzureEmailAddress = KHData.AzureEmailAddress
        End If

        ' An Azure handler code fills sHandler up front, and the registry search below then keeps
        ' it.
        If Not String.IsNullOrEmpty(KHData.AzureHandlerCode) Then sHandler = KHData.AzureHandlerCode

        ' Without an email address, the handler is searched for in the registry; with one, it
        ' comes from the database lookup in the Else branch.
        If String.IsNullOrEmpty(DBCode.msAzureEmailAddress) Then
            Dim currentProc As Process = Process.GetCurrentProcess()

            Dim bFound As Boolean = False
            Dim processArray() As Process

            ' CURRENTLYRUNNING is read only if a KHFramework process runs in this session; the
            ' .vshost name is tried only when no KHFramework process exists at all.
            processArray = Process.GetProcessesByName("KHFramework")

            For Each p As Process In processArray
                If p.SessionId = currentProc.SessionId Then
                    bFound = True
                    Exit For
                End If
            Next

            If processArray.Count = 0 Then
                processArray = Process.GetProcessesByName("KHFramework.vshost")
                For Each p As Process In processArray
                    If p.SessionId = currentProc.SessionId Then
                        bFound = True
                        Exit For
                    End If
                Next
            End If

            If bFound Then
                Try
                    m_CURRENTLY = m_SYSGEN.OpenSubKey("CURRENTLYRUNNING", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
            End If

            Try
                ' Opens or creates a subkey named by kh.EvlavelServer under the application key,
                ' then one named by kh.GalvoNixbase beneath it; any failure leaves that key
                ' Nothing.
                m_KHLAPTOP = m_SYSGEN.OpenSubKey(kh.EvlavelServer, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try

            If m_KHLAPTOP Is Nothing Then
                Try
                    m_KHLAPTOP = m_SYSGEN.CreateSubKey(kh.EvlavelServer, RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
            End If

            Try
                m_KHLOGIN = m_KHLAPTOP.OpenSubKey(kh.GalvoNixbase, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try

            If m_KHLOGIN Is Nothing Then
                Try
                    m_KHLOGIN = m_KHLAPTOP.CreateSubKey(kh.GalvoNixbase, RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
            End If

            ' Search order is CURRENTLYRUNNING, then the GalvoNixbase key, then the EvlavelServer
            ' key, then the application key. A value found in either of the last two is copied
            ' into the GalvoNixbase key, so the next logon finds it one level sooner.
            If (String.IsNullOrEmpty(sHandler)) AndAlso Not m_CURRENTLY Is Nothing Then sHandler = m_CURRENTLY.GetValue("KHDesktopHandler", "")
            If sHandler = "" AndAlso Not m_KHLOGIN Is Nothing Then
                sHandler = m_KHLOGIN.GetValue("KHDesktopHandler", "")
                If sHandler = "" Then
                    sHandler = m_KHLAPTOP.GetValue("KHDesktopHandler", "")
                    If sHandler = "" Then
                        sHandler = m_SYSGEN.GetValue("KHDesktopHandler", "")
                        If sHandler <> "" Then
                            m_KHLOGIN.SetValue("KHDesktopHandler", sHandler)
                        End If
                    Else
                        m_KHLOGIN.SetValue("KHDesktopHandler", sHandler)
                    End If
                End If
            End If
        Else
            Dim sGetHandlerCode As String = String.Empty
            oDataSet = Nothing

            ' The email goes in as a VarChar(100) parameter. A result without rows sets sHandler
            ' to empty, which ends the logon; a failed call leaves any AzureHandlerCode value in
            ' place.
            Dim oParmEmail As New System.Data.OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
            oParmEmail.Value = DBCode.msAzureEmailAddress

            Dim aParms() As System.Data.OleDb.OleDbParameter = {oParmEmail}

            Try
                oDataSet = kh.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerFromEmailAddress]", aParms, False)
            Catch

            End Try

            If Not oDataSet Is Nothing Then
                If (Not oDataSet.Tables Is Nothing AndAlso oDataSet.Tables.Count > 0) AndAlso (Not oDataSet.Tables(0).Rows Is Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0) Then
                    sGetHandlerCode = oDataSet.Tables(0).Rows(0)("HandlerCode")
                End If

                Try
                    oDataSet.Dispose()
                Catch

                End Try

                oDataSet = Nothing

                sHandler = sGetHandlerCode
            End If
        End If

        ' With no handler there is no logon, so the DataSet and kh are released before returning
        ' False.
        If sHandler = "" Then
            If Not oDataSet Is Nothing Then
                Try
                    oDataSet.Dispose()
                Catch

                End Try
            End If

            oDataSet = Nothing

            If Not kh Is Nothing Then
                Try
                    kh.Dispose()
                Catch

                End Try
            End If

            kh = Nothing

            RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
            Return False
        End If

        '*** Check Connection is Valid
        If ComponentLogon.DBCode.ConnectionInfo Is Nothing Then
            If Not kh Is Nothing Then
                Try
                    kh.Dispose()
                Catch

                End Try
                kh = Nothing
            End If

            ' Checked after the handler search, because the registry path above runs even when no
            ' connection was made.
            RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
            Return False
        End If

        Try
            '*** Get Handler Login
            oDataSet = Nothing

            ' The handler code is passed as a VarChar(10) parameter to ky_NETGetHandlerLogon.
            Dim oParmHandler As New System.Data.OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
            oParmHandler.Value = sHandler

            Dim aParameters(0) As System.Data.OleDb.OleDbParameter
            aParameters(0) = oParmHandler

            oDataSet = kh.FillDataSetWithoutTransaction("[dbo].[ky_NETGetHandlerLogon]", aParameters)

            ' These early returns still pass through the inner Finally, which disposes kh.
            If oDataSet Is Nothing Then
                RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
                Return False
            End If

            If oDataSet.Tables.Count = 0 Then
                oDataSet.Dispose()
                oDataSet = Nothing
                RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
                Return False
            End If

            ' An unknown handler leaves sPassword and sActive empty and sets nPrivileges to 0; the
            ' hash checks below decide the result.
            If oDataSet.Tables(0).Rows.Count = 0 Then
                sPassword = ""
                sActive = ""
                nPrivileges = Nothing
            Else
                sPassword = oDataSet.Tables(0).Rows(0)!Password
                sActive = oDataSet.Tables(0).Rows(0)!Active
                Dim sSupervisorCode As String = oDataSet.Tables(0).Rows.Item(0)!Supervisor
                ' Privilege bits come from the BitWiseID column, and the handler is registered
                ' with KHData before anything is logged.
                nPrivileges = oDataSet.Tables(0).Rows(0)!BitWiseID
                'set current handler so log can be written correctly
                KHData.SetCurrentHandler(sHandler)
            End If

        Catch ex As Exception
        Finally
            ' Exceptions from the lookup are swallowed, so a failed query reaches the hash checks
            ' with empty sPassword and sActive.
            If Not oDataSet Is Nothing Then
                Try
                    oDataSet.Dispose()
                Catch

                End Try
                oDataSet = Nothing
            End If

            ' kh is disposed on every path through this block, so no database call can follow it.
            If Not kh Is Nothing Then kh.Dispose()
            kh = Nothing
        End Try


        ' An account is disabled when its Active column holds the HMAC of "No" keyed by the
        ' handler code followed by CK.
        If sActive = HashString("No", sHandler, sCK) Then
            RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
            Return False
        End If

        ' From here on, sActive holds the locally stored confirmation hash.
        sActive = ""

        ' The confirmation is read in the same key order as the handler, with the same copying
        ' into the GalvoNixbase key.
        If Not m_CURRENTLY Is Nothing AndAlso sActive <> m_CURRENTLY.GetValue("KHDesktopConfirmation", "") Then sActive = m_CURRENTLY.GetValue("KHDesktopConfirmation", "")
        If Not m_KHLOGIN Is Nothing AndAlso sActive = "" Then
            sActive = m_KHLOGIN.GetValue("KHDesktopConfirmation", "")
            If sActive = "" Then
                sActive = m_KHLAPTOP.GetValue("KHDesktopConfirmation", "")
                If sActive = "" Then
                    sActive = m_SYSGEN.GetValue("KHDesktopConfirmation", "")
                    If sActive <> "" Then
                        m_KHLOGIN.SetValue("KHDesktopConfirmation", sActive)
                    End If
                Else
                    m_KHLOGIN.SetValue("KHDesktopConfirmation", sActive)
                End If
            End If
        End If

        ' The confirmation must equal the HMAC of the database password, keyed by domain-machine
        ' name, Windows account name and CK. For domain CORP, machine PC1 and user CORP\ann, the
        ' key text is "CORP-PC1CORP\ann" followed by CK. The check is skipped for AzureSQL
        ' connections and whenever KHData supplies an Azure handler code.
        If KHData.GetDataValue("DTValue", oConnectionInfo.DBType) <> "AzureSQL" AndAlso sActive <> HashString(sPassword, CKName() & WindowsIdentity.GetCurrent.Name, sCK) AndAlso String.IsNullOrEmpty(KHData.AzureHandlerCode) Then
            RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
            Return False
        End If

        RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown

        Return True
        Finally
            ' Runs on every exit, so RemoveHandler may run twice; removing a handler that is not
            ' attached has no effect. Every registry key opened here is closed.
            RemoveHandler KHData.CheckInternetDown, AddressOf DoCheckInternetDown
            If Not m_CURRENTLY Is Nothing Then m_CURRENTLY.Close()
            If Not m_KHLOGIN Is Nothing Then m_KHLOGIN.Close()
            If Not m_KHLAPTOP Is Nothing Then m_KHLAPTOP.Close()
            If Not m_SYSGEN Is Nothing Then m_SYSGEN.Close()
        End Try
    End Function


#Region "Helper functions"


    ''' <summary>
    ''' Opens or creates each level of HKCU\Software\Evlavel\&lt;application&gt; with read-write
    ''' access and returns the open key for the caller to close. It returns Nothing when any level
    ''' fails.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey(ByVal sApplicationName As String) As Microsoft.Win32.RegistryKey
        Dim m_COMPANY As Microsoft.Win32.RegistryKey = Nothing

        Try
            m_COMPANY = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch e As Exception
        End Try

        If m_COMPANY Is Nothing Then
            Try
                m_COMPANY = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch e As Exception
                Return Nothing
            End Try
        End If

        If m_COMPANY Is Nothing Then
            Return Nothing
        End If
        Dim m_EVLAVEL As Microsoft.Win32.RegistryKey = Nothing

        Try
            m_EVLAVEL = m_COMPANY.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch e As Exception
        End Try

        If m_EVLAVEL Is Nothing Then
            Try
                m_EVLAVEL = m_COMPANY.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch e As Exception
                Return Nothing
            End Try
        End If
        If m_EVLAVEL Is Nothing Then
            Return Nothing
        End If
        Dim m_SYSGEN As Microsoft.Win32.RegistryKey = Nothing

        Try
            m_SYSGEN = m_EVLAVEL.OpenSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch e As Exception
        End Try

        If m_SYSGEN Is Nothing Then
            Try
                m_SYSGEN = m_EVLAVEL.CreateSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch e As Exception
                Return Nothing
            End Try
        End If
        If m_SYSGEN Is Nothing Then
            Return Nothing
        End If
        m_EVLAVEL.Close()
        m_COMPANY.Close()
        Return m_SYSGEN
    End Function

    ''' <summary>
    ''' Returns the Base64 HMAC-SHA512 of the UTF-32 bytes of StringToHash, keyed by the UTF-32
    ''' bytes of sPrefix followed by CK. The 64-byte hash always encodes to 88 characters, so a
    ''' stored value of any other length never matches.
    ''' </summary>
    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String, ByVal CK As String) As String
        ' Initialize the UTF32Encoding class.
        Dim ByteConverter As New UTF32Encoding()
        ' Create a byte array from source data.
        Dim KeyByte As Byte() = ByteConverter.GetBytes(sPrefix & CK)
        Dim SourceBytes As Byte() = ByteConverter.GetBytes(StringToHash)
        'Get a reference to the cryptographic service provider.
        Dim sha As New HMACSHA512(KeyByte)
        Return Convert.ToBase64String(sha.ComputeHash(SourceBytes))
    End Function

    ''' <summary>
    ''' Builds "DOMAIN-MACHINE", for example "CORP-PC1". If the domain cannot be read it falls back
    ''' to the machine name alone, and if that also fails it returns "unknown".
    ''' </summary>
    Private Shared Function CKName() As String
        Dim sCK As String = "unknown"
        Try
            sCK = System.Environment.UserDomainName.ToString & "-" & System.Environment.MachineName.ToString
        Catch
            Try
                sCK = System.Environment.MachineName.ToString
            Catch
            End Try
        End Try
        Return sCK
    End Function
#End Region


End Class
