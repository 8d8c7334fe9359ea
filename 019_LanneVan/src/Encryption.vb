''' <summary>
''' Called by GetAsposeLicence only. Encoded text stays encoded in this build: Decrypt decodes
''' nothing and throws, so the licence text comes back empty.
''' </summary>
Friend NotInheritable Class Encryption
    Private Sub New()
    End Sub

    Public Shared Function Decrypt(cipherText As String) As String
        Throw New NotSupportedException("Encoded text is not decoded in this build.")
    End Function
End Class
