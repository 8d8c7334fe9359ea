Imports System.IO
Imports CalvoTo
Imports IManageRest
Imports Xunit

''' <summary>The iManage REST stand-in on a free 127.0.0.1 port, with workspace "Clients" holding folder "Smith".</summary>
Public Class IManageRestFixture
    Implements IDisposable
    ''' <summary>
    ''' The tests seed this server's Store directly, in addition to going through the client
    ''' classes, so that they can build cases the client cannot create, such as a document without a
    ''' type.
    ''' </summary>
    Public ReadOnly Server As IManageRestServer
    ''' <summary>
    ''' A folder unique to each fixture (an "N" GUID is 32 hex digits with no hyphens); it holds the
    ''' server's data folder and every file the tests write or download, and Dispose deletes all of
    ''' it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "calvoto_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Id of the "Clients" workspace as AddWorkspace returns it; Smith() and the workspace calls
    ''' find the seeded folder through it.
    ''' </summary>
    Public ReadOnly WorkspaceId As String

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port; its number is read back and the
        ' listener is released so that the server can bind to that port.
        Dim oPort As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oPort.Start()
        Dim nPort As Integer = CType(oPort.LocalEndpoint, Net.IPEndPoint).Port
        oPort.Stop()
        ' LogIn's default password and the "Jane Doe" assertion on the session both depend on
        ' these settings.
        Server = New IManageRestServer(New ServerSettings With {.DataFolder = Path.Combine(Folder, "server"), .Port = nPort, .UserId = "jdoe", .Password = "s3cret", .FullName = "Jane Doe"})
        ' The workspace and its "Smith" folder are added before Start, so they exist before any
        ' request arrives.
        WorkspaceId = Server.Store.AddWorkspace("Clients")
        Server.Store.AddFolder(WorkspaceId, "Smith")
        Server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before the folder is removed, because its data folder lies inside
        ' it; a failed delete is swallowed so that clean-up cannot fail the run.
        Server.Stop()
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub
End Class

