' Stand-in for the iManage Work REST server: the endpoints CalvoTo calls, served by HttpListener on 127.0.0.1 only.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>What the stand-in is configured with: where it keeps its data, its port and its one user.</summary>
Public Class ServerSettings
    Public Property DataFolder As String
    Public Property Port As Integer
    Public Property UserId As String
    Public Property Password As String
    Public Property FullName As String = String.Empty
    Public Property Email As String = String.Empty
    Public Property Database As String = "MAIN"
    Public Property CustomerId As Integer = 1
    ''' <summary>Seconds a session token stays valid.</summary>
    Public Property MaxAge As Integer = 3600
End Class

''' <summary>
''' Serves /api/v1/session/network-login, /auth/oauth2/token, /api and, under /api/v1 or
''' /api/v2/customers/{id}/libraries/{db}: workspaces/search (by custom1 and custom2), documents/search, documents/{id}, documents/{id}/checkout,
''' documents/{id}/download, folders/{id}/documents, folders/{id}/subfolders and
''' workspaces/{id}/children. Answers are JSON without whitespace, wrapped as {"data":...}.
''' </summary>
Public Class IManageRestServer
    Private ReadOnly moSettings As ServerSettings
    Private ReadOnly moListener As New HttpListener
    Private ReadOnly moTokens As New Dictionary(Of String, Date)
    Private ReadOnly moJson As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
    Private moThread As Threading.Thread
    Public ReadOnly Property Store As DiskStore

    Public Sub New(oSettings As ServerSettings)
        moSettings = oSettings
        Store = New DiskStore(oSettings.DataFolder, oSettings.Database)
        moListener.Prefixes.Add("http://127.0.0.1:" & oSettings.Port.ToString & "/")
    End Sub

    Public ReadOnly Property Address As String
        Get
            Return "http://127.0.0.1:" & moSettings.Port.ToString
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
                    SendError(oContext, 500, "internal_error", ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub

    Private Sub Handle(c As HttpListenerContext)
        Dim sPath As String = c.Request.Url.AbsolutePath.TrimEnd("/"c)
        Dim sMethod As String = c.Request.HttpMethod.ToUpperInvariant
        Dim bBody As Byte() = ReadBody(c.Request)

        If sPath = "/api/v1/session/network-login" AndAlso sMethod = "PUT" Then
            NetworkLogin(c, bBody)
            Return
        End If
        If sPath = "/auth/oauth2/token" AndAlso sMethod = "POST" Then
            OAuthToken(c, bBody)
            Return
        End If
        If Not Authorised(c.Request) Then
            SendError(c, 401, "unauthorized", "The session token is missing or has expired")
            Return
        End If
        If sPath = "/api" Then
            Dim oUser As New Dictionary(Of String, Object) From {{"customer_id", moSettings.CustomerId}, {"id", moSettings.UserId}}
            SendData(c, 200, New Dictionary(Of String, Object) From {{"user", oUser}})
            Return
        End If

        ' Everything else sits under the version 1 or version 2 library base.
        Dim oParts As New List(Of String)
        For Each s As String In sPath.Split("/"c)
            If s.Length > 0 Then oParts.Add(Uri.UnescapeDataString(s))
        Next
        Dim nSkip As Integer
        If oParts.Count > 2 AndAlso oParts(0) = "api" AndAlso oParts(1) = "v1" Then
            nSkip = 2
        ElseIf oParts.Count > 6 AndAlso oParts(0) = "api" AndAlso oParts(1) = "v2" AndAlso oParts(2) = "customers" AndAlso oParts(4) = "libraries" Then
            If oParts(3) <> moSettings.CustomerId.ToString OrElse Not String.Equals(oParts(5), moSettings.Database, StringComparison.OrdinalIgnoreCase) Then
                SendError(c, 404, "not_found", "Unknown customer or library")
                Return
            End If
            nSkip = 6
        Else
            SendError(c, 404, "not_found", "No such endpoint")
            Return
        End If
        oParts.RemoveRange(0, nSkip)

        Select Case True
            Case oParts.Count = 2 AndAlso oParts(0) = "documents" AndAlso oParts(1) = "search"
                Search(c, bBody)
            Case oParts.Count = 2 AndAlso oParts(0) = "workspaces" AndAlso oParts(1) = "search" AndAlso sMethod = "GET"
                Dim oFound As List(Of Dictionary(Of String, Object)) = Store.FindWorkspaces(c.Request.QueryString("custom1"), c.Request.QueryString("custom2"), moSettings.UserId)
                SendJson(c, 200, New Dictionary(Of String, Object) From {{"data", oFound}, {"total_count", oFound.Count}})
            Case oParts.Count = 2 AndAlso oParts(0) = "documents" AndAlso sMethod = "GET"
                GetDocument(c, oParts(1))
            Case oParts.Count = 3 AndAlso oParts(0) = "documents" AndAlso oParts(2) = "checkout"
                Checkout(c, oParts(1), sMethod, bBody)
            Case oParts.Count = 3 AndAlso oParts(0) = "documents" AndAlso oParts(2) = "download" AndAlso sMethod = "GET"
                Download(c, oParts(1))
            Case oParts.Count = 3 AndAlso oParts(0) = "folders" AndAlso oParts(2) = "documents" AndAlso sMethod = "POST"
                Upload(c, oParts(1), bBody)
            Case oParts.Count = 3 AndAlso ((oParts(0) = "folders" AndAlso oParts(2) = "subfolders") OrElse (oParts(0) = "workspaces" AndAlso oParts(2) = "children")) AndAlso sMethod = "GET"
                ListChildren(c, oParts(1))
            Case Else
                SendError(c, 404, "not_found", "No such endpoint")
        End Select
    End Sub

    Private Function CredentialsFit(sUser As String, sPassword As String) As Boolean
        Return String.Equals(sUser, moSettings.UserId, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(sPassword, moSettings.Password, StringComparison.Ordinal)
    End Function

    Private Function NewToken() As String
        Dim sToken As String = Guid.NewGuid.ToString("N")
        SyncLock moTokens
            moTokens(sToken) = Date.UtcNow.AddSeconds(moSettings.MaxAge)
        End SyncLock
        Return sToken
    End Function

    Private Function Authorised(oRequest As HttpListenerRequest) As Boolean
        Dim sToken As String = oRequest.Headers("X-Auth-Token")
        If String.IsNullOrEmpty(sToken) Then Return False
        SyncLock moTokens
            Return moTokens.ContainsKey(sToken) AndAlso moTokens(sToken) > Date.UtcNow
        End SyncLock
    End Function

    Private Sub NetworkLogin(c As HttpListenerContext, bBody As Byte())
        Dim oLogin As Dictionary(Of String, Object) = Nothing
        Try
            oLogin = moJson.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(bBody))
        Catch
        End Try
        If oLogin Is Nothing OrElse Not CredentialsFit(Text(oLogin, "user_id"), Text(oLogin, "password")) Then
            SendError(c, 401, "unauthorized", "The user id or password is wrong")
            Return
        End If
        Dim o As New Dictionary(Of String, Object)
        o("X-Auth-Token") = NewToken()
        o("max_age") = moSettings.MaxAge
        o("persona") = "user"
        o("user") = UserProfile()
        SendJson(c, 200, o)
    End Sub

    Private Sub OAuthToken(c As HttpListenerContext, bBody As Byte())
        Dim oForm As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(bBody))
        ' The password grant here checks only grant_type, username and password, and ignores any
        ' client_id or client_secret in the form, while the real iManage Work token endpoint also
        ' requires a registered client_id and client_secret for this grant.
        If oForm("grant_type") <> "password" Then
            SendJson(c, 400, New Dictionary(Of String, Object) From {{"error", "unsupported_grant_type"}})
        ElseIf Not CredentialsFit(oForm("username"), oForm("password")) Then
            SendJson(c, 400, New Dictionary(Of String, Object) From {{"error", "invalid_grant"}})
        Else
            SendJson(c, 200, New Dictionary(Of String, Object) From {{"access_token", NewToken()}, {"token_type", "bearer"}, {"expires_in", moSettings.MaxAge}})
        End If
    End Sub

    Private Function UserProfile() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"email", moSettings.Email}, {"full_name", moSettings.FullName}, {"user_id", moSettings.UserId}}
    End Function

    Private Sub Search(c As HttpListenerContext, bBody As Byte())
        ' Version 1 scopes by the query string; version 2 posts a filter on container_id.
        Dim sScope As String = c.Request.QueryString("scope")
        If c.Request.HttpMethod.ToUpperInvariant = "POST" Then
            Dim oBody As Dictionary(Of String, Object) = moJson.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(bBody))
            If oBody IsNot Nothing AndAlso oBody.ContainsKey("filters") Then sScope = Text(CType(oBody("filters"), Dictionary(Of String, Object)), "container_id")
        End If
        Dim sDir As String = Nothing
        If Not String.IsNullOrEmpty(sScope) Then
            sDir = Store.FindContainer(sScope)
            If sDir Is Nothing Then
                SendError(c, 404, "not_found", "No workspace or folder " & sScope)
                Return
            End If
        End If
        Dim oAll As List(Of Dictionary(Of String, Object)) = Store.DocumentsUnder(sDir)
        Dim nOffset, nLimit As Integer
        Integer.TryParse(c.Request.QueryString("offset"), nOffset)
        Integer.TryParse(c.Request.QueryString("limit"), nLimit)
        Dim oPage As New List(Of Dictionary(Of String, Object))
        For i As Integer = Math.Max(nOffset, 0) To oAll.Count - 1
            If nLimit > 0 AndAlso oPage.Count >= nLimit Then Exit For
            oPage.Add(oAll(i))
        Next
        SendJson(c, 200, New Dictionary(Of String, Object) From {{"data", oPage}, {"total_count", oAll.Count}})
    End Sub

    Private Sub GetDocument(c As HttpListenerContext, sId As String)
        Dim oDoc As Dictionary(Of String, Object) = Nothing
        If Store.FindDocument(sId, oDoc) Is Nothing Then
            SendError(c, 404, "not_found", "No document " & sId)
        Else
            SendData(c, 200, oDoc)
        End If
    End Sub

    ''' <summary>
    ''' GET (version 1) checks the document out and answers with its profile; POST (version 2)
    ''' records the checkout details sent and answers with the file.
    ''' </summary>
    Private Sub Checkout(c As HttpListenerContext, sId As String, sMethod As String, bBody As Byte())
        Dim oDoc As Dictionary(Of String, Object) = Nothing
        Dim sDir As String = Store.FindDocument(sId, oDoc)
        If sDir Is Nothing Then
            SendError(c, 404, "not_found", "No document " & sId)
            Return
        End If
        oDoc("is_checked_out") = True
        oDoc("in_use") = True
        oDoc("last_user") = moSettings.UserId
        oDoc("checkout_date") = DiskStore.IsoDate(Date.UtcNow)
        If sMethod = "POST" Then
            Dim oBody As Dictionary(Of String, Object) = Nothing
            Try
                oBody = moJson.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(bBody))
            Catch
            End Try
            If oBody Is Nothing Then
                SendError(c, 400, "bad_request", "The checkout details are missing")
                Return
            End If
            oDoc("checkout_comment") = Text(oBody, "comments")
            oDoc("checkout_location") = Text(oBody, "location")
            oDoc("checkout_path") = Text(oBody, "path")
            Store.SaveDocument(sDir, oDoc)
            SendBytes(c, 200, Store.DocumentContent(sDir, oDoc), "application/octet-stream")
        Else
            Store.SaveDocument(sDir, oDoc)
            SendData(c, 200, oDoc)
        End If
    End Sub

    Private Sub Download(c As HttpListenerContext, sId As String)
        Dim oDoc As Dictionary(Of String, Object) = Nothing
        Dim sDir As String = Store.FindDocument(sId, oDoc)
        If sDir Is Nothing Then
            SendError(c, 404, "not_found", "No document " & sId)
        Else
            SendBytes(c, 200, Store.DocumentContent(sDir, oDoc), "application/octet-stream")
        End If
    End Sub

    Private Sub ListChildren(c As HttpListenerContext, sId As String)
        Dim sDir As String = Store.FindContainer(sId)
        If sDir Is Nothing Then
            SendError(c, 404, "not_found", "No workspace or folder " & sId)
            Return
        End If
        Dim oList As List(Of Dictionary(Of String, Object)) = Store.Children(sDir, moSettings.UserId)
        SendJson(c, 200, New Dictionary(Of String, Object) From {{"data", oList}, {"total_count", oList.Count}})
    End Sub

    ''' <summary>
    ''' Reads a multipart body: a "profile" part holding {"doc_profile":{...}} and a file part.
    ''' The parts are cut at each occurrence of the boundary named in the Content-Type.
    ''' </summary>
    Private Sub Upload(c As HttpListenerContext, sFolderId As String, bBody As Byte())
        Dim sFolder As String = Store.FindContainer(sFolderId)
        If sFolder Is Nothing Then
            SendError(c, 404, "not_found", "No folder " & sFolderId)
            Return
        End If
        Dim sType As String = If(c.Request.ContentType, String.Empty)
        Dim nAt As Integer = sType.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If nAt < 0 Then
            SendError(c, 400, "bad_request", "The body is not multipart")
            Return
        End If
        Dim bBoundary As Byte() = Encoding.ASCII.GetBytes(sType.Substring(nAt + 9).Trim(""""c))
        Dim oProfile As Dictionary(Of String, Object) = Nothing
        Dim bFile As Byte() = Nothing
        Dim oCuts As New List(Of Integer)
        Dim nPos As Integer = IndexOf(bBody, bBoundary, 0)
        Do While nPos >= 0
            oCuts.Add(nPos)
            nPos = IndexOf(bBody, bBoundary, nPos + bBoundary.Length)
        Loop
        For i As Integer = 0 To oCuts.Count - 2
            Dim nStart As Integer = oCuts(i) + bBoundary.Length
            Dim nEnd As Integer = oCuts(i + 1)
            ' The part ends with CRLF before the next delimiter, which may start with "--".
            If nEnd - nStart >= 2 AndAlso bBody(nEnd - 1) = 45 AndAlso bBody(nEnd - 2) = 45 Then nEnd -= 2
            If nEnd - nStart >= 2 AndAlso bBody(nEnd - 2) = 13 AndAlso bBody(nEnd - 1) = 10 Then nEnd -= 2
            If nEnd - nStart >= 2 AndAlso bBody(nStart) = 13 AndAlso bBody(nStart + 1) = 10 Then nStart += 2
            Dim nHeadersEnd As Integer = IndexOf(bBody, {13, 10, 13, 10}, nStart)
            If nHeadersEnd < 0 OrElse nHeadersEnd > nEnd Then Continue For
            Dim sHeaders As String = Encoding.UTF8.GetString(bBody, nStart, nHeadersEnd - nStart)
            Dim bContent(nEnd - nHeadersEnd - 4 - 1) As Byte
            Array.Copy(bBody, nHeadersEnd + 4, bContent, 0, bContent.Length)
            If sHeaders.IndexOf("filename=", StringComparison.OrdinalIgnoreCase) > -1 Then
                bFile = bContent
            ElseIf sHeaders.IndexOf("name=""profile""", StringComparison.OrdinalIgnoreCase) > -1 Then
                Try
                    Dim oPart As Dictionary(Of String, Object) = moJson.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(bContent))
                    oProfile = CType(oPart("doc_profile"), Dictionary(Of String, Object))
                Catch
                End Try
            End If
        Next
        If oProfile Is Nothing OrElse bFile Is Nothing Then
            SendError(c, 400, "bad_request", "The upload needs a profile with doc_profile and a file")
            Return
        End If
        Try
            SendData(c, 201, Store.AddDocument(sFolder, oProfile, bFile))
        Catch ex As ArgumentException
            SendError(c, 400, "bad_request", ex.Message)
        End Try
    End Sub

    Private Shared Function IndexOf(bHay As Byte(), bNeedle As Byte(), nFrom As Integer) As Integer
        For i As Integer = nFrom To bHay.Length - bNeedle.Length
            Dim j As Integer = 0
            Do While j < bNeedle.Length AndAlso bHay(i + j) = bNeedle(j)
                j += 1
            Loop
            If j = bNeedle.Length Then Return i
        Next
        Return -1
    End Function

    Private Shared Function Text(o As Dictionary(Of String, Object), sKey As String) As String
        If o Is Nothing OrElse Not o.ContainsKey(sKey) OrElse o(sKey) Is Nothing Then Return String.Empty
        Return o(sKey).ToString
    End Function

    Private Shared Function ReadBody(oRequest As HttpListenerRequest) As Byte()
        If Not oRequest.HasEntityBody Then Return New Byte() {}
        Using oMemory As New MemoryStream
            oRequest.InputStream.CopyTo(oMemory)
            Return oMemory.ToArray
        End Using
    End Function

    Private Sub SendData(c As HttpListenerContext, nStatus As Integer, oData As Object)
        SendJson(c, nStatus, New Dictionary(Of String, Object) From {{"data", oData}})
    End Sub

    Private Sub SendError(c As HttpListenerContext, nStatus As Integer, sCode As String, sMessage As String)
        SendJson(c, nStatus, New Dictionary(Of String, Object) From {{"error", New Dictionary(Of String, Object) From {{"code", sCode}, {"message", sMessage}}}})
    End Sub

    Private Sub SendJson(c As HttpListenerContext, nStatus As Integer, oBody As Object)
        SendBytes(c, nStatus, Encoding.UTF8.GetBytes(moJson.Serialize(oBody)), "application/json; charset=utf-8")
    End Sub

    Private Shared Sub SendBytes(c As HttpListenerContext, nStatus As Integer, bBody As Byte(), sContentType As String)
        c.Response.StatusCode = nStatus
        c.Response.ContentType = sContentType
        c.Response.ContentLength64 = bBody.Length
        c.Response.OutputStream.Write(bBody, 0, bBody.Length)
        c.Response.OutputStream.Close()
    End Sub
End Class
