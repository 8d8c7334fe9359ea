' Runs a stored procedure and returns an integer status, either by posting it as JSON to a tenant
' web API or by calling it directly over OLE DB inside a local transaction. It also records
' failures and reads and writes INI settings. The route depends on msTenantAPI: when it is
' non-empty the HTTP branch is tried first, and GetSAMValue clears it, together with the token,
' when it first reads the database_DBType setting and that value differs from the one it compares
' against. Errors go through LogError, which runs the error-log procedure through ExecuteNonQuery;
' ExecuteNonQuery skips LogError for that procedure's name. If the database write fails, LogError
' writes a local text file instead. Console and SAM settings come from INI files, and SAM values
' are cached per section/key pair.
Imports System.IO
Imports System.Data.OleDb
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports GalvoNixBase
Imports System.Data.SqlClient
Imports System.Reflection
Imports Newtonsoft

Partial Public Class KHData
    Implements IDisposable

    'locahost values

    Public Function ExecuteNonQuery(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As Integer
        ' HTTP branch. Results are -1 for any transport, parse or empty-result failure. Otherwise
        ' it returns the ReturnValue that the API sends back.
        If Not String.IsNullOrEmpty(msTenantAPI) Then 'ExecuteNonQuery
            Try
                Dim sAPIAddress As String = msTenantAPI
                ' Appends the route after making sure the base ends in a slash, so a base ending
                ' in "tenant" becomes "tenant/api/Procedure/ProcedureCall". The IsNullOrEmpty test
                ' above guarantees Length - 1 is a valid index.
                If sAPIAddress.Substring(sAPIAddress.Length - 1) <> "/" Then sAPIAddress &= "/"
                sAPIAddress &= "api/Procedure/ProcedureCall"
                Dim sCurrentParameters As String
                ' Case-insensitive duplicate check on the caller's parameters. For example, "@Id"
                ' followed by "@ID" leaves the second with an empty ParameterName. This changes
                ' the caller's own objects, and the change is visible after the call.
                Dim dictionary As New Dictionary(Of String, System.Data.OleDb.OleDbParameter)
                If Not parameters Is Nothing Then
                    For Each objParam In parameters
                        If Not String.IsNullOrEmpty(objParam.ParameterName) Then
                            If dictionary.ContainsKey(objParam.ParameterName.ToLower) Then
                                objParam.ParameterName = String.Empty
                            Else
                                dictionary.Add(objParam.ParameterName.ToLower, objParam)
                            End If
                        End If
                    Next
                End If
                ' The dictionary only served the duplicate scan. Serialization works from the
                ' parameters array itself.
                dictionary = Nothing
                sCurrentParameters = KHOJWrap.ParameterHelper.SerializeParameters(parameters)
                ' The request asks the API to wrap the call in a transaction, matching the local
                ' branch, which always begins one.
                Dim sData As String = Newtonsoft.Json.JsonConvert.SerializeObject(New KHOJWrap.ProcedureCall() With {.Procedure = procedureName, .Parameters = sCurrentParameters, .RunInTransaction = True}) 'Serialize data

                Dim sResponseData As String = String.Empty
                Dim request As System.Net.HttpWebRequest = Nothing
                Dim stream As System.IO.Stream = Nothing
                Try
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(sData)
                    request = TryCast(System.Net.WebRequest.Create(New Uri(sAPIAddress)), System.Net.HttpWebRequest)
                    request.Method = "POST"
                    request.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    request.ContentType = "application/json"
                    ' ContentLength must be the UTF-8 byte count, not the string length, because
                    ' non-ASCII characters take more than one byte.
                    request.ContentLength = bytes.Length

                    stream = request.GetRequestStream()
                    stream.Write(bytes, 0, bytes.Length)
                    ' The request body must be closed before GetResponse sends the request.
                    ' Setting stream to Nothing stops the Finally block from closing it again.
                    stream.Close()
                    stream.Dispose()
                    stream = Nothing
                    Using response As WebResponse = request.GetResponse()
                        stream = response.GetResponseStream()
                        Using reader As New System.IO.StreamReader(stream)
                            sResponseData = reader.ReadToEnd()
                        End Using
                        response.Close()
                    End Using
                Catch exc As Exception
                    ' Name check that stops recursion. LogError runs "[dbo].[spInsertErrorLog]"
                    ' through this method, so a failure while logging must not call LogError
                    ' again. Both the bare and the qualified name are checked.
                    If procedureName <> "spInsertErrorLog" AndAlso procedureName <> "[dbo].[spInsertErrorLog]" Then LogError(exc, procedureName + "(" + ListParameters(parameters) + ")") 'Log the error
                    Return -1
                Finally
                    ' Reached on success and on failure. It closes whichever stream is still held:
                    ' the response stream, or the request stream if Write threw.
                    If Not stream Is Nothing Then
                        Try
                            stream.Close()
                        Catch
                        End Try
                        Try
                            stream.Dispose()
                        Catch
                        End Try
                        stream = Nothing
                    End If
                    If Not request Is Nothing Then
                        request = Nothing
                    End If
                End Try

                Try
                    ' A reply that cannot be parsed, or one with no result, is swallowed and ends
                    ' in -1 below. On success the caller's parameter array is passed to
                    ' UpdateParameterList before the ReturnValue is returned.
                    Dim obj As KHOJWrap.ProcedureReturn2 = KHOJWrap.ParameterHelper.ReturnedData(sResponseData)
                    If Not obj.result Is Nothing Then
                        obj.result.UpdateParameterList(parameters)
                        Return obj.result.ReturnValue
                    End If
                Catch
                End Try

                Return -1
            Catch
                ' Only exceptions outside the inner handlers land here, for example while building
                ' the address or serializing. Those fall through to the direct OLE DB route
                ' instead of failing.
                GoTo isnotapi
            End Try
        End If
isnotapi:

        'Open the connection
        Dim cn As OleDbConnection = EvlavelConnection()
        If cn Is Nothing Then
            Return -1
        End If

        'Try to execute the query
        Dim cmd As OleDbCommand = Nothing
        Dim nRes As Integer

        'Prepare the command
        Try
            ' Every call builds a fresh command of type StoredProcedure, using the shared timeout
            ' mnCommandTimeout.
            cmd = New OleDbCommand(procedureName, cn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout

        Catch ex As Exception
            'Release the command
            cmd = Nothing
            Return -2
        End Try

        ' Re - open connection - fix for ADO slowness over ICA
        ReopenConnection(cn)

        Dim bOK As Boolean = False
        ' This outer Try catches failures that the inner handler does not, mainly BeginTransaction
        ' throwing on a stale connection. Those start the single retry further down.
        Try

            ' The isolation level comes from moIsolationLevel. The Using block disposes the
            ' transaction on every exit path, including the Return -3 path.
            Using transaction As OleDbTransaction = cn.BeginTransaction(moIsolationLevel)

                Try

                    ' Execute the query
                    If Not (parameters Is Nothing) Then
                        ' The caller's OleDbParameter objects are attached directly. An
                        ' OleDbParameter can belong to only one parameter collection at a time,
                        ' which is why every exit path below empties cmd.Parameters again.
                        cmd.Parameters.AddRange(parameters)
                    End If

                    ' Assign transaction object for a pending local transaction
                    cmd.Transaction = transaction

                    ' Added client side error handling for transactions
                    DebugProc(cmd)

                    ' On success nRes holds whatever OleDbCommand.ExecuteNonQuery reports, and
                    ' that value becomes the method's result.
                    nRes = cmd.ExecuteNonQuery()

                    ' Commit happens only after the procedure returns without error; bOK marks
                    ' that success.
                    transaction.Commit()
                    bOK = True

                Catch exp2 As Exception ' handle any errors on Commit
                    ' The first attempt records the failure only through SetKHError. LogError is
                    ' called only if the retry path fails.
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(exp2.HResult) & vbCrLf & exp2.Message)


                    Try
                        ' attempt to roll transaction back
                        transaction.Rollback()
                    Catch
                    End Try

                    Try
                        ' Release the command
                        ' BugID #268
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            ' Detaches the caller's parameters so the same array can be added to
                            ' another command later without throwing.
                            Do While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch
                    End Try
                    ' The Finally block below still runs after this Return, so the command is
                    ' disposed and, when requested, the connection is closed.
                    Return -3
                Finally
                    Try
                        ' Release the command
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            Do While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch
                    End Try
                    Try
                        ' The command and connection are disposed here after both a successful
                        ' commit and a failure.
                        If Not cmd Is Nothing Then
                            cmd.Dispose()
                        End If
                    Catch
                    End Try
                    cmd = Nothing
                    ' With bKeepConnectionOpen False, the connection is closed and disposed after
                    ' each attempt. The default True leaves it open for reuse.
                    If Not bKeepConnectionOpen Then
                        Try
                            If cn.State = ConnectionState.Open Then
                                cn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If Not cn Is Nothing Then
                                cn.Dispose()
                            End If
                        Catch
                        End Try
                        cn = Nothing
                    End If
                End Try '(Ending Try of transacation Commmit 

            End Using 'Transacation

        Catch ex As Exception 'Execution failed; try to reconnect and try one more time !!
            ' Retry path. The pooled connection is released, a new one is fetched, and the command
            ' is rebuilt once before the transaction is retried.
            Try
                ' Release connection back to pool; we'll get a new one
                CloseConnection(False)
            Catch
            End Try
            bOK = False
            cn = EvlavelConnection()
            If cn Is Nothing Then
                Return -1
            End If

            ' BugID #268
            If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                ' The parameters may still sit in the old command's collection. They must be
                ' removed before they can be added to the new command below.
                Do While cmd.Parameters.Count > 0
                    cmd.Parameters.RemoveAt(0)
                Loop
            End If

            cmd = Nothing

            Try
                ' The same -2 result as the first attempt applies if the rebuilt command cannot be
                ' created.
                cmd = New OleDbCommand(procedureName, cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout
                bOK = True
            Catch ex2 As Exception
                cmd = Nothing
                Return -2
            End Try

            ' Re - open connection - fix for ADO slowness over ICA
            ReopenConnection(cn)


            bOK = False

            ' No outer handler wraps this second BeginTransaction, so an exception here propagates
            ' to the caller instead of producing a status code.
            Using transaction As OleDbTransaction = cn.BeginTransaction(moIsolationLevel)
                Try
                    ' Execute the query
                    If Not (parameters Is Nothing) Then
                        cmd.Parameters.AddRange(parameters)
                    End If

                    ' Assign transaction object for a pending local transaction
                    cmd.Transaction = transaction

                    ' Added client side error handling for transactions
                    DebugProc(cmd)

                    nRes = cmd.ExecuteNonQuery()

                    transaction.Commit()
                    bOK = True

                Catch exp2 As Exception ' handle any errors on Commit
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(exp2.HResult) & vbCrLf & exp2.Message)
                    Try
                        ' attempt to roll transaction back
                        transaction.Rollback()
                    Catch
                    End Try

                    Try
                        ' Unlike the first attempt, a failed retry is also written to the error
                        ' log. The same name guard prevents recursion into the logging procedure.
                        If procedureName <> "spInsertErrorLog" AndAlso procedureName <> "[dbo].[spInsertErrorLog]" Then LogError(exp2, procedureName + "(" + ListParameters(parameters) + ")") 'Log the error
                    Catch
                    End Try
                    Try
                        ' Release the command
                        ' BugID #268
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            Do While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch
                    End Try
                    ' As in the first attempt, the Finally block runs after this Return and frees
                    ' the command and, when requested, the connection.
                    Return -3
                Finally
                    Try
                        ' Release the command
                        If Not cmd Is Nothing AndAlso Not cmd.Parameters Is Nothing Then
                            Do While cmd.Parameters.Count > 0
                                cmd.Parameters.RemoveAt(0)
                            Loop
                        End If
                    Catch
                    End Try
                    Try
                        If Not cmd Is Nothing Then
                            cmd.Dispose()
                        End If
                    Catch
                    End Try
                    cmd = Nothing
                    If Not bKeepConnectionOpen Then
                        Try
                            If cn.State = ConnectionState.Open Then
                                cn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If Not cn Is Nothing Then
                                cn.Dispose()
                            End If
                        Catch
                        End Try
                        cn = Nothing
                    End If
                End Try '(End of transaction Rollback Try!!)
            End Using 'Transaction
        End Try 'ExecuteNonQuery

        ' Reached only after a successful commit on the first attempt or the retry. Every failure
        ' path returns earlier.
        Return nRes

    End Function

    ''' <summary>
    ''' Finds caller details for the log. It walks the current stack and takes the first frame whose
    ''' declaring type lies outside the executing assembly, giving sAssemblyName and sVersion. It
    ''' then reads GetCallingAssembly, falling back to GetExecutingAssembly. Every lookup swallows
    ''' its own exception, so missing details stay empty.
    ''' </summary>
    Private Function LogError(ByVal objEx As Exception, ByVal sMethod As String) As String

        Dim sAssemblyName As String = String.Empty
        Dim sVersion As String = String.Empty

        Dim oFrames() As StackFrame = Nothing
        Try
            oFrames = New StackTrace().GetFrames()
        Catch
        End Try
        If Not oFrames Is Nothing Then
            Dim oAsm As [Assembly] = Nothing
            Try
                oAsm = System.Reflection.Assembly.GetExecutingAssembly
            Catch
            End Try
            If Not oAsm Is Nothing Then
                ' Stops at the first frame from a different assembly. If every frame belongs to
                ' this assembly, both values stay empty.
                For Each objFrame As StackFrame In oFrames
                    Dim objMethod As MethodBase = Nothing
                    Try
                        objMethod = objFrame.GetMethod
                    Catch ex As Exception
                    End Try
                    If Not objMethod Is Nothing Then
                        Try
                            If Not objMethod.DeclaringType Is Nothing Then
                                If Not objMethod.DeclaringType.Assembly Is oAsm Then
                                    Dim oCaller As Assembly = objMethod.DeclaringType.Assembly
                                    sAssemblyName = oCaller.GetName().Name
                                    sVersion = oCaller.GetName().Version.ToString
                                    Exit For
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        End If

        Dim sCallingAssembly As String = String.Empty
        Try
            sCallingAssembly = Assembly.GetCallingAssembly().GetName().Name
        Catch ex As Exception
            Try
                sCallingAssembly = Assembly.GetExecutingAssembly().GetName().Name
            Catch
            End Try
        End Try
        Dim sCallingVersion As String = String.Empty
        Try
            sCallingVersion = Assembly.GetCallingAssembly().GetName().Version.ToString
        Catch ex As Exception
            Try
                sCallingVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString
            Catch
            End Try
        End Try

        ' Argument order matters. The GetCallingAssembly values fill the target's
        ' sAssembly/sVersion, and the stack-walk values fill its sCallingAssembly/sCallingVersion,
        ' which label the "Called From" and "Caller Version" lines.
        Return LogError(objEx, sMethod, sCallingAssembly, sCallingVersion, sAssemblyName, sVersion)

    End Function

    ''' <summary>
    ''' Public entry point without caller details. It passes empty strings, so the "Called From" and
    ''' "Caller Version" lines are left out of the logged text.
    ''' </summary>
    Public Function LogError(ByVal objEx As Exception, _
          ByVal sMethod As String, _
          ByVal sAssembly As String, ByVal sVersion As String) As String
        Return LogError(objEx, sMethod, sAssembly, sVersion, String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Builds the five parameters for "[dbo].[spInsertErrorLog]" and runs it through
    ''' ExecuteNonQuery. A negative result, or any exception while building the parameters, falls
    ''' back to WriteLocalErrorLogFile. The return value is "OK", a local file path, or "FAIL".
    ''' </summary>
    Private Function LogError(ByVal objEx As Exception, _
             ByVal sMethod As String, _
             ByVal sAssembly As String, ByVal sVersion As String, _
             ByVal sCallingAssembly As String, ByVal sCallingVersion As String) As String
        Dim objParams() As OleDbParameter = Nothing
        Try
            Dim sUserID As New OleDbParameter("@CurrentLogOn", OleDbType.VarChar, 100)
            ' An empty handler code is logged under "ADM" in the database. The local-file fallback
            ' still receives the raw, possibly empty, code.
            If String.IsNullOrEmpty(Me.CurrentHandlerCode) Then
                sUserID.Value = "ADM"
            Else
                sUserID.Value = Me.CurrentHandlerCode
            End If

            Dim sExceptionMessage As New OleDbParameter("@ExceptionMessage", OleDbType.VarChar, -1)
            Dim sExceptionMessageValue As String = String.Empty
            Try
                sExceptionMessageValue = ConvertHResultToHexString(objEx.HResult) & " - " & objEx.Message
            Catch
                sExceptionMessageValue = String.Empty
            End Try
            sExceptionMessage.Value = sExceptionMessageValue

            Dim sSource As New OleDbParameter("@Source", OleDbType.VarChar, -1)
            Dim sSourceValue As String = String.Empty
            Try
                If Not objEx Is Nothing AndAlso Not String.IsNullOrEmpty(objEx.Source) Then
                    sSourceValue = objEx.Source
                End If
            Catch ex As Exception

            End Try
            sSource.Value = sSourceValue

            Dim sMethodName As New OleDbParameter("@MethodName", OleDbType.VarChar, -1)
            Dim sMethodNameValue As String = String.Empty
            Try
                If Not objEx Is Nothing Then
                    If Not objEx.TargetSite Is Nothing Then
                        If Not String.IsNullOrEmpty(objEx.TargetSite.Name) Then
                            sMethodNameValue = objEx.TargetSite.ToString()
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            sMethodName.Value = sMethodNameValue

            ' Pieces are joined with CRLF only between non-empty parts. For example, sMethod
            ' "spX(@a=1)" and sAssembly "Lib" with nothing else give "Procedure: spX(@a=1)" CRLF
            ' "Assembly: Lib", followed by the exception's own stack trace when present.
            Dim sStackTrace As New OleDbParameter("@StackTrace", OleDbType.VarChar, -1)
            Dim sStackTraceValue As String = String.Empty
            If Not String.IsNullOrEmpty(sMethod) Then
                sStackTraceValue &= "Procedure: " & sMethod
            End If
            If Not String.IsNullOrEmpty(sCallingAssembly) Then
                If Not String.IsNullOrEmpty(sStackTraceValue) Then
                    sStackTraceValue &= vbCrLf
                End If
                sStackTraceValue &= "Called From: " & sCallingAssembly
            End If
            If Not String.IsNullOrEmpty(sCallingVersion) Then
                If Not String.IsNullOrEmpty(sStackTraceValue) Then
                    sStackTraceValue &= vbCrLf
                End If
                sStackTraceValue &= "Caller Version: " & sCallingVersion
            End If
            If Not String.IsNullOrEmpty(sAssembly) Then
                If Not String.IsNullOrEmpty(sStackTraceValue) Then
                    sStackTraceValue &= vbCrLf
                End If
                sStackTraceValue &= "Assembly: " & sAssembly
            End If
            If Not String.IsNullOrEmpty(sVersion) Then
                If Not String.IsNullOrEmpty(sStackTraceValue) Then
                    sStackTraceValue &= vbCrLf
                End If
                sStackTraceValue &= "Assembly Version: " & sVersion
            End If
            ' objEx is read here without the Nothing check used above. An exception at this point
            ' is caught by the outer Catch and goes to the local file.
            If Not String.IsNullOrEmpty(objEx.StackTrace) Then
                If Not String.IsNullOrEmpty(sStackTraceValue) Then
                    sStackTraceValue &= vbCrLf
                End If
                sStackTraceValue &= objEx.StackTrace
            End If
            sStackTrace.Value = sStackTraceValue

            objParams = {sUserID, sExceptionMessage, sSource, sMethodName, sStackTrace}


            ' The third argument True keeps the shared connection open after logging.
            If ExecuteNonQuery("[dbo].[spInsertErrorLog]", objParams, True) < 0 Then
                Return WriteLocalErrorLogFile(objEx, Me.CurrentHandlerCode)
            End If

            Return "OK"

        Catch

            Return WriteLocalErrorLogFile(objEx, Me.CurrentHandlerCode)

        End Try
    End Function

    ''' <summary>
    ''' Appends to %AppData%\Evlavel\Errors\LOGHandler&lt;code&gt;.txt, falling back to the temp
    ''' folder. For example, handler "ABC" gives LOGHandlerABC.txt and an empty code gives
    ''' LOGHandler.txt. Returns the file path or "FAIL".
    ''' </summary>
    Private Shared Function WriteLocalErrorLogFile(ByVal objEx As Exception, ByVal sCurrentHandlerCode As String) As String
        Dim sFolderPath As String
        Dim sErrorFile As String

        Try
            sFolderPath = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
            If Right(sFolderPath, 1) <> "\" Then
                sFolderPath &= "\"
            End If
            sFolderPath &= "Evlavel"
            If Not Directory.Exists(sFolderPath) Then
                Directory.CreateDirectory(sFolderPath)
            End If
            sFolderPath &= "\Errors"
            If Not Directory.Exists(sFolderPath) Then
                Directory.CreateDirectory(sFolderPath)
            End If
            sFolderPath &= "\"

        Catch ex As Exception
            sFolderPath = ""
        End Try

        ' The temp folder is used only when the AppData folders cannot be built or created. If
        ' that also fails, the user sees a message box and the method returns "FAIL" without
        ' writing anything.
        If sFolderPath = "" Then
            Try
                sFolderPath = Path.GetTempPath()
                If Right(sFolderPath, 1) <> "\" Then
                    sFolderPath &= "\"
                End If
                sFolderPath &= "Evlavel"
                If Not Directory.Exists(sFolderPath) Then
                    Directory.CreateDirectory(sFolderPath)
                End If
                sFolderPath &= "\Errors"
                If Not Directory.Exists(sFolderPath) Then
                    Directory.CreateDirectory(sFolderPath)
                End If
                sFolderPath &= "\"
            Catch ex As Exception
                sFolderPath = ""
                Dim sErrMsg As String = ConvertHResultToHexString(objEx.HResult) & " - " & objEx.Message
                MsgBox("Unable to log error" & vbCrLf & vbCrLf & sErrMsg)
                Return "FAIL"
            End Try
        End If

        ' The handler code is appended to the file name as given.
        sErrorFile = sFolderPath & "LOGHandler" & sCurrentHandlerCode & ".txt"

        Try
            ' The empty file is created first and closed, so the appending StreamWriter below
            ' always opens an existing file.
            If Not File.Exists(sErrorFile) Then
                File.Create(sErrorFile).Close()
            End If

            ' Each entry starts with two blank lines and then writes its time, user, message,
            ' source, target site and stack trace sections in a fixed order. Any exception while
            ' writing, including from an objEx member that is Nothing, ends in "FAIL", and lines
            ' already written stay in the file.
            Using errorWriter As StreamWriter = New StreamWriter(sErrorFile, True)
                errorWriter.WriteLine("")
                errorWriter.WriteLine("")
                errorWriter.WriteLine("This is the current Error Logged Time : ")
                errorWriter.WriteLine("---------------------------------------------")
                errorWriter.WriteLine(Date.Now)
                errorWriter.WriteLine()
                errorWriter.WriteLine()
                errorWriter.WriteLine("This is the current Logged UserID : ")
                errorWriter.WriteLine("-------------------------------------------")
                errorWriter.WriteLine(sCurrentHandlerCode)
                errorWriter.WriteLine()
                errorWriter.WriteLine()
                errorWriter.WriteLine("This is the current Error Message : ")
                errorWriter.WriteLine("--------------------------------------------")
                errorWriter.Write(objEx.Message.ToString())
                errorWriter.WriteLine()
                errorWriter.WriteLine()
                errorWriter.WriteLine("This is the current Source Error Log : ")
                errorWriter.WriteLine("-------------------------------------------")
                errorWriter.WriteLine(objEx.Source.ToString())
                errorWriter.WriteLine()
                errorWriter.WriteLine()
                errorWriter.WriteLine("This is the current TargetSite Error Log : ")
                errorWriter.WriteLine("-----------------------------------------------")
                errorWriter.WriteLine(objEx.TargetSite.ToString())
                errorWriter.WriteLine()
                errorWriter.WriteLine()
                errorWriter.WriteLine("This is the current StackTrace Error Log : ")
                errorWriter.WriteLine("-----------------------------------------------")
                errorWriter.Write(objEx.StackTrace.ToString())
            End Using


        Catch
            Return "FAIL"
        End Try
        Return sErrorFile

    End Function

    ''' <summary>
    ''' Reads one value from the console INI file at msEvlavelConsole and returns "" when no file is
    ''' set. Values are not cached, so each call reads the file again.
    ''' </summary>
    Public Function GetConsoleValue(ByVal sSection As String, ByVal sValue As String) As String

        Dim sContent As String
        Dim nChars As Integer

        'Look up value in Console file
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            Return "" 'clear
        ElseIf msEvlavelConsole = "" Then
            Return "" 'clear
        End If

        ' A 256-character buffer is filled by GetPrivateProfileString, which returns the number of
        ' characters copied. Left$ then cuts off the padding: a stored "abc" returns 3 and yields
        ' "abc", and a missing key copies the empty default and yields "". Longer values are cut
        ' to fit the buffer.
        sContent = Space(256)
        nChars = 256
        Dim sDefault As String = ""
        nChars = GetPrivateProfileString(sSection, sValue, sDefault, sContent, nChars, msEvlavelConsole)
        sContent = Left$(sContent, nChars)
        If String.IsNullOrEmpty(sContent) Then
            sContent = ""
        End If

        Return sContent

    End Function

    ''' <summary>
    ''' Writes one key to the console INI file and returns the Win32 result as a Boolean. The file
    ''' is created empty first if it does not exist yet.
    ''' </summary>
    Public Function SetConsoleValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean

        'Look up value in Console file
        If String.IsNullOrEmpty(msEvlavelConsole) Then
            Return False
        ElseIf msEvlavelConsole = "" Then
            Return False
        End If

        If Not File.Exists(msEvlavelConsole) Then
            File.WriteAllText(msEvlavelConsole, "")
        End If

        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelConsole)

    End Function

    ''' <summary>
    ''' Cached read from sam.ini. The cache key is the trimmed section and key joined by "_", so
    ''' ("database", "DBType") becomes "database_DBType". The file lookup itself uses the untrimmed
    ''' names.
    ''' </summary>
    Public Function GetSAMValue(ByVal sSection As String, ByVal sValue As String) As String

        'Look up value in SAM file
        If moSamValues Is Nothing Then
            moSamValues = New Dictionary(Of String, String)
        End If

        If String.IsNullOrEmpty(sSection) Then
            sSection = String.Empty
        End If
        If String.IsNullOrEmpty(sValue) Then
            sValue = String.Empty
        End If
        Dim sKey As String = sSection.Trim() & "_" & sValue.Trim()

        If moSamValues.ContainsKey(sKey) Then
            Return moSamValues(sKey) 'pull value from memory
        Else
            'load from ini
            Try
                ' The INI path is resolved lazily: exe path plus "sam.ini", kept only if the file
                ' exists. A missing file leaves the path empty, so each later call tries the
                ' lookup again.
                If String.IsNullOrEmpty(msEvlavelSAMIni) Then
                    If String.IsNullOrEmpty(msExePath) Then
                        'not assigned at startup; look it up again
                        msExePath = EvlavelExePath()
                    End If
                    msEvlavelSAMIni = Path.Combine(msExePath, "sam.ini")
                    If Not File.Exists(msEvlavelSAMIni) Then
                        msEvlavelSAMIni = ""
                    End If
                End If
            Catch
            End Try
            ' Nothing is cached when no INI file is found, so a file added later is still picked
            ' up.
            If String.IsNullOrEmpty(msEvlavelSAMIni) Then
                Return "" 'clear
            ElseIf msEvlavelSAMIni = "" Then
                Return "" 'clear
            End If

            Dim sContent As String = Space(256)
            Dim nChars As Integer = 256
            Dim sDefault As String = ""
            nChars = GetPrivateProfileString(sSection, sValue, sDefault, sContent, nChars, msEvlavelSAMIni)
            sContent = Left$(sContent, nChars)
            If String.IsNullOrEmpty(sContent) Then
                sContent = ""
            End If

            ' Empty results are cached too, so a missing key is read from disk only once per
            ' instance.
            moSamValues.Add(sKey, sContent)

            ' Runs only on the first uncached read of this key. A database type other than the
            ' compared value clears the shared tenant API URL and token, which makes
            ' ExecuteNonQuery skip its HTTP branch from then on. mnUseAPI is set to 2.
            If sKey = "database_DBType" AndAlso sContent <> "AzureSQL" Then
                KHData.mnUseAPI = 2
                KHData.msTenantAPI = String.Empty
                KHData.msTenantAccessToken = String.Empty
            End If
            Return sContent
        End If

    End Function

    ''' <summary>
    ''' Unlike GetSAMValue, this method does not resolve the INI path. It returns False until the
    ''' path has been set, for example by an earlier GetSAMValue call.
    ''' </summary>
    Public Function SetSAMValue(ByVal sSection As String, ByVal sValue As String, ByVal sContent As String) As Boolean

        'Look up value in SAM file
        If String.IsNullOrEmpty(msEvlavelSAMIni) Then
            Return False
        ElseIf msEvlavelSAMIni = "" Then
            Return False
        End If

        If Not File.Exists(msEvlavelSAMIni) Then
            File.WriteAllText(msEvlavelSAMIni, "")
        End If

        If moSamValues Is Nothing Then
            moSamValues = New Dictionary(Of String, String)
        End If

        If String.IsNullOrEmpty(sSection) Then
            sSection = String.Empty
        End If
        If String.IsNullOrEmpty(sValue) Then
            sValue = String.Empty
        End If
        Dim sKey As String = sSection.Trim() & "_" & sValue.Trim()

        ' The cache is updated before the file write, so later GetSAMValue calls return sContent
        ' even if WritePrivateProfileString fails. Writing database_DBType here does not re-run
        ' the API switch done in GetSAMValue.
        If moSamValues.ContainsKey(sKey) Then
            moSamValues(sKey) = sContent
        Else
            moSamValues.Add(sKey, sContent)
        End If

        Return WritePrivateProfileString(sSection, sValue, sContent, msEvlavelSAMIni)

    End Function
End Class
