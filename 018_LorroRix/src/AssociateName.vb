''' <summary>
''' Holds one associate record as independent string properties, each a plain get and set over its
''' own private field with no validation, trimming or change notification. Nothing links the fields:
''' setting Forename, Surname or Company leaves Name, AssociateDisplayName and SearchString
''' unchanged, so whatever fills the object must assign every value it later reads.
''' SuspiciousEmailAddress exposes a list of these as AssociateNames.
''' </summary>
Public Class AssociateName

#Region "Class Level Properties"
  ''' <summary>
  ''' All fields start as Nothing, so a property that is never assigned reads back as Nothing rather
  ''' than an empty string, and callers that compare or join values must allow for that.
  ''' </summary>
  Private _AssociateDisplayName As String
  Private _AssociateTypeCode As String
  Private _AssociateType As String
  Private _LinkedToThisCase As String
  Private _Code As String
  Private _Name As String
  Private _Address As String
  Private _Forename As String
  Private _Surname As String
  Private _Company As String
  Private _LegalName As String
  Private _LegalAddress As String
  Private _SearchString As String
#End Region

  Public Property AssociateDisplayName() As String
    Get
      Return _AssociateDisplayName
    End Get
    Set(ByVal value As String)
      _AssociateDisplayName = value
    End Set
  End Property

  Public Property AssociateTypeCode() As String
    Get
      Return _AssociateTypeCode
    End Get
    Set(ByVal value As String)
      _AssociateTypeCode = value
    End Set
  End Property

  Public Property AssociateType() As String
    Get
      Return _AssociateType
    End Get
    Set(ByVal value As String)
      _AssociateType = value
    End Set
  End Property

  ''' <summary>
  ''' Kept as text rather than a Boolean, so any test on it compares whatever string the filling
  ''' code chose.
  ''' </summary>
  Public Property LinkedToThisCase() As String
    Get
      Return _LinkedToThisCase
    End Get
    Set(ByVal value As String)
      _LinkedToThisCase = value
    End Set
  End Property

  Public Property Code() As String
    Get
      Return _Code
    End Get
    Set(ByVal value As String)
      _Code = value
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

  Public Property Forename() As String
    Get
      Return _Forename
    End Get
    Set(ByVal value As String)
      _Forename = value
    End Set
  End Property

  Public Property Surname() As String
    Get
      Return _Surname
    End Get
    Set(ByVal value As String)
      _Surname = value
    End Set
  End Property

  Public Property Company() As String
    Get
      Return _Company
    End Get
    Set(ByVal value As String)
      _Company = value
    End Set
  End Property

  Public Property LegalName() As String
    Get
      Return _LegalName
    End Get
    Set(ByVal value As String)
      _LegalName = value
    End Set
  End Property

  Public Property LegalAddress() As String
    Get
      Return _LegalAddress
    End Get
    Set(ByVal value As String)
      _LegalAddress = value
    End Set
  End Property

  ''' <summary>
  ''' Stored exactly as given; no member here builds it from the name, company or address fields.
  ''' </summary>
  Public Property SearchString() As String
    Get
      Return _SearchString
    End Get
    Set(ByVal value As String)
      _SearchString = value
    End Set
  End Property

End Class
