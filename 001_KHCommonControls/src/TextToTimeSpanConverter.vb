' Converts between text and TimeSpan for WPF bindings. Typed hours and minutes become a TimeSpan,
' and a TimeSpan is formatted back to text. The time selector also calls the shared parser
' directly when its text box loses focus.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Data

Public Class TextToTimeSpanConverter
    Implements IValueConverter
#Region " Methods "

    ''' <summary>
    ''' Null, empty, non-string or unparsable input yields TimeSpan.Zero, because the TimeSpan
    ''' declared as Nothing is replaced only by a successful parse.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim tsOutput As TimeSpan = Nothing
        If TypeOf value Is String Then
            If Not String.IsNullOrEmpty(value) Then
                If Not TryConvertStringToTimeSpan(value, tsOutput) Then
                    'Bad Data 
                    tsOutput = Nothing
                End If
            End If
        End If

        Return tsOutput
    End Function
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' A non-empty string parameter replaces the default hh\:mm\:ss format. Any value that is
        ' not a TimeSpan comes back as an empty string.
        If TypeOf value Is TimeSpan Then
            Dim objFormat As Object = "hh\:mm\:ss"
            If TypeOf parameter Is String Then
                If Not String.IsNullOrEmpty(parameter) Then
                    objFormat = parameter
                End If
            End If

            Return CType(value, TimeSpan).ToString(objFormat)
        Else
            Return ""
        End If
    End Function

    Public Shared Function TryConvertStringToTimeSpan(strTimeSpan As String, ByRef tsOutput As TimeSpan) As Boolean
        If String.IsNullOrEmpty(strTimeSpan) Then Return False

        'Try to match this weird format, if you can. 
        Dim oInputMatch As Match = Regex.Match(strTimeSpan, "^([0-2]{0,1}[0-9])([\.\-:;]|)([0-9]{2})$")
        ' The pattern takes one or two hour digits (a first digit of 0 to 2), an optional single .
        ' - : or ; separator, and exactly two minute digits. So "9:30", "0930" and "930" all give
        ' 9 and 30, while "29:00" matches but fails the hour range check below.
        If Not oInputMatch.Success Then Return False
        If oInputMatch.Groups.Count < 4 Then Return False

        'Sweet Regex works. 
        Dim strHour = oInputMatch.Groups(1).Value
        Dim strMinute = oInputMatch.Groups(3).Value

        Dim iHour = 0
        Dim iMinute = 0
        If Not (Integer.TryParse(strHour, iHour) And Integer.TryParse(strMinute, iMinute)) Then Return False
        If iHour > 23 Or iHour < 0 Then Return False
        If iMinute > 59 Or iMinute < 0 Then Return False

        tsOutput = New TimeSpan(iHour, iMinute, 0)

        Return True
    End Function

#End Region 'Methods
End Class
