' Opens and caches an OLE DB connection for KHData, and runs stored procedures or SQL statements
' into DataSets and DataTables. Each call goes either to a tenant web API or straight to the
' database. EvlavelConnection reuses moConn while it is open; otherwise it builds a new connection
' from msConnectionString, recording failures in moExceptionList and through SetKHError. After it
' first connects, it can look up a handler code, whether the server reports engine edition 5, a
' connection GUID and a client IP. The FillDataSet family checks msTenantAPI first and posts a
' JSON ProcedureCall with a bearer token; otherwise it uses EvlavelConnection and
' FillNonAdapterDataSet, and the FillDataTable overloads return the first table of that result.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Math


Partial Public Class KHData
  Implements IDisposable

  ''' <summary>
  ''' Returns the cached open connection, a newly opened one, or Nothing. bWithFetch decides whether
  ''' the follow-up lookups (handler, edition, GUID, IP) are actually queried once the connection is
  ''' up.
  ''' </summary>
  Private Function EvlavelConnection(bWithFetch As Boolean) As System.Data.OleDb.OleDbConnection
    ' When a tenant API is configured, no database connection is used: Nothing comes back without
    ' touching moConn or the error state.
    If Not String.IsNullOrEmpty(msTenantAPI) Then
      Return Nothing
    End If
    If (moConn IsNot Nothing) Then
      If (moConn.State = System.Data.ConnectionState.Open) Then
        ' Clears any earlier error so that callers see the reuse as a success.
        Call ClearKHError()
        Return moConn
      Else
        ' For server names containing that suffix, compared case-insensitively, the
        ' CheckInternetDown event is raised before the stale connection is cleaned up.
        If EvlavelServer().IndexOf(".database.windows.net", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
          RaiseEvent CheckInternetDown()
        End If
        ' This error stays recorded unless a reopen below succeeds and reaches ClearKHError.
        SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
        ' Each cleanup step has its own Try, so a failing Close still lets Dispose run. The
        ' exceptions collect in moExceptionList and later become part of the failure message.
        Try
          moConn.Close()
        Catch ex As Exception
          moExceptionList.Add(ex)
        End Try
        Try
          moConn.Dispose()
        Catch ex2 As Exception
          moExceptionList.Add(ex2)
        End Try

        Try
          moConn = Nothing
        Catch ex3 As Exception
          moExceptionList.Add(ex3)
        End Try
      End If
    Else
      ' With no cached connection, an error is preset according to msDBType; later steps overwrite
      ' or clear it.
      If (msDBType = "SQL") Then
        SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
      Else
        SetKHError(KHErrorCodes.ConnectionFailure, "Unable to connect to the database. Have you logged in to Evlavel 365?")
      End If
    End If

    Dim bExceptionOnOpen As Boolean = False
    If String.IsNullOrEmpty(msConnectionString) Then
      SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string - Connection String is empty")
      Return Nothing
    End If
    ' A "tcp:;" fragment means the server entry has no address, so no open is attempted.
    If msConnectionString.IndexOf("tcp:;") > -1 Then
      SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string - no connection is possible, empty tcp")
      Return Nothing
    End If
    Dim oConn As System.Data.OleDb.OleDbConnection = Nothing
    Dim bNoConnObject As Boolean = False
    Try
      ' The error is preset again so a message is already in place if the open throws; it is
      ' cleared only at ClearKHError after success.
      If (msDBType = "SQL") Then
        SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
      Else
        SetKHError(KHErrorCodes.ConnectionFailure, "Unable to connect to the database. Have you logged in to Evlavel 365?")
      End If
      oConn = New System.Data.OleDb.OleDbConnection
      ' Marks that this method created oConn and therefore disposes it if the open fails.
      bNoConnObject = True
      oConn.ConnectionString = msConnectionString
      ' Any exception from opening goes to the handler below, which flags the failure instead of
      ' rethrowing.
      Call ReopenConnection(oConn)
    Catch ex As Exception
      Dim sAzureIP As String = String.Empty
      ' Pulls the quoted text after "IP address '" (12 characters long) out of the error message.
      ' For example, "...IP address 'abc' is..." gives "abc' is..." after the offset, then "abc"
      ' once it is cut at the next quote.
      If (ex.Message IsNot Nothing) AndAlso ex.Message.IndexOf("IP address '") > -1 Then
        Try
          sAzureIP = ex.Message.Substring(ex.Message.IndexOf("IP address '") + 12)
          sAzureIP = sAzureIP.Substring(0, sAzureIP.IndexOf("'"))
          ' If a different IP was recorded before, FullReset(True) runs before the new IP is
          ' stored. Parse errors are swallowed and leave msAzureIP unchanged.
          If (Not String.IsNullOrEmpty(msAzureIP)) AndAlso (msAzureIP <> sAzureIP) Then
            Call FullReset(True)
          End If
          msAzureIP = sAzureIP
        Catch

        End Try
      End If
      ' msAzureError is set whenever any IP is known, including one recorded on an earlier call.
      If Not String.IsNullOrEmpty(msAzureIP) Then
        msAzureError = "Client is not authorised to access the database"
      End If
      moExceptionList.Add(ex)
      bExceptionOnOpen = True
    End Try

    ' Failure cleanup always ends with oConn as Nothing, so the next block builds the error
    ' message.
    If bExceptionOnOpen Then
      Try
        If (oConn IsNot Nothing) Then
          Try
            If (oConn.State = ConnectionState.Open) Then
              oConn.Close()
            End If
          Catch

          End Try
          Try
            If bNoConnObject Then
              oConn.Dispose()
            End If
          Catch

          End Try
        End If
      Catch ex2 As Exception

      End Try
      oConn = Nothing
    End If
    bNoConnObject = False

    ' Builds a single message: the sanitized connection string followed by every recorded
    ' exception message on its own line. The list is not cleared here, so messages from earlier
    ' calls are included too.
    If (oConn Is Nothing) Then
      If String.IsNullOrEmpty(msConnectionString) Then
        msConnectionString = String.Empty
      End If
      Dim sMessage As String = String.Empty
      sMessage = "Invalid connection string - no connection for connection string: " + ClearSensitiveInfoFromConnectionString(msConnectionString)
      If (moExceptionList IsNot Nothing) Then
        Try
          Dim ncnt As Integer = moExceptionList.Count
          Dim nLoop As Integer
          For nLoop = 0 To ncnt - 1
            Dim ex As Exception = Nothing
            Try
              ex = moExceptionList.Item(nLoop)
              If (Not (ex Is Nothing)) Then
                Try
                  sMessage = sMessage + vbNewLine + ex.Message
                Catch

                End Try
              End If
            Catch

            End Try
          Next nLoop
        Catch

        End Try
      End If
      SetKHError(KHErrorCodes.ConnectionFailure, sMessage)
      Return Nothing
    Else
      Try
        'We only want to get the handler code once per execution - it should not change.  There should only be one user operating at any point
        If Not String.IsNullOrEmpty(msAzureEmailAddress) AndAlso String.IsNullOrEmpty(msAzureHandler) Then
          Dim sHandlerID As String = String.Empty
          Dim oDataset As DataSet = Nothing
          Dim oParam As OleDb.OleDbParameter = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
          oParam.Value = msAzureEmailAddress
          Dim parameters() As OleDb.OleDbParameter = {oParam}
          Dim bGotDataSet As Boolean = False
          Try
            If (bWithFetch) Then
              oDataset = FillDataSetWithoutTransaction(oConn, "[dbo].[ky_NETSPGetHandlerFromEmailAddress]", parameters)
              If (Not (oDataset Is Nothing)) Then
                If (oDataset.Tables IsNot Nothing) AndAlso (oDataset.Tables.Count > 0) AndAlso (oDataset.Tables(0).Rows IsNot Nothing) AndAlso (oDataset.Tables(0).Rows.Count > 0) Then
                  ' A DBNull HandlerCode makes CStr throw; the empty Catch then leaves the handler
                  ' unset.
                  sHandlerID = CStr(oDataset.Tables(0).Rows(0)("HandlerCode"))
                End If
                msAzureHandler = sHandlerID
              End If
            End If
            ' bGotDataSet marks a normal finish, and only then is the data set disposed.
            bGotDataSet = True
          Catch
          Finally
            If (bGotDataSet) AndAlso (oDataset IsNot Nothing) Then
              Try
                oDataset.Dispose()
              Catch

              End Try
            End If
            oDataset = Nothing
          End Try
        End If

      Catch

      End Try
      Call ClearKHError()
      ' From here any EvlavelConnection call returns oConn while it stays open. The handler
      ' lookup above receives oConn directly because moConn is not yet set at that point.
      moConn = oConn
      ' From here on, bExceptionOnOpen is reused as a "finished normally" flag that allows the
      ' temporary data sets to be disposed.
      bExceptionOnOpen = False
      If oConn Is Nothing Then
        SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string (2) - no connection for connection string: " + ClearSensitiveInfoFromConnectionString(msConnectionString))
      Else
        'we will now initialise the IsAzure flag at this point if it has not already been done
        'The code below relies exclusively on system tables.
        If mnIsAzure = 0 Then
          Dim oDS As DataSet = Nothing

          Try
            If bWithFetch Then
              ' The query returns one bit column: EngineEdition 5 maps to 1, and any other value
              ' or NULL maps to 0.
              oDS = FillDataSetFromStatementWithoutTransaction("SELECT ISNULL((SELECT CASE WHEN SERVERPROPERTY ('EngineEdition') = 5 THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END), CONVERT(BIT, 0)) AS [IsAzure]")
              If CBool(oDS.Tables(0).Rows(0)("IsAzure")) Then
                mnIsAzure = 2
              Else
                mnIsAzure = 1
              End If
            End If
            bExceptionOnOpen = True
          Catch
            mnIsAzure = 1
          Finally
            If (bExceptionOnOpen) AndAlso (oDS IsNot Nothing) Then
              Try
                oDS.Dispose()
              Catch

              End Try
            End If
            oDS = Nothing
          End Try
        End If


        'Let's set the connection guid 
        bExceptionOnOpen = False
        ' Looked up once per instance: Nothing means not yet tried, and an empty string means
        ' tried and no GUID-shaped value was found.
        If msConnectionGUID Is Nothing AndAlso (oConn IsNot Nothing) Then
          Dim oDS2 As DataSet = Nothing

          Try
            If bWithFetch Then
              ' context_info is read as 36 characters and kept only if it matches the GUID pattern
              ' built by replacing each 0 of the template with a hex-digit class; otherwise the
              ' column is an empty string.
              oDS2 = FillDataSetFromStatementWithoutTransaction("select CASE WHEN CONVERT(NVARCHAR(36), [context_info]) LIKE REPLACE(N'00000000-0000-0000-0000-000000000000', N'0', N'[0-9a-fA-F]')
                 THEN CONVERT(NVARCHAR(36), [context_info])
            ELSE N'' END AS [CONNECTIONGUID]
  from sys.sysprocesses where [spid] = @@SPID")
              msConnectionGUID = CStr(oDS2.Tables(0).Rows(0)("CONNECTIONGUID"))
            End If

            ' Queried only while no IP is known. If the function does not exist, the batch returns
            ' no result set, so Tables(0) throws and the Catch below handles it.
            If String.IsNullOrEmpty(msAzureIP) Then
              Dim sIPAddressStatement As String = "
IF EXISTS
  (SELECT TOP 1 1
     FROM sys.objects [SO]
    WHERE [SO].[name] = 'ky_NETFNGetConnectionIPAddress'
      AND [SO].[type] = 'FN')
BEGIN
  select [dbo].[ky_NETFNGetConnectionIPAddress](@@spid) AS [IPAddress]
END"
              If (bWithFetch) Then
                oDS2 = FillDataSetFromStatementWithoutTransaction(sIPAddressStatement)
                msAzureIP = CStr(oDS2.Tables(0).Rows(0)("IPAddress"))
              End If
            End If
            bExceptionOnOpen = True
          Catch
            ' The GUID is set to empty only if it was never assigned, so an IP lookup failure
            ' after a successful GUID read keeps that GUID.
            If msConnectionGUID Is Nothing Then
              msConnectionGUID = String.Empty
            End If
          Finally
            If (oDS2 IsNot Nothing) Then
              If bExceptionOnOpen Then
                Try
                  oDS2.Dispose()
                Catch

                End Try
              End If
              oDS2 = Nothing
            End If
          End Try
        End If

        Return oConn
      End If

    End If

  End Function


  ''' <summary>
  ''' Returns True for a tenant API without any check. Otherwise it goes through EvlavelConnection
  ''' with fetching, so calling it can open the connection and run the first-time lookups.
  ''' </summary>
  Public Function UsableConnection() As Boolean
    If Not String.IsNullOrEmpty(msTenantAPI) Then
      Return True
    End If
    Dim oConn As System.Data.OleDb.OleDbConnection = EvlavelConnection(True)
    If (oConn Is Nothing) Then
      Return False
    Else
      If (oConn.State <> ConnectionState.Open) Then
        Return False
      Else
        Return True
      End If
    End If
  End Function

  Public ReadOnly Property KC As String
    Get
      ' Recomputed on every read by passing the current msConnectionString through
      ' KDEncryption.Encrypt.
      Return KDEncryption.Encrypt(msConnectionString)
    End Get
  End Property

  ''' <summary>
  ''' The parameterless form always runs the follow-up lookups.
  ''' </summary>
  Friend Function EvlavelConnection() As System.Data.OleDb.OleDbConnection
    Return Me.EvlavelConnection(True)
  End Function

  Public Sub CloseConnection()
    ' The default close leaves the connection object undisposed.
    Me.CloseConnection(False)
  End Sub

  ''' <summary>
  ''' moConn is cleared either way, so the next EvlavelConnection opens a fresh connection. Dispose
  ''' is called only when bCanDispose is True.
  ''' </summary>
  Public Sub CloseConnection(ByVal bCanDispose As Boolean)
    If (Not moConn Is Nothing) Then
      Try
        moConn.Close()
      Catch ex As Exception

      End Try
      Try
        If bCanDispose Then
          moConn.Dispose()
        End If
      Catch ex As Exception

      End Try
      moConn = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Returns the live list that EvlavelConnection appends to. When the field is Nothing, a new
  ''' empty list is returned but not stored, so additions to it are lost.
  ''' </summary>
  Public Function ExceptionList() As System.Collections.Generic.List(Of System.Exception)
    If (moExceptionList Is Nothing) Then
      Return New System.Collections.Generic.List(Of System.Exception)
    Else
      Return moExceptionList
    End If
  End Function
  ''' <summary>
  ''' Returns the first table of the FillDataSet result, or Nothing when there is no set, no tables,
  ''' or an exception. bDisposeAllowed is set before each normal return, so the Finally disposes the
  ''' containing DataSet; after an exception it is left undisposed.
  ''' </summary>
  Public Function FillDataTable(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As DataTable
    Dim oDataset As DataSet = Nothing
    Dim bDisposeAllowed As Boolean = False
    Try
      oDataset = FillDataSet(procedureName, Nothing, bKeepConnectionOpen)
      If (oDataset IsNot Nothing) AndAlso (oDataset.Tables IsNot Nothing) AndAlso (oDataset.Tables.Count > 0) Then
        bDisposeAllowed = True
        Return oDataset.Tables(0)
      End If
      bDisposeAllowed = True
      Return Nothing
    Catch

      Return Nothing
    Finally
      If (oDataset IsNot Nothing) Then
        If bDisposeAllowed Then
          oDataset.Dispose()
        End If
      End If
      oDataset = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Same pattern as the overload above, passing the caller's parameters through.
  ''' </summary>
  Public Function FillDataTable(procedureName As String, parameters() As System.Data.OleDb.OleDbParameter, Optional bKeepConnectionOpen As Boolean = True) As DataTable
    Dim oDataset As DataSet = Nothing
    Dim bDisposeAllowed As Boolean = False
    Try
      oDataset = FillDataSet(procedureName, parameters, bKeepConnectionOpen)
      If (oDataset IsNot Nothing) AndAlso (oDataset.Tables IsNot Nothing) AndAlso (oDataset.Tables.Count > 0) Then
        bDisposeAllowed = True
        Return oDataset.Tables(0)
      End If
      bDisposeAllowed = True
      Return Nothing
    Catch

      Return Nothing
    Finally
      If (oDataset IsNot Nothing) Then
        If bDisposeAllowed Then
          oDataset.Dispose()
        End If
      End If
      oDataset = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Same first-table pattern, routed through FillDataSetWithoutTransaction with an explicit
  ''' connection-keeping choice.
  ''' </summary>
  Public Function FillDataTableWithoutTransaction(procedureName As String, parameters() As System.Data.OleDb.OleDbParameter, bKeepConnectionOpen As Boolean) As DataTable
    Dim oDataset As DataSet = Nothing
    Dim bDisposeAllowed As Boolean = False
    Try
      oDataset = FillDataSetWithoutTransaction(procedureName, parameters, bKeepConnectionOpen)
      If (oDataset IsNot Nothing) AndAlso (oDataset.Tables IsNot Nothing) AndAlso (oDataset.Tables.Count > 0) Then
        bDisposeAllowed = True
        Return oDataset.Tables(0)
      End If
      bDisposeAllowed = True
      Return Nothing
    Catch

      Return Nothing
    Finally
      If (oDataset IsNot Nothing) Then
        If bDisposeAllowed Then
          oDataset.Dispose()
        End If
      End If
      oDataset = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Keeps the connection open by default.
  ''' </summary>
  Public Function FillDataTableWithoutTransaction(procedureName As String, parameters() As System.Data.OleDb.OleDbParameter) As DataTable
    Return FillDataTableWithoutTransaction(procedureName, parameters, True)
  End Function
  ''' <summary>
  ''' No parameters, and the connection is kept open.
  ''' </summary>
  Public Function FillDataTableWithoutTransaction(procedureName As String) As DataTable
    Return FillDataTableWithoutTransaction(procedureName, Nothing, True)
  End Function

  ''' <summary>
  ''' Defaults: no parameters, and the connection stays open.
  ''' </summary>
  Public Function FillDataSet(ByVal procedureName As String) As DataSet
    Return Me.FillDataSet(procedureName, True)
  End Function
  Public Function FillDataSet(ByVal procedureName As String, ByVal bKeepConnectionOpen As Boolean) As DataSet
    Return Me.FillDataSet(procedureName, Nothing, bKeepConnectionOpen)
  End Function
  Public Function FillDataSet(procedureName As String, parameters() As System.Data.OleDb.OleDbParameter) As DataSet
    Return FillDataSet(procedureName, parameters, True)
  End Function
  ''' <summary>
  ''' With a tenant API, the call is posted to the web service inside a transaction. Web errors are
  ''' recorded with SetKHError. If no data set comes back, the code falls through to EvlavelConnection, which
  ''' returns Nothing while msTenantAPI is set, so the result is Nothing.
  ''' </summary>
  Public Function FillDataSet(procedureName As String, parameters() As System.Data.OleDb.OleDbParameter, bKeepConnectionOpen As Boolean) As DataSet
    If Not String.IsNullOrEmpty(msTenantAPI) Then
      Try
        Dim sURL As String = msTenantAPI
        ' Adds a slash only when the base does not end with one, so both forms produce the same
        ' route.
        If (sURL.Substring(sURL.Length - 1) <> "/") Then
          sURL += "/"
        End If
        sURL += "api/Procedure/ProcedureCall"
        'We presume that the backend is active. 
        Dim sSerializedParameters As String
        ' The duplicate check ignores case. A later parameter whose lowercased name has already
        ' been seen has its name cleared in place, which changes the caller's array before
        ' serialization; unnamed parameters are skipped.
        Dim oParameterHash As New Dictionary(Of String, System.Data.OleDb.OleDbParameter)
        If Not (parameters Is Nothing) Then
          For Each oP As System.Data.OleDb.OleDbParameter In parameters
            If Not String.IsNullOrEmpty(oP.ParameterName) Then
              If oParameterHash.ContainsKey(oP.ParameterName.ToLower) Then
                'we will make sure that we do not allow duplicate parameter names as that would mess things up.....
                oP.ParameterName = String.Empty
              Else
                oParameterHash.Add(oP.ParameterName.ToLower(), oP)
              End If
            End If
          Next
        End If
        ' The dictionary serves only the duplicate check above.
        oParameterHash = Nothing
        sSerializedParameters = KHOJWrap.ParameterHelper.SerializeParameters(parameters)
        ' The body holds the procedure name, the serialized parameters as a string, and
        ' RunInTransaction set to True.
        Dim sCommand As String = Newtonsoft.Json.JsonConvert.SerializeObject(New KHOJWrap.ProcedureCall() With {.Procedure = procedureName, .Parameters = sSerializedParameters, .RunInTransaction = True})
        '{"Procedure": "xxx", "Parameters": "yyy", "RunInTransaction": true}
        Dim sResult As String = String.Empty
        Dim oReq As System.Net.HttpWebRequest = Nothing
        Dim oStream As System.IO.Stream = Nothing
        Try
          ' The body is UTF-8, and ContentLength must equal the byte count written below.
          Dim bytData = System.Text.Encoding.UTF8.GetBytes(sCommand)
          oReq = TryCast(System.Net.WebRequest.Create(New Uri(sURL)), System.Net.HttpWebRequest)
          oReq.Method = "POST"
          ' Authenticates with the bearer token in msTenantAccessToken.
          oReq.Headers.Add("Authorization", "Bearer " + msTenantAccessToken)
          oReq.ContentType = "application/json"
          oReq.ContentLength = bytData.Length
          ' The request stream is closed before GetResponse so the whole body is sent first.
          oStream = oReq.GetRequestStream()
          oStream.Write(bytData, 0, bytData.Length)
          Call oStream.Close()
          Call oStream.Dispose()
          oStream = Nothing
          ' The entire response is read as one string. On a transport error sResult stays empty
          ' and the parsing below still runs.
          Using oWResponse As System.Net.WebResponse = oReq.GetResponse()
            oStream = oWResponse.GetResponseStream()
            Using oSR As New System.IO.StreamReader(oStream)
              sResult = oSR.ReadToEnd()
            End Using
            Call oWResponse.Close()
          End Using
        Catch ex As Exception
          'For now, we will allow the current system to be used if there is an exception
          Call SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
        Finally
          If oStream IsNot Nothing Then
            Try
              Call oStream.Close()
            Catch

            End Try
            Try
              Call oStream.Dispose()
            Catch

            End Try
            oStream = Nothing
          End If
          If oReq IsNot Nothing Then
            oReq = Nothing
          End If
        End Try
        ' When ReturnedData yields a result, output values are copied back into the caller's
        ' parameters before the data set is returned. Parse failures go to SetKHError, and control
        ' falls through to the database path.
        Dim oReturn As KHOJWrap.ProcedureReturn2
        Dim oDS As DataSet = Nothing
        Try
          oReturn = KHOJWrap.ParameterHelper.ReturnedData(sResult)
          If Not oReturn.result Is Nothing Then
            'this is what we now have to update the parameters with
            oReturn.result.UpdateParameterList(parameters)
            oDS = oReturn.result.ReturnedDataSet()
            Return oDS
          End If
          oDS = Nothing
        Catch ex As Exception
          Call SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
        End Try
        If Not oDS Is Nothing Then
          Return oDS
        End If
      Catch

      End Try
    End If
    ' The database path uses the parameterless EvlavelConnection, which always fetches.
    Dim oConn As System.Data.OleDb.OleDbConnection = EvlavelConnection()
    If (oConn Is Nothing) Then
      Return Nothing
    Else
      Dim bDisposeAllowed As Boolean = False
      Dim oDataset As DataSet = Nothing
      Try
        ' Passes the procedure name with empty statement text and the shared mnCommandTimeout; the
        ' statement method below passes the opposite pair.
        oDataset = Me.FillNonAdapterDataSet(oConn, procedureName, String.Empty, parameters, True, False, mnCommandTimeout)
        bDisposeAllowed = True
        Return oDataset
      Catch ex As Exception
        ' After an exception bDisposeAllowed stays False, so the Finally may close the connection
        ' but never disposes it.
        Return Nothing
      Finally
        ' Closing here leaves moConn set but closed. The next EvlavelConnection call then reports
        ' "Connection closed or broken", disposes it and opens a new one. For Azure servers that
        ' call also raises CheckInternetDown. The connection is disposed only when the fill
        ' returned.
        If Not bKeepConnectionOpen Then
          Try
            If (oConn IsNot Nothing) Then
              Call oConn.Close()
            End If
          Catch

          End Try
          If bDisposeAllowed AndAlso (Not (oConn Is Nothing)) Then
            Try
              Call oConn.Dispose()
            Catch

            End Try
          End If
          oConn = Nothing
        End If
      End Try
    End If
  End Function


  ''' <summary>
  ''' Uses the shared mnCommandTimeout.
  ''' </summary>
  Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, bWithFetch As Boolean, ByVal bKeepConnectionOpen As Boolean) As DataSet
    Return FillDataSetFromStatementWithoutTransaction(sSQL, mnCommandTimeout, bWithFetch, bKeepConnectionOpen)
  End Function

  Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, ByVal nTimeoutSeconds As Integer, ByVal bKeepConnectionOpen As Boolean) As DataSet
    ' bWithFetch defaults to True.
    Return FillDataSetFromStatementWithoutTransaction(sSQL, nTimeoutSeconds, True, bKeepConnectionOpen)
  End Function
  ''' <summary>
  ''' Runs raw SQL text instead of a named procedure, through the tenant API or the database, with
  ''' an explicit timeout.
  ''' </summary>
  Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, ByVal nTimeoutSeconds As Integer, bWithFetch As Boolean, ByVal bKeepConnectionOpen As Boolean) As DataSet
    If Not String.IsNullOrEmpty(msTenantAPI) Then
      Try
        Dim sURL As String = msTenantAPI
        If (sURL.Substring(sURL.Length - 1) <> "/") Then
          sURL += "/"
        End If
        sURL += "api/Procedure/ProcedureCall"
        'We presume that the backend is active. 
        Dim sSerializedParameters As String
        ' The SQL text is sent as one wide-string parameter of unlimited size (-1) to the fixed
        ' procedure [dbo].[KAAS_Execute], with RunInTransaction False.
        Dim oP As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("@Statement", System.Data.OleDb.OleDbType.VarWChar, -1)
        oP.Value = sSQL
        Dim parameters() As System.Data.OleDb.OleDbParameter = {oP}
        sSerializedParameters = KHOJWrap.ParameterHelper.SerializeParameters(parameters)
        Dim sCommand As String = Newtonsoft.Json.JsonConvert.SerializeObject(New KHOJWrap.ProcedureCall() With {.Procedure = "[dbo].[KAAS_Execute]", .Parameters = sSerializedParameters, .RunInTransaction = False})
        '{"Procedure": "xxx", "Parameters": "yyy", "RunInTransaction": true}
        Dim sResult As String = String.Empty
        Dim oReq As System.Net.HttpWebRequest = Nothing
        Dim oStream As System.IO.Stream = Nothing
        Try
          Dim bytData = System.Text.Encoding.UTF8.GetBytes(sCommand)
          oReq = TryCast(System.Net.WebRequest.Create(New Uri(sURL)), System.Net.HttpWebRequest)
          oReq.Method = "POST"
          oReq.Headers.Add("Authorization", "Bearer " + msTenantAccessToken)
          oReq.ContentType = "application/json"
          oReq.ContentLength = bytData.Length
          oStream = oReq.GetRequestStream()
          oStream.Write(bytData, 0, bytData.Length)
          Call oStream.Close()
          Call oStream.Dispose()
          oStream = Nothing
          Using oWResponse As System.Net.WebResponse = oReq.GetResponse()
            oStream = oWResponse.GetResponseStream()
            Using oSR As New System.IO.StreamReader(oStream)
              sResult = oSR.ReadToEnd()
            End Using
            Call oWResponse.Close()
          End Using
        Catch ex As Exception
          ' Unlike FillDataSet, a transport error here also logs the statement through LogError
          ' and returns Nothing at once, without falling back to the database.
          Call SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
          Try
            Call LogError(ex, sSQL)
          Catch

          End Try
          Return Nothing
        Finally
          If oStream IsNot Nothing Then
            Try
              Call oStream.Close()
            Catch

            End Try
            Try
              Call oStream.Dispose()
            Catch

            End Try
            oStream = Nothing
          End If
          If oReq IsNot Nothing Then
            oReq = Nothing
          End If
        End Try
        Dim oReturn As KHOJWrap.ProcedureReturn2
        Dim oDS As DataSet = Nothing
        Try
          ' Parsed the same way as in FillDataSet: output values go back into the single statement
          ' parameter, and parse errors fall through to the database path.
          oReturn = KHOJWrap.ParameterHelper.ReturnedData(sResult)
          If Not oReturn.result Is Nothing Then
            'this is what we now have to update the parameters with
            oReturn.result.UpdateParameterList(parameters)
            oDS = oReturn.result.ReturnedDataSet()
            Return oDS
          End If
          oDS = Nothing
        Catch ex As Exception
          Call SetKHError(KHErrorCodes.CommandFailure, ConvertHResultToHexString(ex.HResult) & vbNewLine & ex.Message)
        End Try
        If Not oDS Is Nothing Then
          Return oDS
        End If
      Catch

      End Try
    End If


    ' Passes bWithFetch on, so a caller using False gets a connection without the follow-up
    ' lookups being queried.
    Dim oConnection As System.Data.OleDb.OleDbConnection = Me.EvlavelConnection(bWithFetch)
    If (oConnection Is Nothing) Then
      Return Nothing
    Else
      Dim bDisposeAllowed As Boolean = False
      Dim ods As DataSet
      Try
        ' Statement text goes with an empty procedure name, no parameters and the caller's
        ' nTimeoutSeconds.
        ods = Me.FillNonAdapterDataSet(oConnection, String.Empty, sSQL, Nothing, False, False, nTimeoutSeconds)
        bDisposeAllowed = True
        Return ods
      Catch ex As Exception
        Return Nothing
      Finally
        ' Follows the same close-then-dispose rule as FillDataSet: closed when not kept open, and
        ' disposed only after a normal return.
        If Not bKeepConnectionOpen Then
          Try
            If (oConnection IsNot Nothing) Then
              Call oConnection.Close()
            End If
          Catch

          End Try
          If bDisposeAllowed AndAlso (Not (oConnection Is Nothing)) Then
            Try
              Call oConnection.Dispose()
            Catch

            End Try
          End If
          oConnection = Nothing
        End If
      End Try
    End If
  End Function
End Class
