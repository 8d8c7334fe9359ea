' Declares the Microsoft sign-in contract: set up the client once, then sign in or out
' asynchronously.
Imports System.Threading.Tasks
Imports Microsoft.Identity.Client

Friend Interface IMicrosoftSignin
    Sub InitialiseMsLogin()
    Function MsSignInAsync() As Task(Of AuthenticationResult)
    Function MsSignOutAsync() As Task(Of Boolean)

End Interface
