' Gives KHData its helpers for reading and writing INI settings, closing its connection, probing
' whether the database server can be reached, exposing connection details and resolving field
' codes through a stored procedure. INI files for the ExePath and ConsolePath locations are placed
' in the folder of msEvlavelSAMIni or msEvlavelConsole, so those fields must be set before such
' lookups can succeed. Each reachability check resolves the server's host name by DNS with a
' timeout and treats a resolved name as a live network. All ParseCode overloads end in the
' five-argument list version, which sends one XML request and turns the returned rows into
' ParserOutput objects.
Imports System.IO

Partial Public Class KHData
    Implements IDisposable

#Region "GET/SETIniValue"
    ''' <summary>
    ''' Picks the folder an INI file name is joined to. AbsolutePath matches no case in GetINIValue
    ''' or SetINIValue, so the name passed in is used as the full path.
    ''' </summary>
    Public Enum INIFileLocations
        ExePath = 0
        ConsolePath = 1
        AbsolutePath = 2
    End Enum
    ''' <summary>
    ''' Result codes from SetINIValue, one for each exit point, so a caller can tell which step
    ''' stopped the write.
    ''' </summary>
    Public Enum SetIniErrors
        Success = 0
        SAMIniNotSet = 1
        CannotDetermineIniFileOnSAMPath = 2
        ConsoleIniNotSet = 3
        CannotDetermineIniFileOnConsolePath = 4
        IniFileDoesNotExist = 5
        CannotDetermineIniFileExistence = 6
        WriteFailureFalse = 7
        WriteFailureCatch = 8
    End Enum
    Private Enum KHErrorCodes
        NoSamOnExePath = 1
        NoSamOnConsoleExePath = 2
        NoConsole = 3
        NoConnectionInfo = 4
        UnableToBuildConnectionString = 5
        ConnectionFailure = 6
        DataError = 7
        CommandFailure = 8
    End Enum
    ''' <summary>
    ''' Returns the value of sValue in section sSection, or an empty string when the base path is
    ''' unset, the file is missing or the key is absent. With msEvlavelSAMIni set to
    ''' "C:\App\sam.ini" and IniFile "settings", ExePath reads "C:\App\settings.ini".
    ''' </summary>
    Public Function GetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String) As String
        Select Case Where
            Case INIFileLocations.ExePath
                If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return ""
                Try
                    ' ".ini" is appended only when that text is found nowhere in the name, in any
                    ' case, so "my.ini.bak" is left as it is.
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then IniFile = IniFile & ".ini"
                    ' Keeps everything up to and including the last backslash. If there is no
                    ' backslash, LastIndexOf gives -1, the prefix is empty and the bare file name
                    ' is used.
                    IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) & IniFile
                Catch
                End Try
            Case INIFileLocations.ConsolePath
                If String.IsNullOrEmpty(msEvlavelConsole) Then Return ""
                If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then IniFile = IniFile & ".ini"
                IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) & IniFile
        End Select
        Try
            ' A missing file returns "" before the Windows API is called, so reads never create
            ' files.
            If Not File.Exists(IniFile) Then Return ""
        Catch
            Return ""
        End Try
        ' The buffer holds 256 characters, so longer values come back cut off at the size the API
        ' allows.
        Dim sTemp As String = Space$(256)
        Dim lLen As Integer = 256
        Dim sDefault As String = ""
        ' GetPrivateProfileString returns the number of characters it copied, not counting the
        ' terminator. Left$ then trims the padding spaces from the buffer.
        lLen = GetPrivateProfileString(sSection, sValue, sDefault, sTemp, lLen, IniFile)
        sTemp = Left$(sTemp, lLen)
        If String.IsNullOrEmpty(sTemp) Then sTemp = ""
        Return sTemp
    End Function
    ''' <summary>
    ''' Writes sContent under sSection and sValue, creating an empty INI file first if none exists.
    ''' The same ".ini" suffix and folder rules as GetINIValue apply.
    ''' </summary>
    Public Function SetINIValue(ByVal Where As INIFileLocations, ByVal IniFile As String, ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As SetIniErrors
        Select Case Where
            Case INIFileLocations.ExePath
                If String.IsNullOrEmpty(msEvlavelSAMIni) Then Return SetIniErrors.SAMIniNotSet
                Try
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then IniFile = IniFile & ".ini"
                    IniFile = msEvlavelSAMIni.Substring(0, msEvlavelSAMIni.LastIndexOf("\") + 1) & IniFile
                Catch
                    Return SetIniErrors.CannotDetermineIniFileOnSAMPath
                End Try
            Case INIFileLocations.ConsolePath
                If String.IsNullOrEmpty(msEvlavelConsole) Then Return SetIniErrors.ConsoleIniNotSet
                Try
                    If IniFile.IndexOf(".ini", StringComparison.CurrentCultureIgnoreCase) < 0 Then IniFile = IniFile & ".ini"
                    IniFile = msEvlavelConsole.Substring(0, msEvlavelConsole.LastIndexOf("\") + 1) & IniFile
                Catch
                    Return SetIniErrors.CannotDetermineIniFileOnConsolePath
                End Try
        End Select
        Try
            ' Creating an empty file lets WritePrivateProfileString add the section and key to a
            ' known path. A failure while creating it is reported as
            ' CannotDetermineIniFileExistence.
            If Not File.Exists(IniFile) Then File.WriteAllText(IniFile, "")
        Catch
            Return SetIniErrors.CannotDetermineIniFileExistence
        End Try
        Try
            If Not File.Exists(IniFile) Then Return SetIniErrors.IniFileDoesNotExist
        Catch
            Return SetIniErrors.CannotDetermineIniFileExistence
        End Try
        Try
            ' A False result from the API is kept apart from an exception, so the caller can tell
            ' WriteFailureFalse from WriteFailureCatch.
            If WritePrivateProfileString(sSection, sValue, sContent, IniFile) Then
                Return SetIniErrors.Success
            Else
                Return SetIniErrors.WriteFailureFalse
            End If
        Catch
            Return SetIniErrors.WriteFailureCatch
        End Try
    End Function
#End Region

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is released only on the first call and only when disposing is True.
        ' disposedValue is set either way, so later calls do nothing.
        If Not Me.disposedValue Then
            If disposing AndAlso moConn IsNot Nothing Then
                Try
                    ' Close and Dispose are each wrapped on their own, so a failed Close still
                    ' lets Dispose run.
                    moConn.Close()
                Catch ex As Exception
                End Try
                Try
                    moConn.Dispose()
                Catch ex As Exception
                End Try
                moConn = Nothing
                ' A full collection is forced right after the connection is dropped.
                GC.Collect()
            End If
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Builds a comma-separated text of parameter values for messages. For values 5, DBNull and
    ''' "abc" it gives "5, null, abc". A null or empty array gives an empty string, and a value
    ''' whose ToString throws shows as "unknown".
    ''' </summary>
    Private Function ListParameters(ByVal parameters() As OleDb.OleDbParameter) As Object
        Try
            If parameters Is Nothing Then Return String.Empty
        Catch
            Return String.Empty
        End Try

        Try
            If parameters.Count = 0 Then Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try

        Dim sReturnString As String = String.Empty
        Try
            For Each parameter As OleDb.OleDbParameter In parameters
                If Not String.IsNullOrEmpty(sReturnString) Then sReturnString &= ", "
                Try
                    If parameter Is Nothing Then
                        sReturnString &= "null"
                    Else
                        Try
                            If parameter.Value Is Nothing Then
                                sReturnString &= "null"
                            ElseIf IsDBNull(parameter.Value) Then
                                sReturnString &= "null"
                            Else
                                sReturnString &= parameter.Value.ToString
                            End If
                        Catch
                            sReturnString &= "unknown"
                        End Try
                    End If
                Catch ex As Exception
                    sReturnString &= "unknown"
                End Try
            Next
        Catch
            ' If the loop itself fails, "etc" is appended after the values already gathered, so
            ' the partial list is still returned.
            sReturnString &= "etc"
        End Try

        Return sReturnString
    End Function
