Option Explicit On

Imports Newtonsoft
Imports System.Net
Imports System.Reflection.Emit
Imports System.Security.Policy
Imports System.Text
Imports System.Threading.Tasks.Task

Partial Public Class KHData

#Region "Base Data"
#End Region

#Region "Filling DataSet"
    ''' <summary>
    ''' Returns a disconnected dataset based on the statement provided.
    ''' </summary>
    ''' <param name="sSQL">SQL Statement that will work and produce the desired result</param>
    ''' <param name="bKeepConnectionOpen">Setting is used to determine whether the connection should be closed upon
    ''' completion of the call</param>
    Public Function FillDataSetFromStatementWithoutTransaction(sSQL As String, nTimeoutSeconds As Integer, bWithFetch As Boolean, bKeepConnectionOpen As Boolean, bFromThread As Boolean) As DataSet
#Region "Cloud Enabled"
        ' The cloud path runs whenever a tenant API is configured. A failed HTTP exchange records
        ' the error and returns Nothing without trying the database. A response that cannot be
        ' parsed, or that has no result, also returns Nothing without trying the database.
        If String.IsNullOrEmpty(msTenantAPI) = False Then
            Try
                Dim sTenantAPI As String = msTenantAPI
                ' Only one slash is added before the fixed path. ".../tenant" and ".../tenant/"
                ' both become ".../tenant/api/Procedure/ProcedureCall".
                If sTenantAPI.Substring(sTenantAPI.Length - 1) <> "/" Then
                    sTenantAPI &= "/"
                End If
                sTenantAPI &= "api/Procedure/ProcedureCall"

                Dim sParameters As String
                ' The raw statement is sent as the single parameter "@Statement" to the fixed
                ' procedure [dbo].[KAAS_Execute], rather than as SQL text.
                Dim oPARs(0) As OleDb.OleDbParameter
                Dim oPAR1 As New OleDb.OleDbParameter("@Statement", OleDb.OleDbType.VarWChar, -1)
                oPAR1.Value = sSQL
                oPARs(0) = oPAR1
                sParameters = KHOJWrap.ParameterHelper.SerializeParameters(oPARs)

                Dim oCall As New KHOJWrap.ProcedureCall
                oCall.Procedure = "[dbo].[KAAS_Execute]"
                oCall.Parameters = sParameters
                ' RunInTransaction is the only difference between this request and the one in
                ' FillDataSetFromStatementWithTransaction.
                oCall.RunInTransaction = False
                Dim sJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(oCall)
                Dim sResponse As String = String.Empty

                Dim data As Byte()
                Dim _webRequest As HttpWebRequest = Nothing
                Dim _requestStream As IO.Stream = Nothing

                Try
                    data = System.Text.Encoding.UTF8.GetBytes(sJson)
                    ' For a non-HTTP URI, TryCast yields Nothing. The next line then throws, and
                    ' the Catch below handles it.
                    _webRequest = TryCast(WebRequest.Create(New Uri(sTenantAPI)), HttpWebRequest)
                    _webRequest.Method = "POST"
                    _webRequest.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    _webRequest.ContentType = "application/json"
                    ' ContentLength must be the UTF-8 byte count, not the string length. A
                    ' statement with non-ASCII characters is longer in bytes than in characters.
                    _webRequest.ContentLength = data.Length
                    _requestStream = _webRequest.GetRequestStream()
                    _requestStream.Write(data, 0, data.Length)
                    ' The request body must be closed before GetResponse is called. The variable
                    ' is cleared so the Finally block does not close it a second time.
                    _requestStream.Close()
                    _requestStream.Dispose()
                    _requestStream = Nothing
                    Using oResponse As WebResponse = _webRequest.GetResponse()
                        ' The response stream is held in the same variable so the Finally block
                        ' closes it if reading throws.
                        _requestStream = oResponse.GetResponseStream()
                        'Do the client reading of the response here
                        Using reader As New IO.StreamReader(_requestStream)
                            sResponse = reader.ReadToEnd()
                        End Using
                        oResponse.Close()
                    End Using

                Catch ex As Exception
                    ' A non-success HTTP status surfaces as an exception from GetResponse and ends
                    ' up here. The error code is the HResult in hex followed by the message on a
                    ' new line.
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        LogError(ex, sSQL)
                    Catch

                    End Try
                    ' Returning from inside the Catch still runs the Finally block, so the streams
                    ' are released first.
                    Return Nothing
                Finally
                    If _requestStream IsNot Nothing Then
                        Try
                            _requestStream.Close()
                        Catch

                        End Try
                        Try
                            _requestStream.Dispose()
                        Catch

                        End Try
                        _requestStream = Nothing
                    End If
                    If _webRequest IsNot Nothing Then
                        _webRequest = Nothing
                    End If
                End Try

                Dim oReturnedData As KHOJWrap.ProcedureReturn2
                Dim oDS As DataSet = Nothing
                Try
                    ' A parse failure records the error and leaves oDS as Nothing. The direct
                    ' connection is not tried, because the server may already have run it.
                    oReturnedData = KHOJWrap.ParameterHelper.ReturnedData(sResponse)
                    If oReturnedData.result IsNot Nothing Then
                        oReturnedData.result.UpdateParameterList(oPARs)
                        oDS = oReturnedData.result.ReturnedDataSet
                        Return oDS
                    Else
                        oDS = Nothing
                    End If
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                End Try
                ' This is reached only when no dataset came back. The database connection is
                ' not used, so the statement is not run a second time.
                If oDS IsNot Nothing Then
                    Return oDS
                End If
                Return Nothing
            Catch

            End Try
        End If
