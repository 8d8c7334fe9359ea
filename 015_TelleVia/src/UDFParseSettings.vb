''' <summary>
''' Plain property holders with no logic: parse settings, an item linking a field name and page
''' number to a parse item, and a contact record for a case.
''' </summary>
Public Class UDFParseSettings
    Public Property sCase As String
    Public Property nActionID As Integer = 0

    Public Property nTrackReference As Integer = 0

    Public Property CurrentHandler As String = String.Empty

    ''' <summary>
    ''' Has no initializer, so this list and SysRuns stay Nothing until a caller assigns them.
    ''' </summary>
    Friend Property SysPopups As List(Of SysPopupEntry)

    Friend Property SysRuns As List(Of SysRunEntry)
End Class

Public Class UDFOyezParseItem
    Public Property sOyezFieldName As String

    Public Property nOyezPageNumber As Integer

    Public Property oOyezParseItem As UDFParseItem
End Class

Public Class MissingCaseItem
    Public Property ContactType As String

    Public Property AssociateType As String

    Public Property ContactNumber As Integer

    Public Property Aggregate As Boolean = False
End Class
