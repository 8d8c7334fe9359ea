' Holds the shared state of the KHData data-access class and decides whether work goes to a remote
' tenant API or straight to the database. UseAPI reads the "RT" roaming setting once and caches
' the decision in mnUseAPI. Setting TenantAccessToken then probes the API through CanUseAPI, which
' posts a trivial SELECT to the tenant's ProcedureCall endpoint and falls back to database mode
' when no dataset comes back. Roaming settings are read from an XML file under the user's AppData
' folder, with the per-user registry key as fallback source and as a mirror of every write.
' AssemblyPath caches the running program's path once per process.
#Region "Imports statements"
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports System.Reflection
Imports System.Text
#End Region

''' <summary>
''' This object serves as the data access point into a Evlavel Database
''' </summary>
''' <remarks></remarks>
Partial Public Class KHData
  Implements System.IDisposable

  ''' <summary>
  ''' Base URL of the tenant API. TenantAPI only stores it while UseAPI is True, and CanUseAPI
  ''' appends the procedure route to it.
  ''' </summary>
  Friend Shared msTenantAPI As String
  Friend Shared msTenantAccessToken As String

  Private Const bAllowDebugOutput As Boolean = False
  ''' <summary>
  ''' T-SQL batch that stores the %01 text in the session's CONTEXT_INFO so later statements on the
  ''' same connection can read it back; CONVERT to BINARY(128) pads shorter text with zero bytes and
  ''' cuts off anything past 128 bytes.
  ''' </summary>
  Private Const SetHandlerContextInfo As String = "DECLARE @HandlerBin BINARY(128)" & vbCrLf &
    "SET @HandlerBin = CONVERT(BINARY(128), '%01')" & vbCrLf &
    "SET CONTEXT_INFO @HandlerBin"
  Private Const WriteLogonLog As String = "DECLARE @SESSIONGUID   NVARCHAR(36)" & vbCrLf &
    "DECLARE @HANDLERCODE   VARCHAR(10)" & vbCrLf &
    "DECLARE @HANDLERORGUID NVARCHAR(50)" & vbCrLf &
    "DECLARE @HostName      NVARCHAR(128)" & vbCrLf &
    "DECLARE @ProgramName   NVARCHAR(128)" & vbCrLf &
    vbCrLf &
    "SET @SESSIONGUID = N'%01'" & vbCrLf &
    "SET @HANDLERCODE = N'%05'" & vbCrLf &
    "SET @HostName    = N'%06'" & vbCrLf &
    "SET @ProgramName = N'%07'" & vbCrLf &
    vbCrLf &
    "SELECT @HANDLERORGUID = CONVERT(NVARCHAR(50), @HANDLERCODE + ' - ' + [HN].[NAME])" & vbCrLf &
    "  FROM [dbo].[HandlerNames] [HN]" & vbCrLf &
    " WHERE [HN].[CODE] = @HANDLERCODE" & vbCrLf &
    vbCrLf &
    "IF @HANDLERORGUID IS NULL" & vbCrLf &
    "  BEGIN" & vbCrLf &
    "    SET @HANDLERORGUID = [dbo].[ky_NETFNGetHandlerCodeFromContextInfo](@@SPID)" & vbCrLf &
    "  END" & vbCrLf &
    vbCrLf &
    "IF EXISTS" & vbCrLf &
    "  (SELECT TOP 1 1" & vbCrLf &
    "     FROM sys.objects [SO]" & vbCrLf &
    "    WHERE [SO].[name] = 'LogonLog'" & vbCrLf &
    "      AND [SO].[type] = 'U')" & vbCrLf &
    "BEGIN" & vbCrLf &
    "INSERT" & vbCrLf &
    "  INTO [dbo].[LogonLog]" & vbCrLf &
    "      ([IPAddress]," & vbCrLf &
    "       [NetAddress]," & vbCrLf &
    "       [NetLibrary]," & vbCrLf &
    "       [HandlerOrGuid]," & vbCrLf &
    "       [SessionGuid]," & vbCrLf &
    "       [HostName]," & vbCrLf &
    "       [ProgramName]," & vbCrLf &
    "       [DomainName]," & vbCrLf &
    "       [UserName]," & vbCrLf &
    "       [LoginName]," & vbCrLf &
    "       [LoginTime]," & vbCrLf &
    "       [EntryAssembly]," & vbCrLf &
    "       [EntryAssemblyFullName]," & vbCrLf &
    "       [EntryAssemblyBitness])" & vbCrLf &
    "SELECT [dbo].[ky_NETFNGetConnectionIPAddress]([SP].[spid])                               AS [IPAddress],    --NVARCHAR(48)" & vbCrLf &
    "       CONVERT(NVARCHAR(12), [SP].[net_address])                                         AS [NetAddress]," & vbCrLf &
    "       CONVERT(NVARCHAR(12), [SP].[net_library])                                         AS [NetLibrary]," & vbCrLf &
    "       @HANDLERORGUID                                                                    AS [HanderOrGuid], --NVARCHAR(50)" & vbCrLf &
    "       @SESSIONGUID," & vbCrLf &
    "       CASE WHEN @HostName = N''" & vbCrLf &
    "                 THEN CONVERT(NVARCHAR(128), RTRIM([SP].[hostname]))" & vbCrLf &
    "            ELSE @HostName END                                                           AS [HostName]," & vbCrLf &
    "       CASE WHEN @ProgramName = N''" & vbCrLf &
    "                 THEN CONVERT(NVARCHAR(128), RTRIM([SP].[program_name]))" & vbCrLf &
    "            ELSE @ProgramName END                                                        AS [ProgramName]," & vbCrLf &
    "       CONVERT(NVARCHAR(128), RTRIM([SP].[nt_domain]))                                   AS [DomainName]," & vbCrLf &
    "       CONVERT(NVARCHAR(128), RTRIM([SP].[nt_username]))                                 AS [UserName]," & vbCrLf &
    "       CONVERT(NVARCHAR(128), RTRIM([SP].[loginame]))                                    AS [LoginName]," & vbCrLf &
    "       [SP].[login_time]                                                                 AS [LoginTime]," & vbCrLf &
    "       '%02'                                                                             AS [EntryAssembly]," & vbCrLf &
    "       '%03'                                                                             AS [EntryAssemblyFullName]," & vbCrLf &
    "       '%04'                                                                             AS [EntryAssemblyBitness]" & vbCrLf &
    "  FROM sys.sysprocesses [SP]" & vbCrLf &
    " WHERE [SP].[spid] = @@SPID" & vbCrLf &
    "END"

  Private Shared msEvlavelServer As String
  Private Shared msGalvoNixbase As String
  Private Shared msEvlavelPort As String
  Private Shared msDocumentNamingMethod As String
  Private msApplicationName As String
  Private msActiveLogon As String
  Private msIsolationLevel As String
  Private Shared msCurrentHandlerCode As String
  Private mbWindowsLogon As Boolean
  Private msError As String
  Private mnErrorCode As Integer
  Private moConn As OleDbConnection
  Private mnTableRowIndex As Integer
  Private strPageUrl As String
  Private strInnerException As String
  Private strStackTrace As String
  Private Shared moSamValues As Dictionary(Of String, String)
  Private disposedValue As Boolean
  Private mdLastNetworkCheck As DateTime

  Private Shared msSite As String = Nothing
  Private Shared msDBVersion As String = Nothing
  Private Shared msConnectionGUID As String = Nothing
  Private Shared mbLoggedOn As Boolean = False
  Private Shared msEvlavelConsole As String = String.Empty
  Private Shared msExePath As String = String.Empty
  Private Shared msEvlavelSAMIni As String = String.Empty
  Private Shared msConnectionString As String = Nothing
  Private Shared msProvider As String = Nothing
  Private Shared msPersistSecurityInfo As String = String.Empty
  Private Shared mnIsAzure As Integer = 0
  ''' <summary>
  ''' Shared by every instance in the process and starts as ReadUncommitted.
  ''' </summary>
  Private Shared moIsolationLevel As IsolationLevel = IsolationLevel.ReadUncommitted
  Private Shared msDBType As String = String.Empty
  Private Shared msAzureServer As String = String.Empty
  Private Shared msAzurePort As String = String.Empty
  Private Shared msAzureDBName As String = String.Empty
  Private Shared msAzureDBUserName As String = String.Empty
  Private Shared msAzureDBUserPwd As String = String.Empty
  Private Shared msAzureHandler As String = String.Empty
  Private Shared msAzureEmailAddress As String = String.Empty
  Private Shared msAzureError As String = String.Empty
  Private Shared msAzureIP As String = String.Empty
  Private Shared mnIsDebugMode As Integer = 0
  Private Shared msAssemblyPath As String = Nothing
  Private Shared msAssemblyName As String = Nothing
  Private Shared msAssemblyBitness As String = Nothing
  Private Shared moConnectionInfo As ConnectionInfo = Nothing
  Private Shared msAzureMaster As String = Nothing
  ''' <summary>
  ''' Saved copies of the tenant URL, token and handler code; CancelAzureLogin clears the first two
  ''' together with the live values.
  ''' </summary>
  Private Shared msSavedTenantAPI As String = String.Empty
  Private Shared msSavedTenantAccessToken As String = String.Empty
  Private Shared msSavedCurrentHandlerCode As String = String.Empty
  ''' <summary>
  ''' Lookup from a value 0 to 15 to its hex digit character, for example index 11 gives "B".
  ''' </summary>
  Private Shared sHexDigits() As String = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}

  ''' <summary>
  ''' The value is dropped unless UseAPI is True, so the first call here may read the roaming file
  ''' to decide the mode. When accepted, it also turns on TLS 1.0 through 1.3 for every web request
  ''' in the process.
  ''' </summary>
  Public Shared WriteOnly Property TenantAPI As String
    Set(value As String)
      If UseAPI Then
        msTenantAPI = value
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
      End If
    End Set
  End Property
  ''' <summary>
  ''' The token is always stored; if API mode was chosen, the API is probed at once and a failed
  ''' probe sets mnUseAPI to 2, so UseAPI reports False from then on. TenantAPI must be set before
  ''' this, or CanUseAPI sees an empty URL and fails.
  ''' </summary>
  Public Shared WriteOnly Property TenantAccessToken As String
    Set(value As String)
      msTenantAccessToken = value
      If mnUseAPI = 1 AndAlso Not CanUseAPI Then
        mnUseAPI = 2
      End If
    End Set
  End Property

  ''' <summary>
  ''' Three states: 0 means not yet decided, 1 means API mode, 2 means database mode.
  ''' </summary>
  Private Shared mnUseAPI As Integer = 0
  Public Shared ReadOnly Property UseAPI As Boolean
    Get
      ' Only the first read consults the roaming setting; the result stays cached until
      ' CancelAzureLogin resets the state to 0.
      If mnUseAPI = 0 Then
        ' bSaveDefault is False, so an absent "RT" setting is not written into the roaming file.
        ' Any stored value other than "False" or empty turns API mode on.
        Dim sRT As String = GetRoamingValue("RT", "False", False)
        If sRT = "False" OrElse String.IsNullOrEmpty(sRT) Then
          mnUseAPI = 2
        Else
          mnUseAPI = 1
          ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        End If
      End If
      Return mnUseAPI = 1
    End Get
  End Property

  ''' <summary>
  ''' True only when URL and token are both set and the server answers a SELECT 1 with a dataset.
  ''' Network, HTTP and parse failures are swallowed and yield False, so callers get a yes or no
  ''' rather than an exception.
  ''' </summary>
  Public Shared ReadOnly Property CanUseAPI As Boolean
    Get
      If String.IsNullOrEmpty(msTenantAPI) Then
        Return False
      End If
      If String.IsNullOrEmpty(msTenantAccessToken) Then
        Return False
      End If

      Dim ds As DataSet = Nothing

      Try
        Dim sProcedureCallURL As String = msTenantAPI
        If sProcedureCallURL.Substring(sProcedureCallURL.Length - 1) <> "/" Then
          sProcedureCallURL &= "/"
        End If
        sProcedureCallURL &= "api/Procedure/ProcedureCall"

        Dim sParameters As String
        ' One unbounded (size -1) nvarchar parameter carries the SQL text for the server-side
        ' KAAS_Execute procedure; no transaction is needed for this single SELECT.
        Dim ParameterList() As OleDbParameter = {New OleDbParameter("@Statement", OleDbType.VarWChar, -1) With {.Value = "SELECT 1 AS [SUCCESS]"}}
        sParameters = KHOJWrap.ParameterHelper.SerializeParameters(ParameterList)

        Dim oCall As New KHOJWrap.ProcedureCall With {
          .Procedure = "[dbo].[KAAS_Execute]",
          .Parameters = sParameters,
          .RunInTransaction = False
        }
        Dim sJsonInput As String = JsonConvert.SerializeObject(oCall)
        Dim sJsonOutput As String = String.Empty

        Dim RequestInfo() As Byte
        Dim WebRequest As HttpWebRequest = Nothing
        Dim requestStream As Stream = Nothing
        Try
          RequestInfo = Encoding.UTF8.GetBytes(sJsonInput)
          ' A non-HTTP URL gives Nothing here; the exception on the next line is caught below and
          ' leaves sJsonOutput empty.
          WebRequest = TryCast(System.Net.WebRequest.Create(New Uri(sProcedureCallURL)), HttpWebRequest)
          WebRequest.Method = "POST"
          WebRequest.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
          WebRequest.ContentType = "application/json"
          ' Set before GetRequestStream, and as a byte count, because UTF-8 may use several bytes
          ' per character.
          WebRequest.ContentLength = RequestInfo.Length

          requestStream = WebRequest.GetRequestStream()
          requestStream.Write(RequestInfo, 0, RequestInfo.Length)
          requestStream.Close()
          requestStream.Dispose()
          ' The same variable is reused for the response stream, so it is cleared here to stop the
          ' Finally block closing the request stream a second time.
          requestStream = Nothing
          Using responseFromServer As WebResponse = WebRequest.GetResponse()
            requestStream = responseFromServer.GetResponseStream()
            Using reader As New StreamReader(requestStream)
              sJsonOutput = reader.ReadToEnd()
            End Using
            responseFromServer.Close()
          End Using
        Catch ex As Exception
        Finally
          If Not requestStream Is Nothing Then
            Try : requestStream.Close() : Catch : End Try
            Try : requestStream.Dispose() : Catch : End Try
            requestStream = Nothing
          End If
          If Not WebRequest Is Nothing Then
            WebRequest = Nothing
          End If
        End Try

        Try
          ' Success is judged only by whether a dataset comes back; its content is never
          ' inspected.
          Dim oReturnedData As KHOJWrap.ProcedureReturn2 = KHOJWrap.ParameterHelper.ReturnedData(sJsonOutput)
          If oReturnedData.result IsNot Nothing Then
            oReturnedData.result.UpdateParameterList(ParameterList)
            ds = oReturnedData.result.ReturnedDataSet()
          Else
            ds = Nothing
          End If
        Catch
        End Try
      Catch
      End Try
      If ds Is Nothing Then
        Return False
      Else
        ' The dataset served only as proof of a working round trip and is released straight away.
        Try : ds.Dispose() : Catch : End Try
        ds = Nothing
      End If
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Clears the live and saved tenant values and resets mnUseAPI to 0, so the next UseAPI re-reads
  ''' "RT". "RU", "RV" and "RW" are blanked in both the XML file and the registry, but "RT" is left
  ''' as it is, so API mode may turn on again.
  ''' </summary>
  Public Shared Sub CancelAzureLogin()
    msTenantAPI = String.Empty
    msTenantAccessToken = String.Empty
    msSavedTenantAPI = String.Empty
    msSavedTenantAccessToken = String.Empty
    mnUseAPI = 0
    SetRoamingValue("RU", String.Empty)
    SetRoamingValue("RV", String.Empty)
    SetRoamingValue("RW", String.Empty)
  End Sub

  ''' <summary>
  ''' Event raised when the current handler cannot be determined locally
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared Event GetCurrentHandler As GetCurrentHandlerEventHandler

  Public Shared Event SAMChanged As SAMChangedEventHandler

  Public Shared Event CheckInternetDown As CheckInternetDownEventHandler

  ''' <summary>
  ''' Builds "KHDesktop_" plus machine name and session id, for example "KHDesktop_PC01_2". Each
  ''' part is skipped if reading it throws, so the result can be just "KHDesktop_".
  ''' </summary>
  Private Shared ReadOnly Property CKFallBack As String
    Get
      'Environment.UserName in roaming profile does not work on Remote Desktop, so we save the laptop/server name and session number
      Dim sKeySuffix As String = "KHDesktop_"
      Try : sKeySuffix &= Environment.MachineName : Catch : End Try
      Try : sKeySuffix &= "_" & Process.GetCurrentProcess.SessionId.ToString : Catch : End Try
      Return sKeySuffix
    End Get
  End Property

  ''' <summary>
  ''' Opens or creates HKCU\Software\Evlavel\KHFramework with write access. Returns Nothing on any
  ''' failure. The caller owns the returned key and must dispose it.
  ''' </summary>
  Private Shared Function GetAppRegistryKey() As RegistryKey
    Dim reg As RegistryKey, regKHFW As RegistryKey, regProdKeySoftware As RegistryKey
    Dim sAppName As String = "KHFramework"

    reg = Nothing
    ' Each level is opened first and created only if opening gives Nothing. Every parent key is
    ' disposed once its child is obtained, so only the innermost key stays open.
    Try
      reg = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
    Catch ex As Exception
    End Try
    If reg Is Nothing Then
      Try
        reg = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
      Catch ex As Exception
        Return Nothing
      End Try
    End If
    If reg Is Nothing Then
      Return Nothing
    End If
    regKHFW = Nothing
    Try
      regKHFW = reg.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
    Catch ex As Exception
    End Try
    If regKHFW Is Nothing Then
      Try
        regKHFW = reg.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
      Catch ex As Exception
        Try : reg.Dispose() : Catch : End Try
        Return Nothing
      End Try
    End If
    Try : reg.Dispose() : Catch : End Try
    If regKHFW Is Nothing Then
      Return Nothing
    End If

    regProdKeySoftware = Nothing
    Try
      regProdKeySoftware = regKHFW.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
    Catch ex As Exception
    End Try
    If regProdKeySoftware Is Nothing Then
      Try
        regProdKeySoftware = regKHFW.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
      Catch ex As Exception
        Try : regKHFW.Dispose() : Catch : End Try
        Return Nothing
      End Try
    End If
    Try : regKHFW.Dispose() : Catch : End Try
    If regProdKeySoftware Is Nothing Then
      Return Nothing
    End If
    Return regProdKeySoftware
  End Function


  ''' <summary>
  ''' Cache for DomainAndUserXML; once non-empty it is never recomputed.
  ''' </summary>
  Private Shared msDomainAndUserXML As String

  ''' <summary>
  ''' The path is computed once per process and then reused:
  ''' %AppData%\evlavel\KHFrameworkRoaming.xml. The folder is created if missing, but the file is
  ''' not.
  ''' </summary>
  Private Shared ReadOnly Property DomainAndUserXML As String
    Get
      If String.IsNullOrEmpty(msDomainAndUserXML) Then
        Try
          msDomainAndUserXML = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
          msDomainAndUserXML = IO.Path.Combine(msDomainAndUserXML, "evlavel")
          If Not IO.Directory.Exists(msDomainAndUserXML) Then
            IO.Directory.CreateDirectory(msDomainAndUserXML)
          End If
          msDomainAndUserXML = IO.Path.Combine(msDomainAndUserXML, "KHFrameworkRoaming.xml")
        Catch
        End Try
      End If
      Return msDomainAndUserXML
    End Get
  End Property

  ''' <summary>
  ''' Uses bSaveDefault True, so a value found only in the registry or in the default is copied into
  ''' the XML file.
  ''' </summary>
  Public Shared Function GetRoamingValue(sValue As String, sDefault As String) As String
    Return GetRoamingValue(sValue, sDefault, True)
  End Function
  ''' <summary>
  ''' Looks first for a child of RoamingProfile in the XML file, then for a registry value, then
  ''' uses sDefault. With bSaveDefault, the value found is added to the file so the next read comes
  ''' from there. Without the file and without bSaveDefault, it goes straight to the registry and
  ''' creates no file. Any exception, such as a registry key that cannot be opened, returns
  ''' String.Empty rather than the default.
  ''' </summary>
  Public Shared Function GetRoamingValue(sValue As String, sDefault As String, bSaveDefault As Boolean) As String

    Dim foundNode As XmlElement, newElem As XmlElement = Nothing
    Dim oXML As XmlDocument = Nothing
    Dim reg As RegistryKey = Nothing
    Dim sRegValue As String = sDefault

    oXML = New XmlDocument
    Try
      Dim spath As String = DomainAndUserXML
      If IO.File.Exists(spath) Then   'reminder: file doesn't have to exist after XAS
        oXML.Load(spath)
        newElem = oXML.SelectSingleNode("RoamingProfile")
      Else
        If Not bSaveDefault Then
          reg = GetAppRegistryKey()
          sRegValue = reg.GetValue(sValue, sDefault)
          Return sRegValue
        End If
        newElem = oXML.CreateElement("RoamingProfile")
        oXML.AppendChild(newElem)
        oXML.Save(spath)        'might not be needed
      End If
      ' sValue is used as an XPath expression, so keys must be valid element names such as "RT".
      foundNode = newElem.SelectSingleNode(sValue)
      If Not foundNode Is Nothing Then
        Return foundNode.InnerText
      End If

      ' Only reached when the file has no entry for this key.
      reg = GetAppRegistryKey()
      sRegValue = reg.GetValue(sValue, sDefault)
      If Not bSaveDefault Then
        Return sRegValue
      End If
      foundNode = oXML.CreateElement(sValue)
      foundNode.InnerText = sRegValue
      newElem.AppendChild(foundNode)
      oXML.Save(spath)
      Return sRegValue
    Catch
      'do nothing
    Finally
      If Not foundNode Is Nothing Then
        foundNode = Nothing
      End If
      If Not newElem Is Nothing Then
        newElem = Nothing
      End If
      If Not oXML Is Nothing Then
        oXML = Nothing
      End If
      If Not reg Is Nothing Then
        Try : reg.Dispose() : Catch : End Try
        reg = Nothing
      End If
    End Try
    ' Only reached after an exception, since each successful path returns inside the Try.
    Return String.Empty

  End Function

  ''' <summary>
  ''' Win32 INI reader that copies at most nSize characters into the caller's preallocated
  ''' lpReturnedString buffer and returns the count copied.
  ''' </summary>
  Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpSectionName As String, ByVal lpKeyName As String, _
     ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

  Private Declare Function WritePrivateProfileString Lib "kernel32" _
     Alias "WritePrivateProfileStringA" _
      (ByVal sSection As String, _
       ByVal sKeyName As String, _
       ByVal lpString As String, _
       ByVal lpFileName As String) As Boolean

  ''' <summary>
  ''' Writes the value to the XML file, creating the file and its root when missing and updating or
  ''' adding the child, then mirrors it into the registry. Failures are silent; if the file step
  ''' throws, the registry is not written.
  ''' </summary>
  Friend Shared Sub SetRoamingValue(sValue As String, sContent As String)
    Dim rootNode As XmlElement
    Dim oXML As XmlDocument = Nothing
    Dim foundNode As XmlElement = Nothing
    Dim reg As RegistryKey = Nothing

    oXML = New XmlDocument
    Try
      Dim sPath As String = KHData.DomainAndUserXML
      If IO.File.Exists(sPath) Then
        oXML.Load(sPath)
        rootNode = oXML.SelectSingleNode("RoamingProfile")
      Else
        rootNode = oXML.CreateElement("RoamingProfile")
        oXML.AppendChild(rootNode)
        oXML.Save(sPath)        'might not be needed
      End If
      foundNode = rootNode.SelectSingleNode(sValue)
      If foundNode Is Nothing Then
        foundNode = oXML.CreateElement(sValue)
        foundNode.InnerText = sContent
        rootNode.AppendChild(foundNode)
      Else
        foundNode.InnerText = sContent
      End If
      oXML.Save(sPath)

      ' Runs after the file is saved, so a registry failure still leaves the file updated.
      reg = GetAppRegistryKey()
      reg.SetValue(sValue, sContent)

      Return
    Catch
      'do nothing
    Finally
      If Not foundNode Is Nothing Then
        foundNode = Nothing
      End If
      If Not rootNode Is Nothing Then
        rootNode = Nothing
      End If
      If Not oXML Is Nothing Then
        oXML = Nothing
      End If
      If Not reg Is Nothing Then
        Try : reg.Dispose() : Catch : End Try
        reg = Nothing
      End If
    End Try
    Return

  End Sub

  ''' <summary>
  ''' Tries, in order, the entry assembly's location, the process main module file, the calling
  ''' assembly and the executing assembly. The first answer found is cached for the process.
  ''' </summary>
  Private Shared ReadOnly Property AssemblyPath As String
    Get
      If msAssemblyPath IsNot Nothing Then
        Return msAssemblyPath
      End If

      Dim oAssembly As Assembly = Nothing
      Dim oProcess As Process = Nothing

      Try
        ' GetEntryAssembly gives Nothing when the process was not started from a managed
        ' executable, which is why the fallbacks follow.
        oAssembly = Assembly.GetEntryAssembly()
        If oAssembly IsNot Nothing Then
          msAssemblyPath = oAssembly.Location
          Return msAssemblyPath
        End If
      Catch ex As Exception
      Finally
        If oAssembly IsNot Nothing Then
          oAssembly = Nothing
        End If
      End Try

      Try
        oProcess = Process.GetCurrentProcess()
        If oProcess IsNot Nothing AndAlso oProcess.MainModule IsNot Nothing Then
          msAssemblyPath = oProcess.MainModule.FileName
          Return msAssemblyPath
        End If
      Catch ex As Exception
      Finally
        If oProcess IsNot Nothing Then
          ' Process holds an operating system handle, so it is disposed once the file name is
          ' read.
          Try : oProcess.Dispose() : Catch : End Try
          oProcess = Nothing
        End If
      End Try

      Try
        oAssembly = Assembly.GetCallingAssembly()
        msAssemblyPath = oAssembly.Location
        Return msAssemblyPath
      Catch ex As Exception
      Finally
        If oAssembly IsNot Nothing Then
          oAssembly = Nothing
        End If
      End Try

      Try
        oAssembly = Assembly.GetExecutingAssembly()
        msAssemblyPath = oAssembly.Location
        Return msAssemblyPath
      Catch ex As Exception
      Finally
        If oAssembly IsNot Nothing Then
          oAssembly = Nothing
        End If
      End Try

      ' This message is cached as well, so the fallbacks are not retried on later calls.
      msAssemblyPath = "Unable to retrieve. See ProgramName"
      Return msAssemblyPath
    End Get
  End Property

End Class
