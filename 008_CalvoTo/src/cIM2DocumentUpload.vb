''' <summary>
''' Holds a document upload request: a profile with the document's metadata and its user trustees,
''' plus the file content as raw bytes. The nested profile classes start with empty strings, false
''' flags and zero size, so a new upload has defined values for every field except the two dates.
''' The dates stay null until SetEditDate or SetCreateDate is called.
''' </summary>
Friend Class cIM2DocumentUpload
    ''' <summary>
    ''' Starts as Nothing, so a caller must assign a profile before anything reads doc_profile or
    ''' user_trustees through it.
    ''' </summary>
    Public Property profile As cIM2DocumentUploadProfile = Nothing
    Public Property file As Byte()
End Class

Friend Class cIM2DocumentUploadProfile
    ''' <summary>
    ''' Both members are created with the profile, so callers can set metadata and add trustees
    ''' without creating them first.
    ''' </summary>
    Public Property doc_profile As New cIM2DocumentUploadDocProfile
    Public Property user_trustees As New List(Of cIM2DocumentUploadTrustee)

End Class

Friend Class cIM2DocumentUploadDocProfile
    Public Property name As String = String.Empty
    Public Property size As Integer = 0
    Public Property type As String = String.Empty
    Public Property docclass As String = String.Empty
    Public Property author As String = String.Empty
    Public Property database As String = String.Empty
    Public Property docoperator As String = String.Empty
    Public Property edit_date As String
    Public Sub SetEditDate(dDate As Date)
        ' Formats the date as given, without converting its Kind; the T and the trailing Z are
        ' written literally into the text.
        edit_date = dDate.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
    End Sub

    Public Property create_date As String
    Public Sub SetCreateDate(dDate As Date)
        create_date = dDate.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
    End Sub

    Public Property default_security As String = "public"
    Public Property last_user As String = String.Empty
    Public Property in_use As Boolean = False
    Public Property is_checked_out As Boolean = False
    Public Property [extension] As String = String.Empty
    Public Property has_attachment As Boolean = False
    Public Property is_hipaa As Boolean = False
End Class

Friend Class cIM2DocumentUploadTrustee
    Public Property name As String = String.Empty
    Public Property id As String = String.Empty
    Public Property access As String = String.Empty

End Class
