Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>How a file-share connection reaches its server.</summary>
Public Class KHFileShareInterfaces
    ''' <summary>
    ''' Selects the proxy in Send: None connects directly, Internet uses ProxyServer and ProxyPort,
    ''' and System (or any other value) uses the system proxy.
    ''' </summary>
    Public Enum ProxyTypes
        None = 0
        System = 1
        Internet = 2
    End Enum
End Class

''' <summary>A file on a file-share server.</summary>
Public Interface iKHShareFile
    ReadOnly Property KHFileId As String
    ReadOnly Property KHFileName As String
    ReadOnly Property KHParentId As String
    ReadOnly Property KHModificationDate As DateTime
    ''' <summary>Shares the file with the recipients and returns the link to it ("" when the server gives none).</summary>
    Function KHCreateLink(oRecipients As List(Of FileShareRecipient)) As String
    Sub KHDelete()
End Interface

''' <summary>A folder on a file-share server.</summary>
Public Interface iKHShareFolder
    ReadOnly Property KHCanUpload As Boolean
    ReadOnly Property KHFiles As List(Of iKHShareFile)
End Interface

''' <summary>Someone a link is shared with.</summary>
Public Class FileShareRecipient
    Public Property Email As String
    Public Property FirstName As String
    Public Property LastName As String
End Class

''' <summary>
''' sCode is ByRef: the handler fills it with the code obtained by signing in at sURL. If the
''' handler leaves it empty, Login returns False without asking for a token.
''' </summary>
Public Delegate Sub GetAuthorisationKeyHandler(sURL As String, sUserName As String, sPassword As String, ByRef sCode As String)

''' <summary>The file shares of this session, by server name.</summary>
Public Class FileShareHandler
    ''' <summary>
    ''' Holds one share per server name; GetDisconnectedFileShare adds to it and Kill removes from
    ''' it.
    ''' </summary>
    Public Shared ReadOnly Property FileShares As New Dictionary(Of String, FileShare)

    ''' <summary>Asks for the authorisation code when a connection's own handler does not give one.</summary>
    Public Shared Event GetAuthorisationKey As GetAuthorisationKeyHandler

    ''' <summary>
    ''' Lets FileShareConnection raise this shared event, which it cannot raise directly. With no
    ''' subscribers, sCode keeps the value it came in with.
    ''' </summary>
    Friend Shared Sub RaiseGetAuthorisationKey(sURL As String, sUserName As String, sPassword As String, ByRef sCode As String)
        RaiseEvent GetAuthorisationKey(sURL, sUserName, sPassword, sCode)
    End Sub

    ''' <summary>
    ''' A share for the server that is registered under sServerName but not logged on yet: the
    ''' caller sets the user and proxy and calls Login.
    ''' </summary>
    Public Shared Function GetDisconnectedFileShare(sHostname As String, sDomain As String, sServerName As String, sServerType As String, nServerTypeID As Integer,
                                                    sSiteID As String, sClientID As String, sClientSecret As String) As FileShare
        Dim oShare As New FileShare(sServerName, sServerType, nServerTypeID)
        oShare.FileShareConnection = New FileShareConnection With {.Hostname = sHostname, .Domain = sDomain, .SiteID = sSiteID, .ClientID = sClientID, .ClientSecret = sClientSecret}
        ' Indexer assignment adds or overwrites. A repeated sServerName therefore replaces the
        ' earlier share without logging that share off.
        FileShares(sServerName) = oShare
        Return oShare
    End Function
End Class

