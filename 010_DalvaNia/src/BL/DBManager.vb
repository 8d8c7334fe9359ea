' Provides shared database access for the add-in by handing out GalvoNix.KHData objects and
' answering feature and version questions about the connected database. GetGalvoNixObject runs a
' throwaway probe object through a trivial query to confirm that the database can be reached, then
' returns a fresh object. The callers here dispose that object when they are done, usually through
' KillKHDataObject. Several capability checks cache their answer in shared integer fields that use
' 0 for unknown, 1 for yes and 2 for no, so later reads skip the database. MustReset and
' IsDBCompatible gate start-up. ExecuteQuery serialises statements through a one-slot semaphore
' and retries once if the first attempt throws.
Option Explicit On

Imports System.Data.OleDb

Namespace BL
Public Class DBManager

  Public Shared Property EstablishingConnection As Boolean = False
  ''' <summary>
  ''' Set to True by GetGalvoNixObject when its probe query succeeds; nothing in this class sets it
  ''' back to False.
  ''' </summary>
  Public Shared Property SuccessfulConnectionEstablished As Boolean = False

  ''' <summary>
  ''' Tri-state cache used by CanListAssociatesForNewProf: 0 means not yet probed, 1 means
  ''' supported, 2 means not supported.
  ''' </summary>
  Private Shared mnCanListAssociatesForNewProf As Integer = 0
  ''' <summary>
  ''' Tri-state cache for UseDocFolders. It stays 0 while no data object can be created, so the
  ''' setting is looked up again on the next read.
  ''' </summary>
  Private Shared mnUseDocFolders As Integer = 0
  ''' <summary>
  ''' Empty means not yet loaded. After the first lookup that obtains a data object it holds either
  ''' the setting's value or "Documents".
  ''' </summary>
  Private Shared msDocFolderDefaultRootName As String = String.Empty
  ''' <summary>
  ''' Cached version text from DatabaseVersion. While it is empty, every call queries the database
  ''' again; once it is non-empty, the four numeric parts below are served from the cache.
  ''' </summary>
  Private Shared msDatabaseVersion As String = ""
  Private Shared mnMajorVersion As Integer = 0
  Private Shared mnMinorVersion As Integer = 0
  Private Shared mnBuild As Integer = 0
  Private Shared mnRevision As Integer = 0
  ''' <summary>
  ''' Tri-state cache for CanAddClientContact. It is set to 2 before the lookup, so any failure
  ''' leaves a cached False.
  ''' </summary>
  Private Shared mnCanAddClientContact As Integer = 0
  ''' <summary>
  ''' Tri-state cache for HasDocClassesForMatter3. An exception during the lookup leaves it at 0, so
  ''' the check runs again on the next read.
  ''' </summary>
  Private Shared mnHasDocClassesForMatter3 As Integer = 0
  ''' <summary>
  ''' Initial count 1 and maximum 1, so only one ExecuteQuery call across all threads runs a
  ''' statement at a time.
  ''' </summary>
  Private Shared ReadOnly moQuerySemaphore As New Threading.SemaphoreSlim(1, 1)

  ''' <summary>
  ''' Only MustReset writes this field. It keeps its value between calls until MustReset takes its
  ''' no-reset branch again.
  ''' </summary>
  Private Shared mbIsEvlavel365 As Boolean = False

  ''' <summary>
  ''' This property answers, true or false, if the current 
  ''' evlavel database is a evlavel 365 database.
  ''' </summary>
  ''' <remarks>
  ''' The member variable is set as part of the call to 
  ''' MustReset.
  ''' </remarks>
  Public Shared ReadOnly Property IsEvlavel365 As Boolean
    Get
      Return mbIsEvlavel365
    End Get
  End Property

  ''' <summary>
  ''' This property answers, true or false, if the active 
  ''' Evlavel database is capable for containing document 
  ''' classes for matter, having both the appropriate 
  ''' database and stored procedure changes. 
  ''' This boolean is set into a member variable on the 
  ''' first access of the property, which avoids excessive 
  ''' database hits.
  ''' </summary>
  Public Shared ReadOnly Property HasDocClassesForMatter3 As Boolean
    Get
      ' If the member variable has not yet been populated then 
      ' do so now ...
      If mnHasDocClassesForMatter3 = 0 Then
        Dim oDS1 As DataSet = Nothing
        Dim oKHData As GalvoNix.KHData = Nothing
        Try
          oKHData = GetGalvoNixObject()
          ' Counts stored procedures (type 'P') with that exact name in sys.objects. A count of 0
          ' caches 2 and the property returns False; any other count caches 1 and it returns True.
          oDS1 = oKHData.FillDataSetFromStatementWithoutTransaction("select count(1) as [total] from sys.objects [SO] where [SO].[name] = 'ky_ListDocumentClassesForMatter3' and [SO].[type] = 'P'")
          If oDS1.Tables(0).Rows(0).Item("total") = 0 Then
            mnHasDocClassesForMatter3 = 2
          Else
            mnHasDocClassesForMatter3 = 1
          End If
        Catch
        Finally
          If oDS1 IsNot Nothing Then
            Try : oDS1.Dispose() : Catch : End Try
            oDS1 = Nothing
          End If
          If oKHData IsNot Nothing Then
            Try : oKHData.Dispose() : Catch : End Try
            oKHData = Nothing
          End If
        End Try
      End If
      If mnHasDocClassesForMatter3 = 1 Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns True when the caller must reset the connection. The result starts as True and only
  ''' becomes False once a handler code is known and either blob storage is enabled or the
  ''' UseAzureBlobStorage setting is missing or false. Any exception is swallowed, so the result is
  ''' whatever value had been reached when the exception occurred.
  ''' </summary>
  Public Shared Function MustReset() As Boolean
    Dim oKHData As GalvoNix.KHData = Nothing
    Dim oDS As DataSet = Nothing
    Dim bReturnValue As Boolean = True
    Try
      oKHData = New GalvoNix.KHData
      ' A non-zero KHErrorCode skips every check, so the method returns True without touching
      ' mbIsEvlavel365.
      If oKHData.KHErrorCode() = 0 Then
        '  If ComponentLogon.LogonHandler.sHandler is not loaded and we can add it because the 
        '  auto logon has worked.
        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
          Try
            Try
              ' need to release this data object class before we can subsequently create another one
              oKHData.Dispose()
            Catch
            End Try
            oKHData = Nothing
            ' Failures of the automatic logon are swallowed on purpose. Success is judged on the
            ' next line by whether sHandler was filled.
            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AddinModule.AzureEmailAddress)
          Catch
          End Try
        End If

        ' Is setting? 1 = UseAzureBlobStorage 
        ' then we are safe and can use evlavel data object without check if we are in evlavel 365
        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then

          ' If UseAzureBlobStorage is set then we are in Evlavel365
          If GarlaZo.NetworkSecurity.UseAzureBlobStorage Then
            ' When blob storage is on, the Settings query is skipped. If the data object was
            ' released for the logon step above, oKHData is still Nothing here, and the block
            ' below then forces a reset.
            bReturnValue = False
          Else
            ' If not then we should do a check anyway
            If oKHData IsNot Nothing Then
              Try : oKHData.Dispose() : Catch : End Try
            End If
            ' A new data object is created here because the earlier one may already have been
            ' disposed for the logon step.
            oKHData = New GalvoNix.KHData
            oDS = oKHData.FillDataSetFromStatementWithoutTransaction("SELECT [KeyValue] FROM [dbo].[Settings] WHERE [KeyName] = 'UseAzureBlobStorage'")
            If (oDS IsNot Nothing AndAlso
               oDS.Tables IsNot Nothing AndAlso
               oDS.Tables.Count > 0) Then
              ' A missing Settings row, or a KeyValue that CBool reads as False, means no reset is
              ' needed. A value that CBool cannot convert throws into the Catch and leaves the
              ' result True.
              If oDS.Tables(0).Rows.Count = 0 Then
                bReturnValue = False
              ElseIf Not CBool(oDS.Tables(0).Rows(0).Item("KeyValue")) Then
                bReturnValue = False
              End If
            End If
          End If
        End If
      End If
      ' mbIsEvlavel365 changes only on this branch. When a reset is needed it keeps its earlier
      ' value.
      If Not bReturnValue Then
        ' With no live data object the database type cannot be read, so the reset is forced and
        ' the database is treated as not cloud-hosted.
        If oKHData Is Nothing Then
          bReturnValue = True
          mbIsEvlavel365 = False
        ElseIf oKHData.GetSAMValue("database", "DBType").ToLower = "azuresql" Then
          mbIsEvlavel365 = True
          '   If the AzureSamURL has been set up and we are logging on remotely then force the Reset
          If Not KHAzureAuthentication.AzureAuthentication.CheckAccess Then bReturnValue = True
        Else
          mbIsEvlavel365 = False
        End If

      End If
    Catch
    Finally
      If oDS IsNot Nothing Then
        Try : oDS.Dispose() : Catch : End Try
      End If
      oDS = Nothing

      If oKHData Is Nothing = False Then
        Try : oKHData.Dispose() : Catch : End Try
      End If
    End Try
    oKHData = Nothing
    If Not bReturnValue Then
      ' The connection checker is notified on every call that ends with no reset required, after
      ' the data objects have been disposed.
      Call KHConnectionChecker.ConnectionChecker.ConnectionWasReset()
    End If

    Return bReturnValue
  End Function

  ''' <summary>
  ''' The overload used by most callers, which runs the full probe and connection check.
  ''' </summary>
  Public Shared Function GetGalvoNixObject() As GalvoNix.KHData

    Return GetGalvoNixObject(False)

  End Function

  ''' <summary>
  ''' When bAfterReset is True, a plain data object is returned at once, with no event handler and
  ''' no probe query. If that constructor throws, execution falls through to the full path below.
  ''' </summary>
  Public Shared Function GetGalvoNixObject(ByVal bAfterReset As Boolean) As GalvoNix.KHData
    Dim oKHData As GalvoNix.KHData
    Dim bTryAzureAuth As Boolean = False
    ' If after Reset miss out checking lines below because probably connection not reacquired
    If bAfterReset Then
      Try
        oKHData = New GalvoNix.KHData
        Return oKHData
      Catch
      End Try
    End If
    Try
      ' The shared AzureAuthentication event is wired to AddinModule only for the duration of this
      ' call. The Finally block removes it again.
      AddHandler GalvoNix.KHData.AzureAuthentication, New GalvoNix.KHData.AzureAuthenticationEventHandler(AddressOf AddinModule.AzureAuthentication)

      ' Set only after AddHandler succeeds, so that the Finally block removes the handler only
      ' when it was actually added.
      bTryAzureAuth = True
      Dim oKHData2 As GalvoNix.KHData = Nothing
      Try
        ' The probe object uses the two-argument constructor. KHErrorCode 4 marks a failed
        ' creation: the probe is logged and discarded, and no connection check is made.
        oKHData2 = New GalvoNix.KHData(True, True)
        If oKHData2 IsNot Nothing AndAlso oKHData2.KHErrorCode = 4 Then
          ' Something has gone wrong. 
          Try
            ' Builds a log message such as "4 - <KHError>; AzureError=<AzureError>". Each part is
            ' read inside its own Try, so a failing getter only drops that part.
            Dim s As String = "4 - "
            Try
              If Not String.IsNullOrEmpty(oKHData2.KHError) Then
                s += oKHData2.KHError.Trim
              Else
                s += "No KHError Returned"
              End If
            Catch
            End Try
            Try
              If Not String.IsNullOrEmpty(oKHData2.AzureError) Then
                s += "; AzureError=" + oKHData2.AzureError
              End If
            Catch
            End Try
            Debug.DebugMessage(2, "GetGalvoNixObject - Error creating Data Object" + ControlChars.NewLine + s)
          Catch
          End Try
          Try
            oKHData2.Dispose()
          Catch
          End Try
          oKHData2 = Nothing
        End If

        If oKHData2 IsNot Nothing Then
          oKHData2.ApplicationName("KHFramework")
          ' has been our assumption, that the initial success of the object creation implies that the 
          ' connection is OK. but that isn't the case; there are times where network comms break 
          ' down but a data object is created successfully. this could mean that there are whole booths 
          ' of people in an office where Outlook doesn't respond, but a developer looking into the 
          ' issue can still see Evlavel operating fine because they have a working connection. 
          ' so in this functional area we need to check that we have actually connected to the 
          ' database before assuming all is working as expected,
          Const kConnectionFailedMessage As String = "Cannot connect to Evlavel"
          Const kConnectionAdvice As String = "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists."
          Dim bConnectedAndCheckedOK As Boolean = False
          Dim oDS As DataSet = Nothing
          Try
            ' A one-row round trip proves that the connection really works. The test passes only
            ' when the first row's success column equals 1.
            oDS = oKHData2.FillDataSetFromStatementWithoutTransaction("select 1 as [success]")
            ' A Nothing dataset without an exception falls back to the connection checker. The
            ' connection counts as good only when CheckAzureAuthentication sets its ByRef flag to
            ' True and CheckConnectionValid returns True.
            If (oDS Is Nothing) Then
              Try
                Dim bCheckNeedsAzureAuthentiction As Boolean = False
                Call KHConnectionChecker.ConnectionChecker.CheckAzureAuthentication(bCheckNeedsAzureAuthentiction)
                If (bCheckNeedsAzureAuthentiction = True) Then
                  If (KHConnectionChecker.ConnectionChecker.CheckConnectionValid() = True) Then
                    bConnectedAndCheckedOK = True
                  End If
                End If
              Catch ex As Exception
                Debug.DebugMessage(2, "GetGalvoNixObject - Error checking Connection Success" + ControlChars.NewLine + ex.Message)
              End Try
            Else
              If oDS.Tables(0).Rows(0).Item("success") = 1 Then
                bConnectedAndCheckedOK = True
              End If
            End If
          Catch ex2 As Exception
            ' Uses the same fallback as the Nothing-dataset case when the probe query throws.
            ' Failures here are logged with the original query exception's message.
            Try
              Dim bCheckNeedsAzureAuthentiction As Boolean = False
              Call KHConnectionChecker.ConnectionChecker.CheckAzureAuthentication(bCheckNeedsAzureAuthentiction)
              If (bCheckNeedsAzureAuthentiction = True) Then
                If (KHConnectionChecker.ConnectionChecker.CheckConnectionValid() = True) Then
                  bConnectedAndCheckedOK = True
                End If
              End If
            Catch ex3 As Exception
              Debug.DebugMessage(2, "GetGalvoNixObject - Error checking Connection Success" + ControlChars.NewLine + ex2.Message)
            End Try
          Finally
            If oDS IsNot Nothing Then
              Try : oDS.Dispose() : Catch : End Try
            End If
            oDS = Nothing
          End Try
          ' On success, the shared flag records that a connection was established. On failure, the
          ' user sees the lost-connection message and the probe is disposed.
          If bConnectedAndCheckedOK Then
            SuccessfulConnectionEstablished = True
          Else
            Call AddinModule.ShowUserInfo(kConnectionFailedMessage, kConnectionAdvice)
            Try
              oKHData2.Dispose()
            Catch
            End Try
            oKHData2 = Nothing
          End If
        End If
      Catch
      End Try
      Try
        ' The probe is always disposed at this point, whether or not it passed, so no probe object
        ' outlives the check.
        If oKHData2 IsNot Nothing Then oKHData2.Dispose()
      Catch
      End Try
      oKHData2 = Nothing

      ' get the Evlavel Data object
      oKHData = New GalvoNix.KHData()
      ' The returned object is created after the probe is gone, and the probe's outcome does not
      ' decide whether one is returned. Only a constructor exception here leads to Nothing.
      Return oKHData

    Catch
      ' Reached when AddHandler or the final constructor throws. The method then returns Nothing.
      ' Exceptions from the probe section were already swallowed by its own Try.
      oKHData = Nothing
    Finally
      If bTryAzureAuth Then
        RemoveHandler GalvoNix.KHData.AzureAuthentication, New GalvoNix.KHData.AzureAuthenticationEventHandler(AddressOf AddinModule.AzureAuthentication)
      End If
    End Try

    Return oKHData

  End Function

  ''' <summary>
  ''' Returns the rows of the first table, or Nothing when the dataset, its tables collection, its
  ''' first table or that table's rows are missing. An empty first table returns an empty
  ''' collection, not Nothing.
  ''' </summary>
  Public Shared Function GetFirstRowSetFromDS(ByVal oDS As DataSet) As DataRowCollection

    If (oDS Is Nothing) Then Return Nothing

    If (oDS.Tables Is Nothing) Then Return Nothing
    If (oDS.Tables.Count = 0) Then Return Nothing

    If (oDS.Tables.Item(0).Rows Is Nothing) Then Return Nothing

    Return oDS.Tables.Item(0).Rows

  End Function

  ''' <summary>
  ''' Closes an open connection before disposing, and swallows errors from each step separately.
  ''' Passing Nothing does nothing. The caller's variable still holds the reference, which is why
  ''' callers set it to Nothing afterwards.
  ''' </summary>
  Public Shared Sub KillKHDataObject(ByVal oKHData As GalvoNix.KHData)
  If Not oKHData Is Nothing Then
    Try
      If oKHData.ConnectionIsOpen Then
          oKHData.CloseConnection()
      End If
    Catch
    End Try
    Try
      oKHData.Dispose()
    Catch
    End Try
  End If
  End Sub

  Public Shared Function IsDBCompatible() As Boolean
    Dim sMinimumDatabaseVersion As String = ""
    Dim sDatabaseVersion As String = ""
      ' In offline mode the database is reported as incompatible without any query.
      If Globals.gbOffline Then Return False
      Try
        If (IsDBCompatible(sMinimumDatabaseVersion, sDatabaseVersion) = False) Then
          ' An empty version string means the version could not be read, for example when there
          ' was no data object or no row. In that case the method returns False silently, with no
          ' message box.
          If String.IsNullOrEmpty(sDatabaseVersion) Then
            Return False
          Else
          MsgBox("WARNING: Your database is not compatible with this add-in." + ControlChars.NewLine + ControlChars.NewLine + "Your database is at version: " + sDatabaseVersion + ControlChars.NewLine + "It needs to be upgraded to version " + sMinimumDatabaseVersion + " or later", MsgBoxStyle.Exclamation, "You cannot use this add-in")
          Return False
        End If
      End If
      Catch
        Return False
      End Try

      Return True
  End Function

  Public Shared Function IsDBCompatible(ByRef sCompatibleDB As String, _
                                       ByRef sCurrentDB As String) As Boolean
    Dim MajorVersion As Integer = 5
    Dim MinorVersion As Integer = 4
    Dim Build As Integer = 5
    Dim Revision As Integer = 1013

    sCompatibleDB = MajorVersion.ToString + "." + MinorVersion.ToString + "." + Build.ToString + "." + Revision.ToString

    Dim nMinorVersion As Integer = 0
    Dim nBuild As Integer = 0
    Dim nRevision As Integer = 0
    Dim DatabaseVersion As String = ""
    Dim nMajorVersion As Integer = 0
    ' If no data object was available, the numeric parts are left untouched at 0, so 0 < 5 returns
    ' False at the major-version check.
    DatabaseVersion = BL.DBManager.DatabaseVersion(nMajorVersion, nMinorVersion, nBuild, nRevision)
    sCurrentDB = DatabaseVersion

    If nMajorVersion < MajorVersion Then Return False
    If nMajorVersion > MajorVersion Then Return True
    If nMinorVersion < MinorVersion Then Return False
    If nMinorVersion > MinorVersion Then Return True
    If nBuild < Build Then Return False
    If nBuild > Build Then Return True
    If System.Diagnostics.Debugger.IsAttached = False Then
      If nRevision >= Revision Then
        Return True
      Else
        Return False
      End If
    Else
      ' With a debugger attached, the revision threshold drops by one. For example, 5.4.5.1012 is
      ' accepted while debugging.
      If nRevision >= Revision - 1 Then
        Return True
      Else
        Return False
      End If
    End If

  End Function

  ''' <summary>
  ''' Serves the version from the shared cache once msDatabaseVersion is non-empty. Otherwise it
  ''' queries the database and fills the cache and the four ByRef parts.
  ''' </summary>
  Public Shared Function DatabaseVersion(ByRef MajorVersion As Integer, _
                                         ByRef MinorVersion As Integer, _
                                         ByRef Build As Integer, _
                                         ByRef Revision As Integer) As String
    If (msDatabaseVersion <> "") Then
      MajorVersion = mnMajorVersion
      MinorVersion = mnMinorVersion
      Build = mnBuild
      Revision = mnRevision

      Return msDatabaseVersion
    End If

    Dim oKHData As GalvoNix.KHData = Nothing

    Try
      oKHData = BL.DBManager.GetGalvoNixObject()
    Catch
    End Try

    ' Without a data object, the method returns an empty string and does not assign the ByRef
    ' parts, so callers keep their own initial values.
    If oKHData Is Nothing Then
      msDatabaseVersion = String.Empty

      Return msDatabaseVersion
    End If

    Dim oDS As DataSet = Nothing
    ' The statement text comes from Globals.GetSQLStatement. It must return CurrentDBVersion,
    ' MajorVersion, MinorVersion, Build and Revision in its first row.
    Dim sSQL As String = Globals.GetSQLStatement("GetDatabaseVersion")
    Try
      oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
    Catch
    End Try

    If Not oDS Is Nothing Then
      If Not oDS.Tables Is Nothing Then
        If oDS.Tables.Count > 0 Then
          If Not oDS.Tables(0).Rows Is Nothing Then
            If oDS.Tables(0).Rows.Count > 0 Then
              Dim ODR As DataRow = oDS.Tables(0).Rows(0)
              '  sets the version
              msDatabaseVersion = CType(ODR("CurrentDBVersion"), String)

              '  Keep Major, Minor, Build and Revision numbers separate.
              mnMajorVersion = CInt(ODR("MajorVersion"))
              ' These conversions are outside any Try, so a value that cannot be converted raises
              ' an exception to the caller. The parameterless IsDBCompatible catches it and
              ' returns False.
              mnMinorVersion = CInt(ODR("MinorVersion"))
              mnBuild = CInt(ODR("Build"))
              mnRevision = CInt(ODR("Revision"))
            End If
          End If
        End If
      End If
      Try
        oDS.Dispose()
      Catch
      End Try
      oDS = Nothing
    End If

    If oKHData Is Nothing = False Then
      Try
        oKHData.Dispose()
      Catch
      End Try
    End If
    oKHData = Nothing

    ' When the query returned no row, these are the earlier cached values, which are 0 on the
    ' first call.
    MajorVersion = mnMajorVersion
    MinorVersion = mnMinorVersion
    Build = mnBuild
    Revision = mnRevision

    Return msDatabaseVersion

  End Function

  ''' <summary>
  ''' Convenience overload that discards the numeric parts and returns only the version text.
  ''' </summary>
  Public Shared Function DatabaseVersion() As String
    Dim MajorVersion As Integer = 0
    Dim MinorVersion As Integer = 0
    Dim Build As Integer = 0
    Dim Revision As Integer = 0
    Return DatabaseVersion(MajorVersion, MinorVersion, Build, Revision)
  End Function

  ''' <summary>
  ''' Checks that a data object can be created with no error code, and returns True or False. The
  ''' object is always disposed before returning, so no connection is left open.
  ''' </summary>
  Friend Shared Function OpenDBConnection(ByVal bAfterReset As Boolean) As Boolean
    '  Test that the Evlavel DB is available to open
    Dim oKHData As GalvoNix.KHData = Nothing
    oKHData = GetGalvoNixObject(bAfterReset)
    ' When GetGalvoNixObject yields Nothing, the method constructs an object directly. A
    ' constructor exception is logged with any error code and message, and the method returns
    ' False.
    If oKHData Is Nothing Then
      Try
        oKHData = New GalvoNix.KHData
        oKHData.ApplicationName("KHFramework")
      Catch ex As Exception
        Debug.DebugMessage(2, "Error Opening the DB Connection")
        If Not oKHData Is Nothing Then
          If oKHData.KHErrorCode > 0 Then
            Debug.DebugMessage(2, "    DB Connection error code: " + oKHData.KHErrorCode.ToString())
          End If
          If Not String.IsNullOrEmpty(oKHData.KHError) Then
            Debug.DebugMessage(2, "    DB Connection error: " + oKHData.KHError)
          End If
          Try
            oKHData.Dispose()
          Catch
          End Try
          oKHData = Nothing
        End If
        Return False
      End Try
      If oKHData Is Nothing Then
        Debug.DebugMessage(2, "    DB Connection error: Unknown Error")
      End If
    End If
    If oKHData Is Nothing Then
      Try
        oKHData = New GalvoNix.KHData
        oKHData.ApplicationName("KHFramework")
      Catch ex As Exception
        Debug.DebugMessage(2, "Error Opening the DB Connection")
        If Not oKHData Is Nothing Then
          If oKHData.KHErrorCode > 0 Then
            Debug.DebugMessage(2, "    DB Connection error code: " + oKHData.KHErrorCode.ToString())
          End If
          If Not String.IsNullOrEmpty(oKHData.KHError) Then
            Debug.DebugMessage(2, "    DB Connection error: " + oKHData.KHError)
          End If
          Try
            oKHData.Dispose()
          Catch
          End Try
          oKHData = Nothing
        End If
        Return False
      End Try
      If oKHData Is Nothing = False Then
        If oKHData.KHErrorCode > 0 Then
          Debug.DebugMessage(2, "Error Opening the DB Connection, no .NET error thrown.")
        End If
        If oKHData.KHErrorCode > 0 Then
          Debug.DebugMessage(2, "    DB Connection error code: " + oKHData.KHErrorCode.ToString())
        End If
        If Not String.IsNullOrEmpty(oKHData.KHError) Then
          Debug.DebugMessage(2, "    DB Connection error: " + oKHData.KHError)
        End If
        If oKHData.KHErrorCode > 0 Then
          Try
            oKHData.Dispose()
          Catch
          End Try
          oKHData = Nothing
          Return False
        End If
      End If
    Else
      Try
        ' An unusable connection triggers GalvoNix.KHData.FullReset after close and dispose. A
        ' usable one is simply closed and disposed. Both branches set oKHData to Nothing so that a
        ' fresh object is created below.
        If Not oKHData.UsableConnection Then
          Debug.DebugMessage(2, "Please note: unusable connection. - will try to re-connect")
          Try
            oKHData.CloseConnection()
          Catch
          End Try
          Try
            oKHData.Dispose()
          Catch
          End Try
          oKHData = Nothing
          '   need to completely reset in this case
          GalvoNix.KHData.FullReset()
        Else
          Try
            oKHData.CloseConnection()
          Catch
          End Try
          '    we must dispose of the original data object once we are done as the LeaveDataObjectOpen flag is no longer in use
          Try
            oKHData.Dispose()
          Catch
          End Try
          oKHData = Nothing
        End If
      Catch
      End Try

      ' The final verdict rests on this fresh object. A constructor exception, or a KHErrorCode
      ' above 0 without an exception, returns False.
      If oKHData Is Nothing Then
        Try
          oKHData = New GalvoNix.KHData
          oKHData.ApplicationName("KHFramework")
        Catch ex As Exception
          Debug.DebugMessage(2, "Error Opening the DB Connection: " + ex.Message)
          If Not oKHData Is Nothing Then
            If oKHData.KHErrorCode > 0 Then
              Debug.DebugMessage(2, "    DB Connection error code: " + oKHData.KHErrorCode.ToString())
            End If
            If Not String.IsNullOrEmpty(oKHData.KHError) Then
              Debug.DebugMessage(2, "    DB Connection error: " + oKHData.KHError)
            End If
            Try
              oKHData.Dispose()
            Catch
            End Try
            oKHData = Nothing
          End If
          Return False
        End Try
        If oKHData Is Nothing = False Then
          If oKHData.KHErrorCode > 0 Then
            Debug.DebugMessage(2, "Error Opening the DB Connection, no .NET error thrown.")
          End If
          If oKHData.KHErrorCode > 0 Then
            Debug.DebugMessage(2, "    DB Connection error code: " + oKHData.KHErrorCode.ToString())
          End If
          If Not String.IsNullOrEmpty(oKHData.KHError) Then
            Debug.DebugMessage(2, "    DB Connection error: " + oKHData.KHError)
          End If
          If oKHData.KHErrorCode > 0 Then
            Try
              oKHData.Dispose()
            Catch
            End Try
            oKHData = Nothing
            Return False
          End If
        End If
      End If
    End If

    ' Only objects that passed the checks reach this point. They are released and the method
    ' reports success.
    Try
      oKHData.Dispose()
    Catch
    End Try
    oKHData = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Overload for the normal case, which runs the full probe in GetGalvoNixObject.
  ''' </summary>
  Friend Shared Function OpenDBConnection() As Boolean
    Return OpenDBConnection(False)
  End Function

  Public Shared ReadOnly Property CanAddClientContact As Boolean
    Get
      If mnCanAddClientContact = 0 Then
        ' The field is marked 2 before the lookup, so a missing data object, a failed query or a
        ' Nothing dataset caches False for the rest of the session.
        mnCanAddClientContact = 2
        Dim oKHData As GalvoNix.KHData = GetGalvoNixObject()
        If oKHData Is Nothing = False Then
          Dim sSQL As String = ""

          ' The query returns 1 if the stored procedure exists and 2 otherwise, matching the
          ' tri-state cache values directly.
          sSQL += vbNewLine + "IF EXISTS(SELECT TOP 1 1"
          sSQL += vbNewLine + "            FROM SYS.objects SO"
          sSQL += vbNewLine + "           WHERE SO.[name] = 'ky_NETSPCopyClientContactByEmailToNewClient'"
          sSQL += vbNewLine + "             AND SO.[type] = 'P')"
          sSQL += vbNewLine + "  SELECT CONVERT(INT, 1) AS [CanAddClientContact]"
          sSQL += vbNewLine + "ELSE"
          sSQL += vbNewLine + "  SELECT CONVERT(INT, 2) AS [CanAddClientContact]"


          Dim oDS As DataSet = Nothing
          Try
            oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
          Catch
          End Try
          If Not oDS Is Nothing Then
            mnCanAddClientContact = CInt(oDS.Tables(0).Rows(0)("CanAddClientContact"))

            Try
              oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
          End If
          KillKHDataObject(oKHData)
          oKHData = Nothing
        End If
      End If
      If mnCanAddClientContact = 1 Then Return True
      Return False
    End Get
  End Property

  Public Shared Function ExecuteQuery(ByVal sql As String) As Boolean
    ' For managing semaphore resources
    Dim oSemaphore As Threading.SemaphoreSlim = moQuerySemaphore
    ' Blocks until the single slot is free. The Finally block releases it on every path, including
    ' each early Return.
    oSemaphore.Wait()

    Dim oKHData As GalvoNix.KHData = Nothing
    Try
      oKHData = GetGalvoNixObject()

      If oKHData Is Nothing = False Then
        ' The current handler code is applied only when one is known. Otherwise the data object
        ' keeps its default.
        If ComponentLogon.LogonHandler.sHandler Is Nothing = False AndAlso Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
          oKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
        End If
        Try
          oKHData.ExecuteStatement(sql, True)
          Try
            ' A non-zero KHErrorCode after execution is treated as failure. The code, the error
            ' text and the full SQL are logged.
            If oKHData.KHErrorCode <> 0 Then
              Debug.DebugMessage(2, "Error executing the query " + oKHData.KHErrorCode.ToString() + oKHData.KHError())
              Debug.DebugMessage(2, "                " + sql)
              Return False
            End If
          Catch
          End Try
        Catch ex As Exception
          Try
            Debug.DebugMessage(2, "Error executing the query " + oKHData.KHErrorCode.ToString() + oKHData.KHError())
            Debug.DebugMessage(2, "                " + sql)
          Catch
          End Try
          Return False
        End Try
        Return True
      End If
      ' No data object means False, with no retry, because nothing threw.
      Return False
    Catch ex As Exception
      ' There was a crash first time this block was run
      ' Not resetting. Might get into trouble but will try again
      Try
        ' Reached only when something outside the inner Try throws, such as GetGalvoNixObject or
        ' setting CurrentHandlerCode. The old object is released and the same steps are repeated
        ' once with a new one.
        KillKHDataObject(oKHData)
        oKHData = GetGalvoNixObject()

        If oKHData Is Nothing = False Then
          If ComponentLogon.LogonHandler.sHandler Is Nothing = False AndAlso Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
            oKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
          End If
          Try
            oKHData.ExecuteStatement(sql, True)
            Try
              If oKHData.KHErrorCode <> 0 Then
                Debug.DebugMessage(2, "Error executing the query " + oKHData.KHErrorCode.ToString() + oKHData.KHError())
                Debug.DebugMessage(2, "                " + sql)
                Return False
              End If
            Catch
            End Try
          Catch ex2 As Exception
            Try
              Debug.DebugMessage(2, "Error executing the query " + oKHData.KHErrorCode.ToString() + oKHData.KHError())
              Debug.DebugMessage(2, "                " + sql)
            Catch
            End Try
            Return False
          End Try
          Return True
        End If
        Return False
      Catch ex3 As Exception
        Debug.DebugMessage(2, "Error executing the query " + ex3.Message)
        Debug.DebugMessage(2, "                " + sql)
        Return False
      End Try
    Finally
      ' Runs after the return value has been fixed, so whichever object the first attempt or the
      ' retry left behind is disposed before the semaphore is released.
      KillKHDataObject(oKHData)
      oKHData = Nothing
      oSemaphore.Release()
    End Try
  End Function

  Public Shared Function GetAssociates(ByVal caseRef As String) As List(Of LorroRix.CaseAssociate)
    Dim oDS As DataSet = Nothing
    Dim oKHData As GalvoNix.KHData = Nothing
    Try
      oKHData = GetGalvoNixObject()
      oKHData.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
      Dim lstAssocs As New List(Of LorroRix.CaseAssociate)
      If oKHData IsNot Nothing Then
        ' Parameter names, types and sizes follow the stored procedure: CaseCode up to 20
        ' characters, CurrentHandler up to 10, ForEmail True, Number 0 and an empty Status.
        Dim oParam1 As OleDbParameter = New OleDbParameter("CaseCode", OleDbType.VarChar, 20)
        Dim oParam2 As OleDbParameter = New OleDbParameter("CurrentHandler", OleDbType.VarChar, 10)
        Dim oParam3 As OleDbParameter = New OleDbParameter("ForEmail", OleDbType.Boolean)
        Dim oParam4 As OleDbParameter = New OleDbParameter("Number", OleDbType.Integer)
        Dim oParam5 As OleDbParameter = New OleDbParameter("Status", OleDbType.VarChar, 1)

        oParam1.Value = caseRef
        oParam2.Value = ComponentLogon.LogonHandler.sHandler
        oParam3.Value = True
        oParam4.Value = 0
        oParam5.Value = String.Empty

        Dim oParams() As OleDbParameter = New OleDbParameter() {oParam1, oParam2, oParam3, oParam4, oParam5}

        Try
          ' The newer procedure is tried first. If it returns Nothing or throws, the older
          ' procedure is called with the same parameters minus CurrentHandler.
          oDS = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPListCaseContacts2]", oParams)

          If oDS Is Nothing Then
            Try
              oParams = New OleDbParameter() {oParam1, oParam3, oParam4, oParam5}
              oDS = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPListCaseContacts]", oParams)
            Catch
            End Try
          End If
        Catch ex As Exception
          Try
            oParams = New OleDbParameter() {oParam1, oParam3, oParam4, oParam5}
            oDS = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPListCaseContacts]", oParams)
          Catch ex2 As Exception
          End Try
        End Try
        If oDS IsNot Nothing Then
          ' Occupation is optional in the result set and is copied only when the first table has
          ' that column.
          Dim bHaveOccupationColumn As Boolean = False
          Try
            If (oDS.Tables IsNot Nothing AndAlso
                 oDS.Tables.Count > 0 AndAlso
                 oDS.Tables(0).Columns IsNot Nothing AndAlso
                 oDS.Tables(0).Columns.Contains("Occupation")) Then
              bHaveOccupationColumn = True
            End If
          Catch
          End Try
          Dim rows As DataRowCollection = GetFirstRowSetFromDS(oDS)
          If rows IsNot Nothing Then
            Dim bCheckedForIsAssignedContactColumn As Boolean = False
            Dim bHaveIsAssignedContactColumn As Boolean = False
            For Each r As DataRow In rows
              ' Defaults to 2 when the IsAssignedContact column is absent or its value cannot be
              ' converted to Integer.
              Dim IsAssignedContact As Integer = 2
              ' Column presence is checked once, on the first row, because every row shares the
              ' same table schema.
              If Not bCheckedForIsAssignedContactColumn Then
                If r.Table.Columns.Contains("IsAssignedContact") Then
                  bHaveIsAssignedContactColumn = True
                End If
                bCheckedForIsAssignedContactColumn = True
              End If
              If bHaveIsAssignedContactColumn Then
                Try
                  IsAssignedContact = CType(r("IsAssignedContact"), Integer)
                Catch
                End Try
              End If
              ' CODE, EMAIL, COMPANY, NAME and Type must exist. A missing column throws to the
              ' outer Catch, which discards every row and returns an empty list.
              Dim CA As New LorroRix.CaseAssociate With
                  {
                    .Code = r("CODE").ToString.Trim,
                    .Email = r("EMAIL").ToString.Trim,
                    .FullName = r("COMPANY").ToString.Trim,
                    .Name = r("NAME").ToString.Trim,
                    .Type = r("Type").ToString.Trim,
                    .IsAssignedContact = IsAssignedContact
                  }
              If bHaveOccupationColumn Then
                Try
                  CA.Occupation = r("Occupation").ToString.Trim
                Catch
                End Try
              End If
              lstAssocs.Add(CA)
            Next
          End If
        End If

        ' The object is released early, so the Finally block's KillKHDataObject receives Nothing
        ' and does nothing.
        KillKHDataObject(oKHData)
        oKHData = Nothing
      End If

      Return lstAssocs
    Catch ex As Exception
      Debug.DebugMessage(2, "Error in GetAssociates " + ex.Message)


      ' Any failure returns an empty list, never Nothing, so callers can iterate the result
      ' without a null check.
      Return New List(Of LorroRix.CaseAssociate)
    Finally
      If oDS IsNot Nothing Then
        Try : oDS.Dispose() : Catch : End Try
        oDS = Nothing
      End If

      KillKHDataObject(oKHData)
      oKHData = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Reports whether the ListCaseAssociatesNamesForNewProf statement can run. The result is cached,
  ''' so the probe query runs at most once per success or failure.
  ''' </summary>
  Public Shared Function CanListAssociatesForNewProf() As Boolean
    '  this function uses the new SP and avoid all the coding from the old way of doing it
    If (mnCanListAssociatesForNewProf = 1) Then Return True
    If (mnCanListAssociatesForNewProf = 2) Then Return False

    Dim oDS As DataSet = Nothing
    Dim oKHData As GalvoNix.KHData = Nothing

    ' The cache is set to supported before probing. It is rewritten to 2 when no dataset comes
    ' back or when an exception occurs.
    mnCanListAssociatesForNewProf = 1

    Try

      Dim lstAssocs As New List(Of LorroRix.CaseAssociate)

      ' The probe runs the real statement with empty and zero arguments. Whether a dataset returns
      ' decides the answer; its rows are ignored.
      Dim sSQL As String = Globals.GetSQLStatement("ListCaseAssociatesNamesForNewProf", {"", "0", "", "0", "", "0"})

      oKHData = GetGalvoNixObject()

      If oKHData Is Nothing = False Then
        Try
          oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch
        End Try

      End If

      If oDS Is Nothing = False Then
        Try
          oDS.Dispose()
        Catch
        End Try
        oDS = Nothing

        Return True
      Else
        mnCanListAssociatesForNewProf = 2
        Return False

      End If

    Catch ex As Exception
      mnCanListAssociatesForNewProf = 2
      Return False

    Finally
      If Not oDS Is Nothing Then
        ' On the success path oDS is already Nothing here. This dispose only matters when an
        ' exception left a dataset behind.
        oDS.Dispose()
      End If
      oDS = Nothing

      KillKHDataObject(oKHData)

    End Try

  End Function

  Public Shared Sub ListAssociatesForNewProf(ByVal oSuspiciousAddress As LorroRix.SuspiciousEmailAddress, _
                                             ByVal sSortBy As String, _
                                             ByVal nSortOrder As LorroRix.SuspiciousEmailAddress.PreferredSortOrder, _
                                             ByVal sSearch As String, _
                                             ByVal nMaxResults As Integer, _
                                             ByVal sCaseCode As String, _
                                             ByVal nLinkedToCase As LorroRix.SuspiciousEmailAddress.LinkedToCaseTypes)

    Dim oDS As DataSet = Nothing
    Dim oKHData As GalvoNix.KHData = Nothing

    ' The list is replaced before any work, so every early Exit Sub leaves the caller with an
    ' empty list rather than stale names.
    oSuspiciousAddress.AssociateNames = New List(Of LorroRix.AssociateName)
    Try
      Dim oRows As DataRowCollection

      ' Arguments in order: sort column, sort order, search text, maximum results, case code,
      ' linked-to-case type. Nothing becomes empty and single quotes are doubled, so "O'Brien" is
      ' embedded as "O''Brien".
      Dim sSQL As String = Globals.GetSQLStatement("ListCaseAssociatesNamesForNewProf", {If(sSortBy, String.Empty).Replace("'", "''"), CInt(nSortOrder).ToString(), If(sSearch, String.Empty).Replace("'", "''"), nMaxResults.ToString(), If(sCaseCode, String.Empty).Replace("'", "''"), CInt(nLinkedToCase).ToString()})

      oKHData = GetGalvoNixObject()

      If oKHData Is Nothing Then Exit Sub

      Try
        oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
      Catch
      End Try
      If oDS Is Nothing Then Exit Sub

      oRows = BL.DBManager.GetFirstRowSetFromDS(oDS)

      If oRows Is Nothing Then Exit Sub

      For Each oRow As DataRow In oRows
        Dim oName As New LorroRix.AssociateName
        oName.AssociateDisplayName = oRow("AssociateDisplayName").ToString()
        oName.AssociateType = oRow("AssociateType").ToString()
        oName.AssociateTypeCode = oRow("AssociateTypeCode").ToString()
        ' The column name contains spaces and must match the result set exactly.
        oName.LinkedToThisCase = oRow("Linked To This Case").ToString()
        oName.Code = oRow("CODE").ToString()
        oName.Name = oRow("NAME").ToString()
        oName.Address = oRow("ADDRESS").ToString()
        oName.Forename = oRow("FORENAME").ToString()
        oName.Surname = oRow("SURNAME").ToString()
        oName.LegalName = oRow("LEGALNAME").ToString()
        oName.LegalAddress = oRow("LEGALADDRESS").ToString()
        oName.Company = oRow("COMPANY").ToString()
        ' Stores the caller's search text as given, not the quote-escaped form sent in the SQL.
        oName.SearchString = sSearch

        oSuspiciousAddress.AssociateNames.Add(oName)
      Next

    Catch ex As Exception
      Debug.DebugMessage(2, "Error in ListAssociatesForNewProf " + ex.Message)

      ' Rows added before the exception are dropped by replacing the list with a new empty one.
      oSuspiciousAddress.AssociateNames = New List(Of LorroRix.AssociateName)

    Finally
      If Not oDS Is Nothing Then
        Try
          oDS.Dispose()
        Catch
        End Try
        oDS = Nothing
      End If

      KillKHDataObject(oKHData)
      oKHData = Nothing

    End Try

  End Sub

  Public Shared Sub GetSuggestedCaseAssociates(ByVal oSuspiciousAddress As LorroRix.SuspiciousEmailAddress)

    Dim oKHData As GalvoNix.KHData
    Dim oDS As DataSet = Nothing
    oKHData = Nothing

    ' Reset first so that the early exits and the Catch leave an empty suggestion list.
    oSuspiciousAddress.oSuggestions = New List(Of LorroRix.CaseAssociateSuggestion)

    Try
      Dim oRows As DataRowCollection

      ' The address has its single quotes doubled before insertion. A Nothing address throws here
      ' and ends with an empty suggestion list.
      Dim sSQL As String = Globals.GetSQLStatement("SuggestCaseAssociates", {oSuspiciousAddress.Address.Replace("'", "''")})

      oKHData = GetGalvoNixObject()

      If oKHData Is Nothing = False Then
        Try
          oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch
        End Try

      End If

      If oDS Is Nothing Then Exit Sub
      oRows = BL.DBManager.GetFirstRowSetFromDS(oDS)

      If oRows Is Nothing Then Exit Sub

      For Each oRow As DataRow In oRows
        Dim oAassocSuggestion As New LorroRix.CaseAssociateSuggestion

        oAassocSuggestion.Code = oRow("CODE").ToString()
        ' KEYID must convert to Integer. A value that cannot be converted throws to the Catch,
        ' which discards every suggestion already added.
        oAassocSuggestion.KEYID = CInt(oRow("KEYID"))
        oAassocSuggestion.Type = oRow("AssociateType").ToString()
        oAassocSuggestion.Name = oRow("AssociateName").ToString()
        Try
          ' Address is optional. It defaults to an empty string and keeps that value if the column
          ' is missing.
          oAassocSuggestion.Address = ""
          oAassocSuggestion.Address = oRow("Address").ToString()
        Catch
        End Try

        oSuspiciousAddress.oSuggestions.Add(oAassocSuggestion)
      Next

    Catch ex As Exception
      Debug.DebugMessage(2, "Error in GetSuggestedCaseAssociates " + ex.Message)

      oSuspiciousAddress.oSuggestions = New List(Of LorroRix.CaseAssociateSuggestion)

    Finally
      If Not oDS Is Nothing Then
        Try
          oDS.Dispose()
        Catch
        End Try
        oDS = Nothing
      End If
      KillKHDataObject(oKHData)
      oKHData = Nothing

    End Try

  End Sub

  Public Shared ReadOnly Property UseDocFolders As Boolean
    Get
      If mnUseDocFolders = 0 Then
        Dim sSQL As String = Globals.GetSQLStatement("GetEvlavelSetting", {"UseDocFolders"})
        Dim oKHData As GalvoNix.KHData = GetGalvoNixObject()

        ' Leaving the field at 0 means the next read tries again, unlike the query failures below,
        ' which cache False.
        If oKHData Is Nothing Then
          ' do nothing - we will come back here again next time
        Else
          Dim oDS As DataSet = Nothing
          Try
            oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
          Catch
          End Try
          ' Once a data object exists, the answer is fixed at 2 unless the setting reads exactly
          ' "True". A failed query or a missing row therefore caches False.
          mnUseDocFolders = 2
          If oDS IsNot Nothing Then
            Try
              If oDS.Tables(0).Rows(0).Item("KeyValue") = "True" Then mnUseDocFolders = 1
            Catch

            End Try
            Try
              oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
          End If
          KillKHDataObject(oKHData)
          oKHData = Nothing
        End If
      End If
      If mnUseDocFolders = 1 Then Return True
      Return False
    End Get
  End Property

  Public Shared ReadOnly Property DocFolderDefaultRootName As String
    Get
      ' A non-empty cached value is returned without touching the database.
      If Not String.IsNullOrEmpty(msDocFolderDefaultRootName) Then Return msDocFolderDefaultRootName
      Dim sSQL As String = Globals.GetSQLStatement("GetEvlavelSetting", {"DocFolderDefaultRootName"})
      Dim oKHData As GalvoNix.KHData = GetGalvoNixObject()
      If oKHData Is Nothing Then
        ' do nothing - we will come back here again next time
      Else
        Dim oDS As DataSet = Nothing
        Try
          oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch
        End Try
        ' The default is assigned as soon as a data object exists, so later reads never query
        ' again, even if this query failed.
        msDocFolderDefaultRootName = "Documents"
        If oDS IsNot Nothing Then
          Try
            Dim Row1 As DataRow = oDS.Tables(0).Rows(0)
            ' A non-empty trimmed setting value overrides the default. For example, "  Files "
            ' becomes "Files", and an all-blank value keeps "Documents".
            If Not String.IsNullOrEmpty(Row1.Item("KeyValue").ToString.Trim) Then msDocFolderDefaultRootName = Row1.Item("KeyValue").ToString.Trim
          Catch
          End Try
          Try
            oDS.Dispose()
          Catch
          End Try
          oDS = Nothing
        End If
        KillKHDataObject(oKHData)
        oKHData = Nothing
      End If
      ' Returns an empty string when no data object could be created, and the next read tries
      ' again.
      Return msDocFolderDefaultRootName

    End Get
  End Property

End Class
End Namespace
