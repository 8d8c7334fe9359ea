''' <summary>
''' Exposes the shared login authentication through an instance property by delegating to cIM2Login.
''' </summary>
Public Class cIM2LateAccess
    Public ReadOnly Property CurrentAuthentication() As cIM2Authentication
        Get
            Return cIM2Login.CurrentAuthentication
        End Get
    End Property
End Class
