' Keeps per-process session state for KHData in shared fields and resolves each piece lazily:
' assembly identity and bitness, a debug flag, whether the database is Azure SQL, and the current
' handler code. The handler code comes from SetCurrentHandler, the CurrentHandlerCode property or
' the GetCurrentHandler event. Each change is persisted through SaveAPIHandler in API mode. In
' direct-database mode it drives a context statement and a single logon-log insert.
' FillNonAdapterDataSet runs a query or stored procedure on a caller-supplied OleDb connection,
' either inline or on a Task bounded by the timeout. The remaining members track error state,
' rewrite or scrub connection strings, and report connection presence.
Imports GalvoNix.KDCommon

Partial Public Class KHData
    Implements IDisposable
    ''' <summary>
    ''' Resolves a caller identity once and caches it in msAssemblyName. Four sources are tried in
    ''' order: the entry assembly's full name, the main module's file version, the calling
    ''' assembly's full name, and the executing assembly's full name. Each source's exceptions are
    ''' swallowed so the next one is tried. If all four fail, a fixed message is cached so later
    ''' reads skip the lookups. If the file version is Nothing, Nothing is returned and the cache
    ''' stays empty, so the next read tries again.
    ''' </summary>
    Private Shared ReadOnly Property AssemblyName() As String
        Get
            If msAssemblyName Is Nothing Then

                Dim oThisAssembly As System.Reflection.Assembly = Nothing
                Dim oProcess As Process = Nothing

                Try
                    ' GetEntryAssembly can return Nothing, for example when the process was
                    ' started from unmanaged code; the If below then lets control fall through to
                    ' the process lookup.
                    oThisAssembly = System.Reflection.Assembly.GetEntryAssembly
                    If oThisAssembly IsNot Nothing Then
                        msAssemblyName = oThisAssembly.FullName
                        Return msAssemblyName
                    End If
                Catch ex As Exception
                Finally
                    If oThisAssembly IsNot Nothing Then
                        oThisAssembly = Nothing
                    End If
                End Try

                Try
                    oProcess = System.Diagnostics.Process.GetCurrentProcess()
                    If Not oProcess Is Nothing AndAlso Not oProcess.MainModule Is Nothing Then
                        ' On this path the cached value is a file version string rather than an
                        ' assembly full name.
                        msAssemblyName = oProcess.MainModule.FileVersionInfo.FileVersion
                        Return msAssemblyName
                    End If
                Catch ex As Exception
                Finally
                    If Not oProcess Is Nothing Then
                        Try
                            ' The Process object is disposed even when MainModule access throws,
                            ' and a failing Dispose is ignored so the fallbacks still run.
                            oProcess.Dispose()
                        Catch ex2 As Exception

                        End Try
                        oProcess = Nothing
                    End If
                End Try

                Try
                    oThisAssembly = System.Reflection.Assembly.GetCallingAssembly()
                    msAssemblyName = oThisAssembly.FullName
                    Return msAssemblyName
                Catch ex As Exception
                Finally
                    If oThisAssembly IsNot Nothing Then
                        oThisAssembly = Nothing
                    End If
                End Try

                Try
                    oThisAssembly = System.Reflection.Assembly.GetExecutingAssembly()
                    msAssemblyName = oThisAssembly.FullName
                    Return msAssemblyName
                Catch ex As Exception
                Finally
                    If oThisAssembly IsNot Nothing Then
                        oThisAssembly = Nothing
                    End If
                End Try

                msAssemblyName = "Unable to retrieve. See ProgramName"
            End If
            Return msAssemblyName
        End Get
    End Property
    ''' <summary>
    ''' Computed on the first read and then cached. Environment.Is64BitProcess describes the running
    ''' process, so a 32-bit process on a 64-bit OS reports "32bit".
    ''' </summary>
    Private Shared ReadOnly Property AssemblyBitness() As String
        Get
            If msAssemblyBitness Is Nothing Then
                If Environment.Is64BitProcess Then
                    msAssemblyBitness = "64bit"
                Else
                    msAssemblyBitness = "32bit"
                End If
            End If
            Return msAssemblyBitness
        End Get
    End Property


    ''' <summary>
    ''' Tri-state backing field: 0 means never set, 1 means True, 2 means False. The first read of
    ''' an unset flag pins it to 2, so only an explicit set to True makes it return True.
    ''' </summary>
    Private Shared Property IsDebugMode() As Boolean
        Get
            If mnIsDebugMode = 0 Then
                mnIsDebugMode = 2
                Return False
            ElseIf mnIsDebugMode = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value = True Then
                mnIsDebugMode = 1
            Else
                mnIsDebugMode = 2
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads only the cached result of IsThisAnAzureDb and runs no query. It is False until that
    ''' property has detected Azure (state 2), and also after a negative or failed detection (state
    ''' 1).
    ''' </summary>
    Public Shared ReadOnly Property IsAzureDatabase() As Boolean
        Get
            If mnIsAzure = 2 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Queries the server only while mnIsAzure is 0; after that the cached state answers, so the
    ''' round trip happens once until FullReset(True) sets the state back to 0.
    ''' </summary>
    Public ReadOnly Property IsThisAnAzureDb() As Boolean
        Get
            If mnIsAzure = 0 Then
                Dim bIsAzure As Boolean

                Dim oDs As DataSet = Nothing
                Dim bOkayToDispose As Boolean = False
                Try
                    bIsAzure = False

                    ' The state is marked "checked, not Azure" before the query runs, so an
                    ' exception, an empty result or an unreadable value all leave 1 and the query
                    ' is not repeated.
                    mnIsAzure = 1

                    ' SERVERPROPERTY('EngineEdition') returns 5 on Azure SQL Database. ISNULL
                    ' turns a NULL from an unknown property into bit 0, so a row is always
                    ' returned.
                    Dim sStatement As String = "SELECT ISNULL((SELECT CASE WHEN SERVERPROPERTY ('EngineEdition') = 5 THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END), CONVERT(BIT, 0)) AS [IsAzure]"

                    oDs = FillDataSetFromStatementWithoutTransaction(sStatement)

                    ' Each link of the result chain is checked before indexing, so a missing
                    ' table, row or IsAzure column leaves the answer False instead of throwing.
                    If Not oDs Is Nothing AndAlso Not oDs.Tables Is Nothing AndAlso oDs.Tables.Count > 0 AndAlso Not oDs.Tables(0).Rows Is Nothing AndAlso oDs.Tables(0).Rows.Count > 0 AndAlso oDs.Tables(0).Columns.Contains("IsAzure") Then
                        Try
                            ' A value CBool cannot convert is swallowed here, so the result stays
                            ' not-Azure.
                            If CBool(oDs.Tables(0).Rows(0)("IsAzure")) Then
                                bIsAzure = True
                                mnIsAzure = 2
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    ' The flag is set only when the Try body completes, so the DataSet is disposed
                    ' only on that path; after an exception the reference is just released.
                    bOkayToDispose = True

                Catch ex As Exception
                    bIsAzure = False
                    mnIsAzure = 1

                Finally
                    If Not oDs Is Nothing Then
                        Try
                            If bOkayToDispose Then
                                oDs.Dispose()
                            End If
                        Catch ex As Exception
                        End Try
                        oDs = Nothing
                    End If
                End Try

                Return bIsAzure

            ElseIf mnIsAzure = 2 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Shared ReadOnly Property AzureHandlerCode() As String
        Get
            Return msAzureHandler
        End Get
    End Property

    Public Shared ReadOnly Property AzureEmailAddress() As String
        Get
            Return msAzureEmailAddress
        End Get
    End Property

    ''' <summary>
    ''' Clears only the connection-related cache and leaves the stored login details in place.
    ''' </summary>
    Public Shared Sub FullReset()
        FullReset(False)
    End Sub

    ''' <summary>
    ''' The connection string, master value, connection info and Azure error are always cleared.
    ''' With bWithLoginDetails the server, database and credentials are cleared too, along with the
    ''' database type, handler, email and moSamValues. Azure detection goes back to 0 so the next
    ''' IsThisAnAzureDb call queries again. msCurrentHandlerCode and mbLoggedOn are not touched in
    ''' either case.
    ''' </summary>
    Public Shared Sub FullReset(bWithLoginDetails As Boolean)
        msAzureMaster = Nothing


        msConnectionString = Nothing
        moConnectionInfo = Nothing
        msAzureError = String.Empty
        If bWithLoginDetails Then
            msAzureServer = String.Empty
            msAzureDBName = String.Empty
            msAzureDBUserName = String.Empty
            msAzureDBUserPwd = String.Empty
            msDBType = String.Empty
            mnIsAzure = 0
            msAzureHandler = String.Empty
            msAzureEmailAddress = String.Empty
            moSamValues = Nothing
        End If
    End Sub

    Public Shared Event AzureAuthentication As AzureAuthenticationEventHandler
    Public Shared Event AzureHandler As AzureHandlerEventHandler
    Public Shared Event IPChanged As IPChangedEventHandler

    ''' <summary>
    ''' Each read runs KDEncryption.Encrypt on the stored field again; nothing is cached.
    ''' </summary>
    Public ReadOnly Property Evlavel() As String
        Get
            Return KDEncryption.Encrypt(msEvlavelUser)
        End Get
    End Property

    Public ReadOnly Property TDF() As String
        Get
            Return KDEncryption.Encrypt(msEvlavelPassword)
        End Get
    End Property


    ''' <summary>
    ''' Writes the code into both the current-handler and Azure-handler fields, so the
    ''' CurrentHandlerCode getter's fallback sees the same value. Unlike the instance setter, it
    ''' accepts empty or Nothing and runs no context statement or logon log.
    ''' </summary>
    Public Shared Sub SetCurrentHandler(sHandlerCode As String)
        msCurrentHandlerCode = sHandlerCode

        msAzureHandler = sHandlerCode

        SaveAPIHandler()
    End Sub
    ''' <summary>
    ''' Persists the tenant API, access token and handler code to roaming values, encrypted, in API
    ''' mode only. It does nothing unless both the tenant API and the token are non-empty.
    ''' </summary>
    Friend Shared Sub SaveAPIHandler()

        If Not UseAPI Then
            Return
        End If

        If String.IsNullOrEmpty(msTenantAPI) OrElse String.IsNullOrEmpty(msTenantAccessToken) Then
            Return
        End If

        ' Each value is written only when it differs from the last saved copy, so repeated calls
        ' with unchanged values write nothing. VB string equality treats Nothing and "" as equal,
        ' so going from never-saved to empty causes no write either.
        If Not msSavedTenantAPI = msTenantAPI Then
            SetRoamingValue("RU", KDEncryption.Encrypt(msTenantAPI))
            msSavedTenantAPI = msTenantAPI
        End If

        If Not msSavedTenantAccessToken = msTenantAccessToken Then
            SetRoamingValue("RV", KDEncryption.Encrypt(msTenantAccessToken))
            msSavedTenantAccessToken = msTenantAccessToken
        End If

        If Not msSavedCurrentHandlerCode = msCurrentHandlerCode Then
            SetRoamingValue("RW", KDEncryption.Encrypt(msCurrentHandlerCode))
            msSavedCurrentHandlerCode = msCurrentHandlerCode
        End If

    End Sub

    ''' <summary>
    ''' When a handler code is already held, the getter returns it at once with no database work.
    ''' Otherwise it first adopts msAzureHandler. If that is also empty, it raises GetCurrentHandler
    ''' and checks the field again afterwards.
    ''' </summary>
    Public Property CurrentHandlerCode() As String
        Get
            If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                If Not String.IsNullOrEmpty(msAzureHandler) Then
                    msCurrentHandlerCode = msAzureHandler

                    ' Persisted before any statement runs, so a failing statement does not stop
                    ' the API values being saved.
                    SaveAPIHandler()

                    Dim sStatement As String = String.Empty

                    sStatement = ""

                    ' The context statement is built only in direct-database mode. Single quotes
                    ' are doubled for the SQL literal, so a code such as O'Neil is inserted as
                    ' O''Neil.
                    If Not String.IsNullOrEmpty(msCurrentHandlerCode) AndAlso Not UseAPI Then
                        sStatement = SetHandlerContextInfo.Replace("%01", msCurrentHandlerCode.Replace("'", "''"))
                    End If

                    If Not String.IsNullOrEmpty(sStatement) Then
                        ExecuteStatement(sStatement, 5, True)
                    End If

                    sStatement = String.Empty
                    ' mbLoggedOn is set before the insert is attempted. A failed logon log is
                    ' therefore not retried, and the log is written at most once while the flag
                    ' stays True.
                    If Not mbLoggedOn AndAlso Not String.IsNullOrEmpty(msCurrentHandlerCode) Then
                        mbLoggedOn = True
                        Try
                            ' Placeholders %01 to %07 are replaced in order: connection GUID,
                            ' assembly path, assembly name, bitness, handler code, machine name,
                            ' and application name (or CKFallBack when no application name is
                            ' set).
                            sStatement = WriteLogonLog.Replace("%01", msConnectionGUID)
                            sStatement = sStatement.Replace("%02", AssemblyPath.Replace("'", "''"))
                            sStatement = sStatement.Replace("%03", AssemblyName.Replace("'", "''"))
                            sStatement = sStatement.Replace("%04", AssemblyBitness.Replace("'", "''"))
                            sStatement = sStatement.Replace("%05", msCurrentHandlerCode.Replace("'", "''"))
                            Try
                                ' Environment.MachineName throws when the name cannot be read; the
                                ' placeholder is then emptied so the rest of the statement can
                                ' still be built.
                                sStatement = sStatement.Replace("%06", Environment.MachineName.Replace("'", "''"))
                            Catch ex As Exception
                                sStatement = sStatement.Replace("%06", String.Empty)
                            End Try
                            If Not String.IsNullOrEmpty(msApplicationName) Then
                                sStatement = sStatement.Replace("%07", msApplicationName.Replace("'", "''"))
                            Else
                                sStatement = sStatement.Replace("%07", CKFallBack)
                            End If
                            If Not String.IsNullOrEmpty(sStatement) Then
                                ExecuteStatement(sStatement, 5, True)
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                    Return msCurrentHandlerCode
                Else
                    ' After the event, the field is checked again. If it is still empty, "" is
                    ' returned and no statements run, so a later read raises the event again.
                    RaiseEvent GetCurrentHandler(msCurrentHandlerCode)
                    Dim sStatement As String = String.Empty

                    If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                        Return ""
                    Else
                        sStatement = ""

                        If Not String.IsNullOrEmpty(msCurrentHandlerCode) AndAlso Not UseAPI Then
                            sStatement = SetHandlerContextInfo.Replace("%01", msCurrentHandlerCode.Replace("'", "''"))
                        End If

                        If Not String.IsNullOrEmpty(sStatement) Then
                            ExecuteStatement(sStatement, 5, True)
                        End If

                        sStatement = String.Empty
                        If Not mbLoggedOn AndAlso Not String.IsNullOrEmpty(msCurrentHandlerCode) Then
                            mbLoggedOn = True
                            Try
                                sStatement = WriteLogonLog.Replace("%01", msConnectionGUID)
                                sStatement = sStatement.Replace("%02", AssemblyPath.Replace("'", "''"))
                                sStatement = sStatement.Replace("%03", AssemblyName.Replace("'", "''"))
                                sStatement = sStatement.Replace("%04", AssemblyBitness.Replace("'", "''"))
                                sStatement = sStatement.Replace("%05", msCurrentHandlerCode.Replace("'", "''"))
                                Try
                                    sStatement = sStatement.Replace("%06", Environment.MachineName.Replace("'", "''"))
                                Catch ex As Exception
                                    sStatement = sStatement.Replace("%06", String.Empty)
                                End Try
                                If Not String.IsNullOrEmpty(msApplicationName) Then
                                    sStatement = sStatement.Replace("%07", msApplicationName.Replace("'", "''"))
                                Else
                                    sStatement = sStatement.Replace("%07", CKFallBack)
                                End If
                                If Not String.IsNullOrEmpty(sStatement) Then
                                    ExecuteStatement(sStatement, 5, True)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

            End If

            ' Reached when a code was already held, or after the event branch has found a code.
            Return msCurrentHandlerCode
        End Get
        Set(ByVal value As String)
            ' An empty or Nothing value leaves the stored code unchanged. Every statement below is
            ' built from value, so setting an empty value executes nothing even when a code is
            ' already stored.
            If Not String.IsNullOrEmpty(value) Then
                msCurrentHandlerCode = value

                SaveAPIHandler()
            End If

            If Not String.IsNullOrEmpty(msCurrentHandlerCode) Then
                Dim sStatement As String = String.Empty

                sStatement = ""
                ' Unlike the getter, the setter runs the context statement on every non-empty
                ' assignment, not only when the code was empty.
                If Not String.IsNullOrEmpty(value) AndAlso Not UseAPI Then
                    sStatement = SetHandlerContextInfo.Replace("%01", value.Replace("'", "''"))
                End If

                If Not String.IsNullOrEmpty(sStatement) Then
                    ExecuteStatement(sStatement, 5, True)
                End If

                ' The logon log shares mbLoggedOn with the getter, so whichever path first holds a
                ' non-empty code writes the only entry.
                If Not mbLoggedOn AndAlso Not String.IsNullOrEmpty(value) Then
                    mbLoggedOn = True
                    Try
                        sStatement = WriteLogonLog.Replace("%01", msConnectionGUID)
                        sStatement = sStatement.Replace("%02", AssemblyPath.Replace("'", "''"))
                        sStatement = sStatement.Replace("%03", AssemblyName.Replace("'", "''"))
                        sStatement = sStatement.Replace("%04", AssemblyBitness.Replace("'", "''"))
                        sStatement = sStatement.Replace("%05", value.Replace("'", "''"))
                        Try
                            sStatement = sStatement.Replace("%06", Environment.MachineName.Replace("'", "''"))
                        Catch ex As Exception
                            sStatement = sStatement.Replace("%06", String.Empty)
                        End Try
                        If Not String.IsNullOrEmpty(msApplicationName) Then
                            sStatement = sStatement.Replace("%07", msApplicationName.Replace("'", "''"))
                        Else
                            sStatement = sStatement.Replace("%07", CKFallBack)
                        End If
                        If Not String.IsNullOrEmpty(sStatement) Then
                            ExecuteStatement(sStatement, 5, True)
                        End If
                    Catch ex As Exception

                    End Try
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' If sSQLStatement is empty, procedureName runs as a stored procedure with the parameters;
    ''' otherwise sSQLStatement runs as text and the parameters are ignored. Any failure, including
    ''' a failed transaction, returns Nothing instead of throwing. With bFromThread False, the work
    ''' runs on a Task and the caller blocks for at most nTimeout seconds.
    ''' </summary>
    Public Shared Function FillNonAdapterDataSet(oConnection As System.Data.OleDb.OleDbConnection, procedureName As String, sSQLStatement As String, parameters As System.Data.OleDb.OleDbParameter(), bWithTransaction As Boolean, bFromThread As Boolean, nTimeout As Integer) As DataSet

        ' In the Task branch the lambda captures this variable: the Task writes it and the caller
        ' reads it after Wait returns.
        Dim oDs As DataSet = Nothing

        Dim bFinishedInTime As Boolean = False

        If Not bFromThread Then
            Dim oThread As Task = Nothing
            Try
                oThread = New Task(
               Sub()

                   Dim sStatement As String
                   If String.IsNullOrEmpty(sSQLStatement) Then
                       sStatement = procedureName
                   Else
                       sStatement = sSQLStatement
                   End If

                   Try


                       Using oCommand As New System.Data.OleDb.OleDbCommand(sStatement, oConnection)

                           If String.IsNullOrEmpty(sSQLStatement) Then
                               oCommand.CommandType = CommandType.StoredProcedure
                               If Not parameters Is Nothing AndAlso parameters.Count > 0 Then
                                   oCommand.Parameters.AddRange(parameters)
                               End If
                           Else
                               oCommand.CommandType = CommandType.Text
                           End If

                           ' CommandTimeout 0 means no limit in ADO.NET, which matches the
                           ' infinite wait used below for nTimeout 0. For example, nTimeout 30
                           ' gives a 30-second command timeout and a 30-second wait.
                           oCommand.CommandTimeout = nTimeout

                           Try
                               Using daTemp As New System.Data.OleDb.OleDbDataAdapter

                                   If bWithTransaction Then
                                       ' The transaction uses the shared moIsolationLevel. It
                                       ' commits only after Fill succeeds and is rolled back on
                                       ' any Fill error, with a rollback error ignored.
                                       Using cTemp As OleDb.OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)

                                           daTemp.SelectCommand = oCommand

                                           If Not cTemp Is Nothing Then
                                               daTemp.SelectCommand.Transaction = cTemp
                                           End If

                                           daTemp.SelectCommand.CommandTimeout = nTimeout

                                           ' AddWithKey loads primary-key and constraint
                                           ' information into the created tables, and Passthrough
                                           ' keeps the source column names as the table column
                                           ' names.
                                           daTemp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                           daTemp.MissingMappingAction = MissingMappingAction.Passthrough

                                           oDs = New DataSet

                                           Try

                                               daTemp.Fill(oDs)

                                               If Not cTemp Is Nothing Then
                                                   cTemp.Commit()
                                               End If
                                           Catch ex As Exception
                                               Try
                                                   If Not cTemp Is Nothing Then
                                                       cTemp.Rollback()
                                                   End If
                                               Catch e2 As Exception
                                               End Try

                                               oDs = Nothing
                                               ' Return here only ends the Task's lambda. oDs is
                                               ' Nothing, so the caller returns Nothing even though
                                               ' the Task finished in time.
                                               Return
                                           End Try

                                       End Using

                                   Else
                                       daTemp.SelectCommand = oCommand
                                       daTemp.SelectCommand.CommandTimeout = nTimeout
                                       daTemp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                       daTemp.MissingMappingAction = MissingMappingAction.Passthrough

                                       oDs = New DataSet

                                       Try
                                           daTemp.Fill(oDs)
                                       Catch ex As Exception
                                           oDs = Nothing
                                           Return
                                       End Try
                                   End If

                               End Using
                           Catch ex As Exception
                               oDs = Nothing
                               Return
                           Finally
                               ' The caller's parameters are always detached from the command. An
                               ' OleDbParameter can belong to only one collection, so this lets
                               ' the same array be added to a later command.
                               Try
                                   If Not oCommand.Parameters Is Nothing Then
                                       Do While oCommand.Parameters.Count > 0
                                           oCommand.Parameters.RemoveAt(0)
                                       Loop
                                   End If
                               Catch ex2 As Exception

                               End Try
                           End Try
                       End Using

                   Catch ex As Exception
                       oDs = Nothing
                   End Try
               End Sub)
            Catch ex As Exception
            End Try

            ' If the Task could not be built, no wait happens, bFinishedInTime stays False and Nothing
            ' is returned.
            If Not oThread Is Nothing Then
                oThread.Start()
            End If

            If nTimeout = 0 Then
                If Not oThread Is Nothing Then
                    ' Timeout.Infinite is -1, so TimeSpan.FromMilliseconds(-1) makes Wait block
                    ' until the Task ends.
                    bFinishedInTime = oThread.Wait(TimeSpan.FromMilliseconds(System.Threading.Timeout.Infinite))
                End If
            Else
                If Not oThread Is Nothing Then
                    ' Task.Wait returns True when the task finished in time, so bFinishedInTime is
                    ' True on completion. When the wait lapses, Nothing is returned while the
                    ' query task may still be running on the passed connection.
                    bFinishedInTime = oThread.Wait(TimeSpan.FromSeconds(nTimeout))
                End If
            End If

            If bFinishedInTime Then

                ' The Task is disposed only once it has completed; disposing a running Task would
                ' throw.
                If Not oThread Is Nothing AndAlso oThread.IsCompleted Then
                    oThread.Dispose()
                End If

                Return oDs
            Else
                Return Nothing
            End If
        Else
            ' Same steps as the Task branch, run inline on the calling thread with no outer wait,
            ' for callers already on a worker thread.
            Try

                Dim sStatement As String
                If String.IsNullOrEmpty(sSQLStatement) Then
                    sStatement = procedureName
                Else
                    sStatement = sSQLStatement
                End If

                Using oCommand As New System.Data.OleDb.OleDbCommand(sStatement, oConnection)

                    If String.IsNullOrEmpty(sSQLStatement) Then
                        oCommand.CommandType = CommandType.StoredProcedure
                        If Not parameters Is Nothing AndAlso parameters.Count > 0 Then
                            oCommand.Parameters.AddRange(parameters)
                        End If
                    Else
                        oCommand.CommandType = CommandType.Text
                    End If

                    oCommand.CommandTimeout = nTimeout

                    Try
                        Using daTemp As New System.Data.OleDb.OleDbDataAdapter

                            If bWithTransaction Then
                                Using cTemp As OleDb.OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)

                                    daTemp.SelectCommand = oCommand

                                    If Not cTemp Is Nothing Then
                                        daTemp.SelectCommand.Transaction = cTemp
                                    End If

                                    daTemp.SelectCommand.CommandTimeout = nTimeout

                                    daTemp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                    daTemp.MissingMappingAction = MissingMappingAction.Passthrough

                                    oDs = New DataSet

                                    Try

                                        daTemp.Fill(oDs)

                                        If Not cTemp Is Nothing Then
                                            cTemp.Commit()
                                        End If
                                    Catch ex As Exception
                                        Try
                                            If Not cTemp Is Nothing Then
                                                cTemp.Rollback()
                                            End If
                                        Catch e2 As Exception
                                        End Try

                                        oDs = Nothing
                                        Return Nothing
                                    End Try

                                End Using

                            Else
                                daTemp.SelectCommand = oCommand
                                daTemp.SelectCommand.CommandTimeout = nTimeout
                                daTemp.MissingSchemaAction = MissingSchemaAction.AddWithKey
                                daTemp.MissingMappingAction = MissingMappingAction.Passthrough

                                oDs = New DataSet

                                Try
                                    daTemp.Fill(oDs)
                                Catch ex As Exception
                                    oDs = Nothing
                                    Return Nothing
                                End Try
                            End If

                        End Using
                    Catch ex As Exception
                        oDs = Nothing
                        Return Nothing
                    Finally
                        Try
                            If Not oCommand.Parameters Is Nothing Then
                                Do While oCommand.Parameters.Count > 0
                                    oCommand.Parameters.RemoveAt(0)
                                Loop
                            End If
                        Catch ex2 As Exception

                        End Try
                    End Try
                End Using

                Return oDs

            Catch ex As Exception
                oDs = Nothing
            End Try

        End If
        ' Reached only when the inline branch's outer Catch fires.
        Return Nothing
    End Function

    ''' <summary>
    ''' Passes the value name and today's local date, as an eight-digit year-month-day string, to
    ''' KDEncryption.Decrypt. Any exception yields an empty string, so callers cannot tell a failure
    ''' from an empty value.
    ''' </summary>
    Public Shared Function GetDataValue(sValueName As String, sData As String) As String
        Dim sReturnValue As String = String.Empty

        Try
            sReturnValue = KDEncryption.Decrypt(sData, sValueName, Format(Date.Now, "yyyyMMdd"))
        Catch ex As Exception
        End Try

        Return sReturnValue
    End Function

    Public Sub ApplicationName(sName As String)
        ' The connection is closed first so the next open uses the rewritten string.
        CloseConnection()

        If msConnectionString Is Nothing Then
            msConnectionString = ""
        End If

        ' An empty or Nothing connection string is first loaded through
        ' GetEvlavelConnectionString, so the name is added to the real string rather than to an
        ' empty one.
        If msConnectionString = "" Then
            GetEvlavelConnectionString()
        End If

        Dim sNewConnectionString As String
        Try
            ' Everything from the last ";Application Name=" onward is cut, keeping that semicolon.
            ' For example, "Data Source=s;Application Name=Old;" becomes "Data
            ' Source=s;Application Name=New;". Keys after the old name are dropped, and a match at
            ' index 0 is treated as no match.
            Dim nIndex As Integer = msConnectionString.LastIndexOf(";Application Name=")
            If nIndex > 0 Then
                sNewConnectionString = msConnectionString.Substring(0, nIndex + 1)
            Else
                sNewConnectionString = msConnectionString
            End If
        Catch ex As Exception
            sNewConnectionString = msConnectionString
        End Try

        ' The key is appended with no separator, so the kept text must already end with a
        ' semicolon.
        sNewConnectionString = sNewConnectionString & "Application Name=" & sName & ";"

        msConnectionString = sNewConnectionString

    End Sub


    Public Function KHErrorCode() As Integer
        Return mnErrorCode
    End Function

    Public Function KHError() As String
        If String.IsNullOrEmpty(msError) Then
            Return ""
        Else
            Return msError
        End If
    End Function

    ''' <summary>
    ''' Also replaces the exception list with a new empty one, not only the code and text.
    ''' </summary>
    Private Sub ClearKHError()
        moExceptionList = New List(Of Exception)
        mnErrorCode = 0
        msError = ""
    End Sub

    ''' <summary>
    ''' -1 and a placeholder text are stored first, so they remain if the real assignment fails. An
    ''' empty description is stored as "" and the code comes from nCode.
    ''' </summary>
    Private Sub SetKHError(ByVal nCode As KHErrorCodes, ByVal sDesc As String)
        mnErrorCode = -1
        msError = "Cannot set error information"
        Try
            If String.IsNullOrEmpty(sDesc) Then
                msError = ""
            Else
                msError = sDesc
            End If
            mnErrorCode = nCode
        Catch ex As Exception

        End Try
    End Sub

    Public Function ConnectionIsNothing() As Boolean
        ' When a tenant API is set, the method reports a connection as present regardless of
        ' moConn.
        If Not String.IsNullOrEmpty(msTenantAPI) Then
            Return False

        ElseIf moConn Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConnectionIsOpen() As Boolean
        ' In API mode this always reports open, because there is no OleDb connection to check.
        If Not String.IsNullOrEmpty(msTenantAPI) Then

            Return True

        ElseIf moConn Is Nothing Then
            Return False
        ElseIf moConn.State = ConnectionState.Open Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the first occurrence, case-insensitively, of each of seven keys in a fixed order,
    ''' from the key up to and including the next semicolon. If no semicolon follows a key,
    ''' everything from the key to the end is dropped. For example, "Provider=P;Data Source=s;User
    ''' ID=u;Password=p;" becomes "Data Source=s;". Each step's exceptions are swallowed, so a
    ''' Nothing input is returned as Nothing.
    ''' </summary>
    Private Shared Function ClearSensitiveInfoFromConnectionString(ByVal sConnectionString As String) As String
        Dim nStart As Integer = -1
        Dim nEnd As Integer = -1

        Try
            nStart = sConnectionString.IndexOf("provider", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        nStart = -1
        nEnd = -1
        Try
            nStart = sConnectionString.IndexOf("MARS Connection", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        nStart = -1
        nEnd = -1
        Try
            ' Only the first match of each key is removed, so a key that appears twice keeps its
            ' second copy.
            nStart = sConnectionString.IndexOf("uid=", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        nStart = -1
        nEnd = -1
        Try
            nStart = sConnectionString.IndexOf("user id=", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        nStart = -1
        nEnd = -1
        Try
            nStart = sConnectionString.IndexOf("pwd=", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        nStart = -1
        nEnd = -1
        Try
            nStart = sConnectionString.IndexOf("password=", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        nStart = -1
        nEnd = -1
        Try
            ' Trusted_Connection is matched without "=", so its value is removed along with the
            ' key up to the next semicolon.
            nStart = sConnectionString.IndexOf("Trusted_Connection", 0, StringComparison.CurrentCultureIgnoreCase)
            If nStart > -1 Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If nEnd < 0 Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch ex As Exception

        End Try

        Return sConnectionString

    End Function

End Class
