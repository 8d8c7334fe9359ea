Imports System.Net
Imports System.Text
Imports System.Threading
Imports KHFileShare
Imports Xunit

Namespace DalvaNiaTests
    ' 031 KHFileShare as 010 drives it (EventHandler: log on, root folder, upload, link), against a file-share server on 127.0.0.1 played by the test.
    Public Class KHFileShareTests
        Implements IDisposable

        Private ReadOnly moListener As New HttpListener()
        Private ReadOnly msBase As String
        ''' <summary>
        ''' One line per request: method, path with query, Authorization header and body. The server
        ''' thread writes it and the test reads it, so both take the lock.
        ''' </summary>
        Private ReadOnly moLog As New List(Of String)

        Public Sub New()
            ' xUnit builds a new instance for each test, so each test gets its own listener on a
            ' random port between 20000 and 40000.
            Dim nPort As Integer = New Random().Next(20000, 40000)
            msBase = "http://127.0.0.1:" & nPort
            moListener.Prefixes.Add(msBase & "/")
            moListener.Start()
            ' A background thread does not keep the process alive after the tests end.
            Dim oThread As New Thread(AddressOf Serve) With {.IsBackground = True}
            oThread.Start()
        End Sub

        Private Sub Serve()
            While moListener.IsListening
                Dim c As HttpListenerContext
                Try
                    ' GetContext blocks until a request comes; it throws once Dispose stops the
                    ' listener, and the Return then ends the thread.
                    c = moListener.GetContext()
                Catch
                    Return
                End Try
                ' The body is read before routing because the token request carries its code in
                ' the body.
                Dim sBody As String = New IO.StreamReader(c.Request.InputStream).ReadToEnd()
                Dim sPath As String = c.Request.Url.AbsolutePath
                SyncLock moLog
                    moLog.Add(c.Request.HttpMethod & " " & c.Request.Url.PathAndQuery & " " & c.Request.Headers("Authorization") & " " & sBody)
                End SyncLock
                Dim sReply As String = "{}"
                c.Response.StatusCode = 200
                ' Only a token request whose body holds code=GOOD gets token T1 (valid 600 s); a
                ' token request without it gets 400, and every other path needs "Bearer T1" or
                ' gets 401.
                If sPath = "/oauth/token" Then
                    If sBody.Contains("code=GOOD") Then sReply = "{""access_token"":""T1"",""expires_in"":600}" Else c.Response.StatusCode = 400
                ElseIf c.Request.Headers("Authorization") <> "Bearer T1" Then
                    c.Response.StatusCode = 401
                ElseIf sPath = "/api/folders/box" Then
                    sReply = "{""id"":""box"",""canUpload"":true,""files"":[{""id"":""f1"",""name"":""a.pdf"",""parentId"":""box"",""modified"":""2024-05-01T10:00:00""}]}"
                ElseIf sPath = "/api/folders/box/files" Then
                    sReply = "[{""id"":""f2"",""name"":""" & c.Request.QueryString("name") & """,""parentId"":""box""}]"
                ElseIf sPath.EndsWith("/links") Then
                    ' "/api/files/f2/links" splits into "", "api", "files", "f2", "links"; index 3
                    ' is "f2", so the link is the base URL plus "/s/f2".
                    sReply = "{""url"":""" & msBase & "/s/" & sPath.Split("/"c)(3) & """}"
                End If
                ' A path that matches no route still gets status 200 with "{}".
                Dim b As Byte() = Encoding.UTF8.GetBytes(sReply)
                c.Response.OutputStream.Write(b, 0, b.Length)
                c.Response.Close()
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            moListener.Stop()
        End Sub

        Private Function NewShare(sName As String) As FileShare
            ' Each test passes its own share name, because FileShareHandler.FileShares is shared
            ' and keyed by that name, as the second test checks.
            Dim oFS As FileShare = FileShareHandler.GetDisconnectedFileShare(msBase, "dom", sName, "KH", 1, "site1", "cid", "secret")
            oFS.FileShareConnection.Username = "u"
            ' No proxy, so requests go straight to the listener on 127.0.0.1.
            oFS.FileShareConnection.ProxyType = KHFileShareInterfaces.ProxyTypes.None
            Return oFS
        End Function

        <Fact>
        Public Sub Login_ThenUploadToBoxAndLinkForRecipients()
            Dim oFS As FileShare = NewShare("srv-upload")
            Dim sAskedUrl As String = Nothing
            ' The handler is given the authorize URL, user and password, and hands back the code
            ' through its ByRef argument; that code is what the token request then sends.
            Dim oHandler As GetAuthorisationKeyHandler = Sub(sUrl As String, sUser As String, sPwd As String, ByRef sCode As String)
                                                             sAskedUrl = sUrl
                                                             sCode = "GOOD"
                                                         End Sub
            AddHandler oFS.FileShareConnection.GetAuthorisationKey, oHandler
            Assert.True(oFS.FileShareConnection.Expired)
            Assert.True(oFS.FileShareConnection.Login())
            Assert.False(oFS.FileShareConnection.Expired)
            ' The authorize URL is built from the base URL, response_type=code and the client id
            ' "cid" given to NewShare.
            Assert.StartsWith(msBase & "/oauth/authorize?response_type=code&client_id=cid", sAskedUrl)

            Dim oFolder As iKHShareFolder = oFS.FileShareConnection.GetFolder("box")
            Assert.True(oFolder.KHCanUpload)
            Assert.Equal("a.pdf", oFolder.KHFiles(0).KHFileName)
            Assert.Equal(New DateTime(2024, 5, 1, 10, 0, 0), oFolder.KHFiles(0).KHModificationDate)

            Dim sFile As String = IO.Path.GetTempFileName()
            IO.File.WriteAllText(sFile, "doc")
            Dim oRecips As New List(Of FileShareRecipient) From {New FileShareRecipient With {.Email = "ann@x.ie", .FirstName = "Ann", .LastName = "Lee"}}
            ' UploadFile returns the uploaded files; KHCreateLink on the first one posts the
            ' recipients to /api/files/f2/links and returns the url from the reply.
            Dim sLink As String = oFS.FileShareConnection.UploadFile("box", sFile, "b.docx", "b.docx")(0).KHCreateLink(oRecips)
            IO.File.Delete(sFile)
            Assert.Equal(msBase & "/s/f2", sLink)
            SyncLock moLog
                ' The upload sends the file name as a query value, the bearer token and the file's
                ' content "doc" as the body.
                Assert.Contains(moLog, Function(s) s.StartsWith("POST /api/folders/box/files?name=b.docx") AndAlso s.Contains("Bearer T1 doc"))
                Assert.Contains(moLog, Function(s) s.StartsWith("POST /api/files/f2/links") AndAlso s.Contains("""email"": ""ann@x.ie"""))
            End SyncLock
        End Sub

        <Fact>
        Public Sub Login_WithoutCodeOrWithRefusedCode_FailsAndKillDropsShare()
            Dim oFS As FileShare = NewShare("srv-refused")
            ' No handler on the connection: the shared FileShareHandler event is asked, as during GetDisconnectedFileShare.
            Assert.False(oFS.FileShareConnection.Login())
            ' With code "BAD" the token request gets 400, so this login fails too.
            Dim oHandler As GetAuthorisationKeyHandler = Sub(sUrl As String, sUser As String, sPwd As String, ByRef sCode As String) sCode = "BAD"
            AddHandler FileShareHandler.GetAuthorisationKey, oHandler
            Try
                Assert.False(oFS.FileShareConnection.Login())
                Assert.True(oFS.FileShareConnection.Expired)
                ' Without a valid token GetFolder throws instead of sending a request.
                Assert.Throws(Of InvalidOperationException)(Function() oFS.FileShareConnection.GetFolder("box"))
            Finally
                ' The handler is on the shared FileShareHandler event, so it is removed even on
                ' failure, to keep it from answering for later tests.
                RemoveHandler FileShareHandler.GetAuthorisationKey, oHandler
            End Try
            Assert.True(FileShareHandler.FileShares.ContainsKey("srv-refused"))
            ' Kill removes the share from FileShareHandler.FileShares and leaves
            ' FileShareConnection as Nothing.
            oFS.Kill()
            Assert.False(FileShareHandler.FileShares.ContainsKey("srv-refused"))
            Assert.Null(oFS.FileShareConnection)
        End Sub
    End Class
End Namespace
