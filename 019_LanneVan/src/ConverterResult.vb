''' <summary>
''' Holds the outcome of a conversion: a ConverterResponse status, free-text action and data
''' strings, the path of the produced file, and a first and last page number. The constructor starts
''' every instance as ok, with empty strings and both pages at 0, so a caller only has to overwrite
''' the values that differ from a plain success. Each property is an unchecked get/set over its own
''' backing field, and nothing here keeps FirstPage at or below LastPage.
''' </summary>
Public Class ConverterResult

    Private _Response As Pose.ConverterResponse
    Private _Action As String
    Private _Data As String
    Private _ConvertedFile As String
    Private _FirstPage As Integer
    Private _LastPage As Integer

    ''' <summary>
    ''' Goes through the property setters rather than the fields, so any logic later added to a
    ''' setter also applies to these starting values.
    ''' </summary>
    Public Sub New()
        Me.Response = Pose.ConverterResponse.ok
        Me.Action = String.Empty
        Me.Data = String.Empty
        Me.ConvertedFile = String.Empty
        ' A first and last page of 0 stands for no page range having been recorded.
        Me.FirstPage = 0
        Me.LastPage = 0
    End Sub

    Public Property Response() As Pose.ConverterResponse
        Set(ByVal value As Pose.ConverterResponse)
            Me._Response = value
        End Set
        Get
            Return Me._Response
        End Get
    End Property
    Public Property Action() As String
        Set(ByVal value As String)
            Me._Action = value
        End Set
        Get
            Return Me._Action
        End Get
    End Property
    Public Property Data() As String
        Set(ByVal value As String)
            Me._Data = value
        End Set
        Get
            Return Me._Data
        End Get
    End Property
    Public Property ConvertedFile() As String
        Set(ByVal value As String)
            Me._ConvertedFile = value
        End Set
        Get
            Return Me._ConvertedFile
        End Get
    End Property
    Public Property FirstPage() As Integer
        Set(ByVal value As Integer)
            Me._FirstPage = value
        End Set
        Get
            Return Me._FirstPage
        End Get
    End Property
    Public Property LastPage() As Integer
        Set(ByVal value As Integer)
            Me._LastPage = value
        End Set
        Get
            Return Me._LastPage
        End Get
    End Property

End Class
