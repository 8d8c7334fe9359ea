Imports System.Net
Imports System.Text
Imports AzureMasterApi
Imports KHAzureAuthentication
Imports Newtonsoft.Json
Imports Xunit

' The sign-in windows (Evlavel365Authentication, Evlavel365OTP) and AzureAuthentication hold WPF types, which
' Mono cannot load; these tests run the request and reply shapes those windows send and read, in the same
' order and with the same JsonConvert calls, against the master/tenant API stand-in.
Public Class KHAzureAuthenticationTests
    ''' <summary>
    ''' The server is started with this string, and GetTenantDetails must later return it unchanged.
    ''' </summary>
    Private Const sConnection As String = "Server=tcp:db.local,1433;Initial Catalog=kh;User ID=khuser;Password=pw;"

    ''' <summary>
    ''' Sends one request and returns the reply body as text. A JSON body is written as UTF-8 only
    ''' when sBody is given, and a bearer header is added only when sToken is given. A status
    ''' outside success makes GetResponse throw WebException, and the wrong-PIN check at the end
    ''' depends on that.
    ''' </summary>
    Private Shared Function Call_(sUrl As String, sMethod As String, sBody As String, Optional sToken As String = Nothing) As String
        Dim oRequest As HttpWebRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
        oRequest.Method = sMethod
        If sToken IsNot Nothing Then oRequest.Headers.Add("Authorization", "Bearer " & sToken)
        If sBody IsNot Nothing Then
            oRequest.ContentType = "application/json"
            Dim b As Byte() = Encoding.UTF8.GetBytes(sBody)
            Using s As IO.Stream = oRequest.GetRequestStream() : s.Write(b, 0, b.Length) : End Using
        End If
        Using oResponse As WebResponse = oRequest.GetResponse(), r As New IO.StreamReader(oResponse.GetResponseStream())
            Return r.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub PasswordSignIn_WithOneTimeCode_ReachesTenantConnectionAndPinSignIn()
        ' Port 0 has the system pick a free loopback port. The listener is stopped at once so that
        ' the server can bind that port.
        Dim oPort As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oPort.Start()
        Dim nPort As Integer = CType(oPort.LocalEndpoint, IPEndPoint).Port
        oPort.Stop()
        Dim oServer As New AzureMasterServer(New ServerSettings With {.Port = nPort, .Username = "jane@firm.example", .Password = "s3cret", .ConnectionString = sConnection, .PhoneNo = "0871234567"})
        Dim sCode As String = Nothing
        ' The code the server issues is taken from this event and sent later to
        ' AuthVerifyOTPForKEYHM.
        AddHandler oServer.OneTimeCodeIssued, Sub(u, c) sCode = c
        oServer.Start()
        Try
            ' The trailing slash lets every "api/Account/..." path be appended directly.
            Dim sMaster As String = oServer.Address & "/"
            ' AuthToken with AzureLogin answers 202: AzureLogonDTOResponse carries the one-time-code token.
            Dim sReply As String = Call_(sMaster & "api/Account/AuthToken", "POST", JsonConvert.SerializeObject(New AzureLogin With {.Username = "jane@firm.example", .Password = "s3cret", .DeviceInfo = "KHFramework-(Evlavel)-PC"}))
            Dim oDTO As AzureLogonDTOResponse = JsonConvert.DeserializeObject(Of AzureLogonDTOResponse)(sReply)
            Assert.False(String.IsNullOrEmpty(oDTO.result.OTPAccessToken))
            ' The whole result of the first reply is posted back. The phone number returns masked
            ' to its last three digits: "0871234567" comes back as "*******567".
            Dim oSent As AzureLogonDTOSentResponse = JsonConvert.DeserializeObject(Of AzureLogonDTOSentResponse)(Call_(sMaster & "api/Account/AuthRequestOTPForKEYHM", "POST", JsonConvert.SerializeObject(oDTO.result)))
            Assert.Equal("*******567", oSent.result.PhoneNo)
            ' The OTP token, the username and the captured code go back together. The AccessToken
            ' in the reply is the bearer token for every later call.
            sReply = Call_(sMaster & "api/Account/AuthVerifyOTPForKEYHM", "POST", JsonConvert.SerializeObject(New AzureLogonDTO With {.OTPAccessToken = oDTO.result.OTPAccessToken, .Username = oDTO.result.Username, .OTPCode = sCode}))
            Dim sToken As String = JsonConvert.DeserializeObject(Of AzureLogonResponse)(sReply).result.AccessToken

            Dim oTenants As AzureGetTenantResponse = JsonConvert.DeserializeObject(Of AzureGetTenantResponse)(Call_(sMaster & "api/Account/GetTenantAppDetails", "GET", Nothing, sToken))
            ' Single throws unless exactly one tenant is active. Its WebApiUrl is joined directly
            ' to "api/Account/...".
            Dim oActive As AzureGetTenantResult = oTenants.result.Single(Function(t) t.IsActive)
            Dim oDetails As AzureGetTenantConnectionStringResponse = JsonConvert.DeserializeObject(Of AzureGetTenantConnectionStringResponse)(Call_(oActive.WebApiUrl & "api/Account/GetTenantDetails", "GET", Nothing, sToken))
            Assert.Equal(sConnection, oDetails.ConnectionString)
            Assert.Contains("success", Call_(oActive.WebApiUrl & "api/Account/AddFirewallRule", "POST", """10.0.0.7""", sToken))

            ' SetPINAuthToken for this device, then the PIN sign-in (AzurePINAuthentication) needs no password.
            Call_(sMaster & "api/Account/SetPINAuthToken", "POST", JsonConvert.SerializeObject(New AzureLogonSetPinToken With {.DeviceId = "dev-1", .NewPIN = "2468"}), sToken)
            ' The same AuthToken endpoint takes the PIN shape in place of the password shape. It
            ' succeeds only after SetPINAuthToken has stored that PIN for "dev-1".
            sReply = Call_(sMaster & "api/Account/AuthToken", "POST", JsonConvert.SerializeObject(New AzurePINAuthentication With {.Username = "jane@firm.example", .DeviceId = "dev-1", .Pin = "2468"}))
            Assert.False(String.IsNullOrEmpty(JsonConvert.DeserializeObject(Of AzureLogonResponse)(sReply).result.AccessToken))
            ' A wrong PIN gets a 401. GetResponse raises it as WebException, and the status is
            ' read from ex.Response.
            Dim ex As WebException = Assert.Throws(Of WebException)(Function() Call_(sMaster & "api/Account/AuthToken", "POST", JsonConvert.SerializeObject(New AzurePINAuthentication With {.Username = "jane@firm.example", .DeviceId = "dev-1", .Pin = "1111"})))
            Assert.Equal(HttpStatusCode.Unauthorized, CType(ex.Response, HttpWebResponse).StatusCode)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            oServer.Stop()
        End Try
    End Sub
End Class
