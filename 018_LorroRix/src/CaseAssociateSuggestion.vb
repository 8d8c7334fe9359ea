''' <summary>
''' Carries one suggested associate as a string Code, an integer KEYID, and Type, Name and Address
''' strings, each a plain get and set over its own field. SuspiciousEmailAddress keeps a list of
''' these, and its CanAdd and CanNew visibilities depend only on whether that list holds any
''' entries.
''' </summary>
Public Class CaseAssociateSuggestion

#Region "Calss Level properties"

  Private _Code As String
  ''' <summary>
  ''' Defaults to 0 when never set, while the string fields default to Nothing.
  ''' </summary>
  Private _KEYID As Integer
  Private _Type As String
  Private _Name As String
  Private _Address As String

#End Region

  Public Property Code() As String
    Get
      Return _Code
    End Get
    Set(ByVal value As String)
      _Code = value
    End Set
  End Property

  Public Property KEYID() As Integer
    Get
      Return _KEYID
    End Get
    Set(ByVal value As Integer)
      _KEYID = value
    End Set
  End Property

  Public Property Type() As String
    Get
      Return _Type
    End Get
    Set(ByVal value As String)
      _Type = value
    End Set
  End Property

  Public Property Name() As String
    Get
      Return _Name
    End Get
    Set(ByVal value As String)
      _Name = value
    End Set
  End Property

  Public Property Address() As String
    Get
      Return _Address
    End Get
    Set(ByVal value As String)
      _Address = value
    End Set
  End Property

End Class
