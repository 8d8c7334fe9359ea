Imports System.IO
Imports AddinExpress.OL
Imports Microsoft.Win32
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>The SendTop XML that SetMySendTop could not hand over yet; it rides in the timer's Tag.</summary>
Public Class SendTopSetter
    Public Property sXML As String
End Class

''' <summary>When frmAppointmentTop's load timer was started (in the timer's Tag).</summary>
Public Class fATStartInfo
    Public Property StartedAt As DateTime
End Class

''' <summary>Shared between frmSendTop and EventHandler: set once file-sharing links are in the body.</summary>
Public Class frmSendTopLinksAdded
    Public Property LinksAdded As Boolean
End Class

Public Delegate Sub Del_LaunchNextReprocessThread()

Partial Public Class AddinModule

    ''' <summary>
    ''' The composer timers' tick; the timer's Tag says what it waits for. A SendTopSetter
    ''' (SetSendTop): once the active composer's SendTop form exists, hands it the XML and stops. A
    ''' MailItem (ItemSend): a send held back for want of a SendTop form; once that item's SendTop
    ''' exists, stops and sends the item again. An Inspector (NewInspector): monitors the composer
    ''' and keeps ticking while a composer is open. Nothing (GetADXForm): stops once the active
    ''' composer's SendTop exists. With no composer left the timer stops too.
    ''' </summary>
    Public Shared Sub mtComposer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim oTimer As System.Windows.Forms.Timer = TryCast(sender, System.Windows.Forms.Timer)
        Dim oTag As Object = If(oTimer Is Nothing, Nothing, oTimer.Tag)
        Dim oHeldItem As Outlook.MailItem = TryCast(oTag, Outlook.MailItem)
        If TypeOf oTag Is Outlook.Inspector Then
            If BL.OutlookCode.IsComposing() Then Exit Sub
        Else
            Dim oInspector As Outlook.Inspector = Nothing
            Try
                oInspector = If(oHeldItem IsNot Nothing, oHeldItem.GetInspector, BL.OutlookCode.objOutlookApp.ActiveInspector)
            Catch
            End Try
            Dim oSendTop As frmSendTop = Nothing
            If oInspector IsNot Nothing Then
                Try
                    For Each oItem As ADXOlFormsCollectionItem In CurrentInstance.AdxOlFormsManagerKH.Items
                        If oItem.FormClassName.IndexOf(".frmSendTop") > -1 Then
                            oSendTop = TryCast(oItem.GetForm(oInspector), frmSendTop)
                            If oSendTop IsNot Nothing Then Exit For
                        End If
                    Next
                Catch
                End Try
                ' The composer has no SendTop yet: keep waiting.
                If oSendTop Is Nothing Then Exit Sub
                Dim oSetter As SendTopSetter = TryCast(oTag, SendTopSetter)
                If oSetter IsNot Nothing Then oSendTop.SetDataFromXML(oSetter.sXML)
            Else
                oHeldItem = Nothing
            End If
        End If
        If oTimer IsNot Nothing Then
            oTimer.Stop()
            RemoveHandler oTimer.Tick, AddressOf mtComposer_Tick
            oTimer.Dispose()
        End If
        If oHeldItem IsNot Nothing Then
            Try
                ' ItemSend runs again and now finds the SendTop form.
                CType(oHeldItem, Outlook._MailItem).Send()
            Catch ex As Exception
                BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "mtComposer_Tick could not send the held item again", ex)
            End Try
        End If
    End Sub

    ''' <summary>The Windows Installer entry of this add-in (HKLM, then HKCU), or Nothing.</summary>
    Private Shared Function GetMSIEntry() As RegistryKey
        For Each oRoot As RegistryKey In {Registry.LocalMachine, Registry.CurrentUser}
            Try
                Using oUninstall As RegistryKey = oRoot.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
                    If oUninstall Is Nothing Then Continue For
                    For Each sName As String In oUninstall.GetSubKeyNames
                        Dim oEntry As RegistryKey = oUninstall.OpenSubKey(sName)
                        If oEntry IsNot Nothing AndAlso CStr(oEntry.GetValue("DisplayName", "")) = Globals.ApplicationName Then Return oEntry
                        If oEntry IsNot Nothing Then oEntry.Close()
                    Next
                End Using
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>True when the add-in was installed by an MSI from a network share (its InstallSource is a UNC path).</summary>
    Private Shared Function IsMSINetworkDeployed() As Boolean
        Using oEntry As RegistryKey = GetMSIEntry()
            If oEntry Is Nothing Then Return False
            Return CStr(oEntry.GetValue("InstallSource", "")).StartsWith("\\")
        End Using
    End Function

    ''' <summary>True when the share the add-in was installed from can be reached.</summary>
    Private Shared Function IsMSIUpdatable() As Boolean
        Using oEntry As RegistryKey = GetMSIEntry()
            If oEntry Is Nothing Then Return False
            Return Directory.Exists(CStr(oEntry.GetValue("InstallSource", "")))
        End Using
    End Function

    ''' <summary>
    ''' The newest .msi on the install share that was written after the installed one (InstallDate,
    ''' yyyyMMdd), or "" when there is none.
    ''' </summary>
    Private Shared Function CheckForMSIUpdates() As String
        Using oEntry As RegistryKey = GetMSIEntry()
            If oEntry Is Nothing Then Return ""
            Dim sSource As String = CStr(oEntry.GetValue("InstallSource", ""))
            Dim dInstalled As Date
            If Not Date.TryParseExact(CStr(oEntry.GetValue("InstallDate", "")), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dInstalled) Then Return ""
            Dim oNewest As FileInfo = New DirectoryInfo(sSource).GetFiles("*.msi").OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault
            If oNewest IsNot Nothing AndAlso oNewest.LastWriteTime.Date > dInstalled Then Return oNewest.FullName
            Return ""
        End Using
    End Function
End Class