''' <summary>One file-share server of the session.</summary>
Public Class FileShare
    Public ReadOnly Property ServerName As String
    Public ReadOnly Property ServerType As String
    Public ReadOnly Property ServerTypeID As Integer
    Public Property FileShareConnection As FileShareConnection

    Public Sub New(sServerName As String, sServerType As String, nServerTypeID As Integer)
        ServerName = sServerName
        ServerType = sServerType
        ServerTypeID = nServerTypeID
    End Sub

    ''' <summary>Logs off and drops the share from FileShareHandler.FileShares.</summary>
    Public Sub Kill()
        If FileShareConnection IsNot Nothing Then FileShareConnection.Logout()
        FileShareConnection = Nothing
        ' The entry is removed only while it still refers to this instance. Killing a share that
        ' was already replaced under the same name therefore leaves the newer one registered.
        If ServerName IsNot Nothing AndAlso FileShareHandler.FileShares.ContainsKey(ServerName) AndAlso FileShareHandler.FileShares(ServerName) Is Me Then
            FileShareHandler.FileShares.Remove(ServerName)
        End If
    End Sub
End Class

''' <summary>
''' The REST connection to a file-share server (https://Hostname, or the URL Hostname gives).
''' Login is OAuth 2: the authorisation code comes from GetAuthorisationKey (the user signs in at
''' /oauth/authorize) and is exchanged at /oauth/token; files and folders are under /api.
''' </summary>
Public Class FileShareConnection
    Public Property Hostname As String
    Public Property Domain As String
    Public Property SiteID As String
    Public Property ClientID As String
    Public Property ClientSecret As String
    Public Property Username As String
    Public Property Password As String
    Public Property ProxyType As KHFileShareInterfaces.ProxyTypes = KHFileShareInterfaces.ProxyTypes.System
    Public Property ProxyServer As String
    Public Property ProxyPort As Integer

    Public Event GetAuthorisationKey As GetAuthorisationKeyHandler

    ''' <summary>
    ''' An empty token with a MinValue expiry is the logged-off state; Expired reports it as True.
    ''' </summary>
    Private msAccessToken As String = String.Empty
    Private mdExpires As DateTime = DateTime.MinValue

    ''' <summary>True when there is no access token or it has run out.</summary>
    Public ReadOnly Property Expired As Boolean
        Get
            ' Both sides are in UTC, matching how Login sets mdExpires.
            Return String.IsNullOrEmpty(msAccessToken) OrElse DateTime.UtcNow >= mdExpires
        End Get
    End Property

    Friend ReadOnly Property BaseUrl As String
        Get
            Dim sHost As String = If(Hostname, String.Empty).TrimEnd("/"c)
            If sHost.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse sHost.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return sHost
            Return "https://" & sHost
        End Get
    End Property

    ''' <summary>Gets an authorisation code from the user and a token for it; False when either fails.</summary>
    Public Function Login() As Boolean
        ' A token that is still valid short-circuits, so the user is not asked for a code again.
        If Not Expired Then Return True
        Dim sUrl As String = BaseUrl & "/oauth/authorize?response_type=code&client_id=" & Uri.EscapeDataString(If(ClientID, "")) &
                             "&site=" & Uri.EscapeDataString(If(SiteID, "")) & "&domain=" & Uri.EscapeDataString(If(Domain, ""))
        Dim sCode As String = String.Empty
        ' VB creates the hidden field GetAuthorisationKeyEvent for the event. The connection's own
        ' subscribers take precedence, and the shared FileShareHandler event is used only when
        ' this one has none.
        If GetAuthorisationKeyEvent IsNot Nothing Then
            RaiseEvent GetAuthorisationKey(sUrl, Username, Password, sCode)
        Else
            FileShareHandler.RaiseGetAuthorisationKey(sUrl, Username, Password, sCode)
        End If
        If String.IsNullOrEmpty(sCode) Then Return False
        Try
            Dim sForm As String = "grant_type=authorization_code&code=" & Uri.EscapeDataString(sCode) &
                                  "&client_id=" & Uri.EscapeDataString(If(ClientID, "")) & "&client_secret=" & Uri.EscapeDataString(If(ClientSecret, ""))
            ' The token request is sent unauthorised because no token exists yet.
            Dim oToken As JObject = JObject.Parse(Send("POST", "/oauth/token", Encoding.UTF8.GetBytes(sForm), "application/x-www-form-urlencoded", False))
            msAccessToken = CStr(oToken("access_token"))
            ' If expires_in is missing, the token lasts 3600 s. With expires_in 1800, the expiry
            ' is UtcNow plus 30 minutes.
            mdExpires = DateTime.UtcNow.AddSeconds(If(oToken("expires_in") Is Nothing, 3600, CInt(oToken("expires_in"))))
        Catch ex As WebException
            ' Only WebException is caught here; it clears any partial state. Other exceptions,
            ' such as a reply that is not JSON, reach the caller.
            Logout()
        End Try
        ' The result is read from Expired. A reply without access_token leaves the token Nothing,
        ' so the method returns False.
        Return Not Expired
    End Function

    Public Sub Logout()
        ' Logging out only forgets the token locally; nothing is sent to the server.
        msAccessToken = String.Empty
        mdExpires = DateTime.MinValue
    End Sub

    Public Function GetFolder(sFolderID As String) As iKHShareFolder
        ' The call needs a logged-on connection, because Send throws InvalidOperationException
        ' otherwise. The ID is escaped into the path, and the reply must be a JSON object.
        Return New ShareFolder(Me, JObject.Parse(Send("GET", "/api/folders/" & Uri.EscapeDataString(sFolderID), Nothing, Nothing, True)))
    End Function

    Public Function GetFile(sFileID As String) As iKHShareFile
        Return New ShareFile(Me, JObject.Parse(Send("GET", "/api/files/" & Uri.EscapeDataString(sFileID), Nothing, Nothing, True)))
    End Function

    ''' <summary>Uploads a local file into the folder; returns the files the server made of it.</summary>
    Public Function UploadFile(sFolderID As String, sLocalFile As String, sFileName As String, sDescription As String) As List(Of iKHShareFile)
        ' The folder ID, name and description are each URL-escaped, and a null description is sent
        ' empty.
        Dim sPath As String = "/api/folders/" & Uri.EscapeDataString(sFolderID) & "/files?name=" & Uri.EscapeDataString(sFileName) & "&description=" & Uri.EscapeDataString(If(sDescription, ""))
        ' The whole local file is read into memory and sent as the body. The server answers with a
        ' JSON array that may hold several files.
        Dim oFiles As JArray = JArray.Parse(Send("POST", sPath, File.ReadAllBytes(sLocalFile), "application/octet-stream", True))
        Return oFiles.Select(Function(o) CType(New ShareFile(Me, CType(o, JObject)), iKHShareFile)).ToList()
    End Function

    Friend Function Send(sMethod As String, sPath As String, oBody As Byte(), sContentType As String, bAuthorised As Boolean) As String
        ' The login is checked before any request is built, so an expired token fails without
        ' network traffic.
        If bAuthorised AndAlso Expired Then Throw New InvalidOperationException("The file share connection is not logged on.")
        Dim oRequest As HttpWebRequest = CType(WebRequest.Create(BaseUrl & sPath), HttpWebRequest)
        oRequest.Method = sMethod
        Select Case ProxyType
            Case KHFileShareInterfaces.ProxyTypes.None
                oRequest.Proxy = Nothing
            Case KHFileShareInterfaces.ProxyTypes.Internet
                ' With Internet, ProxyServer and ProxyPort must describe a reachable proxy.
                oRequest.Proxy = New WebProxy(ProxyServer, ProxyPort)
            Case Else
                oRequest.Proxy = WebRequest.GetSystemWebProxy()
        End Select
        If bAuthorised Then oRequest.Headers("Authorization") = "Bearer " & msAccessToken
        If Not String.IsNullOrEmpty(SiteID) Then oRequest.Headers("X-Site-ID") = SiteID
        If oBody IsNot Nothing Then
            oRequest.ContentType = sContentType
            ' ContentLength must be set before GetRequestStream, and the body is written in one
            ' piece.
            oRequest.ContentLength = oBody.Length
            Using oStream As Stream = oRequest.GetRequestStream()
                oStream.Write(oBody, 0, oBody.Length)
            End Using
        End If
        ' GetResponse throws WebException on an error status, so callers see HTTP failures as
        ' exceptions. The reply is read as UTF-8 text.
        Using oResponse As WebResponse = oRequest.GetResponse(), oReader As New StreamReader(oResponse.GetResponseStream(), Encoding.UTF8)
            Return oReader.ReadToEnd()
        End Using
    End Function
End Class

''' <summary>
''' Wraps one JSON file object from the server. Its properties read the fields on each access and
''' keep the connection for link and delete calls.
''' </summary>
Friend Class ShareFile
    Implements iKHShareFile

    Private ReadOnly moConnection As FileShareConnection
    Private ReadOnly moData As JObject

    Friend Sub New(oConnection As FileShareConnection, oData As JObject)
        moConnection = oConnection
        moData = oData
    End Sub

    Public ReadOnly Property KHFileId As String Implements iKHShareFile.KHFileId
        Get
            ' A missing field makes CStr return Nothing rather than throw.
            Return CStr(moData("id"))
        End Get
    End Property

    Public ReadOnly Property KHFileName As String Implements iKHShareFile.KHFileName
        Get
            Return CStr(moData("name"))
        End Get
    End Property

    Public ReadOnly Property KHParentId As String Implements iKHShareFile.KHParentId
        Get
            Return CStr(moData("parentId"))
        End Get
    End Property

    Public ReadOnly Property KHModificationDate As DateTime Implements iKHShareFile.KHModificationDate
        Get
            ' A missing modified field gives DateTime.MinValue.
            Return If(moData("modified") Is Nothing, DateTime.MinValue, CDate(moData("modified")))
        End Get
    End Property

    Public Function KHCreateLink(oRecipients As List(Of FileShareRecipient)) As String Implements iKHShareFile.KHCreateLink
        ' A Nothing recipient list is sent as an empty array. The body has the shape
        ' {"recipients":[{"email","firstName","lastName"}]}.
        Dim oBody As New JObject(New JProperty("recipients", New JArray(
            If(oRecipients, New List(Of FileShareRecipient)).Select(Function(r) New JObject(New JProperty("email", r.Email), New JProperty("firstName", r.FirstName), New JProperty("lastName", r.LastName))))))
        Dim oLink As JObject = JObject.Parse(moConnection.Send("POST", "/api/files/" & Uri.EscapeDataString(KHFileId) & "/links", Encoding.UTF8.GetBytes(oBody.ToString()), "application/json", True))
        ' A reply without url yields "".
        Return If(CStr(oLink("url")), String.Empty)
    End Function

    Public Sub KHDelete() Implements iKHShareFile.KHDelete
        ' The server's reply to the delete is read and discarded.
        moConnection.Send("DELETE", "/api/files/" & Uri.EscapeDataString(KHFileId), Nothing, Nothing, True)
    End Sub
End Class

''' <summary>
''' Wraps one JSON folder object; the files it lists share this folder's connection.
''' </summary>
Friend Class ShareFolder
    Implements iKHShareFolder

    Private ReadOnly moConnection As FileShareConnection
    Private ReadOnly moData As JObject

    Friend Sub New(oConnection As FileShareConnection, oData As JObject)
        moConnection = oConnection
        moData = oData
    End Sub

    Public ReadOnly Property KHCanUpload As Boolean Implements iKHShareFolder.KHCanUpload
        Get
            ' A missing canUpload field counts as False.
            Return moData("canUpload") IsNot Nothing AndAlso CBool(moData("canUpload"))
        End Get
    End Property

    Public ReadOnly Property KHFiles As List(Of iKHShareFile) Implements iKHShareFolder.KHFiles
        Get
            ' TryCast means that a missing or non-array files field gives an empty list instead of
            ' an error.
            Dim oFiles As JArray = TryCast(moData("files"), JArray)
            If oFiles Is Nothing Then Return New List(Of iKHShareFile)
            Return oFiles.Select(Function(o) CType(New ShareFile(moConnection, CType(o, JObject)), iKHShareFile)).ToList()
        End Get
    End Property
End Class
