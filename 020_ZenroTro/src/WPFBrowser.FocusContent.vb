Partial Public Class WPFBrowser

    ''' <summary>Gives keyboard focus to the hosted browser, whichever kind it is.</summary>
    Public Sub FocusContent()
        If moWBHTML5 IsNot Nothing Then
            moWBHTML5.Focus()
        ElseIf moWB IsNot Nothing Then
            moWB.Focus()
        End If
    End Sub

End Class