#End Region
        ' A missing connection returns Nothing without setting an error here.
        Dim oConnection As OleDb.OleDbConnection = EvlavelConnection(bWithFetch)
        If oConnection Is Nothing Then
            Return Nothing
        End If

        Dim bHasBeenDisposed As Boolean = False

        Try

            ' The procedure name is empty and the text goes in as SQL. The fifth argument is False
            ' here and True in the transaction variant.
            Return FillNonAdapterDataSet(oConnection, String.Empty, sSQL, Nothing, False, bFromThread, nTimeoutSeconds)

        Catch
            Return Nothing
        Finally
            ' The Finally block runs even after the Return in Try. Passing True for
            ' bKeepConnectionOpen leaves the connection open for the caller.
            If bKeepConnectionOpen = False Then
                Try

                    If oConnection IsNot Nothing Then
                        oConnection.Close()
                    End If

                Catch

                End Try

                If bHasBeenDisposed = True Then
                    If oConnection IsNot Nothing Then
                        Try
                            oConnection.Dispose()
                        Catch

                        End Try
                    End If
                End If

                oConnection = Nothing

            End If
        End Try

    End Function
    Public Function FillDataSetFromStatementWithoutTransaction(sSQL As String) As DataSet
        Return FillDataSetFromStatementWithoutTransaction(sSQL, mnCommandTimeout, True)
    End Function
    Public Function FillDataSetFromStatementWithoutTransaction(sSQL As String, bKeepConnectionOpen As Boolean) As DataSet
        Return FillDataSetFromStatementWithoutTransaction(sSQL, mnCommandTimeout, bKeepConnectionOpen)
    End Function

    ''' <summary>
    ''' Returns a disconnected dataset based on the statement provided.
    ''' </summary>
    ''' <param name="sSQL">SQL Statement that will work and produce the desired result</param>
    Public Function FillDataSetFromStatementWithTransaction(sSQL As String) As DataSet
        ' By default the connection is left open.
        Return FillDataSetFromStatementWithTransaction(sSQL, True)
    End Function
    Public Function FillDataSetFromStatementWithTransaction(sSQL As String, bKeepConnectionOpen As Boolean) As DataSet
