' KHDocFolderTree: this assembly's image look-up (the folder icons are PNGs embedded as KHDocFolderTree.<name>.png).
Imports System.Windows.Media.Imaging

Friend Class ResCode
    Private Shared colPNGBitmapImages As New Dictionary(Of String, BitmapImage)

    ''' <summary>
    ''' Returns the embedded PNG of that name as a frozen image, or Nothing when there is none.
    ''' Every outcome is cached.
    ''' </summary>
    Friend Shared Function GetPNGBitmapImage(ByVal sIdentifier As String) As BitmapImage
        If String.IsNullOrEmpty(sIdentifier) Then Return Nothing
        If colPNGBitmapImages.ContainsKey(sIdentifier) Then Return colPNGBitmapImages(sIdentifier)
        Dim oImage As BitmapImage = Nothing
        Try
            Using oStream As IO.Stream = GetType(ResCode).Assembly.GetManifestResourceStream("KHDocFolderTree." & sIdentifier & ".png")
                If oStream IsNot Nothing Then
                    oImage = New BitmapImage()
                    oImage.BeginInit()
                    oImage.CacheOption = BitmapCacheOption.OnLoad
                    oImage.StreamSource = oStream
                    oImage.EndInit()
                    If oImage.CanFreeze Then oImage.Freeze()
                End If
            End Using
        Catch ex As Exception
            oImage = Nothing
        End Try
        colPNGBitmapImages.Add(sIdentifier, oImage)
        Return oImage
    End Function
End Class
