''' <summary>
''' Converts the font and color strings of KHSkins.KHSkin into a WPF FontFamily, a font size and
''' Color values, converting each one on first read and caching it. The properties are instance
''' members, but every cache field is Shared, so all Skin objects see the same values. Changes to
''' the skin settings are not picked up once a value is cached.
''' </summary>
Public Class Skin

#Region "Public Function"

    ''' <summary>
    ''' Color is a structure with no Nothing state, so these flags record whether each color has
    ''' been converted yet.
    ''' </summary>
    Private Shared mbBodyFill As Boolean = False
    Private Shared mbControlBrush As Boolean = False
    Private Shared mbHighlightBrush As Boolean = False

    Public ReadOnly Property FontFamily() As Windows.Media.FontFamily
        Get
            If moFontFamily Is Nothing Then

                ' FontFamilyConverter accepts a single name or a comma-separated fallback list
                ' such as "Segoe UI, Arial".
                moFontFamily = CType(New Windows.Media.FontFamilyConverter().ConvertFromString(KHSkins.KHSkin.FontFamily), Windows.Media.FontFamily)
            End If
            Return moFontFamily
        End Get
    End Property
    Public ReadOnly Property DefaultFontSize() As Double
        Get
            ' Zero marks the size as not yet read, so a configured size of 0 is fetched again on
            ' every read.
            If mdDefaultFontSize = 0 Then
                mdDefaultFontSize = KHSkins.KHSkin.DefaultFontSize
            End If
            Return mdDefaultFontSize
        End Get
    End Property


    ''- BodyFill()
    ''------------------------------------------------------------------------------------------------------------------ ' 

    Public ReadOnly Property BodyFill() As Windows.Media.Color
        Get

            If mbBodyFill Then
                Return moBodyFill
            Else
                ' The flag is set before converting, so if ConvertFromString throws, later reads
                ' return the default Color without retrying.
                mbBodyFill = True
                ' ColorConverter accepts forms such as "#FF336699", "#336699" or a named color
                ' like "White", and its Object result is converted to Color implicitly.
                moBodyFill = Windows.Media.ColorConverter.ConvertFromString(KHSkins.KHSkin.bgBodyFill)
            End If

            Return moBodyFill
        End Get
    End Property

    ''- ControlBrush()
    ''------------------------------------------------------------------------------------------------------------------ ' 
    Public ReadOnly Property ControlBrush() As Windows.Media.Color
        Get

            If mbControlBrush Then
                Return moControlBrush

            Else
                mbControlBrush = True
                moControlBrush = Windows.Media.ColorConverter.ConvertFromString(KHSkins.KHSkin.bgControlBrushKey)
            End If

            Return moControlBrush
        End Get
    End Property

    ''- HighlightBrush()
    ''------------------------------------------------------------------------------------------------------------------ ' 
    Public ReadOnly Property HighlightBrush() As Windows.Media.Color
        Get

            If mbHighlightBrush Then

                Return moHighlightBrush
            Else

                mbHighlightBrush = True
                moHighlightBrush = Windows.Media.ColorConverter.ConvertFromString(KHSkins.KHSkin.bgHighlightBrushKey)
            End If

            Return moHighlightBrush
        End Get
    End Property

#End Region

#Region "Private"

    Private Shared moBodyFill As Windows.Media.Color
    Private Shared moControlBrush As Windows.Media.Color
    Private Shared moHighlightBrush As Windows.Media.Color
    Private Shared moFontFamily As Windows.Media.FontFamily

    Private Shared mdDefaultFontSize As Double

#End Region
End Class
