''' <summary>
''' Holds a work type as a code, WKCODE, and a description, WKDESC. Each is a plain string property
''' that stays Nothing until it is assigned.
''' </summary>
Public Class WorkType

#Region "Class level variables"

  Private _WKCODE As String
  Private _WKDESC As String

#End Region

#Region "Public Properties"

  Public Property WKCODE() As String
    Get
      Return _WKCODE
    End Get
    Set(ByVal value As String)
      _WKCODE = value
    End Set
  End Property

  Public Property WKDESC() As String
    Get
      Return _WKDESC
    End Get
    Set(ByVal value As String)
      _WKDESC = value
    End Set
  End Property

#End Region

End Class
