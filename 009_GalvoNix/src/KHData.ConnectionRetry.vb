Partial Public Class KHData
#Region "Connection properties"

  ' Changed event handlers

  ' passage one: Connection information fundamentally required for Evlavel connections
  ' passage two: credentials, login handlers etc

  ' Invariant connection

  ' Exceptions

  ' New shared string to help unify GUID in server connection - create at connection time

  ' Generated from reading the information in SAM on the provider, local or Azure, server name, name etc...

  ''' <summary>
  ''' Builds and caches the shared connection string. It uses the Azure format when msDBType is
  ''' set and not "SQL", otherwise the SQL Server format. Returns False only when no provider is
  ''' available.
  ''' </summary>
  Private Function GetEvlavelConnectionString() As Boolean
    Dim bResult As Boolean

    ' Once a connection string has been built it is returned as is. Later changes to provider,
    ' server, credentials or msDBType have no effect here until msConnectionString is emptied
    ' again.
    If Not String.IsNullOrEmpty(msConnectionString) Then
      bResult = True
    Else
      Dim sConnString As String

      sConnString = String.Empty
      If Not String.IsNullOrEmpty(msProvider) Then
        sConnString = msProvider
      Else
        sConnString = GetSQLConnectionProvider()
        msProvider = sConnString
      End If

      ' An empty provider leaves msConnectionString empty, so TryConnection and
      ' EvlavelConnectionRetry refuse to connect.
      If String.IsNullOrEmpty(sConnString) Then
        ' Failed
        bResult = False
      ElseIf (Not String.IsNullOrEmpty(KHData.msDBType) AndAlso (
                  (KHData.msDBType <> "SQL") Or (KHData.msDBType = "AzureSQL")
                  )) Then
        ' Azure connection
        msConnectionString = String.Format("Provider=" + msProvider +
          ";Server=tcp:{3}{4};Initial Catalog={2};Persist Security Info=True;User ID={1};Password={0};MultipleActiveResultSets=True;Encrypt=True;TrustServerCertificate=False;Connection Timeout=30;Pooling=True;",
          msAzureDBUserPwd, msAzureDBUserName, msAzureDBName, msAzureServer, msAzurePort)

        ' Each SAM write has its own Try so one failure does not stop the others. Writes happen
        ' only when both server and database name are known.
        If Not String.IsNullOrEmpty(msAzureServer) And Not String.IsNullOrEmpty(msAzureDBName) Then
          Try
            SetSAMValue("database", "server", msAzureServer)
          Catch ex As Exception
          End Try
          Try
            SetSAMValue("database", "database", msAzureDBName)
          Catch ex As Exception
          End Try
          Try
            SetSAMValue("database", "usealt", "1")
          Catch ex As Exception
          End Try
        End If
        ' Raised whether or not any SAM value was written.
        RaiseEvent SAMChanged()

        bResult = True
      Else
        ' SQL server connection
        msConnectionString = "Provider=" + msProvider + ";" +
          "Server=" + msEvlavelServer

        ' The port is joined to the server with a comma, SQL Server's host,port form.
        If Not String.IsNullOrEmpty(msEvlavelPort) Then
          msConnectionString += "," + msEvlavelPort
        End If
        If Not String.IsNullOrEmpty(msDBType) AndAlso (
                msDBType = "SQL") Then
          msConnectionString += msPersistSecurityInfo
        End If

        msConnectionString +=
          ";Database=" + msGalvoNixbase + ";"

        If mbWindowsLogon Then
          ' Assume that we connect with integrated security if no connection
          ' string is defined
          msConnectionString +=
            "Trusted_Connection=Yes;"
        Else
          msConnectionString +=
            "Uid=" + msEvlavelUser + ";" +
            "Pwd=" + msEvlavelPassword + ";"
        End If

        Try
          ' Add trust server certificate true
          Dim sTrustedCertificate As String = GetSAMValue("database", "TrustedCertificate")
          ' A missing setting means False. A value CBool cannot parse throws, is swallowed, and
          ' no trust flag is added.
          If String.IsNullOrEmpty(sTrustedCertificate) Then
            sTrustedCertificate = "False"
          End If
          If CBool(sTrustedCertificate) Then
            msConnectionString += "Trust Server Certificate=True;"
          End If
        Catch

        End Try

        ' IndexOf = 0 means the provider name starts with that text, ignoring case. MARS is
        ' added only for these providers.
        If msProvider.IndexOf("MSOLEDBSQL", 0, StringComparison.InvariantCultureIgnoreCase) = 0 _
            Or msProvider.IndexOf("SQLNCLI", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
          msConnectionString += "MARS Connection=True;"
        End If

        bResult = True
      End If
    End If

    Return bResult
  End Function

  ''' <summary>
  ''' Set when a connection attempt fails after the server reported a client IP.
  ''' </summary>
  Public ReadOnly Property AzureError() As String
    Get
      Return msAzureError
    End Get
  End Property

  ''' <summary>
  ''' Taken from a connection error message or from ky_NETFNGetConnectionIPAddress when that
  ''' function exists.
  ''' </summary>
  Public ReadOnly Property AzureIP() As String
    Get
      Return msAzureIP
    End Get
  End Property

  ''' <summary>
  ''' Try to establish a temporary connection
  ''' </summary>
  ''' <returns></returns>
  Friend Function TryConnection() As Boolean
    Dim bResult As Boolean
    Dim bDispose As Boolean
    Dim oConn As OleDb.OleDbConnection

    bDispose = False
    If String.IsNullOrEmpty(msConnectionString) Then
      bResult = False
      Return bResult
    ElseIf msConnectionString.IndexOf("tcp:;") > -1 Then
      bResult = False
      Return bResult
    End If

    oConn = Nothing
    Try
      oConn = New OleDb.OleDbConnection
      oConn.ConnectionString = msConnectionString
      ReopenConnection(oConn)
      ' bDispose becomes True only when ReopenConnection returned without throwing. The Finally
      ' disposes only in that case.
      bDispose = True

      bResult = True
    Catch oException As Exception
      If oException.Message IsNot Nothing AndAlso oException.Message.IndexOf("IP address '") > -1 Then
        ' Extract the possible hidden IP address
        Try
          Dim sText As String

          sText = String.Empty
          ' The offset 12 is the length of "IP address '", so sText starts just after the
          ' opening quote. The next line cuts it at the closing quote. For "...IP address
          ' 'a.b.c.d' is not..." this yields "a.b.c.d".
          sText = oException.Message.Substring(oException.Message.IndexOf("IP address '") + 12)
          sText = sText.Substring(0, sText.IndexOf("'"))
          ' FullReset runs only when an IP was already recorded and the new one differs. The
          ' first IP seen is simply stored.
          If Not String.IsNullOrEmpty(msAzureIP) AndAlso msAzureIP <> sText Then
            ' Reset the SAM connection to try again with the new corrected connection string
            FullReset(True)
          End If
          msAzureIP = sText
        Catch

        End Try
      End If
      bResult = False
    Finally
      If oConn IsNot Nothing Then
        Try
          If oConn.State = ConnectionState.Open Then
            oConn.Close()
          End If
        Catch

        End Try

        Try
          If bDispose Then
            oConn.Dispose()
          End If
        Catch
        End Try
        oConn = Nothing
      End If
    End Try
    Return bResult
  End Function

  ''' <summary>
  ''' Returns moConn while it is open. Otherwise it opens a new connection, records the server
  ''' type, connection GUID, IP and handler, and returns it. Returns Nothing on failure with the
  ''' KH error set.
  ''' </summary>
  Public Function EvlavelConnectionRetry() As OleDb.OleDbConnection
    If moConn IsNot Nothing Then

      Dim sResolvedServer As String = String.Empty
      If Not String.IsNullOrEmpty(msEvlavelServer) Then
        ' Attempt a name resolution process (DNS) to verify connectivity
        Dim oGetHostEntryTask As Threading.Tasks.Task(Of System.Net.IPHostEntry) = Nothing
        Try
          Dim sEvlavelServer As String = msEvlavelServer
          ' "HOST\INSTANCE" is resolved as "HOST".
          If sEvlavelServer.IndexOf("\") > -1 Then
            ' Remove the Instance name for name resolution otherwise we will be waiting for 30 seconds
            ' for the network to timeout, which it doesn't really bother doing.
            sEvlavelServer = sEvlavelServer.Substring(0, sEvlavelServer.IndexOf("\"))
          End If
          ' Make an asynchronous DNS request - launch the async request
          oGetHostEntryTask = System.Net.Dns.GetHostEntryAsync(sEvlavelServer)
          ' DNS gets 3000 ms. On timeout sResolvedServer stays empty and the connection is treated as
          ' unreachable.
          If Not oGetHostEntryTask.Wait(3000) Then
            ' failure to resolve, so probably we have lost network connectivity
            sResolvedServer = String.Empty
          Else
            ' The call succeeded, so get the resolved server name
            sResolvedServer = oGetHostEntryTask.Result.HostName
          End If
        Catch
        Finally
          If Not String.IsNullOrEmpty(sResolvedServer) Then
            If oGetHostEntryTask IsNot Nothing AndAlso oGetHostEntryTask.IsCompleted Then
              oGetHostEntryTask.Dispose()
            End If
          End If
          oGetHostEntryTask = Nothing
        End Try
      Else
        ' With no server name, a non-empty marker lets the open-state check below still run.
        sResolvedServer = "."
      End If

      If Not String.IsNullOrEmpty(sResolvedServer) Then

        ' An open connection is returned untouched and no reopen is attempted.
        If moConn.State = ConnectionState.Open Then
          ' Don't touch the existing connection
          ClearKHError()
          Return moConn
        Else
          ' Connection is broken - need to reopen the connection
          SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken")
          Try
            moConn.Close()
          Catch ex As Exception
            moExceptionList.Add(ex)
          End Try
          Try
            moConn.Dispose()
          Catch ex As Exception
            moExceptionList.Add(ex)
          End Try
          Try
            moConn = Nothing
          Catch ex As Exception
            moExceptionList.Add(ex)
          End Try
        End If
      Else
        ' No server ip to connect to
        moConn = Nothing
        ' Unresolvable server: moConn is dropped and no reconnection is attempted.
        Return Nothing
      End If
    ElseIf msDBType = "SQL" Then
      ' This is most likely the case where the user has chosen SQL server auth and did not provide a password
      ' or provided the wrong password.
      SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
    Else
      ' Most likely the problem is that no-one logged into CW in the morning in sync mode
      SetKHError(KHErrorCodes.ConnectionFailure, "Unable to connect to the database. Have you logged in to Evlavel 365?")
    End If

    ' This point is reached when moConn was never set or was broken and has just been dropped. A
    ' fresh connection is built from msConnectionString.
    Dim bFailed As Boolean
    Dim bDispose As Boolean
    Dim oConn As OleDb.OleDbConnection

    bDispose = False
    If String.IsNullOrEmpty(msConnectionString) Then
      SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string - Connection String is empty")
      Return Nothing
    ElseIf msConnectionString.IndexOf("tcp:;") > -1 Then
      SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string - no connection is possible, empty tcp")
      Return Nothing
    End If

    oConn = Nothing
    bFailed = False
    Try
      ' The error is set before the attempt and only cleared once a connection opens, so any
      ' failure leaves it in place.
      If msDBType = "SQL" Then
        SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string")
      Else
        SetKHError(KHErrorCodes.ConnectionFailure, "Unable to connect to the database. Have you logged in to Evlavel 365?")
      End If
      oConn = New OleDb.OleDbConnection
      oConn.ConnectionString = msConnectionString
      ReopenConnection(oConn)
      bDispose = True
    Catch oException As Exception
      If oException.Message IsNot Nothing AndAlso oException.Message.IndexOf("IP address '") > -1 Then
        ' Extract the possible hidden IP address
        Try
          Dim sText As String

          sText = String.Empty
          sText = oException.Message.Substring(oException.Message.IndexOf("IP address '") + 12)
          sText = sText.Substring(0, sText.IndexOf("'"))
          If Not String.IsNullOrEmpty(msAzureIP) AndAlso msAzureIP <> sText Then
            ' Reset the SAM connection to try again with the new corrected connection string
            FullReset(True)
          End If
          msAzureIP = sText
        Catch

        End Try
      End If
      ' A non-empty msAzureIP means the server answered with the client IP. It may also be left
      ' over from an earlier attempt.
      If Not String.IsNullOrEmpty(msAzureIP) Then
        ' We reached the server but were not authorised
        msAzureError = "Client is not authorised to access the database"
      End If
      moExceptionList.Add(oException)
      bFailed = True
    End Try

    If bFailed Then
      Try
        If oConn IsNot Nothing Then
          Try
            If oConn.State = ConnectionState.Open Then
              oConn.Close()
            End If
          Catch

          End Try

          Try
            If bDispose Then
              oConn.Dispose()
            End If
          Catch
          End Try
        End If
      Catch ex As Exception

      End Try
      oConn = Nothing
    End If

    If oConn Is Nothing Then
      If String.IsNullOrEmpty(msConnectionString) Then
        msConnectionString = String.Empty
      End If

      Dim sError As String
      sError = String.Empty
      sError = "Invalid connection string - no connection for connection string: " + ClearSensitiveInfoFromConnectionString(msConnectionString)
      ' Every exception collected so far is appended, including ones from earlier calls, since
      ' nothing here clears moExceptionList.
      If moExceptionList IsNot Nothing Then
        Try
          Dim nCount As Integer

          nCount = moExceptionList.Count
          For nIterator As Integer = 0 To nCount - 1
            Dim oException As Exception = Nothing
            Try
              oException = moExceptionList(nIterator)
              If oException IsNot Nothing Then
                Try
                  sError = sError + vbNewLine + oException.Message
                Catch

                End Try
              End If
            Catch

            End Try
          Next
        Catch
        End Try
      End If
      SetKHError(KHErrorCodes.ConnectionFailure, sError)
      Return Nothing
    Else

      Try
        ' The handler lookup runs while an email is known and no handler is stored. An empty
        ' result stores "" and allows a later retry. A Nothing DataSet stores nothing.
        If Not String.IsNullOrEmpty(msAzureEmailAddress) AndAlso String.IsNullOrEmpty(msAzureHandler) Then

          Dim sHandler As String = String.Empty

          Dim oInfoDS As DataSet = Nothing
          bDispose = False
          Dim oParams(0) As OleDb.OleDbParameter
          Dim oParam As OleDb.OleDbParameter

          oParam = New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
          oParam.Value = msAzureEmailAddress
          oParams(0) = oParam

          Try
            ' Handler reading is pre-encrypted
            oInfoDS = FillDataSetWithoutTransaction(oConn, "[dbo].[ky_NETSPGetHandlerFromEmailAddress]", oParams)
            bDispose = True
          Catch
          End Try
          If oInfoDS IsNot Nothing Then
            If oInfoDS.Tables IsNot Nothing _
                AndAlso oInfoDS.Tables.Count > 0 _
                AndAlso oInfoDS.Tables(0).Rows IsNot Nothing _
                AndAlso oInfoDS.Tables(0).Rows.Count > 0 Then

              ' A DBNull HandlerCode makes CStr throw. The outer Catch swallows it and
              ' msAzureHandler stays unchanged.
              sHandler = CStr(oInfoDS.Tables(0).Rows(0).Item("HandlerCode"))
            End If

            Try
              If bDispose Then
                oInfoDS.Dispose()
              End If
            Catch
            End Try
            oInfoDS = Nothing

            msAzureHandler = sHandler
          End If

        End If
      Catch

      End Try

      ClearKHError()

      moConn = oConn
      If oConn Is Nothing Then
        SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string (2) - no connection for connection string: " + ClearSensitiveInfoFromConnectionString(msConnectionString))
      Else
        ' Determine if we're talking to an Azure SQL server or a local SQL server
        If mnIsAzure = 0 Then
          bDispose = False
          Dim oInfoDS As DataSet = Nothing
          Dim sStatement As String
          sStatement = "SELECT ISNULL((SELECT CASE WHEN SERVERPROPERTY ('EngineEdition') = 5 THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END), CONVERT(BIT, 0)) AS [IsAzure]"
          Try
            oInfoDS = FillDataSetFromStatementWithoutTransaction(sStatement)
            If CBool(oInfoDS.Tables(0).Rows(0).Item("IsAzure")) Then
              mnIsAzure = 2
            Else
              mnIsAzure = 1
            End If
            bDispose = True
          Catch
            ' We default to treat it as a SQL local
            mnIsAzure = 1
          Finally
            If oInfoDS IsNot Nothing Then
              Try
                If bDispose Then
                  oInfoDS.Dispose()
                End If
              Catch
              End Try
              oInfoDS = Nothing
            End If
          End Try
        End If

        ' This runs only while msConnectionGUID is Nothing. A failure before the GUID is read sets
        ' it to String.Empty, so the lookup is not repeated for this shared value.
        If msConnectionGUID Is Nothing Then
          bDispose = False
          If oConn IsNot Nothing Then
            Dim oGuidDS As DataSet = Nothing
            Try
              Dim sStatement As String
              ' CONNECTIONGUID is kept only if context_info, read as 36 characters, matches a
              ' GUID pattern where each 0 becomes [0-9a-fA-F]. Otherwise it is an empty string.
              sStatement = "select CASE WHEN CONVERT(NVARCHAR(36), [context_info]) LIKE REPLACE(N'00000000-0000-0000-0000-000000000000', N'0', N'[0-9a-fA-F]')
                 THEN CONVERT(NVARCHAR(36), [context_info])
            ELSE N'' END AS [CONNECTIONGUID]
  from sys.sysprocesses where [spid] = @@SPID"
              oGuidDS = FillDataSetFromStatementWithoutTransaction(sStatement)
              msConnectionGUID = CStr(oGuidDS.Tables(0).Rows(0).Item("CONNECTIONGUID"))

              If String.IsNullOrEmpty(msAzureIP) Then
                ' If we have no ip, then grab it from the ky_NETFNGetConnectionIPAddress function, if it exists
                Dim sIPAddressStatement As String =
"
IF EXISTS
  (SELECT TOP 1 1
     FROM sys.objects [SO]
    WHERE [SO].[name] = 'ky_NETFNGetConnectionIPAddress'
      AND [SO].[type] = 'FN')
BEGIN
  select [dbo].[ky_NETFNGetConnectionIPAddress](@@spid) AS [IPAddress]
END"
                oGuidDS = FillDataSetFromStatementWithoutTransaction(sIPAddressStatement)
                ' When the function does not exist the batch selects nothing, so indexing
                ' Tables(0) throws. The Catch then keeps the GUID just read.
                msAzureIP = CStr(oGuidDS.Tables(0).Rows(0).Item("IPAddress"))
              End If

              bDispose = True
            Catch
              If msConnectionGUID Is Nothing Then
                msConnectionGUID = String.Empty
              End If
            Finally
              If oGuidDS IsNot Nothing Then
                Try
                  If bDispose Then
                    oGuidDS.Dispose()
                  End If
                Catch
                End Try
                oGuidDS = Nothing
              End If
            End Try
          End If
        End If

        Return oConn
      End If
    End If

  End Function

#End Region

End Class
