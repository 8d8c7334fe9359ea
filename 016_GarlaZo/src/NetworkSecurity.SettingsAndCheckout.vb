' Holds shared settings and document checkout helpers for the NetworkSecurity class. Boolean
' settings are read once from SharedProc's configuration store into a cached flag (0 not yet read,
' 1 true, 2 false), and each setter writes configuration and the cache together. The
' client-document credentials are kept encrypted in configuration and decrypted into cached
' strings on first read. Except for ReconnectAndGetKHD, which hands its object back to the caller,
' each database helper takes a KHData from GetKHD, runs one or two stored procedure calls and
' disposes it afterwards. ReviewCheckouts and both Checkout overloads send a LocalHost value built
' the same way as the host part of GetMyAppName.
Imports System.IO
Imports GalvoNix
Imports KHCommonControls

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' RECONNECT CAN IMPUGN THE STATUS OF THE KHD
    ''' IF THE CALLER HAS THE KHD STORED AWAY, IT MAY GET DESTROYED BY THIS CALL
    ''' </summary>
    ''' <remarks>RECONNECT</remarks>
    Friend Shared Sub ReconnectAndGetKHD(ByRef oKHD As KHData)

        ' The Reconnect handler receives this flag by reference and sets it to True when the main
        ' application has reconnected; if no handler sets it, it stays False and the caller gets
        ' oKHD back as Nothing.
        Dim bReconnected As Boolean = False

        ' WE ARE RECONNECTING SO WE KILL THE OBJECT PASSED BY THE CALLING INSTANCE
        Try
            ' The old object is disposed first so it does not hold on to its connection; a dispose
            ' failure is ignored, and oKHD is cleared either way so the caller never keeps the
            ' stale instance.
            If oKHD IsNot Nothing Then
                oKHD.Dispose()
            End If
        Catch ' SERVER MAY HAVE GONE AWAY
        End Try

        oKHD = Nothing

        ' Close all existing connections whenever you reconnect
        Try
            ' Runs before the event so the application reconnects from a clean state; a failing
            ' reset is ignored so Reconnect is still raised.
            KHData.FullReset(False)
        Catch
        End Try

        ' ASK THE MAIN APPLICATION TO RECONNECT AND TELL US THE STATUS
        RaiseEvent Reconnect(bReconnected)

        If bReconnected Then

            ' NOW GET THE PASSED OBJECT THROUGH THE STANDARD FUNCTION
            Try
                ' A fresh object replaces the disposed one and is tagged with the current handler
                ' code and the name from GetMyAppName; if any of these three steps throws, the
                ' error is swallowed, so oKHD may come back Nothing or only partly set up.
                oKHD = GetKHD()
                oKHD.CurrentHandlerCode = CurrentHandlerCode
                oKHD.ApplicationName(GetMyAppName())
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds KHDesktop_, the host string from CKName, an underscore and the Windows session id, so
    ''' two sessions on one machine get different names; for domain CORP, machine PC01 and session 2
    ''' the result is KHDesktop_CORP-PC01_2.
    ''' </summary>
    Private Shared Function GetMyAppName() As String

        Dim p As Process = Process.GetCurrentProcess()

        Return "KHDesktop_" & CKName() & "_" & p.SessionId.ToString()

    End Function

    ''' <summary>
    ''' If reading the domain throws, the machine name alone is used, and if that throws too the
    ''' result stays "unknown". ReviewCheckouts and both Checkout overloads repeat this chain inline
    ''' for their LocalHost value, so a change here belongs there as well.
    ''' </summary>
    Private Shared Function CKName() As String
        Dim sTemp As String = "unknown"
        Try
            sTemp = Environment.UserDomainName & "-" & Environment.MachineName
        Catch
            Try
                sTemp = Environment.MachineName
            Catch

            End Try
        End Try
        Return sTemp
    End Function

    ''' <summary>
    ''' RETURNS THE SITEGUID
    ''' </summary>
    Public Shared ReadOnly Property SiteGuid() As String
        Get
            ' Reads straight through to Globals on every call; nothing is cached here.
            Return Globals.SiteGuid
        End Get
    End Property

    Public Shared Sub ResetSettings()
        Globals.ResetSettings()
    End Sub

    Public Shared Property ReplaceXLS() As Boolean
        Get
            ' Configuration is read only while the flag is 0. ReplaceXLS defaults to True: only
            ' "false" in any letter case, or exactly "2", gives False, so an empty or unknown
            ' value reads as True.
            If mnReplaceXLS = 0 Then
                ' UNSET - GET THE VALUE
                Dim sResult As String = SharedProc.GetConfigurationSetting("ReplaceXLS")
                If sResult.ToLower = "false" Then
                    mnReplaceXLS = 2
                ElseIf sResult = "2" Then
                    mnReplaceXLS = 2
                Else
                    mnReplaceXLS = 1
                End If
            End If

            If mnReplaceXLS = 2 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            ' Writing the cache with the configuration means later gets return the new value
            ' without rereading configuration.
            If value = False Then
                SharedProc.SetConfigurationSetting("ReplaceXLS", "False")
                mnReplaceXLS = 2
            Else
                SharedProc.SetConfigurationSetting("ReplaceXLS", "True")
                mnReplaceXLS = 1
            End If
        End Set
    End Property

	''' <summary>
	''' This specifies whether or not to automatically create a new versions of files that have been overwritten with replace file
	''' </summary>
	Public Shared Property ReplaceFileAsNewVersion() As Boolean
        Get
            ' Unlike ReplaceXLS this setting defaults to False: only "true" in any letter case, or
            ' exactly "1", turns it on.
            If mnReplaceFileAsNewVersion = 0 Then
                ' UNSET - GET THE VALUE
                Dim sResult As String = SharedProc.GetConfigurationSetting("ReplaceFileAsNewVersion")
                If sResult.ToLower = "true" Then
                    mnReplaceFileAsNewVersion = 1
                ElseIf sResult = "1" Then
                    mnReplaceFileAsNewVersion = 1
                Else
                    mnReplaceFileAsNewVersion = 2
                End If
            End If

            If mnReplaceFileAsNewVersion = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                SharedProc.SetConfigurationSetting("ReplaceFileAsNewVersion", "True")
                mnReplaceFileAsNewVersion = 1
            Else
                SharedProc.SetConfigurationSetting("ReplaceFileAsNewVersion", "False")
                mnReplaceFileAsNewVersion = 2
            End If
        End Set
    End Property

	''' <summary>
	''' This specifies whether or not to automatically create a new versions of file that have been modified
	''' </summary>
	Public Shared Property AlwaysSaveNewVersion() As Boolean
        Get
            ' Only the exact text "True" turns this on; "true" or "1" read as False, unlike the
            ' two settings above.
            If mnAlwaysSaveNewVersion = 0 Then
                ' UNSET - GET THE VALUE
                If SharedProc.GetConfigurationSetting("AlwaysSaveNewVersion") = "True" Then
                    mnAlwaysSaveNewVersion = 1
                Else
                    mnAlwaysSaveNewVersion = 2
                End If
            End If

            If mnAlwaysSaveNewVersion = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                SharedProc.SetConfigurationSetting("AlwaysSaveNewVersion", "True")
                mnAlwaysSaveNewVersion = 1
            Else
                SharedProc.SetConfigurationSetting("AlwaysSaveNewVersion", "False")
                mnAlwaysSaveNewVersion = 2
            End If
        End Set
    End Property

    Public Shared Property UseClientDocumentFolderSecurity() As Boolean
        Get
            ' When Globals.UseAzureBlobStorage is on, the flag is fixed at 2 (False) without
            ' reading configuration. The Azure check is made only while the flag is 0; a later set
            ' stores whatever value it is given.
            If mnUseClientDocumentFolderSecurity = 0 Then
                If Globals.UseAzureBlobStorage Then
                    mnUseClientDocumentFolderSecurity = 2
                Else
                    ' UNSET - GET THE VALUE
                    If SharedProc.GetConfigurationSetting("UseClientDocumentFolderSecurity") = "True" Then
                        mnUseClientDocumentFolderSecurity = 1
                    Else
                        mnUseClientDocumentFolderSecurity = 2
                    End If
                End If
            End If

            If mnUseClientDocumentFolderSecurity = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                SharedProc.SetConfigurationSetting("UseClientDocumentFolderSecurity", "True")
                mnUseClientDocumentFolderSecurity = 1
            Else
                SharedProc.SetConfigurationSetting("UseClientDocumentFolderSecurity", "False")
                mnUseClientDocumentFolderSecurity = 2
            End If
        End Set
    End Property

    ''' <summary>
    ''' The token must equal the encryption of a fixed phrase joined with today's local date as
    ''' yyyyMMdd, so a token made on one day stops matching after midnight. A match returns the user
    ''' name encrypted again; a mismatch returns an encrypted refusal text instead of throwing, so
    ''' the two can only be told apart after decrypting.
    ''' </summary>
    Public Shared Function GetClientDocumentsSecurityUserName(sValue As String) As String
        Dim sCheckValue As String = Encryption.Encrypt("KHFramework42GetClientDocumentSecurityUserName" & Date.Today.ToString("yyyyMMdd"))
        If sValue <> sCheckValue Then
            Return Encryption.Encrypt("NoClientDocumentSecurityUserNameForYou")
        Else
            Return Encryption.Encrypt(ClientDocumentsSecurityUserName)
        End If
    End Function

    ''' <summary>
    ''' Uses its own phrase, so a getter token is refused here. With a matching token, an empty
    ''' second argument stores an empty name, and anything else is decrypted and saved through
    ''' ClientDocumentsSecurityUserName, which encrypts it again for configuration; a wrong token
    ''' changes nothing and reports nothing.
    ''' </summary>
    Public Shared Sub SetClientDocumentsSecurityUserName(sValue1 As String, sValue2 As String)
        Dim sCheckValue As String = Encryption.Encrypt("KHFramework42SetClientDocumentSecurityUserName" & Date.Today.ToString("yyyyMMdd"))
        If sValue1 = sCheckValue Then
            If String.IsNullOrEmpty(sValue2) Then
                ClientDocumentsSecurityUserName = String.Empty
            Else
                ClientDocumentsSecurityUserName = Encryption.Decrypt(sValue2)
            End If

        End If
    End Sub

    ''' <summary>
    ''' While the cached name is Nothing, the getter reads the encrypted setting, decrypts it and
    ''' splits it at the first backslash: OFFICE\clerk gives domain OFFICE and user clerk, while a
    ''' name without a backslash leaves the domain empty.
    ''' </summary>
    Friend Shared Property ClientDocumentsSecurityUserName As String
        Get
            If msClientDocumentsSecurityUserName Is Nothing Then
                Dim sTemp As String = SharedProc.GetConfigurationSetting("ClientDocumentsSecurityUserName")
                ' Both parts become non-Nothing here even when no name is stored, which is what
                ' stops ClientDocumentsSecurityUser and ClientDocumentsSecurityDomain from calling
                ' this getter again.
                msClientDocumentsSecurityDomain = String.Empty
                msClientDocumentsSecurityUser = String.Empty
                If String.IsNullOrEmpty(sTemp) Then
                    ' NO USERNAME SET
                    msClientDocumentsSecurityUserName = String.Empty
                Else
                    msClientDocumentsSecurityUserName = Encryption.Decrypt(sTemp)
                    If msClientDocumentsSecurityUserName.IndexOf("\") < 0 Then
                        ' NO DOMAIN SPECIFIED
                        msClientDocumentsSecurityUser = msClientDocumentsSecurityUserName
                    Else
                        ' EXTRACT DOMAIN AND USERNAME AND STORE THEM
                        msClientDocumentsSecurityDomain = msClientDocumentsSecurityUserName.Substring(0, msClientDocumentsSecurityUserName.IndexOf("\"))
                        msClientDocumentsSecurityUser = msClientDocumentsSecurityUserName.Substring(msClientDocumentsSecurityUserName.IndexOf("\") + 1)
                    End If
                End If
            End If
            Return msClientDocumentsSecurityUserName
        End Get
        Set(value As String)
            ' A Nothing value stores an empty setting and caches empty strings directly. Any other
            ' value is encrypted into configuration and all three caches are set to Nothing, so
            ' the next read decrypts it again and redoes the domain split.
            If value Is Nothing Then
                SharedProc.SetConfigurationSetting("ClientDocumentsSecurityUserName", String.Empty)
                msClientDocumentsSecurityUserName = String.Empty
                msClientDocumentsSecurityDomain = String.Empty
                msClientDocumentsSecurityUser = String.Empty
            Else
                SharedProc.SetConfigurationSetting("ClientDocumentsSecurityUserName", Encryption.Encrypt(value))
                msClientDocumentsSecurityUserName = Nothing
                msClientDocumentsSecurityDomain = Nothing
                msClientDocumentsSecurityUser = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same date-based token check as the user-name getter, with its own phrase; a match returns
    ''' the password encrypted for the caller.
    ''' </summary>
    Public Shared Function GetClientDocumentsSecurityPassword(sValue As String) As String
        Dim sCheckValue As String = Encryption.Encrypt("KHFramework42GetClientDocumentSecurityPassword" & Date.Today.ToString("yyyyMMdd"))
        If sValue <> sCheckValue Then
            Return Encryption.Encrypt("NoClientDocumentSecurityUserNameForYou")
        Else
            Return Encryption.Encrypt(ClientDocumentsSecurityPassword)
        End If
    End Function

    ''' <summary>
    ''' With a matching token, the second argument is decrypted and stored through
    ''' ClientDocumentsSecurityPassword; an empty one stores an empty password, and a wrong token is
    ''' ignored without error.
    ''' </summary>
    Public Shared Sub SetClientDocumentsSecurityPassword(sValue1 As String, sValue2 As String)
        Dim sCheckValue As String = Encryption.Encrypt("KHFramework42SetClientDocumentSecurityPassword" & Date.Today.ToString("yyyyMMdd"))
        If sValue1 = sCheckValue Then
            If String.IsNullOrEmpty(sValue2) Then
                ClientDocumentsSecurityPassword = String.Empty
            Else
                ClientDocumentsSecurityPassword = Encryption.Decrypt(sValue2)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Follows the user-name pattern, but the setter caches the plain value straight away instead
    ''' of forcing a reread from configuration.
    ''' </summary>
    Friend Shared Property ClientDocumentsSecurityPassword As String
        Get
            If msClientDocumentsSecurityPassword Is Nothing Then
                Dim sTemp As String = SharedProc.GetConfigurationSetting("ClientDocumentsSecurityPassword")
                If String.IsNullOrEmpty(sTemp) Then
                    ' NO PASSWORD SET
                    msClientDocumentsSecurityPassword = String.Empty
                Else
                    msClientDocumentsSecurityPassword = Encryption.Decrypt(sTemp)
                End If
            End If
            Return msClientDocumentsSecurityPassword
        End Get
        Set(value As String)
            If value Is Nothing Then
                SharedProc.SetConfigurationSetting("ClientDocumentsSecurityPassword", String.Empty)
                msClientDocumentsSecurityPassword = String.Empty
            Else
                SharedProc.SetConfigurationSetting("ClientDocumentsSecurityPassword", Encryption.Encrypt(value))
                msClientDocumentsSecurityPassword = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reading ClientDocumentsSecurityUserName is done only for its side effect of filling this
    ''' field and the domain field; after that the cached part is returned.
    ''' </summary>
    Friend Shared ReadOnly Property ClientDocumentsSecurityUser() As String
        Get
            If msClientDocumentsSecurityUser Is Nothing Then
                Dim sDummy As String = ClientDocumentsSecurityUserName
            End If
            Return msClientDocumentsSecurityUser
        End Get
    End Property

    ''' <summary>
    ''' Same side-effect read as ClientDocumentsSecurityUser; a stored name without a backslash
    ''' gives an empty domain here.
    ''' </summary>
    Friend Shared ReadOnly Property ClientDocumentsSecurityDomain() As String
        Get
            If msClientDocumentsSecurityDomain Is Nothing Then
                Dim sDummy As String = ClientDocumentsSecurityUserName
            End If
            Return msClientDocumentsSecurityDomain
        End Get
    End Property

    Public Shared ReadOnly Property SCWPFolder() As String
        Get
            ' The folder is cached only after a successful lookup of the first row's SCWPFOLDER
            ' column. If GetKHD fails, the procedure throws or no row comes back, the field stays
            ' Nothing, this get returns Nothing and the next get tries the database again.
            If msSCWPFolder Is Nothing Then
                Dim oKHD As KHData = Nothing

                Try
                    oKHD = GetKHD()
                Catch
                End Try

                If oKHD IsNot Nothing Then
                    Dim oDs As DataSet = Nothing

                    Try
                        oDs = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetSCWPFolder]", True)
                        If oDs IsNot Nothing AndAlso oDs.Tables.Count > 0 AndAlso oDs.Tables(0).Rows.Count > 0 Then
                            msSCWPFolder = oDs.Tables(0).Rows(0)("SCWPFOLDER")
                        End If
                    Catch
                    End Try

                    If oDs IsNot Nothing Then
                        Try
                            oDs.Dispose()
                        Catch
                        End Try

                        oDs = Nothing
                    End If
                End If

                ' Once obtained, the connection is closed and then disposed, each step guarded on
                ' its own so a failure in one does not skip the other.
                If oKHD IsNot Nothing Then
                    Try
                        oKHD.CloseConnection()
                    Catch

                    End Try

                    Try
                        oKHD.Dispose()
                    Catch

                    End Try
                End If
            End If
            Return msSCWPFolder
        End Get
    End Property

    Public Shared Property UseCheckoutFunctionality() As Boolean
        Get
            ' Defaults to True: only the exact text "False" turns checkout off, so an empty,
            ' missing or differently cased value leaves it on.
            If mnUseCheckoutFunctionality = 0 Then
                ' UNSET - GET THE VALUE
                If SharedProc.GetConfigurationSetting("UseCheckoutFunctionality") = "False" Then
                    mnUseCheckoutFunctionality = 2
                Else
                    mnUseCheckoutFunctionality = 1
                End If
            End If

            If mnUseCheckoutFunctionality = 2 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If value Then
                SharedProc.SetConfigurationSetting("UseCheckoutFunctionality", "True")
                mnUseCheckoutFunctionality = 1
            Else
                SharedProc.SetConfigurationSetting("UseCheckoutFunctionality", "False")
                mnUseCheckoutFunctionality = 2
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends the handler and this workstation's host string to ky_NETSPMyLocalCheckouts and undoes
    ''' any returned checkout whose local file is no longer there. Any failure before or during the
    ''' loop ends the review silently, and the data set and connection are disposed in the Finally
    ''' block whatever happens.
    ''' </summary>
    Public Shared Sub ReviewCheckouts(sCurrentHandler As Object)
        Dim sHostname As String = "unknown"
        Try
            sHostname = Environment.UserDomainName & "-" & Environment.MachineName
        Catch
            Try
                sHostname = Environment.MachineName
            Catch
            End Try
        End Try

        Dim oKHD As KHData = Nothing
        Dim oDs As DataSet = Nothing

        Try
            oKHD = GetKHD()

            Dim pHandler As New OleDb.OleDbParameter("Handler", Data.OleDb.OleDbType.VarChar, 10)
            pHandler.Value = sCurrentHandler

            Dim pLocalHost As New OleDb.OleDbParameter("LocalHost", Data.OleDb.OleDbType.VarChar, 100)
            pLocalHost.Value = sHostname

            Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {pHandler, pLocalHost}

            oDs = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPMyLocalCheckouts]", oParams)
            ' Only the first table is read; a row whose LocalPath is empty or cannot be read is
            ' skipped.
            For Each oRow As DataRow In oDs.Tables(0).Rows
                Dim sLocalPath As String = String.Empty

                Try
                    sLocalPath = oRow("LocalPath")
                Catch
                End Try

                If Not String.IsNullOrEmpty(sLocalPath) Then
                    ' RULES
                    ' IF THE FILE IS OVER 20 SECS OLD THEN IT IS POSSIBLE THAT IT HAS BEEN MANUALLY DELETED
                    ' OR THAT THE WORKSTATION HAS POWERED OFF WITHOUT THE APPLICATION SHUTTING DOWN CORRECTLY
                    Dim bTestExists As Boolean = True
                    Try
                        ' Rows checked out less than 20 seconds ago are left alone: with
                        ' CheckedOutAt at 10:00:00 the file is tested at 10:00:25 but not at
                        ' 10:00:15. If CheckedOutAt cannot be converted to a date, bTestExists
                        ' stays True and the row is skipped.
                        If CDate(oRow("CheckedOutAt")).AddSeconds(20) <= Date.Now Then
                            bTestExists = File.Exists(sLocalPath)
                        End If
                    Catch
                    End Try

                    If Not bTestExists Then
                        Dim nTrackReference As Integer = 0

                        Try
                            nTrackReference = oRow("TrackReference")
                        Catch ex As Exception
                            ' ERROR WHEN GETTING TRACKREFERENCE
                        End Try

                        ' The integer is used as a condition, so a TrackReference of 0, or one
                        ' that could not be read, skips the undo.
                        If nTrackReference Then
                            ' UNDO THE CHECKOUT
                            Dim pTrackReference As New OleDb.OleDbParameter("TrackReference", Data.OleDb.OleDbType.Integer)
                            pTrackReference.Value = nTrackReference

                            ' A new handler parameter: pHandler still belongs to the lookup's command,
                            ' and a parameter held by one command is refused by another.
                            oParams = New OleDb.OleDbParameter() {pTrackReference, New OleDb.OleDbParameter("Handler", Data.OleDb.OleDbType.VarChar, 10) With {.Value = sCurrentHandler}}

                            Try
                                ' Each undo runs on its own; a failure leaves that checkout in
                                ' place and the loop goes on to the next row.
                                oKHD.ExecuteNonQuery("[dbo].[ky_NETSPUndoCheckoutTrackReference]", oParams, True)
                            Catch
                                ' NOT FUSSED IF WE FAIL TO UNDO THE CHECKOUT
                            End Try
                        End If

                    End If

                End If
            Next
        Catch ex As Exception

        Finally
            If oDs IsNot Nothing Then
                Try
                    oDs.Dispose()
                Catch
                End Try

                oDs = Nothing
            End If

            If oKHD IsNot Nothing Then
                Try
                    oKHD.Dispose()
                Catch
                End Try

                oKHD = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Registers a checkout of one tracked file for this handler and host through
    ''' ky_NETSPCheckoutTrackReference and returns the record it sends back. Any exception, such as
    ''' a missing path or an empty result, yields Nothing, so callers cannot tell failures apart.
    ''' </summary>
    Public Shared Function Checkout(nTrackReference As Integer, sFile As String, sCurrentHandler As String) As CheckoutStatus
        Dim oKHD As KHData = Nothing
        Dim oDs As DataSet = Nothing
        Dim sHostname As String = "unknown"
        Try
            sHostname = Environment.UserDomainName & "-" & Environment.MachineName
        Catch
            Try
                sHostname = Environment.MachineName
            Catch
            End Try
        End Try

        Try
            oKHD = GetKHD()

            ' With no file given, the path is read from DiaryAttachmentSelector; sFile is passed
            ' by value, so the looked-up path only names the local copy and is not returned to the
            ' caller.
            If String.IsNullOrEmpty(sFile) Then
                Dim sSQL As String = "SELECT [FILEPATH] FROM [dbo].[DiaryAttachmentSelector] WHERE [TrackReference] = " & nTrackReference.ToString

                oDs = oKHD.FillDataSetFromStatementWithoutTransaction(sSQL)
                sFile = oDs.Tables(0).Rows(0)("FILEPATH")

                ' The lookup data set is disposed here so oDs can hold the checkout result; the
                ' Finally block disposes only whatever oDs holds last.
                oDs.Dispose()
                oDs = Nothing
            End If

            ' The temp folder and its MoveActionTemp subfolder are created if missing before the
            ' local path is built.
            Dim sLocalPath As String = Globals.FrameworkTempFolderPath
            If Not Directory.Exists(sLocalPath) Then
                Directory.CreateDirectory(sLocalPath)
            End If

            sLocalPath = Path.Combine(sLocalPath, "MoveActionTemp")
            If Not Directory.Exists(sLocalPath) Then
                Directory.CreateDirectory(Path.Combine(sLocalPath, "MoveActionTemp"))
            End If

            ' The path sent to the database is MoveActionTemp under the temp folder plus the
            ' file's name, so C:\Docs\Letter.docx becomes <temp
            ' folder>\MoveActionTemp\Letter.docx.
            sLocalPath = Path.Combine(sLocalPath, Path.GetFileName(sFile))

            Dim pTrackReference As New OleDb.OleDbParameter("TrackReference", Data.OleDb.OleDbType.Integer)
            pTrackReference.Value = nTrackReference

            Dim pHandler As New OleDb.OleDbParameter("Handler", Data.OleDb.OleDbType.VarChar, 10)
            pHandler.Value = sCurrentHandler

            Dim pLocalHost As New OleDb.OleDbParameter("LocalHost", Data.OleDb.OleDbType.VarChar, 100)
            pLocalHost.Value = sHostname

            Dim pLocalPath As New OleDb.OleDbParameter("LocalPath", Data.OleDb.OleDbType.VarChar, 500)
            pLocalPath.Value = sLocalPath

            Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {pTrackReference, pHandler, pLocalHost, pLocalPath}

            oDs = oKHD.FillDataSet("[dbo].[ky_NETSPCheckoutTrackReference]", oParams)

            ' Only the first row of the first table is used; an empty result throws here and the
            ' method returns Nothing.
            Dim oRow As DataRow = oDs.Tables(0).Rows(0)

            Dim oCheckoutStatus As New CheckoutStatus
            oCheckoutStatus.sCheckedOutToHandler = oRow("Handler")
            oCheckoutStatus.dCheckedOutAt = oRow("CheckedOutAt")
            oCheckoutStatus.dCheckedOutLastWriteTime = oRow("LastWriteTime")
            oCheckoutStatus.sCheckedOutLocalHost = oRow("LocalHost")
            oCheckoutStatus.sCheckedOutLocalPath = oRow("LocalPath")
            oCheckoutStatus.sCheckedOutBy = oRow("CheckedOutBy")

            oRow = Nothing

            Return oCheckoutStatus
        Catch
            Return Nothing
        Finally
            If oDs IsNot Nothing Then
                Try
                    oDs.Dispose()
                Catch
                End Try

                oDs = Nothing
            End If

            If oKHD IsNot Nothing Then
                Try
                    oKHD.Dispose()
                Catch
                End Try

                oKHD = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Fetches a file's details and checks it out in one call to ky_NETFetchAndCheckout. nVersion
    ''' is both sent and overwritten, while sCaseCode, sFile and bReadOnly are filled only when the
    ''' call succeeds. The result is an error status with a negative ReturnValue, a full checkout
    ''' record with ReturnValue 0, Nothing when the procedure succeeds without a second result set,
    ''' or ReturnValue -3 when an exception is caught.
    ''' </summary>
    Public Shared Function Checkout(nTrackReference As Integer, sSiteGuid As String, sCurrentHandler As String, sEditableExtensions As String,
                                            ByRef sCaseCode As String, ByRef nVersion As Integer, ByRef sFile As String, ByRef bReadOnly As Boolean) As CheckoutStatus
        Dim oKHD As KHData = Nothing
        Dim oDs As DataSet = Nothing
        Dim sHostname As String = "unknown"
        Try
            sHostname = Environment.UserDomainName & "-" & Environment.MachineName
        Catch
            Try
                sHostname = Environment.MachineName
            Catch
            End Try
        End Try

        Try
            oKHD = GetKHD()

            Dim sLocalPath As String = Globals.FrameworkTempFolderPath
            If Not Directory.Exists(sLocalPath) Then
                Directory.CreateDirectory(sLocalPath)
            End If

            sLocalPath = Path.Combine(sLocalPath, "MoveActionTemp")
            If Not Directory.Exists(sLocalPath) Then
                Directory.CreateDirectory(Path.Combine(sLocalPath, "MoveActionTemp"))
            End If

            ' These parameter names carry the @ prefix, unlike the first overload, and LocalPath
            ' holds only the MoveActionTemp folder, since the file path comes back from the
            ' procedure as FilePath.
            Dim pHandler As New OleDb.OleDbParameter("@Handler", Data.OleDb.OleDbType.VarChar, 10)
            pHandler.Value = sCurrentHandler

            Dim pSiteGuid As New OleDb.OleDbParameter("@SiteGuid", Data.OleDb.OleDbType.VarChar, 36)
            pSiteGuid.Value = sSiteGuid

            Dim pTrackReference As New OleDb.OleDbParameter("@TrackReference", Data.OleDb.OleDbType.Integer)
            pTrackReference.Value = nTrackReference

            Dim pVersion As New OleDb.OleDbParameter("@Version", Data.OleDb.OleDbType.Integer)
            pVersion.Value = nVersion

            Dim pLocalHost As New OleDb.OleDbParameter("@LocalHost", Data.OleDb.OleDbType.VarChar, 100)
            pLocalHost.Value = sHostname

            Dim pLocalPath As New OleDb.OleDbParameter("@LocalPath", Data.OleDb.OleDbType.VarChar, 500)
            pLocalPath.Value = sLocalPath

            Dim pEditableExt As New OleDb.OleDbParameter("@EditableExtensions", Data.OleDb.OleDbType.VarChar, -1)
            pEditableExt.Value = sEditableExtensions

            Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {pHandler, pSiteGuid, pTrackReference, pVersion, pLocalHost, pLocalPath, pEditableExt}

            oDs = oKHD.FillDataSet("[dbo].[ky_NETFetchAndCheckout]", oParams)

            Dim oRow As DataRow = oDs.Tables(0).Rows(0)

            Dim oCheckoutStatus As CheckoutStatus
            ' A negative ReturnValue stops processing: only ReturnValue and Error are copied, and
            ' the ByRef arguments keep the values the caller passed in.
            If oRow("ReturnValue") < 0 Then
                oCheckoutStatus = New CheckoutStatus
                oCheckoutStatus.ReturnValue = oRow("ReturnValue")
                oCheckoutStatus.Error = oRow("Error")
            Else
                nVersion = oRow("Version")
                sFile = oRow("FilePath")
                bReadOnly = oRow("ReadOnly")
                sCaseCode = oRow("CASECODE")

                ' CHECKOUT WAS DONE
                If oDs.Tables.Count > 1 Then
                    ' A second table holds the checkout record; without one the method returns
                    ' Nothing even though the ByRef outputs are already filled, so here Nothing
                    ' does not mean failure, unlike in the first overload.
                    Dim oCheckedOut As DataRow = oDs.Tables(1).Rows(0)
                    oCheckoutStatus = New CheckoutStatus
                    oCheckoutStatus.sCheckedOutToHandler = oCheckedOut("Handler")
                    oCheckoutStatus.dCheckedOutAt = oCheckedOut("CheckedOutAt")
                    oCheckoutStatus.dCheckedOutLastWriteTime = oCheckedOut("LastWriteTime")
                    oCheckoutStatus.sCheckedOutLocalHost = oCheckedOut("LocalHost")
                    oCheckoutStatus.sCheckedOutLocalPath = oCheckedOut("LocalPath")
                    oCheckoutStatus.sCheckedOutBy = oCheckedOut("CheckedOutBy")
                    oCheckoutStatus.ReturnValue = 0
                    oCheckoutStatus.Error = String.Empty
                    oCheckedOut = Nothing
                Else
                    oCheckoutStatus = Nothing
                End If
            End If

            oRow = Nothing

            Return oCheckoutStatus
        Catch ex As Exception
            ' Exceptions become a status instead of being rethrown: ReturnValue -3 and an Error
            ' made of the HResult as ConvertHResultToHexString formats it, a dash and the
            ' exception message.
            Return New CheckoutStatus With {.ReturnValue = -3,
                                            .Error = ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                                            }
        Finally
            If oDs IsNot Nothing Then
                Try
                    oDs.Dispose()
                Catch
                End Try

                oDs = Nothing
            End If

            If oKHD IsNot Nothing Then
                Try
                    oKHD.Dispose()
                Catch
                End Try

                oKHD = Nothing
            End If
        End Try
    End Function

End Class
