' Wraps one MSAL public client application kept in shared fields, so every instance shares the
' client, application id and scopes. ApplicationId must be set before InitialiseMsLogin, because
' the builder reads the id and redirect URL only at that point. Sign-in and sign-out both use the
' built client. They return Nothing or False when an exception is raised.
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices
Imports Microsoft.Identity.Client

Friend Class MicrosoftSigninClass
    Implements IMicrosoftSignin
    Public Shared moPublicClientApp As IPublicClientApplication

    Public Shared msApplicationId As String = "YOUR_APPLICATION_ID"
    Public Shared WriteOnly Property ApplicationId As String
        Set
            msApplicationId = Value
            msApplicationRedirectUrl = "msal" & msApplicationId & "://auth"
        End Set
    End Property
    Public Shared msApplicationRedirectUrl As String = String.Empty
    Public Shared msScopes As String() = New String() {"user.read"}

    Public Sub InitialiseMsLogin() Implements IMicrosoftSignin.InitialiseMsLogin
        moPublicClientApp = PublicClientApplicationBuilder.Create(msApplicationId).WithRedirectUri(msApplicationRedirectUrl).Build()
    End Sub
    Public Async Function MsSignOutAsync() As Task(Of Boolean) Implements IMicrosoftSignin.MsSignOutAsync
        Try
            Dim accounts = Await moPublicClientApp.GetAccountsAsync()
            ' Only the first cached account is removed; an empty cache yields False.
            If accounts.Any() Then
                Await moPublicClientApp.RemoveAsync(accounts.FirstOrDefault())
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function
    Public Async Function MsSignInAsync() As Task(Of AuthenticationResult) Implements IMicrosoftSignin.MsSignInAsync
        Try
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls13 Or System.Net.SecurityProtocolType.Tls12
            Return Await MicrosoftSigninClass.moPublicClientApp.AcquireTokenInteractive(MicrosoftSigninClass.msScopes).ExecuteAsync()
        Catch ex As Exception

        End Try
        Return Nothing


    End Function
End Class
