''' <summary>
''' Holds an OCR outcome as an OCRResponse status plus action and data strings, each exposed as a
''' plain get/set over its field.
''' </summary>
Public Class OCRResult

    Private _Response As Pose.OCRResponse
    Private _Action As String
    Private _Data As String

    ''' <summary>
    ''' Response is not assigned here, so it keeps the enum default 0, which is OCRResponse.ok.
    ''' </summary>
    Public Sub New()
        Me.Action = String.Empty
        Me.Data = String.Empty
    End Sub

    Public Property Response() As Pose.OCRResponse
        Set(ByVal value As Pose.OCRResponse)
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

End Class
