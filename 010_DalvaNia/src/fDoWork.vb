Imports System.Windows
Imports DalvaNia.BL

Namespace region
    Public Class t_Class
        ''' <summary>
        ''' The read inspector's assign window (AddinModule.InspectorAssign): once shown it files the open mail
        ''' through OutlookCode.DoAssignAttachments, which asks for the case, and closes with
        ''' DialogResult True when the mail was filed.
        ''' </summary>
        Public Class fDoWork
            Inherits Window

            ''' <summary>
            ''' The inspector is used only to get the owner window handle for the assign step.
            ''' </summary>
            Private ReadOnly moInspector As Object
            Private ReadOnly msSelectedMatter As String
            Private ReadOnly mbForSend As Boolean
            Private ReadOnly moItems As List(Of AttachmentObject)
            Private ReadOnly moMailItems As List(Of AttachmentObject)
            Private ReadOnly mnControlTag As Integer

            Public Sub New(oInspector As Object, sSelectedMatter As String, bForSend As Boolean, oItems As List(Of AttachmentObject), oMailItems As List(Of AttachmentObject), oOwner As Window, Optional nControlTag As Integer = 0)
                moInspector = oInspector
                ' A Nothing matter becomes an empty string and Nothing items become an empty list.
                ' The mail list is kept as given.
                msSelectedMatter = If(sSelectedMatter, String.Empty)
                mbForSend = bForSend
                moItems = If(oItems, New List(Of AttachmentObject))
                moMailItems = oMailItems
                mnControlTag = nControlTag
                If oOwner IsNot Nothing Then Owner = oOwner
                Title = Globals.ApplicationName
                Width = 320
                Height = 90
                ShowInTaskbar = False
                WindowStartupLocation = If(oOwner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)
                Content = New Controls.TextBlock With {.Text = "Assigning to Case…", .Margin = New Thickness(12)}
            End Sub

            ''' <summary>
            ''' This runs after the window is first drawn, so "Assigning to Case…" is visible while
            ''' the blocking assign runs on this thread.
            ''' </summary>
            Protected Overrides Sub OnContentRendered(e As EventArgs)
                MyBase.OnContentRendered(e)
                Dim sAction As String = String.Empty
                Dim bDeleteMail As Boolean = False
                Dim hWnd As IntPtr = IntPtr.Zero
                Try
                    ' If the handle cannot be read, zero is passed and the case dialog opens
                    ' without that owner.
                    hWnd = OLEWindow.GetHwnd(moInspector)
                Catch
                End Try
                ' The report-item list is always a fresh empty list, and sent-items is False.
                Dim bDone As Boolean = OutlookCode.DoAssignAttachments(Me, hWnd, String.Empty, moMailItems, moItems, New List(Of AttachmentObject),
                                                                      msSelectedMatter, String.Empty, False, mbForSend, mnControlTag, sAction, bDeleteMail)
                ' Setting DialogResult closes the window and becomes the return value of
                ' ShowDialog. A window opened with Show would throw here instead.
                DialogResult = bDone
            End Sub
        End Class
    End Class
End Namespace
