' Runs a named stored procedure and returns one scalar value, either through a tenant web API or
' through an OLE DB connection. When msTenantAPI is set, both overloads POST a JSON ProcedureCall
' to the "api/Procedure/ProcedureCall" route with a bearer token. They then take the first cell of
' the first returned table, falling back to the reply's ReturnValue. Control reaches the database
' path only when msTenantAPI is empty, or when an exception escapes the inner handlers of the web
' block. On the database path the procedure runs inside a transaction on the connection from
' EvlavelConnection; if anything outside the inner handler throws, the shared connection is closed
' and the whole sequence is retried once. Failures are reported through SetKHError and LogError
' and reach the caller as Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net
Imports KHOJWrap

Partial Public Class KHData
    Implements IDisposable

#Region "Private Variables"

    'Property variables

    'Member variables

#End Region

#Region "KH Special Commands"

#Region "ExecuteScalar Function"


    ''' <summary>
    ''' Execute a SQL Command against a SQL Server and return the first column of the first row of the first result set 
    ''' returned by the query.
    ''' </summary>
    ''' <param name="procedureName"></param>
    ''' <param name="bKeepConnectionOpen">Boolean to determine whether the connection should be closed upon 
    ''' completion of this execution.</param>
    Public Function ExecuteScalar(ByVal procedureName As String, _
            Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        'Setup Return data set
        Dim oReturnedData As Object = Nothing

        ' A configured tenant API sends the call over HTTP instead of OLE DB. Every normal and
        ' handled outcome in this block returns. Only an exception thrown outside the inner
        ' handlers, such as during URL building or serialization, is swallowed by the outer empty
        ' Catch and lets execution fall through to the OLE DB path.
        If Not (String.IsNullOrEmpty(msTenantAPI)) Then
            Try
                Dim sUrl As String = msTenantAPI
                ' Ensures exactly one slash before the route: a base ending in "app" becomes
                ' "app/api/Procedure/ProcedureCall", while "app/" only gets the route appended.
                ' msTenantAPI is non-empty here, so Substring(Length - 1) always has a character
                ' to read.
                If (Not sUrl.Substring(sUrl.Length - 1) = "/") Then
                    sUrl = sUrl & "/"
                End If
                sUrl = sUrl & "api/Procedure/ProcedureCall"

                ' This overload sends only the procedure name and the transaction flag; no
                ' parameter text is set on the call object.
                Dim oCall As New ProcedureCall
                oCall.Procedure = procedureName
                oCall.RunInTransaction = True

                Dim sParams = JsonConvert.SerializeObject(oCall)
                Dim sOutputText = String.Empty

                Dim byteArray() As Byte
                Dim request As HttpWebRequest = Nothing
                Dim dataStream As Stream = Nothing

                Try
                    ' ContentLength must be the UTF-8 byte count, not the string length, because
                    ' non-ASCII characters encode to more than one byte.
                    byteArray = System.Text.Encoding.UTF8.GetBytes(sParams)
                    request = TryCast(HttpWebRequest.Create(New Uri(sUrl)), HttpWebRequest)
                    request.Method = "POST"
                    ' msTenantAccessToken is read at call time, so it must already hold a valid
                    ' token when ExecuteScalar is called.
                    request.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    request.ContentType = "application/json"
                    request.ContentLength = byteArray.Length

                    ' The body is written and its stream closed before GetResponse is called.
                    ' dataStream is then set to Nothing so the Finally block does not close it a
                    ' second time.
                    dataStream = request.GetRequestStream()
                    dataStream.Write(byteArray, 0, byteArray.Length)
                    dataStream.Close()
                    dataStream.Dispose()
                    dataStream = Nothing

                    'Open the response
                    Using oResp As WebResponse = request.GetResponse()
                        ' The response stream is held in dataStream so that Finally can still
                        ' close it if reading fails partway.
                        dataStream = oResp.GetResponseStream()
                        Using oResStreamReader As New StreamReader(dataStream)
                            sOutputText = oResStreamReader.ReadToEnd()
                        End Using
                        oResp.Close()
                    End Using

                Catch ex As Exception
                    ' A logging failure is swallowed so it cannot replace the original error. A
                    ' transport failure returns Nothing here and never falls back to the OLE DB
                    ' path.
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
                    Return Nothing
                Finally
                    ' Closes whichever stream was still assigned when an exception interrupted
                    ' writing or reading. Close and Dispose are guarded separately, so a failure
                    ' in one does not skip the other.
                    If (Not dataStream Is Nothing) Then
                        Try
                            dataStream.Close()
                        Catch
                        End Try
                        Try
                            dataStream.Dispose()
                        Catch
                        End Try
                        dataStream = Nothing
                    End If
                    If (Not request Is Nothing) Then
                        request = Nothing
                    End If
                End Try

                Try
                    ' The raw response text is parsed by ParameterHelper.ReturnedData. If its
                    ' result is Nothing, control falls to the final Return Nothing without an
                    ' error being recorded.
                    Dim oRep = ParameterHelper.ReturnedData(sOutputText)

                    If (Not oRep.result Is Nothing) Then
                        Try
                            ' If the data set is missing, has no tables or has no rows, the
                            ' exception is swallowed and ReturnValue is returned instead. A
                            ' procedure that produces only a return code therefore yields that
                            ' code.
                            Return oRep.result.ReturnedDataSet().Tables(0).Rows(0)(0)
                        Catch
                        End Try
                        Return oRep.result.ReturnValue
                    End If
                Catch ex As Exception
                    Try
                        LogError(ex, procedureName)
                    Catch
                    End Try
                    ' A parse failure is logged and recorded as CommandFailure, after which the
                    ' block returns Nothing.
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
                End Try

                Return Nothing
            Catch
            End Try
        End If

        ' With no tenant API, the connection comes from EvlavelConnection. Nothing means no
        ' connection is available, and Nothing is returned without this method setting an error.
        Dim oConnection As OleDbConnection = EvlavelConnection()
        If oConnection Is Nothing Then
            Return Nothing
        End If

        Dim oCommand As OleDbCommand = Nothing

        'Create command
        Try
            ' The name is run as a stored procedure with the shared mnCommandTimeout. If command
            ' construction fails, Nothing is returned and no error is recorded.
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            oCommand = Nothing
            Return Nothing
        End Try

        ' The connection is reopened before BeginTransaction, which requires an open connection.
        ReopenConnection(oConnection)

        ' bSuccess gates disposal in Finally. The command and connection are disposed only after a
        ' commit; on failure they are only dropped.
        Dim bSuccess As Boolean = False

        Try
            ' Exceptions thrown by BeginTransaction itself go to the outer Catch, which retries
            ' once. Exceptions during execution are handled by the inner Catch and are not
            ' retried.
            Using oTran As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try

                    'Assign command to the transaction
                    oCommand.Transaction = oTran
                    DebugProc(oCommand)
                    'Execute the query
                    oReturnedData = oCommand.ExecuteScalar()
                    'Commit the transaction
                    oTran.Commit()
                    bSuccess = True

                Catch ex As Exception
                    ' The error text joins the HResult in hex with the message. Rollback is
                    ' attempted, and a rollback failure is ignored.
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        oTran.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName)
                    Catch
                        'Logging an error shouldn't throw one itself.
                    End Try
                    ' Returning from inside Try still runs Finally, which closes the connection if
                    ' requested. Because bSuccess is False, neither the command nor the connection
                    ' is disposed on this path.
                    oCommand = Nothing
                    oConnection = Nothing
                    Return Nothing
                Finally
                    Try
                        If (bSuccess) Then
                            oCommand.Dispose()
                        End If
                    Catch
                    End Try

                    oCommand = Nothing

                    'Close the connection if the caller does not want it kept open
                    If Not (bKeepConnectionOpen) Then
                        'Close the connection
                        Try
                            ' Closing only an open connection avoids an error on one that is
                            ' already closed. With the default bKeepConnectionOpen of True, the
                            ' connection stays open for later calls.
                            If (oConnection.State = ConnectionState.Open) Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If (bSuccess) Then
                                oConnection.Dispose()
                            End If
                        Catch
                        End Try
                        oConnection = Nothing
                    End If
                End Try
            End Using

            ' The value is whatever OleDbCommand.ExecuteScalar gave: Nothing for an empty result
            ' set, or DBNull.Value when the first cell is null.
            Return oReturnedData

        Catch ex As Exception
            'This is a last ditch attempt to execute a procedure if the transaction fails. This should open a
            'new transaction if the original is lost.
            Try
                ' The retry closes the shared connection, obtains one again from EvlavelConnection
                ' and repeats the same sequence once. Unlike the first attempt, an exception from
                ' BeginTransaction here is not caught and propagates to the caller.
                CloseConnection()
            Catch
            End Try

            oConnection = EvlavelConnection()
            If oConnection Is Nothing Then
                Return Nothing
            End If

            oCommand = Nothing
            'Create command
            Try
                oCommand = New OleDbCommand(procedureName, oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.CommandTimeout = mnCommandTimeout
            Catch ex2 As Exception
                oCommand = Nothing
                Return Nothing
            End Try

            ReopenConnection(oConnection)

            bSuccess = False

            ' This Using is outside any Try, so a failure to begin the retry transaction
            ' propagates to the caller. A failure during execution is still turned into a Nothing
            ' result.
            Using oTran As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try

                    'Assign command to the transaction
                    oCommand.Transaction = oTran
                    DebugProc(oCommand)
                    'Execute the query
                    oReturnedData = oCommand.ExecuteScalar()
                    'Commit the transaction
                    oTran.Commit()
                    bSuccess = True

                Catch ex2 As Exception
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex2.HResult) & vbNewLine & ex2.Message)
                    Try
                        oTran.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex2, procedureName)
                    Catch
                        'Logging an error shouldn't throw one itself.
                    End Try
                    oCommand = Nothing
                    oConnection = Nothing
                    Return Nothing
                Finally
                    Try
                        If (bSuccess) Then
                            oCommand.Dispose()
                        End If
                    Catch
                    End Try

                    oCommand = Nothing

                    'Close the connection if the caller does not want it kept open
                    If Not (bKeepConnectionOpen) Then
                        'Close the connection
                        Try
                            If (oConnection.State = ConnectionState.Open) Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If (bSuccess) Then
                                oConnection.Dispose()
                            End If
                        Catch
                        End Try
                        oConnection = Nothing
                    End If
                End Try
            End Using

            Return oReturnedData
        End Try

    End Function


    ''' <summary>
    ''' Execute a SQL Command against a SQL Server and return the first column of the first row of the first result set 
    ''' returned by the query.
    ''' </summary>
    ''' <param name="procedureName"></param>
    ''' <param name="parameters"></param>
    ''' <param name="bKeepConnectionOpen"></param>
    Public Function ExecuteScalar(ByVal procedureName As String, ByVal parameters() As OleDbParameter, _
            Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        'Setup Return data set
        Dim oReturnedData As Object = Nothing

        ' Follows the same flow as the parameterless overload. In addition, it serializes the
        ' parameters into the request and writes values returned by the API back into the caller's
        ' parameter objects.
        If Not (String.IsNullOrEmpty(msTenantAPI)) Then
            Try
                Dim sUrl As String = msTenantAPI
                If (Not sUrl.Substring(sUrl.Length - 1) = "/") Then
                    sUrl = sUrl & "/"
                End If
                sUrl = sUrl & "api/Procedure/ProcedureCall"

                Dim sParams As String

                'Check for duplicate parameters and blank the names of repeated ones.
                Dim ahParams As New Dictionary(Of String, OleDbParameter)
                ' Duplicates are detected case-insensitively: given "@Id" and then "@ID", the
                ' second has its name blanked. The caller's OleDbParameter objects are changed
                ' permanently. Parameters that already have a blank name are skipped.
                If Not parameters Is Nothing Then
                    For Each oParam As OleDbParameter In parameters
                        If (Not String.IsNullOrEmpty(oParam.ParameterName)) Then
                            If (ahParams.ContainsKey(oParam.ParameterName.ToLower())) Then
                                oParam.ParameterName = String.Empty
                            Else
                                ahParams.Add(oParam.ParameterName.ToLower(), oParam)
                            End If
                        End If
                    Next
                End If
                ' The dictionary serves only to detect repeats and is discarded before
                ' serialization.
                ahParams = Nothing

                ' The parameters, including any blanked names, are serialized to a string. That
                ' string is stored in the Parameters property and serialized again with the call,
                ' so the body is JSON carrying JSON text.
                sParams = ParameterHelper.SerializeParameters(parameters)

                Dim oCall As New ProcedureCall
                oCall.Procedure = procedureName
                oCall.Parameters = sParams
                oCall.RunInTransaction = True

                sParams = JsonConvert.SerializeObject(oCall)

                Dim sOutputText = String.Empty

                Dim byteArray() As Byte
                Dim request As HttpWebRequest = Nothing
                Dim dataStream As Stream = Nothing

                Try
                    byteArray = System.Text.Encoding.UTF8.GetBytes(sParams)
                    request = TryCast(HttpWebRequest.Create(New Uri(sUrl)), HttpWebRequest)
                    request.Method = "POST"
                    request.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    request.ContentType = "application/json"
                    request.ContentLength = byteArray.Length

                    dataStream = request.GetRequestStream()
                    dataStream.Write(byteArray, 0, byteArray.Length)
                    dataStream.Close()
                    dataStream.Dispose()
                    dataStream = Nothing

                    'Open the response
                    Using oResp As WebResponse = request.GetResponse()
                        dataStream = oResp.GetResponseStream()
                        Using oResStreamReader As New StreamReader(dataStream)
                            sOutputText = oResStreamReader.ReadToEnd()
                        End Using
                        oResp.Close()
                    End Using

                Catch ex As Exception
                    Try
                        ' The log entry includes the parameter list from ListParameters, so a
                        ' failed call can be matched to its inputs.
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ex.ToString() & vbNewLine & ex.Message)
                    Return Nothing
                Finally
                    If (Not dataStream Is Nothing) Then
                        Try
                            dataStream.Close()
                        Catch
                        End Try
                        Try
                            dataStream.Dispose()
                        Catch
                        End Try
                        dataStream = Nothing
                    End If
                    If (Not request Is Nothing) Then
                        request = Nothing
                    End If
                End Try

                Dim ds As DataSet = Nothing

                Try
                    Dim oRep = ParameterHelper.ReturnedData(sOutputText)

                    If (Not oRep.result Is Nothing) Then
                        ' Returned parameter values are written back before the scalar is chosen.
                        ' This means the caller's parameters are updated even when no data set
                        ' comes back.
                        oRep.result.UpdateParameterList(parameters)
                        Try
                            ds = oRep.result.ReturnedDataSet()
                            ' A Nothing data set goes straight to ReturnValue. An empty one throws
                            ' on Tables(0) or Rows(0); that exception is swallowed and ReturnValue
                            ' is returned.
                            If Not ds Is Nothing Then
                                Return ds.Tables(0).Rows(0)(0)
                            End If
                        Catch
                        End Try
                        Return oRep.result.ReturnValue
                    End If
                    ' In this overload a parse failure is swallowed with no SetKHError or logging,
                    ' and the method returns Nothing.
                    ds = Nothing
                Catch
                End Try

                Return Nothing
            Catch
            End Try
        End If

        Dim oConnection As OleDbConnection = EvlavelConnection()
        If oConnection Is Nothing Then
            Return Nothing
        End If

        Dim oCommand As OleDbCommand = Nothing

        'Create command
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            oCommand = Nothing
            Return Nothing
        End Try

        ReopenConnection(oConnection)

        Dim bSuccess As Boolean = False

        Try
            Using oTran As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    'Add parameters
                    If (Not parameters Is Nothing) Then
                        ' Parameters are added inside the transaction's Try, so a failure to add
                        ' them is handled like an execution failure: rolled back, logged and
                        ' returned as Nothing.
                        oCommand.Parameters.AddRange(parameters)
                    End If

                    'Assign command to the transaction
                    oCommand.Transaction = oTran
                    DebugProc(oCommand)
                    'Execute the query
                    oReturnedData = oCommand.ExecuteScalar()
                    'Commit the transaction
                    oTran.Commit()
                    bSuccess = True

                Catch ex As Exception
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        oTran.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                        'Logging an error shouldn't throw one itself.
                    End Try
                    ' The caller's parameters are detached from the command because an
                    ' OleDbParameter can belong to only one parameter collection at a time.
                    ' Without this, passing the same objects to another command would fail.
                    Try
                        If Not (oCommand Is Nothing) Then
                            If Not (oCommand.Parameters Is Nothing) Then
                                While (oCommand.Parameters.Count > 0)
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    oCommand = Nothing
                    oConnection = Nothing
                    Return Nothing
                Finally
                    ' On the success path this detaches the caller's parameters before the command
                    ' is disposed. On the failure path oCommand is already Nothing, so the check
                    ' skips it.
                    Try
                        If Not (oCommand Is Nothing) Then
                            If Not (oCommand.Parameters Is Nothing) Then
                                While (oCommand.Parameters.Count > 0)
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        If (bSuccess) Then
                            oCommand.Dispose()
                        End If
                    Catch
                    End Try

                    oCommand = Nothing
                    'Close the connection if the caller does not want it kept open
                    If Not bKeepConnectionOpen Then
                        'Close the connection
                        Try
                            If (oConnection.State = ConnectionState.Open) Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If (bSuccess) Then
                                oConnection.Dispose()
                            End If
                        Catch
                        End Try
                        oConnection = Nothing
                    End If
                End Try
            End Using

            Return oReturnedData

        Catch ex As Exception
            'This is a last ditch attempt to execute a procedure if the transaction fails. This should open a
            'new transaction if the original is lost.
            Try
                CloseConnection()
            Catch
            End Try

            oConnection = EvlavelConnection()
            If oConnection Is Nothing Then
                Return Nothing
            End If

            ' Detaches the parameters from the failed command, if it still exists, so AddRange can
            ' attach them to the new command built for the retry.
            If Not (oCommand Is Nothing) Then
                If Not (oCommand.Parameters Is Nothing) Then
                    While (oCommand.Parameters.Count > 0)
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            End If
            oCommand = Nothing
            'Create command
            Try
                oCommand = New OleDbCommand(procedureName, oConnection)
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.CommandTimeout = mnCommandTimeout
            Catch ex2 As Exception
                oCommand = Nothing
                Return Nothing
            End Try

            ReopenConnection(oConnection)

            bSuccess = False
            ' As in the first overload, a failure to begin this retry transaction is uncaught and
            ' propagates to the caller.
            Using oTran As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    'Add parameters
                    If (Not parameters Is Nothing) Then
                        oCommand.Parameters.AddRange(parameters)
                    End If

                    'Assign command to the transaction
                    oCommand.Transaction = oTran
                    DebugProc(oCommand)
                    'Execute the query
                    oReturnedData = oCommand.ExecuteScalar()
                    'Commit the transaction
                    oTran.Commit()
                    bSuccess = True

                Catch ex2 As Exception
                    SetKHError(KHData.KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex2.HResult) & vbNewLine & ex2.Message)
                    Try
                        oTran.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        If Not (oCommand Is Nothing) Then
                            If Not (oCommand.Parameters Is Nothing) Then
                                While (oCommand.Parameters.Count > 0)
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    oCommand = Nothing
                    oConnection = Nothing
                    Return Nothing
                Finally
                    Try
                        ' The parameters are cleared again so the caller can reuse them after the
                        ' retry, whatever the outcome.
                        If Not (oCommand Is Nothing) Then
                            If Not (oCommand.Parameters Is Nothing) Then
                                While (oCommand.Parameters.Count > 0)
                                    oCommand.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        If (bSuccess) Then
                            oCommand.Dispose()
                        End If
                    Catch
                    End Try

                    oCommand = Nothing
                    'Close the connection if the caller does not want it kept open
                    If Not bKeepConnectionOpen Then
                        'Close the connection
                        Try
                            If (oConnection.State = ConnectionState.Open) Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                        Try
                            If (bSuccess) Then
                                oConnection.Dispose()
                            End If
                        Catch
                        End Try
                        oConnection = Nothing
                    End If
                End Try
            End Using

            ' Returns the retry's scalar result, which may also be Nothing or DBNull.Value.
            Return oReturnedData
        End Try

    End Function


#End Region



#End Region

End Class