#Region "Connection"
    ''' <summary>
    ''' These delegate signatures match the methods of IKHAuthenticationHandler below. Their ByRef
    ''' parameters let a handler write back the handler code and the server details.
    ''' </summary>
    Public Delegate Sub SAMChangedEventHandler()
    Public Delegate Sub IPChangedEventHandler(ByVal sIPAddress As String)
    Public Delegate Sub CheckInternetDownEventHandler()
    Public Delegate Sub GetCurrentHandlerEventHandler(ByRef sHandlerCode As String)
    Public Delegate Sub AzureHandlerEventHandler(ByVal sAzureEmailAddress As String, ByRef sAzureHandler As String)
    Public Delegate Sub AzureAuthenticationEventHandler(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)

    ''' <summary>
    ''' Built once per process on first access and then shared. Each field goes through
    ''' KDEncryption.Encrypt with its own key and the date of that first access as "yyyyMMdd", so
    ''' the stored values stay tied to that day.
    ''' </summary>
    Public Shared ReadOnly Property ConnectionInfo As ConnectionInfo
        Get
            If moConnectionInfo Is Nothing Then
                moConnectionInfo = New ConnectionInfo
                moConnectionInfo.DBType = KDEncryption.Encrypt(msDBType, "DTValue", Format(Date.Now, "yyyyMMdd"))
                ' Only the exact text "AzureSQL" selects the Azure values. Anything else,
                ' including Nothing, uses the Evlavel values.
                Select Case msDBType
                    Case "AzureSQL"
                        moConnectionInfo.Server = KDEncryption.Encrypt(msAzureServer, "WhereToFindIt", Format(Date.Now, "yyyyMMdd"))
                        moConnectionInfo.Port = KDEncryption.Encrypt(msAzurePort, "WhatToPutItThrough", Format(Date.Now, "yyyyMMdd"))
                        moConnectionInfo.Database = KDEncryption.Encrypt(msAzureDBName, "WhatWeCallIt", Format(Date.Now, "yyyyMMdd"))
                    Case Else
                        moConnectionInfo.Server = KDEncryption.Encrypt(msEvlavelServer, "WhereToFindIt", Format(Date.Now, "yyyyMMdd"))
                        moConnectionInfo.Port = KDEncryption.Encrypt(msEvlavelPort, "WhatToPutItThrough", Format(Date.Now, "yyyyMMdd"))
                        moConnectionInfo.Database = KDEncryption.Encrypt(msGalvoNixbase, "WhatWeCallIt", Format(Date.Now, "yyyyMMdd"))
                End Select
            End If
            ' The connection string is filled in whenever it is empty, not only when the object is
            ' created, so it can be supplied after the first access.
            If String.IsNullOrEmpty(moConnectionInfo.ConnectionString) Then moConnectionInfo.ConnectionString = KDEncryption.Encrypt(msConnectionString, "AllTogetherNow", Format(Date.Now, "yyyyMMdd"))
            Return moConnectionInfo
        End Get
    End Property
#End Region
    Private Shared Sub DebugProc(ByRef oCommand As OleDb.OleDbCommand)
        If IsDebugMode Then
            If oCommand IsNot Nothing AndAlso oCommand.CommandText IsNot Nothing Then
                Dim sData As String = Date.Now.ToString("yyyy/MM/dd hh:mm:ss.fff") & " - SQL CALL: " & oCommand.CommandText
                If oCommand.Parameters IsNot Nothing AndAlso oCommand.Parameters.Count > 0 Then
                    Dim nCount As Integer = 0
                    For Each p As OleDb.OleDbParameter In oCommand.Parameters
                        sData &= vbCrLf
                        sData &= nCount.ToString & " - "
                        If p.ParameterName IsNot Nothing AndAlso Not String.IsNullOrEmpty(p.ParameterName) Then sData &= p.ParameterName
                        sData &= ":"
                        If p.Value IsNot Nothing Then
                            sData &= p.Value.ToString
                        Else
                            sData &= "Nothing!"
                        End If
                        nCount += 1
                    Next
                End If
                Console.WriteLine(sData)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the connection if the server name resolves within 3 seconds or no server is set, which
    ''' counts as the local machine. Otherwise it closes the connection.
    ''' </summary>
    Private Shared Sub ReopenConnection(ByVal oConnection As OleDb.OleDbConnection)
        Dim sName As String = String.Empty
        If Not String.IsNullOrEmpty(msEvlavelServer) Then
            Dim bWait As Boolean = False
            Dim oTask As Task(Of System.Net.IPHostEntry) = Nothing
            Try
                Dim sServer As String = msEvlavelServer
                ' Removes a named-instance suffix before the DNS lookup, so "DBHOST\SQLEXPRESS"
                ' resolves "DBHOST".
                If sServer.IndexOf("\") > -1 Then sServer = sServer.Substring(0, sServer.IndexOf("\"))
                oTask = System.Net.Dns.GetHostEntryAsync(sServer)
                ' A lookup that takes longer than 3 seconds leaves sName empty, which leads to the
                ' Close branch below.
                If Not oTask.Wait(3000) Then
                    sName = String.Empty
                Else
                    sName = oTask.Result.HostName
                End If
                bWait = True
            Catch

            Finally
                If Not String.IsNullOrEmpty(sName) Then
                    If oTask IsNot Nothing Then
                        If bWait Then oTask.Dispose()
                    End If
                End If
                oTask = Nothing
            End Try
        Else
            sName = "." ' shortcut for local machine
        End If
        If Not String.IsNullOrEmpty(sName) Then
            If oConnection.State <> ConnectionState.Open Then
                oConnection.Open()
            End If
        Else
            oConnection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Reports whether the configured server name resolves. With no server set, it always reports
    ''' True.
    ''' </summary>
    Public Function NetworkIsActive() As Boolean
        If String.IsNullOrEmpty(msEvlavelServer) Then
            Return True
        End If
        ' A Static local, so the last answer survives between calls and is returned without a
        ' lookup while it is less than 30 seconds old.
        Static bLastNetworkResult As Boolean = True
        ' Nothing here is the default Date, so the first call always runs the lookup.
        If mdLastNetworkCheck = Nothing Then
            ' Process it
        ElseIf DateDiff(DateInterval.Second, mdLastNetworkCheck, Date.Now) < 30 Then
            Return bLastNetworkResult
        End If
        ' The timestamp is taken before the lookup, and the result of each check, failed or not,
        ' is returned for the next 30 seconds.
        mdLastNetworkCheck = Date.Now
        Dim sName As String = String.Empty
        If Not String.IsNullOrEmpty(msEvlavelServer) Then
            Dim oTask As Task(Of System.Net.IPHostEntry) = Nothing
            Try
                Dim sServer As String = msEvlavelServer
                If sServer.IndexOf("\") > -1 Then sServer = sServer.Substring(0, sServer.IndexOf("\"))
                oTask = System.Net.Dns.GetHostEntryAsync(sServer)
                If Not oTask.Wait(3000) Then
                    sName = String.Empty
                Else
                    sName = oTask.Result.HostName
                End If
            Catch

            Finally
                If Not String.IsNullOrEmpty(sName) Then
                    If oTask IsNot Nothing Then oTask.Dispose()
                End If
                oTask = Nothing
            End Try
        Else
            sName = "." ' shortcut for local machine
        End If
        If Not String.IsNullOrEmpty(sName) Then
            bLastNetworkResult = True
            Return True
        Else
            bLastNetworkResult = False
            Return False
        End If
    End Function
    ''' <summary>
    ''' Convenience overload for callers that don't need the diagnostic message.
    ''' </summary>
    Public Shared Function NetworkIsActive2() As Boolean
        Dim sMessage As String = String.Empty
        Return NetworkIsActive2(sMessage)
    End Function
    ''' <summary>
    ''' Resolves the Azure server if one is set and the Evlavel server otherwise, waiting up to 5
    ''' seconds. On success sMessage is cleared. On failure it collects interface states or the
    ''' exception text, followed by "Host string is empty". With neither server set it returns True
    ''' and sets a message.
    ''' </summary>
    Public Shared Function NetworkIsActive2(ByRef sMessage As String) As Boolean
        If String.IsNullOrEmpty(msEvlavelServer) And String.IsNullOrEmpty(msAzureServer) Then
            sMessage = "Evlavel Server and Azure Server not set"
            Return True
        End If
        Dim sName As String = String.Empty
        Dim oTask As Task(Of System.Net.IPHostEntry) = Nothing
        Try
            Dim sServer As String = String.Empty
            If Not String.IsNullOrEmpty(msAzureServer) Then
                sServer = msAzureServer
            Else
                sServer = msEvlavelServer
            End If
            If sServer.IndexOf("\") > -1 Then sServer = sServer.Substring(0, sServer.IndexOf("\"))
            oTask = System.Net.Dns.GetHostEntryAsync(sServer)
            If Not oTask.Wait(5000) Then
                Try
                    sMessage = String.Empty
                    ' The interface list is added only on timeout, giving each adapter's name,
                    ' type and status, one per line.
                    If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then
                        Dim interfaces As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                        For Each ni As System.Net.NetworkInformation.NetworkInterface In interfaces
                            If Not String.IsNullOrEmpty(sMessage) Then sMessage &= vbCrLf
                            sMessage &= ni.Name & ": "
                            sMessage &= "Type=" & ni.NetworkInterfaceType.ToString
                            sMessage &= ", Status=" & ni.OperationalStatus.ToString
                        Next
                    Else
                        sMessage = "Network is unavailable"
                    End If
                Catch ex As Exception

                End Try
                If Not String.IsNullOrEmpty(sMessage) Then sMessage &= vbCrLf
                sMessage &= vbCrLf & "Server cannot be resolved within 5 seconds. Network is not usable at present"
                sName = String.Empty
            Else
                sName = oTask.Result.HostName
            End If
        Catch ex As Exception
            Try
                sMessage = "Error getting Host Entry: " & ex.HResult.ToString & " - " & ex.Message
            Catch

            End Try
        Finally
            If Not String.IsNullOrEmpty(sName) Then
                If oTask IsNot Nothing Then oTask.Dispose()
            End If
            oTask = Nothing
        End Try

        If Not String.IsNullOrEmpty(sName) Then
            sMessage = String.Empty
            Return True
        Else
            If Not String.IsNullOrEmpty(sMessage) Then
                sMessage &= vbCrLf
            Else
                sMessage = String.Empty
            End If
            sMessage &= "Host string is empty"
            Return False
        End If
    End Function
#Region "Parse Code"
    ''' <summary>
    ''' Shorter overloads pass empty strings for the case, action ID and track reference.
    ''' </summary>
    Public Function ParseCode(ByVal lCodes As List(Of String), ByVal sHandler As String) As List(Of ParserOutput)
        Return ParseCode(lCodes, sHandler, String.Empty, String.Empty, String.Empty)
    End Function
    Public Function ParseCode(ByVal lCodes As List(Of String), ByVal sHandler As String, ByVal sCase As String) As List(Of ParserOutput)
        Return ParseCode(lCodes, sHandler, sCase, String.Empty, String.Empty)
    End Function
    ''' <summary>
    ''' Sends a document like &lt;search case="C" handler="H"&gt;&lt;Field
    ''' ID="code"/&gt;...&lt;/search&gt; to ky_NETSPXMLGetCaseFields and returns one ParserOutput
    ''' per row. It returns Nothing when the call fails, when the result has no rows, or when any of
    ''' RetrievalCode, Prompt and VALUE is missing.
    ''' </summary>
    Public Function ParseCode(ByVal lCodes As List(Of String), ByVal sHandler As String, ByVal sCase As String, ByVal sActionID As String, ByVal sTrackReference As String) As List(Of ParserOutput)
        Dim oRetVal As List(Of ParserOutput) = New List(Of ParserOutput)
        Dim dsParse As DataSet = Nothing
        Dim bDisposeDataSet As Boolean = False
        Try
            Dim oDoc As Xml.XmlDocument = New Xml.XmlDocument
            Dim oNode As Xml.XmlElement = oDoc.CreateElement("search")
            oDoc.AppendChild(oNode)
            Dim oAttribute As Xml.XmlAttribute = oDoc.CreateAttribute("case")
            oAttribute.Value = sCase
            oNode.Attributes.SetNamedItem(oAttribute)
            oAttribute = oDoc.CreateAttribute("handler")
            oAttribute.Value = sHandler
            oNode.Attributes.SetNamedItem(oAttribute)
            Dim oFieldNode As Xml.XmlElement = Nothing
            For Each s As String In lCodes
                oFieldNode = oDoc.CreateElement("Field")
                oFieldNode.SetAttribute("ID", s)
                oNode.AppendChild(oFieldNode)
            Next
            ' ACTIONID and TRACKREFERENCE are put only on the last Field element, and
            ' TRACKREFERENCE is added only when ACTIONID is also given.
            If Not String.IsNullOrEmpty(sActionID) Then
                oAttribute = oDoc.CreateAttribute("ACTIONID")
                oAttribute.Value = sActionID
                oFieldNode.Attributes.SetNamedItem(oAttribute)
                If Not String.IsNullOrEmpty(sTrackReference) Then
                    oAttribute = oDoc.CreateAttribute("TRACKREFERENCE")
                    oAttribute.Value = sTrackReference
                    oFieldNode.Attributes.SetNamedItem(oAttribute)
                End If
            End If
            ' A size of -1 sends the whole XML text as one variable-length Unicode parameter.
            Dim oParameter As OleDb.OleDbParameter = New OleDb.OleDbParameter("SEARCH", OleDb.OleDbType.VarWChar, -1)
            oParameter.Value = oDoc.OuterXml
            Dim oParameters() As OleDb.OleDbParameter = {oParameter}
            dsParse = FillDataSetWithoutTransaction("[dbo].[ky_NETSPXMLGetCaseFields]", oParameters)
            If dsParse Is Nothing Then Return Nothing
            ' The DataSet is disposed in the Finally block only once it has been returned.
            bDisposeDataSet = True
            If dsParse.Tables Is Nothing Then Return Nothing
            If dsParse.Tables.Count <= 0 Then Return Nothing
            If dsParse.Tables(0).Columns Is Nothing Then Return Nothing
            If Not dsParse.Tables(0).Columns.Contains("RetrievalCode") Then Return Nothing
            If Not dsParse.Tables(0).Columns.Contains("Prompt") Then Return Nothing
            If Not dsParse.Tables(0).Columns.Contains("VALUE") Then Return Nothing
            If dsParse.Tables(0).Rows Is Nothing Then Return Nothing
            If dsParse.Tables(0).Rows.Count <= 0 Then Return Nothing
            If dsParse.Tables(0).Rows(0) Is Nothing Then Return Nothing
            For Each r As DataRow In dsParse.Tables(0).Rows
                ' Each column value is converted to String on the way in. A DBNull in any of the
                ' three columns becomes Nothing.
                oRetVal.Add(New ParserOutput(If(IsDBNull(r("RetrievalCode")), Nothing, CStr(r("RetrievalCode"))), If(IsDBNull(r("Prompt")), Nothing, CStr(r("Prompt"))), If(IsDBNull(r("VALUE")), Nothing, CStr(r("VALUE")))))
            Next
        Catch ex As Exception
            oRetVal = Nothing
        Finally
            If dsParse IsNot Nothing Then
                If bDisposeDataSet Then dsParse.Dispose()
            End If
            dsParse = Nothing
        End Try
        Return oRetVal
    End Function
    ''' <summary>
    ''' Runs a single code through the list overload with empty handler and case values.
    ''' </summary>
    Public Function ParseCode(ByVal sCode As String) As ParserOutput
        Return ParseCode(sCode, String.Empty, String.Empty, String.Empty, String.Empty)
    End Function
    ''' <summary>
    ''' Wraps sCode in a one-item list and returns the first row, or Nothing when the list call
    ''' returns Nothing or no rows.
    ''' </summary>
    Public Function ParseCode(ByVal sCode As String, ByVal sHandler As String, ByVal sCase As String, ByVal sActionID As String, ByVal sTrackReference As String) As ParserOutput
        Dim lResults As List(Of ParserOutput) = ParseCode(New List(Of String)({sCode}), sHandler, sCase, sActionID, sTrackReference)
        If lResults IsNot Nothing AndAlso lResults.Count > 0 Then
            Return lResults.Item(0)
        End If
        Return Nothing
    End Function
#End Region

#Region "Hex String Handling"
    ' convert a 32-bit number to an HRESULT hex string.
    '
    ' Sample input:
    ' -2147024891
    '
    ' expected output:
    ' 0x80070005
    '
    ' we want to make sure that any value is displayed as 8 digits,
    ' so we do it ourselves by converting to decimal, then back to hex
    ' to remove sign extension issues
    Friend Shared Function ConvertHResultToHexString(ByVal nHResult As Integer) As String
        ' Negative input example: -2147024891 widens to a Long with the upper 32 bits set. XOR
        ' with &HFFFFFFFF00000000 clears them and leaves 2147942405, which the loop turns into
        ' "80070005".
        Dim sOutput As String = String.Empty
        Dim lTemp As Long = nHResult
        If lTemp < 0 Then lTemp = lTemp Xor &HFFFFFFFF00000000
        ' Peels off base-16 digits from the right, looking each one up in sHexDigits by its value
        ' from 0 to 15. An input of 0 skips the loop and ends up as "0x00000000".
        While lTemp > 0
            Dim lDigit As Long = lTemp Mod 16
            sOutput = sHexDigits(lDigit) & sOutput

            lTemp = lTemp - lDigit
            lTemp = lTemp \ 16
        End While
        ' Left-pads with zeros to 8 digits, so 5 becomes "0x00000005".
        While Len(sOutput) < 8
            sOutput = "0" & sOutput
        End While
        sOutput = "0x" & sOutput
        Return sOutput
    End Function

#End Region

End Class
''' <summary>
''' Holds one result row from ParseCode. Any field may be Nothing when the database returned DBNull.
''' </summary>
Public Class ParserOutput
    Public Property RetrievalCode As String
    Public Property Prompt As String
    Public Property Value As String
    Public Sub New(ByVal _RetrievalCode As String, ByVal _Prompt As String, ByVal _Value As String)
        Me.RetrievalCode = _RetrievalCode
        Me.Prompt = _Prompt
        Me.Value = _Value
    End Sub
End Class
#Region "Application Interface Templates"
''' <summary>
''' Lets an application hold the Azure e-mail address and handler code.
''' </summary>
Public Interface IKHApplication
    Property AzureHandlerEmail As String
    Property AzureHandler As String
End Interface
''' <summary>
''' Callbacks an application provides for Azure sign-in and handler lookup, each with the same
''' parameters as the matching delegate above, plus status and error reporting with or without an
''' exception.
''' </summary>
Public Interface IKHAuthenticationHandler
    Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)
    Sub AzureHandler(ByVal sAzureEmailAddress As String, ByRef sAzureHandler As String)
    Sub ReportStatus(ByVal sAction As String)
    Sub ReportStatus(ByVal sAction As String, ByVal oEx As Exception)
    Sub ReportError(ByVal sAction As String)
    Sub ReportError(ByVal sAction As String, ByVal oEx As Exception)
End Interface
#End Region
