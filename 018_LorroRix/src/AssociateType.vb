''' <summary>
''' Pairs a type code with its description as two plain string properties. Neither is validated or
''' trimmed, and each stays Nothing until it is assigned.
''' </summary>
Public Class AssociateType

#Region "Class Level Variables"
    Private _TypeCode As String
    Private _TypeDescription As String
#End Region

#Region "Public Properties"
    Public Property TypeCode() As String
        Get
            Return _TypeCode
        End Get
        Set(ByVal value As String)
            _TypeCode = value
        End Set
    End Property
    Public Property TypeDescription() As String
        Get
            Return _TypeDescription
        End Get
        Set(ByVal value As String)
            _TypeDescription = value
        End Set
    End Property
#End Region

End Class
