' Declares the shared state, ribbon controls and native Windows calls for an Add-in Express module
' that runs inside Outlook. Shared fields keep values such as the settings flags, reprocessing
' threads and the UI dispatcher at class level, so every instance of the module sees the same
' values. The declared tabs, groups and buttons make up the ribbons for the explorer, compose,
' read and calendar windows. The forms-manager items attach forms to the top of those windows.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices.Expando

''' <summary>
''' Add-in Express Add-in Module
''' </summary>
<GuidAttribute("ADCA5604-29EB-40B3-B35A-90A393477E9C"), ProgIdAttribute("DalvaNia.AddinModule")>
Partial Public Class AddinModule
    Inherits ADXAddinModule

    Public Shared msAddinLocation As String = ""
    ''' <summary>We need this to check if we have got the outlook settings already, which registers our connection</summary>
    Public Shared bGlobalOutlookSettingsGot As Boolean = False
    ''' <summary>
    ''' Kept apart from bGlobalOutlookSettingsGot, so settings can be marked as fetched while still
    ''' marked as invalid; both start False.
    ''' </summary>
    Public Shared bGlobalOutlookSettingsValid As Boolean = False
    Public Shared AzureEmailAddress As String = String.Empty
    ''' <summary>
    ''' Created once when the type is initialised and shared by all instances, so every thread added
    ''' here lands in the same list.
    ''' </summary>
    Private Shared moReprocessThreads As New List(Of System.Threading.Thread)
    ''' <summary>
    ''' DateTime.MinValue means no assignment has been recorded yet, because any real timestamp
    ''' compares later than it.
    ''' </summary>
    Private Shared mdLastInspectorAssign As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Starts at zero for the whole process because it is Shared.
    ''' </summary>
    Private Shared mnLinkOutlookAppointments As Integer = 0

#Region "Addin Express Automatic Code"
    'Required by Add-in Express - do not modify
    'the methods within this region

    Friend WithEvents rtEvlavelExplorer As AddinExpress.MSO.ADXRibbonTab
    ''' <summary>
    ''' Each ribbon group holds the buttons declared after it and belongs to one of the rtEvlavel
    ''' tabs.
    ''' </summary>
    Friend WithEvents AdxRibbonGroup1 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbExpAssignAttachments As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbExpAbout As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rtEvlavelCompose As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroup2 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbInspSelectCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbInspSelectAttachments As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbInspSelectAssociates As AddinExpress.MSO.ADXRibbonButton
    ''' <summary>
    ''' Hosts the ADXOlFormsCollectionItem entries that embed forms in compose, read and appointment
    ''' windows.
    ''' </summary>
    Friend WithEvents AdxOlFormsManagerKH As AddinExpress.OL.ADXOlFormsManager
    Friend WithEvents olFrmComposeTop As AddinExpress.OL.ADXOlFormsCollectionItem
    ''' <summary>
    ''' Raises Outlook application-level events to this module through WithEvents.
    ''' </summary>
    Friend WithEvents adxOutlookEvents As AddinExpress.MSO.ADXOutlookAppEvents
    Friend WithEvents olFrmReadTop As AddinExpress.OL.ADXOlFormsCollectionItem
    Friend WithEvents rbExpCheckforUpdates As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rtEvlavelRead As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroup3 As AddinExpress.MSO.ADXRibbonGroup
    Private WithEvents m_fAbout As LorroRix.AboutThisAddin
    Friend WithEvents AdxMailUp As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxMailDown As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rtEvlavelCal As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroup4 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents rbCalAssignToCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents olFrmAppointmentTop As AddinExpress.OL.ADXOlFormsCollectionItem
    Friend WithEvents rbInspAssignAttachmentsNew As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbExpFindInCase As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbExpAssignAttachments2 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents rbInspAssignAttachmentsNew2 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents btnTest As AddinExpress.MSO.ADXRibbonButton

    ''' <summary>
    ''' Starts as Nothing, so it must be created before any appointment is stored under its string
    ''' key.
    ''' </summary>
    Dim oReminderAppointments As Dictionary(Of String, Outlook.AppointmentItem)

    ''' <summary>Declares SM as SendMessage for purposes of clarity in the code.</summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function SM(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Returns True when the window is minimised, which tells the caller whether the window must be
    ''' restored before it is shown.
    ''' </summary>
    <DllImport("user32", EntryPoint:="IsIconic", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Asks Windows to bring the window to the front and give it input focus.
    ''' </summary>
    <DllImport("user32", EntryPoint:="SetForegroundWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetForegroundWindow(ByVal hwnd As IntPtr) As Long
    End Function

    ''' <summary>
    ''' The nCmdShow value chooses the show state, for example restoring a window that IsIconic
    ''' reports as minimised.
    ''' </summary>
    <DllImport("user32", EntryPoint:="ShowWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Writes one key and value into a section of an INI file. It returns False on failure, and
    ''' because SetLastError is True the cause can be read with Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)>
    Private Shared Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    End Function

    Friend WithEvents btnOpenFileFromCase As AddinExpress.MSO.ADXRibbonButton

#End Region

    ''' <summary>
    ''' System.Windows.Forms.Timer ticks on the thread that runs the message loop, so its handler
    ''' can touch Outlook and UI objects directly.
    ''' </summary>
    Private dtAddinInitialise As Timer
    Friend WithEvents rbExpReprocess As AddinExpress.MSO.ADXRibbonButton
    ''' <summary>
    ''' Shared WithEvents, so one tray icon and its handlers serve the whole process rather than one
    ''' per instance.
    ''' </summary>
    Friend Shared WithEvents nNotifyIcon As NotifyIcon
    Friend Shared WithEvents mdtNotifyIcon As Timer
    Friend Shared WithEvents mdtCheckMissingDiaryAttachments As Timer
    Friend Shared oDH As LorroRix.DispatcherHost
#Region "Component Designer"
    'Required by Add-in Express - do not modify
    'the code below.
    Private components As System.ComponentModel.IContainer

#End Region

    ''' <summary>Used as a global var so we can raise an event on this by calling the static func. Need the object not the Items collection item, that we get events from, hence the Inspector</summary>
    Friend Shared WithEvents moSelectedItem As Outlook.MailItem
    Dim moFM As AddinExpress.OL.ADXOlFormsManager
    ''' <summary>
    ''' Stays Nothing until assigned; once set, other threads can use it to queue work onto the
    ''' thread that owns it.
    ''' </summary>
    Public Shared oDispatcher As System.Windows.Threading.Dispatcher = Nothing
    ''' <summary>
    ''' Shared together with oDispatcher and starts as Nothing.
    ''' </summary>
    Private Shared moDW As LorroRix.DispatchWindow = Nothing

End Class
