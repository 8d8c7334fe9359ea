' Stand-in for IMHandler32.exe, the iManage helper program the add-ins start: does the request in Request.xml through CalvoTo and writes Response.xml.
Imports System.IO
Imports System.Xml
Imports CalvoTo

''' <summary>
''' Reads %TEMP%\IMHandler32\Request.xml, whose root Request names the request (GetIMDocument,
''' CheckoutDocument or StoreFile) and carries imanageserver, imanageuser, imanagepassword and the
''' request's own values; logs on to that server with CalvoTo; and writes Response.xml beside it:
''' root Response whose attribute response is the fetched file's path or the stored document's id,
''' or "" with attribute error when the request failed.
''' </summary>
Public Module Program
    Public Function Main() As Integer
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "IMHandler32")
        Dim sResponse As String = String.Empty
        Dim sError As String = String.Empty
        Try
            Dim oXml As New XmlDocument
            oXml.Load(Path.Combine(sFolder, "Request.xml"))
            sResponse = DoRequest(CType(oXml.SelectSingleNode("Request"), XmlElement))
        Catch ex As Exception
            sError = ex.Message
        End Try
        Using oWriter As XmlWriter = XmlWriter.Create(Path.Combine(sFolder, "Response.xml"))
            oWriter.WriteStartElement("Response")
            oWriter.WriteAttributeString("response", sResponse)
            If sError <> "" Then oWriter.WriteAttributeString("error", sError)
            oWriter.WriteEndElement()
        End Using
        Return If(sError = "", 0, 1)
    End Function

    Private Function DoRequest(oRequest As XmlElement) As String
        Dim sDocId As String = oRequest.GetAttribute("imdocid")
        Dim sToPath As String = oRequest.GetAttribute("topath")
        ' Only StoreFile's request names the library; a document id starts with it ("MAIN!6.1").
        Dim sDatabase As String = oRequest.GetAttribute("imanagedatabase")
        If sDatabase = "" AndAlso sDocId.Contains("!") Then sDatabase = sDocId.Substring(0, sDocId.IndexOf("!"))
        Dim oLogin As New cIM2Login With {.user_id = oRequest.GetAttribute("imanageuser"), .password = oRequest.GetAttribute("imanagepassword")}
        oLogin.Login(oRequest.GetAttribute("imanageserver"), sDatabase)
        If oLogin.GetErrorText() <> "" Then Throw New InvalidOperationException(oLogin.GetErrorText())

        Select Case oRequest.GetAttribute("request")
            Case "GetIMDocument"
                Return Fetched(cIM2Document.DownloadID(sDocId, sToPath), sDocId)
            Case "CheckoutDocument"
                ' A network logon is a version 1 session, so the checkout is the version 1 one
                ' (CheckoutID builds a version 2 address whose customer number only LoginOauth
                ' learns), and the file is then downloaded.
                If cIM2Documents.CheckoutDocument(sDocId) Is Nothing Then Throw New InvalidOperationException("Could not check out " & sDocId)
                Return Fetched(cIM2Document.DownloadID(sDocId, sToPath), sDocId)
            Case "StoreFile"
                Return StoreFile(oRequest)
            Case Else
                Throw New InvalidOperationException("Unknown request " & oRequest.GetAttribute("request"))
        End Select
    End Function

    Private Function Fetched(sFile As String, sDocId As String) As String
        If sFile = "" Then Throw New InvalidOperationException("Could not fetch " & sDocId)
        Return sFile
    End Function

    ''' <summary>
    ''' Uploads path into the folder named by destination ("Documents\Legal") inside the workspace of
    ''' the matter client.matterno, named docdesc, and returns the new document's id.
    ''' </summary>
    Private Function StoreFile(oRequest As XmlElement) As String
        Dim sMatter As String = oRequest.GetAttribute("client") & "." & oRequest.GetAttribute("matterno")
        Dim sDestination As String = oRequest.GetAttribute("destination")
        Dim oFolders As List(Of cIM2Folder) = cIM2Folders.GetFolders(FindWorkspace(oRequest.GetAttribute("client"), oRequest.GetAttribute("matterno"))).data
        Dim oFolder As cIM2Folder = Nothing
        For Each sName As String In sDestination.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
            oFolder = If(oFolders, New List(Of cIM2Folder)).Find(Function(f) String.Equals(f.name, sName, StringComparison.OrdinalIgnoreCase))
            If oFolder Is Nothing Then Exit For
            oFolders = oFolder.SubFolders
        Next
        If oFolder Is Nothing Then Throw New InvalidOperationException("No folder " & sDestination & " in the workspace of " & sMatter)
        Dim oResult As cIM2Documents = cIM2Documents.UploadDocument(oFolder, oRequest.GetAttribute("path"), oRequest.GetAttribute("docdesc"))
        If oResult Is Nothing Then Throw New FileNotFoundException("No file " & oRequest.GetAttribute("path"))
        If oResult.GetErrorText() <> "" Then Throw New InvalidOperationException(oResult.GetErrorText())
        Return oResult.data(0).id
    End Function

    ''' <summary>
    ''' The workspace whose custom1 and custom2 are the matter's client and number, found with the
    ''' server's workspace search (CalvoTo has none) in the session CalvoTo holds.
    ''' </summary>
    Private Function FindWorkspace(sClient As String, sMatterNo As String) As cIM2WorkSpace
        Dim oAuth As cIM2Authentication = cIM2Login.CurrentAuthentication
        Using oClient As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            oClient.Headers.Add("X-Auth-Token", oAuth.XAuthToken)
            Dim sJson As String = oClient.DownloadString(oAuth.BaseURL() & "/workspaces/search?custom1=" & Uri.EscapeDataString(sClient) & "&custom2=" & Uri.EscapeDataString(sMatterNo))
            Dim oFound As cIM2Folders = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of cIM2Folders)(sJson)
            If oFound Is Nothing OrElse oFound.data Is Nothing OrElse oFound.data.Count = 0 Then Throw New InvalidOperationException("No workspace for matter " & sClient & "." & sMatterNo)
            Return New cIM2WorkSpace With {.id = oFound.data(0).id}
        End Using
    End Function
End Module
