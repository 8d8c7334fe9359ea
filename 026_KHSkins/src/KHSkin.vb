' KHSkins: the process-wide skin settings (KHSkin) that the dialogs and skin wrappers read; the members their callers use.
''' <summary>
''' Process-wide skin values. A host may set them at start-up; until then they hold the plain
''' Windows look.
''' </summary>
Public Class KHSkin
    ''' <summary>0: authorisation checks are off and every function is allowed.</summary>
    Public Shared Property IsSupervisor As Integer = 0
    ''' <summary>Border of fixed-size dialogs, in device-independent pixels.</summary>
    Public Shared Property DialogBorderWidth As Double = 1
    ''' <summary>Border colour of fixed-size dialogs, as a colour string ("#AARRGGBB" or a name).</summary>
    Public Shared Property DialogBorderColour As String = "#FF808080"
    ''' <summary>Font family name, or a comma-separated list of fallbacks.</summary>
    Public Shared Property FontFamily As String = "Segoe UI"
    Public Shared Property DefaultFontSize As Double = 12
    Public Shared Property bgBodyFill As String = "#FFFFFFFF"
    Public Shared Property bgControlBrushKey As String = "#FFF0F0F0"
    Public Shared Property bgHighlightBrushKey As String = "#FF3399FF"
    ''' <summary>The skin's captions by resource key; a key it does not hold comes back as it is.</summary>
    Private Shared ReadOnly moResourceStrings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"OkButton", "OK"}}
    Public Shared Function GetResourceString(ByVal sKey As String) As String
        Dim sValue As String = Nothing
        If sKey IsNot Nothing AndAlso moResourceStrings.TryGetValue(sKey, sValue) Then Return sValue
        Return sKey
    End Function
End Class
