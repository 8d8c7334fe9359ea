' Stand-in for Vlc.DotNet.Wpf.VlcControl and Vlc.DotNet.Core's media player: a WPF control whose player hands playback to WPF's MediaElement.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace Vlc.DotNet.Core

    ''' <summary>
    ''' Plays one media URI at a time in the MediaElement of its control. The calls may come from
    ''' any thread; they run on the control's dispatcher.
    ''' </summary>
    Public Class VlcMediaPlayer
        Private ReadOnly moElement As MediaElement
        Private mbPlaying As Boolean

        Friend Sub New(ByVal oElement As MediaElement)
            moElement = oElement
            AddHandler moElement.MediaEnded, Sub(s, e) mbPlaying = False
            AddHandler moElement.MediaFailed, Sub(s, e) mbPlaying = False
        End Sub

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return mbPlaying
            End Get
        End Property

        Public Sub Play(ByVal oUri As Uri)
            moElement.Dispatcher.Invoke(Sub()
                                            moElement.LoadedBehavior = MediaState.Manual
                                            moElement.Source = oUri
                                            moElement.Play()
                                        End Sub)
            mbPlaying = True
        End Sub

        Public Sub [Stop]()
            moElement.Dispatcher.Invoke(Sub() moElement.Stop())
            mbPlaying = False
        End Sub

        Public Sub ResetMedia()
            moElement.Dispatcher.Invoke(Sub()
                                            moElement.Close()
                                            moElement.Source = Nothing
                                        End Sub)
            mbPlaying = False
        End Sub
    End Class

End Namespace

Namespace Vlc.DotNet.Wpf

    ''' <summary>
    ''' Holds the player of a VlcControl. MediaPlayer stays Nothing until CreatePlayer is given an
    ''' existing library folder.
    ''' </summary>
    Public Class VlcVideoSourceProvider
        Private ReadOnly moElement As MediaElement

        Friend Sub New(ByVal oElement As MediaElement)
            moElement = oElement
        End Sub

        Public Property MediaPlayer As Vlc.DotNet.Core.VlcMediaPlayer

        Public Sub CreatePlayer(ByVal oLibDirectory As DirectoryInfo)
            If oLibDirectory Is Nothing OrElse Not oLibDirectory.Exists Then
                Throw New DirectoryNotFoundException("Player library folder not found")
            End If
            MediaPlayer = New Vlc.DotNet.Core.VlcMediaPlayer(moElement)
        End Sub
    End Class

    ''' <summary>A plain WPF control that shows the video of its player.</summary>
    Public Class VlcControl
        Inherits UserControl

        Private ReadOnly moElement As New MediaElement()

        Public Sub New()
            Content = moElement
            SourceProvider = New VlcVideoSourceProvider(moElement)
        End Sub

        Public ReadOnly Property SourceProvider As VlcVideoSourceProvider
    End Class

End Namespace
