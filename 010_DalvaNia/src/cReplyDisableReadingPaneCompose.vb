''' <summary>
''' Holds one setting record as plain data with no logic of its own: eleven String properties such
''' as name, scope and value, plus a Long timestamp.
''' </summary>
Class cReplyDisableReadingPaneCompose

#Region "Public Properties"

    Public Property name As String

    Public Property id As String

    Public Property scope As String

    Public Property parentSetting As String

    Public Property secondaryKey As String
    Public Property status As String

    Public Property [type] As String

    Public Property timestamp As Long

    Public Property metadata As String

    Public Property value As String

    Public Property isFirstSync As String

    Public Property UserOverride As String
#End Region
End Class
