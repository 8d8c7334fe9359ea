Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Runtime.CompilerServices
Imports KHOJWrap
Imports Newtonsoft.Json
Imports GALMERIX
Imports GalvoNix
Imports System.Xml
Imports System.Windows.Media

Partial Public Class Evlavel365Authentication
    Inherits Window

    Private msAzureMaster As String = String.Empty
    ''' <summary>
    ''' Starts as True, so any way of closing the window other than a completed ProcessTenant leaves
    ''' the dialog reported as cancelled. ProcessTenant is the only place that sets it to False,
    ''' just before it closes the window.
    ''' </summary>
    Private _Cancelled As Boolean = True
    Property Cancelled As Boolean
        Get
            Return _Cancelled
        End Get
        Set(value As Boolean)
            _Cancelled = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the e-mail text box when a credential or PIN request starts. After a Microsoft
    ''' sign-in it is overwritten with the account's mail address once ProcessTenant has run.
    ''' </summary>
    Private _EmailAddress As String = String.Empty
    Property EmailAddress As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the password box when a credential or PIN request starts. The Microsoft sign-in
    ''' path never writes it, so it keeps its previous value there.
    ''' </summary>
    Private _Password As String = String.Empty
    Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Receives the connection string from the tenant details in ProcessTenant. If it is still
    ''' empty after that parse, ProcessTenant treats the login as failed.
    ''' </summary>
    Private msConnectionString As String = String.Empty

    Property ConnectionString As String
        Get
            Return msConnectionString
        End Get
        Set(value As String)
            msConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Counts down the PIN retries left in this window. A rejected PIN decrements it only while it
    ''' is above 1. Starting from 3, the first failure reports 2 left, the second reports 1 left,
    ''' and the third falls through to the full-credential reset.
    ''' </summary>
    Private mnPinAttempts As Integer = 3
    ''' <summary>
    ''' Firewall endpoint for the active tenant: the tenant API URL followed by
    ''' "api/Account/AddFirewallRule". Both login paths set it after a successful logon.
    ''' AuthenticateIPAddress depends on it, together with the token in the next field.
    ''' </summary>
    Private Shared msActiveTenantFirewall As String
    Private Shared msActiveTenantFirewallLoggedOnAccessToken As String

    ''' <summary>
    ''' The events are Shared, so a handler attached once at class level receives messages from
    ''' every instance and from the Shared helpers. AuthenticationInfo carries context text such as
    ''' a raw server reply. AuthenticationError carries a label and an exception, which is Nothing
    ''' when the server answered but did not report success.
    ''' </summary>
    Public Shared Event AuthenticationInfo(sData As String)
    Public Shared Event AuthenticationError(sData As String, ex As Exception)

    ''' <summary>
    ''' Shared cache of the signed-in user's picture bytes. MicrosoftAuthenticationComplete copies
    ''' it from MicrosoftSigninHandler after a successful Microsoft sign-in.
    ''' </summary>
    Private Shared moUserPicture As Byte() = Nothing
    Public Shared ReadOnly Property UserPicture As Byte()
        Get
            ' Reads the bytes as text with the default encoding. If they contain the JSON error
            ' code ImageNotFound, the cache is cleared for good, so this call and every later one
            ' return Nothing. A decoding exception is ignored and the cached bytes are returned
            ' unchanged.
            Try
                If Not moUserPicture Is Nothing Then
                    Dim sPictureText As String = System.Text.Encoding.Default.GetString(moUserPicture)
                    If sPictureText.IndexOf("""code"":""ImageNotFound""") > -1 Then
                        moUserPicture = Nothing
                    End If
                End If
            Catch
            End Try
            Return moUserPicture
        End Get
    End Property

    Private Shared msDomainAndUser As String
    Private Shared msDomainAndUserXML As String

    ''' <summary>
    ''' Only the credential/PIN path sets this from the active tenant API URL. A Microsoft sign-in
    ''' leaves it at its earlier value.
    ''' </summary>
    Public Shared ReadOnly Property TestingTenantURL As String
        Get
            Return msTestingTenantURL
        End Get
    End Property

    Public Shared ReadOnly Property DomainAndUser() As String
        Get
            If String.IsNullOrEmpty(msDomainAndUser) Then
                msDomainAndUser = String.Empty
                Try
                    If Not String.IsNullOrEmpty(Environment.UserDomainName) Then
                        msDomainAndUser = msDomainAndUser & Environment.UserDomainName.Trim & "\"
                    End If
                Catch
                End Try
                Try
                    If Not String.IsNullOrEmpty(Environment.UserName) Then
                        msDomainAndUser = msDomainAndUser & Environment.UserName.Trim
                    End If
                Catch
                End Try

            End If
            Return msDomainAndUser
        End Get
    End Property

    Private Shared ReadOnly Property DomainAndUserXML() As String
        Get
            ' Points to the file KHFrameworkRoaming.xml in an "evlavel" folder under the user's
            ' roaming application data, creating the folder if needed. The path is worked out only
            ' once and then cached. Any exception is swallowed, so callers may receive whatever
            ' the field held at that moment.
            If String.IsNullOrEmpty(msDomainAndUserXML) Then
                Try
                    msDomainAndUserXML = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                    msDomainAndUserXML = System.IO.Path.Combine(msDomainAndUserXML, "evlavel")
                    If Not IO.Directory.Exists(msDomainAndUserXML) Then
                        IO.Directory.CreateDirectory(msDomainAndUserXML)
                    End If
                    msDomainAndUserXML = System.IO.Path.Combine(msDomainAndUserXML, "KHFrameworkRoaming.xml")
                Catch
                End Try

            End If
            Return msDomainAndUserXML
        End Get
    End Property

    ''' <summary>
    ''' Reads one named value from the RoamingProfile XML file and falls back to the application
    ''' registry key. A value found only in the registry, or the supplied default, is written into
    ''' the XML, so later reads come from the file. As a result, GetRoamingValue("RL", "*none*") on
    ''' a clean profile stores "*none*" as RL. Any exception returns an empty string rather than
    ''' sDefault.
    ''' </summary>
    Public Shared Function GetRoamingValue(sValue As String, sDefault As String) As String
        Dim oXML As XmlDocument = Nothing

        oXML = New XmlDocument

        Dim oRoamingElement As XmlElement = Nothing
        Dim oNodeValue As XmlElement = Nothing
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            Dim sFile As String = DomainAndUserXML
            ' A missing file is created at once with an empty RoamingProfile root, so the lookup
            ' below always has a parent element to search.
            If IO.File.Exists(sFile) Then
                oXML.Load(sFile)
                oRoamingElement = oXML.SelectSingleNode("RoamingProfile")
            Else
                oRoamingElement = oXML.CreateElement("RoamingProfile")
                oXML.AppendChild(oRoamingElement)
                oXML.Save(sFile)
            End If

            ' sValue serves both as a relative XPath for a direct child and, below, as a new
            ' element name, so it must be a plain XML name such as "RN".
            oNodeValue = oRoamingElement.SelectSingleNode(sValue)

            If Not oNodeValue Is Nothing Then
                Return oNodeValue.InnerText
            Else
                ' Registry fallback. Copying the result into the XML here is what migrates older
                ' registry-only values into the roaming file on first read.
                oRegistryKey = RegCode.GetAppRegistryKey
                Dim sContent As String = CStr(oRegistryKey.GetValue(sValue, sDefault))
                oNodeValue = oXML.CreateElement(sValue)
                oNodeValue.InnerText = sContent
                oRoamingElement.AppendChild(oNodeValue)
                oXML.Save(sFile)
                Return sContent
            End If
        Catch
        Finally
            If Not oNodeValue Is Nothing Then
                oNodeValue = Nothing
            End If
            If Not oRoamingElement Is Nothing Then
                oRoamingElement = Nothing
            End If
            If Not oXML Is Nothing Then
                oXML = Nothing
            End If
            If Not oRegistryKey Is Nothing Then
                Try
                    oRegistryKey.Dispose()
                Catch
                End Try
                oRegistryKey = Nothing
            End If
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates or replaces the named element in the roaming XML, saves the file, and then writes
    ''' the same value to the application registry key, so both stores agree. Because the registry
    ''' write comes after the XML save, a failing save also skips the registry update. All
    ''' exceptions are swallowed.
    ''' </summary>
    Public Shared Sub SetRoamingValue(sValue As String, sContent As String)
        Dim oXML As XmlDocument = Nothing

        oXML = New XmlDocument

        Dim oRoamingElement As XmlElement = Nothing
        Dim oNodeValue As XmlElement = Nothing
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            Dim sFile As String = DomainAndUserXML
            If IO.File.Exists(sFile) Then
                oXML.Load(sFile)
                oRoamingElement = oXML.SelectSingleNode("RoamingProfile")
            Else
                oRoamingElement = oXML.CreateElement("RoamingProfile")
                oXML.AppendChild(oRoamingElement)
                oXML.Save(sFile)
            End If

            oNodeValue = oRoamingElement.SelectSingleNode(sValue)
            If oNodeValue Is Nothing Then
                oNodeValue = oXML.CreateElement(sValue)
                oNodeValue.InnerText = sContent
                oRoamingElement.AppendChild(oNodeValue)

            Else
                oNodeValue.InnerText = sContent
            End If
            oXML.Save(sFile)

            oRegistryKey = RegCode.GetAppRegistryKey
            oRegistryKey.SetValue(sValue, sContent)
        Catch
        Finally
            If Not oNodeValue Is Nothing Then
                oNodeValue = Nothing
            End If
            If Not oRoamingElement Is Nothing Then
                oRoamingElement = Nothing
            End If
            If Not oXML Is Nothing Then
                oXML = Nothing
            End If
            If Not oRegistryKey Is Nothing Then
                Try
                    oRegistryKey.Dispose()
                Catch
                End Try
                oRegistryKey = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Removes the named value from the roaming XML and from the application registry key. The file
    ''' is saved even when the element was absent. Exceptions are swallowed, so a failed delete goes
    ''' unreported.
    ''' </summary>
    Public Shared Sub DeleteRoamingValue(sValue As String)
        Dim oXML As XmlDocument = Nothing

        oXML = New XmlDocument

        Dim oRoamingElement As XmlElement = Nothing
        Dim oNodeValue As XmlElement = Nothing
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            Dim sFile As String = DomainAndUserXML
            If IO.File.Exists(sFile) Then
                oXML.Load(sFile)
                oRoamingElement = oXML.SelectSingleNode("RoamingProfile")
            Else
                oRoamingElement = oXML.CreateElement("RoamingProfile")
                oXML.AppendChild(oRoamingElement)
                oXML.Save(sFile)
            End If

            oNodeValue = oRoamingElement.SelectSingleNode(sValue)
            If Not oNodeValue Is Nothing Then
                oRoamingElement.RemoveChild(oNodeValue)
            End If
            oXML.Save(sFile)

            oRegistryKey = RegCode.GetAppRegistryKey
            ' The marker default tells "value missing" apart from any stored string, so
            ' DeleteValue is called only when the name exists. The single-argument
            ' RegistryKey.DeleteValue throws for a missing name.
            Dim sRegistryValue As String = CStr(oRegistryKey.GetValue(sValue, "*NOTTHERE*"))
            If sRegistryValue <> "*NOTTHERE*" Then
                oRegistryKey.DeleteValue(sValue)
            End If

        Catch
        Finally
            If Not oNodeValue Is Nothing Then
                oNodeValue = Nothing
            End If
            If Not oRoamingElement Is Nothing Then
                oRoamingElement = Nothing
            End If
            If Not oXML Is Nothing Then
                oXML = Nothing
            End If
            If Not oRegistryKey Is Nothing Then
                Try
                    oRegistryKey.Dispose()
                Catch
                End Try
                oRegistryKey = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared copies of the last e-mail, password and PIN entered. The tick handler writes them
    ''' each time a credential or PIN request is built. The PIN copy is updated only when a PIN was
    ''' typed.
    ''' </summary>
    Private Shared msReAuthEmailAddress As String = String.Empty
    Private Shared msReAuthPassword As String = String.Empty
    Private Shared msReAuthPin As String = String.Empty

    ''' <summary>
    ''' One Shared token sits behind SharedAccessToken, AccessToken and EvlavelAccessToken. Setting
    ''' it through any instance changes it for all of them, and TestPC and GetFileRequestURL send it
    ''' as their bearer token.
    ''' </summary>
    Private Shared msSharedAccessToken As String = String.Empty

    Public Property SharedAccessToken As String
        Get
            Return msSharedAccessToken
        End Get
        Set(value As String)
            msSharedAccessToken = value
        End Set
    End Property

    Public Property AccessToken As String
        Get
            Return msSharedAccessToken
        End Get
        Set(value As String)
            msSharedAccessToken = value
        End Set
    End Property

    ''' <summary>
    ''' Shared tenant addresses taken from the active tenant entry, each ending with a slash. The
    ''' API address is the base for GetTenantDetails, TestPC and GetFileRequestURL. The web app
    ''' address is what GetFileRequestURL sends as BaseUrl.
    ''' </summary>
    Private Shared msActiveTenantApiURL As String = String.Empty
    Private Shared msActiveTenantAppURL As String = String.Empty
    Private Shared msTestingTenantURL As String = String.Empty

    Public Shared ReadOnly Property EvlavelAccessToken As String
        Get
            Return msSharedAccessToken
        End Get
    End Property


    ''' <summary>
    ''' Asks the active tenant to add a firewall rule for an IP address, using the endpoint and
    ''' token stored by the last successful logon. It returns True straight away in API mode or for
    ''' an empty address. Otherwise it is True only when the reply body contains "success" in any
    ''' letter case. Before any logon the firewall field is unset, so New Uri throws and the Catch
    ''' reports "No active tenant firewall URL".
    ''' </summary>
    Public Shared Function AuthenticateIPAddress(sIPAddress As String) As Boolean
        If KHData.UseAPI Then
            'using the website as the database interface
            'do nothing here, we have logged in
            Return True
        End If

        If String.IsNullOrEmpty(sIPAddress) Then Return True

        Dim oURL As Uri = Nothing
        Dim oWebRequest As HttpWebRequest = Nothing

        Dim oResponse As WebResponse = Nothing
        Dim oDataStream As IO.Stream = Nothing
        Dim oTextReader As IO.StreamReader = Nothing

        Dim sResponseFromServer As String = String.Empty
        Try

            'add firewall rule
            Dim sURL As String = msActiveTenantFirewall
            sIPAddress = """" & sIPAddress & """"

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sIPAddress)
            oURL = New Uri(sURL)
            oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
            oWebRequest.Method = "POST"
            oWebRequest.Headers.Add("Authorization", "Bearer " & msActiveTenantFirewallLoggedOnAccessToken)
            oWebRequest.ContentType = "application/json"
            oWebRequest.ContentLength = byteArray.Length
            oDataStream = oWebRequest.GetRequestStream()
            oDataStream.Write(byteArray, 0, byteArray.Length)
            oDataStream.Close()
            oDataStream.Dispose()

            oResponse = oWebRequest.GetResponse()
            oDataStream = oResponse.GetResponseStream()
            oTextReader = New IO.StreamReader(oDataStream)
            sResponseFromServer = oTextReader.ReadToEnd

        Catch ex As Exception
            ' Raises the target URL, or a note that none is set, as info before the error itself,
            ' so listeners can see which endpoint failed.
            If Not String.IsNullOrEmpty(msActiveTenantFirewall) Then
                RaiseEvent AuthenticationInfo(msActiveTenantFirewall)
            Else
                RaiseEvent AuthenticationInfo("No active tenant firewall URL")
            End If
            RaiseEvent AuthenticationError("AuthenticateIPAddress", ex)
            Return False
        Finally
            ' The Finally runs on both the normal path and the Return in the Catch, so the reader,
            ' stream and response are always released before the result is decided.
            If Not oTextReader Is Nothing Then
                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try
                oTextReader = Nothing
            End If
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    oResponse.Dispose()
                Catch
                End Try
                oResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                oWebRequest = Nothing
            End If
            If Not oURL Is Nothing Then
                oURL = Nothing
            End If
        End Try

        ' This is a substring test on the raw reply, not a JSON parse. Any body that contains
        ' "success" counts as success.
        If sResponseFromServer.IndexOf("success", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            Return True
        End If

        ' The server answered without reporting success, so the error event carries the reply text
        ' and no exception.
        RaiseEvent AuthenticationError(sResponseFromServer, Nothing)
        Return False
    End Function

    ''' <summary>
    ''' Chooses which login view to show from the roaming values. RM decides whether the remember
    ''' and trust options are valid for this Windows account. RN and RL prefill the e-mail and
    ''' password. RK set to "True" switches to PIN-only mode. RS matching this account's
    ''' trusted-device marker switches to the borderless trusted view. Nothing is read if the
    ''' application registry key cannot be opened.
    ''' </summary>
    Public Sub New(sAzureMaster As String)
        msAzureMaster = sAzureMaster

        InitializeComponent()
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            oRegistryKey = RegCode.GetAppRegistryKey
        Catch
        End Try
        Dim sPreviousDomainAndUser As String = String.Empty

        If Not oRegistryKey Is Nothing Then

            Dim sReturnedEncryptedData As String = String.Empty
            Try
                sReturnedEncryptedData = GetRoamingValue("RM", String.Empty)
            Catch
            End Try
            ' A stored RM first hides the two options and the PIN controls. They come back only if
            ' RM decrypts to this account's "_Yes" marker, directly or through one of the
            ' migrations below.
            If Not String.IsNullOrEmpty(sReturnedEncryptedData) Then
                cbRememberMe.Visibility = Visibility.Collapsed
                cbTrustMe.Visibility = Visibility.Collapsed
                lblPin.Visibility = Visibility.Collapsed
                tbPIN.Visibility = Visibility.Collapsed

                Try
                    ' "*none*" is what GetRoamingValue stores as a default when the tick handler
                    ' probes an absent RM. It is treated as this account's marker, so the options
                    ' stay visible.
                    If sReturnedEncryptedData = "*none*" Then
                        sReturnedEncryptedData = Encryption.Encrypt(DomainAndUser & "_" & "Yes")
                    End If

                    Dim sDecryptedData As String = Encryption.Decrypt(sReturnedEncryptedData)

                    If sDecryptedData = (DomainAndUser & "_" & "Yes") Then
                        cbRememberMe.Visibility = Visibility.Visible
                        cbTrustMe.Visibility = Visibility.Visible
                    ElseIf sDecryptedData = (Environment.MachineName & "_" & "Yes") Then
                        sDecryptedData = DomainAndUser & "_" & "Yes"
                        SetRoamingValue("RM", Encryption.Encrypt(sDecryptedData))
                        cbRememberMe.Visibility = Visibility.Visible
                        cbTrustMe.Visibility = Visibility.Visible
                    Else
                        ' When the roaming copy matches neither form, the registry value is tried
                        ' directly. A match there is written back to the roaming XML through
                        ' SetRoamingValue.
                        Try
                            sReturnedEncryptedData = CStr(oRegistryKey.GetValue("RM", String.Empty))
                            sDecryptedData = Encryption.Decrypt(sReturnedEncryptedData)
                        Catch
                        End Try
                        If sDecryptedData = (DomainAndUser & "_" & "Yes") Then
                            SetRoamingValue("RM", Encryption.Encrypt(sDecryptedData))
                            cbRememberMe.Visibility = Visibility.Visible
                            cbTrustMe.Visibility = Visibility.Visible
                        Else
                            If sDecryptedData = (Environment.MachineName & "_" & "Yes") Then
                                sDecryptedData = DomainAndUser & "_" & "Yes"
                                SetRoamingValue("RM", Encryption.Encrypt(sDecryptedData))
                                cbRememberMe.Visibility = Visibility.Visible
                                cbTrustMe.Visibility = Visibility.Visible
                            End If
                        End If
                    End If
                Catch
                End Try
            End If

            ' Visibility of the remember checkbox acts as the flag that remembered data belongs to
            ' this account. Only then are RN, RL and RK read.
            If cbRememberMe.Visibility = Visibility.Visible Then
                sReturnedEncryptedData = String.Empty
                Try
                    sReturnedEncryptedData = GetRoamingValue("RN", String.Empty)
                Catch
                End Try
                If Not String.IsNullOrEmpty(sReturnedEncryptedData) Then
                    Try
                        sReturnedEncryptedData = Encryption.Decrypt(sReturnedEncryptedData)
                    Catch
                    End Try
                    If sReturnedEncryptedData.IndexOf(DomainAndUser & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((DomainAndUser & "_").Length)
                    ElseIf sReturnedEncryptedData.IndexOf(Environment.MachineName & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((Environment.MachineName & "_").Length)
                        SetRoamingValue("RN", Encryption.Encrypt(DomainAndUser & "_" & sReturnedEncryptedData))
                    ElseIf sReturnedEncryptedData.IndexOf(sPreviousDomainAndUser & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((sPreviousDomainAndUser & "_").Length)
                        SetRoamingValue("RN", Encryption.Encrypt(DomainAndUser & "_" & sReturnedEncryptedData))
                    ElseIf sReturnedEncryptedData.IndexOf(Environment.MachineName & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((Environment.MachineName & "_").Length)
                        SetRoamingValue("RN", Encryption.Encrypt(DomainAndUser & "_" & sReturnedEncryptedData))
                    Else
                        sReturnedEncryptedData = String.Empty
                    End If
                    tbEmailAddress.Text = sReturnedEncryptedData
                End If

                sReturnedEncryptedData = String.Empty
                Try
                    sReturnedEncryptedData = GetRoamingValue("RL", String.Empty)
                Catch
                End Try
                If Not String.IsNullOrEmpty(sReturnedEncryptedData) Then
                    Try
                        sReturnedEncryptedData = Encryption.Decrypt(sReturnedEncryptedData)
                    Catch
                    End Try
                    ' RL is handled like RN. ProcessTenant saves RL with the machine-name prefix,
                    ' so on the next load the machine-name branch strips it and re-saves it under
                    ' DomainAndUser.
                    If sReturnedEncryptedData.IndexOf(DomainAndUser & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((DomainAndUser & "_").Length)
                    ElseIf sReturnedEncryptedData.IndexOf(Environment.MachineName & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((Environment.MachineName & "_").Length)
                        SetRoamingValue("RL", Encryption.Encrypt(DomainAndUser & "_" & sReturnedEncryptedData))
                    ElseIf sReturnedEncryptedData.IndexOf(sPreviousDomainAndUser & "_") = 0 Then
                        sReturnedEncryptedData = sReturnedEncryptedData.Substring((sPreviousDomainAndUser & "_").Length)
                        SetRoamingValue("RL", Encryption.Encrypt(DomainAndUser & "_" & sReturnedEncryptedData))
                    Else
                        sReturnedEncryptedData = String.Empty
                    End If
                    tbPassword.Password = sReturnedEncryptedData
                End If


                sReturnedEncryptedData = String.Empty
                Try
                    sReturnedEncryptedData = GetRoamingValue("RK", String.Empty)
                Catch
                End Try
                ' RK "True" means a PIN was registered for this device. The e-mail and password
                ' fields and both credential buttons are hidden, and only the PIN box and PIN
                ' button remain. The e-mail box, though hidden, still holds the RN address, and
                ' the tick handler sends that with the PIN.
                If sReturnedEncryptedData = "True" Then
                    lblEmailAddress.Visibility = Visibility.Collapsed
                    tbEmailAddress.Visibility = Visibility.Collapsed
                    tbForgotCredentials.Visibility = Visibility.Collapsed
                    tbForgotPin.Visibility = Visibility.Visible
                    lblPassword.Visibility = Visibility.Collapsed
                    tbPassword.Visibility = Visibility.Collapsed
                    lblPin.Visibility = Visibility.Visible
                    tbPIN.Visibility = Visibility.Visible
                    cbRememberMe.Visibility = Visibility.Collapsed
                    cbTrustMe.Visibility = Visibility.Collapsed
                    tbPIN.ToolTip = ResCode.GetResourceString("EnterPin")
                    btnAuthenticateWithPIN.Visibility = Visibility.Visible
                    btnAuthenticateWithEvlavel.Visibility = Visibility.Collapsed
                    btnAuthenticateWithMicrosoft.Visibility = Visibility.Collapsed

                    'check if this a trusted device
                    Dim sPinForTrustedDevice As String = String.Empty
                    ' A trusted device is recognised when RS equals the encrypted DomainAndUser
                    ' followed by the fixed trusted-device PIN string. The equality test relies on
                    ' encrypting the same text always giving the same result. A machine-name form
                    ' of the marker is migrated to the account form first.
                    Try
                        sPinForTrustedDevice = Encryption.Encrypt(DomainAndUser & "12345678KHTrustedDevice")
                        Dim sReturnedLoginToken As String = GetRoamingValue("RS", String.Empty)
                        If sReturnedLoginToken <> sPinForTrustedDevice Then
                            If sReturnedLoginToken = Encryption.Encrypt(Environment.MachineName & "12345678KHTrustedDevice") Then
                                sReturnedLoginToken = sPinForTrustedDevice
                                SetRoamingValue("RS", sPinForTrustedDevice)
                            Else
                                sPinForTrustedDevice = Encryption.Encrypt(sPreviousDomainAndUser & "12345678KHTrustedDevice")
                                If sReturnedLoginToken = sPinForTrustedDevice Then
                                    sPinForTrustedDevice = Encryption.Encrypt(DomainAndUser & "12345678KHTrustedDevice")
                                    sReturnedLoginToken = sPinForTrustedDevice
                                    SetRoamingValue("RS", sPinForTrustedDevice)
                                End If
                            End If
                        End If
                        ' Trusted view: the fixed string is put into the hidden PIN box, almost
                        ' every control is collapsed, and the window becomes borderless and
                        ' fixed-size with only the trusted banner showing. The Activated handler
                        ' later sees that PIN value and starts authentication without any user
                        ' input.
                        If sReturnedLoginToken = sPinForTrustedDevice Then
                            gEvlavel365Login.Visibility = Visibility.Collapsed
                            tbPIN.Password = "12345678KHTrustedDevice"
                            tbPIN.Visibility = Windows.Visibility.Collapsed
                            btnAuthenticateWithPIN.Visibility = Windows.Visibility.Collapsed
                            btnCancel.Visibility = Windows.Visibility.Collapsed
                            btnCancel2.Visibility = Windows.Visibility.Collapsed
                            btnForgotPin.Visibility = Windows.Visibility.Collapsed
                            lblPin.Visibility = Windows.Visibility.Collapsed
                            gPage.MinHeight = 0
                            imgKH365.Margin = New Thickness(20)
                            ResizeMode = ResizeMode.NoResize
                            WindowStyle = WindowStyle.None
                            bdrTrusted.Visibility = Visibility.Visible
                            gOptions.Visibility = Visibility.Collapsed
                        End If
                    Catch
                    End Try
                Else
                    ' Without a registered PIN, the PIN box tooltip asks the user to set one
                    ' instead of entering one.
                    tbPIN.ToolTip = ResCode.GetResourceString("SetPin")
                End If

            End If
            ' The key only gates the reads above. All values go through the roaming helpers, which
            ' open their own key.
            Try
                oRegistryKey.Dispose()
            Catch
            End Try
            oRegistryKey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Full failure: clears the tenant API and token already published to KHData, shows the failure
    ''' message, and re-enables the login buttons. Validation errors and messages already shown use
    ''' the other overload with False, which leaves KHData untouched.
    ''' </summary>
    Private Sub AzureAuthenticationFailed()
        KHData.TenantAPI = String.Empty
        KHData.TenantAccessToken = String.Empty
        AzureAuthenticationFailed(True)
    End Sub

    Private Sub AzureAuthenticationFailed(bShowMessage As Boolean)
        If bShowMessage Then
            MessageBox.Show(ResCode.GetResourceString("AzureAuthenticationFailure"), ResCode.GetResourceString("CannotProceed"), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        ' Undoes the disabling done by AuthenticateEmailAddress, so the user can try again after
        ' any failure.
        Try
            btnAuthenticateWithEvlavel.IsEnabled = True
            btnAuthenticateWithPIN.IsEnabled = True
            btnAuthenticateWithMicrosoft.IsEnabled = True
        Catch
        End Try
    End Sub

    'Used for delaying the processing until the screen has been repainted and/or resized
    Private WithEvents mdtAuthenticateEmailAddress As DispatcherTimer

    ''' <summary>
    ''' Runs once per click. It stops and drops the timer first, which is why the Tag is read
    ''' through sender afterwards. The Microsoft button starts an asynchronous sign-in. Every other
    ''' button runs the credential or PIN flow synchronously on the UI thread: AuthToken, an
    ''' optional OTP step on 202 Accepted, the logon reply, the tenant URLs, the tenant details, and
    ''' finally ProcessTenant.
    ''' </summary>
    Private Sub mdtAuthenticateEmailAddress_Tick(sender As Object, e As EventArgs) Handles mdtAuthenticateEmailAddress.Tick
        If Not mdtAuthenticateEmailAddress Is Nothing Then
            Try
                mdtAuthenticateEmailAddress.Stop()
            Catch
            End Try
            mdtAuthenticateEmailAddress = Nothing
        End If
        BusyOrNot.SetBusy()
        ' DoAuthenticateEmailAddress stores the clicked button in the Tag. Only the Microsoft
        ' button is singled out here, so the PIN and credential buttons take the same path.
        If Not sender Is Nothing AndAlso TypeOf (sender) Is DispatcherTimer AndAlso (TryCast(sender, DispatcherTimer)).Tag IsNot Nothing AndAlso (TryCast(sender, DispatcherTimer)).Tag Is btnAuthenticateWithMicrosoft Then
            moLoginTask = MicrosoftSigninHandler.SigninAsync(msAzureMaster)
            moLoginTaskAwaiter = moLoginTask.GetAwaiter
            ' TaskAwaiter.OnCompleted resumes on the captured synchronization context, so
            ' MicrosoftAuthenticationComplete runs on the UI thread and can touch the controls.
            ' The awaiter and task are kept in fields until then.
            moLoginTaskAwaiter.OnCompleted(AddressOf MicrosoftAuthenticationComplete)
            Return
        End If
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            oRegistryKey = RegCode.GetAppRegistryKey
        Catch
        End Try

        If Not oRegistryKey Is Nothing Then
            ' Without remember-me, the remembered e-mail, password and RM marker are removed. Each
            ' probe uses the "*none*" default. For a value that is absent, GetRoamingValue writes
            ' "*none*" into the XML, and the next constructor treats that as a valid RM.
            If Not cbRememberMe.IsChecked Then
                'check to see if we were ever in "rememberme" mode
                Try
                    If GetRoamingValue("RL", "*none*") <> "*none*" Then
                        DeleteRoamingValue("RL")
                    End If
                Catch
                End Try
                Try
                    If GetRoamingValue("RM", "*none*") <> "*none*" Then
                        DeleteRoamingValue("RM")
                    End If
                Catch
                End Try
                Try
                    If GetRoamingValue("RN", "*none*") <> "*none*" Then
                        DeleteRoamingValue("RN")
                    End If
                Catch
                End Try
            End If
            Try
                oRegistryKey.Dispose()
            Catch
            End Try
            oRegistryKey = Nothing
        End If

        ' This setting is process-wide, so it affects every later HttpWebRequest in the
        ' application, not just these login calls.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13

        EmailAddress = tbEmailAddress.Text
        msReAuthEmailAddress = EmailAddress
        Password = tbPassword.Password
        msReAuthPassword = Password
        'First try to obtain the login string for the user
        Dim oURL As Uri
        Dim oWebRequest As HttpWebRequest

        ' First call of the flow. The reply is either the logon result itself or, with status 202
        ' Accepted, a token that starts the one-time-code step.
        Dim sURL As String = msAzureMaster & "api/Account/AuthToken"
        oURL = Nothing
        Try
            oURL = New Uri(sURL)
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/AuthToken", ex)
            AzureAuthenticationFailed()
            Return
        End Try

        oWebRequest = Nothing
        Try
            oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/AuthToken - creating request", ex)
        End Try
        If oWebRequest Is Nothing Then
            RaiseEvent AuthenticationError("api/Account/AuthToken - no request", Nothing)
            AzureAuthenticationFailed()
            Return
        End If

        Try
            oWebRequest.Method = "POST"
            oWebRequest.ContentType = "application/json"
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/AuthToken - Post", ex)
            Try
                oWebRequest = Nothing
            Catch
            End Try
            AzureAuthenticationFailed()
            Return
        End Try

        ' Both payloads are built, and the visibility of the e-mail box picks one. When it is
        ' visible, the e-mail, password and device description are sent. In PIN or trusted mode,
        ' the RN address, the device id and the PIN are sent.
        Dim oAzureLogin As New AzureLogin
        oAzureLogin.Username = EmailAddress
        oAzureLogin.Password = Password
        ' The machine name is embedded, for example "KHFramework-(Evlavel)-PC01" on a machine
        ' named PC01.
        oAzureLogin.DeviceInfo = String.Format("KHFramework-(Evlavel)-{0}", Environment.MachineName)

        Dim sPin As String = String.Empty
        If String.IsNullOrEmpty(tbPIN.Password) Then
            sPin = String.Empty
        Else
            sPin = tbPIN.Password
            msReAuthPin = sPin
        End If
        Dim oAzurePINAuthentication As New AzurePINAuthentication
        oAzurePINAuthentication.Username = EmailAddress
        oAzurePINAuthentication.DeviceId = RegCode.AzureDeviceID
        oAzurePINAuthentication.Pin = sPin
        Dim sData As String = String.Empty
        If tbEmailAddress.Visibility = Windows.Visibility.Visible Then
            sData = JsonConvert.SerializeObject(oAzureLogin)
        Else
            sData = JsonConvert.SerializeObject(oAzurePINAuthentication)
        End If

        ' ContentLength must match the UTF-8 byte count exactly, not the character count, because
        ' non-ASCII characters take more than one byte.
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)
        oWebRequest.ContentLength = byteArray.Length
        Dim oDataStream As System.IO.Stream = Nothing
        Try
            oDataStream = oWebRequest.GetRequestStream()
            oDataStream.Write(byteArray, 0, byteArray.Length)
        Catch ex As Exception
            ' The connectivity probe runs only on failure. The internet-down message, which also
            ' raises the catastrophic-failure event, appears only when both probe targets are
            ' unreachable.
            If IsInternetDown() Then
                If Not oDataStream Is Nothing Then
                    Try
                        oDataStream.Close()
                    Catch
                    End Try
                    Try
                        oDataStream.Dispose()
                    Catch
                    End Try
                    oDataStream = Nothing
                    oWebRequest = Nothing
                End If
                ShowInternetDownMessage()
            End If
            RaiseEvent AuthenticationError("api/Account/AuthToken - getrequeststream", ex)

            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
                oWebRequest = Nothing
            End If
            AzureAuthenticationFailed()
            Return
        End Try

        ' The request stream is closed once the body is written and before the response is
        ' requested.
        If Not oDataStream Is Nothing Then
            Try
                oDataStream.Close()
            Catch
            End Try
            Try
                oDataStream.Dispose()
            Catch
            End Try
        End If

        Dim oResponse As HttpWebResponse = Nothing
        ' Defaults to Unauthorized and is overwritten only when a response object arrives, so it
        ' never reads as Accepted unless the server actually sent 202.
        Dim nStatusCode As HttpStatusCode = HttpStatusCode.Unauthorized

        ' GetResponse throws a WebException for error statuses, so a rejected PIN or password ends
        ' up in this Catch, not in a status check.
        Try
            oResponse = TryCast(oWebRequest.GetResponse(), HttpWebResponse)
        Catch ex As Exception
            If IsInternetDown() Then
                If Not oResponse Is Nothing Then
                    Try
                        oResponse.Close()
                    Catch
                    End Try
                    Try
                        oResponse.Dispose()
                    Catch
                    End Try
                    oWebRequest = Nothing
                End If
                ShowInternetDownMessage()
            End If
            RaiseEvent AuthenticationError("api/Account/AuthToken - getresponse", ex)
            ' A collapsed e-mail label means PIN mode or trusted mode. A visible PIN box is a PIN
            ' the user typed, which uses the retry count. A hidden one is the trusted-device
            ' login, which offers to forget the trusted status, then closes the window either way
            ' with Cancelled still True.
            If lblEmailAddress.Visibility = Windows.Visibility.Collapsed Then
                'must be wrong pin
                If tbPIN.Visibility = Windows.Visibility.Visible Then
                    If mnPinAttempts > 1 Then
                        mnPinAttempts -= 1
                        MessageBox.Show(ResCode.GetResourceString("InvalidPin", mnPinAttempts.ToString), ResCode.GetResourceString("CannotProceed"), MessageBoxButton.OK, MessageBoxImage.Error)
                        Try
                            btnAuthenticateWithEvlavel.IsEnabled = True
                            btnAuthenticateWithPIN.IsEnabled = True
                            btnAuthenticateWithMicrosoft.IsEnabled = True
                        Catch
                        End Try
                        Return
                    End If
                Else
                    mnPinAttempts = 0
                    ' Answering Yes writes RK "False", so the next window opens in credential
                    ' mode. Answering No keeps every roaming value and only closes.
                    If MessageBox.Show("We were unable to authenticate your trusted device" & vbNewLine & vbNewLine & "Please check your network and internet connections and try again" & vbNewLine & vbNewLine & "If this issue persists, you can ask us to ""forget"" this device's Trusted Device status. If you do this, you will have to log in with full credentials the next time you try to log in" & vbNewLine & vbNewLine & "Do you wish to Forget your Trusted Device status?", "Authentication failed", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        oWebRequest = Nothing
                        Try
                            oRegistryKey = RegCode.GetAppRegistryKey
                        Catch
                        End Try
                        If Not oRegistryKey Is Nothing Then
                            SetRoamingValue("RK", "False")
                            Try
                                oRegistryKey.Dispose()
                            Catch
                            End Try
                            oRegistryKey = Nothing
                        End If
                        AzureAuthenticationFailed()
                        GetWindow(Me).Close()
                        Return
                    End If
                    oWebRequest = Nothing
                    AzureAuthenticationFailed()
                    GetWindow(Me).Close()
                    Return
                End If
                ' Reached on the third rejected PIN. The remembered e-mail and password are
                ' cleared from the boxes before the credential view is restored.
                tbEmailAddress.Text = String.Empty
                tbPassword.Password = String.Empty
            End If
            ' Every other rejection ends here. It restores the full credential view and writes RK
            ' "False", so the next start does not offer the PIN screen again.
            lblEmailAddress.Visibility = Windows.Visibility.Visible
            tbEmailAddress.Visibility = Windows.Visibility.Visible
            tbForgotCredentials.Visibility = Windows.Visibility.Visible
            tbForgotPin.Visibility = Windows.Visibility.Collapsed
            lblPassword.Visibility = Windows.Visibility.Visible
            tbPassword.Visibility = Windows.Visibility.Visible
            tbPIN.Password = String.Empty
            tbPIN.ToolTip = ResCode.GetResourceString("SetPin")
            btnAuthenticateWithPIN.Visibility = Windows.Visibility.Collapsed
            btnAuthenticateWithEvlavel.Visibility = Windows.Visibility.Visible
            btnAuthenticateWithMicrosoft.Visibility = Windows.Visibility.Visible
            Try
                oRegistryKey = RegCode.GetAppRegistryKey
            Catch
            End Try
            If Not oRegistryKey Is Nothing Then
                SetRoamingValue("RK", "False")
                Try
                    oRegistryKey.Dispose()
                Catch
                End Try
                oRegistryKey = Nothing
            End If
            oWebRequest = Nothing
            AzureAuthenticationFailed()
            Return
        End Try

        If Not oResponse Is Nothing Then
            nStatusCode = oResponse.StatusCode
        End If

        Try
            oDataStream = oResponse.GetResponseStream
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/AuthToken - getresponsestream", ex)
            Try
                oResponse.Close()
            Catch
            End Try
            Try
                oResponse.Dispose()
            Catch
            End Try
            oResponse = Nothing
            oWebRequest = Nothing
            AzureAuthenticationFailed()

            Return
        End Try

        If oDataStream Is Nothing Then
            Try
                oResponse.Close()
            Catch
            End Try
            Try
                oResponse.Dispose()
            Catch
            End Try
            oResponse = Nothing
            oWebRequest = Nothing
            AzureAuthenticationFailed()

            Return
        End If

        Dim oTextReader As IO.StreamReader = Nothing
        Try
            oTextReader = New IO.StreamReader(oDataStream)
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/AuthToken - getresponsestream reader", ex)
            Try
                oDataStream.Close()
            Catch
            End Try
            Try
                oDataStream.Dispose()
            Catch
            End Try
            Try
                oResponse.Close()
            Catch
            End Try
            Try
                oResponse.Dispose()
            Catch
            End Try
            oResponse = Nothing
            oWebRequest = Nothing
            AzureAuthenticationFailed()

            Return
        End Try

        Dim sResponseFromServer As String = String.Empty
        Try
            sResponseFromServer = oTextReader.ReadToEnd
        Catch
        End Try

        ' The reader, stream and response are all released before the status is examined, so the
        ' OTP request below opens a fresh connection without the first one still held.
        Try
            oTextReader.Close()
        Catch
        End Try
        Try
            oTextReader.Dispose()
        Catch
        End Try
        oTextReader = Nothing
        Try
            oDataStream.Close()
        Catch
        End Try
        Try
            oDataStream.Dispose()
        Catch
        End Try
        oDataStream = Nothing

        Try
            oResponse.Close()
        Catch
        End Try
        Try
            oResponse.Dispose()
        Catch
        End Try
        oResponse = Nothing
        oWebRequest = Nothing

        ' 202 Accepted means a second factor is required. The reply carries an OTPAccessToken, and
        ' its result object is posted back to request the code. The returned PhoneNo goes to the
        ' Evlavel365OTP dialog, and that dialog's ResponseString replaces the reply parsed below.
        ' Any other status parses the first reply directly as the logon result.
        If nStatusCode = HttpStatusCode.Accepted Then
            Dim oAzureLogonDTOResponse As AzureLogonDTOResponse = Nothing
            Try
                oAzureLogonDTOResponse = JsonConvert.DeserializeObject(Of AzureLogonDTOResponse)(sResponseFromServer)
            Catch
            End Try

            If oAzureLogonDTOResponse IsNot Nothing Then
                If String.IsNullOrEmpty(oAzureLogonDTOResponse.result.OTPAccessToken) Then
                    AzureAuthenticationFailed()
                    AzureAuthentication.RaiseCatastrophicFailure()
                    Return
                End If
                ' The username in the posted object is replaced with the text box value before it
                ' is serialised and sent.
                oAzureLogonDTOResponse.result.Username = tbEmailAddress.Text

                sURL = msAzureMaster & "api/Account/AuthRequestOTPForKEYHM"
                oURL = Nothing

                Try
                    oURL = New Uri(sURL)
                Catch ex As Exception
                    AzureAuthenticationFailed()
                    Return
                End Try

                oWebRequest = Nothing
                Try
                    oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
                Catch ex As Exception
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM", ex)
                End Try
                If oWebRequest Is Nothing Then
                    AzureAuthenticationFailed()
                    Return
                End If

                Try
                    oWebRequest.Method = "POST"
                    oWebRequest.ContentType = "application/json"
                Catch ex As Exception
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM - Post", ex)
                    Try
                        oWebRequest = Nothing
                    Catch
                    End Try
                    AzureAuthenticationFailed()

                    Return
                End Try

                sData = JsonConvert.SerializeObject(oAzureLogonDTOResponse.result)

                byteArray = System.Text.Encoding.UTF8.GetBytes(sData)
                oWebRequest.ContentLength = byteArray.Length
                oDataStream = Nothing
                Try
                    oDataStream = oWebRequest.GetRequestStream()
                    oDataStream.Write(byteArray, 0, byteArray.Length)
                Catch ex As Exception
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM - GetRequestStream", ex)

                    If Not oDataStream Is Nothing Then
                        Try
                            oDataStream.Close()
                        Catch
                        End Try
                        Try
                            oDataStream.Dispose()
                        Catch
                        End Try
                        oDataStream = Nothing
                        oWebRequest = Nothing
                    End If
                    AzureAuthenticationFailed()

                    Return
                End Try

                If Not oDataStream Is Nothing Then
                    Try
                        oDataStream.Close()
                    Catch
                    End Try
                    Try
                        oDataStream.Dispose()
                    Catch
                    End Try
                End If
                ' A failure here, including an error status, is reported and fails the login
                ' without the connectivity probe that the first request uses.
                Try
                    oResponse = TryCast(oWebRequest.GetResponse(), HttpWebResponse)
                Catch ex As Exception
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM - GetResponse", ex)
                    oWebRequest = Nothing

                    AzureAuthenticationFailed()
                    Return
                End Try
                If Not oResponse Is Nothing Then
                    nStatusCode = oResponse.StatusCode
                End If


                Try
                    oDataStream = oResponse.GetResponseStream
                Catch ex As Exception
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM - GetResponseStream", ex)
                    Try
                        oResponse.Close()
                    Catch
                    End Try
                    Try
                        oResponse.Dispose()
                    Catch
                    End Try
                    oResponse = Nothing
                    oWebRequest = Nothing
                    AzureAuthenticationFailed()

                    Return
                End Try

                If oDataStream Is Nothing Then
                    Try
                        oResponse.Close()
                    Catch
                    End Try
                    Try
                        oResponse.Dispose()
                    Catch
                    End Try
                    oResponse = Nothing
                    oWebRequest = Nothing
                    AzureAuthenticationFailed()

                    Return
                End If

                Try
                    oTextReader = New IO.StreamReader(oDataStream)
                Catch ex As Exception
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM - Get Reader for GetResponseStream", ex)
                    Try
                        oDataStream.Close()
                    Catch
                    End Try
                    Try
                        oDataStream.Dispose()
                    Catch
                    End Try
                    Try
                        oResponse.Close()
                    Catch
                    End Try
                    Try
                        oResponse.Dispose()
                    Catch
                    End Try
                    oResponse = Nothing
                    oWebRequest = Nothing
                    AzureAuthenticationFailed()
                    Return
                End Try

                sResponseFromServer = String.Empty
                Try
                    sResponseFromServer = oTextReader.ReadToEnd
                Catch
                End Try

                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try
                oTextReader = Nothing
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing

                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    oResponse.Dispose()
                Catch
                End Try
                oResponse = Nothing
                oWebRequest = Nothing

                ' The reply must deserialise with a non-null result, because its PhoneNo is passed
                ' to the OTP dialog. Otherwise the login fails and the catastrophic-failure event
                ' is raised.
                Dim oAzureLogonDTOSentResponse As AzureLogonDTOSentResponse = Nothing
                Try
                    oAzureLogonDTOSentResponse = JsonConvert.DeserializeObject(Of AzureLogonDTOSentResponse)(sResponseFromServer)
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(sResponseFromServer) Then
                        RaiseEvent AuthenticationInfo("api/Account/AuthRequestOTPForKEYHM - deserialising " & sResponseFromServer)
                    End If
                    RaiseEvent AuthenticationError("api/Account/AuthRequestOTPForKEYHM - deserialising ", ex)
                End Try
                If oAzureLogonDTOSentResponse Is Nothing Then
                    AzureAuthenticationFailed()
                    AzureAuthentication.RaiseCatastrophicFailure()
                    Return
                End If
                If oAzureLogonDTOSentResponse.result Is Nothing Then
                    AzureAuthenticationFailed()
                    AzureAuthentication.RaiseCatastrophicFailure()
                    Return
                End If
                Dim oEvlavel365OTP As Evlavel365OTP = Nothing
                Try
                    oEvlavel365OTP = New Evlavel365OTP(msAzureMaster, oAzureLogonDTOResponse.result.OTPAccessToken, oAzureLogonDTOResponse.result.Username, oAzureLogonDTOSentResponse.result.PhoneNo)
                Catch ex As Exception
                    RaiseEvent AuthenticationError("Showing OTP", ex)
                End Try

                ' The dialog is modal and owned by this window. Cancelling it fails the login with
                ' the standard message.
                oEvlavel365OTP.Owner = GetWindow(Me)
                oEvlavel365OTP.ShowDialog()
                If oEvlavel365OTP.Cancelled Then
                    AzureAuthenticationFailed()
                    Return
                End If
                sResponseFromServer = oEvlavel365OTP.ResponseString
                'ok now process otp token
                oEvlavel365OTP = Nothing

            Else
                AzureAuthenticationFailed()
                AzureAuthentication.RaiseCatastrophicFailure()
                Return
            End If

        End If


        ' An empty reply, whether from the server or the OTP dialog, triggers the connectivity
        ' probe before failing.
        If String.IsNullOrEmpty(sResponseFromServer) Then
            If IsInternetDown() Then
                ShowInternetDownMessage()
            End If
            AzureAuthenticationFailed()
            Return
        End If

        Dim oAzureLogonResponse As AzureLogonResponse = Nothing
        Try
            oAzureLogonResponse = JsonConvert.DeserializeObject(Of AzureLogonResponse)(sResponseFromServer)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(sResponseFromServer) Then
                RaiseEvent AuthenticationInfo("Deserialising Logon Response " & sResponseFromServer)
            End If
            RaiseEvent AuthenticationError("Deserialising Logon Response", ex)
        End Try
        If oAzureLogonResponse Is Nothing Then
            If IsInternetDown() Then
                ShowInternetDownMessage()
            End If
            AzureAuthenticationFailed()
            Return
        End If


        ' The token is stored in the Shared field through AccessToken, so EvlavelAccessToken and
        ' every instance see it from here on, even if a later step fails.
        Dim sLoggedOnAccessToken As String = oAzureLogonResponse.result.AccessToken
        'get users and tenants
        AccessToken = sLoggedOnAccessToken
        ' GetActiveTenantURL returns either a slash-terminated URL, an empty string, or text
        ' starting with "Error: " that carries the server status. Only the error form is shown to
        ' the user here.
        msActiveTenantApiURL = GetActiveTenantURL(sLoggedOnAccessToken)

        Try
            If Not String.IsNullOrEmpty(msActiveTenantApiURL) AndAlso msActiveTenantApiURL.IndexOf("Error: ") = 0 Then
                MsgBox("Log in with Microsoft credentials was not successful or not completed" & vbNewLine & vbNewLine & msActiveTenantApiURL, MsgBoxStyle.Information, "You haven't logged in")
                AzureAuthenticationFailed(False)
                Return
            End If
        Catch
        End Try
        msActiveTenantAppURL = GetActiveTenantWebAppURL(sLoggedOnAccessToken)

        Dim sActiveTenantURL As String = msActiveTenantApiURL
        ' An empty tenant URL only triggers the probe and message here. GetTenantDetails then
        ' fails to build its address and returns empty, which ends the login at the next check.
        If String.IsNullOrEmpty(sActiveTenantURL) AndAlso IsInternetDown() Then
            ShowInternetDownMessage()
        End If

        msTestingTenantURL = sActiveTenantURL

        msActiveTenantFirewall = sActiveTenantURL
        msActiveTenantFirewall = msActiveTenantFirewall & "api/Account/AddFirewallRule"
        ' These values are what AuthenticateIPAddress uses later. They are set before the tenant
        ' details are fetched, so they hold even if that fetch fails.
        msActiveTenantFirewallLoggedOnAccessToken = sLoggedOnAccessToken

        'get connection string
        sResponseFromServer = String.Empty

        Try
            sResponseFromServer = GetTenantDetails(sActiveTenantURL, sLoggedOnAccessToken)
        Catch ex As Exception
            AzureAuthenticationFailed()
            Return
        End Try

        If String.IsNullOrEmpty(sResponseFromServer) Then
            If IsInternetDown() Then
                ShowInternetDownMessage()
            End If
            AzureAuthenticationFailed()

            Return
        End If

        'now start processing 

        KHData.TenantAPI = msActiveTenantApiURL
        ' Published before ProcessTenant runs. If ProcessTenant finds no connection string, the
        ' clearing overload of AzureAuthenticationFailed wipes them again.
        KHData.TenantAccessToken = sLoggedOnAccessToken

        ' Chooses the PIN to register. With remember-me and no typed PIN, the PIN dialog asks for
        ' one, and cancelling it leaves none. With trust-me, the fixed trusted-device string is
        ' used. With neither, the PIN is empty, and ProcessTenant writes RK "False".
        If cbRememberMe.IsChecked Then
            If String.IsNullOrEmpty(sPin) Then
                Dim oEvlavel365PIN As New Evlavel365PIN(GetWindow(Me))
                oEvlavel365PIN.ShowDialog()
                If Not oEvlavel365PIN.Cancelled Then
                    sPin = oEvlavel365PIN.PIN
                Else
                    sPin = String.Empty
                    MsgBox("You didn't enter a PIN code for future logins. The next time you log in you will have to Authenticate yourself with full Credentials." & vbNewLine & vbNewLine &
"To avoid having to do this, check ""Remember Me"" and create a PIN the next time you Log In", MsgBoxStyle.Information, "No PIN set")
                End If
            End If
        Else
            If cbTrustMe.IsChecked Then
                sPin = "12345678KHTrustedDevice"
            End If
        End If
        ProcessTenant(sResponseFromServer, oAzureLogonResponse.result.AccessToken, tbEmailAddress.Text, tbPassword.Password, sPin)

    End Sub

    ''' <summary>
    ''' Sends a GET to the tenant's "api/Account/GetTenantDetails" with the bearer token and returns
    ''' the raw body. Any failure returns an empty string after raising AuthenticationError. The
    ''' Finally runs even on the early Returns, so every stream and response is released. A tenant
    ''' URL without a trailing slash would join without a separator.
    ''' </summary>
    Private Function GetTenantDetails(sActiveTenantURL As String, sAccessToken As String) As String
        Dim sURL As String = sActiveTenantURL
        Dim oURL As Uri = Nothing

        Dim sResponseFromServer As String = String.Empty

        Dim oWebRequest As HttpWebRequest = Nothing

        Dim oResponse As WebResponse = Nothing

        Dim oDataStream As IO.Stream = Nothing
        Dim oTextReader As IO.StreamReader = Nothing

        sURL = sURL & "api/Account/GetTenantDetails"
        Try
            Try
                oURL = New Uri(sURL)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails", ex)
                Return String.Empty
            End Try

            Try
                oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails Create Request", ex)

            End Try
            If oWebRequest Is Nothing Then Return String.Empty

            Try
                oWebRequest.Method = "GET"
                oWebRequest.Headers.Add("Authorization", "Bearer " & sAccessToken)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails GET", ex)
                Return String.Empty
            End Try

            Try
                oResponse = oWebRequest.GetResponse()
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails GetResponse", ex)
                Return String.Empty
            End Try

            Try
                oDataStream = oResponse.GetResponseStream()
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails GetResponse Stream", ex)
                Return String.Empty
            End Try
            If oDataStream Is Nothing Then
                Return String.Empty
            End If

            Try
                oTextReader = New IO.StreamReader(oDataStream)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails GetResponse Reader", ex)
                Return String.Empty
            End Try

            Try
                sResponseFromServer = oTextReader.ReadToEnd
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantDetails GetResponse read from reader", ex)
                Return String.Empty
            End Try
            Return sResponseFromServer
        Catch
            Return String.Empty
        Finally
            If Not oTextReader Is Nothing Then
                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try

                oTextReader = Nothing
            End If
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    oResponse.Dispose()
                Catch
                End Try
                oResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                Try
                    oWebRequest = Nothing
                Catch
                End Try
            End If
            If Not oURL Is Nothing Then
                oURL = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fetches the tenant list from the master service and returns the active tenant's API address,
    ''' ending with a slash. If several entries are active, the last one in the list wins. An HTTP
    ''' error status returns "Error: code - text" for display. Other failures return an empty
    ''' string.
    ''' </summary>
    Private Function GetActiveTenantURL(sAccessToken As String) As String
        Dim sURL As String = String.Empty
        Dim oURL As Uri = Nothing
        Dim oWebRequest As HttpWebRequest = Nothing
        Dim oResponse As WebResponse = Nothing

        Dim oDataStream As IO.Stream = Nothing
        Dim oTextReader As IO.StreamReader = Nothing

        Try
            Dim sResponseFromServer As String = String.Empty
            sURL = msAzureMaster & "api/Account/GetTenantAppDetails"

            Try
                oURL = New Uri(sURL)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails", ex)
                Return String.Empty
            End Try

            Try
                oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails Create Request", ex)
                Return String.Empty
            End Try
            If oWebRequest Is Nothing Then Return String.Empty

            Try
                oWebRequest.Method = "GET"
                oWebRequest.Headers.Add("Authorization", "Bearer " & sAccessToken)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails Get", ex)
                Return String.Empty
            End Try

            Try
                oResponse = oWebRequest.GetResponse
            Catch ex As Exception
                ' An error status still carries a response body. It is read and parsed below. With
                ' no response, as when no connection is made, oResponse stays Nothing, the stream
                ' call throws, and the method returns empty.
                Try
                    If TypeOf (ex) Is System.Net.WebException AndAlso Not TryCast(ex, WebException).Response Is Nothing AndAlso TypeOf (TryCast(ex, WebException).Response) Is HttpWebResponse Then
                        oResponse = TryCast(TryCast(ex, WebException).Response, HttpWebResponse)
                    End If
                Catch
                End Try

                Try
                    oDataStream = oResponse.GetResponseStream
                Catch ex2 As Exception
                    RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponseStream", ex)
                    Return String.Empty
                End Try

                If oDataStream Is Nothing Then
                    Return String.Empty
                End If
                Try
                    oTextReader = New StreamReader(oDataStream)
                Catch ex2 As Exception
                    RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - Get Reader for Response Stream", ex)
                    Return String.Empty
                End Try
                Try
                    sResponseFromServer = oTextReader.ReadToEnd
                Catch ex2 As Exception
                    RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponse - read from stream", ex)
                    Return String.Empty
                End Try


                'process error message here
                Dim oAzureGetTenantErrorResponse As AzureGetTenantResponse = Nothing
                Try
                    oAzureGetTenantErrorResponse = JsonConvert.DeserializeObject(Of AzureGetTenantResponse)(sResponseFromServer)
                    If String.IsNullOrEmpty(oAzureGetTenantErrorResponse.statusText) Then
                        ' Builds, for example, "Error: 401 - Unauthorized" from the numeric status
                        ' and the status description. The server's statusText is used instead when
                        ' the body has one. A body that does not parse falls back to the
                        ' description.
                        Return "Error: " & CInt((TryCast(TryCast(ex, WebException).Response, HttpWebResponse)).StatusCode).ToString & " - " & (TryCast(TryCast(ex, WebException).Response, HttpWebResponse)).StatusDescription
                    End If
                    Return "Error: " & CInt((TryCast(TryCast(ex, WebException).Response, HttpWebResponse)).StatusCode).ToString & " - " & oAzureGetTenantErrorResponse.statusText
                Catch
                    Return "Error: " & CInt((TryCast(TryCast(ex, WebException).Response, HttpWebResponse)).StatusCode).ToString & " - " & (TryCast(TryCast(ex, WebException).Response, HttpWebResponse)).StatusDescription
                End Try
            End Try


            Try
                oDataStream = oResponse.GetResponseStream
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponseStream", ex)
                Return String.Empty
            End Try

            If oDataStream Is Nothing Then
                Return String.Empty
            End If
            Try
                oTextReader = New StreamReader(oDataStream)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - Get Reader for Response Stream", ex)
                Return String.Empty
            End Try
            Try
                sResponseFromServer = oTextReader.ReadToEnd
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponse - read from stream", ex)
                Return String.Empty
            End Try
            If String.IsNullOrEmpty(sResponseFromServer) Then
                Return String.Empty
            End If

            Dim oAzureGetTenantResponse As AzureGetTenantResponse = Nothing
            Try
                oAzureGetTenantResponse = JsonConvert.DeserializeObject(Of AzureGetTenantResponse)(sResponseFromServer)
            Catch ex As Exception
                If Not String.IsNullOrEmpty(sResponseFromServer) Then
                    RaiseEvent AuthenticationInfo("api/Account/GetTenantAppDetails - Deserialise GetResponse " & sResponseFromServer)
                End If
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - Deserialise GetResponse", ex)
            End Try
            If oAzureGetTenantResponse Is Nothing Then
                Return String.Empty
            End If

            Dim oActiveAzureGetTenantResult As AzureGetTenantResult = Nothing
            ' The loop does not stop at the first match, so with entries A and B both active, B is
            ' chosen. A null result list throws here and the outer Catch returns an empty string.
            For Each oAzureGetTenantResult As AzureGetTenantResult In oAzureGetTenantResponse.result
                If oAzureGetTenantResult.IsActive Then
                    oActiveAzureGetTenantResult = oAzureGetTenantResult
                End If
            Next
            If oActiveAzureGetTenantResult Is Nothing Then
                Return String.Empty
            End If

            sResponseFromServer = String.Empty
            sURL = oActiveAzureGetTenantResult.WebApiUrl.Trim

            If Not String.IsNullOrEmpty(oActiveAzureGetTenantResult.RestApiVersion) Then
                Dim nRestApiIndex As Int32 = -1
                Try
                    If Not String.IsNullOrEmpty(sURL) Then
                        ' The slash is added first, so an address ending in "/restapi" also
                        ' matches the "/restapi/" search.
                        If sURL.Substring(sURL.Length - 1, 1) <> "/" Then
                            sURL = sURL & "/"
                        End If
                    End If
                    nRestApiIndex = sURL.IndexOf("/restapi/", 0, StringComparison.InvariantCultureIgnoreCase)
                    If nRestApiIndex > 0 Then
                        sURL = sURL.Substring(0, nRestApiIndex) & "/" & oActiveAzureGetTenantResult.RestApiVersion & sURL.Substring(nRestApiIndex + "/restapi".Length)
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Endpoint paths are appended without a separator, so the slash is required. An empty
            ' WebApiUrl makes Substring throw, which the outer Catch turns into an empty result.
            If sURL.Substring(sURL.Length - 1, 1) <> "/" Then
                sURL = sURL & "/"
            End If

            Return sURL
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails", ex)
            Return String.Empty
        Finally
            If Not oTextReader Is Nothing Then
                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try

                oTextReader = Nothing
            End If
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    oResponse.Dispose()
                Catch
                End Try
                oResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                Try
                    oWebRequest = Nothing
                Catch
                End Try
            End If
            If Not oURL Is Nothing Then
                oURL = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Repeats the tenant list request but returns the active entry's WebAppUrl with a trailing
    ''' slash, again with the last active entry winning. There is no version rewrite and no "Error:"
    ''' text. Every failure, HTTP errors included, returns an empty string.
    ''' </summary>
    Private Function GetActiveTenantWebAppURL(sAccessToken As String) As String
        Dim sURL As String = String.Empty
        Dim oURL As Uri = Nothing
        Dim oWebRequest As HttpWebRequest = Nothing
        Dim oResponse As WebResponse = Nothing

        Dim oDataStream As IO.Stream = Nothing
        Dim oTextReader As IO.StreamReader = Nothing

        Try
            Dim sResponseFromServer As String = String.Empty
            sURL = msAzureMaster & "api/Account/GetTenantAppDetails"

            Try
                oURL = New Uri(sURL)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails", ex)
                Return String.Empty
            End Try

            Try
                oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails Create Request", ex)
                Return String.Empty
            End Try
            If oWebRequest Is Nothing Then Return String.Empty

            Try
                oWebRequest.Method = "GET"
                oWebRequest.Headers.Add("Authorization", "Bearer " & sAccessToken)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails Get", ex)
                Return String.Empty
            End Try

            Try
                oResponse = oWebRequest.GetResponse
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponse", ex)
                Return String.Empty
            End Try

            Try
                oDataStream = oResponse.GetResponseStream
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponseStream", ex)
                Return String.Empty
            End Try

            If oDataStream Is Nothing Then
                Return String.Empty
            End If
            Try
                oTextReader = New StreamReader(oDataStream)
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - Get Reader for Response Stream", ex)
                Return String.Empty
            End Try
            Try
                sResponseFromServer = oTextReader.ReadToEnd
            Catch ex As Exception
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - GetResponse - read from stream", ex)
                Return String.Empty
            End Try
            If String.IsNullOrEmpty(sResponseFromServer) Then
                Return String.Empty
            End If

            Dim oAzureGetTenantResponse As AzureGetTenantResponse = Nothing
            Try
                oAzureGetTenantResponse = JsonConvert.DeserializeObject(Of AzureGetTenantResponse)(sResponseFromServer)
            Catch ex As Exception
                If Not String.IsNullOrEmpty(sResponseFromServer) Then
                    RaiseEvent AuthenticationInfo("api/Account/GetTenantAppDetails - Deserialise GetResponse " & sResponseFromServer)
                End If
                RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails - Deserialise GetResponse", ex)
            End Try
            If oAzureGetTenantResponse Is Nothing Then
                Return String.Empty
            End If

            Dim oActiveAzureGetTenantResult As AzureGetTenantResult = Nothing
            For Each oAzureGetTenantResult As AzureGetTenantResult In oAzureGetTenantResponse.result
                If oAzureGetTenantResult.IsActive Then
                    oActiveAzureGetTenantResult = oAzureGetTenantResult
                End If
            Next
            If oActiveAzureGetTenantResult Is Nothing Then
                Return String.Empty
            End If

            sResponseFromServer = String.Empty
            sURL = oActiveAzureGetTenantResult.WebAppUrl.Trim

            If sURL.Substring(sURL.Length - 1, 1) <> "/" Then
                sURL = sURL & "/"
            End If

            Return sURL
        Catch ex As Exception
            RaiseEvent AuthenticationError("api/Account/GetTenantAppDetails", ex)
            Return String.Empty
        Finally
            If Not oTextReader Is Nothing Then
                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try

                oTextReader = Nothing
            End If
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    oResponse.Dispose()
                Catch
                End Try
                oResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                Try
                    oWebRequest = Nothing
                Catch
                End Try
            End If
            If Not oURL Is Nothing Then
                oURL = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sends a stored-procedure call to the tenant's "api/Procedure/ProcedureCall" with the shared
    ''' token. It then copies any returned output values back into the parameter array. Nothing runs
    ''' unless both tenant addresses are set. Every failure is swallowed, and a failed call leaves
    ''' an empty reply for ParameterHelper to handle.
    ''' </summary>
    Public Shared Sub TestPC()
        Dim sURL As String = String.Empty
        KHData.TenantAPI = msActiveTenantApiURL
        If Not String.IsNullOrEmpty(msActiveTenantApiURL) AndAlso Not String.IsNullOrEmpty(msActiveTenantAppURL) Then
            sURL = msActiveTenantApiURL
            If sURL.Substring(sURL.Length - 1) <> "/" Then
                sURL = sURL & "/"
            End If
            sURL = sURL & "api/Procedure/ProcedureCall"

            ' In Visual Basic the bound 2 declares three elements, indexes 0 to 2. The first is a
            ' null VarChar(10) input, and the other two are InputOutput parameters whose values
            ' can be updated from the reply.
            Dim oParameters(2) As OleDbParameter
            oParameters(0) = New OleDb.OleDbParameter()
            oParameters(0).ParameterName = "flep"
            oParameters(0).OleDbType = OleDbType.VarChar
            oParameters(0).Size = 10
            oParameters(0).Value = DBNull.Value
            oParameters(1) = New OleDb.OleDbParameter("@PAR2", OleDbType.Integer)
            oParameters(1).Direction = ParameterDirection.InputOutput
            oParameters(2) = New OleDb.OleDbParameter("@PAR3", OleDbType.VarChar, 50)
            oParameters(2).Direction = ParameterDirection.InputOutput

            Dim sParameters As String = ParameterHelper.SerializeParameters(oParameters)
            Dim oProcedureCall As New KHOJWrap.ProcedureCall

            oProcedureCall.Procedure = "[dbo].[ky_NETGetTaskListXML2]"
            ' The second assignment replaces the first, so the procedure sent is
            ' "[dbo].[TestProc]".
            oProcedureCall.Procedure = "[dbo].[TestProc]"
            oProcedureCall.Parameters = sParameters
            oProcedureCall.RunInTransaction = True

            Dim sData As String = JsonConvert.SerializeObject(oProcedureCall)

            Dim sResponseFromServer As String
            sResponseFromServer = String.Empty

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)

            Dim oWebRequest As HttpWebRequest = Nothing
            Dim oDataStream As System.IO.Stream = Nothing
            Try
                Dim oURL As New Uri(sURL)
                oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
                oWebRequest.Method = "POST"
                oWebRequest.Headers.Add("Authorization", "Bearer " & msSharedAccessToken)
                oWebRequest.ContentType = "application/json"
                oWebRequest.ContentLength = byteArray.Length
                oDataStream = oWebRequest.GetRequestStream()
                oDataStream.Write(byteArray, 0, byteArray.Length)
                oDataStream.Close()
                oDataStream.Dispose()
                oDataStream = Nothing
                Using oResponse As WebResponse = oWebRequest.GetResponse()
                    oDataStream = oResponse.GetResponseStream()
                    Using oReader As New StreamReader(oDataStream)
                        sResponseFromServer = oReader.ReadToEnd()
                    End Using
                    oResponse.Close()
                End Using
            Catch ex As Exception
            Finally
                If Not oDataStream Is Nothing Then
                    Try
                        oDataStream.Close()
                    Catch
                    End Try
                    Try
                        oDataStream.Dispose()
                    Catch
                    End Try
                    oDataStream = Nothing
                End If
                If Not oWebRequest Is Nothing Then
                    oWebRequest = Nothing
                End If
            End Try

            Try
                Dim oProcedureReturn2 As ProcedureReturn2 = ParameterHelper.ReturnedData(sResponseFromServer)
                If Not oProcedureReturn2.result Is Nothing Then
                    oProcedureReturn2.result.UpdateParameterList(oParameters)
                    Dim oDataSet As System.Data.DataSet = oProcedureReturn2.result.ReturnedDataSet
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks the tenant API for a file-generation request address for a case, folder and optional
    ''' action code. It returns the server's result only when statusText is exactly "Success". A
    ''' failed request returns "Error: " plus the exception message. Any other status, a missing
    ''' login, an empty case code, or a folder id below -1 returns an empty string. A folder of -1
    ''' is allowed.
    ''' </summary>
    Public Shared Function GetFileRequestURL(sCaseCode As String, nFolderId As Int32, sActionCode As String) As String
        Dim sFileRequestURL As String = String.Empty

        If String.IsNullOrEmpty(msActiveTenantApiURL) Then Return String.Empty
        If String.IsNullOrEmpty(msActiveTenantAppURL) Then Return String.Empty
        If String.IsNullOrEmpty(sCaseCode) Then Return String.Empty
        If nFolderId < -1 Then Return String.Empty

        sFileRequestURL = msActiveTenantApiURL

        If sFileRequestURL.Substring(sFileRequestURL.Length - 1) <> "/" Then
            sFileRequestURL = sFileRequestURL & "/"
        End If
        sFileRequestURL = sFileRequestURL & "api/Documents/GetRequestFileGeneration"

        Dim oWebRequest As HttpWebRequest = Nothing

        Dim oAzureRequestFile As AzureRequestFile


        Dim sData As String = String.Empty
        Dim byteArray As Byte()

        Dim oDataStream As System.IO.Stream = Nothing

        Dim oResponse As WebResponse = Nothing

        Dim oTextReader As System.IO.StreamReader = Nothing

        Dim sResponseFromServer As String = String.Empty

        oAzureRequestFile = New AzureRequestFile
        oAzureRequestFile.CaseCode = sCaseCode
        ' The folder id travels as text, so 5 is sent as "5" and -1 as "-1".
        oAzureRequestFile.FolderId = nFolderId.ToString
        oAzureRequestFile.BaseUrl = msActiveTenantAppURL
        ' An empty action code leaves ActionCode at whatever AzureRequestFile gives it by default.
        If Not String.IsNullOrEmpty(sActionCode) Then
            oAzureRequestFile.ActionCode = sActionCode
        End If
        Try
            sData = JsonConvert.SerializeObject(oAzureRequestFile)

            byteArray = System.Text.Encoding.UTF8.GetBytes(sData)

            oWebRequest = TryCast(WebRequest.Create(New Uri(sFileRequestURL)), HttpWebRequest)
            oWebRequest.Method = "POST"
            oWebRequest.Headers.Add("Authorization", "Bearer " & msSharedAccessToken)
            oWebRequest.ContentType = "application/json"
            oWebRequest.ContentLength = byteArray.Length
            oDataStream = oWebRequest.GetRequestStream()
            oDataStream.Write(byteArray, 0, byteArray.Length)
            oDataStream.Close()
            oDataStream.Dispose()
            oResponse = oWebRequest.GetResponse()
            oDataStream = oResponse.GetResponseStream()
            oTextReader = New IO.StreamReader(oDataStream)
            sResponseFromServer = oTextReader.ReadToEnd()

            Dim oAzureRequestFileResponse As AzureRequestFileResponse = JsonConvert.DeserializeObject(Of AzureRequestFileResponse)(sResponseFromServer)
            ' The comparison is exact and case-sensitive. "success" in lower case returns an empty
            ' string.
            If oAzureRequestFileResponse.statusText = "Success" Then
                sResponseFromServer = oAzureRequestFileResponse.result
            Else
                sResponseFromServer = String.Empty

            End If

        Catch ex As Exception
            sResponseFromServer = "Error: " & ex.Message
            Return sResponseFromServer
        Finally
            If Not oTextReader Is Nothing Then
                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try
                oTextReader = Nothing
            End If
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    oResponse.Dispose()
                Catch
                End Try
                oResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                oWebRequest = Nothing
            End If

        End Try

        Return sResponseFromServer
    End Function

    ''' <summary>
    ''' Holds the Microsoft sign-in task and its awaiter between the tick handler that starts it and
    ''' the completion callback that reads its result.
    ''' </summary>
    Private moLoginTask As Task(Of GALMERIX.UserModel)
    Private moLoginTaskAwaiter As TaskAwaiter(Of GALMERIX.UserModel)

    ''' <summary>
    ''' Finishes a Microsoft sign-in. It rejects canceled or faulted tasks, a missing user, an empty
    ''' mail address, a non-empty ErrorString and an empty AccessToken, in that order. It then
    ''' resolves the tenant addresses, fetches the tenant details and hands them to ProcessTenant.
    ''' Here an empty tenant URL fails at once, and the testing tenant URL is not set.
    ''' </summary>
    Private Sub MicrosoftAuthenticationComplete()
        Try
            moLoginTaskAwaiter = Nothing
        Catch
        End Try

        ' IsCompleted is also True for canceled and faulted tasks, so those two checks must come
        ' first. Reading Result on a faulted task would throw.
        If moLoginTask.IsCanceled Then
            Try
                moLoginTask.Dispose()
            Catch ex As Exception
            End Try
            moLoginTask = Nothing
            MsgBox("Task Canceled")
            AzureAuthenticationFailed(False)
            Return
        End If

        If moLoginTask.IsFaulted Then
            Try
                moLoginTask.Dispose()
            Catch ex As Exception
            End Try
            moLoginTask = Nothing
            MsgBox("Task Faulted")
            AzureAuthenticationFailed(False)
            Return
        End If

        If moLoginTask.IsCompleted Then
            If moLoginTask.Result Is Nothing Then
                Try
                    moLoginTask.Dispose()
                Catch
                End Try
                moLoginTask = Nothing
                ' For an empty result, a failed connectivity probe shows only the internet-down
                ' message, which also raises the catastrophic-failure event. Otherwise the
                ' standard failure is reported.
                If IsInternetDown() Then
                    ShowInternetDownMessage()
                Else
                    MsgBox("Log in with Microsoft credentials was not successful or not completed", MsgBoxStyle.Information, "You haven't logged in")
                    AzureAuthenticationFailed()
                End If
                Return
            End If

            Dim sMSEmailAddress As String = String.Empty
            If String.IsNullOrEmpty(moLoginTask.Result.mail) Then
                Try
                    moLoginTask.Dispose()
                Catch
                End Try
                moLoginTask = Nothing
                MsgBox("Log in with Microsoft credentials was not successful or not completed", MsgBoxStyle.Information, "You haven't logged in")
                AzureAuthenticationFailed()
                Return
            End If
            sMSEmailAddress = moLoginTask.Result.mail

            If Not String.IsNullOrEmpty(moLoginTask.Result.ErrorString) Then
                Dim sError As String = moLoginTask.Result.ErrorString
                Try
                    moLoginTask.Dispose()
                Catch
                End Try
                moLoginTask = Nothing
                MsgBox("Log in with Microsoft credentials was not successful or not completed" & vbNewLine & vbNewLine & sError, MsgBoxStyle.Information, "You haven't logged in")
                AzureAuthenticationFailed()
                Return
            End If

            If String.IsNullOrEmpty(moLoginTask.Result.AccessToken) Then
                Try
                    moLoginTask.Dispose()
                Catch
                End Try
                moLoginTask = Nothing
                MsgBox("Log in with Microsoft credentials was not successful or not completed", MsgBoxStyle.Information, "You haven't logged in")
                AzureAuthenticationFailed()
                Return
            End If

            Dim sAccessToken = moLoginTask.Result.AccessToken
            ' The Microsoft token becomes the Shared access token and is used as the bearer for
            ' all the tenant calls below.
            AccessToken = sAccessToken
            Try
                moLoginTask.Dispose()
            Catch
            End Try
            moLoginTask = Nothing

            Dim sActiveTenantApiURL As String = String.Empty
            Try
                msActiveTenantApiURL = GetActiveTenantURL(sAccessToken)
                Try
                    If Not String.IsNullOrEmpty(msActiveTenantApiURL) AndAlso msActiveTenantApiURL.IndexOf("Error: ") = 0 Then
                        MsgBox("Log in with Microsoft credentials was not successful or not completed" & vbNewLine & vbNewLine & msActiveTenantApiURL, MsgBoxStyle.Information, "You haven't logged in")
                        AzureAuthenticationFailed(False)
                        Return
                    End If
                Catch
                End Try
                msActiveTenantAppURL = GetActiveTenantWebAppURL(sAccessToken)
                sActiveTenantApiURL = msActiveTenantApiURL
            Catch ex As Exception
                MsgBox("Log in with Microsoft credentials was not successful or not completed" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Information, "You haven't logged in")
                AzureAuthenticationFailed()
                Return
            End Try

            If String.IsNullOrEmpty(sActiveTenantApiURL) Then
                MsgBox("Log in with Microsoft credentials was not successful or not completed", MsgBoxStyle.Information, "You haven't logged in")
                AzureAuthenticationFailed()
                Return
            End If
            msActiveTenantFirewall = sActiveTenantApiURL
            msActiveTenantFirewall = msActiveTenantFirewall & "api/Account/AddFirewallRule"
            msActiveTenantFirewallLoggedOnAccessToken = sAccessToken
            Dim sResponseFromServer As String = String.Empty
            Try
                sResponseFromServer = GetTenantDetails(sActiveTenantApiURL, sAccessToken)
            Catch ex As Exception
                AzureAuthenticationFailed()
                Return
            End Try

            If String.IsNullOrEmpty(sResponseFromServer) Then
                AzureAuthenticationFailed()
                Return
            End If

            'now start processing 

            KHData.TenantAPI = msActiveTenantApiURL
            KHData.TenantAccessToken = sAccessToken
            Dim sPin As String = String.Empty
            ' Unlike the credential path, no PIN can have been typed here, so remember-me always
            ' opens the PIN dialog.
            If cbRememberMe.IsChecked Then
                Dim oEvlavel365PIN As New Evlavel365PIN(GetWindow(Me))
                oEvlavel365PIN.ShowDialog()
                If Not oEvlavel365PIN.Cancelled Then
                    sPin = oEvlavel365PIN.PIN
                Else
                    sPin = String.Empty
                    MsgBox("You didn't enter a PIN code for future logins. The next time you log in you will have to Authenticate yourself with full Credentials." & vbNewLine & vbNewLine &
                    "To avoid having to do this, check ""Remember Me"" and create a PIN the next time you Log In", MsgBoxStyle.Information, "No PIN set")
                End If
            Else
                If cbTrustMe.IsChecked Then
                    sPin = "12345678KHTrustedDevice"
                End If
            End If

            ' The password passed is empty, so ProcessTenant saves RL as the machine-name prefix
            ' alone. EmailAddress and the picture are set after ProcessTenant has already closed
            ' the window.
            ProcessTenant(sResponseFromServer, sAccessToken, sMSEmailAddress, String.Empty, sPin)
            EmailAddress = sMSEmailAddress
            moUserPicture = MicrosoftSigninHandler.UserPicture
        End If

        If Not moLoginTask Is Nothing Then
            Try
                moLoginTask.Dispose()
            Catch
            End Try
            moLoginTask = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Takes the connection string from the tenant details, and an empty one fails the login. With
    ''' remember-me or trust-me and a known e-mail, it saves the encrypted e-mail and password. When
    ''' there is a PIN, it also sets RK "True" and registers the PIN for this device. It ends by
    ''' marking the dialog not cancelled and closing it, except on the early Returns.
    ''' </summary>
    Private Sub ProcessTenant(sResponseFromServer As String, sAccessToken As String, sEmailAddress As String, sPassword As String, sPIN As String)
        'now start processing 
        Dim oAzureGetTenantConnectionStringResponse As AzureGetTenantConnectionStringResponse = Nothing

        Try
            oAzureGetTenantConnectionStringResponse = JsonConvert.DeserializeObject(Of AzureGetTenantConnectionStringResponse)(sResponseFromServer)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(sResponseFromServer) Then
                RaiseEvent AuthenticationInfo("api/Account/AddFirewallRule GetResponse " & sResponseFromServer)
            End If
            RaiseEvent AuthenticationError("api/Account/AddFirewallRule GetResponse", ex)
        End Try

        If Not oAzureGetTenantConnectionStringResponse Is Nothing Then
            ' The property keeps its earlier value when deserialisation fails, so the empty check
            ' below tests the current ConnectionString, not only this reply.
            ConnectionString = oAzureGetTenantConnectionStringResponse.ConnectionString
        End If
        If String.IsNullOrEmpty(ConnectionString) Then
            AzureAuthenticationFailed()
            Return
        End If

        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        Dim sURL As String
        Dim oURL As Uri = Nothing
        Dim oWebRequest As HttpWebRequest = Nothing

        Dim oWebResponse As WebResponse = Nothing

        Dim oDataStream As IO.Stream = Nothing
        Dim oTextReader As IO.StreamReader = Nothing


        Try
            oRegistryKey = RegCode.GetAppRegistryKey
            If Not oRegistryKey Is Nothing Then
                If cbRememberMe.IsChecked OrElse cbTrustMe.IsChecked Then
                    If Not String.IsNullOrEmpty(sEmailAddress) Then
                        Dim sRoamingValue As String = DomainAndUser & "_" & sEmailAddress
                        sRoamingValue = Encryption.Encrypt(sRoamingValue)
                        Try
                            SetRoamingValue("RN", sRoamingValue)
                        Catch
                        End Try
                        ' RL is stored under the machine-name prefix. The constructor strips that
                        ' prefix and re-saves the value under DomainAndUser on its next load.
                        sRoamingValue = Environment.MachineName & "_" & sPassword
                        sRoamingValue = Encryption.Encrypt(sRoamingValue)
                        Try
                            SetRoamingValue("RL", sRoamingValue)
                        Catch
                        End Try
                        ' RK is set to "True" before the PIN registration request. If that request
                        ' then fails, RK stays "True" and the next start still opens in PIN mode.
                        If Not String.IsNullOrEmpty(sPIN) Then
                            sRoamingValue = "True"
                            Try
                                SetRoamingValue("RK", sRoamingValue)
                            Catch
                            End Try

                            'ok now AzureLogonSetPinToken
                            sURL = msAzureMaster & "api/Account/SetPINAuthToken"
                            oURL = Nothing
                            Try
                                oURL = New Uri(sURL)
                            Catch ex As Exception
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken", ex)
                            End Try

                            oWebRequest = Nothing
                            Try
                                oWebRequest = TryCast(WebRequest.Create(oURL), HttpWebRequest)
                            Catch ex As Exception
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken create request", ex)
                            End Try
                            If oWebRequest Is Nothing Then
                                AzureAuthenticationFailed()
                                Return
                            End If


                            Try
                                oWebRequest.Method = "POST"
                                oWebRequest.ContentType = "application/json"
                                oWebRequest.Headers.Add("Authorization", "Bearer " & sAccessToken)
                            Catch ex As Exception
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken POST", ex)
                                AzureAuthenticationFailed()

                                Return
                            End Try

                            ' The body carries the device id and the new PIN. The bearer token
                            ' authorises the registration for the logged-on account.
                            Dim sData As String = JsonConvert.SerializeObject(New AzureLogonSetPinToken With {.DeviceId = RegCode.AzureDeviceID, .NewPIN = sPIN})

                            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)
                            oWebRequest.ContentLength = byteArray.Length
                            Try
                                oDataStream = oWebRequest.GetRequestStream()
                                oDataStream.Write(byteArray, 0, byteArray.Length)
                            Catch ex As Exception
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken Get Request Stream", ex)
                                AzureAuthenticationFailed()
                                If Not oDataStream Is Nothing Then
                                    Try
                                        oDataStream.Close()
                                    Catch
                                    End Try
                                    Try
                                        oDataStream.Dispose()
                                    Catch
                                    End Try
                                    oDataStream = Nothing
                                End If
                                Return
                            End Try
                            If Not oDataStream Is Nothing Then
                                Try
                                    oDataStream.Close()
                                Catch
                                End Try
                                Try
                                    oDataStream.Dispose()
                                Catch
                                End Try
                                oDataStream = Nothing
                            End If
                            Try
                                oWebResponse = oWebRequest.GetResponse()
                            Catch ex As Exception
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken Get Response", ex)
                                AzureAuthenticationFailed()
                                Return
                            End Try

                            Try
                                oDataStream = oWebResponse.GetResponseStream
                            Catch ex As Exception
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken Get Response Stream", ex)
                                AzureAuthenticationFailed()
                                Return
                            End Try

                            If oDataStream Is Nothing Then
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                AzureAuthenticationFailed()
                                Return
                            End If
                            Try
                                oTextReader = New IO.StreamReader(oDataStream)
                            Catch ex As Exception
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken Get Response Stream Reader", ex)
                                AzureAuthenticationFailed()
                                Return
                            End Try

                            Try
                                sResponseFromServer = oTextReader.ReadToEnd
                            Catch ex As Exception
                                RaiseEvent AuthenticationError("api/Account/SetPINAuthToken Get Response from Reader", ex)
                            End Try

                            If String.IsNullOrEmpty(sResponseFromServer) Then
                                If IsInternetDown() Then
                                    ShowInternetDownMessage()
                                End If
                                AzureAuthenticationFailed()
                                Return
                            End If
                            ' Registering the fixed trusted-device string also writes the RS
                            ' marker that the constructor checks. A real PIN removes RS, so a
                            ' device cannot be in trusted and PIN mode at once.
                            If sPIN = "12345678KHTrustedDevice" Then
                                Try
                                    SetRoamingValue("RS", Encryption.Encrypt(DomainAndUser & "12345678KHTrustedDevice"))
                                Catch
                                End Try
                            Else
                                Try
                                    DeleteRoamingValue("RS")
                                Catch
                                End Try
                            End If
                        Else
                            ' With remember-me but no PIN, RK "False" keeps the next start in
                            ' credential mode while the e-mail and password stay prefilled.
                            sRoamingValue = "False"
                            SetRoamingValue("RK", sRoamingValue)
                        End If
                    End If
                Else
                    SetRoamingValue("RK", "False")
                End If
            End If

        Catch
        Finally
            If Not oTextReader Is Nothing Then
                Try
                    oTextReader.Close()
                Catch
                End Try
                Try
                    oTextReader.Dispose()
                Catch
                End Try
                oTextReader = Nothing
            End If
            If Not oDataStream Is Nothing Then
                Try
                    oDataStream.Close()
                Catch
                End Try
                Try
                    oDataStream.Dispose()
                Catch
                End Try
                oDataStream = Nothing
            End If
            If Not oWebResponse Is Nothing Then
                Try
                    oWebResponse.Close()
                Catch
                End Try
                Try
                    oWebResponse.Dispose()
                Catch
                End Try
                oWebResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                oWebRequest = Nothing
            End If
            If Not oRegistryKey Is Nothing Then
                Try
                    oRegistryKey.Dispose()
                Catch
                End Try
                oRegistryKey = Nothing
            End If
        End Try
        ' Also reached when the registry stage throws, because that Catch swallows the error. The
        ' early Returns above skip it and leave Cancelled True.
        Cancelled = False
        GetWindow(Me).Close()
    End Sub

    ''' <summary>
    ''' Checks the input, then starts a 100 ms one-shot timer that carries the clicked button in its
    ''' Tag. The delay lets the screen repaint before the blocking network work. With remember-me,
    ''' only PIN mode (both the login grid and the credential button hidden) needs a typed PIN.
    ''' Otherwise a visible e-mail box needs a non-blank value containing "@", so "a@b" passes, and
    ''' a visible password box needs non-blank text.
    ''' </summary>
    Private Sub DoAuthenticateEmailAddress(Sender As Button)
        'check first if we have a valid email address to use, unless we are going to use personal PIN
        If cbRememberMe.IsChecked Then
            If String.IsNullOrEmpty(tbPIN.Password) AndAlso gEvlavel365Login.Visibility <> Windows.Visibility.Visible AndAlso btnAuthenticateWithEvlavel.Visibility <> Windows.Visibility.Visible Then
                MsgBox("Please enter the PIN number you chose the first time you logged in" & vbNewLine & vbNewLine & "If you cannot remember your PIN you can choose to enter New Credentials to log in again", MsgBoxStyle.Exclamation, "Remember me?")
                ' This branch uses the clearing overload, so KHData's tenant values are also
                ' emptied. The other validation failures keep them.
                AzureAuthenticationFailed()
                Return
            End If
        Else
            If tbEmailAddress.Visibility = Windows.Visibility.Visible Then
                If String.IsNullOrWhiteSpace(tbEmailAddress.Text) Then
                    MsgBox("Please enter a valid e-mail address", MsgBoxStyle.Exclamation, "Invalid Login")
                    AzureAuthenticationFailed(False)
                    Return
                End If
                If tbEmailAddress.Text.IndexOf("@") < 0 Then
                    MsgBox("Please enter a valid e-mail address", MsgBoxStyle.Exclamation, "Invalid Login")
                    AzureAuthenticationFailed(False)
                    Return
                End If
            End If
            If tbPassword.Visibility = Windows.Visibility.Visible Then
                If String.IsNullOrWhiteSpace(tbPassword.Password) Then
                    MsgBox("Please enter your password", MsgBoxStyle.Exclamation, "Invalid Login")
                    AzureAuthenticationFailed(False)
                    Return
                End If
            End If
        End If

        If Not mdtAuthenticateEmailAddress Is Nothing Then
            Try
                mdtAuthenticateEmailAddress.Stop()
            Catch
            End Try
            mdtAuthenticateEmailAddress = New DispatcherTimer
            mdtAuthenticateEmailAddress.Tag = Sender
        End If
        ' Each call creates a fresh timer with the sender in its Tag. The tick handler stops and
        ' drops it, so the flow runs once per click.
        mdtAuthenticateEmailAddress = New DispatcherTimer
        mdtAuthenticateEmailAddress.Interval = TimeSpan.FromMilliseconds(100)
        mdtAuthenticateEmailAddress.Tag = Sender
        mdtAuthenticateEmailAddress.Start()
    End Sub

    ''' <summary>
    ''' All three login buttons are disabled before anything else, so extra clicks cannot start
    ''' overlapping runs. Every failure path re-enables them through AzureAuthenticationFailed.
    ''' DirectCast means the sender must be a Button.
    ''' </summary>
    Private Sub AuthenticateEmailAddress(sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            btnAuthenticateWithEvlavel.IsEnabled = False
            btnAuthenticateWithPIN.IsEnabled = False
            btnAuthenticateWithMicrosoft.IsEnabled = False
        Catch
        End Try
        DoAuthenticateEmailAddress(DirectCast(sender, Button))
    End Sub

    ''' <summary>
    ''' Cancel works as a back button. From the e-mail/password view (login grid collapsed) it
    ''' returns to the choice screen. From the choice screen it marks the dialog cancelled and
    ''' closes it.
    ''' </summary>
    Private Sub Outtahere(sender As Object, e As RoutedEventArgs)
        If gEvlavel365Login.Visibility = Windows.Visibility.Collapsed Then
            lblEmailAddress.Visibility = Windows.Visibility.Collapsed
            tbEmailAddress.Visibility = Windows.Visibility.Collapsed
            lblPassword.Visibility = Windows.Visibility.Collapsed
            tbPassword.Visibility = Windows.Visibility.Collapsed

            btnAuthenticateWithEvlavel.Visibility = Windows.Visibility.Collapsed

            gEvlavel365Login.Visibility = Windows.Visibility.Visible
            btnAuthenticateWithMicrosoft.Visibility = Windows.Visibility.Visible
            btnCancel2.Visibility = Windows.Visibility.Collapsed
            btnCancel.Visibility = Windows.Visibility.Visible
        Else
            Cancelled = True
            GetWindow(sender).Close()
        End If
    End Sub

    ''' <summary>
    ''' Forgets the remembered login by deleting RK, RL, RM and RN, plus RS when the registry key
    ''' can be opened. With the choice grid visible it opens the password-reset page in the browser.
    ''' Otherwise it resets the PIN or trusted view to the choice screen with the remember and trust
    ''' options showing.
    ''' </summary>
    Private Sub ForgotPin(sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DeleteRoamingValue("RK")
        DeleteRoamingValue("RL")
        DeleteRoamingValue("RM")
        DeleteRoamingValue("RN")
        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            oRegistryKey = RegCode.GetAppRegistryKey
        Catch
        End Try
        If Not oRegistryKey Is Nothing Then
            Try
                DeleteRoamingValue("RS")
            Catch
            End Try
            Try
                oRegistryKey.Dispose()
            Catch
            End Try
            oRegistryKey = Nothing
        End If

        If gEvlavel365Login.Visibility = Visibility.Visible Then
            Process.Start("https://portal.example/#/auth/forgot-password")
        Else
            tbEmailAddress.Text = String.Empty
            tbPassword.Password = String.Empty
            gEvlavel365Login.Visibility = Windows.Visibility.Visible
            gOptions.Visibility = Windows.Visibility.Visible

            lblEmailAddress.Visibility = Windows.Visibility.Collapsed
            tbEmailAddress.Visibility = Windows.Visibility.Collapsed
            lblPassword.Visibility = Windows.Visibility.Collapsed
            tbPassword.Visibility = Windows.Visibility.Collapsed

            btnAuthenticateWithEvlavel.Visibility = Windows.Visibility.Collapsed

            gEvlavel365Login.Visibility = Windows.Visibility.Visible
            btnAuthenticateWithMicrosoft.Visibility = Windows.Visibility.Visible
            btnCancel2.Visibility = Windows.Visibility.Collapsed
            btnCancel.Visibility = Windows.Visibility.Visible
            btnAuthenticateWithPIN.Visibility = Windows.Visibility.Collapsed
            btnAuthenticateWithMicrosoft.Visibility = Windows.Visibility.Visible
            tbForgotCredentials.Visibility = Windows.Visibility.Visible
            tbForgotPin.Visibility = Windows.Visibility.Collapsed
            lblPin.Visibility = Windows.Visibility.Collapsed
            tbPIN.Visibility = Windows.Visibility.Collapsed
            cbRememberMe.Visibility = Windows.Visibility.Visible
            cbTrustMe.Visibility = Windows.Visibility.Visible
            tbPIN.ToolTip = ResCode.GetResourceString("SetPin")
        End If
    End Sub

    ''' <summary>
    ''' A one-shot 50 ms timer started by the Activated handler for a trusted device. Its tick
    ''' checks remember-me and submits through the PIN button. Because the e-mail box is hidden, the
    ''' PIN payload carries the fixed trusted-device string. After logon, ProcessTenant registers
    ''' that string again and refreshes RS.
    ''' </summary>
    Private WithEvents mtTrustedDeviceHandler As DispatcherTimer = Nothing
    Private Sub mtTrustedDeviceHandler_Tick(sender As Object, e As EventArgs) Handles mtTrustedDeviceHandler.Tick
        If Not mtTrustedDeviceHandler Is Nothing Then
            Try
                mtTrustedDeviceHandler.Stop()
            Catch
            End Try
            mtTrustedDeviceHandler = Nothing
        End If
        cbRememberMe.IsChecked = True
        DoAuthenticateEmailAddress(btnAuthenticateWithPIN)
    End Sub


    ''' <summary>
    ''' Activated fires each time the window gains focus. This flag makes the trusted-device
    ''' automatic login start only once per window.
    ''' </summary>
    Private mbTrustedDeviceDone As Boolean = False
    ''' <summary>
    ''' Restores focus and layout for the current mode. Credential mode focuses the e-mail box, and
    ''' PIN mode hides the choice grids and focuses the PIN box. Trusted mode is recognised by a
    ''' hidden PIN box holding the fixed string, which the constructor sets only in that mode, and
    ''' it schedules the automatic login.
    ''' </summary>
    Private Sub Evlavel365Authentication_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If gEvlavel365Login.Visibility = Windows.Visibility.Visible And tbPIN.Visibility <> Windows.Visibility.Visible Then
            tbForgotCredentials.Visibility = Windows.Visibility.Visible
            tbForgotPin.Visibility = Windows.Visibility.Collapsed
            tbEmailAddress.Focus()
            Return
        ElseIf tbPIN.Visibility = Windows.Visibility.Visible Then
            gOptions.Visibility = Windows.Visibility.Collapsed
            gEvlavel365Login.Visibility = Windows.Visibility.Collapsed
            tbForgotCredentials.Visibility = Windows.Visibility.Collapsed
            tbForgotPin.Visibility = Windows.Visibility.Visible
            tbPIN.Focus()
            Return
        ElseIf tbPIN.Password = "12345678KHTrustedDevice" Then
            If Not mbTrustedDeviceDone Then
                mbTrustedDeviceDone = True
                If Not mtTrustedDeviceHandler Is Nothing Then
                    Try
                        mtTrustedDeviceHandler.Stop()
                    Catch
                    End Try
                End If
                mtTrustedDeviceHandler = New DispatcherTimer
                mtTrustedDeviceHandler.Interval = TimeSpan.FromMilliseconds(50)
                mtTrustedDeviceHandler.Start()
            End If
        End If
    End Sub

    Private WithEvents mtPinChanged As DispatcherTimer

    ''' <summary>
    ''' Each key release restarts a 100 ms timer, so the tick fires only after typing pauses.
    ''' </summary>
    Private Sub tbPIN_PreviewKeyUp(sender As Object, e As Input.KeyEventArgs) Handles tbPIN.PreviewKeyUp
        If Not mtPinChanged Is Nothing Then
            Try
                mtPinChanged.Stop()
            Catch
            End Try
            mtPinChanged = Nothing
        End If
        mtPinChanged = New DispatcherTimer
        mtPinChanged.Interval = TimeSpan.FromMilliseconds(100)
        mtPinChanged.Start()
    End Sub

    ''' <summary>
    ''' A non-empty PIN implies remember-me, so the box is checked. Setting IsChecked in code does
    ''' not raise Click, so the trust checkbox is not disabled by cbRememberMe_Click here.
    ''' </summary>
    Private Sub mtPinChanged_Tick(sender As Object, e As EventArgs) Handles mtPinChanged.Tick
        If Not mtPinChanged Is Nothing Then
            Try
                mtPinChanged.Stop()
            Catch
            End Try
            mtPinChanged = Nothing
        End If
        If Not String.IsNullOrEmpty(tbPIN.Password) Then
            If Not cbRememberMe.IsChecked Then
                cbRememberMe.IsChecked = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' The grey hint shows while either the e-mail or the password is blank. Or evaluates both
    ''' tests.
    ''' </summary>
    Private Sub gLogin365_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles gLogin365.MouseEnter
        If String.IsNullOrWhiteSpace(tbEmailAddress.Text) Or String.IsNullOrWhiteSpace(tbPassword.Password) Then
            bdrEvlavel365.Background = Brushes.LightGray
        End If
    End Sub

    Private Sub gLogin365_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles gLogin365.MouseLeave
        bdrEvlavel365.Background = Brushes.Transparent
    End Sub

    ''' <summary>
    ''' Swaps the choice grid for the e-mail and password fields. The second cancel button is shown
    ''' so that Outtahere can return to the choice screen.
    ''' </summary>
    Private Sub ShowEvlavelLoginControls(sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        gEvlavel365Login.Visibility = Windows.Visibility.Collapsed
        lblEmailAddress.Visibility = Windows.Visibility.Visible
        tbEmailAddress.Visibility = Windows.Visibility.Visible
        lblPassword.Visibility = Windows.Visibility.Visible
        tbPassword.Visibility = Windows.Visibility.Visible

        btnAuthenticateWithEvlavel.Visibility = Windows.Visibility.Visible

        btnAuthenticateWithMicrosoft.Visibility = Windows.Visibility.Collapsed
        btnCancel.Visibility = Windows.Visibility.Collapsed
        btnCancel2.Visibility = Windows.Visibility.Visible

        tbEmailAddress.Focus()
    End Sub

    ''' <summary>
    ''' Remember-me and trust-me exclude each other. Checking one clears and disables the other, and
    ''' unchecking it enables the other again.
    ''' </summary>
    Private Sub cbRememberMe_Click(sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cbRememberMe.Click
        If cbRememberMe.IsChecked Then
            cbTrustMe.IsChecked = False
            cbTrustMe.IsEnabled = False
        Else
            cbTrustMe.IsEnabled = True
        End If
    End Sub

    Private Sub cbTrustMe_Click(sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cbTrustMe.Click
        If cbTrustMe.IsChecked Then
            cbRememberMe.IsChecked = False
            cbRememberMe.IsEnabled = False
        Else
            cbRememberMe.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns False if either of two addresses answers within 2 seconds, and True only when both
    ''' fail. The first target is a public connectivity-check address, and the second an image on
    ''' the product portal. Callers run this on the UI thread, so a failure can block for about 4
    ''' seconds.
    ''' </summary>
    Public Overloads Shared Function IsInternetDown() As Boolean
        Dim oWebRequest As HttpWebRequest = Nothing
        Dim oResponse As HttpWebResponse = Nothing

        Try
            oWebRequest = CType(WebRequest.Create("http://www.gstatic.com/generate_204"), HttpWebRequest)
            oWebRequest.KeepAlive = False
            oWebRequest.Timeout = 2000
            ' Any response that does not throw counts as online. An error status throws and moves
            ' on to the second probe.
            oResponse = TryCast(oWebRequest.GetResponse(), HttpWebResponse)
            Return False
        Catch
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch ex As Exception
                End Try
                Try
                    oResponse.Dispose()
                Catch ex As Exception
                End Try
                oResponse = Nothing
            End If
            Try
                oWebRequest = CType(WebRequest.Create("https://portal.example/assets/images/logos/KHCircle300.png"), HttpWebRequest)
                oWebRequest.KeepAlive = False
                oWebRequest.Timeout = 2000
                oResponse = TryCast(oWebRequest.GetResponse(), HttpWebResponse)
            Catch
                Return True
            End Try
            Return False
        Finally
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch ex As Exception
                End Try
                Try
                    oResponse.Dispose()
                Catch ex As Exception
                End Try
                oResponse = Nothing
            End If
            If Not oWebRequest Is Nothing Then
                oWebRequest = Nothing
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Shows the connection message and then always raises the catastrophic-failure event, so every
    ''' caller that reports a dropped connection also raises that failure.
    ''' </summary>
    Public Overloads Shared Sub ShowInternetDownMessage()
        Try
            MsgBox("We cannot access the internet" & vbNewLine & vbNewLine &
                   "Evlavel cannot work properly if your internet connection has dropped or if it is not reliable" & vbNewLine & vbNewLine &
                   "Please check that you are connected to your WiFi or your Network, and that you can access the Internet" & vbNewLine & vbNewLine &
                   "If you see this message often, please ask your IT Support to address the problem",
                       MsgBoxStyle.Exclamation, "Cannot proceed")
        Catch
        End Try
        Try
            AzureAuthentication.RaiseCatastrophicFailure()
        Catch
        End Try
    End Sub

End Class
