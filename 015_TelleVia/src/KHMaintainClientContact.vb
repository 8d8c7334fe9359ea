' TelleVia.KHMaintainClientContact: the window 018's PleaseCheckRecipients opens to add an e-mail address to a case as a
' client contact. The contact held under that address is copied to the case's client by
' [dbo].[ky_NETSPCopyClientContactByEmailToNewClient], the procedure whose presence 010's DBManager.CanAddClientContact checks.
Imports System.Data.OleDb

Public Class KHMaintainClientContact
    Inherits Window

    ''' <summary>True until the contact has been added.</summary>
    Public Property Cancelled As Boolean = True

    Private ReadOnly msCaseCode As String
    Private ReadOnly msEmailAddress As String

    ''' <param name="nContactID">0 for a new contact on the case.</param>
    Public Sub New(sCaseCode As String, nContactID As Integer, sEmailAddress As String)
        msCaseCode = sCaseCode
        msEmailAddress = sEmailAddress
        Title = "Add Client Contact"
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim oPanel As New StackPanel With {.Margin = New Thickness(12)}
        oPanel.Children.Add(New TextBlock With {.Text = "Add " & sEmailAddress & " as a client contact on " & sCaseCode & "?", .Margin = New Thickness(0, 0, 0, 12)})
        Dim oButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim btnAdd As New Button With {.Content = "Add", .IsDefault = True, .Width = 80, .Margin = New Thickness(0, 0, 8, 0)}
        AddHandler btnAdd.Click, AddressOf AddContact
        oButtons.Children.Add(btnAdd)
        oButtons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Width = 80})
        oPanel.Children.Add(oButtons)
        Content = oPanel
    End Sub

    Private Sub AddContact(sender As Object, e As RoutedEventArgs)
        Dim oParams As OleDbParameter() = {New OleDbParameter("@CaseCode", OleDbType.VarChar, 20) With {.Value = msCaseCode},
                                           New OleDbParameter("@EmailAddress", OleDbType.VarChar, 255) With {.Value = msEmailAddress}}
        If Globals.KHD Is Nothing OrElse Globals.KHD.ExecuteNonQuery("[dbo].[ky_NETSPCopyClientContactByEmailToNewClient]", oParams) < 0 Then
            MessageBox.Show("The contact could not be added to " & msCaseCode & ".", Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Cancelled = False
        Close()
    End Sub
End Class
