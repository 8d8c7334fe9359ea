' Fetches SQL text, error messages, culture-specific strings and images embedded in the executing
' assembly, naming each resource set as the assembly's simple name, a dot and a suffix. The string
' methods fill numbered placeholders %01, %02 and so on from their trailing arguments, and the SQL
' and error versions also double single quotes. Image results are kept in two shared dictionaries
' keyed by identifier, and most outcomes, failures included as Nothing, are cached so later calls
' skip the resource lookup. Each method catches its own exceptions and returns an empty string or
' Nothing instead of throwing.
Imports System.Resources
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Media.Imaging
Imports System.Drawing
Imports System.IO

Friend Class ResCode
    ''' <summary>
    ''' Keyed by identifier alone, not by resource set name, so one identifier asked for from two
    ''' resource sets returns whichever result was cached first; a Nothing value marks an earlier
    ''' failure.
    ''' </summary>
    Private Shared colPNGBitmapImages As New Dictionary(Of String, BitmapImage)
    ''' <summary>
    ''' Cache for GetImage, with the same identifier-only keying and Nothing marking failures.
    ''' </summary>
    Private Shared colImages As New Dictionary(Of String, Image)

    ''' <summary>
    ''' Reads a template from the "&lt;Assembly&gt;.SQL" resource set and substitutes values, e.g.
    ''' "WHERE A='%01' AND B='%02'" with ("O'Neil", "x") gives "WHERE A='O''Neil' AND B='x'".
    ''' Returns "" for an empty identifier, an unknown assembly name or a missing key.
    ''' </summary>
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        Dim sBase, sValue, sCode As String
        Dim rmRes As ResourceManager
        Dim nCount As Integer
        Dim sAssembly As String = ""

        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If

        Try
            ' The display name looks like "Name, Version=..., Culture=..., PublicKeyToken=...", so
            ' the text before the first comma is the simple name that prefixes embedded resource
            ' names.
            sAssembly = Reflection.Assembly.GetExecutingAssembly().GetName.ToString()
            sAssembly = sAssembly.Substring(0, sAssembly.IndexOf(","))
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(sAssembly) Then
            Return ""
        End If
        Try
            ' The constructor does not load anything; a missing resource set only surfaces from
            ' GetString below, where the exception is caught.
            rmRes = New ResourceManager(sAssembly & ".SQL", Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            Return ""
        End Try
        Try
            sBase = rmRes.GetString(sIdentifier)
            If sBase Is Nothing Then Return ""
        Catch ex As Exception
            Return ""
        End Try
        ' Works from the last value down to the first, so a value inserted for a higher number is
        ' still exposed to the replacements of lower numbers if it contains text like "%01".
        For nCount = sValues.Length To 1 Step -1
            sValue = sValues(nCount - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            ' Doubles apostrophes so a value can sit inside a quoted SQL string literal in the
            ' template.
            sValue = sValue.Replace("'", "''")
            ' Pads to two digits: 7 gives "007", whose right two characters are "07"; 12 gives
            ' "0012" and "12"; from 100 up only the last two digits remain, so 100 maps to "%00".
            sCode = Right("00" & nCount.ToString(), 2)
            sBase = sBase.Replace("%" & sCode, sValue)
        Next
        Return sBase
    End Function

    ''' <summary>
    ''' Same lookup and substitution as GetSQLStatement but against the "&lt;Assembly&gt;.Errors"
    ''' set; apostrophes in the values are doubled here too.
    ''' </summary>
    Friend Shared Function GetError(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        Dim sBase, sValue, sCode As String
        Dim rmRes As ResourceManager
        Dim nCount As Integer
        Dim sAssembly As String = ""

        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If

        Try
            sAssembly = Reflection.Assembly.GetExecutingAssembly().GetName.ToString()
            sAssembly = sAssembly.Substring(0, sAssembly.IndexOf(","))
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(sAssembly) Then
            Return ""
        End If
        Try
            rmRes = New ResourceManager(sAssembly & ".Errors", Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            Return ""
        End Try
        Try
            sBase = rmRes.GetString(sIdentifier)
            If sBase Is Nothing Then Return ""
        Catch ex As Exception
            Return ""
        End Try
        For nCount = sValues.Length To 1 Step -1
            sValue = sValues(nCount - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            sValue = sValue.Replace("'", "''")
            sCode = Right("00" & nCount.ToString(), 2)
            sBase = sBase.Replace("%" & sCode, sValue)
        Next
        Return sBase
    End Function

    ''' <summary>
    ''' Returns a Bitmap from the named resource set, caching the result or Nothing on the first
    ''' lookup of each identifier.
    ''' </summary>
    Friend Shared Function GetImage(ByVal sIdentifier As String, ByVal sResource As String) As Bitmap
        Dim ripRes As ResourceManager

        If String.IsNullOrEmpty(sIdentifier) Then
            Return Nothing
        End If

        If colImages.ContainsKey(sIdentifier) Then
            ' A cached Nothing returns straight away, so a failed identifier is never retried.
            Return CType(colImages(sIdentifier), Bitmap)
        End If
        Dim sAssembly As String = ""
        Try
            sAssembly = Reflection.Assembly.GetExecutingAssembly().GetName.ToString()
            sAssembly = sAssembly.Substring(0, sAssembly.IndexOf(","))
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(sAssembly) Then
            colImages.Add(sIdentifier, Nothing)
            Return Nothing
        End If
        Try
            ripRes = New ResourceManager(sAssembly & "." & sResource, Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            colImages.Add(sIdentifier, Nothing)
            Return Nothing
        End Try
        Try
            ' A missing key makes GetObject return Nothing, which is cached and returned as
            ' Nothing; a missing resource set or an object that is not an Image throws and lands
            ' in the Catch.
            Dim imgRes As Image = CType(ripRes.GetObject(sIdentifier), Image)
            colImages.Add(sIdentifier, imgRes)
            Return CType(imgRes, Bitmap)
        Catch ex As Exception
            ' Uses the indexer instead of Add, so this path cannot fail on a key that already
            ' exists.
            colImages(sIdentifier) = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads a GDI+ Bitmap, re-encodes it as PNG in memory and decodes that into a frozen WPF
    ''' BitmapImage, caching the result per identifier.
    ''' </summary>
    Friend Shared Function GetPNGBitmapImage(ByVal sIdentifier As String, ByVal sResource As String) As BitmapImage

        Dim ripRes As ResourceManager
        Dim bimImage As Bitmap = Nothing

        If String.IsNullOrEmpty(sIdentifier) = True Then
            Return Nothing
        End If

        '---look up existing standard image
        If colPNGBitmapImages.ContainsKey(sIdentifier) = True Then
            Return colPNGBitmapImages(sIdentifier)
        End If

        Dim sAssembly As String = ""
        Try
            sAssembly = Reflection.Assembly.GetExecutingAssembly().GetName.ToString()
            sAssembly = sAssembly.Substring(0, sAssembly.IndexOf(","))
        Catch ex As Exception
        End Try
        ' Unlike the later failures, this one is not cached, so the lookup is tried again on the
        ' next call.
        If String.IsNullOrEmpty(sAssembly) Then
            Return Nothing
        End If

        '---try to find the image
        Try
            ripRes = New ResourceManager(sAssembly & "." & sResource, Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            ripRes = Nothing
        End Try
        Try
            ' If the resource manager could not be built, ripRes is Nothing and the call throws,
            ' so this Catch also covers that case; a missing set falls back to "<Assembly>.en-IE",
            ' but a missing key only returns Nothing and is handled below.
            bimImage = CType(ripRes.GetObject(sIdentifier), Bitmap)
        Catch exB As Exception
            Try
                ripRes = New ResourceManager(sAssembly & ".en-IE", Reflection.Assembly.GetExecutingAssembly())
            Catch exA As Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
            Try
                bimImage = CType(ripRes.GetObject(sIdentifier), Bitmap)
            Catch ex As Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
        End Try

        '---return nothing if not found
        If bimImage Is Nothing Then
            colPNGBitmapImages.Add(sIdentifier, Nothing)
            Return Nothing
        End If

        Dim mmsTemp As MemoryStream = Nothing
        Try
            mmsTemp = New MemoryStream()
            ' A failed encode leaves mmsTemp as Nothing, which the check after the source bitmap
            ' is disposed uses as the failure signal.
            bimImage.Save(mmsTemp, Imaging.ImageFormat.Png)
        Catch exSerialBitmapImage As Exception
            Try
                mmsTemp.Dispose()
            Catch ex As Exception
            End Try
            Try
                mmsTemp = Nothing
            Catch ex As Exception
            End Try
        End Try
        bimImage.Dispose()
        bimImage = Nothing
        If mmsTemp Is Nothing Then
            '---no error handling
            colPNGBitmapImages.Add(sIdentifier, Nothing)
            Return Nothing
        End If

        '---create a new Bitmap Image, initialise and freeze
        Dim bimnReturnImage As BitmapImage = Nothing
        Try
            bimnReturnImage = New BitmapImage()
            bimnReturnImage.BeginInit()
            ' The decoder gets its own stream over a copy of the PNG bytes, so closing mmsTemp
            ' afterwards leaves the image's source intact.
            bimnReturnImage.StreamSource = New MemoryStream(mmsTemp.ToArray())
            bimnReturnImage.EndInit()
            Try
                If bimnReturnImage.CanFreeze = True Then
                    ' A frozen BitmapImage is read-only and can be used from threads other than
                    ' the one that created it.
                    bimnReturnImage.Freeze()
                End If
            Catch ex As Exception
            End Try
            Try
                mmsTemp.Close()
            Catch ex As Exception
            End Try
            Try
                mmsTemp.Dispose()
            Catch ex As Exception
            End Try
            mmsTemp = Nothing
        Catch exB As Exception
            If mmsTemp Is Nothing = False Then
                Try
                    mmsTemp.Close()
                Catch ex As Exception
                End Try
                Try
                    mmsTemp.Dispose()
                Catch ex As Exception
                End Try
                mmsTemp = Nothing
            End If
            If bimnReturnImage Is Nothing = False Then
                Try
                    bimnReturnImage.EndInit()
                Catch ex As Exception
                End Try
                Try
                    If bimnReturnImage.CanFreeze = True Then
                        bimnReturnImage.Freeze()
                    End If
                Catch ex As Exception
                End Try
                Try
                    bimnReturnImage = Nothing
                Catch exA As Exception
                    colPNGBitmapImages.Add(sIdentifier, Nothing)
                    Return Nothing
                End Try
            End If
            '---no error handling
        End Try
        ' Caches either the decoded image or Nothing, so later calls with this identifier return
        ' the same object.
        colPNGBitmapImages.Add(sIdentifier, bimnReturnImage)
        Return bimnReturnImage

    End Function

    ''' <summary>
    ''' Looks first in the set named after the current culture, e.g. "&lt;Assembly&gt;.de-DE", then
    ''' in "&lt;Assembly&gt;.en-IE", and substitutes values without doubling apostrophes.
    ''' </summary>
    Public Shared Function GetResourceString(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        Dim sBase, sValue, sCode As String
        Dim rmRes As ResourceManager
        Dim nCount As Integer
        Dim sAssembly As String = ""

        If String.IsNullOrEmpty(sIdentifier) Then
            Return ""
        End If

        Try
            sAssembly = Reflection.Assembly.GetExecutingAssembly().GetName.ToString()
            sAssembly = sAssembly.Substring(0, sAssembly.IndexOf(","))
        Catch ex As Exception
        End Try

        If String.IsNullOrEmpty(sAssembly) Then
            Return ""
        End If
        Try
            rmRes = New ResourceManager(sAssembly & "." & CultureInfo.CurrentCulture.Name, Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            Try
                rmRes = New ResourceManager(sAssembly & ".en-IE", Reflection.Assembly.GetExecutingAssembly())
            Catch exA As Exception
                Return ""
            End Try
        End Try
        Try
            sBase = rmRes.GetString(sIdentifier)
            ' Turns a missing key into an exception so one Catch sends both a missing set and a
            ' missing key to the "en-IE" fallback.
            If sBase Is Nothing Then Throw New MissingManifestResourceException()
        Catch ex As Exception
            Try
                rmRes = New ResourceManager(sAssembly & ".en-IE", Reflection.Assembly.GetExecutingAssembly())
            Catch exA As Exception
                Return ""
            End Try
            Try
                sBase = rmRes.GetString(sIdentifier)
                If sBase Is Nothing Then Return ""
            Catch ex2 As Exception
                Return ""
            End Try
        End Try
        ' Same descending %NN replacement as the other string methods, inserting each value
        ' exactly as given.
        For nCount = sValues.Length To 1 Step -1
            sValue = sValues(nCount - 1)
            If String.IsNullOrEmpty(sValue) Then
                sValue = ""
            End If
            sCode = Right("00" & nCount.ToString(), 2)
            sBase = sBase.Replace("%" & sCode, sValue)
        Next
        Return sBase
    End Function
End Class
