Imports System.Windows
Imports System.Windows.Navigation

''' <summary>
''' The file-share server's OAuth 2 sign-in page. The user signs in (user name and password are
''' filled in where the page asks for them); when the server redirects with ?code=..., the
''' authorisation code is kept in Code and the window closes. A redirect with ?error=... closes
''' it with no code.
''' </summary>
Public Class FileSharingOAUTH2Logon

  Private ReadOnly msURL As String
  Private ReadOnly msUserName As String
  Private ReadOnly msPassword As String

  ''' <summary>The authorisation code the server handed back; empty until then.</summary>
  Public Property Code As String = String.Empty

  Public Sub New(sURL As String, sUserName As String, sPassword As String)
    InitializeComponent()
    msURL = sURL
    msUserName = If(sUserName, String.Empty)
    msPassword = If(sPassword, String.Empty)
  End Sub

  Private Sub FileSharingOAUTH2Logon_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Try
      wbLogon.Navigate(New Uri(msURL))
    Catch
      Close()
    End Try
  End Sub

  Private Sub wbLogon_Navigating(sender As Object, e As NavigatingCancelEventArgs) Handles wbLogon.Navigating
    If e.Uri Is Nothing Then Exit Sub
    Dim sCode As String = QueryValue(e.Uri, "code")
    If Not String.IsNullOrEmpty(sCode) Then
      Code = sCode
      e.Cancel = True
      Close()
    ElseIf Not String.IsNullOrEmpty(QueryValue(e.Uri, "error")) Then
      e.Cancel = True
      Close()
    End If
  End Sub

  ''' <summary>Fills the sign-in form: the password box, and the first text or email box before it.</summary>
  Private Sub wbLogon_LoadCompleted(sender As Object, e As NavigationEventArgs) Handles wbLogon.LoadCompleted
    Try
      Dim oDocument As Object = wbLogon.Document
      If oDocument Is Nothing Then Exit Sub
      Dim oUserBox As Object = Nothing
      For Each oInput As Object In oDocument.getElementsByTagName("input")
        Dim sType As String = LCase(CStr(oInput.type))
        If (sType = "text" OrElse sType = "email") AndAlso oUserBox Is Nothing Then
          oUserBox = oInput
        ElseIf sType = "password" Then
          If oUserBox IsNot Nothing AndAlso msUserName <> String.Empty Then oUserBox.value = msUserName
          If msPassword <> String.Empty Then oInput.value = msPassword
          Exit For
        End If
      Next
    Catch
    End Try
  End Sub

  Private Shared Function QueryValue(oUri As Uri, sName As String) As String
    Dim sQuery As String = oUri.Query.TrimStart("?"c)
    For Each sPair As String In sQuery.Split("&"c)
      Dim nEquals As Integer = sPair.IndexOf("="c)
      If nEquals > 0 AndAlso String.Equals(sPair.Substring(0, nEquals), sName, StringComparison.OrdinalIgnoreCase) Then
        Return Uri.UnescapeDataString(sPair.Substring(nEquals + 1).Replace("+", " "))
      End If
    Next
    Return String.Empty
  End Function
End Class
