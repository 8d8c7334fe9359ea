' Reads the settings, credentials and defaults for an external document store from the database
' and from configuration. Each value is cached in shared fields. Files are stored through the
' helper program IMHandler32.exe. StoreFile is the main path: it reads a tracked document's row,
' copies the file into a dated work folder and works out the class, matter, description and
' profile type. It then calls DoStoreFile, which writes Request.xml, runs the helper, reads
' Response.xml and returns its result, and StoreFile records that result against the track
' reference. DoStoreFile sends whatever user and password SetHandlerCode last cached, so
' SetHandlerCode has to run first for a request to carry credentials.
Imports System.Data.OleDb
Imports System.Xml

''' <summary>
''' Responsible for handling operations associated with IManage.
''' </summary>
Friend Class IManageHandler

    ''' <summary>
    ''' Handler code whose credentials are currently cached. SetHandlerCode skips reloading when it
    ''' is called again with the same non-empty code.
    ''' </summary>
    Private Shared msHandlerCode As String

    ''' <summary>
    ''' Cached result of bIManageActive: 0 means not yet checked, 1 means active, and 2 means
    ''' inactive or the check failed. Only that getter writes this field, so once it is set it stays
    ''' for the life of the process.
    ''' </summary>
    Private Shared nImanageActive As Integer = 0
    ''' <summary>
    ''' Nothing means the config row has not been read yet. ReadIManageConfig sets all three to at
    ''' least an empty string, so these getters cause at most one read.
    ''' </summary>
    Private Shared msIManageServer As String = Nothing
    Private Shared msIManageDatabase As String = Nothing
    Private Shared msIManageMapTo As String = Nothing
    ''' <summary>
    ''' Cached IsRestAPI answer: 0 means not yet derived, 1 means REST and 2 means not REST.
    ''' ResetAPI puts it back to 0.
    ''' </summary>
    Private Shared mnIsRESTAPI As Integer = 0
    ''' <summary>
    ''' Nothing until first read. After that it holds the configured value or the built-in default.
    ''' </summary>
    Private Shared msDefaultIManageClass As String = Nothing
    Private Shared msDefaultIManageFolder As String = Nothing
    ''' <summary>
    ''' Decrypted credentials filled in by SetHandlerCode. DoStoreFile writes them into every
    ''' request it builds.
    ''' </summary>
    Private Shared msIManageUser As String = Nothing
    Private Shared msIManagePassword As String = Nothing

    Public Shared Property IManageUser() As String
        Get
            Return IManageHandler.msIManageUser
        End Get
        Set(ByVal value As String)
            IManageHandler.msIManageUser = value
        End Set
    End Property

    Public Shared Property IManagePassword() As String
        Get
            Return IManageHandler.msIManagePassword
        End Get
        Set(ByVal value As String)
            IManageHandler.msIManagePassword = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the i-Manage credentials based on the handler code
    ''' </summary>
    Public Shared Sub SetHandlerCode(ByVal sHandlerCode As String)
        Dim oData As GalvoNix.KHData
        Dim oHandlerParam As OleDbParameter
        Dim oKeyParam As OleDbParameter
        Dim oParams() As OleDbParameter
        Dim oDs As System.Data.DataSet

        ' The handler code is recorded before either read succeeds. After a failed read, a repeat
        ' call with the same code returns here without retrying and leaves the credentials empty.
        If (Not String.IsNullOrEmpty(IManageHandler.msHandlerCode) AndAlso IManageHandler.msHandlerCode = sHandlerCode) Then
            Exit Sub
        End If
        oData = BL.DBManager.GetGalvoNixObject
        IManageHandler.msHandlerCode = sHandlerCode
        ' The user and password are cleared up front. Each is replaced only when its row is
        ' found or a read fails.
        IManageHandler.IManageUser = String.Empty
        IManageHandler.IManagePassword = String.Empty
        oHandlerParam = New OleDbParameter("@Handler", OleDbType.VarWChar, 10)
        oHandlerParam.Value = IManageHandler.msHandlerCode

        oKeyParam = New OleDbParameter("@Key", OleDbType.VarWChar, 100)
        oKeyParam.Value = "IManageUserID"
        oParams = {oHandlerParam, oKeyParam}
        oDs = Nothing
        Try
            ' An exception, a Nothing result or a result with no tables ends the method here. The
            ' password was already cleared above, so it stays empty and the second lookup never
            ' runs.
            oDs = oData.FillDataSetWithoutTransaction("[dbo].[Ky_NETGetUserSettings]", oParams)
        Catch

            IManageHandler.IManageUser = String.Empty
            BL.DBManager.KillKHDataObject(oData)
            Exit Sub
        End Try

        If oDs Is Nothing Then
            IManageHandler.IManageUser = String.Empty
            BL.DBManager.KillKHDataObject(oData)
            Exit Sub
        End If
        If oDs.Tables.Count = 0 Then
            oDs.Dispose()
            oDs = Nothing

            IManageHandler.IManageUser = String.Empty
            BL.DBManager.KillKHDataObject(oData)
            Exit Sub
        End If

        ' Only the first row's Value column is used, passed through Encryption.Decrypt. With no
        ' rows the user stays empty, but the password lookup still runs.
        If oDs.Tables(0).Rows.Count > 0 Then
            IManageHandler.IManageUser = Encryption.Decrypt(oDs.Tables(0).Rows(0)("Value").ToString)
        End If
        oDs.Dispose()
        oDs = Nothing

        oHandlerParam = New OleDbParameter("@Handler", OleDbType.VarWChar, 10)
        oHandlerParam.Value = IManageHandler.msHandlerCode

        oKeyParam = New OleDbParameter("@Key", OleDbType.VarWChar, 100)
        oKeyParam.Value = "IManagePassword"
        oParams = {oHandlerParam, oKeyParam}
        Try
            oDs = oData.FillDataSetWithoutTransaction("[dbo].[Ky_NETGetUserSettings]", oParams)
        Catch

            IManageHandler.IManagePassword = String.Empty
            BL.DBManager.KillKHDataObject(oData)
            Exit Sub
        End Try
        If oDs Is Nothing Then
            IManageHandler.IManagePassword = String.Empty
            BL.DBManager.KillKHDataObject(oData)
            Exit Sub
        End If
        If oDs.Tables.Count = 0 Then
            oDs.Dispose()
            oDs = Nothing

            IManageHandler.IManagePassword = String.Empty
            BL.DBManager.KillKHDataObject(oData)
            Exit Sub
        End If

        If oDs.Tables(0).Rows.Count > 0 Then
            IManageHandler.IManagePassword = Encryption.Decrypt(oDs.Tables(0).Rows(0)("Value").ToString)
        End If

        oDs.Dispose()
        oDs = Nothing

        ' Every exit path of this method hands oData to KillKHDataObject.
        BL.DBManager.KillKHDataObject(oData)
    End Sub

    Public Shared ReadOnly Property bIManageActive() As Boolean
        Get
            Dim sSql As String

            Dim oDs As System.Data.DataSet = Nothing
            Dim oDataRow As System.Data.DataRow = Nothing
            Dim oData As GalvoNix.KHData

            ' The flag is set to 2 before querying. A failed call, an empty result or an ACTIVE
            ' value other than 1 therefore all leave the store inactive, and the query is not
            ' repeated.
            If (nImanageActive = 0) Then
                nImanageActive = 2
                sSql = "[dbo].[ky_NETSPCheckImanageActive]"
                oData = BL.DBManager.GetGalvoNixObject
                Try
                    oDs = oData.FillDataSetFromStatementWithoutTransaction(sSql)
                    ' Row 0 of table 0 is taken directly. A missing table or row throws, the
                    ' exception is swallowed, and oDataRow stays Nothing.
                    oDataRow = oDs.Tables(0).Rows(0)
                Catch ex As Exception
                End Try
                Try
                    If (oDataRow IsNot Nothing) Then
                        If oDataRow("ACTIVE") = 1 Then
                            nImanageActive = 1
                        End If
                        oDataRow = Nothing
                    End If
                Catch ex As Exception
                End Try
                Try
                    If oDs IsNot Nothing Then
                        oDs.Dispose()
                        oDs = Nothing
                    End If
                Catch ex As Exception
                End Try
                BL.DBManager.KillKHDataObject(oData)
            End If

            If (nImanageActive = 1) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared ReadOnly Property IManageServer() As String
        Get
            ' Lazy load. ReadIManageConfig fills server, database and map-to together, so the
            ' first read of any one of them loads all three.
            If (IManageHandler.msIManageServer Is Nothing) Then
                IManageHandler.ReadIManageConfig()
            End If
            Return IManageHandler.msIManageServer
        End Get
    End Property

    Private Shared ReadOnly Property IManageDatabase() As String
        Get
            If (IManageHandler.msIManageDatabase Is Nothing) Then
                IManageHandler.ReadIManageConfig()
            End If
            Return IManageHandler.msIManageDatabase
        End Get
    End Property

    Private Shared ReadOnly Property IManageMapTo() As String
        Get
            If (IManageHandler.msIManageMapTo Is Nothing) Then
                IManageHandler.ReadIManageConfig()
            End If
            Return IManageHandler.msIManageMapTo
        End Get
    End Property

    Private Shared Sub ReadIManageConfig()
        Dim sSql As String

        Dim oData As GalvoNix.KHData
        Dim oDs As System.Data.DataSet = Nothing
        Dim oDataRow As System.Data.DataRow = Nothing

        ' All three are emptied first. Even when the store is inactive or the query fails, the
        ' getters then see values that are not Nothing and never call this method again.
        IManageHandler.msIManageServer = String.Empty
        IManageHandler.msIManageDatabase = String.Empty
        IManageHandler.msIManageMapTo = String.Empty
        ' When the store is inactive no query runs and every setting stays empty, which also makes
        ' IsRestAPI report false.
        If (Not IManageHandler.bIManageActive) Then
            Return
        End If

        oData = BL.DBManager.GetGalvoNixObject
        sSql = "[dbo].[ky_NETSPGetImanageCfg]"
        Try
            oDs = oData.FillDataSetFromStatementWithoutTransaction(sSql)
            oDataRow = oDs.Tables(0).Rows(0)
        Catch ex As Exception
        End Try
        Try
            If (oDataRow IsNot Nothing) Then
                ' Each value is read as text, so a null column gives an empty string.
                IManageHandler.msIManageDatabase = oDataRow("IManageDatabase").ToString
                ' IManageInstance feeds IManageServer, and IsRestAPI decides the API kind from the
                ' prefix of this value.
                IManageHandler.msIManageServer = oDataRow("IManageInstance").ToString
                IManageHandler.msIManageMapTo = oDataRow("MatterField").ToString
                oDataRow = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            If (oDs IsNot Nothing) Then
                oDs.Dispose()
                oDs = Nothing
            End If
        Catch ex As Exception
        End Try
        BL.DBManager.KillKHDataObject(oData)
    End Sub

    Public Shared ReadOnly Property DefaultIManageClass() As String
        Get
            If (Not (IManageHandler.msDefaultIManageClass Is Nothing)) Then
                Return IManageHandler.msDefaultIManageClass
            Else
                ' Read once from the configuration setting IManageDefaultClass. A failed read or
                ' an empty value falls back to LEGAL, and either result is cached.
                Dim sClass As String = String.Empty
                Try
                    sClass = KHCommonControls.SharedProc.GetConfigurationSetting("IManageDefaultClass")
                Catch
                End Try
                If (String.IsNullOrEmpty(sClass)) Then
                    IManageHandler.msDefaultIManageClass = "LEGAL"
                Else
                    IManageHandler.msDefaultIManageClass = sClass
                End If
                Return IManageHandler.msDefaultIManageClass
            End If
        End Get
    End Property

    Public Shared ReadOnly Property DefaultIManageFolder() As String
        Get
            If (Not (IManageHandler.msDefaultIManageFolder Is Nothing)) Then
                Return IManageHandler.msDefaultIManageFolder
            Else
                ' Read once from the configuration setting IManageDefaultFolder. A failed read or
                ' an empty value falls back to Documents\Legal, and either result is cached.
                Dim sFolder As String = String.Empty
                Try
                    sFolder = KHCommonControls.SharedProc.GetConfigurationSetting("IManageDefaultFolder")
                Catch
                End Try
                If (String.IsNullOrEmpty(sFolder)) Then
                    IManageHandler.msDefaultIManageFolder = "Documents\Legal"
                Else
                    IManageHandler.msDefaultIManageFolder = sFolder
                End If
                Return IManageHandler.msDefaultIManageFolder
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether i-Manage is using REST API or COM API
    ''' </summary>
    Public Shared ReadOnly Property IsRestAPI As Boolean
        Get
            ' A cached answer is returned directly. Only state 0 derives the answer again from the
            ' active flag and the server.
            If (IManageHandler.mnIsRESTAPI = 1) Then
                Return True
            ElseIf (IManageHandler.mnIsRESTAPI = 2) Then
                Return False
            Else
                ' An inactive store or an empty server is cached as not REST.
                If (Not IManageHandler.bIManageActive) Then
                    IManageHandler.mnIsRESTAPI = 2
                    Return False
                End If
                If (String.IsNullOrEmpty(IManageHandler.IManageServer)) Then
                    IManageHandler.mnIsRESTAPI = 2
                    Return False
                End If
                If (IManageHandler.IManageServer.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0) Then
                    IManageHandler.mnIsRESTAPI = 1
                    Return True
                Else
                    IManageHandler.mnIsRESTAPI = 2
                    Return False
                End If
            End If
        End Get
    End Property

    Public Shared ReadOnly Property IManageConnected As Boolean
        Get
            ' Non-REST mode always counts as connected. In REST mode the store counts as connected
            ' only while CalvoTo.cIM2Login.CurrentAuthentication is set.
            If (Not IsRestAPI) Then
                Return True
            End If
            If (CalvoTo.cIM2Login.CurrentAuthentication Is Nothing) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Shared Sub ResetAPI()
        ' Only the API-kind cache is cleared. The active flag and server stay cached, so the next
        ' IsRestAPI read derives its answer from those same cached values.
        IManageHandler.mnIsRESTAPI = 0
    End Sub

    ''' <summary>
    ''' Checks whether the matter has an associated i-Manage matter
    ''' </summary>
    Public Shared Function CheckImanageMatter(ByVal sMatter As String, ByRef sIManageMatter As String) As Boolean
        Dim oData As GalvoNix.KHData
        Dim sSql As String
        Dim oMatterParam As OleDbParameter
        Dim sIManageClient As String
        Dim sIManageMatterNumber As String
        Dim oDs As System.Data.DataSet = Nothing

        ' When the store is inactive or not in REST mode, the check passes and sIManageMatter is
        ' left exactly as the caller passed it.
        If (Not IManageHandler.bIManageActive) Then
            Return True
        End If
        If (Not IManageHandler.IsRestAPI) Then
            Return True
        End If

        ' From here the out value starts empty. If the query throws, oDs stays Nothing and the
        ' function returns false.
        sIManageMatter = String.Empty
        sIManageClient = String.Empty
        sIManageMatterNumber = String.Empty
        oData = BL.DBManager.GetGalvoNixObject
        Try
            sSql = "[dbo].[ky_NETSPGetIManageMatterAndClientNumber]"

            oMatterParam = New OleDbParameter("@Matter", OleDbType.VarWChar)
            oMatterParam.Value = sMatter
            oDs = oData.FillDataSetWithoutTransaction(sSql, {oMatterParam})


        Catch

        End Try

        If (oDs IsNot Nothing) Then
            ' Only the first row is read, and only IManageMatter decides the return value: an
            ' empty or null matter column gives false.
            If (oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows.Count > 0) Then
                sIManageClient = oDs.Tables(0).Rows(0)("IManageClient").ToString
                sIManageMatterNumber = oDs.Tables(0).Rows(0)("IManageMatterNumber").ToString
                sIManageMatter = oDs.Tables(0).Rows(0)("IManageMatter").ToString
            End If
            oDs.Dispose()
            oDs = Nothing
        End If

        BL.DBManager.KillKHDataObject(oData)

        If (String.IsNullOrEmpty(sIManageMatter)) Then
            Return False
        End If
        Return True

    End Function

    Private Shared Sub CheckSelectedWorkspace(ByVal sEvlavelMatter As String, ByVal oWorkspace As CalvoTo.cIM2WorkSpace)
    End Sub

    ''' <summary>
    ''' Calls i-Manage API to store a file
    ''' </summary>
    Public Shared Function StoreFile(ByVal sTrackReference As String) As String
        Dim sSql As String
        Dim trans As KHDocumentClassControls.GridTrack = Nothing
        Dim oData As GalvoNix.KHData = Nothing
        Dim sEvlavelMatter As String
        Dim sCreator As String
        Dim sClass As String
        Dim sSubClass As String
        Dim sFilePath As String
        Dim sDocDesc As String
        Dim sDestination As String
        Dim sIMatter As String
        Dim sIMDocID As String
        Dim sDoc As String
        Dim sDocClass As String
        Dim sExt As String

        Dim sProfileType As String
        Dim sIMClass As String
        Dim sIMSubClass As String = ""


        Dim sDocFile As String
        Dim oDs As System.Data.DataSet = Nothing
        Dim oDataRow As System.Data.DataRow = Nothing
        Dim oTrackParam As OleDbParameter
        Dim sTempPath As String = ""
        Dim nLoop As Integer
        Dim sIManageServer As String
        Dim sIManageDatabase As String
        Dim sIManageClient As String
        Dim sIManageUser As String
        Dim sIManagePassword As String
        Dim sIManageMatterNumber As String
        Dim sDefaultWorkspace As String
        Dim sResult As String

        Try
            ' The per-run work folder that receives the file copy comes from CreateATempFolder.
            sTempPath = CreateATempFolder()
        Catch
        End Try
        If (sTempPath = "") Then
        End If
        sEvlavelMatter = ""
        sCreator = ""
        ' Class and destination start at the configured defaults. When a document row is found,
        ' they are replaced by its IMCLASS and IMLOCATION.
        sClass = DefaultIManageClass
        sSubClass = ""
        sDestination = DefaultIManageFolder
        sExt = ""
        sDoc = ""
        sDocClass = ""
        sIMatter = ""
        sIMDocID = ""
        sProfileType = ""
        sIMClass = ""
        sIMSubClass = ""
        oData = BL.DBManager.GetGalvoNixObject
        Try
            ' With an empty track reference no row is read. The file path then stays unset, and
            ' the method returns an empty string at the path check below.
            If (sTrackReference <> "") Then
                Try
                    oDs = Nothing
                    oDataRow = Nothing
                    Try
                        sSql = "[dbo].[ky_NETSPIMGetDocInfo]"
                        oTrackParam = New OleDbParameter("@TrackReference", OleDbType.VarWChar)
                        oTrackParam.Value = sTrackReference
                        oDs = oData.FillDataSetWithoutTransaction(sSql, {oTrackParam})
                        ' Only the first row of the first table is used. If the query fails or
                        ' returns no row, oDataRow stays Nothing, the file path stays unset, and
                        ' the existence check below returns an empty string.
                        oDataRow = oDs.Tables(0).Rows(0)
                    Catch ex As Exception
                    End Try
                    Try
                        If (oDataRow IsNot Nothing) Then
                            sFilePath = oDataRow("FilePath").ToString
                            sIMatter = oDataRow("IMatter").ToString
                            sIMDocID = oDataRow("IMDocID").ToString
                            sDoc = oDataRow("Document").ToString
                            sDocClass = oDataRow("DOCCLASS").ToString
                            sClass = oDataRow("IMCLASS").ToString
                            sDestination = oDataRow("IMLOCATION").ToString
                            ' IMSUBCLASS is optional; without that column the subclass stays
                            ' empty.
                            If (oDataRow.Table.Columns.Contains("IMSUBCLASS")) Then
                                sIMSubClass = oDataRow("IMSUBCLASS")
                            End If
                            oDataRow = Nothing
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        If (oDs IsNot Nothing) Then
                            oDs.Dispose()
                            oDs = Nothing
                        End If
                    Catch ex As Exception
                    End Try
                    Dim bExists As Boolean = False
                    ' The source file must exist according to GarlaZo.NetworkSecurity.FileExists.
                    ' An empty path, a false answer or an exception all end the call with an empty
                    ' string.
                    If Not String.IsNullOrEmpty(sFilePath) Then
                        Try
                            bExists = GarlaZo.NetworkSecurity.FileExists(sFilePath)
                        Catch ex As Exception
                        End Try
                    End If
                    If (Not bExists) Then
                        Return ""
                    End If
                Catch ex As Exception
                    If (oDataRow IsNot Nothing) Then
                        oDataRow = Nothing
                    End If
                    If (oDs IsNot Nothing) Then
                        Try
                            oDs.Dispose()
                        Catch
                        End Try
                        oDs = Nothing
                    End If
                    Return ""
                End Try
            End If
            ' A row that already carries an IMDocID returns that ID at once, without storing
            ' again. The checks that follow require a path, a matter containing a dot and a
            ' document class.
            If (sIMDocID <> "") Then
                Return sIMDocID
            End If
            If (sFilePath = "") Then
                Return ""
            End If
            If (String.IsNullOrEmpty(sIMatter)) Then
                Return ""
            End If
            ' The matter is later split at its last dot, so a value without a dot cannot be
            ' stored.
            If (sIMatter.IndexOf(".") < 0) Then
                Return String.Empty
            End If
            If (sDocClass = "") Then
                Return ""
            End If
            ' A path containing a backslash is copied into the work folder under the same file
            ' name, and the copy is what gets sent. A path without a backslash is sent as it is.
            If (sFilePath.LastIndexOf("\") >= 0) Then
                ' There are up to ten copy attempts. A copy that then exists ends the loop, and
                ' each thrown exception waits 500 ms, so a copy that keeps failing waits about
                ' five seconds before the check below gives up.
                For nLoop = 0 To 9
                    Try
                        GarlaZo.NetworkSecurity.FileCopy(sFilePath, sTempPath & "\" & sFilePath.Substring(sFilePath.LastIndexOf("\") + 1), True)
                        If (GarlaZo.NetworkSecurity.FileExists(sTempPath & "\" & sFilePath.Substring(sFilePath.LastIndexOf("\") + 1))) Then
                            Exit For
                        End If
                    Catch ex As Exception
                        System.Threading.Thread.Sleep(500)
                    End Try
                Next
                If (Not GarlaZo.NetworkSecurity.FileExists(sTempPath & "\" & sFilePath.Substring(sFilePath.LastIndexOf("\") + 1))) Then
                    Return ""
                End If
                sFilePath = sTempPath & "\" & sFilePath.Substring(sFilePath.LastIndexOf("\") + 1)
            End If
            sDocFile = sDoc
            ' When the row has no Document text, the description is the file name without folder
            ' or extension: C:\Work\Letter.docx gives Letter. A name without a dot makes Substring
            ' throw, so the full path is kept until the folder part is stripped.
            If (sDocFile = "") Then
                Try
                    sDocFile = sFilePath.Substring(0, sFilePath.LastIndexOf("."))
                Catch
                    sDocFile = sFilePath
                End Try
                Try
                    sDocFile = sDocFile.Substring(sDocFile.LastIndexOf("\") + 1)
                Catch
                End Try
            End If
            sIMClass = sClass
            sSubClass = ""

            Dim bClassFound As Boolean = False
            ' The row's IMCLASS is kept only if it appears in the class-folder list. Otherwise a
            ' class reference with an empty Evlavel class supplies the class, and if neither gives
            ' one the class is DOC.
            For Each o As cIManageClassFolder In cIManageClassFolder.ListIManageClassFolders()
                If (o.IManageClass = sIMClass) Then
                    bClassFound = True
                    Exit For
                End If
            Next
            If (Not bClassFound) Then
                ' might be a general class document
                ' search in class references
                For Each oClassReference As cIManageClassReference In cIManageClassReference.ListIManageClassReferences()
                    ' There is no Exit For here. If several references have an empty Evlavel
                    ' class, the last one listed is used.
                    If (oClassReference.EvlavelClass = String.Empty) Then
                        sIMClass = oClassReference.IManageClass
                        bClassFound = True
                    End If
                Next
            End If
            If (Not bClassFound) Then
                sIMClass = "DOC"
            End If
            ' The creator is the user name of the account running this process.
            sCreator = System.Environment.UserName
            Try
                ' The extension is the lowercased text after the last dot, such as docx, which
                ' SetProfileType maps to WORDX. Unknown extensions give an empty profile type.
                sExt = sFilePath.Substring(sFilePath.LastIndexOf(".") + 1).ToLower
            Catch
                sExt = ""
            End Try
            sProfileType = ""
            sProfileType = SetProfileType(sExt)
            Try
                ' The dot check above ensures both splits succeed. For example, 1234.0005 gives
                ' 0005 as the document class and 1234 as the matter, which DoStoreFile receives as
                ' its client and matter number arguments.
                sDocClass = sIMatter.Substring(sIMatter.LastIndexOf(".") + 1)
            Catch
                sDocClass = ""
            End Try
            Try
                sIMatter = sIMatter.Substring(0, sIMatter.LastIndexOf("."))
            Catch
                sIMatter = sIMatter
            End Try

            sResult = String.Empty
            sResult = DoStoreFile(sProfileType, sIMClass, sIMSubClass, sCreator, sIMatter, sDocClass, sFilePath, sDocFile, sDestination)
            ' An empty result from the helper means failure, and nothing is recorded.
            If (String.IsNullOrEmpty(sResult)) Then
                Return ""
            End If
            If (sTrackReference <> "") Then
                ' The track reference and the returned value go into quoted literals with their
                ' single quotes doubled, so an apostrophe stays part of the value.
                sSql = "EXEC [dbo].[ky_NETSPStoreIMTrackRef] '%01', '%02'"
                sSql = sSql.Replace("%01", sTrackReference.Replace("'", "''"))
                sSql = sSql.Replace("%02", sResult.Replace("'", "''"))
                oData.ExecuteStatement(sSql, True)
            End If
            Return sResult
        Catch
            ' Any exception in the steps above, including one from the final recording call, gives
            ' an empty string.
            Return String.Empty
        Finally
            ' On every exit, including the early returns, oData is handed to KillKHDataObject.
            If (oData IsNot Nothing) Then
                Try
                    BL.DBManager.KillKHDataObject(oData)
                Catch ex As Exception
                End Try
                oData = Nothing
            End If
            trans = Nothing
        End Try

    End Function

    Private Shared Function DoStoreFile(ByVal sProfileType As String, ByVal gsClass As String, ByVal sIMSubClass As String, ByVal sCreator As String, ByVal sClient As String, ByVal sMatterNo As String, ByVal gsPath As String, ByVal sDocDesc As String, ByVal sDestination As String) As String
        Dim oFileName As String
        Dim sTempPath As String
        Dim sTempResponseFile As String
        Dim sTempRequestFile As String
        Dim oProcess As System.Diagnostics.Process = Nothing
        Dim dtStart As Date
        Dim oCurrentProcess As System.Diagnostics.Process
        Dim oProcesses() As System.Diagnostics.Process = Nothing
        Dim oXmlDoc As XmlDocument
        Dim oXmlElement As XmlElement
        Dim oXmlAttribute As XmlAttribute

        ' The helper must be in the folder given by Globals.S32BitPath. If it is missing or the
        ' check throws, nothing is attempted.
        oFileName = System.IO.Path.Combine(Globals.S32BitPath, "IMHandler32.exe")
        sTempPath = String.Empty
        sTempResponseFile = String.Empty
        Try
            If (Not System.IO.File.Exists(oFileName)) Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
        oCurrentProcess = Nothing
        Try
            oCurrentProcess = System.Diagnostics.Process.GetCurrentProcess
        Catch ex As Exception
        End Try
        ' Every IMHandler32 process in this session is waited on until it exits, because this
        ' method always uses the same Request.xml and Response.xml paths. Processes in other
        ' sessions are ignored.
        If (Not oCurrentProcess Is Nothing) Then
            Try
                oProcesses = System.Diagnostics.Process.GetProcessesByName("IMHandler32")
            Catch ex As Exception
            End Try
            If Not oProcesses Is Nothing Then
                For Each oProcess In oProcesses
                    If (oProcess.SessionId = oCurrentProcess.SessionId) Then
                        oProcess.WaitForExit()
                        Try
                            oProcess.Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                Next
                oProcess = Nothing
            End If
        End If
        ' The start time is taken after waiting on other helper runs, so a Response.xml
        ' written by a run this call waited for fails the later freshness check.
        dtStart = Date.Now
        Try
            sTempPath = System.IO.Path.GetTempPath
            If (Not System.IO.Directory.Exists(sTempPath)) Then
                Return String.Empty
            End If
            ' Requests and responses go through a fixed IMHandler32 folder under the user's temp
            ' path, which is created on first use.
            sTempPath = System.IO.Path.Combine(sTempPath, "IMHandler32")
            If (Not System.IO.Directory.Exists(sTempPath)) Then
                System.IO.Directory.CreateDirectory(sTempPath)
            End If
            If (Not System.IO.Directory.Exists(sTempPath)) Then
                Return String.Empty
            End If
            sTempResponseFile = System.IO.Path.Combine(sTempPath, "Response.xml")
            sTempRequestFile = System.IO.Path.Combine(sTempPath, "Request.xml")
            ' A leftover request is made writable and deleted first. If it still exists
            ' afterwards, the call stops instead of running the helper on old input.
            If (System.IO.File.Exists(sTempRequestFile)) Then
                System.IO.File.SetAttributes(sTempRequestFile, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(sTempRequestFile)
            End If
            If (System.IO.File.Exists(sTempRequestFile)) Then
                Return String.Empty
            End If
        Catch
            sTempPath = String.Empty
        End Try
        If (String.IsNullOrEmpty(sTempPath)) Then
            Return String.Empty
        End If
        ' The request is a single Request element. Its attributes carry the action name, server,
        ' database, cached credentials and every argument of this method. Reading the server and
        ' database here can trigger ReadIManageConfig.
        oXmlDoc = New XmlDocument
        oXmlElement = oXmlDoc.CreateElement("Request")
        oXmlDoc.AppendChild(oXmlElement)

        oXmlAttribute = oXmlDoc.CreateAttribute("request")
        oXmlAttribute.Value = "StoreFile"
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("imanageserver")
        oXmlAttribute.Value = IManageHandler.IManageServer
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("imanagedatabase")
        oXmlAttribute.Value = IManageHandler.IManageDatabase
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("imanageuser")
        oXmlAttribute.Value = IManageHandler.IManageUser
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("imanagepassword")
        oXmlAttribute.Value = IManageHandler.IManagePassword
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("profiletype")
        oXmlAttribute.Value = sProfileType
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("class")
        oXmlAttribute.Value = gsClass
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("imsubclass")
        oXmlAttribute.Value = sIMSubClass
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("creator")
        oXmlAttribute.Value = sCreator
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("client")
        oXmlAttribute.Value = sClient
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("matterno")
        oXmlAttribute.Value = sMatterNo
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("path")
        oXmlAttribute.Value = gsPath
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("docdesc")
        oXmlAttribute.Value = sDocDesc
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        oXmlAttribute = oXmlDoc.CreateAttribute("destination")
        oXmlAttribute.Value = sDestination
        oXmlElement.Attributes.SetNamedItem(oXmlAttribute)

        Try
            ' A failed save is caught by the existence check below, not by the exception.
            oXmlDoc.Save(sTempRequestFile)
        Catch
        End Try

        If (Not System.IO.File.Exists(sTempRequestFile)) Then
            Return String.Empty
        End If
        oProcesses = Nothing
        oProcess = Nothing
        Try
            ' The helper is started without arguments, and this call blocks until it exits. The
            ' request file is deleted afterwards, whether or not the helper started.
            oProcess = System.Diagnostics.Process.Start(oFileName)
            oProcess.WaitForExit()
        Catch
        End Try
        If (oProcess IsNot Nothing) Then
            Try
                oProcess.Dispose()
            Catch
            End Try
        End If
        oProcess = Nothing
        Try
            System.IO.File.Delete(sTempRequestFile)
        Catch
        End Try

        Try
            If (Not System.IO.File.Exists(sTempResponseFile)) Then
                Return String.Empty
            End If

            If (System.IO.File.GetLastWriteTime(sTempResponseFile) < dtStart) Then
                Return String.Empty
            End If
            oXmlDoc = New XmlDocument
            oXmlDoc.Load(sTempResponseFile)
            ' The result is the response attribute of the root Response element. A missing root
            ' element throws and is caught; a missing attribute falls through to an empty string.
            oXmlAttribute = CType(CType(oXmlDoc.SelectSingleNode("Response"), XmlElement).Attributes.GetNamedItem("response"), XmlAttribute)
            If (Not oXmlAttribute Is Nothing) Then
                Return oXmlAttribute.Value
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
        Return String.Empty

    End Function

    Private Shared Function SetProfileType(ByVal sExtension As String)
        ' Maps an extension to a profile type name; for example rtf gives WORD, csv gives EXCEL
        ' and msg gives MIME. Matching is case-sensitive, which is why StoreFile lowercases the
        ' extension first. Anything unlisted, including an empty extension, returns an empty
        ' string.
        SetProfileType = ""
        Select Case sExtension
            Case "doc", "rtf"
                SetProfileType = "WORD"
            Case "docx"
                SetProfileType = "WORDX"
            Case "dot", "dotx"
                SetProfileType = "WORDXT"
            Case "txt"
                SetProfileType = "ANSI"
            Case "pdf"
                SetProfileType = "ACROBAT"
            Case "gif"
                SetProfileType = "GIF"
            Case "xls", "csv"
                SetProfileType = "EXCEL"
            Case "xlsx"
                SetProfileType = "EXCELX"
            Case "html", "htm"
                SetProfileType = "HTML"
            Case "ppt"
                SetProfileType = "PPT"
            Case "pptx"
                SetProfileType = "PPTX"
            Case "jpg", "jpeg"
                SetProfileType = "JPEG"
            Case "pub"
                SetProfileType = "PUB"
            Case "vsd"
                SetProfileType = "VISIO"
            Case "tif", "tiff"
                SetProfileType = "TIFF"
            Case "bmp"
                SetProfileType = "BMP"
            Case "xml"
                SetProfileType = "XML"
            Case "wmf"
                SetProfileType = "WMF"
            Case "msg"
                SetProfileType = "MIME"
            Case "png"
                SetProfileType = "PNG"
        End Select

    End Function

    Private Shared Function CreateATempFolder() As String
        Dim sTempPath As String
        Dim sDate As String
        Dim sTime As String
        Dim sFolder As String
        CreateATempFolder = ""
        'Check if there is a root temp path

        sDate = Date.Today.ToString("yyyyMMdd")
        ' The result is the temp path plus IMHandlerWrk, a yyyyMMdd date folder and an HHmmss time
        ' folder; a call at 14:03:07 ends in folder 140307. GetTempPath ends with a separator, so
        ' the names are appended without adding one.
        sTime = Date.Now.ToString("HHmmss")
        ' The root folder is created outside the Try, so a failure here goes back to the caller.
        If Not IO.Directory.Exists(IO.Path.GetTempPath & "IMHandlerWrk") Then
            IO.Directory.CreateDirectory(IO.Path.GetTempPath & "IMHandlerWrk")
        End If

        'Check for date folder
        Try
            ' Each subfolder of IMHandlerWrk whose name is not today's date is deleted with its
            ' contents, which clears work copies from earlier days. Deletion errors are ignored.
            If IO.Directory.GetDirectories(IO.Path.GetTempPath & "IMHandlerWrk").Length > 0 Then
                For Each sTempPath In IO.Directory.GetDirectories(IO.Path.GetTempPath & "IMHandlerWrk")
                    sFolder = sTempPath.Substring(sTempPath.LastIndexOf("\") + 1)
                    If sFolder <> sDate Then
                        Try
                            If IO.Directory.Exists(sTempPath) Then
                                IO.Directory.Delete(sTempPath, True)
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If

            If Not IO.Directory.Exists(IO.Path.GetTempPath & "IMHandlerWrk\" & sDate) Then
                IO.Directory.CreateDirectory(IO.Path.GetTempPath & "IMHandlerWrk\" & sDate)
            End If

            ' Two calls within the same second share one time folder.
            If Not IO.Directory.Exists(IO.Path.GetTempPath & "IMHandlerWrk\" & sDate & "\" & sTime) Then
                IO.Directory.CreateDirectory(IO.Path.GetTempPath & "IMHandlerWrk\" & sDate & "\" & sTime)
            End If

            CreateATempFolder = IO.Path.GetTempPath & "IMHandlerWrk\" & sDate & "\" & sTime
        Catch ex As Exception
        End Try
        ' If building the dated path failed inside the Try, the plain system temp path is returned
        ' instead.
        If CreateATempFolder = "" Then
            CreateATempFolder = IO.Path.GetTempPath
        End If
    End Function

End Class
