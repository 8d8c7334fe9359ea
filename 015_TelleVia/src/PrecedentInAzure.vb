' Holds two path strings, original and calculated, with no behavior.
Imports GarlaZo
Imports GalvoNixObjects
Imports GalvoNix
Imports System.Data.SqlClient
Public Class PrecedentInAzure
    Public Property msOriginalPath As String
    Public Property msCalculatedPath As String

End Class
