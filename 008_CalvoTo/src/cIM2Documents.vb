' Fetches, filters, sorts, reads, checks out and uploads documents through a REST service, and
' carries the results as a list plus a total count and an error text. Each shared method builds a
' URL from cIM2Login's base address, API version and current database, and sends the X-Auth-Token
' header. It blocks on the async response, renames JSON keys so they map onto cIM2Document
' properties, and deserializes with JavaScriptSerializer. The listing methods page through results
' when asked for everything, then filter with the shared cIM2Document.SearchValue and sort with
' one comparer per lvDocumentSort value. Request failures come back as an empty object with error
' text rather than an exception.
Imports System.Web
Imports System.Web.Script.Serialization

Public Class cIM2Documents
    ''' <summary>
    ''' Filled by the serializer from the response's "data" array; the listing methods append each
    ''' fetched page here.
    ''' </summary>
    Public Property data As List(Of cIM2Document)
    ''' <summary>
    ''' Total number of matches reported by the server, so it can exceed data.Count when only one
    ''' page was loaded; after a search or sort it is reset to the number of items actually kept.
    ''' </summary>
    Public Property total_count As Integer = 0
    ''' <summary>
    ''' Error flag and message are kept apart so that GetErrorText can tell "no error" (empty
    ''' string) from "error with no text".
    ''' </summary>
    Private mbError As Boolean = False
    Private msErrorText As String

    ''' <summary>
    ''' Returns String.Empty when no error was set, the stored text when one was, and "unknown
    ''' error" if the flag is set but the text is empty.
    ''' </summary>
    Public Function GetErrorText() As String
        If mbError Then
            If String.IsNullOrEmpty(msErrorText) Then
                Return "unknown error"
            End If
            Return msErrorText
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Always marks the object as failed, even for an empty message; UploadDocument relies on this
    ''' to start in a failed state that only success clears.
    ''' </summary>
    Friend Sub SetErrorText(ByVal sValue As String)
        mbError = True
        If String.IsNullOrEmpty(sValue) Then
            msErrorText = "unknown error"
            Exit Sub
        End If
        msErrorText = sValue
    End Sub
    Friend Sub ClearError()
        mbError = False
        msErrorText = String.Empty
    End Sub
    ''' <summary>
    ''' Sorting on the client only makes sense when every matching item is loaded: with 50 of 120
    ''' items fetched this returns False, with 120 of 120 it returns True, and with no list at all
    ''' it returns False.
    ''' </summary>
    Public Function CanSort() As Boolean
        If data Is Nothing Then Return False
        If data.Count < total_count Then Return False
        Return True
    End Function

    Public Shared Function GetWorkspaceDocuments(ByVal oWorkspace As cIM2WorkSpace) As cIM2Documents
        ' The 9999 page size makes the paged overload keep requesting pages until everything the
        ' server reports is loaded.
        Return GetWorkspaceDocuments(oWorkspace, String.Empty, lvDocumentSort.None, 9999, 0)
    End Function
    Public Shared Function GetWorkspaceDocuments(ByVal oWorkspace As cIM2WorkSpace, _
                                                 ByVal sSearch As String, _
                                                 ByVal nSortby As lvDocumentSort,
                                                 ByVal nPageSize As Integer,
                                                 ByVal nFromItem As Integer) As cIM2Documents
        Dim uri As String
        Dim request As Net.HttpWebRequest
        Dim oResponse As Net.HttpWebResponse = Nothing
        Dim oDocuments As cIM2Documents = Nothing
        Dim oAllDocuments As New cIM2Documents
        oAllDocuments.data = New List(Of cIM2Document)

        Try

            ' A page size below 1 becomes 0, which is below 9999, so the loop ends after a single
            ' request.
            If nPageSize < 1 Then nPageSize = 0
            If nFromItem < 0 Then nFromItem = 0
            ' Searching and sorting happen locally, so they need the full list: the page size is
            ' forced to 9999 and the offset to 0, which turns on the fetch-all loop.
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then
                nPageSize = 9999
                nFromItem = 0
            End If

            Do
                uri = cIM2Login.CurrentAuthentication.BaseURL()
                ' API version 2 sends the search as a POST with a JSON body under the library
                ' path; any other version sends a GET with limit, offset and scope in the query
                ' string.
                If 2 = cIM2Login.RESTAPIVersion Then
                    uri &= "/libraries/" & cIM2Login.msCurrentDatabase
                    uri &= "/documents/search"
                Else
                    uri &= "/documents/search?total=true"
                    uri &= "&limit=" & nPageSize.ToString
                    uri &= "&offset=" & nFromItem.ToString
                    If Not oWorkspace Is Nothing Then
                        ' The workspace id is URL-encoded because it goes into the query string as
                        ' the scope filter.
                        uri &= "&scope=" & HttpUtility.UrlEncode(oWorkspace.id)
                    End If
                End If
                request = Net.WebRequest.Create(uri)
                request.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
                If 2 = cIM2Login.RESTAPIVersion Then
                    request.Method = "POST"
                    ' The version 2 body filters by the workspace's container id, so without a
                    ' workspace no request is sent and an empty result with error text is
                    ' returned.
                    If oWorkspace Is Nothing Then
                        oDocuments = New cIM2Documents
                        oDocuments.data = New List(Of cIM2Document)
                        oDocuments.total_count = 0
                        oDocuments.SetErrorText("Error performing request: no workspace")
                        Return oDocuments
                    End If
                    Dim sProfileRequest As String
                    Dim oMemoryStream As New System.IO.MemoryStream
                    Dim oMemoryWriter As New System.IO.StreamWriter(oMemoryStream)
                    ' Asks for the listed profile fields of each document and limits the search to
                    ' items whose container is this workspace.
                    sProfileRequest = "{""profile_fields"":{""document"":[""name"",""document_number"",""size"",""type"",""class"",""operator"",""to"", ""edit_date"", ""file_create_date""]},""filters"":{""container_id"":""" & oWorkspace.id & """}}"
                    oMemoryWriter.Write(sProfileRequest)
                    oMemoryWriter.Flush()
                    ' The body is written to a memory stream first so its length is known;
                    ' HttpWebRequest needs ContentLength set before the request stream is opened.
                    request.ContentLength = oMemoryStream.Length
                    Dim oRequestStream As System.IO.Stream = request.GetRequestStream
                    oMemoryStream.WriteTo(oRequestStream)
                    oRequestStream.Close()
                Else
                    request.Method = "GET"
                End If

                Try
                    ' Blocking on Result wraps failures in an AggregateException, so the
                    ' WebException, if any, is found in InnerException.
                    oResponse = request.GetResponseAsync.Result
                Catch ex As Exception
                    ' Closing the error response releases its connection before the method returns
                    ' the empty result.
                    If TypeOf ex.InnerException Is Net.WebException AndAlso CType(ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(ex.InnerException, Net.WebException).Response.Close()
                    ' Set return value to empty array in case of exception.
                    oDocuments = New cIM2Documents
                    oDocuments.data = New List(Of cIM2Document)
                    oDocuments.total_count = 0
                    oDocuments.SetErrorText("Error performing request: " & ex.Message)
                    Return oDocuments
                End Try

                If Not oResponse Is Nothing Then

                    Dim reader As New IO.StreamReader(oResponse.GetResponseStream)

                    Dim sResponse As String = reader.ReadToEnd()
                    reader.Dispose()

                    Dim json As New JavaScriptSerializer()
                    ' Renames the class, operator and to keys to the property names used by
                    ' cIM2Document; the plain text replace renames matching keys at any depth of
                    ' the JSON.
                    sResponse = sResponse.Replace("""class"":", """documentclass"":")
                    sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
                    sResponse = sResponse.Replace("""to"":", """sentto"":")
                    ' Raises the serializer's length limit so large result sets do not fail to
                    ' deserialize.
                    json.MaxJsonLength = 1000000000
                    oDocuments = json.Deserialize(Of cIM2Documents)(sResponse)
                    ' Each page overwrites total_count with the server's figure and appends its
                    ' items, so after the loop data holds every page in offset order.
                    oAllDocuments.total_count = oDocuments.total_count
                    oAllDocuments.data.AddRange(oDocuments.data)

                End If

                ' Version 2 returns the whole search in one response, so it never pages.
                If 2 = cIM2Login.RESTAPIVersion Then Exit Do
                ' Only the fetch-all page size of 9999 keeps the loop running; for example with a
                ' total of 25000 it requests offsets 0, 9999 and 19998, then stops once 29997 >=
                ' 25000 or the data count reaches the total.
                If nPageSize < 9999 Then Exit Do
                If oAllDocuments.data.Count >= oAllDocuments.total_count Then Exit Do
                nFromItem += nPageSize
            Loop

            ' filter and sort data
            If Not String.IsNullOrEmpty(sSearch) Then
                ' Search takes only the item, so it reads the search text from this shared field,
                ' which must be set before FindAll runs.
                cIM2Document.SearchValue = sSearch
                oAllDocuments.data = oAllDocuments.data.FindAll(AddressOf cIM2Document.Search)
            End If
            Dim oComparer As System.Collections.Generic.IComparer(Of cIM2Document)
            ' lvDocumentSort.None matches no case and leaves the server's order unchanged.
            Select Case nSortby
                Case lvDocumentSort.typeAsc
                    oComparer = New cIM2DocumentComparewstypeasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.typeDesc
                    oComparer = New cIM2DocumentComparewstypedesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.idAsc
                    oComparer = New cIM2DocumentCompareidasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.idDesc
                    oComparer = New cIM2DocumentCompareiddesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.nameAsc
                    oComparer = New cIM2DocumentComparenameasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.nameDesc
                    oComparer = New cIM2DocumentComparenamedesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.editAsc
                    oComparer = New cIM2DocumentCompareeditasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.editDesc
                    oComparer = New cIM2DocumentCompareeditdesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
            End Select

            ' After filtering, the count shown to callers must match the kept items, e.g. 300
            ' fetched and 12 matching gives total_count 12.
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then oAllDocuments.total_count = oAllDocuments.data.Count

        Finally
            ' cleaning up
            If Not oResponse Is Nothing Then
                ' close the response
                Try
                    ' Each cleanup step has its own Try so a failure in one still lets the others
                    ' run and does not replace the value being returned.
                    oResponse.Close()
                Catch
                End Try
                ' close the response stream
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
                ' release the handle
                Try
                    ' Dispose is called through an Object variable, so it is resolved at run time.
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

        Return oAllDocuments


    End Function
    ''' <summary>
    ''' Works like GetWorkspaceDocuments but always uses a GET with limit, offset and folder scope
    ''' in the query string, in both API versions.
    ''' </summary>
    Public Shared Function GetFolderDocuments(ByVal oFolder As cIM2Folder, _
                                              ByVal sSearch As String, _
                                              ByVal nSortby As lvDocumentSort,
                                              ByVal nPageSize As Integer,
                                              ByVal nFromItem As Integer) As cIM2Documents
        Dim uri As String
        Dim request As Net.HttpWebRequest
        Dim oResponse As Net.HttpWebResponse = Nothing
        Dim oDocuments As cIM2Documents = Nothing
        Dim oAllDocuments As New cIM2Documents
        oAllDocuments.data = New List(Of cIM2Document)

        Try

            If nPageSize < 1 Then nPageSize = 0
            If nFromItem < 0 Then nFromItem = 0
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then
                nPageSize = 9999
                nFromItem = 0
            End If
            Do
                uri = cIM2Login.CurrentAuthentication.BaseURL()
                ' Version 2 only adds the library path; the query parameters stay the same, so
                ' paging applies here in every version.
                If 2 = cIM2Login.RESTAPIVersion Then
                    uri &= "/libraries/" & cIM2Login.msCurrentDatabase
                End If
                uri &= "/documents/search?total=true"
                uri &= "&limit=" & nPageSize.ToString
                uri &= "&offset=" & nFromItem.ToString
                Dim sSortby As String = String.Empty
                ' The folder id is URL-encoded and sent as the scope filter.
                If Not oFolder Is Nothing Then uri &= "&scope=" & HttpUtility.UrlEncode(oFolder.id)

                request = Net.WebRequest.Create(uri)
                request.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
                request.Method = "GET"

                Try
                    oResponse = request.GetResponseAsync.Result
                Catch ex As Exception
                    If TypeOf ex.InnerException Is Net.WebException AndAlso CType(ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(ex.InnerException, Net.WebException).Response.Close()
                    ' Set return value to empty array in case of exception.
                    oDocuments = New cIM2Documents
                    oDocuments.data = New List(Of cIM2Document)
                    oDocuments.total_count = 0
                    oDocuments.SetErrorText("Error performing request: " & ex.Message)
                    Return oDocuments
                End Try

                If Not oResponse Is Nothing Then

                    Dim reader As New IO.StreamReader(oResponse.GetResponseStream)

                    Dim sResponse As String = reader.ReadToEnd()
                    reader.Dispose()

                    Dim json As New JavaScriptSerializer()
                    sResponse = sResponse.Replace("""class"":", """documentclass"":")
                    sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
                    sResponse = sResponse.Replace("""to"":", """sentto"":")
                    json.MaxJsonLength = 1000000000
                    oDocuments = json.Deserialize(Of cIM2Documents)(sResponse)
                    oAllDocuments.total_count = oDocuments.total_count
                    oAllDocuments.data.AddRange(oDocuments.data)

                End If
                ' Same stop rules as the workspace listing: a page size below 9999 means one page,
                ' otherwise pages continue until the count reaches the server total.
                If nPageSize < 9999 Then Exit Do
                If oAllDocuments.data.Count >= oAllDocuments.total_count Then Exit Do
                nFromItem += nPageSize
            Loop

            ' filter and sort data
            If Not String.IsNullOrEmpty(sSearch) Then
                cIM2Document.SearchValue = sSearch
                ' Filtering replaces the list with a new one holding only items that match the
                ' shared search text.
                oAllDocuments.data = oAllDocuments.data.FindAll(AddressOf cIM2Document.Search)
            End If
            Dim oComparer As System.Collections.Generic.IComparer(Of cIM2Document)
            Select Case nSortby
                Case lvDocumentSort.typeAsc
                    oComparer = New cIM2DocumentComparewstypeasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.typeDesc
                    oComparer = New cIM2DocumentComparewstypedesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.idAsc
                    oComparer = New cIM2DocumentCompareidasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.idDesc
                    oComparer = New cIM2DocumentCompareiddesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.nameAsc
                    oComparer = New cIM2DocumentComparenameasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.nameDesc
                    oComparer = New cIM2DocumentComparenamedesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.editAsc
                    oComparer = New cIM2DocumentCompareeditasc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
                Case lvDocumentSort.editDesc
                    oComparer = New cIM2DocumentCompareeditdesc
                    oAllDocuments.data.Sort(0, oAllDocuments.data.Count, oComparer)
            End Select

            ' Resets the total to the filtered or sorted count so callers see the size of the list
            ' they actually got.
            If Not String.IsNullOrEmpty(sSearch) Or nSortby <> lvDocumentSort.None Then oAllDocuments.total_count = oAllDocuments.data.Count

        Finally
            ' cleaning up
            If Not oResponse Is Nothing Then
                ' close the response
                Try
                    oResponse.Close()
                Catch
                End Try
                ' close the response stream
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
                ' release the handle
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

        Return oAllDocuments

    End Function
    ''' <summary>
    ''' Returns the single document with the given id, or Nothing if the request fails.
    ''' </summary>
    Public Shared Function GetDocument(ByVal sID As String) As cIM2Document
        Dim uri As String
        Dim request As Net.HttpWebRequest
        Dim oResponse As Net.HttpWebResponse = Nothing

        Try

            Do
                uri = cIM2Login.CurrentAuthentication.BaseURL()
                If 2 = cIM2Login.RESTAPIVersion Then
                    uri &= "/libraries/" & cIM2Login.msCurrentDatabase
                End If
                ' The id is appended to the path as given, without encoding.
                uri &= "/documents/" & sID
                request = Net.WebRequest.Create(uri)
                request.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
                request.Method = "GET"

                Try
                    ' The loop repeats only if the call returns no response without throwing; any
                    ' exception ends the method with Nothing.
                    oResponse = request.GetResponseAsync.Result
                Catch ex As Exception
                    If TypeOf ex.InnerException Is Net.WebException AndAlso CType(ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(ex.InnerException, Net.WebException).Response.Close()
                    Return Nothing
                End Try
            Loop Until Not oResponse Is Nothing

            Dim reader As New IO.StreamReader(oResponse.GetResponseStream)
            Dim sResponse As String = reader.ReadToEnd()
            reader.Dispose()

            Dim json As New JavaScriptSerializer()
            'here is the problem... to and class are reserved words in VB
            sResponse = sResponse.Replace("""class"":", """documentclass"":")
            sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
            sResponse = sResponse.Replace("""to"":", """sentto"":")
            json.MaxJsonLength = 1000000000
            ' Drops the first eight characters and the last one so only the inner object is
            ' deserialized; this expects an envelope such as an opening {"data": and one closing
            ' brace around the document.
            Return json.Deserialize(Of cIM2Document)(sResponse.Substring(8, sResponse.Length - 9))


        Finally
            ' cleaning up
            If Not oResponse Is Nothing Then
                ' close the response
                Try
                    oResponse.Close()
                Catch
                End Try
                ' close the response stream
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
                ' release the handle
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

    End Function
    ''' <summary>
    ''' Same flow as GetDocument but calls the checkout path for the id and returns the document the
    ''' server sends back.
    ''' </summary>
    Public Shared Function CheckoutDocument(ByVal sID As String) As cIM2Document
        Dim uri As String
        Dim request As Net.HttpWebRequest
        Dim oResponse As Net.HttpWebResponse = Nothing
        Try

            Do
                uri = cIM2Login.CurrentAuthentication.BaseURL()
                If 2 = cIM2Login.RESTAPIVersion Then
                    uri &= "/libraries/" & cIM2Login.msCurrentDatabase
                End If
                uri &= "/documents/" & sID & "/checkout"
                request = Net.WebRequest.Create(uri)
                request.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
                request.Method = "GET"

                Try
                    ' On any failure the error response is closed and Nothing is returned, so
                    ' callers cannot tell the cause.
                    oResponse = request.GetResponseAsync.Result
                Catch ex As Exception
                    If TypeOf ex.InnerException Is Net.WebException AndAlso CType(ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(ex.InnerException, Net.WebException).Response.Close()
                    Return Nothing
                End Try
            Loop Until Not oResponse Is Nothing

            Dim reader As New IO.StreamReader(oResponse.GetResponseStream)
            Dim sResponse As String = reader.ReadToEnd()
            reader.Dispose()

            Dim json As New JavaScriptSerializer()
            'here is the problem... to and class are reserved words in VB
            sResponse = sResponse.Replace("""class"":", """documentclass"":")
            sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
            sResponse = sResponse.Replace("""to"":", """sentto"":")
            json.MaxJsonLength = 1000000000
            ' Strips the same eight-character opening and final character as GetDocument before
            ' deserializing the inner document.
            Return json.Deserialize(Of cIM2Document)(sResponse.Substring(8, sResponse.Length - 9))


        Finally
            ' cleaning up
            If Not oResponse Is Nothing Then
                ' close the response
                Try
                    oResponse.Close()
                Catch
                End Try
                ' close the response stream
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
                ' release the handle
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

    End Function
    ''' <summary>
    ''' Uploads using the file's own name, without extension, as the document name.
    ''' </summary>
    Public Shared Function UploadDocument(ByVal oFolder As cIM2Folder,
                                          ByVal sDocumentPath As String) As cIM2Documents
        Return UploadDocument(oFolder, sDocumentPath, String.Empty)
    End Function
    ''' <summary>
    ''' Returns Nothing when the file does not exist; otherwise returns an object that holds the
    ''' created document on success or error text on failure.
    ''' </summary>
    Public Shared Function UploadDocument(ByVal oFolder As cIM2Folder,
                                          ByVal sDocumentPath As String,
                                          ByVal sDocumentName As String) As cIM2Documents
        Dim oDocuments As New cIM2Documents
        ' Starts in a failed state ("unknown error"), cleared only once at least one created
        ' document is read back.
        oDocuments.SetErrorText(String.Empty)

        Dim oFileInfo As New IO.FileInfo(sDocumentPath)
        If Not oFileInfo.Exists Then
            Return Nothing
        End If

        Dim fileType As String = String.Empty
        Dim fileExt As String = String.Empty
        Try : Dim Dummy = System.Web.MimeMapping.GetMimeMapping(sDocumentPath) : Catch : End Try
        Try
            fileExt = System.IO.Path.GetExtension(sDocumentPath)
            ' Takes the extension without its dot, in lower case; for example "Report.PDF" gives
            ' "pdf" and maps to ACROBAT.
            If Not String.IsNullOrEmpty(fileExt) Then fileExt = fileExt.Substring(1).ToLower
        Catch ex As Exception : End Try

        Dim fs As New System.IO.FileStream(sDocumentPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        ' create document profile
        Dim oDocumentUploadProfile As New cIM2DocumentUploadProfile
        Dim sDocType As String = String.Empty
        ' Extensions not listed leave the document type empty.
        Select Case fileExt
            Case "doc", "rtf" : sDocType = "WORD"
            Case "docx" : sDocType = "WORDX"
            Case "dot", "dotx" : sDocType = "WORDXT"
            Case "txt" : sDocType = "ANSI"
            Case "pdf" : sDocType = "ACROBAT"
            Case "gif" : sDocType = "GIF"
            Case "xls", "csv" : sDocType = "EXCEL"
            Case "xlsx" : sDocType = "EXCELX"
            Case "html", "htm" : sDocType = "HTML"
            Case "ppt" : sDocType = "PPT"
            Case "pptx" : sDocType = "PPTX"
            Case "jpg", "jpeg" : sDocType = "JPEG"
            Case "pub" : sDocType = "PUB"
            Case "vsd" : sDocType = "VISIO"
            Case "tif", "tiff" : sDocType = "TIFF"
            Case "bmp" : sDocType = "BMP"
            Case "xml" : sDocType = "XML"
            Case "wmf" : sDocType = "WMF"
            Case "msg" : sDocType = "MIME"
            Case "png" : sDocType = "PNG"
        End Select
        With oDocumentUploadProfile.doc_profile
            If String.IsNullOrEmpty(sDocumentName) Then
                .name = System.IO.Path.GetFileNameWithoutExtension(sDocumentPath)
            Else
                .name = sDocumentName
            End If
            ' The profile records the size, edit date and creation date of the file on disk.
            .size = oFileInfo.Length
            .type = sDocType
            .docclass = "DOC"
            .author = cIM2Login.CurrentAuthentication.user.user_id
            .docoperator = cIM2Login.CurrentAuthentication.user.user_id
            ' The database comes from the target folder, not from the current login.
            .database = oFolder.database
            .SetEditDate(oFileInfo.LastWriteTime) '"2012-06-29T13:52:57Z"
            .SetCreateDate(oFileInfo.CreationTime)
            .default_security = "private"
            .last_user = cIM2Login.CurrentAuthentication.user.user_id
            .in_use = False
            .is_checked_out = False
            .extension = fileExt
            .has_attachment = False
            .is_hipaa = False
        End With
        ' Grants the uploading user full access as the only user trustee added here.
        Dim oTrustee As New cIM2DocumentUploadTrustee
        oTrustee.name = cIM2Login.CurrentAuthentication.user.full_name
        oTrustee.id = cIM2Login.CurrentAuthentication.user.user_id
        oTrustee.access = "full_access"
        oDocumentUploadProfile.user_trustees.Add(oTrustee)

        ' create filedata object
        Dim oFileData As New cIM2DocumentUpload
        oFileData.profile = oDocumentUploadProfile
        ' ReDim to Length - 1 gives an array of exactly Length bytes, which a single Read then
        ' fills from offset 0.
        ReDim oFileData.file(oFileInfo.Length - 1)
        fs.Read(oFileData.file, 0, oFileInfo.Length)

        fs.Dispose() ' close the file

        ' Convert profile to JSON
        Dim json As New JavaScriptSerializer()
        ' The profile classes use docclass and docoperator as property names; they are renamed
        ' back to the class and operator keys in the JSON.
        Dim profileJSON As String = json.Serialize(oDocumentUploadProfile)
        profileJSON = profileJSON.Replace("""docclass"":", """class"":")
        profileJSON = profileJSON.Replace("""docoperator"":", """operator"":")
        Dim responseContent As Net.HttpWebResponse = Nothing

        ' upload the file
        Dim boundary As String = String.Format("----------{0}", DateTime.Now.Ticks.ToString("x"))
        Dim uri As String = cIM2Login.CurrentAuthentication.BaseURL()
        If 2 = cIM2Login.RESTAPIVersion Then uri &= "/libraries/" & cIM2Login.msCurrentDatabase
        ' The folder id goes into the path, and the created document is posted into that folder.
        uri &= "/folders/" & oFolder.id & "/documents"

        ' Create the request and write parameters
        Dim req As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(uri)
        req.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
        req.Method = "POST"
        req.Accept = "application/json"
        req.KeepAlive = True
        req.ContentType = "multipart/form-data; boundary=" + boundary
        ' For the Multipart/form-data we should write it into Request  stream.
        Dim oRequestBody As New System.IO.MemoryStream
        ' The body has two parts in order: the JSON profile, then the raw file bytes, then the
        ' closing boundary marked with a trailing "--".
        With New System.IO.StreamWriter(oRequestBody)
            .Write(vbCrLf)
            .Write("--")
            .Write(boundary)
            .Write(vbCrLf)
            .Write("Content-Disposition: form-data; name=""profile""; Content-Type=""application/json""")
            .Write(vbCrLf)
            .Write("charset=utf-8")
            .Write(vbCrLf)
            .Write("Content-Transfer-Encoding: 8bit")
            .Write(vbCrLf)
            .Write(vbCrLf)
            .Write(profileJSON)
            .Write(vbCrLf)
            .Write("--")
            .Write(boundary)
            .Write(vbCrLf)
            Dim content As String = "Content-Disposition: form-data; name=""myFile""; filename=""{0}""" & vbCrLf & "Content-Type: application/octet-stream; charset=ISO-8859-1" + vbCrLf + vbCrLf
            ' The format overload puts the file name, with extension, in place of {0}.
            .Write(content, IO.Path.GetFileName(sDocumentPath))
            ' The writer buffers text, so it must be flushed before the file bytes are written
            ' straight to the memory stream; otherwise the part headers would land after the file
            ' content.
            .Flush()

            oRequestBody.Write(oFileData.file, 0, oFileData.file.Count)

            .Write(vbCrLf)
            .Write("--")
            .Write(boundary)
            .Write("--")
            .Write(vbCrLf)
            .Flush()
        End With

        ' The whole body is built in memory first, so its exact length can be sent before the
        ' request stream is opened.
        req.ContentLength = oRequestBody.Length

        Dim stream As System.IO.Stream = req.GetRequestStream()
        oRequestBody.WriteTo(stream)
        stream.Close()

        Try
            responseContent = req.GetResponseAsync.Result
        Catch ex As Exception
            If Not stream Is Nothing Then stream.Dispose()
            Try
                ' The WebException may be the exception itself or, when it comes through the
                ' blocking Result, its InnerException.
                Dim oWebException As Net.WebException = TryCast(ex, Net.WebException)
                If oWebException Is Nothing Then oWebException = TryCast(ex.InnerException, Net.WebException)
                responseContent = TryCast(oWebException.Response, Net.HttpWebResponse)
            Catch
            End Try
            Dim sErrorMessage As String = ex.Message
            If Not responseContent Is Nothing Then
                Dim errorReader As New IO.StreamReader(responseContent.GetResponseStream)
                ' If the server sent an error body, that body replaces the exception message.
                sErrorMessage = errorReader.ReadToEnd()
                errorReader.Dispose()
                Dim errorJson As New JavaScriptSerializer()
                Dim oError As Object = Nothing
                Try
                    oError = errorJson.Deserialize(Of Object)(sErrorMessage)
                    ' Tries to pull error.message out of the JSON body; if the body is not JSON or
                    ' lacks that path, the raw body text is kept.
                    sErrorMessage = oError.item("error").item("message")
                Catch
                End Try
            End If
            oDocuments.SetErrorText("Error performing request: " & sErrorMessage)
            Return oDocuments
        End Try

        ' The request stream was already closed after the body was written; this dispose is
        ' wrapped so a second release cannot throw.
        If Not stream Is Nothing Then
            Try
                stream.Dispose()
            Catch
            End Try
        End If

        If Not responseContent Is Nothing Then
            Dim reader As New IO.StreamReader(responseContent.GetResponseStream)
            Dim sResponse As String = reader.ReadToEnd()
            reader.Dispose()

            Dim responseJson As New JavaScriptSerializer()
            sResponse = sResponse.Replace("""class"":", """documentclass"":")
            sResponse = sResponse.Replace("""operator"":", """documentoperator"":")
            sResponse = sResponse.Replace("""to"":", """sentto"":")
            responseJson.MaxJsonLength = 1000000000
            ' An empty reply returns the object still carrying its initial "unknown error" state.
            If String.IsNullOrEmpty(sResponse) Then
                Return oDocuments
            End If
            Try
                Dim oDocument As cIM2Document = Nothing
                ' The reply is read as a dictionary and its "data" entry is taken as the created
                ' document; a missing key or a bad reply falls into the Catch and leaves the error
                ' state set.
                oDocument = responseJson.Deserialize(Of Dictionary(Of String, cIM2Document))(sResponse)("data")
                If Not oDocument Is Nothing Then
                    oDocuments.data = New List(Of cIM2Document)
                    oDocuments.data.Add(oDocument)
                End If
            Catch
                Return oDocuments
            End Try
            oDocuments.total_count = If(oDocuments.data Is Nothing, 0, oDocuments.data.Count)
            ' Success is judged by having at least one document, so a reply with a null "data"
            ' entry still reports an error.
            If oDocuments.total_count > 0 Then oDocuments.ClearError()
        End If

        Return oDocuments


    End Function

    ''' <summary>
    ''' Sort orders accepted by the listing methods; any value other than None forces the full fetch
    ''' and a local sort by id, name, edit date or type.
    ''' </summary>
    Public Enum lvDocumentSort
        None = 0
        idAsc = 1
        idDesc = 2
        nameAsc = 3
        nameDesc = 4
        editAsc = 5
        editDesc = 6
        typeAsc = 7
        typeDesc = 8
    End Enum

End Class
