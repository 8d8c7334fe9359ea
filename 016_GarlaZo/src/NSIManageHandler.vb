' Holds shared connection settings for a document server and passes document requests to an
' external 32-bit helper program, IMHandler32.exe. Callers set the server, database, user and
' password fields, and each request copies them in. IsRestAPI decides once, from the server
' prefix, which mode is in effect and keeps that answer until ResetAPI clears it. GetIMDocument,
' CheckoutDocument and DoStoreFile all use the same exchange: wait for the helper in this session
' to finish, write Request.xml, run the helper, delete the request, then read Response.xml only if
' it is newer than the call. StoreFile looks up a tracked document in the database, copies its
' file to a temporary folder, picks a class and profile type, calls DoStoreFile and saves the
' returned ID against the track reference.
Imports System.Xml

Public Class NSIManageHandler
    ''' <summary>
    ''' Gates CheckImanageMatter and the first evaluation of IsRestAPI. If this is False when
    ''' IsRestAPI is first read, False is cached, and setting this later has no effect until
    ''' ResetAPI is called.
    ''' </summary>
    Public Shared Property bImanageActive As Boolean = False
    Public Shared Property IManageServer As String = String.Empty
    Public Shared Property IManageDatabase As String = String.Empty
    Public Shared Property IManageMapTo As String = String.Empty

    Private Shared msIManageUser As String = Nothing

    Public Shared Property IManageUser() As String
        Get
            Return msIManageUser
        End Get
        Set(ByVal Value As String)
            msIManageUser = Value
        End Set
    End Property

    Private Shared msIManagePassword As String = Nothing

    ''' <summary>
    ''' Stored as given and copied verbatim into the imanagepassword attribute of each request file
    ''' written for the helper.
    ''' </summary>
    Public Shared Property IManagePassword() As String
        Get
            Return msIManagePassword
        End Get
        Set(ByVal Value As String)
            msIManagePassword = Value
        End Set
    End Property
    ''' <summary>
    ''' Three-state cache for IsRestAPI: 0 means not yet worked out, 1 means REST (https server), 2
    ''' means not REST. Only IsRestAPI sets it to 1 or 2, and only ResetAPI sets it back to 0.
    ''' </summary>
    Private Shared mnIsRESTAPI As Integer = 0
    ''' <summary>
    ''' Nothing means not loaded yet. The getter fills it from configuration on first read, and the
    ''' setter replaces it.
    ''' </summary>
    Private Shared msDefaultIManageClass As String = Nothing
    Public Shared Property DefaultIManageClass() As String
        Get
            ' Once loaded, the cached value is returned without reading configuration again, so
            ' changes made to the setting elsewhere are not seen by this class.
            If Not msDefaultIManageClass Is Nothing Then
                Return msDefaultIManageClass
            End If
            Dim sValue As String = String.Empty
            ' An exception while reading the setting is swallowed and treated like an empty value,
            ' so the class falls back to "LEGAL".
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("IManageDefaultClass")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) Then
                msDefaultIManageClass = "LEGAL"
            Else
                msDefaultIManageClass = sValue
            End If
            Return msDefaultIManageClass

        End Get
        Set(ByVal Value As String)
            ' An empty or Nothing value is stored as "LEGAL" in both configuration and cache, so
            ' the getter never returns an empty string.
            If String.IsNullOrEmpty(Value) Then
                Value = "LEGAL"
            End If
            ' Configuration is written before the cache is updated. If the write throws, the
            ' exception reaches the caller and the cached value keeps its old content.
            KHCommonControls.SharedProc.SetConfigurationSetting("IManageDefaultClass", Value)
            msDefaultIManageClass = Value
        End Set
    End Property

    Private Shared msDefaultIManageFolder As String = Nothing
    ''' <summary>
    ''' Works the same way as DefaultIManageClass: it is loaded once from the "IManageDefaultFolder"
    ''' setting, and an empty value or a read failure falls back to "Documents\Legal". The setter
    ''' stores that same default in place of an empty value.
    ''' </summary>
    Public Shared Property DefaultIManageFolder() As String
        Get
            If Not msDefaultIManageFolder Is Nothing Then
                Return msDefaultIManageFolder
            End If
            Dim sValue As String = String.Empty
            Try
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("IManageDefaultFolder")
            Catch
            End Try
            If String.IsNullOrEmpty(sValue) Then
                msDefaultIManageFolder = "Documents\Legal"
            Else
                msDefaultIManageFolder = sValue
            End If
            Return msDefaultIManageFolder

        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                Value = "Documents\Legal"
            End If
            KHCommonControls.SharedProc.SetConfigurationSetting("IManageDefaultFolder", Value)
            msDefaultIManageFolder = Value
        End Set
    End Property
    Public Shared ReadOnly Property IsRestAPI As Boolean
        Get
            If mnIsRESTAPI = 1 Then Return True
            If mnIsRESTAPI = 2 Then Return False
            If bImanageActive = False Then
                mnIsRESTAPI = 2
                Return False
            End If
            If String.IsNullOrEmpty(IManageServer) Then
                mnIsRESTAPI = 2
                Return False
            End If
            If IManageServer.IndexOf("https://", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                mnIsRESTAPI = 1
                Return True
            End If
            mnIsRESTAPI = 2
            Return False
        End Get
    End Property

    ''' <summary>
    ''' In non-REST mode this is always True. In REST mode it depends only on whether
    ''' cIM2Login.CurrentAuthentication is set. The Return Nothing in this Boolean property gives
    ''' False.
    ''' </summary>
    Public Shared ReadOnly Property IManageConnected As Boolean
        Get
            If IsRestAPI = True Then

                If CalvoTo.cIM2Login.CurrentAuthentication Is Nothing Then
                    Return Nothing
                Else
                    Return True
                End If

            End If
            Return True

        End Get
    End Property

    ''' <summary>
    ''' Clears the cached mode so that the next IsRestAPI read uses the current bImanageActive and
    ''' IManageServer. Call it after changing either one.
    ''' </summary>
    Public Shared Sub ResetAPI()
        mnIsRESTAPI = 0
    End Sub
    ''' <summary>
    ''' Returns True without touching sIManageMatter when the handler is inactive or not in REST
    ''' mode. Otherwise it clears sIManageMatter, runs the lookup procedure with sMatter and returns
    ''' True only when the first row has a non-empty IManageMatter. A missing connection, a failed
    ''' query or an empty result all give False.
    ''' </summary>
    Public Shared Function CheckImanageMatter(ByVal sMatter As String, ByRef sIManageMatter As String) As Boolean
        If bImanageActive = False Then Return True
        If IsRestAPI = False Then Return True
        sIManageMatter = String.Empty
        Dim sIManageClient As String = "" 'deprecated
        Dim sIManageMatterNumber As String = ""
        Dim sFoundIManageMatter As String = ""
        Dim oDS As DataSet = Nothing
        Dim oParamMatter As New OleDb.OleDbParameter("matter", OleDb.OleDbType.VarChar, 20)
        oParamMatter.Value = sMatter
        Dim parameters() As OleDb.OleDbParameter = {oParamMatter}

        Dim oKHD As GalvoNix.KHData = Nothing
        Try
            ' A failure to get the connection is swallowed. oKHD stays Nothing, the query is
            ' skipped, and the method ends up returning False.
            oKHD = NetworkSecurity.GetKHD
        Catch
        End Try
        Try
            If oKHD IsNot Nothing Then

                oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetIManageMatterAndClientNumber]", parameters, False)
            End If
        Catch
        End Try
        If oDS IsNot Nothing Then
            ' Only the first row is read. The client and matter-number columns are loaded, but
            ' only IManageMatter decides the result.
            If oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then
                sIManageClient = oDS.Tables(0).Rows(0)("IManageClient").ToString
                sIManageMatterNumber = oDS.Tables(0).Rows(0)("IManageMatterNumber").ToString
                sFoundIManageMatter = oDS.Tables(0).Rows(0)("IManageMatter").ToString
            End If
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing

        End If
        ' The connection is closed and disposed whether or not the query worked, and errors during
        ' cleanup are ignored.
        If oKHD IsNot Nothing Then
            Try
                oKHD.CloseConnection()
            Catch
            End Try
            Try
                oKHD.Dispose()
            Catch
            End Try
        End If
        ' When the value is empty, the output parameter stays as the empty string set at the start
        ' of the method.
        If String.IsNullOrEmpty(sFoundIManageMatter) Then
            Return False
        End If
        sIManageMatter = sFoundIManageMatter
        Return True
    End Function

    Private Shared Sub CheckSelectedWorkspace(ByVal sEvlavelMatter As String, ByVal oWorkspace As CalvoTo.cIM2WorkSpace)

    End Sub
    ''' <summary>
    ''' Sends a "GetIMDocument" request carrying server, user, password, document ID and target
    ''' path, and returns the helper's "response" attribute. It returns an empty string if the
    ''' helper is missing, the request cannot be written, or no fresh response is found.
    ''' </summary>
    Public Shared Function GetIMDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String

        Dim sImanageHandler32 As String
        ' The helper path is built from Globals.S32BitPath. If the file is missing, or checking
        ' for it throws, the method returns an empty string before doing anything else.
        sImanageHandler32 = System.IO.Path.Combine(Globals.S32BitPath, "IMHandler32.exe")
        Dim myProcess As System.Diagnostics.Process = Nothing
        ' Captured before any waiting, so that a Response.xml left from an earlier call can be
        ' rejected later by comparing its write time with this value.
        Dim dtTestStartTime As DateTime = DateTime.Now
        Dim wrkFolder As String = String.Empty
        Dim responseFile As String = String.Empty
        Dim oProcesses() As System.Diagnostics.Process = Nothing
        Dim oCurrentProcess As System.Diagnostics.Process = Nothing
        Try
            If System.IO.File.Exists(sImanageHandler32) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
        Try
            oCurrentProcess = System.Diagnostics.Process.GetCurrentProcess
        Catch
        End Try
        If oCurrentProcess IsNot Nothing Then
            Try
                oProcesses = System.Diagnostics.Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oProcesses IsNot Nothing Then
                ' Every call uses the same Request.xml and Response.xml under the temp folder, so
                ' each IMHandler32 process in the current session is waited for before the files
                ' are touched. Processes in other sessions are ignored. WaitForExit has no timeout
                ' here, so a helper that never exits blocks this call.
                For Each myProcess In oProcesses
                    If myProcess.SessionId = oCurrentProcess.SessionId Then
                        myProcess.WaitForExit()
                        Try
                            myProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                myProcess = Nothing
            End If
        End If
        Try
            wrkFolder = System.IO.Path.GetTempPath
            If System.IO.Directory.Exists(wrkFolder) = False Then
                Return String.Empty
            End If
            ' The working folder is %TEMP%\IMHandler32, and it is created on first use. If it
            ' still does not exist after the create, the method gives up.
            wrkFolder = System.IO.Path.Combine(wrkFolder, "IMHandler32")
            If System.IO.Directory.Exists(wrkFolder) = False Then
                System.IO.Directory.CreateDirectory(wrkFolder)
            End If
            If System.IO.Directory.Exists(wrkFolder) = False Then
                Return String.Empty
            End If
            ' check if existing response file
            responseFile = System.IO.Path.Combine(wrkFolder, "Response.xml")
            ' From here on, wrkFolder holds the full path of the request file, not the folder.
            wrkFolder = System.IO.Path.Combine(wrkFolder, "Request.xml")
            If System.IO.File.Exists(wrkFolder) Then
                ' Clearing attributes such as read-only lets Delete succeed. If an old request
                ' file still survives, the method returns rather than run the helper against stale
                ' input.
                System.IO.File.SetAttributes(wrkFolder, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(wrkFolder)
            End If
            If System.IO.File.Exists(wrkFolder) Then
                Return String.Empty
            End If

        Catch
            ' Any I/O exception blanks the path, which makes the check below return an empty
            ' string.
            wrkFolder = String.Empty
        End Try
        If String.IsNullOrEmpty(wrkFolder) Then
            Return String.Empty
        End If
        ' create the request file
        Dim oXml As New Xml.XmlDocument
        Dim oElm As XmlElement = Nothing
        Dim oAtt As XmlAttribute = Nothing
        ' The request is a single empty Request element whose values are all attributes, for
        ' example request="GetIMDocument", imanageserver, imanageuser, imanagepassword, imdocid
        ' and topath.
        oElm = oXml.CreateElement("Request")
        oXml.AppendChild(oElm)
        oAtt = oXml.CreateAttribute("request")
        oAtt.Value = "GetIMDocument"
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("imanageserver")
        oAtt.Value = IManageServer
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanageuser")
        oAtt.Value = IManageUser
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanagepassword")
        oAtt.Value = IManagePassword
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imdocid")
        oAtt.Value = sIMDocID
        oElm.Attributes.SetNamedItem(oAtt)


        oAtt = oXml.CreateAttribute("topath")
        oAtt.Value = sToPath
        oElm.Attributes.SetNamedItem(oAtt)


        Try
            ' A failed save is swallowed here. The existence check that follows turns it into an
            ' empty return.
            oXml.Save(wrkFolder)
        Catch
        End Try
        If System.IO.File.Exists(wrkFolder) = False Then
            Return String.Empty
        End If
        oProcesses = Nothing
        Try
            ' Started without arguments, so the request reaches the helper only through
            ' Request.xml at the fixed temp path. If Start throws, myProcess stays Nothing and the
            ' method still goes on to clean up.
            myProcess = System.Diagnostics.Process.Start(sImanageHandler32)
            myProcess.WaitForExit()

        Catch
        End Try
        Try
            ' The request is deleted after the run, whatever the outcome, so that the next call
            ' starts from an empty folder.
            System.IO.File.Delete(wrkFolder)
        Catch
        End Try
        If myProcess IsNot Nothing Then
            Try
                myProcess.Dispose()
            Catch
            End Try
        End If
        myProcess = Nothing
        Try
            If System.IO.File.Exists(responseFile) = False Then
                Return String.Empty
            End If
            ' A response written before this call began belongs to an earlier request. For
            ' example, if the call started at 10:00:05 and Response.xml was last written at
            ' 09:58:40, the method returns an empty string.
            If System.IO.File.GetLastWriteTime(responseFile) < dtTestStartTime Then
                Return String.Empty
            End If
            oXml = New Xml.XmlDocument
            oXml.Load(responseFile)
            ' If the Response root is missing, oElm is Nothing and the next line throws. The catch
            ' then makes the method return an empty string.
            oElm = oXml.SelectSingleNode("Response")
            oAtt = oElm.Attributes.GetNamedItem("response")
            If oAtt IsNot Nothing Then

                ' The attribute text is returned unchanged. What it means is decided by the
                ' helper. StoreFile treats a non-empty value as the new document ID.
                Return oAtt.Value
            End If
        Catch ex As Exception

        End Try
        Return String.Empty


    End Function
    ''' <summary>
    ''' Uses the same helper exchange as GetIMDocument, differing only in the request name
    ''' "CheckoutDocument". Any change to the file names, the wait logic or the freshness check has
    ''' to be made in all three copies of the exchange.
    ''' </summary>
    Public Shared Function CheckoutDocument(ByVal sIMDocID As String, ByVal sToPath As String) As String

        Dim sImanageHandler32 As String
        sImanageHandler32 = System.IO.Path.Combine(Globals.S32BitPath, "IMHandler32.exe")
        Dim myProcess As System.Diagnostics.Process = Nothing
        Dim dtTestStartTime As DateTime = DateTime.Now
        Dim wrkFolder As String = String.Empty
        Dim responseFile As String = String.Empty
        Dim oProcesses() As System.Diagnostics.Process = Nothing
        Dim oCurrentProcess As System.Diagnostics.Process = Nothing
        Try
            If System.IO.File.Exists(sImanageHandler32) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
        Try
            oCurrentProcess = System.Diagnostics.Process.GetCurrentProcess
        Catch
        End Try
        If oCurrentProcess IsNot Nothing Then
            Try
                oProcesses = System.Diagnostics.Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oProcesses IsNot Nothing Then
                ' As in GetIMDocument, each helper process in this session is waited for without a
                ' timeout, because Request.xml and Response.xml are shared.
                For Each myProcess In oProcesses
                    If myProcess.SessionId = oCurrentProcess.SessionId Then
                        myProcess.WaitForExit()
                        Try
                            myProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                myProcess = Nothing
            End If
        End If
        Try
            wrkFolder = System.IO.Path.GetTempPath
            If System.IO.Directory.Exists(wrkFolder) = False Then
                Return String.Empty
            End If
            wrkFolder = System.IO.Path.Combine(wrkFolder, "IMHandler32")
            If System.IO.Directory.Exists(wrkFolder) = False Then
                System.IO.Directory.CreateDirectory(wrkFolder)
            End If
            If System.IO.Directory.Exists(wrkFolder) = False Then
                Return String.Empty
            End If
            ' check if existing response file
            responseFile = System.IO.Path.Combine(wrkFolder, "Response.xml")
            wrkFolder = System.IO.Path.Combine(wrkFolder, "Request.xml")
            If System.IO.File.Exists(wrkFolder) Then
                System.IO.File.SetAttributes(wrkFolder, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(wrkFolder)
            End If
            If System.IO.File.Exists(wrkFolder) Then
                Return String.Empty
            End If

        Catch
            wrkFolder = String.Empty
        End Try
        If String.IsNullOrEmpty(wrkFolder) Then
            Return String.Empty
        End If
        ' create the request file
        Dim oXml As New Xml.XmlDocument
        Dim oElm As XmlElement = Nothing
        Dim oAtt As XmlAttribute = Nothing
        oElm = oXml.CreateElement("Request")
        oXml.AppendChild(oElm)
        oAtt = oXml.CreateAttribute("request")
        oAtt.Value = "CheckoutDocument"
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanageserver")
        oAtt.Value = IManageServer
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanageuser")
        oAtt.Value = IManageUser
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanagepassword")
        oAtt.Value = IManagePassword
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imdocid")
        oAtt.Value = sIMDocID
        oElm.Attributes.SetNamedItem(oAtt)


        oAtt = oXml.CreateAttribute("topath")
        oAtt.Value = sToPath
        oElm.Attributes.SetNamedItem(oAtt)


        Try
            oXml.Save(wrkFolder)
        Catch
        End Try
        If System.IO.File.Exists(wrkFolder) = False Then
            Return String.Empty
        End If
        oProcesses = Nothing
        Try
            myProcess = System.Diagnostics.Process.Start(sImanageHandler32)
            myProcess.WaitForExit()

        Catch
        End Try
        Try
            System.IO.File.Delete(wrkFolder)
        Catch
        End Try
        If myProcess IsNot Nothing Then
            Try
                myProcess.Dispose()
            Catch
            End Try
        End If
        myProcess = Nothing
        Try
            If System.IO.File.Exists(responseFile) = False Then
                Return String.Empty
            End If
            ' This rejects a Response.xml left over from an earlier request, using the time
            ' captured on entry.
            If System.IO.File.GetLastWriteTime(responseFile) < dtTestStartTime Then
                Return String.Empty
            End If
            oXml = New Xml.XmlDocument
            oXml.Load(responseFile)
            oElm = oXml.SelectSingleNode("Response")
            oAtt = oElm.Attributes.GetNamedItem("response")
            If oAtt IsNot Nothing Then

                Return oAtt.Value
            End If
        Catch ex As Exception

        End Try
        Return String.Empty


    End Function
    ''' <summary>
    ''' Files the document behind a track reference and returns its document ID, or an empty string
    ''' on any failure. A record that already has an IMDocID returns that ID without uploading
    ''' again, but only if its file still exists. A new upload needs a dotted matter, a DOCCLASS and
    ''' a successful helper response, and on success the ID is written back through
    ''' ky_NETSPStoreIMTrackRef.
    ''' </summary>
    Public Shared Function StoreFile(ByVal sTrackReference As String) As String

        Dim sTmpFolder As String = ""
        Try
            ' The temporary folder is created even when sTrackReference is empty. A failure leaves
            ' sTmpFolder empty.
            sTmpFolder = CreateATempFolder()
        Catch ex As Exception

        End Try
        Dim sPath As String = ""
        Dim sClient As String = DefaultIManageClass
        Dim sIMSubClass As String = ""
        Dim sMatterNo As String = DefaultIManageFolder
        Dim sFileDesc As String = ""
        Dim sIMatter As String = ""
        Dim sIMDocID As String = ""
        Dim sDocClass As String = ""
        Dim sIMClass As String = ""
        Dim sIMLocation As String = ""
        Dim dsTR As DataSet = Nothing
        Dim drTR As DataRow = Nothing
        Dim oKHD As GalvoNix.KHData = Nothing

        sPath = ""
        sIMatter = ""
        sIMDocID = ""
        sFileDesc = ""
        sDocClass = ""
        sIMClass = ""
        sIMLocation = ""

        ' With an empty track reference the lookup is skipped, sPath stays empty, and the method
        ' returns an empty string at the sPath check below.
        If sTrackReference <> "" Then
            Try
                Dim oParam As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                ' A non-numeric reference makes CInt throw. The outer Catch then releases
                ' resources and returns an empty string.
                oParam.Value = CInt(sTrackReference)
                Dim params() As OleDb.OleDbParameter = {oParam}
                Try
                    oKHD = NetworkSecurity.GetKHD
                Catch
                End Try
                dsTR = Nothing
                drTR = Nothing
                Try
                    If oKHD IsNot Nothing Then
                        dsTR = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPIMGetDocInfo]", params, True)
                        ' An empty result makes Rows(0) throw. That exception is caught, drTR
                        ' stays Nothing, sPath stays empty, and the file check below returns an
                        ' empty string.
                        drTR = dsTR.Tables(0).Rows(0)
                    End If
                Catch ex As Exception

                End Try
                Try
                    If drTR IsNot Nothing Then
                        sPath = drTR("FilePath").ToString
                        sIMatter = drTR("IMatter").ToString
                        sIMDocID = drTR("IMDocID").ToString
                        sFileDesc = drTR("Document").ToString
                        sDocClass = drTR("DOCCLASS").ToString

                        sIMClass = drTR("IMCLASS").ToString
                        sIMLocation = drTR("IMLOCATION").ToString
                        ' IMSUBCLASS is optional. When the column is absent, sIMSubClass stays
                        ' empty and is still sent as an empty imsubclass attribute.
                        If drTR.Table.Columns.Contains("IMSUBCLASS") Then
                            sIMSubClass = drTR("IMSUBCLASS")
                        End If
                        drTR = Nothing

                    End If
                Catch ex As Exception

                End Try
                Try
                    If Not dsTR Is Nothing Then
                        Try
                            dsTR.Dispose()
                        Catch
                        End Try
                        dsTR = Nothing

                    End If
                Catch ex As Exception
                End Try
                If oKHD IsNot Nothing Then
                    Try
                        oKHD.Dispose()
                    Catch
                    End Try
                    oKHD = Nothing
                End If
                ' The file must exist before anything else happens, even for records that already
                ' carry an IMDocID, so such a record with a missing file returns an empty string
                ' instead of its ID.
                Dim bFound = False
                If Not String.IsNullOrEmpty(sPath) Then
                    Try
                        bFound = NetworkSecurity.FileExists(sPath)
                    Catch ex As Exception
                    End Try
                End If
                If Not bFound Then
                    Return ""

                End If


            Catch ex As Exception

                ' This handler covers the whole lookup block: it releases the row, the dataset and
                ' the connection, then returns an empty string.
                If Not drTR Is Nothing Then
                    drTR = Nothing
                End If
                If Not dsTR Is Nothing Then
                    Try
                        dsTR.Dispose()
                    Catch
                    End Try
                    dsTR = Nothing
                End If
                If oKHD IsNot Nothing Then
                    Try
                        oKHD.Dispose()
                    Catch
                    End Try
                    oKHD = Nothing
                End If

                Return ""
            End Try

        End If
        If oKHD IsNot Nothing Then
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing
        End If

        ' The document is already filed, so the stored ID is returned without copying, uploading
        ' or updating the database.
        If sIMDocID <> "" Then
            Return sIMDocID
        End If

        If sPath = "" Then
            Return ""
        End If


        If String.IsNullOrEmpty(sIMatter) Then
            Return ""
        End If
        ' sIMatter must hold a client and a matter separated by a dot. It is split at the last
        ' dot, so "1234.0056" gives client "1234" and matter "0056", and "A.B.C" gives client
        ' "A.B" and matter "C".
        If sIMatter.IndexOf(".") < 0 Then
            Return String.Empty
        End If
        ' DOCCLASS must be present even though the class actually sent comes from IMCLASS and the
        ' checks below.
        If sDocClass = "" Then

            Return ""
        End If

        ' The file is copied into the temporary folder and the copy is what gets uploaded. Each
        ' exception counts as one failure and is followed by a 500 ms pause, up to 10 failures. A
        ' path with no backslash skips the copy and uses the original path.
        If sPath.LastIndexOf("\") >= 0 Then
            Dim sFailCount As Integer = 0
            While sFailCount < 10
                Try

                    NetworkSecurity.FileCopy(sPath, sTmpFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1), True)

                    If NetworkSecurity.FileExists(sTmpFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1)) Then
                        Exit While
                    End If


                Catch ex As Exception
                    sFailCount += 1
                    Threading.Thread.Sleep(500)
                End Try
            End While


            ' After the retries, the copy must exist. If every attempt failed, the method returns
            ' an empty string.
            If Not NetworkSecurity.FileExists(sTmpFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1)) Then
                Return ""
            End If
            ' From here on, sPath points at the temporary copy. For example,
            ' "\\srv\docs\Letter.docx" becomes "<temp folder>\Letter.docx", and that copy is the
            ' path given to the helper.
            sPath = sTmpFolder & "\" & sPath.Substring(sPath.LastIndexOf("\") + 1)
        End If


        ' Without a stored description, the file name without its extension is used.
        ' "C:\tmp\Letter.final.docx" becomes "C:\tmp\Letter.final" and then "Letter.final". A name
        ' with no dot makes Substring throw, and the whole path is used before the folder part is
        ' stripped.
        Dim sIMDocDesc As String = sFileDesc
        If sIMDocDesc = "" Then
            Try
                sIMDocDesc = sPath.Substring(0, sPath.LastIndexOf("."))
            Catch ex As Exception
                sIMDocDesc = sPath
            End Try
            Try
                sIMDocDesc = sIMDocDesc.Substring(sIMDocDesc.LastIndexOf("\") + 1)
            Catch ex As Exception
            End Try
        End If

        Dim sIMClassToUse As String = sIMClass

        Dim bIsDocClassExist As Boolean = False
        ' The record's IMCLASS is kept as it is if any configured class folder has the same
        ' IManageClass. Otherwise the fallback below applies.
        For Each oClassFolder As cIManageClassFolder In cIManageClassFolder.ListIManageClassFolders
            If oClassFolder.IManageClass = sIMClassToUse Then
                bIsDocClassExist = True
                Exit For
            End If
        Next

        If bIsDocClassExist = False Then
            Dim imanageClass As cIManageClassReference
            ' Otherwise a class reference with an empty EvlavelClass is used. The loop does not
            ' stop at a match, so the last such entry wins. If there is none, "DOC" is used.
            For Each imanageClass In cIManageClassReference.ListIManageClassReferences()
                If imanageClass.EvlavelClass = String.Empty Then
                    sIMClassToUse = imanageClass.IManageClass
                    bIsDocClassExist = True
                End If
            Next
        End If
        If bIsDocClassExist = False Then
            sIMClassToUse = "DOC"
        End If
        ' The creator is the Windows user name of the running process, not IManageUser.
        Dim sPerson As String = System.Environment.UserName
        Dim sExt As String
        Try
            ' The extension is the text after the last dot, lowercased. A path without a dot gives
            ' LastIndexOf -1 and so takes the whole path: "C:\tmp\README" gives "c:\tmp\readme",
            ' which matches no case in SetProfileType, so the profile type is empty.
            sExt = sPath.Substring(sPath.LastIndexOf(".") + 1)
            sExt = sExt.ToLower
        Catch ex As Exception
            sExt = ""
        End Try
        Dim sProfileType As String = ""
        sProfileType = SetProfileType(sExt)
        Dim sIMatterNumber As String
        Dim sIMatterClient As String
        Try
            ' The dot check above guarantees LastIndexOf finds a dot, so these Substring calls do
            ' not fall back in practice.
            sIMatterNumber = sIMatter.Substring(sIMatter.LastIndexOf(".") + 1)
        Catch ex As Exception
            sIMatterNumber = ""
        End Try
        Try
            sIMatterClient = sIMatter.Substring(0, sIMatter.LastIndexOf("."))
        Catch ex As Exception
            sIMatterClient = sIMatter
        End Try
        Dim sReturn As String = String.Empty

        ' Argument order matters here: sIMatterClient goes in as the client, sIMatterNumber as the
        ' matter number and sIMLocation as the destination.
        sReturn = DoStoreFile(sProfileType, sIMClassToUse, sIMSubClass, sPerson, sIMatterClient, sIMatterNumber, sPath, sIMDocDesc, sIMLocation)
        ' An empty helper response means nothing was filed, so the database record is left
        ' unchanged.
        If sReturn = "" Then
            Return ""
        End If
        ' The returned ID is stored against the track reference. CInt cannot fail here, because a
        ' non-numeric reference has already caused a return during the lookup.
        If sTrackReference <> "" Then
            If Not oKHD Is Nothing Then
                Try
                    oKHD.Dispose()
                Catch
                End Try

            End If

            Try
                oKHD = NetworkSecurity.GetKHD
            Catch
            End Try
            Dim oParam As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            oParam.Value = CInt(sTrackReference)
            Dim oParam1 As New OleDb.OleDbParameter("IMDocID", OleDb.OleDbType.VarChar, 500)
            oParam1.Value = sReturn
            Dim Params() As OleDb.OleDbParameter = {oParam, oParam1}

            Try
                If Not oKHD Is Nothing Then
                    ' A database error here reaches the caller even though the document has
                    ' already been filed.
                    oKHD.ExecuteNonQuery("[dbo].[ky_NETSPStoreIMTrackRef]", Params, False)
                End If
            Finally
                ' The connection is disposed in Finally, so it is released even when the update
                ' throws.
                If Not oKHD Is Nothing Then
                    Try
                        oKHD.Dispose()
                    Catch
                    End Try
                    oKHD = Nothing
                End If
            End Try
        End If

        Return sReturn


    End Function
    ''' <summary>
    ''' Sends a "StoreFile" request to the helper using the same exchange as GetIMDocument. Unlike
    ''' the other two requests, it adds imanagedatabase and the profile fields: profile type, class,
    ''' subclass, creator, client, matter number, file path, description and destination. It returns
    ''' the helper's "response" attribute, or an empty string on failure.
    ''' </summary>
    Private Shared Function DoStoreFile(ByVal sProfileType As String, ByVal gsClass As String, ByVal sIMSubClass As String, ByVal sCreator As String, ByVal sClient As String, ByVal sMatterNo As String, ByVal gsPath As String, ByVal sDocDesc As String, ByVal sDestination As String) As String


        Dim sImanageHandler32 As String
        sImanageHandler32 = System.IO.Path.Combine(Globals.S32BitPath, "IMHandler32.exe")
        Dim myProcess As System.Diagnostics.Process = Nothing
        Dim dtTestStartTime As DateTime = DateTime.Now
        Dim wrkFolder As String = String.Empty
        Dim responseFile As String = String.Empty
        Dim oProcesses() As System.Diagnostics.Process = Nothing
        Dim oCurrentProcess As System.Diagnostics.Process = Nothing
        Try
            If System.IO.File.Exists(sImanageHandler32) = False Then
                Return String.Empty
            End If
        Catch
            Return String.Empty
        End Try
        Try
            oCurrentProcess = System.Diagnostics.Process.GetCurrentProcess
        Catch
        End Try
        If oCurrentProcess IsNot Nothing Then
            Try
                oProcesses = System.Diagnostics.Process.GetProcessesByName("IMHandler32")
            Catch
            End Try
            If oProcesses IsNot Nothing Then
                For Each myProcess In oProcesses
                    If myProcess.SessionId = oCurrentProcess.SessionId Then
                        ' The same request and response files are shared with the other two
                        ' exchanges, so this waits without a timeout for any helper running in
                        ' this session.
                        myProcess.WaitForExit()
                        Try
                            myProcess.Dispose()
                        Catch
                        End Try
                    End If
                Next
                myProcess = Nothing
            End If
        End If
        Try
            wrkFolder = System.IO.Path.GetTempPath
            If System.IO.Directory.Exists(wrkFolder) = False Then
                Return String.Empty
            End If
            wrkFolder = System.IO.Path.Combine(wrkFolder, "IMHandler32")
            If System.IO.Directory.Exists(wrkFolder) = False Then
                System.IO.Directory.CreateDirectory(wrkFolder)
            End If
            If System.IO.Directory.Exists(wrkFolder) = False Then
                Return String.Empty
            End If
            ' check if existing response file
            responseFile = System.IO.Path.Combine(wrkFolder, "Response.xml")
            wrkFolder = System.IO.Path.Combine(wrkFolder, "Request.xml")
            If System.IO.File.Exists(wrkFolder) Then
                System.IO.File.SetAttributes(wrkFolder, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(wrkFolder)
            End If
            If System.IO.File.Exists(wrkFolder) Then
                Return String.Empty
            End If

        Catch
            wrkFolder = String.Empty
        End Try
        If String.IsNullOrEmpty(wrkFolder) Then
            Return String.Empty
        End If
        ' create the request file
        Dim oXml As New Xml.XmlDocument
        Dim oElm As XmlElement = Nothing
        Dim oAtt As XmlAttribute = Nothing
        oElm = oXml.CreateElement("Request")
        oXml.AppendChild(oElm)
        oAtt = oXml.CreateAttribute("request")
        oAtt.Value = "StoreFile"
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("imanageserver")
        oAtt.Value = IManageServer
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanagedatabase")
        oAtt.Value = IManageDatabase
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanageuser")
        oAtt.Value = IManageUser
        oElm.Attributes.SetNamedItem(oAtt)
        oAtt = oXml.CreateAttribute("imanagepassword")
        oAtt.Value = IManagePassword
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("profiletype")
        oAtt.Value = sProfileType
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("class")
        oAtt.Value = gsClass
        oElm.Attributes.SetNamedItem(oAtt)

        ' The imsubclass attribute is always written, with an empty value when the record had no
        ' IMSUBCLASS.
        oAtt = oXml.CreateAttribute("imsubclass")
        oAtt.Value = sIMSubClass


        oElm.Attributes.SetNamedItem(oAtt)


        oAtt = oXml.CreateAttribute("creator")
        oAtt.Value = sCreator
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("client")
        oAtt.Value = sClient
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("matterno")
        oAtt.Value = sMatterNo
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("path")
        oAtt.Value = gsPath
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("docdesc")
        oAtt.Value = sDocDesc
        oElm.Attributes.SetNamedItem(oAtt)

        oAtt = oXml.CreateAttribute("destination")
        oAtt.Value = sDestination
        oElm.Attributes.SetNamedItem(oAtt)


        Try
            oXml.Save(wrkFolder)
        Catch
        End Try
        If System.IO.File.Exists(wrkFolder) = False Then
            Return String.Empty
        End If
        oProcesses = Nothing
        Try
            myProcess = System.Diagnostics.Process.Start(sImanageHandler32)
            myProcess.WaitForExit()

        Catch
        End Try
        Try
            System.IO.File.Delete(wrkFolder)
        Catch
        End Try
        If myProcess IsNot Nothing Then
            Try
                myProcess.Dispose()
            Catch
            End Try
        End If
        myProcess = Nothing
        Try
            If System.IO.File.Exists(responseFile) = False Then
                Return String.Empty
            End If
            ' A response older than the start of this call is treated as no response, so StoreFile
            ' returns an empty string and records nothing.
            If System.IO.File.GetLastWriteTime(responseFile) < dtTestStartTime Then
                Return String.Empty
            End If
            oXml = New Xml.XmlDocument
            oXml.Load(responseFile)
            oElm = oXml.SelectSingleNode("Response")
            oAtt = oElm.Attributes.GetNamedItem("response")
            If oAtt IsNot Nothing Then

                Return oAtt.Value
            End If
        Catch ex As Exception

        End Try
        Return String.Empty

    End Function


    ''' <summary>
    ''' Maps a file extension to a profile type code. Matching is exact, so callers must pass the
    ''' extension lowercased and without the dot, as StoreFile does. An empty or unknown extension
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function SetProfileType(ByVal sExtension As String)
        ' Check the type based on extension
        Dim sEFormtype As String = ""
        Select Case sExtension
            Case "doc", "rtf"
                sEFormtype = "WORD"
            Case "docx"
                sEFormtype = "WORDX"
            Case "dot", "dotx"
                sEFormtype = "WORDXT"
            Case "txt"
                sEFormtype = "ANSI"
            Case "pdf"
                sEFormtype = "ACROBAT"
            Case "gif"
                sEFormtype = "GIF"
            Case "xls", "csv"
                sEFormtype = "EXCEL"
            Case "xlsx"
                sEFormtype = "EXCELX"
            Case "html", "htm"
                sEFormtype = "HTML"
            Case "ppt"
                sEFormtype = "PPT"
            Case "pptx"
                sEFormtype = "PPTX"
            Case "jpg", "jpeg"
                sEFormtype = "JPEG"
            Case "pub"
                sEFormtype = "PUB"
            Case "vsd"
                sEFormtype = "VISIO"
            Case "tif", "tiff"
                sEFormtype = "TIFF"
            Case "bmp"
                sEFormtype = "BMP"
            Case "xml"
                sEFormtype = "XML"
            Case "wmf"
                sEFormtype = "WMF"
            Case "msg"
                sEFormtype = "MIME"
            Case "png"
                sEFormtype = "PNG"
        End Select
        Return sEFormtype
    End Function


    ''' <summary>
    ''' Builds %TEMP%\IMHandlerWrk\&lt;day as yyyyMMdd&gt;\&lt;time as HHmmss&gt;, first deleting
    ''' every day folder under IMHandlerWrk except today's. Two calls in the same second get the
    ''' same folder. If building the path fails, the temp root itself is returned.
    ''' </summary>
    Private Shared Function CreateATempFolder() As String

        'This figures out a name for the temp folder and makes it
        Dim sFullDatePath As String = ""
        Dim strToday As String
        Dim strTime As String

        strToday = Date.Today.ToString("yyyyMMdd")
        strTime = DateTime.Now.ToString("HHmmss")

        ' look at directory and delete all except current date
        If NetworkSecurity.DirectoryExists(System.IO.Path.GetTempPath & "IMHandlerWrk") = False Then
            ' This create is outside the Try, so a failure here reaches the caller. StoreFile
            ' catches it and continues with an empty folder name.
            NetworkSecurity.DirectoryCreate(System.IO.Path.GetTempPath & "IMHandlerWrk")
        End If
        Try
            If NetworkSecurity.DirectoryGetDirectories(System.IO.Path.GetTempPath & "IMHandlerWrk").Length > 0 Then
                Dim sSub As String
                For Each sSub In NetworkSecurity.DirectoryGetDirectories(System.IO.Path.GetTempPath & "IMHandlerWrk")
                    ' Each subfolder is compared by its last path segment. Any folder not named
                    ' for today is deleted with all its contents, and a folder that fails to
                    ' delete is skipped.
                    If sSub.Substring(sSub.LastIndexOf("\") + 1) <> strToday Then
                        Try
                            If NetworkSecurity.DirectoryExists(sSub) Then
                                NetworkSecurity.DirectoryDelete(sSub, True)
                            End If
                        Catch
                        End Try
                    End If
                Next

            End If
            If NetworkSecurity.DirectoryExists(System.IO.Path.GetTempPath & "IMHandlerWrk" & "\" & strToday) = False Then
                NetworkSecurity.DirectoryCreate(System.IO.Path.GetTempPath & "IMHandlerWrk" & "\" & strToday)
            End If
            If NetworkSecurity.DirectoryExists(System.IO.Path.GetTempPath & "IMHandlerWrk" & "\" & strToday & "\" & strTime) = False Then
                NetworkSecurity.DirectoryCreate(System.IO.Path.GetTempPath & "IMHandlerWrk" & "\" & strToday & "\" & strTime)
            End If
            sFullDatePath = System.IO.Path.GetTempPath & "IMHandlerWrk" & "\" & strToday & "\" & strTime

        Catch ex As Exception
        End Try

        ' sFullDatePath is set only after all the directory steps succeed, so any exception leaves
        ' it empty and the temp root is used instead.
        If sFullDatePath = "" Then
            sFullDatePath = System.IO.Path.GetTempPath
        End If
        Return sFullDatePath
    End Function

End Class
