' KHSkins: the application skin that a host puts in Application.Resources under "MyAppSkin"; the members its callers read.
''' <summary>
''' Sizes that controls take from the host's skin when one is registered.
''' </summary>
Public Class AppSkin
    ''' <summary>
    ''' Font size for the controls' text, in device-independent pixels (WPF's own default is 12).
    ''' </summary>
    Public Property DefaultFontSize As Double = 12
    ''' <summary>
    ''' Width of the skin's wide (250) buttons; dialogs with two of them side by side take twice this as their least width.
    ''' </summary>
    Public Property DefaultButtonWidth250 As Double = 250
End Class
