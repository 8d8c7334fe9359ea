''' <summary>
''' Only LastPageNumber is set in the constructor. String properties start as Nothing rather than
''' empty, Footer starts as NoFooter, Weight as Normal, and ShowFooterTotals as False.
''' </summary>
Public Class BriefInformation

    ''' <summary>
    ''' The Footer setter stores any value of this enum's Integer type without checking it against
    ''' these four members, so a cast value such as CType(7, FooterFormat) is kept and returned
    ''' unchanged.
    ''' </summary>
    Public Enum FooterFormat
        NoFooter = 0
        Page = 1
        SectionPage = 2
        SectionDescPage = 3
    End Enum
    ''' <summary>
    ''' BoldAndHighContrast equals HighContrast Or Bold (1 Or 2 = 3), although the enum is not
    ''' marked Flags. Renumbering these values would break that match.
    ''' </summary>
    Public Enum FooterWeight
        Normal = 0
        HighContrast = 1
        Bold = 2
        BoldAndHighContrast = 3
    End Enum

    ''' <summary>
    ''' Each field backs one property below, and no setter validates or links values, so nothing
    ''' keeps LastPageNumber at or below TotalPages or any number non-negative.
    ''' </summary>
    Private _LastPageNumber As Integer
    Private _TotalPages As Integer
    Private _SectionNumber As Integer
    Private _SectionName As String
    Private _DocumentName As String
    Private _Footer As FooterFormat
    Private _Weight As FooterWeight
    Private _ShowFooterTotals As Boolean
    Private _OriginalFilePath As String
    Private _OriginalTrackReference As String

    Public Sub New()

        ' This assignment goes through the LastPageNumber setter; TotalPages and SectionNumber
        ' keep the Integer default of zero.
        Me.LastPageNumber = 0

    End Sub

    Public Property LastPageNumber() As Integer
        Set(ByVal value As Integer)
            Me._LastPageNumber = value
        End Set
        Get
            Return Me._LastPageNumber
        End Get
    End Property
    Public Property TotalPages() As Integer
        Set(ByVal value As Integer)
            Me._TotalPages = value
        End Set
        Get
            Return Me._TotalPages
        End Get
    End Property
    Public Property SectionNumber() As Integer
        Set(ByVal value As Integer)
            Me._SectionNumber = value
        End Set
        Get
            Return Me._SectionNumber
        End Get
    End Property
    ''' <summary>
    ''' Until set, this getter and DocumentName's return Nothing, so calling a member such as Length
    ''' on the result throws a NullReferenceException.
    ''' </summary>
    Public Property SectionName() As String
        Set(ByVal value As String)
            Me._SectionName = value
        End Set
        Get
            Return Me._SectionName
        End Get
    End Property
    Public Property DocumentName() As String
        Set(ByVal value As String)
            Me._DocumentName = value
        End Set
        Get
            Return Me._DocumentName
        End Get
    End Property
    Public Property Footer() As FooterFormat
        Set(ByVal value As FooterFormat)
            Me._Footer = value
        End Set
        Get
            Return Me._Footer
        End Get
    End Property
    ''' <summary>
    ''' With the values above, (Weight And FooterWeight.Bold) &lt;&gt; 0 is true for Bold (2) and
    ''' BoldAndHighContrast (3), since 3 And 2 = 2.
    ''' </summary>
    Public Property Weight() As FooterWeight
        Set(ByVal value As FooterWeight)
            Me._Weight = value
        End Set
        Get
            Return Me._Weight
        End Get
    End Property
    ''' <summary>
    ''' This flag is stored apart from Footer, so it can be True while Footer is NoFooter.
    ''' </summary>
    Public Property ShowFooterTotals() As Boolean
        Set(ByVal value As Boolean)
            Me._ShowFooterTotals = value
        End Set
        Get
            Return Me._ShowFooterTotals
        End Get
    End Property
    ''' <summary>
    ''' This path and OriginalTrackReference are kept exactly as given, with no check on format or
    ''' existence.
    ''' </summary>
    Public Property OriginalFilePath() As String
        Set(ByVal value As String)
            Me._OriginalFilePath = value
        End Set
        Get
            Return Me._OriginalFilePath
        End Get
    End Property
    Public Property OriginalTrackReference() As String
        Set(ByVal value As String)
            Me._OriginalTrackReference = value
        End Set
        Get
            Return Me._OriginalTrackReference
        End Get
    End Property


End Class
