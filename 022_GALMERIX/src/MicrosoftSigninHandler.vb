Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading.Tasks
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json

''' <summary>
''' Public entry for signing in with a Microsoft account: an interactive sign-in through
''' MicrosoftSigninClass, then the signed-in user (and photo) read from Microsoft Graph with the
''' token it returns. Nothing means the sign-in was cancelled or failed; an error after that is
''' returned in ErrorString.
''' </summary>
Public Class MicrosoftSigninHandler
    Private Const msGraphMe As String = "https://graph.microsoft.com/v1.0/me"

    ''' <summary>Body of the last photo request (Graph's error JSON when the user has none).</summary>
    Public Shared Property UserPicture As Byte()

    Public Shared Async Function SigninAsync(sAzureMaster As String) As Task(Of UserModel)
        UserPicture = Nothing
        Dim oSignin As IMicrosoftSignin = New MicrosoftSigninClass
        Try
            If MicrosoftSigninClass.moPublicClientApp Is Nothing Then oSignin.InitialiseMsLogin()
        Catch ex As Exception
            Return New UserModel With {.ErrorString = ex.Message}
        End Try

        Dim oResult As AuthenticationResult = Await oSignin.MsSignInAsync()
        If oResult Is Nothing Then Return Nothing

        Dim oUser As UserModel = Nothing
        Using oClient As New HttpClient
            oClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", oResult.AccessToken)
            Try
                oUser = JsonConvert.DeserializeObject(Of UserModel)(Await oClient.GetStringAsync(msGraphMe))
            Catch ex As Exception
                Return New UserModel With {.ErrorString = ex.Message}
            End Try
            If oUser Is Nothing Then oUser = New UserModel
            oUser.AccessToken = oResult.AccessToken
            Try
                Using oPhoto As HttpResponseMessage = Await oClient.GetAsync(msGraphMe & "/photo/$value")
                    UserPicture = Await oPhoto.Content.ReadAsByteArrayAsync()
                End Using
            Catch
            End Try
        End Using
        Return oUser
    End Function
End Class
