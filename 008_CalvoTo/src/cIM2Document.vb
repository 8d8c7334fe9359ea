' Holds one document's metadata from a document-management REST service and moves that document's
' content between the service and local disk. Instances are flat property bags, and the shared
' Search predicate tests one against the process-wide SearchValue. Download saves this instance's
' file into the session temp folder and passes the path to LaunchDocument subscribers. DownloadID
' and CheckoutID first look up metadata by ID to name the file, then GET or check out the content
' into a given folder and return its path. All three requests read their base URL, library and
' X-Auth-Token from shared cIM2Login state, so that state must be filled before they are called;
' Launch opens a document through the registered iwl: link handler, using the stored iwl value or
' a link built from a parsed ID.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports System.Windows

''' <summary>
''' Properties are plain backing-field wrappers with no validation; Search reads the text fields,
''' the download methods read id, name and extension, and Launch reads iwl.
''' </summary>
Public Class cIM2Document
    ''' <summary>
    ''' Appended into the download URL path by Download and matched by Search.
    ''' </summary>
    Public Property id As String
        Get
            Return _id
        End Get
        Set
            _id = Value
        End Set
    End Property

    Private _id As String

    ''' <summary>
    ''' Matched by Search; DownloadID and CheckoutID build their target file name from it.
    ''' </summary>
    Public Property name As String
        Get
            Return _name
        End Get
        Set
            _name = Value
        End Set
    End Property

    Private _name As String
    ''' <summary>
    ''' Date properties are non-nullable, so an unset one reads as Date.MinValue rather than
    ''' Nothing; the Integer and Boolean ones likewise default to 0 and False.
    ''' </summary>
    Public Property edit_date As Date
        Get
            Return _edit_date
        End Get
        Set
            _edit_date = Value
        End Set
    End Property

    Private _edit_date As Date
    Public Property author As String
        Get
            Return _author
        End Get
        Set
            _author = Value
        End Set
    End Property

    Private _author As String
    Public Property author_description As String
        Get
            Return _author_description
        End Get
        Set
            _author_description = Value
        End Set
    End Property

    Private _author_description As String
    Public Property documentclass As String
        Get
            Return _documentclass
        End Get
        Set
            _documentclass = Value
        End Set
    End Property

    Private _documentclass As String
    Public Property comment As String
        Get
            Return _comment
        End Get
        Set
            _comment = Value
        End Set
    End Property

    Private _comment As String
    Public Property content_type As String
        Get
            Return _content_type
        End Get
        Set
            _content_type = Value
        End Set
    End Property

    Private _content_type As String
    Public Property conversation_id As String
        Get
            Return _conversation_id
        End Get
        Set
            _conversation_id = Value
        End Set
    End Property

    Private _conversation_id As String
    Public Property conversation_name As String
        Get
            Return _conversation_name
        End Get
        Set
            _conversation_name = Value
        End Set
    End Property

    Private _conversation_name As String
    Public Property create_date As Date
        Get
            Return _create_date
        End Get
        Set
            _create_date = Value
        End Set
    End Property

    Private _create_date As Date
    Public Property custom1 As String
        Get
            Return _custom1
        End Get
        Set
            _custom1 = Value
        End Set
    End Property

    Private _custom1 As String
    Public Property custom13 As String
        Get
            Return _custom13
        End Get
        Set
            _custom13 = Value
        End Set
    End Property

    Private _custom13 As String
    Public Property custom14 As String
        Get
            Return _custom14
        End Get
        Set
            _custom14 = Value
        End Set
    End Property

    Private _custom14 As String
    Public Property custom1_description As String
        Get
            Return _custom1_description
        End Get
        Set
            _custom1_description = Value
        End Set
    End Property

    Private _custom1_description As String
    Public Property custom2 As String
        Get
            Return _custom2
        End Get
        Set
            _custom2 = Value
        End Set
    End Property

    Private _custom2 As String
    Public Property custom22 As String
        Get
            Return _custom22
        End Get
        Set
            _custom22 = Value
        End Set
    End Property

    Private _custom22 As String
    Public Property custom29 As String
        Get
            Return _custom29
        End Get
        Set
            _custom29 = Value
        End Set
    End Property

    Private _custom29 As String
    Public Property custom29_description As String
        Get
            Return _custom29_description
        End Get
        Set
            _custom29_description = Value
        End Set
    End Property

    Private _custom29_description As String
    Public Property custom2_description As String
        Get
            Return _custom2_description
        End Get
        Set
            _custom2_description = Value
        End Set
    End Property

    Private _custom2_description As String
    Public Property custom30 As String
        Get
            Return _custom30
        End Get
        Set
            _custom30 = Value
        End Set
    End Property

    Private _custom30 As String
    Public Property custom30_description As String
        Get
            Return _custom30_description
        End Get
        Set
            _custom30_description = Value
        End Set
    End Property

    Private _custom30_description As String
    Public Property custom4 As String
        Get
            Return _custom4
        End Get
        Set
            _custom4 = Value
        End Set
    End Property

    Private _custom4 As String
    Public Property custom4_description As String
        Get
            Return _custom4_description
        End Get
        Set
            _custom4_description = Value
        End Set
    End Property

    Private _custom4_description As String
    Public Property database As String
        Get
            Return _database
        End Get
        Set
            _database = Value
        End Set
    End Property

    Private _database As String
    Public Property default_security As String
        Get
            Return _default_security
        End Get
        Set
            _default_security = Value
        End Set
    End Property

    Private _default_security As String
    Public Property document_number As Integer
        Get
            Return _document_number
        End Get
        Set
            _document_number = Value
        End Set
    End Property

    Private _document_number As Integer
    Public Property edit_profile_date As Date
        Get
            Return _edit_profile_date
        End Get
        Set
            _edit_profile_date = Value
        End Set
    End Property

    Private _edit_profile_date As Date
    ''' <summary>
    ''' Added after a dot to every saved file name; the ID-based methods omit the dot when this is
    ''' empty, while Download always adds it.
    ''' </summary>
    Public Property extension As String
        Get
            Return _extension
        End Get
        Set
            _extension = Value
        End Set
    End Property

    Private _extension As String
    Public Property file_create_date As Date
        Get
            Return _file_create_date
        End Get
        Set
            _file_create_date = Value
        End Set
    End Property

    Private _file_create_date As Date
    Public Property file_edit_date As Date
        Get
            Return _file_edit_date
        End Get
        Set
            _file_edit_date = Value
        End Set
    End Property

    Private _file_edit_date As Date
    Public Property from As String
        Get
            Return _from
        End Get
        Set
            _from = Value
        End Set
    End Property

    Private _from As String
    Public Property has_attachment As Boolean
        Get
            Return _has_attachment
        End Get
        Set
            _has_attachment = Value
        End Set
    End Property

    Private _has_attachment As Boolean
    Public Property in_use As Boolean
        Get
            Return _in_use
        End Get
        Set
            _in_use = Value
        End Set
    End Property

    Private _in_use As Boolean
    Public Property is_checked_out As Boolean
        Get
            Return _is_checked_out
        End Get
        Set
            _is_checked_out = Value
        End Set
    End Property

    Private _is_checked_out As Boolean
    Public Property is_hipaa As Boolean
        Get
            Return _is_hipaa
        End Get
        Set
            _is_hipaa = Value
        End Set
    End Property

    Private _is_hipaa As Boolean
    ''' <summary>
    ''' When Launch finds this filled in, it opens it instead of building a link from the parsed ID.
    ''' </summary>
    Public Property iwl As String
        Get
            Return _iwl
        End Get
        Set
            _iwl = Value
        End Set
    End Property

    Private _iwl As String
    Public Property last_user As String
        Get
            Return _last_user
        End Get
        Set
            _last_user = Value
        End Set
    End Property

    Private _last_user As String
    Public Property documentoperator As String
        Get
            Return _documentoperator
        End Get
        Set
            _documentoperator = Value
        End Set
    End Property

    Private _documentoperator As String
    Public Property operator_description As String
        Get
            Return _operator_description
        End Get
        Set
            _operator_description = Value
        End Set
    End Property

    Private _operator_description As String
    Public Property received_date As Date
        Get
            Return _received_date
        End Get
        Set
            _received_date = Value
        End Set
    End Property

    Private _received_date As Date
    Public Property size As Integer
        Get
            Return _size
        End Get
        Set
            _size = Value
        End Set
    End Property

    Private _size As Integer
    Public Property subject As String
        Get
            Return _subject
        End Get
        Set
            _subject = Value
        End Set
    End Property

    Private _subject As String
    Public Property sentto As String
        Get
            Return _sentto
        End Get
        Set
            _sentto = Value
        End Set
    End Property

    Private _sentto As String
    Public Property type As String
        Get
            Return _type
        End Get
        Set
            _type = Value
        End Set
    End Property

    Private _type As String
    Public Property version As Integer
        Get
            Return _version
        End Get
        Set
            _version = Value
        End Set
    End Property

    Private _version As Integer
    Public Property wstype As String
        Get
            Return _wstype
        End Get
        Set
            _wstype = Value
        End Set
    End Property

    Private _wstype As String

    ''' <summary>
    ''' One value shared by the whole process: changing it changes the result of every later Search
    ''' call, whatever instance is passed.
    ''' </summary>
    Public Shared SearchValue As String

    ''' <summary>
    ''' Shared, so handlers attach to the class rather than an instance and receive every file that
    ''' any instance's Download saves.
    ''' </summary>
    Public Shared Event LaunchDocument(sFile As String, oOwner As Window)

    ''' <summary>
    ''' Returns True when SearchValue is Nothing or empty, or when it occurs anywhere in name, id,
    ''' comment, subject or one of the four description fields, compared case-insensitively in the
    ''' current culture; fields that are Nothing or empty are skipped. For example, SearchValue
    ''' "rep" matches a name of "Quarterly REPORT". The first matching field ends the scan.
    ''' </summary>
    Public Shared Function Search(oDocument As cIM2Document) As Boolean
        Search = False
        If String.IsNullOrEmpty(SearchValue) Then
            Return True
        Else
            With oDocument
                If Not String.IsNullOrEmpty(.name) Then
                    If .name.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.id) Then
                    If .id.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.comment) Then
                    If .comment.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.subject) Then
                    If .subject.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.custom1_description) Then
                    If .custom1_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.custom2_description) Then
                    If .custom2_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.custom29_description) Then
                    If .custom29_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
                If Not String.IsNullOrEmpty(.custom30_description) Then
                    If .custom30_description.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Return True
                    End If
                End If
            End With
            Search = False
        End If
    End Function

    ''' <summary>
    ''' Single place the shared event is raised; RaiseEvent calls the handlers synchronously, so
    ''' they finish before Download continues.
    ''' </summary>
    Private Shared Sub RaiseLaunchDocument(sFile As String, oOwner As Window)
        RaiseEvent LaunchDocument(sFile, oOwner)
    End Sub

    ''' <summary>
    ''' Fetches this document's content by id, writes it to a new file in Globals.SessionTempFolder
    ''' and raises LaunchDocument with that path and oOwner. Every failure is swallowed and the
    ''' return is String.Empty on every path, so callers learn of success only through the event.
    ''' </summary>
    Public Function Download(oOwner As Window) As String
        Dim WebRequest As HttpWebRequest
        Dim WebResponse As HttpWebResponse
        WebResponse = Nothing

        Dim oDocuments As New cIM2Documents
        oDocuments.data = New List(Of cIM2Document)

        Try
            ' {server}/work/cs/dms/api/v2/libraries/MAIN/documents/{id}/download
            Dim BaseURL As String = cIM2Login.CurrentAuthentication.BaseURL()
            ' The library segment is added only for RESTAPIVersion 2: with base "<base>", database
            ' "MAIN" and id 42 the URL becomes "<base>/libraries/MAIN/documents/42/download",
            ' otherwise "<base>/documents/42/download".
            If cIM2Login.RESTAPIVersion = 2 Then
                BaseURL = BaseURL & "/libraries/" & cIM2Login.msCurrentDatabase
            End If
            BaseURL = BaseURL & "/documents/" & id & "/download"
            WebRequest = WebRequest.Create(BaseURL)
            ' The token is read from the current authentication on each call, so a re-login
            ' between calls is picked up without further changes.
            WebRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            WebRequest.Method = "GET"

            Try
                ' Result blocks the calling thread until the response headers arrive; failures
                ' surface wrapped in an AggregateException.
                WebResponse = WebRequest.GetResponseAsync.Result
            Catch Ex As Exception
                ' An HTTP error status makes the request throw a WebException, found here as the
                ' InnerException; closing its attached response frees the connection. WebResponse
                ' then stays Nothing and no file is written.
                If TypeOf Ex.InnerException Is Net.WebException AndAlso CType(Ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(Ex.InnerException, Net.WebException).Response.Close()
                'There is a bug with lots of errors in the api. Ignore
            End Try

            If WebResponse IsNot Nothing Then
                Dim ResponseStream As IO.Stream = WebResponse.GetResponseStream()
                Dim memStream As New IO.MemoryStream
                Dim bytesCount As Integer
                ' Naming by the current tick count keeps names distinct between calls; e.g. ticks
                ' 638000000000000000 and extension "docx" give "638000000000000000.docx".
                Dim sFile As String = IO.Path.Combine(Globals.SessionTempFolder, DateTime.Now.Ticks.ToString() & "." & extension)

                Dim bytes As [Byte]() = New [Byte](4095) {}
                ' Read returns 0 only at end of stream, so the loop copies the whole body into
                ' memory in blocks of at most 4096 bytes before anything touches the disk; an
                ' exception while reading is swallowed below and leaves no file.
                bytesCount = ResponseStream.Read(bytes, 0, 4096)

                Do While bytesCount > 0
                    memStream.Write(bytes, 0, bytesCount)
                    bytesCount = ResponseStream.Read(bytes, 0, 4096)
                Loop

                ResponseStream.Close()
                ResponseStream.Dispose()

                IO.File.WriteAllBytes(sFile, memStream.ToArray())

                memStream.Close()
                memStream.Dispose()

                ' Raised only after the file is fully written and the response stream closed, so
                ' handlers can open the file at once.
                RaiseLaunchDocument(sFile, oOwner)
            End If
        Catch ex As Exception

        Finally
            ' Runs on every exit, including swallowed exceptions, so the response is released
            ' whenever one was obtained.
            If WebResponse IsNot Nothing Then
                WebResponse.Dispose()
            End If
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Saves the document with ID sID into sToFolder under its own name and returns the full path,
    ''' or String.Empty if the lookup, request, old-file removal or write fails.
    ''' </summary>
    Public Shared Function DownloadID(sID As String, sToFolder As String) As String
        Dim WebRequest As HttpWebRequest
        Dim WebResponse As HttpWebResponse = Nothing
        Dim ResponseStream As IO.Stream = Nothing
        Dim memStream As IO.MemoryStream = Nothing

        Dim oDocuments As New cIM2Documents
        Dim sToFile As String = String.Empty
        Try
            Dim odocument As cIM2Document = Nothing
            ' The lookup runs before any request so the target file name is fixed first.
            odocument = cIM2Documents.GetDocument(sID)
            ' E.g. if Globals.MakeFilePathEvenSafer returns "Report" and extension is "pdf", the
            ' file is "Report.pdf"; with an empty extension it is just "Report".
            sToFile = Globals.MakeFilePathEvenSafer(odocument.name)
            If Not String.IsNullOrEmpty(odocument.extension) Then
                sToFile = sToFile & "." & odocument.extension
            End If
        Catch
            ' Any exception here, including one from a Nothing document, ends the call before a
            ' request is made.
            Return String.Empty
        End Try
        oDocuments.data = New List(Of cIM2Document)

        Try
            ' {server}/work/cs/dms/api/v2/libraries/MAIN/documents/{id}/download
            Dim BaseURL As String = cIM2Login.CurrentAuthentication.BaseURL()
            ' Same URL rule as Download: the library segment appears only for RESTAPIVersion 2.
            If cIM2Login.RESTAPIVersion = 2 Then
                BaseURL = BaseURL & "/libraries/" & cIM2Login.msCurrentDatabase
            End If
            BaseURL = BaseURL & "/documents/" & sID & "/download"
            WebRequest = WebRequest.Create(BaseURL)
            WebRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            WebRequest.Method = "GET"

            Try
                ' As in Download, an error response is closed and ignored, leaving WebResponse
                ' Nothing and the method returning String.Empty.
                WebResponse = WebRequest.GetResponseAsync.Result
            Catch Ex As Exception
                If TypeOf Ex.InnerException Is Net.WebException AndAlso CType(Ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(Ex.InnerException, Net.WebException).Response.Close()
                'There is a bug with lots of errors in the api. Ignore
            End Try

            If WebResponse IsNot Nothing Then
                Dim sFile As String
                ResponseStream = WebResponse.GetResponseStream()
                memStream = New IO.MemoryStream()

                Dim bytes As [Byte]() = New [Byte](4095) {}

                Dim bytesCount As Integer
                sFile = IO.Path.Combine(sToFolder, sToFile)
                ' The old file is removed only once a response is in hand, so a failed request
                ' leaves it untouched. Attributes are reset first because File.Delete fails on a
                ' read-only file; if removal still fails, the Return runs the Finally cleanup.
                If IO.File.Exists(sFile) Then
                    Try
                        IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                        IO.File.Delete(sFile)
                    Catch
                        Return String.Empty
                    End Try
                End If
                ' Buffers the whole body in memory, as Download does, then writes it in one call.
                bytesCount = ResponseStream.Read(bytes, 0, 4096)

                Do While bytesCount > 0
                    memStream.Write(bytes, 0, bytesCount)
                    bytesCount = ResponseStream.Read(bytes, 0, 4096)
                Loop

                ResponseStream.Close()
                ResponseStream.Dispose()
                ResponseStream = Nothing

                IO.File.WriteAllBytes(sFile, memStream.ToArray())

                memStream.Close()
                memStream.Dispose()
                memStream = Nothing

                ' The result is Path.Combine(sToFolder, sToFile); the Finally still runs but finds
                ' the streams already set to Nothing.
                Return sFile
            End If
        Catch
        Finally
            ' Each object is set to Nothing once released, so these blocks only act on what an
            ' early Return or exception left open, and each release is wrapped separately so one
            ' failure does not skip the rest.
            If memStream IsNot Nothing Then
                Try
                    memStream.Close()
                    memStream.Dispose()
                    memStream = Nothing
                Catch
                End Try
            End If
            If ResponseStream IsNot Nothing Then
                Try
                    ResponseStream.Close()
                Catch
                End Try
                Try
                    ResponseStream.Dispose()
                Catch
                End Try
                ResponseStream = Nothing
            End If
            If memStream IsNot Nothing Then
                Try
                    memStream.Close()
                    memStream.Dispose()
                    memStream = Nothing
                Catch
                End Try
            End If
            If WebResponse IsNot Nothing Then
                Try
                    WebResponse.Dispose()
                Catch
                End Try
                WebResponse = Nothing
            End If
        End Try
        ' Reached when no response was obtained or an exception was swallowed.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks out the document with ID sID by POSTing a JSON request and saves the response body
    ''' into sToFolder under the document's own name, returning the full path or String.Empty on any
    ''' failure, with the same naming and overwrite rules as DownloadID.
    ''' </summary>
    Public Shared Function CheckoutID(sID As String, sToFolder As String) As String
        Dim WebRequest As HttpWebRequest
        Dim WebResponse As HttpWebResponse = Nothing
        Dim ResponseStream As IO.Stream = Nothing
        Dim memStream As IO.MemoryStream = Nothing

        Dim oDocuments As New cIM2Documents
        Dim sToFile As String = String.Empty
        Try
            Dim odocument As cIM2Document = Nothing
            odocument = cIM2Documents.GetDocument(sID)
            sToFile = Globals.MakeFilePathEvenSafer(odocument.name)
            If Not String.IsNullOrEmpty(odocument.extension) Then
                sToFile = sToFile & "." & odocument.extension
            End If
        Catch
            Return String.Empty
        End Try
        oDocuments.data = New List(Of cIM2Document)

        Dim xmemStream As IO.MemoryStream = Nothing
        Dim xStreamWriter As IO.StreamWriter = Nothing
        Dim xReqStream As IO.Stream = Nothing
        Try
            ' {server}/work/cs/dms/api/v2/libraries/MAIN/documents/{id}/checkout
            WebRequest = WebRequest.Create(cIM2Login.CurrentAuthentication.BaseURLV2() & "/libraries/" & cIM2Login.msCurrentDatabase & "/documents/" & sID & "/checkout")
            ' Unlike the download methods, the checkout URL above always uses BaseURLV2 with the
            ' library segment, whatever RESTAPIVersion is.
            WebRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            WebRequest.ContentType = "application/json"
            WebRequest.Method = "POST"

            Dim BaseObj As cIM2DocIdCheckoutPostRequest = Nothing
            BaseObj = New cIM2DocIdCheckoutPostRequest
            BaseObj.appname = "Evlavel"
            BaseObj.comments = "Checked out by me"
            ' The checkout is recorded as due one hour after the local time of the call, at this
            ' machine's name, with sToFolder as its path.
            BaseObj.due_date = Date.Now.AddHours(1)
            BaseObj.location = Environment.MachineName
            BaseObj.path = sToFolder

            ' JavaScriptSerializer writes the request object's public properties as JSON fields
            ' named as in cIM2DocIdCheckoutPostRequest.
            Dim ser As New JavaScriptSerializer
            Dim jsonString As String = ser.Serialize(BaseObj)
            xmemStream = New IO.MemoryStream
            xStreamWriter = New IO.StreamWriter(xmemStream)
            xStreamWriter.Write(jsonString)
            ' StreamWriter buffers text, so without Flush xmemStream would be short and
            ' ContentLength would not match the body; the default encoding is UTF-8, so Length
            ' counts bytes, not characters.
            xStreamWriter.Flush()

            ' HttpWebRequest accepts no header changes once the request stream is obtained, so
            ' ContentLength must be set first.
            WebRequest.ContentLength = xmemStream.Length
            xReqStream = WebRequest.GetRequestStream()
            ' MemoryStream.WriteTo copies the whole buffer regardless of Position, so no rewind is
            ' needed after the writes above.
            xmemStream.WriteTo(xReqStream)
            ' Closing the request stream completes the body before the response is requested.
            xReqStream.Close()

            Try
                ' A rejected checkout is closed and ignored like a failed download, so no file is
                ' written.
                WebResponse = WebRequest.GetResponseAsync.Result
            Catch Ex As Exception
                If TypeOf Ex.InnerException Is Net.WebException AndAlso CType(Ex.InnerException, Net.WebException).Response IsNot Nothing Then CType(Ex.InnerException, Net.WebException).Response.Close()
                'There is a bug with lots of errors in the api. Ignore
            End Try

            If WebResponse IsNot Nothing Then
                Dim sFile As String
                ResponseStream = WebResponse.GetResponseStream()
                memStream = New IO.MemoryStream()

                Dim bytes As [Byte]() = New [Byte](4095) {}

                Dim bytesCount As Integer
                sFile = IO.Path.Combine(sToFolder, sToFile)
                ' Same overwrite rule as DownloadID: an existing file is cleared of attributes and
                ' deleted only after a response is in hand.
                If IO.File.Exists(sFile) Then
                    Try
                        IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                        IO.File.Delete(sFile)
                    Catch
                        Return String.Empty
                    End Try
                End If
                bytesCount = ResponseStream.Read(bytes, 0, 4096)

                Do While bytesCount > 0
                    memStream.Write(bytes, 0, bytesCount)
                    bytesCount = ResponseStream.Read(bytes, 0, 4096)
                Loop

                ResponseStream.Close()
                ResponseStream.Dispose()
                ResponseStream = Nothing

                ' The checkout response body is taken as the file content as is.
                IO.File.WriteAllBytes(sFile, memStream.ToArray())

                memStream.Close()
                memStream.Dispose()
                memStream = Nothing

                Return sFile
            End If
        Catch ex As Exception
        Finally
            ' Besides the response-side objects, this Finally also releases the request body
            ' stream, writer and buffer; closing the writer also closes xmemStream.
            If xReqStream IsNot Nothing Then
                Try
                    xReqStream.Dispose()
                Catch
                End Try
                xReqStream = Nothing
            End If
            If xStreamWriter IsNot Nothing Then
                Try
                    xStreamWriter.Close()
                Catch
                End Try
                Try
                    xStreamWriter.Dispose()
                Catch
                End Try
                xStreamWriter = Nothing
            End If
            If xmemStream IsNot Nothing Then
                Try
                    xmemStream.Close()
                Catch
                End Try
                Try
                    xmemStream.Dispose()
                Catch
                End Try
                xmemStream = Nothing
            End If
            If memStream IsNot Nothing Then
                Try
                    memStream.Close()
                    memStream.Dispose()
                    memStream = Nothing
                Catch
                End Try
            End If
            If ResponseStream IsNot Nothing Then
                Try
                    ResponseStream.Close()
                Catch
                End Try
                Try
                    ResponseStream.Dispose()
                Catch
                End Try
                ResponseStream = Nothing
            End If
            If memStream IsNot Nothing Then
                Try
                    memStream.Close()
                    memStream.Dispose()
                    memStream = Nothing
                Catch
                End Try
            End If
            If WebResponse IsNot Nothing Then
                Try
                    WebResponse.Dispose()
                Catch
                End Try
                WebResponse = Nothing
            End If
        End Try
        ' Reached when the response failed or an exception was swallowed.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Opens a document through the iwl: link handler. Returns True with sError cleared once the
    ''' link is started; otherwise returns False with a message in sError. sServer is used only when
    ''' the link is built from a parsed sID.
    ''' </summary>
    Public Shared Function Launch(sServer As String, sID As String, ByRef sError As String) As Boolean
        Dim iVersion As Integer = 0
        Dim iNumber As Integer = 0
        Dim sLibrary As String = String.Empty
        Dim sIwl As String = String.Empty
        Try
            ' A stored link from the document record takes priority over parsing sID. If the
            ' lookup throws or iwl is Nothing, the Catch clears sIwl and the ID is parsed
            ' instead.
            sIwl = cIM2Documents.GetDocument(sID).iwl
            ' Collapses runs of "&" one step per pass until no "&&" remains; e.g. "a&&&b" becomes
            ' "a&&b", then "a&b".
            Do Until sIwl.Replace("&&", "&").Length = sIwl.Length
                sIwl = sIwl.Replace("&&", "&")
            Loop
            ' Adds "&latest=1" unless "&latest" is already present in any letter case; e.g.
            ' "iwl:dms=S&&lib=L&num=7" ends as "iwl:dms=S&lib=L&num=7&latest=1".
            If sIwl.IndexOf("&latest", 0, StringComparison.InvariantCultureIgnoreCase) < 0 Then
                sIwl = sIwl + "&latest=1"
            End If
        Catch
            sIwl = String.Empty
        End Try
        ' The ID is parsed only when no stored link was found.
        If String.IsNullOrEmpty(sIwl) Then

            ' Three or more "!" pick the first branch: removing n of them leaves Length - n, and
            ' Length - 1 > Length - n + 1 holds only when n > 2. "a!b!c!database:LIB:doc:1234,5:"
            ' has three and takes the first branch; "LIB!1234.5" has one and takes the second.
            If sID.Length - 1 > sID.Replace("!", "").Length + 1 Then
                'New iManage Work 10
                Try
                    ' If "!database:" is absent, IndexOf returns -1, Substring throws and sID is
                    ' left as it was.
                    sID = sID.Substring(sID.IndexOf("!database:"))
                Catch ex As Exception
                    'Ignore
                End Try
                ' Drops the ten characters of "!database:", leaving e.g. "LIB:doc:1234,5:".
                sID = sID.Substring(10)
                sLibrary = String.Empty
                Try
                    ' Library is the trimmed text before the first colon, "LIB" in the example;
                    ' with no colon the Substring throws and the empty library is rejected below.
                    sLibrary = sID.Substring(0, sID.IndexOf(":")).Trim
                Catch
                End Try
                If String.IsNullOrEmpty(sLibrary) Then
                    sError = "Invalid Library"
                    Return False
                End If
                Try
                    ' Each of these two steps drops text through the next colon: "LIB:doc:1234,5:"
                    ' becomes "doc:1234,5:", then "1234,5:". With no colon IndexOf + 1 is 0 and
                    ' the string is unchanged.
                    sID = sID.Substring(sID.IndexOf(":") + 1)
                Catch
                End Try
                Try
                    sID = sID.Substring(sID.IndexOf(":") + 1)
                Catch
                End Try
                If Not String.IsNullOrEmpty(sID) Then
                    ' Removes one trailing colon, giving "1234,5".
                    If sID.Substring(sID.Length - 1, 1) = ":" Then
                        sID = sID.Substring(0, sID.Length - 1)
                    End If
                End If
                sID = sID.Trim
                Try
                    ' Version is the text after the first comma, 5 in the example, converted
                    ' implicitly to Integer; non-numeric or empty text throws and is reported.
                    ' With no comma, either this conversion or the Substring(0, -1) in the number
                    ' step throws, so an ID without a comma is always rejected.
                    iVersion = sID.Substring(sID.IndexOf(",") + 1)
                Catch
                    sError = "Invalid Version"
                    Return False
                End Try
                Try
                    ' Number is the text before the first comma, 1234 in the example.
                    iNumber = sID.Substring(0, sID.IndexOf(","))
                Catch
                    sError = "Invalid Document"
                    Return False
                End Try
            Else
                'Classic iManage Work
                Try
                    ' Version is the text after the last dot: "LIB!1234.5" gives 5 and leaves
                    ' "LIB!1234". Without a dot, either the whole ID fails to convert or the
                    ' Substring(0, -1) on the next line throws, so such an ID always ends here
                    ' with an error.
                    iVersion = sID.Substring(sID.LastIndexOf(".") + 1)
                    sID = sID.Substring(0, sID.LastIndexOf("."))
                Catch ex As Exception
                    sError = "Invalid Document Version" & vbCrLf & vbCrLf & ex.Message
                    Return False
                End Try
                ' Zero or negative versions are rejected, e.g. "LIB!1234.0".
                If iVersion < 1 Then
                    sError = "Invalid Document Version"
                    Return False
                End If
                Try
                    ' Number is the text after the last "!", 1234, leaving "LIB"; without a "!"
                    ' the same reasoning as for the dot makes this step fail.
                    iNumber = sID.Substring(sID.LastIndexOf("!") + 1)
                    sID = sID.Substring(0, sID.LastIndexOf("!"))
                Catch ex As Exception
                    sError = "Invalid Document ID" & vbCrLf & vbCrLf & ex.Message
                    Return False
                End Try
                If iNumber < 1 Then
                    sError = "Invalid Document ID"
                    Return False
                End If
                Try
                    ' In this branch the library is whatever precedes the last "!", trimmed.
                    sLibrary = sID.Trim
                Catch
                End Try
                If String.IsNullOrEmpty(sLibrary) Then
                    sError = "Invalid Library"
                    Return False
                End If
            End If
        End If

        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' Opens the 64-bit view of the classes root; on 32-bit Windows that request returns
            ' the 32-bit view instead.
            RegKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.ClassesRoot, Microsoft.Win32.RegistryView.Registry64)
        Catch ex As Exception
            sError = "Cannot check your machine configuration" & vbCrLf & vbCrLf & ex.Message
            Return False
        End Try
        Dim BaseKey As Microsoft.Win32.RegistryKey = RegKey
        Try
            ' Windows registers a URL scheme as a key of that name under the classes root, so a
            ' missing "iwl" key means no handler exists for iwl: links. Opened read-only since it
            ' is only tested for existence.
            RegKey = RegKey.OpenSubKey("iwl", False)
        Catch ex As Exception
            sError = "Cannot check whether your machine is configured for iManage" & vbCrLf & vbCrLf & ex.Message
            Return False
        Finally
            ' The base key is released whether or not the subkey opened, including on the early
            ' Return in the Catch; the subkey is a separate handle and stays valid.
            BaseKey.Dispose()
        End Try
        ' OpenSubKey returns Nothing, rather than throwing, when the key does not exist.
        If RegKey Is Nothing Then
            sError = "You are trying to open a document from iManage" & vbCrLf & _
            "but your machine does not have the necessary" & vbCrLf & _
            "software installed." & vbCrLf & vbCrLf & _
            "Please contact your IT department"
            Return False
        Else
            ' The subkey was needed only to prove the handler exists.
            RegKey.Dispose()
            Dim iwlVariable As String

            iwlVariable = String.Empty
            If Not String.IsNullOrEmpty(sIwl) Then
                iwlVariable = sIwl
            Else
                ' Built from the parsed parts, e.g. sServer "SRV" with "LIB!1234.5" gives
                ' "iwl:dms=SRV&lib=LIB&num=1234&ver=5&latest=1".
                iwlVariable = "iwl:dms=" & sServer & "&lib=" & sLibrary & "&num=" & iNumber.ToString & "&ver=" & iVersion.ToString & "&latest=1"
            End If
            Try
                ' Process.Start with a URL rather than a file path relies on shell execution,
                ' which hands the link to the handler registered for the iwl: scheme.
                Process.Start(iwlVariable)
            Catch ex As Exception
                sError = "An error occurred trying to open your document from iManage" & vbCrLf & vbCrLf & ex.Message
                Return False
            End Try

            ' sError is ByRef, so it is cleared here to leave no message from an earlier call.
            sError = String.Empty
            Return True
        End If
    End Function

End Class
