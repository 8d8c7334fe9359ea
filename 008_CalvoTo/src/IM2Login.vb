''' <summary>
''' Logs in to a REST server and keeps the resulting token as shared state that the rest of the
''' program reads through CurrentAuthentication. Login sends a JSON PUT of user_id and password to
''' the v1 network-login endpoint. LoginOauth posts a password-grant form to the OAuth token
''' endpoint and then fetches the customer ID that v2 URLs need. Both store the server, database and
''' credentials in shared fields, so CurrentAuthentication can repeat the matching login once the
''' cached cIM2Authentication passes its logoff time, with RESTAPIVersion choosing the path.
''' cIM2User and cIM2Authentication are the deserialization targets, and the authentication object
''' also builds base URLs and reports expiry.
''' </summary>
Public Class cIM2Login
    ''' <summary>
    ''' Shared login result read by CurrentAuthentication; only a successfully deserialized response
    ''' replaces it, so a failed request leaves the earlier value in place unless an exception
    ''' handler clears it.
    ''' </summary>
    Private Shared moCurrentAuthentication As cIM2Authentication
    ''' <summary>
    ''' Nothing until a login has run; CurrentAuthentication then returns Nothing rather than
    ''' attempting a login.
    ''' </summary>
    Private Shared msCurrentServer As String
    Friend Shared msCurrentDatabase As String
    Private Shared msCurrentUser As String
    Private Shared msCurrentPassword As String
    ''' <summary>
    ''' These start empty so the re-login in CurrentAuthentication passes strings rather than
    ''' Nothing, and LoginOauth only overwrites name and email with non-empty values.
    ''' </summary>
    Private Shared msCurrentUserName As String = String.Empty
    Private Shared msCurrentUserEmail As String = String.Empty
    Private Shared msClientID As String = String.Empty
    Private Shared msClientSecret As String = String.Empty

    ''' <summary>
    ''' Value 2 selects the OAuth login, a one-day default token lifetime and customer-scoped v2
    ''' base URLs; any other value uses the v1 session login.
    ''' </summary>
    Private Shared _RESTAPIVersion As Integer
    ''' <summary>
    ''' Instance fields back the public properties that JavaScriptSerializer writes into Login's
    ''' request body.
    ''' </summary>
    Private _user_id As String
    Private _password As String
    Private _user_name As String
    Private _user_email As String
    Public Shared ReadOnly Property CurrentAuthentication() As cIM2Authentication
        Get
            ' Logs in again when nothing is cached or the cached token has reached its logoff
            ' time; otherwise the cached object is returned with no request.
            If moCurrentAuthentication Is Nothing OrElse moCurrentAuthentication.GetLogoffTime() <= Date.Now Then
                Try
                    If msCurrentServer Is Nothing Then Return Nothing
                    'need to login
                    Dim login As New cIM2Login
                    login.user_id = msCurrentUser
                    login.password = msCurrentPassword
                    ' The stored name, email and client values from the last LoginOauth are reused
                    ' here.
                    If _RESTAPIVersion = 2 Then
                        login.LoginOauth(msCurrentServer, msCurrentDatabase, msCurrentUserName, msCurrentUserEmail, msClientID, msClientSecret)
                    Else
                        login.Login(msCurrentServer, msCurrentDatabase)
                    End If
                    ' Any exception here, including one from a login that left no authentication,
                    ' is swallowed; the check below decides the result.
                    moCurrentAuthentication.SetServer(msCurrentServer)
                Catch ex As Exception

                End Try
                ' The new object is returned only when it is present and not already expired, so a
                ' failed re-login yields Nothing.
                If moCurrentAuthentication IsNot Nothing AndAlso moCurrentAuthentication.GetLogoffTime() > Date.Now Then
                    Return moCurrentAuthentication
                End If
                Return Nothing
            Else
                Return moCurrentAuthentication
            End If

        End Get
    End Property
    Public Shared Property RESTAPIVersion As Integer
        Get
            Return _RESTAPIVersion
        End Get
        Set(value As Integer)
            _RESTAPIVersion = value
        End Set
    End Property
    Public Property user_id As String
        Get
            Return _user_id
        End Get
        Set(ByVal value As String)
            _user_id = value
        End Set
    End Property
    Public Property password As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property
    Public Property user_name As String
        Get
            Return _user_name
        End Get
        Set(ByVal value As String)
            _user_name = value
        End Set
    End Property
    Public Property user_email As String
        Get
            Return _user_email
        End Get
        Set(ByVal value As String)
            _user_email = value
        End Set
    End Property
    Private msErrorText As String
    ''' <summary>
    ''' Separates no error (Nothing, giving an empty string) from an error recorded with empty text,
    ''' which reads as unknown error.
    ''' </summary>
    Public Function GetErrorText() As String
        If msErrorText Is Nothing Then
            Return String.Empty
        End If
        If String.IsNullOrEmpty(msErrorText) Then
            Return "unknown error"
        End If
        Return msErrorText
    End Function
    Public Sub Login(ByVal sServer As String, ByVal sDatabase As String)

        Dim oRequest As System.Net.HttpWebRequest = Nothing
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim oAuthentication As cIM2Authentication = Nothing
        ' Reset first so an earlier failure is not reported after this call.
        msErrorText = Nothing
        ' Stored in shared fields so CurrentAuthentication can repeat this login once the token
        ' expires.
        msCurrentServer = sServer
        msCurrentDatabase = sDatabase
        msCurrentUser = user_id
        msCurrentPassword = password
        ' Set process-wide before the request, so it affects every later connection made through
        ' ServicePointManager.
        System.Net.ServicePointManager.SecurityProtocol = &H3FC0

        Try
            oRequest = System.Net.WebRequest.Create(sServer & "/api/v1/session/network-login")

            oRequest.Method = "PUT"

            Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
            Dim sJSON As String

            ' A fresh instance is serialized so only the credentials are set; its other public
            ' properties stay Nothing.
            Dim login As New cIM2Login
            login.user_id = user_id
            login.password = password

            sJSON = js.Serialize(login)

            'write the post data to the request.
            Dim oWriter As IO.Stream
            Dim postBytes() As Byte
            postBytes = System.Text.Encoding.UTF8.GetBytes(sJSON)
            ' ContentLength must be set before GetRequestStream and must match the UTF-8 byte
            ' count, not the string length.
            oRequest.ContentLength = postBytes.Length
            oRequest.ContentType = "application/json"

            oWriter = oRequest.GetRequestStream()
            oWriter.Write(postBytes, 0, postBytes.Length)
            oWriter.Close()

            Try
                ' A failed request records the error and continues with no response, so no
                ' authentication is produced; closing the error response releases its connection.
                oResponse = oRequest.GetResponse()
            Catch ex As Exception
                msErrorText = "Error performing request: " & ex.Message
                If TypeOf ex Is System.Net.WebException AndAlso DirectCast(ex, System.Net.WebException).Response IsNot Nothing Then DirectCast(ex, System.Net.WebException).Response.Close()
            End Try
            If Not oResponse Is Nothing Then
                Dim reader As New IO.StreamReader(oResponse.GetResponseStream)
                Dim sResult As String = reader.ReadToEnd
                reader.Dispose()
                ' Renames the hyphenated JSON key so JavaScriptSerializer can bind it to the
                ' XAuthToken property, since a property name cannot contain a hyphen.
                sResult = sResult.Replace("X-Auth-Token", "XAuthToken")
                'de-serialize into authentication object
                oAuthentication = js.Deserialize(Of cIM2Authentication)(sResult)
            End If

        Catch ex As Exception
            ' Any other failure clears the shared authentication, unlike a failed request above,
            ' which leaves it unchanged.
            moCurrentAuthentication = Nothing
            msErrorText = ex.Message
        Finally
            ' Each cleanup step has its own Try so one failing close does not skip the rest.
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    If Not oResponse.GetResponseStream Is Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    ' Calling Dispose through Object is late-bound; any failure is ignored.
                    Dim oDisposable As Object = oResponse
                    Try
                        oDisposable.Dispose()
                    Catch ex As Exception
                    End Try
                    oDisposable = Nothing
                Catch ex As Exception

                End Try

                oResponse = Nothing
            End If
        End Try
        ' Only a deserialized response replaces the shared authentication, and its server URL is
        ' recorded so Server and BaseURL work.
        If Not oAuthentication Is Nothing Then
            moCurrentAuthentication = oAuthentication
            Try
                moCurrentAuthentication.SetServer(msCurrentServer)
            Catch ex As Exception
                moCurrentAuthentication = Nothing
                msErrorText = ex.Message
            End Try
        End If
    End Sub
    ''' <summary>
    ''' On success this also fetches the customer ID, which needs the new authentication already
    ''' stored and unexpired.
    ''' </summary>
    Public Sub LoginOauth(ByVal sServer As String, ByVal sDatabase As String, ByVal sUserName As String, ByVal sUserEmail As String, ByVal sClientID As String, ByVal sClientSecret As String)

        msErrorText = Nothing
        msCurrentServer = sServer
        msCurrentDatabase = sDatabase
        msCurrentUser = user_id
        msCurrentPassword = password
        msClientID = sClientID
        msClientSecret = sClientSecret
        ' Empty arguments keep the earlier name and email, so the re-login in
        ' CurrentAuthentication, which passes the stored values back, does not blank them.
        If Not String.IsNullOrEmpty(sUserName) Then msCurrentUserName = sUserName
        If Not String.IsNullOrEmpty(sUserEmail) Then msCurrentUserEmail = sUserEmail
        System.Net.ServicePointManager.SecurityProtocol = &H3FC0

        Dim sURL As String = sServer & "/auth/oauth2/token"
        Dim poURI = New System.Uri(sURL)

        ' Sent as form-encoded fields; the credentials come from user_id and password set on this
        ' instance before the call.
        Dim oDictionary = New Dictionary(Of String, String)() From
            {
                {"username", msCurrentUser},
                {"password", msCurrentPassword},
                {"grant_type", "password"},
                {"client_secret", msClientSecret},
                {"client_id", msClientID}
            }

        Dim sJSON As String = String.Empty
        Dim oClient As Net.Http.HttpClient = Nothing

        Dim oTask As System.Threading.Tasks.Task(Of String) = Nothing

        Dim oResponse As Net.Http.HttpResponseMessage = Nothing
        Dim sResult As String = String.Empty
        Dim js As System.Web.Script.Serialization.JavaScriptSerializer
        Dim oAuthentication As cIM2Authentication = Nothing

        js = New System.Web.Script.Serialization.JavaScriptSerializer()

        Try
            oClient = New Net.Http.HttpClient()

            ' Blocks on the async call so the method stays synchronous for its callers.
            oResponse = oClient.PostAsync(poURI, New System.Net.Http.FormUrlEncodedContent(oDictionary)).GetAwaiter().GetResult()
            ' A failed status or an exception leaves oAuthentication Nothing. Only an exception
            ' records error text.
            If oResponse.IsSuccessStatusCode Then
                oTask = oResponse.Content.ReadAsStringAsync()
                oTask.Wait()
                sJSON = oTask.Result

                ' The token response's access_token lands in XAuthToken through the access_token
                ' property, whose setter ignores empty values.
                oAuthentication = js.Deserialize(Of cIM2Authentication)(sJSON)

                oAuthentication.SetServer(msCurrentServer)
                ' The user is built from stored values, not from the response.
                oAuthentication.user = New cIM2User
                oAuthentication.user.user_id = msCurrentUser
                oAuthentication.user.full_name = msCurrentUserName
                oAuthentication.user.email = msCurrentUserEmail

            End If

        Catch ex As Exception
            msErrorText = ex.Message
        Finally

            If Not oTask Is Nothing Then

                Try
                    oTask.Dispose()
                Catch ex As Exception

                End Try
                oTask = Nothing
            End If
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Dispose()
                Catch ex As Exception

                End Try
                oResponse = Nothing
            End If
            If Not oClient Is Nothing Then
                Try
                    oClient.Dispose()
                Catch ex As Exception

                End Try
                oClient = Nothing
            End If

        End Try
        ' SetServer is repeated on the stored object; a failure clears it and records the message.
        If Not oAuthentication Is Nothing Then
            moCurrentAuthentication = oAuthentication
            Try
                moCurrentAuthentication.SetServer(msCurrentServer)
            Catch ex As Exception
                moCurrentAuthentication = Nothing
                msErrorText = ex.Message
            End Try

            ' Must follow the assignment above: CustomerID reads CurrentAuthentication, which
            ' returns the new object only while it is unexpired, and under version 2 the shared ID
            ' feeds BaseURL.
            cIM2Authentication.mnCustomerID = CustomerID()
        End If


    End Sub
    ''' <summary>
    ''' Reads the customer ID from the /api response with the current token; a failed request or a
    ''' missing or unparseable value gives 0.
    ''' </summary>
    Private Shared Function CustomerID() As Integer

        Dim oRequest As System.Net.HttpWebRequest
        Dim oResponse As System.Net.HttpWebResponse = Nothing
        Dim nCustomerID As Integer = 0

        Try

            oRequest = System.Net.WebRequest.Create(CurrentAuthentication.Server & "/api")


            ' The token goes in the X-Auth-Token header for both login paths.
            oRequest.Headers.Add("X-Auth-Token", CurrentAuthentication.XAuthToken)

            ' Enable GET response
            oRequest.Method = "GET"

            Try
                oResponse = oRequest.GetResponse()
            Catch ex As Exception
                If TypeOf ex Is System.Net.WebException AndAlso DirectCast(ex, System.Net.WebException).Response IsNot Nothing Then DirectCast(ex, System.Net.WebException).Response.Close()
                ' The Finally block still runs after this early return.
                Return 0
            End Try
            If Not oResponse Is Nothing Then
                Dim reader As New IO.StreamReader(oResponse.GetResponseStream)
                Dim sResult As String = reader.ReadToEnd
                'simple text search instead of JSON deserialization
                'looks for the prefix "customer_id": and reads the value up to the next comma

                If sResult.IndexOf("customer_id") > -1 Then
                    ' Skips the 11-character key plus its closing quote and colon. For
                    ' {"customer_id": 42, "name": ...} the key starts at 2, so text from 15 is "
                    ' 42, "name"...", which is cut at the comma to " 42" and trimmed to 42.
                    sResult = sResult.Substring(sResult.IndexOf("customer_id") + 13)
                    ' Without a following comma, the whole remainder is used. Quotes, spaces and
                    ' closing brackets are trimmed, and a value that does not parse gives 0.
                    If sResult.IndexOf(",") > -1 Then
                        sResult = sResult.Substring(0, sResult.IndexOf(","))
                    End If
                    If Not String.IsNullOrEmpty(sResult) Then
                        Integer.TryParse(sResult.Trim(New Char() {" "c, """"c, "}"c, "]"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}), nCustomerID)
                    End If
                End If

                reader.Dispose()

            End If
        Finally
            ' Same cleanup as in Login, each step isolated so one failure does not skip the rest.
            If Not oResponse Is Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    If Not oResponse.GetResponseStream Is Nothing Then
                        Try
                            oResponse.GetResponseStream.Close()
                        Catch
                        End Try
                        Try
                            oResponse.GetResponseStream.Dispose()
                        Catch
                        End Try
                    End If
                Catch ex As Exception

                End Try
                Try
                    Dim oDisposable As Object = oResponse
                    Try
                        oDisposable.Dispose()
                    Catch ex As Exception
                    End Try
                    oDisposable = Nothing
                Catch ex As Exception

                End Try

                oResponse = Nothing
            End If
        End Try
        Return nCustomerID

    End Function


End Class
''' <summary>
''' Holds the user attached to an authentication; LoginOauth fills it from stored values, and
''' DeserialiseFromJSON from a parsed dictionary.
''' </summary>
Public Class cIM2User
    Private _email As String
    Private _full_name As String
    Private _user_id As String

    Public Property email As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    Public Property full_name As String
        Get
            Return _full_name
        End Get
        Set(ByVal value As String)
            _full_name = value
        End Set
    End Property

    Public Property user_id As String
        Get
            Return _user_id
        End Get
        Set(ByVal value As String)
            _user_id = value
        End Set
    End Property
    ''' <summary>
    ''' Copies only the email, full_name and user_id keys as strings; the user key and any other key
    ''' are ignored, and missing keys leave the property Nothing.
    ''' </summary>
    Friend Shared Function DeserialiseFromJSON(ByVal oJSON As Dictionary(Of String, Object)) As cIM2User
        Dim oUser As cIM2User = New cIM2User

        For Each item In oJSON

            Select Case item.Key
                Case "email"
                    oUser.email = item.Value.ToString

                Case "full_name"
                    oUser.full_name = item.Value.ToString

                Case "user_id"
                    oUser.user_id = item.Value.ToString

                Case "user"

                Case Else

            End Select

        Next

        Return oUser

    End Function

End Class
''' <summary>
''' Login token plus its lifetime; expiry is measured from when the object is created, not from any
''' time in the response.
''' </summary>
Public Class cIM2Authentication
    Private _XAuthToken As String
    Private _max_age As Integer
    Private _persona As String
    Private _user As cIM2User

    ''' <summary>
    ''' Set at construction, which for a login is when the response is deserialized.
    ''' </summary>
    Private mdLoggedInAt As Date = Now
    Private msServerURL As String
    ''' <summary>
    ''' Shared across instances: LoginOauth sets it and the v2 URLs use it, and until then it is 0.
    ''' </summary>
    Friend Shared mnCustomerID As Integer = 0
    Public Property XAuthToken As String
        Get
            Return _XAuthToken
        End Get
        Set(ByVal value As String)
            _XAuthToken = value
        End Set
    End Property

    Public Property max_age As Integer
        Get
            Return _max_age
        End Get
        Set(ByVal value As Integer)
            _max_age = value
        End Set
    End Property

    Public Property persona As String
        Get
            Return _persona
        End Get
        Set(ByVal value As String)
            _persona = value
        End Set
    End Property

    Public Property user As cIM2User
        Get
            Return _user
        End Get
        Set(ByVal value As cIM2User)
            _user = value
        End Set
    End Property
    ''' <summary>
    ''' Alias of XAuthToken that lets an OAuth access_token field fill the token; empty values are
    ''' ignored so they cannot clear a token already set.
    ''' </summary>
    Public Property access_token As String
        Get
            Return XAuthToken
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                XAuthToken = value
            End If

        End Set
    End Property
    ''' <summary>
    ''' The parameter is untyped, so it takes Object; the server is never part of the JSON, so each
    ''' login sets it after deserializing.
    ''' </summary>
    Friend Sub SetServer(ByVal sServerURL)
        msServerURL = sServerURL
    End Sub
    Public Function Server() As String
        If String.IsNullOrEmpty(msServerURL) Then
            Return String.Empty
        End If
        Return msServerURL
    End Function
    ''' <summary>
    ''' Under version 2 the base is customer-scoped: server S and customer 5 give
    ''' S/api/v2/customers/5, otherwise S/api/v1. An unset server gives an empty string.
    ''' </summary>
    Public Function BaseURL() As String
        If String.IsNullOrEmpty(msServerURL) Then
            Return String.Empty
        End If
        If cIM2Login.RESTAPIVersion = 2 Then
            Return msServerURL & "/api/v2/customers/" & mnCustomerID.ToString
        End If
        Return msServerURL & "/api/v1"
    End Function
    Public Function BaseURLV2() As String
        If String.IsNullOrEmpty(msServerURL) Then
            Return String.Empty
        End If

        ' Always v2, whatever RESTAPIVersion is.
        Return msServerURL & "/api/v2/customers/" & mnCustomerID.ToString
    End Function
    ''' <summary>
    ''' Matches the raw X-Auth-Token key directly, unlike the text rename in Login; max_age goes
    ''' through CInt and user is parsed as a nested dictionary.
    ''' </summary>
    Friend Shared Function DeserialiseFromJSON(ByVal oJSON As Dictionary(Of String, Object)) As cIM2Authentication
        Dim oAuth As New cIM2Authentication

        For Each item In oJSON

            Select Case item.Key
                Case "X-Auth-Token"
                    oAuth.XAuthToken = item.Value.ToString
                Case "max_age"
                    oAuth.max_age = CInt(item.Value)
                Case "persona"
                    oAuth.persona = item.Value.ToString
                Case "user"
                    oAuth.user = cIM2User.DeserialiseFromJSON(CType(item.Value, Dictionary(Of String, Object)))
                Case Else
            End Select
        Next
        Return oAuth
    End Function
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Under version 2 a max_age of 0 is replaced by 86400 seconds and kept on the object. Example:
    ''' max_age 3600 gives one hour after mdLoggedInAt.
    ''' </summary>
    Public Function GetLogoffTime() As Date
        If max_age = 0 AndAlso cIM2Login.RESTAPIVersion = 2 Then
            max_age = 86400
        End If
        Return DateAdd(DateInterval.Second, max_age, mdLoggedInAt)
    End Function

    ''' <summary>
    ''' Uses max_age as it stands, so under version 2 it reflects the 86400 default only after
    ''' GetLogoffTime has run.
    ''' </summary>
    Public Function GetTimeLeft() As String
        Dim dateAccessCodeExpires As Date = DateAdd(DateInterval.Second, max_age, mdLoggedInAt)
        Dim dateNow As Date = Now
        If dateNow >= dateAccessCodeExpires Then
            Return "logged off"
        End If
        Dim nLeft As Integer = CInt(DateDiff(DateInterval.Second, dateNow, dateAccessCodeExpires))
        ' Formats the seconds as a time of day from Date.MinValue: 3725 seconds gives 01:02:05,
        ' and a day or more wraps, so 90000 gives 01:00:00.
        Return DateAdd(DateInterval.Second, nLeft, Date.MinValue).ToString("HH:mm:ss")
    End Function
End Class
