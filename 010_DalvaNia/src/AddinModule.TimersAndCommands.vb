' Holds the add-in's timer and ribbon-command fields, which are declared WithEvents so that
' handlers can bind to their events. It also has two shared helpers. One takes threads from the
' shared moReprocessThreads list and starts them one per call, in list order. The other shows a
' tray balloon unless a setting turns these off.
Option Explicit On

Imports System.Threading
Imports System.Collections.Generic
Imports System.Windows.Forms

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule


    Private WithEvents dtApplySaveCaseChanges As System.Windows.Forms.Timer
    Private WithEvents dtLoginFailure As System.Windows.Forms.Timer
    Private WithEvents tmrItemPasted As System.Windows.Forms.Timer

    Private WithEvents oInspectorAssignAtt As System.Windows.Forms.Timer
    Private WithEvents oExplorerAssignAtt As System.Windows.Forms.Timer
    Private WithEvents oReprocessItemsTimer As System.Windows.Forms.Timer
    Private WithEvents oProcReminders As System.Windows.Forms.Timer
    Private WithEvents AdxRibbonCommandForward As AddinExpress.MSO.ADXRibbonCommand
    Private WithEvents AdxRibbonCommandReply As AddinExpress.MSO.ADXRibbonCommand
    Private WithEvents AdxRibbonCommandReplyAll As AddinExpress.MSO.ADXRibbonCommand
    Private WithEvents AdxRibbonCommandForwardEx As AddinExpress.MSO.ADXRibbonCommand
    Private WithEvents AdxRibbonCommandReplyEx As AddinExpress.MSO.ADXRibbonCommand
    Private WithEvents AdxRibbonCommandReplyAllEx As AddinExpress.MSO.ADXRibbonCommand

    Private WithEvents AdxRibbonCommandDeleteAppt As AddinExpress.MSO.ADXRibbonCommand

    ''' <summary>
    ''' Each call removes and starts at most one queued thread. An empty list does nothing, and any
    ''' exception is swallowed.
    ''' </summary>
    Public Shared Sub LaunchNextReprocessThread()
        Dim oNextThread As Thread = Nothing

        Try
            If moReprocessThreads.Count > 0 Then
                Try
                    oNextThread = moReprocessThreads.Item(0)
                Catch
                End Try
                ' The entry is removed even when reading it failed, so a bad entry cannot block
                ' the rest of the list.
                moReprocessThreads.RemoveAt(0)
            End If

            If oNextThread IsNot Nothing Then
                oNextThread.Start()
            End If
        Catch
        End Try
    End Sub

    Public Shared Sub ShowUserInfo(ByVal sTitle As String, ByVal sInfo As String)
        ' Any setting value other than exactly "False" lets the balloon show.
        If nNotifyIcon IsNot Nothing AndAlso BL.DavSettings.GetDavValue("ShowSaveNotifications") <> "False" Then
            nNotifyIcon.ShowBalloonTip(5000, sTitle, sInfo, ToolTipIcon.Info)
        End If
    End Sub

End Class
