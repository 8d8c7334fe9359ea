' Stand-in for the sign-in master and tenant web API that KHAzureAuthentication calls, served by HttpListener on 127.0.0.1 only.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>What the stand-in is configured with: its port, its one account and its one tenant.</summary>
Public Class ServerSettings
    Public Property Port As Integer
    Public Property Username As String
    Public Property Password As String
    ''' <summary>The tenant's SQL connection string, handed out base64-encoded.</summary>
    Public Property ConnectionString As String
    Public Property TenantCode As String = "T1"
    ''' <summary>When set, a password sign-in needs a one-time code "sent" to this number.</summary>
    Public Property PhoneNo As String = String.Empty
    ''' <summary>Seconds a token stays valid.</summary>
    Public Property MaxAge As Integer = 3600
End Class

''' <summary>
''' Master endpoints under /api/Account/: AuthToken, AuthRequestOTPForKEYHM, AuthVerifyOTPForKEYHM,
''' GetTenantAppDetails and SetPINAuthToken. Tenant endpoints under /tenants/{code}/api/Account/:
''' GetTenantDetails and AddFirewallRule. Replies are {"statusText":...,"result":...}.
''' </summary>
Public Class AzureMasterServer
    Private ReadOnly moSettings As ServerSettings
    Private ReadOnly moListener As New HttpListener
    Private ReadOnly moLock As New Object
    Private ReadOnly moTokens As New Dictionary(Of String, Date)
    ''' <summary>One-time-code tokens waiting for their code (Nothing until a code is requested).</summary>
    Private ReadOnly moPendingOTP As New Dictionary(Of String, String)
    ''' <summary>PIN per device id, set through SetPINAuthToken.</summary>
    Private ReadOnly moPins As New Dictionary(Of String, String)
    Private ReadOnly moFirewall As New List(Of String)
    Private ReadOnly moRandom As New Random
    Private moThread As Threading.Thread

    Public Event OneTimeCodeIssued(sUsername As String, sCode As String)

    Public Sub New(oSettings As ServerSettings)
        moSettings = oSettings
        moListener.Prefixes.Add(Address & "/")
    End Sub

    Public ReadOnly Property Address As String
        Get
            Return "http://127.0.0.1:" & moSettings.Port.ToString
        End Get
    End Property

    ''' <summary>IP addresses added through AddFirewallRule.</summary>
    Public ReadOnly Property FirewallRules As List(Of String)
        Get
            SyncLock moLock
                Return New List(Of String)(moFirewall)
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        moListener.Start()
        moThread = New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        moThread.Start()
    End Sub

    Public Sub [Stop]()
        Try
            moListener.Stop()
            moListener.Close()
        Catch
        End Try
    End Sub

    Private Sub Listen()
        Do While moListener.IsListening
            Dim oContext As HttpListenerContext
            Try
                oContext = moListener.GetContext()
            Catch
                Exit Do
            End Try
            Try
                Handle(oContext)
            Catch ex As Exception
                Try
                    Send(oContext, 500, ex.Message, Nothing)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(c As HttpListenerContext)
        Dim sPath As String = c.Request.Url.AbsolutePath.TrimEnd("/"c)
        Dim sMethod As String = c.Request.HttpMethod.ToUpperInvariant
        Dim sBody As String
        Using oReader As New IO.StreamReader(c.Request.InputStream, Encoding.UTF8)
            sBody = oReader.ReadToEnd
        End Using
        Dim sTenant As String = "/tenants/" & moSettings.TenantCode & "/api/Account/"

        Select Case True
            Case sMethod = "POST" AndAlso sPath = "/api/Account/AuthToken"
                AuthToken(c, ParseObject(sBody))
            Case sMethod = "POST" AndAlso sPath = "/api/Account/AuthRequestOTPForKEYHM"
                RequestOTP(c, ParseObject(sBody))
            Case sMethod = "POST" AndAlso sPath = "/api/Account/AuthVerifyOTPForKEYHM"
                VerifyOTP(c, ParseObject(sBody))
            Case Not sPath.StartsWith("/api/Account/") AndAlso Not sPath.StartsWith(sTenant)
                Send(c, 404, "No such endpoint", Nothing)
            Case UserOfToken(c.Request) Is Nothing
                Send(c, 401, "Unauthorized", Nothing)
            Case sMethod = "GET" AndAlso sPath = "/api/Account/GetTenantAppDetails"
                Dim oTenant As New JObject From {{"Name", moSettings.TenantCode}, {"Description", moSettings.TenantCode}, {"TenantCode", moSettings.TenantCode}, {"IsActive", True},
                    {"WebApiUrl", Address & "/tenants/" & moSettings.TenantCode & "/"}, {"WebAppUrl", Address & "/tenants/" & moSettings.TenantCode & "/app/"}, {"RestApiVersion", Nothing}}
                Send(c, 200, "Success", New JArray(oTenant))
            Case sMethod = "POST" AndAlso sPath = "/api/Account/SetPINAuthToken"
                Dim oBody As JObject = ParseObject(sBody)
                Dim sDevice As String = Text(oBody, "DeviceId")
                Dim sPin As String = Text(oBody, "NewPIN")
                If String.IsNullOrEmpty(sDevice) OrElse String.IsNullOrEmpty(sPin) Then
                    Send(c, 400, "DeviceId and NewPIN are needed", Nothing)
                    Return
                End If
                SyncLock moLock
                    moPins(sDevice) = sPin
                End SyncLock
                Send(c, 200, "Success", True)
            Case sMethod = "GET" AndAlso sPath = sTenant & "GetTenantDetails"
                Send(c, 200, "Success", Convert.ToBase64String(Encoding.UTF8.GetBytes(moSettings.ConnectionString)))
            Case sMethod = "POST" AndAlso sPath = sTenant & "AddFirewallRule"
                Dim sIP As String = Nothing
                Try
                    sIP = JsonConvert.DeserializeObject(Of String)(sBody)
                Catch
                End Try
                Dim oIP As IPAddress = Nothing
                If Not IPAddress.TryParse(If(sIP, String.Empty), oIP) Then
                    Send(c, 400, "Invalid IP address", Nothing)
                    Return
                End If
                SyncLock moLock
                    If Not moFirewall.Contains(oIP.ToString) Then moFirewall.Add(oIP.ToString)
                End SyncLock
                Send(c, 200, "success", oIP.ToString)
            Case Else
                Send(c, 404, "No such endpoint", Nothing)
        End Select
    End Sub

    ''' <summary>A password sign-in (AzureLogin) or a PIN sign-in (AzurePINAuthentication).</summary>
    Private Sub AuthToken(c As HttpListenerContext, oBody As JObject)
        Dim sUser As String = Text(oBody, "Username")
        Dim bUserFits As Boolean = String.Equals(sUser, moSettings.Username, StringComparison.OrdinalIgnoreCase)
        If Not String.IsNullOrEmpty(Text(oBody, "Password")) Then
            If Not bUserFits OrElse Text(oBody, "Password") <> moSettings.Password Then
                Send(c, 401, "Invalid username or password", Nothing)
            ElseIf String.IsNullOrEmpty(moSettings.PhoneNo) Then
                SendToken(c)
            Else
                Dim sOTPToken As String = Guid.NewGuid.ToString("N")
                SyncLock moLock
                    moPendingOTP(sOTPToken) = Nothing
                End SyncLock
                Send(c, 202, "One-time code required", New JObject From {{"Username", moSettings.Username}, {"OTPAccessToken", sOTPToken}})
            End If
            Return
        End If
        Dim sPin As String = Nothing
        SyncLock moLock
            moPins.TryGetValue(If(Text(oBody, "DeviceId"), String.Empty), sPin)
        End SyncLock
        If bUserFits AndAlso sPin IsNot Nothing AndAlso sPin = Text(oBody, "Pin") Then
            SendToken(c)
        Else
            Send(c, 401, "Invalid PIN", Nothing)
        End If
    End Sub

    Private Sub RequestOTP(c As HttpListenerContext, oBody As JObject)
        Dim sOTPToken As String = If(Text(oBody, "OTPAccessToken"), String.Empty)
        Dim sCode As String
        SyncLock moLock
            If Not moPendingOTP.ContainsKey(sOTPToken) Then
                Send(c, 401, "Unknown one-time code token", Nothing)
                Return
            End If
            sCode = moRandom.Next(0, 1000000).ToString("000000")
            moPendingOTP(sOTPToken) = sCode
        End SyncLock
        RaiseEvent OneTimeCodeIssued(moSettings.Username, sCode)
        Dim sPhone As String = moSettings.PhoneNo
        If sPhone.Length > 3 Then sPhone = New String("*"c, sPhone.Length - 3) & sPhone.Substring(sPhone.Length - 3)
        Send(c, 200, "Success", New JObject From {{"AccessToken", Nothing}, {"RefreshToken", Nothing}, {"PhoneNo", sPhone}})
    End Sub

    Private Sub VerifyOTP(c As HttpListenerContext, oBody As JObject)
        Dim sOTPToken As String = If(Text(oBody, "OTPAccessToken"), String.Empty)
        Dim sCode As String = Nothing
        SyncLock moLock
            moPendingOTP.TryGetValue(sOTPToken, sCode)
            If sCode IsNot Nothing AndAlso sCode = Text(oBody, "OTPCode") AndAlso String.Equals(Text(oBody, "Username"), moSettings.Username, StringComparison.OrdinalIgnoreCase) Then
                moPendingOTP.Remove(sOTPToken)
            Else
                sCode = Nothing
            End If
        End SyncLock
        If sCode Is Nothing Then
            Send(c, 401, "Invalid one-time code", Nothing)
        Else
            SendToken(c)
        End If
    End Sub

    Private Sub SendToken(c As HttpListenerContext)
        Dim sToken As String = Guid.NewGuid.ToString("N")
        SyncLock moLock
            moTokens(sToken) = Date.UtcNow.AddSeconds(moSettings.MaxAge)
        End SyncLock
        Send(c, 200, "Success", New JObject From {{"AccessToken", sToken}, {"RefreshToken", Guid.NewGuid.ToString("N")}, {"PhoneNo", Nothing}})
    End Sub

    ''' <summary>The account name when the request carries a live Bearer token, else Nothing.</summary>
    Private Function UserOfToken(oRequest As HttpListenerRequest) As String
        Dim sHeader As String = If(oRequest.Headers("Authorization"), String.Empty)
        If Not sHeader.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Dim dExpiry As Date
        SyncLock moLock
            If moTokens.TryGetValue(sHeader.Substring(7).Trim, dExpiry) AndAlso dExpiry > Date.UtcNow Then Return moSettings.Username
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function ParseObject(sBody As String) As JObject
        Try
            Return JObject.Parse(sBody)
        Catch
            Return New JObject
        End Try
    End Function

    Private Shared Function Text(oBody As JObject, sName As String) As String
        Dim oToken As JToken = oBody(sName)
        If oToken Is Nothing OrElse oToken.Type = JTokenType.Null Then Return Nothing
        Return oToken.ToString
    End Function

    Private Shared Sub Send(c As HttpListenerContext, nStatus As Integer, sStatusText As String, oResult As Object)
        Dim oReply As New JObject From {{"statusText", sStatusText}, {"result", If(oResult Is Nothing, JValue.CreateNull, JToken.FromObject(oResult))}}
        Dim bBytes As Byte() = Encoding.UTF8.GetBytes(oReply.ToString(Formatting.None))
        c.Response.StatusCode = nStatus
        c.Response.ContentType = "application/json; charset=utf-8"
        c.Response.ContentLength64 = bBytes.Length
        c.Response.OutputStream.Write(bBytes, 0, bBytes.Length)
        c.Response.OutputStream.Close()
    End Sub
End Class
