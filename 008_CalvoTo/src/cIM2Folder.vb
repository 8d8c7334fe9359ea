''' <summary>
''' Models folders from a REST document service and fetches them over HTTP with the login state held
''' by cIM2Login: base URL, auth token, API version and current database. cIM2Folders is both the
''' JSON shape that responses are deserialized into and the result handed back by GetFolders
''' (children of a workspace) and GetSubFolders (subfolders of a folder); when a request fails it
''' instead carries error text and an empty list. A cIM2Folder loads its subfolders lazily through
''' GetSubFolders the first time SubFolders is read, and GetSubFolders gives each child its parent's
''' qualified name, so QualifiedName builds a backslash path down the tree. Search filters with the
''' shared SearchValue, which must be set before filtering and applies to every folder at once.
''' </summary>
Public Class cIM2Folder
    Public Property id As String
    Public Property name As String
    Public Property edit_date As Date
    Public Property custom3 As String
    Public Property database As String
    Public Property default_security As String
    Public Property description As String
    Public Property folder_type As String
    Public Property has_subfolders As Boolean
    Public Property is_container_saved_search As Boolean
    Public Property is_content_saved_search As Boolean
    Public Property is_external_as_normal As Boolean
    Public Property is_hidden As Boolean
    Public Property location As String
    Public Property owner As String
    Public Property owner_description As String
    Public Property parent_id As String
    Public Property view_type As String
    Public Property workspace_id As String
    Public Property workspace_name As String
    Public Property wstype As String
    Public Property target As cIM2FolderTarget
    ''' <summary>
    ''' Cache for SubFolders; it stays Nothing when the folder reports no subfolders.
    ''' </summary>
    Private moSubFolders As List(Of cIM2Folder) = Nothing

    ''' <summary>
    ''' Shared across all instances, so setting it changes the filter used by every later call to
    ''' Search.
    ''' </summary>
    Public Shared SearchValue As String

    ''' <summary>
    ''' Set on the first read of SubFolders, before the fetch, so the service is queried at most
    ''' once per folder instance.
    ''' </summary>
    Private mbSubFoldersRetrieved As Boolean
    ''' <summary>
    ''' Empty for top-level folders; GetSubFolders fills it for each child it returns.
    ''' </summary>
    Private msQualifiedParentName As String = String.Empty
    Public Sub SetQualifiedParentName(sQualifiedParentName As String)
        msQualifiedParentName = sQualifiedParentName
    End Sub
    ''' <summary>
    ''' With parent "Matters\Open" and name "Drafts" this returns "Matters\Open\Drafts"; with no
    ''' parent it returns just the name.
    ''' </summary>
    Public ReadOnly Property QualifiedName As String
        Get
            If String.IsNullOrEmpty(msQualifiedParentName) Then
                Return name
            Else
                Return msQualifiedParentName & "\" & name
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns True for every folder while SearchValue is null or empty; otherwise True when the
    ''' name or the id contains SearchValue, compared case-insensitively in the current culture.
    ''' </summary>
    Public Shared Function Search(oFolder As cIM2Folder) As Boolean
        If String.IsNullOrEmpty(SearchValue) Then
            Return True
        End If
        With oFolder
            If Not String.IsNullOrEmpty(.name) Then
                ' For example, SearchValue "tax" is found at index 7 in "Annual Taxes", so the
                ' folder matches.
                If .name.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If

            If Not String.IsNullOrEmpty(.id) Then
                If .id.IndexOf(SearchValue, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    Return True
                End If
            End If

        End With
        Return False
    End Function

    ''' <summary>
    ''' When has_subfolders is False this returns Nothing instead of an empty list. After a failed
    ''' request it returns the empty list from the error result, and the error text cannot be
    ''' reached through this property.
    ''' </summary>
    Public ReadOnly Property SubFolders As List(Of cIM2Folder)
        Get
            If mbSubFoldersRetrieved Then
                Return moSubFolders
            End If
            mbSubFoldersRetrieved = True
            If has_subfolders Then
                moSubFolders = cIM2Folders.GetSubFolders(Me).data
            End If
            Return moSubFolders
        End Get
    End Property
End Class

Public Class cIM2FolderTarget
    Public Property database As String
    Public Property folder_type As String
    Public Property id As String
    Public Property subtype As String
    Public Property wstype As String

End Class

''' <summary>
''' Receives the deserialized JSON body, where data and total_count are filled from the response.
''' The error fields are private, so only SetErrorText sets them.
''' </summary>
Public Class cIM2Folders
    Public Property data As List(Of cIM2Folder)
    Public Property total_count As Integer
    Private mbError As Boolean = False
    Private msErrorText As String
    ''' <summary>
    ''' Returns an empty string when no error was recorded; otherwise the stored text, or "unknown
    ''' error" if that text is empty.
    ''' </summary>
    Public Function GetErrorText() As String
        If mbError Then
            If String.IsNullOrEmpty(msErrorText) Then

                Return "unknown error"
            End If
            Return msErrorText
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Marks the result as failed even when no text is given, substituting "unknown error" for a
    ''' null or empty value.
    ''' </summary>
    Friend Sub SetErrorText(sValue As String)
        mbError = True
        If String.IsNullOrEmpty(sValue) Then
            msErrorText = "unknown error"
        Else
            msErrorText = sValue
        End If
    End Sub

    ''' <summary>
    ''' Allows sorting only when the whole set is in memory: with total_count 12000 and 9999 items
    ''' in data, it returns False.
    ''' </summary>
    Public Function CanSort() As Boolean
        If data Is Nothing Then
            Return False
        ElseIf data.Count < total_count Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends one GET for the workspace's children and copies the count and folders into a new
    ''' result. Exceptions from reading or deserializing the body are not caught here; they reach
    ''' the caller after the Finally block has closed the response.
    ''' </summary>
    Public Shared Function GetFolders(oWorkspace As cIM2WorkSpace) As cIM2Folders

        Dim oRequest As Net.HttpWebRequest
        Dim oResponse As Net.HttpWebResponse = Nothing
        Dim oReturnedSearchResult As cIM2Folders = Nothing

        Dim oFullResult As New cIM2Folders
        oFullResult.data = New List(Of cIM2Folder)

        Try
            Dim sUri As String = cIM2Login.CurrentAuthentication.BaseURL()

            ' Version 2 of the API nests the path under the current library; for other versions
            ' the workspace path follows the base URL directly.
            If cIM2Login.RESTAPIVersion = 2 Then
                sUri &= "/libraries/" & cIM2Login.msCurrentDatabase
            End If
            sUri &= "/workspaces/" & oWorkspace.id & "/children?total=true"
            ' Only one page is requested, so a workspace with more children than the limit comes
            ' back partial, which CanSort reports.
            sUri &= "&limit=9999&offset=0"

            oRequest = CType(Net.WebRequest.Create(sUri), Net.HttpWebRequest)
            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"

            Try
                oResponse = CType(oRequest.GetResponse, Net.HttpWebResponse)
            Catch ex As Exception
                ' Closes the error response, if any, so its connection is released before the
                ' error result is returned. oResponse is still Nothing here, so the Finally block
                ' does no cleanup.
                If TypeOf ex Is Net.WebException AndAlso CType(ex, Net.WebException).Response IsNot Nothing Then CType(ex, Net.WebException).Response.Close()
                oReturnedSearchResult = New cIM2Folders
                oReturnedSearchResult.data = New List(Of cIM2Folder)
                oReturnedSearchResult.total_count = 0
                oReturnedSearchResult.SetErrorText("Error performing request: " & ex.Message)
                Return oReturnedSearchResult
            End Try

            If oResponse IsNot Nothing Then
                Dim sr As New IO.StreamReader(oResponse.GetResponseStream)
                Dim strOutput As String

                strOutput = sr.ReadToEnd
                sr.Dispose()

                Dim jsonSerializer As New Web.Script.Serialization.JavaScriptSerializer
                ' Raises the serializer's length limit so that large listings deserialize instead
                ' of throwing.
                jsonSerializer.MaxJsonLength = 1000000000
                oReturnedSearchResult = jsonSerializer.Deserialize(Of cIM2Folders)(strOutput)

                ' Copies the values into oFullResult instead of returning the deserialized object,
                ' so the returned list is the one created at the start of the method.
                oFullResult.total_count = oReturnedSearchResult.total_count
                oFullResult.data.AddRange(oReturnedSearchResult.data)

            End If
        Finally
            ' Each cleanup step has its own Try, so a failure while closing one part does not stop
            ' the steps after it.
            If oResponse IsNot Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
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
                    ' Assigning the response to an Object makes Dispose a late-bound call.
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
        Return oFullResult
    End Function

    ''' <summary>
    ''' Sort keys that pair a folder field with a direction; None means no order is applied.
    ''' </summary>
    Public Enum lvFolderSort
        None
        idAsc
        idDesc
        nameAsc
        nameDesc
        editAsc
        editDesc
        typeAsc
        typeDesc
    End Enum



    ''' <summary>
    ''' Works like GetFolders but requests the subfolders of a folder, then sets each child's
    ''' qualified parent name from oFolder.
    ''' </summary>
    Public Shared Function GetSubFolders(oFolder As cIM2Folder) As cIM2Folders

        Dim oRequest As Net.HttpWebRequest
        Dim oResponse As Net.HttpWebResponse = Nothing
        Dim oReturnedSearchResult As cIM2Folders = Nothing

        Dim oFullResult As New cIM2Folders
        oFullResult.data = New List(Of cIM2Folder)

        Try
            Dim sUri As String = cIM2Login.CurrentAuthentication.BaseURL()

            If cIM2Login.RESTAPIVersion = 2 Then
                sUri &= "/libraries/" & cIM2Login.msCurrentDatabase
            End If
            ' Only the path differs from GetFolders: folders/{id}/subfolders instead of
            ' workspaces/{id}/children, with the same total, limit and offset parameters.
            sUri &= "/folders/" & oFolder.id & "/subfolders?total=true"
            sUri &= "&limit=9999&offset=0"

            oRequest = CType(Net.WebRequest.Create(sUri), Net.HttpWebRequest)
            oRequest.Headers.Add("X-Auth-Token", cIM2Login.CurrentAuthentication.XAuthToken)
            oRequest.Method = "GET"

            Try
                oResponse = CType(oRequest.GetResponse, Net.HttpWebResponse)
            Catch ex As Exception
                ' Same error handling as GetFolders: the error response is closed and a result
                ' with no items and the error text is returned.
                If TypeOf ex Is Net.WebException AndAlso CType(ex, Net.WebException).Response IsNot Nothing Then CType(ex, Net.WebException).Response.Close()
                oReturnedSearchResult = New cIM2Folders
                oReturnedSearchResult.data = New List(Of cIM2Folder)
                oReturnedSearchResult.total_count = 0
                oReturnedSearchResult.SetErrorText("Error performing request: " & ex.Message)
                Return oReturnedSearchResult
            End Try

            If oResponse IsNot Nothing Then
                Dim sr As New IO.StreamReader(oResponse.GetResponseStream)
                Dim strOutput As String

                strOutput = sr.ReadToEnd
                sr.Dispose()

                Dim jsonSerializer As New Web.Script.Serialization.JavaScriptSerializer
                jsonSerializer.MaxJsonLength = 1000000000
                oReturnedSearchResult = jsonSerializer.Deserialize(Of cIM2Folders)(strOutput)

                oFullResult.total_count = oReturnedSearchResult.total_count
                oFullResult.data.AddRange(oReturnedSearchResult.data)

            End If
        Finally
            If oResponse IsNot Nothing Then
                Try
                    oResponse.Close()
                Catch
                End Try
                Try
                    If oResponse.GetResponseStream IsNot Nothing Then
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
        ' Each child gets its parent's QualifiedName, so a nested folder shows its full path. A
        ' failed request has already returned, so this loop only runs on success.
        For Each oSubfolder As cIM2Folder In oFullResult.data
            oSubfolder.SetQualifiedParentName(oFolder.QualifiedName)
        Next
        Return oFullResult
    End Function


End Class
