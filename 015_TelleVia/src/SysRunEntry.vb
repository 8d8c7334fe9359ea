''' <summary>
''' Describes an executable with parameters, a statement, and whether the caller waits for it to
''' finish.
''' </summary>
Friend Class SysRunEntry
    Public Property Statement As String
    Public Property RunMode As RunModes
    Public Property Exe As String
    Public Property Parameters As String
    Public Enum RunModes
        NoWait = 0
        Wait = 1
    End Enum
End Class
