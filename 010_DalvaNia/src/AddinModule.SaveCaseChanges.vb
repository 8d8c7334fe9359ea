' A self-disabling timer tick, once the database is compatible, reloads settings and reads three
' save flags, each left True if its read throws. It then walks every top-level MAPI store except
' the one holding the public folders, handing each to ProcessMailFolders with a non-periodic flag
' and a look-back of 30240 minutes. ProcessMailFolders recurses through the folder tree and passes
' each chosen folder's Items to ProcessMailFolderItems.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Apply Save Case Changes Timer procedures"

    Private Sub dtApplySaveCaseChanges_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtApplySaveCaseChanges.Tick

        ' Each teardown step has its own Try so one failure does not skip the rest; clearing the
        ' field stops further ticks.
        If Not (dtApplySaveCaseChanges Is Nothing) Then
            Try
                dtApplySaveCaseChanges.Interval = 1000000
            Catch ex As Exception : End Try
            Try
                dtApplySaveCaseChanges.Stop()
            Catch ex As Exception : End Try
            Try
                dtApplySaveCaseChanges.Enabled = False
            Catch ex As Exception : End Try
            Try
                dtApplySaveCaseChanges = Nothing
            Catch ex As Exception : End Try
        End If

        If BL.DBManager.IsDBCompatible = True Then
            BL.DavSettings.LoadDavSettings()
            'Get save class change settings from EM
            'SAVECASECODE
            Dim bSaveCaseCode As Boolean = True
            ' A failed read keeps the default True, so changes are saved unless a setting
            ' explicitly says otherwise.
            Try
                bSaveCaseCode = BL.DavSettings.GetDavValue("SAVECASECODE")
            Catch ex As Exception : End Try
            'SAVECLIENTNAME
            Dim bSaveClientName As Boolean = True
            Try
                bSaveClientName = BL.DavSettings.GetDavValue("SAVECLIENTNAME")
            Catch ex As Exception : End Try
            'SAVECASEDESCRIPTION
            Dim bSaveCaseDescription As Boolean = True
            Try
                bSaveCaseDescription = BL.DavSettings.GetDavValue("SAVECASEDESCRIPTION")
            Catch ex As Exception : End Try

            If BL.OutlookCode.AllPublicFolders IsNot Nothing Then
                Dim PublicFoldersParent As Outlook.Folder = CType(BL.OutlookCode.AllPublicFolders.Parent, Outlook.Folder)
                For Each oFolder As Outlook.Folder In BL.OutlookCode.objOutlookApp.Application.GetNamespace("MAPI").Folders
                    ' Stores are matched by StoreID, which excludes the store containing the
                    ' public folders.
                    If oFolder.StoreID <> PublicFoldersParent.StoreID Then
                        ProcessMailFolders(oFolder, bSaveCaseCode, bSaveClientName, bSaveCaseDescription, False, 30240)
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' In periodic mode only the Inbox and Sent Items folders have their items processed, but
    ''' subfolders are still visited recursively; otherwise every folder's items are processed.
    ''' </summary>
    Private Sub ProcessMailFolders(ByRef oFolder As Outlook.Folder, ByVal bSaveCaseCode As Boolean, ByVal bSaveClientName As Boolean, ByVal bSaveCaseDescription As Boolean, ByVal bPeriodically As Boolean, ByVal nGoBackMinutes As Integer)
        Dim bProcessFolderItems As Boolean = False
        If bPeriodically = True Then
            ' Compares the folders' underlying MAPI objects by reference identity.
            If oFolder.MAPIOBJECT Is BL.OutlookCode.SentItemsFolder.MAPIOBJECT Then
                bProcessFolderItems = True
            ElseIf oFolder.MAPIOBJECT Is BL.OutlookCode.InboxFolder.MAPIOBJECT Then
                bProcessFolderItems = True
            Else
                'Do nothing
            End If
        Else
            bProcessFolderItems = True
        End If

        If bProcessFolderItems = True Then
            ProcessMailFolderItems(oFolder.Items, bSaveCaseCode, bSaveClientName, bSaveCaseDescription, bPeriodically, nGoBackMinutes)
        End If

        ' Folders.Item is 1-based, so the counter is incremented before use; a count of 3 visits
        ' items 1, 2 and 3.
        Dim nFoldersCount As Integer = oFolder.Folders.Count
        Dim nFoldersCounter As Integer = 0
        While nFoldersCounter < nFoldersCount
            nFoldersCounter = nFoldersCounter + 1
            Dim iFolder As Object = Nothing
            Try
                iFolder = oFolder.Folders.Item(nFoldersCounter)
                Dim oSubFolder As Outlook.Folder = CType(iFolder, Outlook.Folder)
                ProcessMailFolders(oSubFolder, bSaveCaseCode, bSaveClientName, bSaveCaseDescription, bPeriodically, nGoBackMinutes)
                ' Reassigning the cast result makes Finally release the same object that was
                ' processed.
                iFolder = oSubFolder
            Catch ex As Exception : Finally
                If Not iFolder Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(iFolder)
                End If
                iFolder = Nothing
            End Try
        End While
    End Sub

#End Region
End Class
