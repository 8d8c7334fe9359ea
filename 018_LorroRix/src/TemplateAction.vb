''' <summary>
''' Pairs an action code with its description, Desc, as two plain string properties. Both default to
''' Nothing and are stored without validation or trimming.
''' </summary>
Public Class TemplateAction

#Region "Class Level Variables"
  Private _ActionCode As String
  Private _Desc As String
#End Region

#Region "Public Properties"
  Public Property ActionCode() As String
    Get
      Return _ActionCode
    End Get
    Set(ByVal value As String)
      _ActionCode = value
    End Set
  End Property
  Public Property Desc() As String
    Get
      Return _Desc
    End Get
    Set(ByVal value As String)
      _Desc = value
    End Set
  End Property
#End Region

End Class
