' Shared Add-in Express module for the Word, Excel and PowerPoint add-in: it declares the ribbon,
' backstage, keyboard and application-event components and checks the database connection before
' case documents are used. CheckAzureAuthentication runs a one-time probe, guarded by the shared
' mbConnectionChecked flag, and shows a detailed message on failure. Error text is passed through
' ClearSensitiveInfoFromConnectionString before display. On success it creates a CaseDoc bound to
' the host application. Failure clears the flag so the next call probes again. Other helpers open
' the per-application registry key and show information boxes.
Imports System.Security.Cryptography
Imports AddinExpress.MSO
Imports GalvoNix
Imports Microsoft.Office.Interop.PowerPoint
Imports KHCaseDocs
Imports Microsoft.Office.Core
Imports ComponentLogon
Imports KHCommonControls
Imports System.Windows
Imports System.Runtime.InteropServices

Imports PpApplication = Microsoft.Office.Interop.PowerPoint.Application

<Guid("091DBB8B-54FB-458D-A6CF-34D5B57863E3"), _
ProgId("IxdeNia.AddinModule")> _
Partial Public Class AddinModule
    Inherits ADXAddinModule

    Public Shared AzureEmailAddress As String = String.Empty
    Friend Shared oDH As KHCaseDocs.DispatcherHost
    ''' <summary>
    ''' Instance CaseDoc field; the shared CheckAzureAuthentication takes a ByRef parameter with the
    ''' same name, which hides this field inside that method.
    ''' </summary>
    Private moCaseDoc As KHCaseDocs.CaseDoc
    Friend Shared WithEvents mtAutoSaveTimer As Timer

    ''' <summary>
    ''' Set to True before the connection probe and put back to False on every failure path, so a
    ''' later call either skips the probe or retries it.
    ''' </summary>
    Private Shared mbConnectionChecked As Boolean = False

    Private Shared moDocumentSaves As New Dictionary(Of String, Byte())
    Private Shared mnHasSPGetDocumentFileData As Integer = 0

    ''' <summary>
    ''' Maps a value from 0 to 15 to its uppercase hexadecimal digit, in index order.
    ''' </summary>
    Private Shared sHexDigits As String() = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so event handlers can bind to these controls with Handles clauses; the
    ''' Word controls and the shared Excel/PowerPoint controls are kept separate.
    ''' </summary>
    Friend WithEvents KHWordRibbon As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents rgCaseWord As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents btnWordSaveToCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordFindInCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordAbout As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents mnuWordInsert As AddinExpress.MSO.ADXRibbonSplitButton
    Friend WithEvents mnuInsertMenu As AddinExpress.MSO.ADXRibbonMenu
    Friend WithEvents btnWordInsertTrackRef As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordInsertTrackRefAndVersion As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordUpdateDocFields As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordDocInfo As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents KHExcelPowerpointRibbon As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents rgCaseExcel As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents btnExcelSaveToCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnExcelFindInCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnExcelAbout As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordSave As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnExcelPowerpointSave As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnWordOpenFromCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnExcelOpenFromCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxBackstageView1 As AddinExpress.MSO.ADXBackstageView
    Friend WithEvents btnOpenFromCase As AddinExpress.MSO.ADXBackstageFastCommandButton
    Friend WithEvents btnWordSaveAsPDF As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnExcelSaveAsPDF As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonCommandFileSafe As AddinExpress.MSO.ADXRibbonCommand
    ''' <summary>
    ''' One application-event component per host, so each host's events arrive through its own
    ''' component.
    ''' </summary>
    Friend WithEvents AdxWordAppEvents1 As AddinExpress.MSO.ADXWordAppEvents
    Friend WithEvents AdxExcelAppEvents1 As AddinExpress.MSO.ADXExcelAppEvents
    Friend WithEvents AdxPowerPointAppEvents1 As AddinExpress.MSO.ADXPowerPointAppEvents
    Friend WithEvents AdxKeyboardShortcut1 As AddinExpress.MSO.ADXKeyboardShortcut
    Friend WithEvents btnWordUpdateTags As AddinExpress.MSO.ADXRibbonButton

    ''' <summary>
    ''' Passes the call through to the shared CaseDoc.SavePassword, so add-in callers don't need
    ''' their own CaseDoc to store a password.
    ''' </summary>
    Public Sub SavePassword(sFile As String, sPassword As String)
        KHCaseDocs.CaseDoc.SavePassword(sFile, sPassword)
    End Sub
    ''' <summary>
    ''' Removes seven connection-string settings in a fixed order, taking only the first match of
    ''' each; the text from the key up to and including the next semicolon is cut out. Example:
    ''' "Data Source=x;uid=a;pwd=b" becomes "Data Source=x;pwd=b" after the uid pass, then "Data
    ''' Source=x;" after the pwd pass. Each pass has its own empty Catch, so one failing pass
    ''' doesn't stop the others, and Nothing input comes back as Nothing.
    ''' </summary>
    Private Shared Function ClearSensitiveInfoFromConnectionString(sConnectionString As String) As String
        Dim nStart As Integer = (-1)
        Dim nEnd As Integer = (-1)
        Try
            ' The search is case-insensitive, so "Provider=" and "PROVIDER=" are both removed;
            ' keys without "=" also match inside longer words.
            nStart = sConnectionString.IndexOf("provider", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    ' No semicolon after the key means it is the last setting, so everything from
                    ' the key onward is dropped.
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    ' Skips the semicolon itself (nEnd + 1), so the remaining settings join
                    ' without an empty entry.
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        nStart = (-1)
        nEnd = (-1)
        Try
            nStart = sConnectionString.IndexOf("MARS Connection", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        nStart = (-1)
        nEnd = (-1)
        Try
            nStart = sConnectionString.IndexOf("uid=", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        nStart = (-1)
        nEnd = (-1)
        Try
            ' Handled separately from "uid=" because both spellings name the login; each pass
            ' removes only its own key.
            nStart = sConnectionString.IndexOf("user id=", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        nStart = (-1)
        nEnd = (-1)
        Try
            nStart = sConnectionString.IndexOf("pwd=", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        nStart = (-1)
        nEnd = (-1)
        Try
            nStart = sConnectionString.IndexOf("password=", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        nStart = (-1)
        nEnd = (-1)
        Try
            nStart = sConnectionString.IndexOf("Trusted_Connection", 0, StringComparison.CurrentCultureIgnoreCase)
            If (nStart > (-1)) Then
                nEnd = sConnectionString.IndexOf(";", nStart)
                If (nEnd < 0) Then
                    sConnectionString = sConnectionString.Substring(0, nStart)
                Else
                    sConnectionString = sConnectionString.Substring(0, nStart) & sConnectionString.Substring(nEnd + 1)
                End If
            End If
        Catch
        End Try

        Return sConnectionString
    End Function

    ''' <summary>
    ''' Probes the connection once, then binds a CaseDoc to the host. Without a prior check, it logs
    ''' on, runs a trivial query and reports any Azure or KH error. With a prior check, it only logs
    ''' on again when no handler is recorded. On success, and only when the caller's CaseDoc is
    ''' Nothing, it creates one and assigns whichever of the Word, Excel or PowerPoint application
    ''' objects HostApplication turns out to be.
    ''' </summary>
    Private Shared Sub CheckAzureAuthentication(ByRef moCaseDoc As KHCaseDocs.CaseDoc, HostApplication As Object, ByRef bSuccess As Boolean)

        ' Attached only for the length of this call and detached after the Try block; because it
        ' is added on every call, the matching RemoveHandler stops handlers from piling up on the
        ' shared event.
        AddHandler GalvoNix.KHData.AzureAuthentication, AddressOf AzureAuthentication

        Dim oData As GalvoNix.KHData = Nothing

        Try
            ' Starts as True and is set to False on a reported failure. The outer Catch
            ' also sets it to False for any other exception.
            bSuccess = True

            If mbConnectionChecked = False Then

                ' Set before the probe so repeated calls don't reconnect; each failure branch
                ' below resets it.
                mbConnectionChecked = True

                ' Try to connect to Evlavel by breaking and restoring the connection
                GalvoNix.KHData.FullReset()

                Try
                    ' Logon failures are ignored here because the SELECT 1 probe below reports
                    ' connection problems through AzureError or KHErrorCode.
                    ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin") ' The other component names relevant to Office don't have SSO but KHFramework does
                Catch ex As Exception
                End Try

                oData = New GalvoNix.KHData(True, True)

                oData.ApplicationName("KHDesktop_OfficeAddin")

                ' try to connect to Evlavel.
                oData.FillDataSetFromStatementWithoutTransaction("SELECT 1")

                ' An Azure error takes precedence; the KH error code is only checked when
                ' AzureError is empty, so the user sees a single message.
                If Not String.IsNullOrEmpty(oData.AzureError) Then

                    Dim sError As String = String.Empty

                    sError = oData.AzureError

                    ' A known IP address means the connection was refused for that address, so the
                    ' message asks for access and names the host application to restart, picked by
                    ' type check.
                    If Not String.IsNullOrEmpty(oData.AzureIP) Then

                        sError &= vbNewLine & vbNewLine & "Your IP Address: (" & oData.AzureIP & ")"
                        sError &= vbNewLine & vbNewLine & "Please ask your IT support to grant this access to you."

                        sError &= vbNewLine & vbNewLine & "Once access has been granted you must restart "

                        If TypeOf HostApplication Is Microsoft.Office.Interop.Word.Application Then

                            sError &= "Word"

                        ElseIf TypeOf HostApplication Is Microsoft.Office.Interop.Excel.Application Then

                            sError &= "Excel"

                        ElseIf TypeOf HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then

                            sError &= "PowerPoint"

                        End If

                    Else

                        ' Without an IP address the generic connection message is used, followed
                        ' by the raw Azure error text.
                        sError = "An Error occurred while checking your connection to Evlavel"

                        sError &= vbNewLine & "IMPORTANT: We recommend you save your document locally before trying to save it to Evlavel again, in order to avoid loss of data."
                        sError &= vbNewLine & vbNewLine & "Further information: These errors can occur when you temporarily lose your connection to your network or to the Internet. You can re-try the operation to see whether the connection has been re-established. If the problem persists, please save the document locally so that you don't lose your work, and then check your connection to your Network or to the Internet."
                        sError &= vbNewLine & vbNewLine & "Technical information: " & oData.AzureError

                    End If

                    MsgBox(sError, MsgBoxStyle.Exclamation, "Cannot connect to Evlavel. Please read this message carefully.")

                    bSuccess = False

                    ' Cleared so that the next call runs the full probe again instead of taking
                    ' the re-logon branch.
                    mbConnectionChecked = False

                ElseIf oData.KHErrorCode() <> 0 Then

                    Dim sError As String = String.Empty
                    Dim sSecureMessage As String = String.Empty

                    ' If reading or scrubbing the error text throws, sSecureMessage stays empty
                    ' and only the numeric code appears under technical information.
                    Try
                        sSecureMessage = oData.KHError.ToString
                        sSecureMessage = ClearSensitiveInfoFromConnectionString(sSecureMessage)
                    Catch
                    End Try

                    sError = "An Error occurred while checking your connection to Evlavel"
                    sError &= vbNewLine & "IMPORTANT: We recommend you save your document locally before trying to save it to Evlavel again, in order to avoid loss of data."
                    sError &= vbNewLine & vbNewLine & "Further information: These errors can occur when you temporarily lose your connection to your network or to the Internet. You can re-try the operation to see whether the connection has been re-established. If the problem persists, please save the document locally so that you don't lose your work, and then check your connection to your Network or to the Internet."
                    sError &= vbNewLine & vbNewLine & "Technical information: " & oData.KHErrorCode.ToString & " - " & sSecureMessage

                    MsgBox(sError, MsgBoxStyle.Exclamation, "Cannot connect to Evlavel. Please read this message carefully.")

                    bSuccess = False

                    mbConnectionChecked = False

                End If

            ElseIf String.IsNullOrEmpty(LogonHandler.sHandler) Then
                Try
                    ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin") ' The other component names relevant to Office don't have SSO but KHFramework does
                Catch ex As Exception
                End Try
            End If

        Catch
            ' Any other exception in the probe counts as failure; the flag and the CaseDoc are
            ' cleared below.
            bSuccess = False
        Finally
            ' The data object is disposed whether the probe succeeded or threw, and a failing
            ' Dispose is ignored.
            If Not oData Is Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
            End If
        End Try

        RemoveHandler GalvoNix.KHData.AzureAuthentication, AddressOf AzureAuthentication

        ' On failure the caller's CaseDoc is cleared through the ByRef parameter, so the caller
        ' never keeps a document object from a failed check.
        If bSuccess = False Then
            mbConnectionChecked = False
            moCaseDoc = Nothing
        Else
            ' An existing CaseDoc is reused as is; only a missing one is created and wired to the
            ' host.
            If moCaseDoc Is Nothing Then
                Try
                    moCaseDoc = New KHCaseDocs.CaseDoc
                Catch ex As Exception
                    bSuccess = False
                    mbConnectionChecked = False
                    moCaseDoc = Nothing
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    ' Returns at once because there is no CaseDoc to attach the application
                    ' objects to.
                    Return
                End Try

                Try
                    ' TryCast yields Nothing when the host is another application type, so at most
                    ' one of the three application fields gets a non-Nothing value.
                    moCaseDoc.moWordApp = TryCast(HostApplication, Microsoft.Office.Interop.Word.Application)
                Catch ex As Exception
                    bSuccess = False
                    mbConnectionChecked = False
                    moCaseDoc = Nothing
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                End Try

                Try
                    moCaseDoc.moExcelApp = TryCast(HostApplication, Microsoft.Office.Interop.Excel.Application)
                Catch ex As Exception
                    bSuccess = False
                    mbConnectionChecked = False
                    moCaseDoc = Nothing
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                End Try

                Try
                    moCaseDoc.moPowerPointApp = TryCast(HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
                Catch ex As Exception
                    bSuccess = False
                    mbConnectionChecked = False
                    moCaseDoc = Nothing
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Passes Nothing for both the CaseDoc and the host, so no application name is added to the IP
    ''' message, and any CaseDoc created on success goes into a temporary and is dropped on return;
    ''' only bSuccess and the shared flag carry the result.
    ''' </summary>
    Public Shared Sub CheckAzureAuthentication(ByRef bSuccess As Boolean)
        CheckAzureAuthentication(Nothing, Nothing, bSuccess)
    End Sub

    ''' <summary>
    ''' Returns HKCU\Software\Evlavel\&lt;sApplicationName&gt; opened for writing. Any missing
    ''' level is created on the way. If any level can neither be opened nor created, it returns
    ''' Nothing, so callers must test for Nothing before use.
    ''' </summary>
    Friend Shared Function GetAppRegistryKey(sApplicationName As String) As Microsoft.Win32.RegistryKey
        Dim oSoftwareKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            ' ReadWriteSubTree lets the subkeys opened from this key be opened for writing too.
            oSoftwareKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try

        If oSoftwareKey Is Nothing Then

            Try
                ' CreateSubKey also opens the key if it already exists, so this covers an
                ' OpenSubKey that threw as well as one that returned Nothing.
                oSoftwareKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try

        End If

        If oSoftwareKey Is Nothing Then
            Return Nothing
        End If

        Dim oEvlavelKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            oEvlavelKey = oSoftwareKey.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oEvlavelKey Is Nothing Then
            Try
                oEvlavelKey = oSoftwareKey.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                ' The parent is closed before returning Nothing so its handle is not held open.
                oSoftwareKey.Close()
                Return Nothing
            End Try
        End If

        ' Closing the parent doesn't affect oEvlavelKey, which holds its own handle.
        oSoftwareKey.Close()

        If oEvlavelKey Is Nothing Then
            Return Nothing
        End If

        Dim oAppKey As Microsoft.Win32.RegistryKey = Nothing

        Try
            oAppKey = oEvlavelKey.OpenSubKey(sApplicationName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try

        If oAppKey Is Nothing Then

            Try
                ' sApplicationName becomes a direct child of the Evlavel key, so each application
                ' gets its own settings key.
                oAppKey = oEvlavelKey.CreateSubKey(sApplicationName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                oEvlavelKey.Close()
                Return Nothing
            End Try

        End If

        oEvlavelKey.Close()

        If oAppKey Is Nothing Then
            Return Nothing
        End If

        ' The caller receives an open key and is responsible for closing it.
        Return oAppKey

    End Function

    ''' <summary>
    ''' Shows a modal information box with the given title and text; the call blocks until the user
    ''' dismisses it.
    ''' </summary>
    Public Shared Sub ShowUserInfo(sTitle As String, sInfo As String)

        MsgBox(sInfo, MsgBoxStyle.Information, sTitle)

    End Sub

End Class