#Region "Cloud Enabled"
        If String.IsNullOrEmpty(msTenantAPI) = False Then
            Try
                Dim sTenantAPI As String = msTenantAPI
                If sTenantAPI.Substring(sTenantAPI.Length - 1) <> "/" Then
                    sTenantAPI &= "/"
                End If
                sTenantAPI &= "api/Procedure/ProcedureCall"

                Dim sParameters As String
                Dim oPARs(0) As OleDb.OleDbParameter
                Dim oPAR1 As New OleDb.OleDbParameter("@Statement", OleDb.OleDbType.VarWChar, -1)
                oPAR1.Value = sSQL
                oPARs(0) = oPAR1
                sParameters = KHOJWrap.ParameterHelper.SerializeParameters(oPARs)

                Dim oCall As New KHOJWrap.ProcedureCall
                oCall.Procedure = "[dbo].[KAAS_Execute]"
                oCall.Parameters = sParameters
                ' The statement runs inside a transaction on the server side.
                oCall.RunInTransaction = True
                Dim sJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(oCall)
                Dim sResponse As String = String.Empty

                Dim data As Byte()
                Dim _webRequest As HttpWebRequest = Nothing
                Dim _requestStream As IO.Stream = Nothing

                Try
                    data = System.Text.Encoding.UTF8.GetBytes(sJson)
                    _webRequest = TryCast(WebRequest.Create(New Uri(sTenantAPI)), HttpWebRequest)
                    _webRequest.Method = "POST"
                    _webRequest.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    _webRequest.ContentType = "application/json"
                    _webRequest.ContentLength = data.Length
                    _requestStream = _webRequest.GetRequestStream()
                    _requestStream.Write(data, 0, data.Length)
                    _requestStream.Close()
                    _requestStream.Dispose()
                    _requestStream = Nothing
                    Using oResponse As WebResponse = _webRequest.GetResponse()
                        _requestStream = oResponse.GetResponseStream()
                        'Do the client reading of the response here
                        Using reader As New IO.StreamReader(_requestStream)
                            sResponse = reader.ReadToEnd()
                        End Using
                        oResponse.Close()
                    End Using

                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        LogError(ex, sSQL)
                    Catch

                    End Try
                    Return Nothing
                Finally
                    If _requestStream IsNot Nothing Then
                        Try
                            _requestStream.Close()
                        Catch

                        End Try
                        Try
                            _requestStream.Dispose()
                        Catch

                        End Try
                        _requestStream = Nothing
                    End If
                    If _webRequest IsNot Nothing Then
                        _webRequest = Nothing
                    End If
                End Try

                Dim oReturnedData As KHOJWrap.ProcedureReturn2
                Dim oDS As DataSet = Nothing
                Try
                    oReturnedData = KHOJWrap.ParameterHelper.ReturnedData(sResponse)
                    If oReturnedData.result IsNot Nothing Then
                        oReturnedData.result.UpdateParameterList(oPARs)
                        oDS = oReturnedData.result.ReturnedDataSet
                        Return oDS
                    Else
                        oDS = Nothing
                    End If
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                End Try
                If oDS IsNot Nothing Then
                    Return oDS
                End If
            Catch

            End Try
        End If
