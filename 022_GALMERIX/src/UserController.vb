' Declares login data shapes: LoginDTO carries a user name and device info, and UserModel holds
' tokens, profile fields and an error string, whose tenant URL and error default to empty.
Option Strict On
Imports System.Net.Http
Imports Newtonsoft.Json

Friend Class LoginDTO
    Public Property Username As String
    Public Property DeviceInfo As String
End Class
Public Class UserModel
    Public Property AccessToken As String
    Public Property TeamsToken As String
    Public Property displayName As String
    Public Property mail As String
    Public Property userPrincipalName As String
    Public Property id As String
    Public Property TenantRestAPI As String = String.Empty
    Public Property ErrorString As String = String.Empty

End Class
