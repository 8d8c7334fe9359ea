' Part of the add-in module class, covering COM registration hooks, Azure database credential
' recovery and checking, typed access to the host Office application, auto-save timer setup,
' recovery backup cleanup and a cached temp folder. AzureAuthentication reads encrypted roaming
' values and decrypts them. It parses the connection string into its ByRef outputs and test-opens
' an OLE DB connection. If any required value is missing or the open fails, it hands the values to
' KHAzureAuthentication. CheckConnectionValid reads the connection state stored in GalvoNix.KHData
' and, when given a case document, resets and reauthenticates once before reporting failure to the
' user.
Imports System.IO

Imports System.Windows.Forms

Imports Microsoft.Win32
Imports Microsoft.Office.Core

Imports GalvoNix.KHCommonControls

Imports AddinExpress.MSO

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Private Fields"

#Region "Events / Timers"
    ''' <summary>
    ''' Declared WithEvents so that methods of this class can bind to the recovery-file timer's
    ''' events through Handles clauses.
    ''' </summary>
    Private WithEvents mtCheckRecoveryFiles As Timer
#End Region

#End Region

#Region "API"
    ''' <summary>
    ''' Creates the container on the first call only, so later calls return the same instance.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        ' AddinExpress support (design time)
        If (components Is Nothing) Then components = New System.ComponentModel.Container()
        Return components
    End Function

    ''' <summary>
    ''' Runs when the assembly is registered for COM and passes the type straight to the Add-in
    ''' Express registration routine.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub AddinRegister(t As Type)
        ADXRegister(t)
    End Sub

    ''' <summary>
    ''' The counterpart of AddinRegister, run when the assembly is unregistered for COM.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(t As Type)
        ADXUnregister(t)
    End Sub
    ''' <summary>
    ''' Overridden only to call the base implementation and adds no behaviour.
    ''' </summary>
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

    ''' <summary>
    ''' Call SetAzureBlobStorageWithoutUpdate on the GarlaZo object
    ''' </summary>
    ''' <param name="bValue">Is Azure used? (boolean)</param>
    ''' <param name="sAzureBlobStorageAccountName">Azure Blob Storage account name. May be empty.</param>
    ''' <param name="sAzureBlobStorageAccountKey">Azure Blob Storage account key. May be empty.</param>
    ''' <param name="sAzureBlobStorageBriefMirrors">Azure brief mirrors container name. May be empty.</param>
    ''' <param name="sAzureBlobStorageBriefs">Azure briefs container name. May be empty.</param>
    ''' <param name="sAzureBlobStorageClientFolder">Azure client folder container name. May be empty.</param>
    ''' <param name="sAzureBlobStorageClientVersionsFolder">Azure client versions container name. May be empty.</param>
    ''' <param name="sAzureBlobStorageTemplatesFolder">Azure resources container name. May be empty.</param>
    Public Sub SetAzureBlobStorageWithoutUpdate(ByVal bValue As Boolean, ByVal sAzureBlobStorageAccountName As String, ByVal sAzureBlobStorageAccountKey As String, ByVal sAzureBlobStorageBriefMirrors As String, ByVal sAzureBlobStorageBriefs As String, ByVal sAzureBlobStorageClientFolder As String, ByVal sAzureBlobStorageClientVersionsFolder As String, ByVal sAzureBlobStorageTemplatesFolder As String)
        ' Forwards every argument unchanged and in the same order, including empty strings, with
        ' no checks made here.
        GarlaZo.NetworkSecurity.SetAzureBlobStorageWithoutUpdate(bValue, _
                                                                           sAzureBlobStorageAccountName, _
                                                                           sAzureBlobStorageAccountKey, _
                                                                           sAzureBlobStorageBriefMirrors, _
                                                                           sAzureBlobStorageBriefs, _
                                                                           sAzureBlobStorageClientFolder, _
                                                                           sAzureBlobStorageClientVersionsFolder, _
                                                                           sAzureBlobStorageTemplatesFolder)

    End Sub

    ''' <summary>
    ''' sAzureMaster and sAzureProvider are inputs only. The ByRef server, database, user and
    ''' password outputs are overwritten only when the parsed connection string supplies a non-empty
    ''' value, so the caller's earlier values survive otherwise. The email address is always
    ''' replaced.
    ''' </summary>
    Public Shared Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)
        Dim sConnectionString As String = String.Empty
        Dim sRoamingKey As String = String.Empty

        Try
            ' Any failure reading the "RP" roaming value leaves an empty key. The decrypted key
            ' serves only as a gate for reading the connection string.
            sRoamingKey = KHAzureAuthentication.Evlavel365Authentication.GetRoamingValue("RP", String.Empty)
        Catch
            sRoamingKey = String.Empty
        End Try

        If Not String.IsNullOrEmpty(sRoamingKey) Then
            Try
                sRoamingKey = Encryption.Decrypt(sRoamingKey)
            Catch
                sRoamingKey = String.Empty
            End Try
        End If

        ' The connection string is read only when the key decrypted to a non-empty value.
        ' Otherwise it stays empty, and later steps fall through to authentication.
        If sRoamingKey <> String.Empty Then
            Try
                sConnectionString = KHAzureAuthentication.Evlavel365Authentication.GetRoamingValue("RQ", String.Empty)
            Catch
                sConnectionString = String.Empty
            End Try
        End If

        If Not String.IsNullOrEmpty(sConnectionString) Then
            Try
                sConnectionString = Encryption.Decrypt(sConnectionString)
            Catch
                sConnectionString = String.Empty
            End Try
        End If

        ' A Provider entry is added only when none is present. For an empty connection string this
        ' produces "Provider=X;", which has no server, so authentication is then required.
        If sConnectionString.IndexOf("Provider=", 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
            sConnectionString = "Provider=" & sAzureProvider & ";" & sConnectionString
        End If

        Dim bRequireAuthentication As Boolean

        ' Each semicolon-separated part is matched by its lowercased prefix, in the order server,
        ' database, user, then password. The password branch matches "password" or "pwd" anywhere
        ' in the part, not just at its start.
        Dim asConnectionParts As String() = sConnectionString.Split(New Char() {";"c})
        For Each sPart As String In asConnectionParts
            Dim sValue As String = String.Empty

            If sPart.ToLower().IndexOf("server") = 0 Then
                Try
                    ' The value is everything after the first "=". If a part has no "=", IndexOf
                    ' gives -1, the Substring starts at 0 and the whole part is taken as the
                    ' value.
                    sValue = sPart.Substring(sPart.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    ' The "tcp:" prefix is removed case-insensitively, because ToLower is applied
                    ' before the comparison.
                    If sValue.ToLower().IndexOf("tcp:") = 0 Then
                        sValue = sValue.Substring(4)
                    End If
                    ' The port is split at the last comma and keeps that comma. For example,
                    ' "tcp:host.example,1433" gives the server "host.example" and the port
                    ' ",1433".
                    If sValue.LastIndexOf(",") > -1 Then
                        sAzurePort = sValue.Substring(sValue.LastIndexOf(","))
                        sAzureServer = sValue.Substring(0, sValue.LastIndexOf(","))
                    Else
                        sAzurePort = String.Empty
                        sAzureServer = sValue
                    End If
                End If
            ElseIf sPart.ToLower().IndexOf("initial catalog") = 0 Or sPart.ToLower().IndexOf("database") = 0 Then
                Try
                    sValue = sPart.Substring(sPart.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    sAzureDatabase = sValue
                End If
            ElseIf sPart.ToLower().IndexOf("user") = 0 Then
                Try
                    sValue = sPart.Substring(sPart.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    sAzureUsername = sValue
                End If
            ElseIf sPart.ToLower().IndexOf("password") > -1 Or sPart.ToLower().IndexOf("pwd") > -1 Then
                Try
                    sValue = sPart.Substring(sPart.IndexOf("=") + 1).Trim()
                Catch
                End Try
                If Not String.IsNullOrEmpty(sValue) Then
                    sAzurePassword = sValue
                End If
            End If
        Next

        ' The email is always cleared before the "RR" roaming value is read. If decryption throws,
        ' the value as read is kept.
        sAzureEmailAddress = String.Empty
        Try
            sAzureEmailAddress = KHAzureAuthentication.Evlavel365Authentication.GetRoamingValue("RR", String.Empty)
        Catch ex As Exception
            sAzureEmailAddress = String.Empty
        End Try

        If Not String.IsNullOrEmpty(sAzureEmailAddress) Then
            Try
                sAzureEmailAddress = Encryption.Decrypt(sAzureEmailAddress)
            Catch
            End Try
        End If

        ' All five values must be non-empty to skip authentication. The checks stop at the first
        ' empty value, because each later test needs bRequireAuthentication to still be False.
        bRequireAuthentication = False
        If String.IsNullOrEmpty(sAzureServer) Then
            bRequireAuthentication = True
        End If
        If Not bRequireAuthentication AndAlso String.IsNullOrEmpty(sAzureDatabase) Then
            bRequireAuthentication = True
        End If
        If Not bRequireAuthentication AndAlso String.IsNullOrEmpty(sAzureEmailAddress) Then
            bRequireAuthentication = True
        End If
        If Not bRequireAuthentication AndAlso String.IsNullOrEmpty(sAzureUsername) Then
            bRequireAuthentication = True
        End If
        If Not bRequireAuthentication AndAlso String.IsNullOrEmpty(sAzurePassword) Then
            bRequireAuthentication = True
        End If

        ' The parsed values are proven only by actually opening the connection. Any exception
        ' forces authentication, and the Finally block closes and disposes the connection whether
        ' or not the open succeeded.
        If Not bRequireAuthentication Then
            Dim oConnection As System.Data.OleDb.OleDbConnection = Nothing
            Try
                oConnection = New System.Data.OleDb.OleDbConnection()
                oConnection.ConnectionString = sConnectionString
                oConnection.Open()
            Catch ex As Exception
                bRequireAuthentication = True
            Finally
                If oConnection IsNot Nothing Then
                    Try
                        If oConnection.State = ConnectionState.Open Then
                            oConnection.Close()
                        End If
                    Catch
                    End Try
                    Try
                        oConnection.Dispose()
                    Catch
                    End Try
                    oConnection = Nothing
                End If
            End Try
        End If

        ' Reached when a value was missing or the test open failed, passing the values gathered so
        ' far.
        If bRequireAuthentication Then
            KHAzureAuthentication.AzureAuthentication.AzureAuthentication(sAzureMaster, sAzureProvider, sAzureServer, sAzurePort, sAzureDatabase, sAzureUsername, sAzurePassword, sAzureEmailAddress)
        End If
    End Sub

    ''' <summary>
    ''' The connection counts as valid when the stored DB type is not "AzureSQL", or when it is
    ''' "AzureSQL" and the connection string does not contain "tcp:;". For example,
    ''' "Server=tcp:;Database=x" contains it and fails. An exception while reading leaves
    ''' bNotConnected True.
    ''' </summary>
    Public Shared Function CheckConnectionValid(ByVal oCaseDoc As KHCaseDocs.CaseDoc, ByVal oHost As Object) As Boolean
        Dim bResult As Boolean
        Dim bNotConnected As Boolean = True

        Try
            If GalvoNix.KHData.GetDataValue("DTValue", GalvoNix.KHData.ConnectionInfo.DBType) = "AzureSQL" Then
                If GalvoNix.KHData.GetDataValue("AllTogetherNow", GalvoNix.KHData.ConnectionInfo.ConnectionString).IndexOf("tcp:;") = -1 Then
                    bNotConnected = False
                End If
            Else
                bNotConnected = False
            End If
        Catch
        End Try

        ' A single retry happens only when a case document is supplied. The state is fully reset
        ' before CheckAzureAuthentication, and the same test is repeated only if that call reports
        ' success.
        If oCaseDoc IsNot Nothing Then
            If bNotConnected Then
                GalvoNix.KHData.FullReset()
                Dim bAuthenticated As Boolean = False
                CheckAzureAuthentication(oCaseDoc, oHost, bAuthenticated)
                If bAuthenticated Then
                    Try
                        If GalvoNix.KHData.GetDataValue("DTValue", GalvoNix.KHData.ConnectionInfo.DBType) = "AzureSQL" Then
                            If GalvoNix.KHData.GetDataValue("AllTogetherNow", GalvoNix.KHData.ConnectionInfo.ConnectionString).IndexOf("tcp:;") = -1 Then
                                bNotConnected = False
                            End If
                        Else
                            bNotConnected = False
                        End If
                    Catch
                    End Try
                End If
            End If
        End If

        ' On failure the values are reset, the user is told, KHData is reset again and the shared
        ' mbConnectionChecked flag is cleared before returning False.
        If bNotConnected Then
            KHCaseDocs.CommonMethods.ResetValues()
            MsgBox("You don't appear to be logged in to Evlavel" & vbCrLf & vbCrLf & _
                   "This may be due to a temporary problem with your network connection" & vbCrLf & vbCrLf & _
                   "Please make sure that you are connected to your Network or WiFi and that you are logged in to Evlavel and try again" & vbCrLf & vbCrLf & _
                   "If this issue persists, please save the document to your own PC or laptop so you can capture it to Evlavel later", _
                   MsgBoxStyle.Information, "Could not perform the requested action")
            GalvoNix.KHData.FullReset()
            mbConnectionChecked = False
            bResult = False
        Else
            bResult = True
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Passes Nothing for the case document, so this overload never retries authentication and only
    ''' reports the current state.
    ''' </summary>
    Public Shared Function CheckConnectionValid() As Boolean
        Return CheckConnectionValid(Nothing, Nothing)
    End Function

#End Region

#Region "API - Declarations / Methods"
    ''' <summary>
    ''' Shadows the base property. TryCast returns Nothing when the current instance is not an
    ''' AddinModule.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
        Get
            Return TryCast(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    ''' <summary>
    ''' Each host accessor returns Nothing unless the host application is of that type, so at most
    ''' one of the three is non-Nothing.
    ''' </summary>
    Public ReadOnly Property ExcelApp() As Microsoft.Office.Interop.Excel.Application
        Get
            Return TryCast(MyBase.HostApplication, Microsoft.Office.Interop.Excel.Application)
        End Get
    End Property

    Public ReadOnly Property WordApp() As Microsoft.Office.Interop.Word.Application
        Get
            Return TryCast(MyBase.HostApplication, Microsoft.Office.Interop.Word.Application)
        End Get
    End Property

    Public ReadOnly Property PowerPointApp() As Microsoft.Office.Interop.PowerPoint.Application
        Get
            Return TryCast(MyBase.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
        End Get
    End Property

    ''' <summary>
    ''' Drops the case document reference and forces a garbage collection during shutdown, ignoring
    ''' any exception from either step.
    ''' </summary>
    Private Sub AddinModule_AddinBeginShutdown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.AddinBeginShutdown
        Try
            moCaseDoc = Nothing
        Catch
        End Try
        Try
            GC.Collect()
        Catch
        End Try
    End Sub
#End Region

#Region "Auto Save / Recovery"
    ''' <summary>
    ''' Any existing timer is stopped and disposed first, so at most one auto-save timer exists. A
    ''' new one is created only when auto-save is not None.
    ''' </summary>
    Private Shared Sub AutoSaveSettingChanged()
        If mtAutoSaveTimer IsNot Nothing Then
            Try
                mtAutoSaveTimer.Stop()
            Catch
            End Try
            Try
                mtAutoSaveTimer.Dispose()
            Catch
            End Try
            mtAutoSaveTimer = Nothing
        End If

        If KHCaseDocs.CaseDoc.AutoSave <> KHCaseDocs.CaseDoc.AutoSaveSettings.None Then
            Try
                mtAutoSaveTimer = New Timer()
                ' The interval setting is in minutes and is converted to milliseconds; for
                ' example, 5 gives 300000. An interval of 0 makes the Windows Forms Timer throw,
                ' which is caught, leaving a timer that was created but never started.
                mtAutoSaveTimer.Interval = KHCaseDocs.CaseDoc.AutoSaveInterval * 60000
                mtAutoSaveTimer.Start()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes files in the recovery backup folder whose last write time is more than 30 days
    ''' before now. A missing or unreadable folder leaves an empty array, so the loop does nothing.
    ''' </summary>
    Private Shared Sub CleanRecoveryBackupFolder(ByVal sRecoveryBackup As String)
        Dim asFiles As String() = New String() {}

        Try
            If Directory.Exists(sRecoveryBackup) Then
                asFiles = Directory.GetFiles(sRecoveryBackup)
            End If
        Catch ex As Exception
        End Try

        ' Each file is handled in its own Try, so a failure on one file does not stop the rest
        ' from being checked.
        For Each sFile As String In asFiles
            Try
                If File.Exists(sFile) Then
                    If DateTime.Compare(File.GetLastWriteTime(sFile).AddDays(30), DateTime.Now) < 0 Then
                        GarlaZo.NetworkSecurity.DeleteFileHard(sFile)
                        sFile = String.Empty
                    End If
                Else
                    sFile = String.Empty
                End If
            Catch ex As Exception
                sFile = String.Empty
            End Try
        Next
    End Sub
#End Region

#Region "Temp Folder"
    ''' <summary>
    ''' The first call creates the folder and caches its path. Later calls return the cached path,
    ''' unless CreateATempFolder returned an empty string, in which case it is called again.
    ''' </summary>
    Private ReadOnly Property TempFolderPath() As String
        Get
            ' cache the result to support new logic per addon instance
            If String.IsNullOrEmpty(msTempFolder) Then
                'Per-Addon-Instance Temp Folder
                msTempFolder = CreateATempFolder(True)
            End If
            Return msTempFolder
        End Get
    End Property
#End Region

End Class
