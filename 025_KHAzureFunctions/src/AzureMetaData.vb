Imports System.Collections.Generic

''' <summary>
''' Name/value pairs sent to a blob as its metadata. Names are matched without regard to case,
''' as blob storage does.
''' </summary>
Public Class AzureMetaData

    Private ReadOnly moValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
    End Sub

    ''' <summary>Sets (or replaces) the value stored under sKey.</summary>
    Public Sub SetMetaData(ByVal sKey As String, ByVal sValue As String)
        moValues(sKey) = If(sValue, String.Empty)
    End Sub

    ''' <summary>The value stored under sKey, or sDefault when there is none.</summary>
    Public Function GetMetaData(ByVal sKey As String, ByVal sDefault As String) As String
        Dim sValue As String = Nothing
        If moValues.TryGetValue(sKey, sValue) Then Return sValue
        Return sDefault
    End Function

    Public ReadOnly Property Keys As ICollection(Of String)
        Get
            Return moValues.Keys
        End Get
    End Property

    Friend Function ToDictionary() As IDictionary(Of String, String)
        Return New Dictionary(Of String, String)(moValues, StringComparer.OrdinalIgnoreCase)
    End Function

End Class
