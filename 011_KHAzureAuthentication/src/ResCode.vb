' Looks up a localised string in the executing assembly's resources and fills its numbered
' placeholders with the supplied values. The resource base name is the assembly's simple name plus
' the current culture name, and en-IE is the fallback when the lookup throws. Every failure,
' including an unknown identifier, returns an empty string instead of raising.
Imports System.Globalization
Imports System.Reflection
Imports System.Resources

Friend Class ResCode

  Friend Shared Function GetResourceString(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
    If String.IsNullOrEmpty(sIdentifier) Then
      Return ""
    End If

    Dim sFullAppName As String = ""
    Try
      sFullAppName = Assembly.GetExecutingAssembly().GetName().ToString
      ' Keeps the text before the first comma of the display name, so "Name, Version=..." becomes
      ' "Name".
      sFullAppName = sFullAppName.Substring(0, sFullAppName.IndexOf(","))
    Catch e As Exception
    End Try

    If String.IsNullOrEmpty(sFullAppName) Then
      Return ""
    End If

    Dim rm As ResourceManager = Nothing

    Try
      rm = New ResourceManager(sFullAppName & "." & CultureInfo.CurrentCulture.Name, Assembly.GetExecutingAssembly())
    Catch ex As Exception
      Try
        rm = New ResourceManager(sFullAppName & ".en-IE", Assembly.GetExecutingAssembly())
      Catch innerEx As Exception
        Return ""
      End Try
    End Try

    Dim sLoadedString As String
    Try
      sLoadedString = rm.GetString(sIdentifier)
    Catch ex As Exception
      Try
        rm = New ResourceManager(sFullAppName & ".en-IE", Assembly.GetExecutingAssembly())
        Try
          sLoadedString = rm.GetString(sIdentifier)
        Catch innerEx As Exception
          Return ""
        End Try
      Catch ex2 As Exception
        Return ""
      End Try
    End Try

    If sLoadedString Is Nothing Then
      Return ""
    End If

    ' Goes from the last value back to the first, so "%02" takes the second value before "%01"
    ' takes the first, and null values become empty.
    For i As Integer = sValues.Length To 1 Step -1
      Dim sReplacement As String = sValues(i - 1)
      If String.IsNullOrEmpty(sReplacement) Then
        sReplacement = ""
      End If
      Dim sPlaceHold As String = Right("00" + i.ToString, 2)
      sLoadedString = sLoadedString.Replace("%" + sPlaceHold, sReplacement)
    Next
    Return sLoadedString
  End Function

End Class