''' <summary>
''' One fixture, and so one server and one "Smith" folder, serves every test in the class, so
''' documents uploaded by one test are still there for the others.
''' </summary>
Public Class CalvoToTests
    Implements IClassFixture(Of IManageRestFixture)
    Private ReadOnly F As IManageRestFixture

    Public Sub New(oFixture As IManageRestFixture)
        F = oFixture
    End Sub

    ''' <summary>
    ''' RESTAPIVersion is shared and the OAuth test changes it, so each login sets it back to 1;
    ''' Login stores the session in cIM2Login.CurrentAuthentication, which the later calls use.
    ''' </summary>
    Private Function LogIn(Optional sPassword As String = "s3cret") As cIM2Login
        cIM2Login.RESTAPIVersion = 1
        Dim oLogin As New cIM2Login With {.user_id = "jdoe", .password = sPassword}
        oLogin.Login(F.Server.Address, "MAIN")
        Return oLogin
    End Function

    ''' <summary>
    ''' Looks the folder up by name on every call; Find gives Nothing if the workspace has no
    ''' "Smith".
    ''' </summary>
    Private Function Smith() As cIM2Folder
        Return cIM2Folders.GetFolders(New cIM2WorkSpace With {.id = F.WorkspaceId}).data.Find(Function(f) f.name = "Smith")
    End Function

    ''' <summary>
    ''' Writes the bytes under sName in the fixture folder and uploads that file into Smith; an
    ''' empty error text means success, and the first returned document is the new one, named after
    ''' the file without its extension ("Alpha memo.txt" gives "Alpha memo").
    ''' </summary>
    Private Function Upload(sName As String, bContent As Byte(), Optional sTitle As String = "") As cIM2Document
        Dim sFile As String = Path.Combine(F.Folder, sName)
        File.WriteAllBytes(sFile, bContent)
        Dim oResult As cIM2Documents = cIM2Documents.UploadDocument(Smith(), sFile, sTitle)
        Assert.Equal("", oResult.GetErrorText())
        Return oResult.data(0)
    End Function

    <Fact>
    Public Sub NetworkLogin_StoresSessionForLaterCalls()
        Assert.Equal("", LogIn().GetErrorText())
        Dim oAuth As cIM2Authentication = cIM2Login.CurrentAuthentication
        Assert.False(String.IsNullOrEmpty(oAuth.XAuthToken))
        Assert.Equal("Jane Doe", oAuth.user.full_name)
        ' Under API version 1 the base URL is the server address plus "/api/v1"; under version 2
        ' it becomes "/api/v2/customers/1", as checked further down.
        Assert.Equal(F.Server.Address & "/api/v1", oAuth.BaseURL())
    End Sub

    <Fact>
    Public Sub WrongPassword_IsRefused()
        Dim oLogin As cIM2Login = LogIn("wrong")
        Assert.Contains("401", oLogin.GetErrorText())
    End Sub

    ''' <summary>
    ''' The same login object is reused, so a successful second Login has to clear the error left by
    ''' the failed first one.
    ''' </summary>
    <Fact>
    Public Sub LoginAfterFailedLogin_ReportsNoError()
        cIM2Login.RESTAPIVersion = 1
        Dim oLogin As New cIM2Login With {.user_id = "jdoe", .password = "wrong"}
        oLogin.Login(F.Server.Address, "MAIN")
        Assert.NotEqual("", oLogin.GetErrorText())
        oLogin.password = "s3cret"
        oLogin.Login(F.Server.Address, "MAIN")
        Assert.Equal("", oLogin.GetErrorText())
    End Sub

    <Fact>
    Public Sub SortByType_TakesDocumentWithExtensionButNoType()
        LogIn()
        Upload("Typed.txt", {1})
        ' Added straight into the store, this document has an extension but no type; the typeAsc
        ' sort must still keep it, with type left Nothing.
        F.Server.Store.AddDocument(F.Server.Store.FindContainer(Smith().id), New Dictionary(Of String, Object) From {{"name", "Untyped"}, {"extension", "txt"}}, {2})
        Dim oSorted As cIM2Documents = cIM2Documents.GetFolderDocuments(Smith(), "", cIM2Documents.lvDocumentSort.typeAsc, 9999, 0)
        Assert.Contains(oSorted.data, Function(d) d.name = "Untyped" AndAlso d.type Is Nothing)
    End Sub

    <Fact>
    Public Sub UploadIntoFolder_IsListedInFolderAndWorkspace_AndSearchSorts()
        LogIn()
        Dim oDoc As cIM2Document = Upload("Alpha memo.txt", Text.Encoding.UTF8.GetBytes("first"))
        Assert.Equal("Alpha memo", oDoc.name)
        Upload("Beta memo.txt", Text.Encoding.UTF8.GetBytes("second"))
        Dim oInFolder As cIM2Documents = cIM2Documents.GetFolderDocuments(Smith(), "", cIM2Documents.lvDocumentSort.None, 9999, 0)
        ' "first" is 5 UTF-8 bytes, hence size 5; a .txt upload is typed "ANSI".
        Assert.Contains(oInFolder.data, Function(d) d.id = oDoc.id AndAlso d.type = "ANSI" AndAlso d.size = 5)
        Dim oInWorkspace As cIM2Documents = cIM2Documents.GetWorkspaceDocuments(New cIM2WorkSpace With {.id = F.WorkspaceId})
        Assert.Contains(oInWorkspace.data, Function(d) d.id = oDoc.id)
        ' Search and sort run in memory over the whole set, and total_count becomes the count kept.
        Dim oFound As cIM2Documents = cIM2Documents.GetFolderDocuments(Smith(), "memo", cIM2Documents.lvDocumentSort.nameDesc, 1, 0)
        ' The page size of 1 does not cut the result to one document; the count of 2 also depends
        ' on no other test in the class uploading a name that holds "memo".
        Assert.Equal(2, oFound.data.Count)
        Assert.True(oFound.CanSort())
        ' With nameDesc, "Beta memo" sorts before "Alpha memo".
        Assert.Equal("Beta memo", oFound.data(0).name)
    End Sub

    <Fact>
    Public Sub SubFoldersTwoLevelsDown_QualifiedNameHoldsFullPath()
        LogIn()
        ' AddFolder returns the new folder's id, which becomes the parent of the next call, so the
        ' chain builds Matters, then Jones, then Letters.
        F.Server.Store.AddFolder(F.Server.Store.AddFolder(F.Server.Store.AddFolder(F.WorkspaceId, "Matters"), "Jones"), "Letters")
        Dim oTop As cIM2Folder = cIM2Folders.GetFolders(New cIM2WorkSpace With {.id = F.WorkspaceId}).data.Find(Function(f) f.name = "Matters")
        Assert.Equal("Matters\Jones\Letters", oTop.SubFolders(0).SubFolders(0).QualifiedName)
    End Sub

    <Fact>
    Public Sub DownloadID_WritesSameBytesUnderSafeName()
        LogIn()
        ' A VB array bound of 9000 makes 9001 bytes; the fixed seed 8 makes the content the same
        ' on every run.
        Dim bContent As Byte() = New Byte(9000) {}
        Call New Random(8).NextBytes(bContent)
        Dim oDoc As cIM2Document = Upload("q1.pdf", bContent, "Q1: report")
        Dim sTo As String = Directory.CreateDirectory(Path.Combine(F.Folder, "down")).FullName
        Dim sFile As String = cIM2Document.DownloadID(oDoc.id, sTo)
        ' The download is named from the title "Q1: report" with its colon turned into "_", plus
        ' the uploaded file's ".pdf", and not from "q1".
        Assert.Equal(Path.Combine(sTo, "Q1_ report.pdf"), sFile)
        Assert.Equal(bContent, File.ReadAllBytes(sFile))
    End Sub

    <Fact>
    Public Sub CheckoutDocument_MarksItCheckedOut()
        LogIn()
        Dim oDoc As cIM2Document = Upload("c.docx", {1, 2, 3})
        Assert.False(oDoc.is_checked_out)
        Assert.True(cIM2Documents.CheckoutDocument(oDoc.id).is_checked_out)
        ' A fresh GetDocument confirms that the checkout is held on the server, not only in the
        ' returned object.
        Assert.True(cIM2Documents.GetDocument(oDoc.id).is_checked_out)
    End Sub

    <Fact>
    Public Sub OAuthLogin_ThenV2SearchAndCheckoutID()
        LogIn()
        Dim oDoc As cIM2Document = Upload("v2.xlsx", {7, 8, 9})
        ' The version is shared by the whole class, so Finally sets it back to 1 even when an
        ' assertion fails.
        cIM2Login.RESTAPIVersion = 2
        Try
            Dim oLogin As New cIM2Login With {.user_id = "jdoe", .password = "s3cret"}
            oLogin.LoginOauth(F.Server.Address, "MAIN", "Jane Doe", "jd@example.org", "client", "secret")
            Assert.Equal(F.Server.Address & "/api/v2/customers/1", cIM2Login.CurrentAuthentication.BaseURL())
            Dim oFound As cIM2Documents = cIM2Documents.GetWorkspaceDocuments(New cIM2WorkSpace With {.id = F.WorkspaceId})
            Assert.Contains(oFound.data, Function(d) d.id = oDoc.id)
            Dim sTo As String = Directory.CreateDirectory(Path.Combine(F.Folder, "co")).FullName
            ' CheckoutID both writes the content into the given folder and marks the document
            ' checked out, as the next two assertions show.
            Dim sFile As String = cIM2Document.CheckoutID(oDoc.id, sTo)
            Assert.Equal(New Byte() {7, 8, 9}, File.ReadAllBytes(sFile))
            Assert.True(cIM2Documents.GetDocument(oDoc.id).is_checked_out)
        Finally
            cIM2Login.RESTAPIVersion = 1
        End Try
    End Sub

    <Fact>
    Public Sub UnknownIds_GiveNothingOrEmptyOrServerMessage()
        LogIn()
        ' An id the server does not know gives Nothing from GetDocument and CheckoutDocument and
        ' an empty path from DownloadID, rather than an exception.
        Assert.Null(cIM2Documents.GetDocument("MAIN!99999.1"))
        Assert.Null(cIM2Documents.CheckoutDocument("MAIN!99999.1"))
        Assert.Equal("", cIM2Document.DownloadID("MAIN!99999.1", F.Folder))
        Dim sFile As String = Path.Combine(F.Folder, "x.txt")
        File.WriteAllText(sFile, "x")
        Dim oResult As cIM2Documents = cIM2Documents.UploadDocument(New cIM2Folder With {.id = "MAIN!99999"}, sFile)
        ' The server's own message comes back in the error text, behind the prefix "Error
        ' performing request: ".
        Assert.Equal("Error performing request: No folder MAIN!99999", oResult.GetErrorText())
    End Sub
End Class