#End Region
        ' This variant always asks for the connection without fetch, and it ignores any timeout
        ' other than mnCommandTimeout.
        Dim oConnection As OleDb.OleDbConnection = EvlavelConnection(False)
        If oConnection Is Nothing Then
            Return Nothing
        End If

        Dim bHasBeenDisposed As Boolean = False

        Try

            ' The fifth argument is True to run the statement in a transaction. Errors are
            ' reported as coming from the main thread.
            Return FillNonAdapterDataSet(oConnection, String.Empty, sSQL, Nothing, True, False, mnCommandTimeout)

        Catch
            Return Nothing
        Finally
            If bKeepConnectionOpen = False Then
                Try

                    If oConnection IsNot Nothing Then
                        oConnection.Close()
                    End If

                Catch

                End Try

                If bHasBeenDisposed = True Then
                    If oConnection IsNot Nothing Then
                        Try
                            oConnection.Dispose()
                        Catch

                        End Try
                    End If
                End If

                oConnection = Nothing

            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided and was created without a transaction.
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>This procedure doesn't use a transaction when called</remarks>
    Public Function FillDataSetWithoutTransaction(procedureName As String) As DataSet
        ' Defaults are: no parameters, connection kept open, main thread, with fetch, and the
        ' instance timeout.
        Return FillDataSetWithoutTransaction(procedureName, Nothing, True, False, True, mnCommandTimeout)
    End Function
    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided when a transaction.
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>This procedure doesn't use a transaction when called</remarks>
    Public Function FillDataSetWithoutTransaction(procedureName As String, bKeepConnectionOpen As Boolean) As DataSet
        Return FillDataSetWithoutTransaction(procedureName, Nothing, bKeepConnectionOpen, False, True, mnCommandTimeout)
    End Function
    Public Function FillDataSetWithoutTransaction(procedureName As String, bWithFetch As Boolean, bKeepConnectionOpen As Boolean) As DataSet
        Return FillDataSetWithoutTransaction(procedureName, Nothing, bKeepConnectionOpen, False, bWithFetch, mnCommandTimeout)
    End Function
    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided on an open connection. This procedure is to be run
    ''' on the transaction level (i.e. any inserts, updates or deletes must be committed. DDL transactions are committed automatically)
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <param name="parameters">Array of OleDbParameters that will be used for the stored procedure.</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>This procedure doesn't use a transaction when called</remarks>
    Friend Function FillDataSetWithoutTransaction(oConnection As OleDb.OleDbConnection, procedureName As String, parameters() As OleDb.OleDbParameter) As DataSet
        ' The connection supplied by the caller stays open by default.
        Return FillDataSetWithoutTransaction(oConnection, procedureName, parameters, True, False, mnCommandTimeout)
    End Function
    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided when a transaction is opened. This procedure is to be run
    ''' on the transaction level (i.e. any inserts, updates or deletes must be committed. DDL transactions are committed automatically)
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <param name="parameters">Array of OleDbParameters that will be used for the stored procedure.</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>This procedure doesn't use a transaction when called</remarks>
    Public Function FillDataSetWithoutTransaction(procedureName As String, parameters() As OleDb.OleDbParameter) As DataSet
        Return FillDataSetWithoutTransaction(procedureName, parameters, True, False, mnCommandTimeout)
    End Function
    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided without a transaction on the transaction level 
    ''' (i.e. any inserts, updates or deletes must be committed. DDL transactions are committed automatically) can be 
    ''' optionally closed (and by default it's closed)
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <param name="parameters">Array of OleDbParameters that will be used for the stored procedure.</param>
    ''' <param name="bKeepConnectionOpen">Setting is used to determine whether the connection should be closed upon 
    ''' completion of the call. Primary usage is false.</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>This procedure doesn't use a transaction when called</remarks>
    Public Function FillDataSetWithoutTransaction(procedureName As String, parameters() As OleDb.OleDbParameter, bKeepConnectionOpen As Boolean) As DataSet
        Return FillDataSetWithoutTransaction(procedureName, parameters, bKeepConnectionOpen, False, mnCommandTimeout)
    End Function
    Public Function FillDataSetWithoutTransaction(procedureName As String, parameters() As OleDb.OleDbParameter, bKeepConnectionOpen As Boolean, nTimeout As Integer) As DataSet
        Return FillDataSetWithoutTransaction(procedureName, parameters, bKeepConnectionOpen, False, nTimeout)
    End Function
    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided without a transaction on the transaction level 
    ''' (i.e. any inserts, updates or deletes must be committed. DDL transactions are committed automatically) can be 
    ''' optionally closed (and by default it's closed)
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <param name="parameters">Array of OleDbParameters that will be used for the stored procedure.</param>
    ''' <param name="bKeepConnectionOpen">Setting is used to determine whether the connection should be closed upon 
    ''' completion of the call. Primary usage is false.</param>
    ''' <param name="bFromThread">Determines whether an error has occurred off the main UI thread</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>THIS PROCEDURE SHOULD ONLY BE USED FOR REPORT ENGINE PURPOSES WHEN ACCESSING DATAVIEWS OR TABLES THAT DO NOT
    ''' FOLLOW EVLAVEL NAMING STANDARDS</remarks>
    Public Function FillDataSetWithoutTransaction(procedureName As String, parameters() As OleDb.OleDbParameter, bKeepConnectionOpen As Boolean, bFromThread As Boolean, bWithFetch As Boolean, nTimeout As Integer) As DataSet
        ' The connection is requested before the cloud check. When a tenant API is set, the call
        ' goes ahead even without a connection. If the cloud path then falls through, the Nothing
        ' check on the connection in the overload below returns Nothing.
        Dim oConnection As OleDb.OleDbConnection = EvlavelConnection(bWithFetch)
        If String.IsNullOrEmpty(msTenantAPI) = False OrElse oConnection IsNot Nothing Then
            Return FillDataSetWithoutTransaction(oConnection, procedureName, parameters, bKeepConnectionOpen, bFromThread, nTimeout)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a disconnected dataset based on the procedure name provided without a transaction on the transaction level 
    ''' (i.e. any inserts, updates or deletes must be committed. DDL transactions are committed automatically) can be 
    ''' optionally closed (and by default it's closed)
    ''' </summary>
    ''' <param name="procedureName">Name of the stored procedure in the database attached to the connection.</param>
    ''' <param name="parameters">Array of OleDbParameters that will be used for the stored procedure.</param>
    ''' <param name="bKeepConnectionOpen">Setting is used to determine whether the connection should be closed upon 
    ''' completion of the call. Primary usage is false.</param>
    ''' <param name="bFromThread">Determines whether an error has occurred off the main UI thread</param>
    ''' <returns>DataSet</returns>
    ''' <remarks>THIS PROCEDURE SHOULD ONLY BE USED FOR REPORT ENGINE PURPOSES WHEN ACCESSING DATAVIEWS OR TABLES THAT DO NOT
    ''' FOLLOW EVLAVEL NAMING STANDARDS</remarks>
    Public Function FillDataSetWithoutTransaction(procedureName As String, parameters() As OleDb.OleDbParameter, bKeepConnectionOpen As Boolean, bFromThread As Boolean, nTimeout As Integer) As DataSet
        Return FillDataSetWithoutTransaction(procedureName, parameters, bKeepConnectionOpen, bFromThread, True, nTimeout)
    End Function

    ''' <summary>
    ''' When the cloud path does not return a dataset, the supplied connection is used. Without one,
    ''' the result is Nothing.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(oConnection As OleDb.OleDbConnection, procedureName As String, parameters() As OleDb.OleDbParameter, bKeepConnectionOpen As Boolean, bFromThread As Boolean, nTimeout As Integer) As DataSet
#Region "Cloud Enabled"
        If String.IsNullOrEmpty(msTenantAPI) = False Then
            Try
                Dim sTenantAPI As String = msTenantAPI
                If sTenantAPI.Substring(sTenantAPI.Length - 1) <> "/" Then
                    sTenantAPI &= "/"
                End If
                sTenantAPI &= "api/Procedure/ProcedureCall"

                Dim sParameters As String
                ' Parameter names are compared case-insensitively, and any later parameter whose
                ' name repeats an earlier one has its name blanked before serializing. For
                ' example, "@Id" followed by "@ID" leaves the second with an empty name. This
                ' changes the caller's parameter objects, and the dictionary is only used to
                ' detect repeats.
                If parameters IsNot Nothing Then
                    Dim oPARs As New Dictionary(Of String, OleDb.OleDbParameter)
                    For Each oPAR As OleDb.OleDbParameter In parameters
                        If String.IsNullOrEmpty(oPAR.ParameterName) = False Then
                            If oPARs.ContainsKey(oPAR.ParameterName.ToLower) Then
                                oPAR.ParameterName = String.Empty
                            Else
                                oPARs.Add(oPAR.ParameterName.ToLower, oPAR)
                            End If
                        End If
                    Next
                    oPARs = Nothing
                End If
                ' A Nothing parameter array is passed to the serializer as is.
                sParameters = KHOJWrap.ParameterHelper.SerializeParameters(parameters)

                Dim oCall As New KHOJWrap.ProcedureCall
                ' The procedure name is sent unchanged, and the call runs outside a transaction.
                oCall.Procedure = procedureName
                oCall.Parameters = sParameters
                oCall.RunInTransaction = False
                Dim sJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(oCall)
                Dim sResponse As String = String.Empty

                Dim data As Byte()
                Dim _webRequest As HttpWebRequest = Nothing
                Dim _requestStream As IO.Stream = Nothing

                Try
                    data = System.Text.Encoding.UTF8.GetBytes(sJson)
                    _webRequest = TryCast(WebRequest.Create(New Uri(sTenantAPI)), HttpWebRequest)
                    _webRequest.Method = "POST"
                    _webRequest.Headers.Add("Authorization", "Bearer " & msTenantAccessToken)
                    _webRequest.ContentType = "application/json"
                    _webRequest.ContentLength = data.Length
                    _requestStream = _webRequest.GetRequestStream()
                    _requestStream.Write(data, 0, data.Length)
                    _requestStream.Close()
                    _requestStream.Dispose()
                    _requestStream = Nothing
                    Using oResponse As WebResponse = _webRequest.GetResponse()
                        _requestStream = oResponse.GetResponseStream()
                        'Do the client reading of the response here
                        Using reader As New IO.StreamReader(_requestStream)
                            sResponse = reader.ReadToEnd()
                        End Using
                        oResponse.Close()
                    End Using

                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                    Try
                        ' The log entry records the procedure and its parameter list as
                        ' "name(...)".
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch

                    End Try
                    Return Nothing
                Finally
                    If _requestStream IsNot Nothing Then
                        Try
                            _requestStream.Close()
                        Catch

                        End Try
                        Try
                            _requestStream.Dispose()
                        Catch

                        End Try
                        _requestStream = Nothing
                    End If
                    If _webRequest IsNot Nothing Then
                        _webRequest = Nothing
                    End If
                End Try

                Dim oReturnedData As KHOJWrap.ProcedureReturn2
                Dim oDS As DataSet = Nothing
                Try
                    oReturnedData = KHOJWrap.ParameterHelper.ReturnedData(sResponse)
                    If oReturnedData.result IsNot Nothing Then
                        ' This receives the caller's own array, the same one that was serialized
                        ' above.
                        oReturnedData.result.UpdateParameterList(parameters)
                        oDS = oReturnedData.result.ReturnedDataSet
                        Return oDS
                    Else
                        oDS = Nothing
                    End If
                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
                End Try
                If oDS IsNot Nothing Then
                    Return oDS
                End If
            Catch

            End Try
        End If
#End Region

        Dim bHasBeenDisposed As Boolean = False
        Dim oResultDS As DataSet = Nothing

        If oConnection Is Nothing Then

            Return Nothing

        Else

            ' The connection is reopened before the first attempt, and again before the retry.
            ReopenConnection(oConnection)

            Try

                ' One retry is made. If the first fill throws, the connection is reopened and the
                ' fill runs once more. If the retry also throws, the outer Catch records and logs
                ' the error.
                Try

                    oResultDS = FillNonAdapterDataSet(oConnection, procedureName, String.Empty, parameters, False, bFromThread, nTimeout)
                    ' This flag is set only when the first attempt succeeds. A success on the
                    ' retry therefore leaves the connection closed but not disposed when it is
                    ' released below.
                    bHasBeenDisposed = True

                Catch ex As Exception

                    ReopenConnection(oConnection)

                    oResultDS = FillNonAdapterDataSet(oConnection, procedureName, String.Empty, parameters, False, bFromThread, nTimeout)

                End Try

            Catch ex As Exception

                SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)

                Try
                    LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                Catch

                End Try

                oResultDS = Nothing

                Return Nothing

            Finally

                If bKeepConnectionOpen = False Then
                    Try

                        ' Close is called only on an open connection. Dispose below still depends
                        ' on the first attempt having succeeded.
                        If oConnection IsNot Nothing AndAlso oConnection.State = ConnectionState.Open Then
                            oConnection.Close()
                        End If

                    Catch

                    End Try

                    Try
                        If oConnection IsNot Nothing Then
                            If bHasBeenDisposed = True Then
                                oConnection.Dispose()
                            End If
                        End If
                    Catch

                    End Try

                    oConnection = Nothing
                End If

            End Try

            ' The result is returned after the Finally block has run. Callers get Nothing when
            ' both attempts fail.
            Return oResultDS

        End If

    End Function
#End Region

End Class
