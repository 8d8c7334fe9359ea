''' <summary>
''' Holds two strings, sSeq and sPrefix, as plain read-write properties with no validation, defaults
''' or derived values.
''' </summary>
Friend Class CAType
    Private _sSeq As String, _sPrefix As String

    Public Property sSeq As String
        Get
            Return _sSeq
        End Get
        Set(value As String)
            _sSeq = value
        End Set
    End Property

    Public Property sPrefix As String
        Get
            Return _sPrefix
        End Get
        Set(value As String)
            _sPrefix = value
        End Set
    End Property

End Class
