' Runs a SQL statement or a stored procedure for KHData, either by posting it as JSON to a tenant
' REST endpoint or by executing it locally over OLE DB inside a transaction. When msTenantAPI is
' set, each method first builds a ProcedureCall, sends it with the bearer token held in
' msTenantAccessToken and turns the parsed reply into an integer. Control drops to the local path
' only if that block throws outside its own handlers. The local path gets a connection from
' EvlavelConnection, builds an OleDbCommand, opens a transaction at moIsolationLevel, executes and
' commits. If the transaction cannot be started, it calls CloseConnection, fetches a connection
' again and tries once more. Results are integer codes: 0 or a row count for success, and -1, -2
' and -3 for failures at different stages.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports KHOJWrap

Partial Public Class KHData
    Implements IDisposable

#Region "  Declarations and Setup  "

#End Region

    ''' <summary>
    ''' Runs sStatement as a non-query and returns a code. On the REST path the code is the
    ''' procedure's returned value, or -1. On the local path it is 0 after a commit, -1 when
    ''' EvlavelConnection gives no connection, -2 when the command cannot be built, and -3 when
    ''' execution fails and the transaction is rolled back. bKeepConnectionOpen only matters on the
    ''' local path: when False, a committed run closes and disposes the connection. The command
    ''' timeout comes from mnCommandTimeout.
    ''' </summary>
    Public Function ExecuteStatement(ByVal sStatement As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer
        'added a try catch when creating the context
        Dim oCmd As OleDb.OleDbCommand

        'REST API Server side updates
        'Catch if this is being called due to missing connection string
        If Not String.IsNullOrEmpty(msTenantAPI) Then
            ' An exception raised here outside the inner handlers is swallowed by the matching
            ' Catch at the end of this block, and execution continues on the local OLE DB path
            ' below.
            Try
                Dim sUri = msTenantAPI
                ' Ensures exactly one slash between the base address and the route: a base of
                ' "svc" becomes "svc/api/Procedure/ProcedureCall", and "svc/" gains no second
                ' slash. msTenantAPI is non-empty here, so Substring(Length - 1) has a character
                ' to read.
                If sUri.Substring(sUri.Length - 1) <> "/" Then sUri += "/"
                sUri += "api/Procedure/ProcedureCall"
                ' The statement is sent as data in a single parameter named @Statement, carrying
                ' the full statement text.
                Dim oParam1 = New OleDb.OleDbParameter("@Statement", OleDb.OleDbType.VarWChar, -1)
                oParam1.Value = sStatement
                Dim parameters = New OleDb.OleDbParameter() {oParam1}
                ' ParameterHelper serialises the parameter array to a string, which is then
                ' embedded inside the ProcedureCall JSON. The same array is handed to
                ' UpdateParameterList once a result comes back.
                Dim sSerializedParameters As String = ParameterHelper.SerializeParameters(parameters)
                ' The procedure name is fixed, so the remote side always receives the statement as
                ' a parameter value rather than as the procedure to call. RunInTransaction asks
                ' for transactional execution, matching the local path's explicit transaction.
                Dim sProcedureCall = JsonConvert.SerializeObject(New ProcedureCall() With {.Procedure = "[dbo].[KAAS_Execute]", .Parameters = sSerializedParameters, .RunInTransaction = True})
                Dim results = String.Empty
                Dim postreq As HttpWebRequest = Nothing
                Dim postreqstream As Stream = Nothing
                Try
                    ' The body is UTF-8 encoded before ContentLength is set, so the header counts
                    ' bytes rather than characters. A statement containing non-ASCII text produces
                    ' more bytes than characters.
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(sProcedureCall)
                    ' TryCast yields Nothing for a non-HTTP address. The property access on the
                    ' next line would then throw and land in the Catch below, which returns -1.
                    postreq = TryCast(WebRequest.Create(New Uri(sUri)), HttpWebRequest)
                    postreq.Method = "POST"
                    postreq.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    postreq.ContentType = "application/json"
                    postreq.ContentLength = bytes.Length
                    postreqstream = postreq.GetRequestStream()
                    postreqstream.Write(bytes, 0, bytes.Length)
                    ' The request stream is closed before GetResponse so the body is complete. The
                    ' variable is then cleared so the Finally does not close it again, and it is
                    ' reused for the response stream.
                    postreqstream.Close()
                    postreqstream.Dispose()
                    postreqstream = Nothing
                    ' A non-success HTTP status makes GetResponse throw a WebException, which the
                    ' Catch below turns into -1. On success the reader collects the whole reply
                    ' body as text.
                    Using objresponse As System.Net.WebResponse = postreq.GetResponse()
                        postreqstream = objresponse.GetResponseStream()
                        Using objreader = New StreamReader(postreqstream)
                            results = objreader.ReadToEnd()
                        End Using
                        objresponse.Close()
                    End Using
                Catch ex1 As Exception
                    Try
                        ' Logging has its own Try so that a failure while logging cannot replace
                        ' the original exception or prevent the error code from being set.
                        LogError(ex1, sStatement)
                    Catch
                    End Try
                    ' The recorded error text is the full exception dump followed by its message
                    ' again. The Return below still runs the Finally first, so the streams are
                    ' released before -1 reaches the caller.
                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
                    Return -1
                Finally
                    'Close and Dispose of Stream
                    If postreqstream IsNot Nothing Then
                        ' Reached with an open stream when an exception hits between
                        ' GetRequestStream and the explicit close, or with the response stream the
                        ' reader has already closed. Close and Dispose each have their own Try, so
                        ' a repeated close cannot throw out of the Finally.
                        Try
                            postreqstream.Close()
                        Catch
                        End Try
                        Try
                            postreqstream.Dispose()
                        Catch
                        End Try
                        postreqstream = Nothing
                    End If

                    'Close and Dispose of Web Connection
                    If postreq IsNot Nothing Then
                        postreq = Nothing 'Dispose isn't available on the HttpWebRequest object. Simply set the value to Nothing to release it from memory
                    End If
                End Try
                Try 'try to get return value from the stored procedure call
                    ' ReturnedData parses the reply body. If it throws, or the reply carries no
                    ' result, the method returns -1 below and never tries the OLE DB path.
                    Dim execResult As ProcedureReturn2 = ParameterHelper.ReturnedData(results)
                    If execResult.result IsNot Nothing Then

                        execResult.result.UpdateParameterList(parameters)
                        ' Before this value is read, UpdateParameterList receives the local
                        ' @Statement parameter array. The procedure's ReturnValue is then passed
                        ' straight through as the method's result, so a server value of 0 is
                        ' returned as 0.
                        Return execResult.result.ReturnValue 'store value in result
                    End If
                Catch
                End Try
                ' Reached when the parsed result is Nothing or parsing threw.
                Return -1
            Catch
            End Try
        End If

        ' Local path: a Nothing connection returns -1 without recording an error in this method.
        Dim cnn As OleDb.OleDbConnection = EvlavelConnection()
        If cnn Is Nothing Then
            Return -1
        End If

        oCmd = Nothing
        Try
            ' Command creation is guarded on its own so that a construction failure reports -2,
            ' distinct from the -3 used for execution failures.
            oCmd = New OleDb.OleDbCommand(sStatement, cnn)
            'set timeout
            oCmd.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            oCmd = Nothing
            Return -2
        End Try

        ' ReopenConnection runs before BeginTransaction, because beginning an OLE DB transaction
        ' needs an open connection. If BeginTransaction still throws, control goes to the outer
        ' Catch and its single retry.
        ReopenConnection(cnn)
        ' Set only after Commit succeeds, so the Finally below disposes the command and connection
        ' on the success path only.
        Dim bCleanupCommand As Boolean = False

        Try 'try to execute the statement.
            'added the transaction with isolation from header of file because the create and
            'execute context produced a deadlock....
            Using oTrans As OleDb.OleDbTransaction = cnn.BeginTransaction(moIsolationLevel)
                Try
                    ' The command must be enlisted explicitly. OLE DB refuses to execute a command
                    ' on a connection with a pending local transaction unless the command's
                    ' Transaction is set.
                    oCmd.Transaction = oTrans
                    DebugProc(oCmd)
                    ' The affected-row count is discarded; success is reported as 0 at the end of
                    ' the method.
                    oCmd.ExecuteNonQuery()
                    oTrans.Commit()
                    bCleanupCommand = True
                Catch ex2 As Exception
                    ' The error text starts with the HResult as formatted by
                    ' ConvertHResultToHexString, then the message. Unlike the retry path, this
                    ' first failure is not passed to LogError.
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex2.HResult) & vbNewLine & ex2.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                    ' Both locals are cleared before the Finally runs, so the Finally's dispose
                    ' and close steps find Nothing on this path. -3 is returned once the Finally
                    ' and the Using have completed.
                    oCmd = Nothing
                    cnn = Nothing
                    Return -3
                Finally
                    Try
                        If bCleanupCommand Then
                            oCmd.Dispose()
                        End If
                    Catch
                    End Try
                    oCmd = Nothing

                    ' With bKeepConnectionOpen False, a committed run closes the connection if it
                    ' is open and then disposes it. With True, the default, the connection stays
                    ' open for later calls.
                    If Not bKeepConnectionOpen Then
                        Try
                            If cnn.State = ConnectionState.Open Then
                                cnn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If bCleanupCommand Then
                                cnn.Dispose()
                            End If
                        Catch
                        End Try
                        cnn = Nothing
                    End If
                End Try
            End Using
        Catch
            'Attempt one more time.
            Try
                ' The outer Catch is reached when BeginTransaction or the Using's disposal throws,
                ' not when the statement fails, since that case already returned -3.
                ' CloseConnection is called before asking EvlavelConnection for a connection
                ' again.
                CloseConnection()
            Catch
            End Try

            ' The retry does not call ReopenConnection before BeginTransaction, and an exception
            ' from BeginTransaction here is not caught within this method, so it propagates to the
            ' caller.
            cnn = EvlavelConnection()
            If cnn Is Nothing Then
                Return -1
            End If

            oCmd = Nothing
            Try
                oCmd = New OleDb.OleDbCommand(sStatement, cnn)
                oCmd.CommandTimeout = mnCommandTimeout
            Catch ex3 As Exception
                oCmd = Nothing
                Return -2
            End Try
            ' Plays the same role as bCleanupCommand: it is set only after Commit and gates
            ' disposal in the Finally.
            Dim bDisposeCommand As Boolean = False

            Using oTrans As OleDb.OleDbTransaction = cnn.BeginTransaction(moIsolationLevel)
                Try
                    oCmd.Transaction = oTrans
                    DebugProc(oCmd)
                    oCmd.ExecuteNonQuery()
                    oTrans.Commit()
                    bDisposeCommand = True
                Catch ex4 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex4.HResult) & vbNewLine & ex4.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                    Try
                        ' The retry's failure is logged with the statement text after the rollback
                        ' attempt, so the log records the second failure only.
                        LogError(ex4, sStatement)
                    Catch
                    End Try
                    oCmd = Nothing
                    cnn = Nothing
                    ' -3 from here means both attempts were made and the second one failed during
                    ' execution.
                    Return -3
                Finally
                    Try
                        If bDisposeCommand Then
                            oCmd.Dispose()
                        End If
                    Catch
                    End Try
                    oCmd = Nothing

                    If Not bKeepConnectionOpen Then
                        Try
                            If cnn.State = ConnectionState.Open Then
                                cnn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If bDisposeCommand Then
                                cnn.Dispose()
                            End If
                        Catch
                        End Try
                        cnn = Nothing
                    End If
                End Try
            End Using
        End Try

        ' Reached after either attempt commits. A REST call returns earlier and never reaches this
        ' point.
        Return 0

    End Function

    ''' <summary>
    ''' Same flow as the public overload, with two differences. nTimeOut replaces mnCommandTimeout
    ''' as the OLE DB command timeout; it has no effect on the REST call. On the REST path, a
    ''' transport failure does not return at once: the error is logged and recorded, and the parse
    ''' step below decides the return value.
    ''' </summary>
    Private Function ExecuteStatement(ByVal sStatement As String, ByVal nTimeOut As Integer, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer 'added nTimeOut to set the command timeout
        'added a try catch when creating the context
        Dim oCmd As OleDb.OleDbCommand

        'REST API Server side updates
        'Catch if this is being called due to missing connection string
        If Not String.IsNullOrEmpty(msTenantAPI) Then
            ' As in the public overload, an exception escaping the inner handlers here is
            ' swallowed, and the method continues on the local OLE DB path.
            Try
                Dim sUri = msTenantAPI
                If sUri.Substring(sUri.Length - 1) <> "/" Then sUri += "/"
                sUri += "api/Procedure/ProcedureCall"
                Dim oParam1 = New OleDb.OleDbParameter("@Statement", OleDb.OleDbType.VarWChar, -1)
                oParam1.Value = sStatement
                Dim parameters = New OleDb.OleDbParameter() {oParam1}
                Dim sSerializedParameters As String = ParameterHelper.SerializeParameters(parameters)
                ' Same request body as the public overload: the fixed procedure, with the
                ' statement as its @Statement parameter, run in a transaction.
                Dim sProcedureCall = JsonConvert.SerializeObject(New ProcedureCall() With {.Procedure = "[dbo].[KAAS_Execute]", .Parameters = sSerializedParameters, .RunInTransaction = True})
                Dim results = String.Empty
                Dim postreq As HttpWebRequest = Nothing
                Dim postreqstream As Stream = Nothing
                Try
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(sProcedureCall)
                    postreq = TryCast(WebRequest.Create(New Uri(sUri)), HttpWebRequest)
                    postreq.Method = "POST"
                    postreq.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    postreq.ContentType = "application/json"
                    postreq.ContentLength = bytes.Length
                    postreqstream = postreq.GetRequestStream()
                    postreqstream.Write(bytes, 0, bytes.Length)
                    postreqstream.Close()
                    postreqstream.Dispose()
                    postreqstream = Nothing
                    Using objresponse As System.Net.WebResponse = postreq.GetResponse()
                        postreqstream = objresponse.GetResponseStream()
                        Using objreader = New StreamReader(postreqstream)
                            results = objreader.ReadToEnd()
                        End Using
                        objresponse.Close()
                    End Using
                Catch ex1 As Exception
                    Try
                        LogError(ex1, sStatement)
                    Catch
                    End Try
                    ' No Return follows, so after the Finally the method goes on to parse results
                    ' with its initial value and normally ends at the Return -1 below.
                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
                Finally
                    'Close and Dispose of Stream
                    If postreqstream IsNot Nothing Then
                        Try
                            postreqstream.Close()
                        Catch
                        End Try
                        Try
                            postreqstream.Dispose()
                        Catch
                        End Try
                        postreqstream = Nothing
                    End If

                    'Close and Dispose of Web Connection
                    If postreq IsNot Nothing Then
                        postreq = Nothing 'Dispose isn't available on the HttpWebRequest object. Simply set the value to Nothing to release it from memory
                    End If
                End Try
                Try 'try to get return value from the stored procedure call
                    ' Also reached after a failed POST. Any exception ReturnedData raises is
                    ' swallowed, leaving -1 as the outcome.
                    Dim execResult As ProcedureReturn2 = ParameterHelper.ReturnedData(results)
                    If execResult.result IsNot Nothing Then

                        execResult.result.UpdateParameterList(parameters)
                        Return execResult.result.ReturnValue 'store value in result
                    End If
                Catch
                End Try
                ' -1 covers a failed POST, an unparsable reply and a reply without a result.
                Return -1
            Catch
            End Try
        End If

        ' From here the local path matches the public overload step for step, apart from the
        ' timeout source.
        Dim cnn As OleDb.OleDbConnection = EvlavelConnection()
        If cnn Is Nothing Then
            Return -1
        End If

        oCmd = Nothing
        Try
            oCmd = New OleDb.OleDbCommand(sStatement, cnn)
            ' The caller's timeout is used here and again on the retry; mnCommandTimeout is not
            ' consulted anywhere in this overload.
            oCmd.CommandTimeout = nTimeOut
        Catch ex As Exception
            oCmd = Nothing
            Return -2
        End Try

        ' The connection is reopened before the transaction begins, as BeginTransaction requires
        ' an open connection.
        ReopenConnection(cnn)
        Dim bCleanupCommand As Boolean = False

        Try 'try to execute the statement.
            'added the transaction with isolation from header of file because the create and
            'execute context produced a deadlock....
            Using oTrans As OleDb.OleDbTransaction = cnn.BeginTransaction(moIsolationLevel)
                Try
                    oCmd.Transaction = oTrans
                    DebugProc(oCmd)
                    oCmd.ExecuteNonQuery()
                    oTrans.Commit()
                    ' Set only after a successful commit, so disposal in the Finally happens on
                    ' the success path alone.
                    bCleanupCommand = True
                Catch ex2 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex2.HResult) & vbNewLine & ex2.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                    oCmd = Nothing
                    cnn = Nothing
                    Return -3
                Finally
                    Try
                        If bCleanupCommand Then
                            oCmd.Dispose()
                        End If
                    Catch
                    End Try
                    oCmd = Nothing

                    ' Only a committed run reaches Close and Dispose here, because the failure
                    ' path clears cnn before the Finally runs.
                    If Not bKeepConnectionOpen Then
                        Try
                            If cnn.State = ConnectionState.Open Then
                                cnn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If bCleanupCommand Then
                                cnn.Dispose()
                            End If
                        Catch
                        End Try
                        cnn = Nothing
                    End If
                End Try
            End Using
        Catch
            'Attempt one more time.
            Try
                ' The retry starts after BeginTransaction or the Using's disposal threw.
                ' CloseConnection's own failures are ignored.
                CloseConnection()
            Catch
            End Try

            ' A Nothing connection on the retry also yields -1.
            cnn = EvlavelConnection()
            If cnn Is Nothing Then
                Return -1
            End If

            oCmd = Nothing
            Try
                oCmd = New OleDb.OleDbCommand(sStatement, cnn)
                ' The retry command gets the same caller-supplied timeout as the first attempt.
                oCmd.CommandTimeout = nTimeOut
            Catch ex3 As Exception
                oCmd = Nothing
                Return -2
            End Try
            Dim bDisposeCommand As Boolean = False

            Using oTrans As OleDb.OleDbTransaction = cnn.BeginTransaction(moIsolationLevel)
                Try
                    oCmd.Transaction = oTrans
                    DebugProc(oCmd)
                    oCmd.ExecuteNonQuery()
                    oTrans.Commit()
                    ' Marks the retry as committed, allowing the Finally to dispose the command
                    ' and, when requested, the connection.
                    bDisposeCommand = True
                Catch ex4 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex4.HResult) & vbNewLine & ex4.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                    Try
                        ' As in the public overload, only the retry's execution failure is logged.
                        LogError(ex4, sStatement)
                    Catch
                    End Try
                    oCmd = Nothing
                    cnn = Nothing
                    ' -3 after two attempts, the second of which failed during execution.
                    Return -3
                Finally
                    Try
                        If bDisposeCommand Then
                            oCmd.Dispose()
                        End If
                    Catch
                    End Try
                    oCmd = Nothing

                    If Not bKeepConnectionOpen Then
                        Try
                            If cnn.State = ConnectionState.Open Then
                                cnn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If bDisposeCommand Then
                                cnn.Dispose()
                            End If
                        Catch
                        End Try
                        cnn = Nothing
                    End If
                End Try
            End Using
        End Try

        ' 0 after a commit on either attempt; the row count from ExecuteNonQuery is not returned
        ' by this overload.
        Return 0

    End Function

    ''' <summary>
    ''' Runs the stored procedure named procedureName without parameters and returns what it
    ''' reports. On the REST path that is the procedure's ReturnValue, or -1. On the local path it
    ''' is the row count from ExecuteNonQuery, with -1, -2 and -3 meaning the same as in
    ''' ExecuteStatement. A REST transport failure here does not call SetKHError, and local success
    ''' returns the count rather than 0.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

        'REST API Server side updates
        If Not String.IsNullOrEmpty(msTenantAPI) Then
            Try
                Dim sUri = msTenantAPI
                If sUri.Substring(sUri.Length - 1) <> "/" Then sUri += "/"
                sUri += "api/Procedure/ProcedureCall"
                ' The procedure name goes directly into Procedure and no Parameters are set, so
                ' the server is asked to run it without arguments.
                Dim sProcedureCall = JsonConvert.SerializeObject(New ProcedureCall() With {.Procedure = procedureName, .RunInTransaction = True})
                Dim results = String.Empty
                Dim postreq As HttpWebRequest = Nothing
                Dim postreqstream As Stream = Nothing
                Try
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(sProcedureCall)
                    postreq = TryCast(WebRequest.Create(New Uri(sUri)), HttpWebRequest)
                    postreq.Method = "POST"
                    postreq.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    postreq.ContentType = "application/json"
                    postreq.ContentLength = bytes.Length
                    postreqstream = postreq.GetRequestStream()
                    postreqstream.Write(bytes, 0, bytes.Length)
                    postreqstream.Close()
                    postreqstream.Dispose()
                    postreqstream = Nothing
                    Using objresponse As System.Net.WebResponse = postreq.GetResponse()
                        postreqstream = objresponse.GetResponseStream()
                        Using objreader = New StreamReader(postreqstream)
                            results = objreader.ReadToEnd()
                        End Using
                        objresponse.Close()
                    End Using
                Catch ex1 As Exception
                    ' A failure of spInsertErrorLog itself is not logged.
                    Try
                        If procedureName <> "spInsertErrorLog" Then LogError(ex1, procedureName)
                    Catch
                    End Try
                    ' Returning from inside Try still runs the Finally first, so the stream is
                    ' released before -1 reaches the caller.
                    Return -1
                Finally
                    'Close and Dispose of Stream
                    If postreqstream IsNot Nothing Then
                        Try
                            postreqstream.Close()
                        Catch
                        End Try
                        Try
                            postreqstream.Dispose()
                        Catch
                        End Try
                        postreqstream = Nothing
                    End If

                    'Close and Dispose of Web Connection
                    If postreq IsNot Nothing Then
                        postreq = Nothing 'Dispose isn't available on the HttpWebRequest object. Simply set the value to Nothing to release it from memory
                    End If
                End Try
                ' If the response cannot be parsed, the exception is swallowed here and -1 is
                ' returned, so the procedure is not executed on the local OLE DB path as well.
                Try
                    Dim execResult As ProcedureReturn2 = ParameterHelper.ReturnedData(results)
                    If execResult.result IsNot Nothing Then
                        ' No UpdateParameterList call is made here, since no parameters were sent
                        ' with the request.
                        Return execResult.result.ReturnValue
                    Else
                        Return -1
                    End If
                Catch
                End Try
                Return -1
            Catch
            End Try
        End If

        ' Local path: a Nothing connection returns -1 before any command is built.
        Dim cnn As OleDb.OleDbConnection = EvlavelConnection()
        If cnn Is Nothing Then
            Return -1
        End If

        Dim oCmd As OleDb.OleDbCommand = Nothing
        Try
            oCmd = New OleDb.OleDbCommand(procedureName, cnn)
            ' CommandType.StoredProcedure makes OLE DB treat procedureName as the name of a
            ' procedure rather than as SQL text; the command has no parameters.
            oCmd.CommandType = CommandType.StoredProcedure
            'set timeout
            oCmd.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            ' A construction failure returns -2 without opening the connection or starting a
            ' transaction.
            Return -2
        End Try

        ReopenConnection(cnn)
        ' Holds the row count reported by ExecuteNonQuery on whichever attempt commits, and
        ' becomes the method's result.
        Dim nResult As Integer
        Dim bCleanupCommand As Boolean = False

        Try
            Using oTrans As OleDb.OleDbTransaction = cnn.BeginTransaction(moIsolationLevel)
                Try
                    oCmd.Transaction = oTrans
                    DebugProc(oCmd)
                    ' The count is captured before Commit; if Commit throws, the Catch returns -3
                    ' instead of this count.
                    nResult = oCmd.ExecuteNonQuery()
                    oTrans.Commit()
                    bCleanupCommand = True
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                    ' Both locals are cleared, so the Finally's close and dispose steps do not act
                    ' on this failure path.
                    oCmd = Nothing
                    cnn = Nothing
                    Return -3
                Finally
                    Try
                        If bCleanupCommand Then
                            oCmd.Dispose()
                        End If
                    Catch
                    End Try
                    oCmd = Nothing

                    ' With bKeepConnectionOpen False, a committed run closes and disposes the
                    ' connection; otherwise it stays open for later calls.
                    If Not bKeepConnectionOpen Then
                        Try
                            If cnn.State = ConnectionState.Open Then
                                cnn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If bCleanupCommand Then
                                cnn.Dispose()
                            End If
                        Catch
                        End Try
                        cnn = Nothing
                    End If
                End Try
            End Using

            ' Returned after the Using has disposed the transaction; nResult is the count from the
            ' committed first attempt.
            Return nResult
        Catch
            Try
                ' Same retry as in ExecuteStatement. It is reached when BeginTransaction or the
                ' Using's disposal throws, not when the procedure itself fails, since that case
                ' already returned -3.
                CloseConnection()
            Catch
            End Try

            cnn = EvlavelConnection()
            If cnn Is Nothing Then
                Return -1
            End If

            oCmd = Nothing
            Try
                oCmd = New OleDb.OleDbCommand(procedureName, cnn)
                oCmd.CommandType = CommandType.StoredProcedure
                oCmd.CommandTimeout = mnCommandTimeout
            Catch ex As Exception
                Return -2
            End Try

            ' Unlike the ExecuteStatement retry, this retry calls ReopenConnection before opening
            ' the transaction, so a freshly returned but closed connection is opened first.
            ReopenConnection(cnn)
            ' Reset so the disposal gate reflects only the second attempt.
            bCleanupCommand = False

            Using oTrans As OleDb.OleDbTransaction = cnn.BeginTransaction(moIsolationLevel)
                Try
                    oCmd.Transaction = oTrans
                    DebugProc(oCmd)
                    nResult = oCmd.ExecuteNonQuery()
                    oTrans.Commit()
                    bCleanupCommand = True
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                    Try
                        ' Only the retry's failure is logged, with the procedure name as context.
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    oCmd = Nothing
                    cnn = Nothing
                    ' -3 after both attempts, the second of which failed during execution.
                    Return -3
                Finally
                    Try
                        If bCleanupCommand Then
                            oCmd.Dispose()
                        End If
                    Catch
                    End Try
                    oCmd = Nothing

                    If Not bKeepConnectionOpen Then
                        Try
                            If cnn.State = ConnectionState.Open Then
                                cnn.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If bCleanupCommand Then
                                cnn.Dispose()
                            End If
                        Catch
                        End Try
                        cnn = Nothing
                    End If
                End Try
            End Using

            ' The count from the retry's committed run. An exception from BeginTransaction on the
            ' retry is not caught here and reaches the caller.
            Return nResult
        End Try

    End Function

End Class
