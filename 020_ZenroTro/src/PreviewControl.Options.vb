' Holds the preview control's option properties, its browser factory and a reset routine. Most
' shared options are loaded lazily from the application registry key into integer caches, where 0
' means not yet read, 1 means on and 2 means off. Their setters write back to the registry and
' update the caches. The XPS and legacy previewer flags are kept mutually exclusive: turning
' either one on records the other as off, both in the registry and in the caches. Instance
' properties store a flag and mirror it onto the visibility of a named element, and Clear disposes
' the hosted browsers and collapses the status panels and viewers.
Imports System.Drawing.Printing
Imports System.Windows.Markup
Imports System.Windows.Xps
Imports KHwpfPDFViewer
Imports KHWPFPDFViewer.KHPDFViewer
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports MsgReader.Outlook
Imports System.Web
Imports System.Windows.Threading
Imports System.Windows.Forms
Imports Vlc.DotNet.Wpf
Imports Aspose.Zip
Imports System.Windows.Media
Imports System.Threading

Partial Public Class PreviewControl
    Inherits System.Windows.Controls.UserControl

#Region "Declarations"

    ''' <summary>
    ''' Shared event that CanHTML5Dispose raises on every read while no explicit value has been set.
    ''' </summary>
    Public Shared Event CanDispose As CanDisposeEventHandler

#End Region

#Region "Browser Classes"

    ''' <summary>
    ''' Creates a WebView2 only when HTML5 is supported and none exists yet, then reuses that one
    ''' shared instance for every later call. Each call still returns a new WPFBrowser wrapper, and
    ''' the wrapped control is Nothing when HTML5 is unsupported and no instance was created
    ''' earlier.
    ''' </summary>
    Public Function NewBrowser() As WPFBrowser
        Dim wbNew As Microsoft.Web.WebView2.Wpf.WebView2 = Nothing
        If HTML5Supported AndAlso moWBHTML5 Is Nothing Then
            wbNew = New Microsoft.Web.WebView2.Wpf.WebView2
            InitialiseWebBrowser(wbNew)
            moWBHTML5 = wbNew
        End If

        Return New WPFBrowser(moWBHTML5)
    End Function


    Sub InitialiseWebBrowser(ByVal oWB As Microsoft.Web.WebView2.Wpf.WebView2)
        Return

    End Sub

#End Region

#Region "Properties & Options"

    Public Shared Property CanHTML5Dispose As Boolean
        Get
            ' Value 0 is never cached here, so each read raises CanDispose again. The answer
            ' starts as False and stays False unless a handler changes it through the argument.
            If mnCanDispose = 0 Then
                Dim lbResult As Boolean = False
                RaiseEvent CanDispose(lbResult)
                Return lbResult
            ElseIf mnCanDispose = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Once set, the stored 1 or 2 takes precedence over the event for all later reads.
            mnCanDispose = If(value, 1, 2)
        End Set
    End Property

    Public Shared Property HTML5ZoomFactor As Integer
        'zoom factor for html5 preview
        Get
            ' A value of -1 means the setting has not been loaded yet. Afterwards the cached value
            ' is returned without touching the registry again.
            If mnHTML5ZoomFactor = -1 Then
                Dim loRegKey As RegistryKey = Nothing
                Try
                    loRegKey = RegCode.GetAppRegistryKey()
                    ' A missing registry entry defaults to 100, which is then stored as 99, so the
                    ' getter never returns exactly 100.
                    mnHTML5ZoomFactor = CInt(loRegKey.GetValue("HTML5ZoomFactor", "100"))
                    If mnHTML5ZoomFactor = 100 Then mnHTML5ZoomFactor = 99
                Catch

                Finally
                    If loRegKey IsNot Nothing Then
                        Try
                            loRegKey.Dispose()
                        Catch

                        End Try
                        loRegKey = Nothing
                    End If
                End Try
                ' If the registry read failed, the cache is still -1 here and is clamped up to 50,
                ' so a failed load yields a zoom factor of 50.
                If mnHTML5ZoomFactor < 50 Then
                    mnHTML5ZoomFactor = 50
                ElseIf mnHTML5ZoomFactor > 300 Then
                    mnHTML5ZoomFactor = 300
                End If
                'round up/down to nearest 5
                mnHTML5ZoomFactor = CInt(5D * Math.Round(CDec(mnHTML5ZoomFactor) / 5D, 0))
                ' Rounding can produce 100 again, for example from 98 through 102, so the
                ' 100-to-99 substitution is repeated after rounding.
                If mnHTML5ZoomFactor = 100 Then mnHTML5ZoomFactor = 99

            End If
            Return mnHTML5ZoomFactor
        End Get
        Set(value As Integer)
            ' The value is normalised the same way as on load: clamped to 50–300, rounded to a
            ' multiple of 5, with 100 turned into 99.
            mnHTML5ZoomFactor = value
            If mnHTML5ZoomFactor < 50 Then
                mnHTML5ZoomFactor = 50
            ElseIf mnHTML5ZoomFactor > 300 Then
                mnHTML5ZoomFactor = 300
            End If
            'round up/down to nearest 5
            mnHTML5ZoomFactor = CInt(5D * Math.Round(CDec(mnHTML5ZoomFactor) / 5D, 0))
            If mnHTML5ZoomFactor = 100 Then mnHTML5ZoomFactor = 99

            ' Only the normalised value is persisted. If the registry write fails, the cache still
            ' keeps the new value for the rest of the session.
            Dim loRegKey As RegistryKey = Nothing
            Try
                loRegKey = RegCode.GetAppRegistryKey()
                loRegKey.SetValue("HTML5ZoomFactor", mnHTML5ZoomFactor.ToString)
            Catch

            Finally
                If loRegKey IsNot Nothing Then
                    Try
                        loRegKey.Dispose()
                    Catch

                    End Try
                    loRegKey = Nothing
                End If
            End Try

        End Set
    End Property

    Public Shared Property LocalHostAlias As String
        Get
            ' Nothing means the value has not been read yet. Once loaded, even a defaulted value
            ' is cached.
            If msLocalHost IsNot Nothing Then Return msLocalHost

            Try
                Using loRegKey As RegistryKey = RegCode.GetAppRegistryKey()
                    msLocalHost = CStr(loRegKey.GetValue("PreviewLocalHost", "127.0.0.1"))
                End Using
            Catch

            End Try
            ' An empty registry value or a failed read both fall back to 127.0.0.1.
            If String.IsNullOrEmpty(msLocalHost) Then msLocalHost = "127.0.0.1"
            Return msLocalHost
        End Get
        Set(value As String)
            Dim loRegKey As RegistryKey = Nothing
            If String.IsNullOrEmpty(value) Then value = "127.0.0.1"
            Try
                loRegKey = RegCode.GetAppRegistryKey()
                loRegKey.SetValue("PreviewLocalHost", value, RegistryValueKind.String)
                ' The cache changes only after SetValue succeeds, so a failed write leaves the
                ' previous alias in effect.
                msLocalHost = value
            Catch

            Finally
                If loRegKey IsNot Nothing Then
                    Try
                        loRegKey.Dispose()
                    Catch

                    End Try
                    loRegKey = Nothing
                End If
            End Try
        End Set
    End Property

    Public Shared Property XPSPreviewer As Boolean
        Get
            If mnXPSPreviewer = 0 Then
                ' Without HTML5 support the XPS previewer is reported as off and cached as off,
                ' and the registry is never consulted.
                If Not HTML5Supported Then
                    mnXPSPreviewer = 2
                    Return False
                End If
                Try
                    Dim lsValue As String = Nothing
                    Using loRegKey As RegistryKey = RegCode.GetAppRegistryKey()
                        lsValue = CStr(loRegKey.GetValue("PreviewXPSPreviewer", "False"))
                    End Using
                    ' Only the exact string "True" turns it on, and doing so also records the
                    ' legacy previewer as off in the cache.
                    If lsValue = "True" Then
                        mnXPSPreviewer = 1
                        mnLegacyPreviewer = 2
                    End If
                Catch

                Finally
                    ' Any outcome other than on, including a read failure, is cached as off so the
                    ' registry is read only once.
                    If mnXPSPreviewer = 0 Then
                        'couldn't read registry or not set - assume it's not
                        mnXPSPreviewer = 2
                    End If
                End Try

            End If
            If mnXPSPreviewer = 1 Then Return True
            Return False
        End Get

        Set(value As Boolean)
            Dim loRegKey As RegistryKey = Nothing
            Try
                loRegKey = RegCode.GetAppRegistryKey()
                ' Turning XPS on also writes the legacy previewer off. Turning it off leaves the
                ' legacy setting untouched.
                If value Then
                    loRegKey.SetValue("PreviewLegacyPreviewer", "False", RegistryValueKind.String) 'legacy previewer off
                    loRegKey.SetValue("PreviewXPSPreviewer", "True", RegistryValueKind.String) 'XPS previewer on
                    mnLegacyPreviewer = 2
                    mnXPSPreviewer = 1
                Else
                    loRegKey.SetValue("PreviewXPSPreviewer", "False", RegistryValueKind.String) 'XPS previewer off
                    mnXPSPreviewer = 2
                End If
            Catch

                ' If the registry cannot be written, the cache reports XPS as off whatever value
                ' was requested.
                mnXPSPreviewer = 2
            Finally
                If loRegKey IsNot Nothing Then
                    Try
                        loRegKey.Dispose()
                    Catch

                    End Try
                    loRegKey = Nothing
                End If
            End Try
        End Set
    End Property

    Public Shared Property LegacyPreviewer As Boolean
        Get
            If mnLegacyPreviewer = 0 Then
                Try
                    Dim lsValue As String = Nothing
                    Using loRegKey As RegistryKey = RegCode.GetAppRegistryKey()
                        lsValue = CStr(loRegKey.GetValue("PreviewLegacyPreviewer", "False"))
                    End Using
                    ' Only the exact string "True" turns the legacy previewer on, and doing so
                    ' also records XPS as off in the cache.
                    If lsValue = "True" Then
                        mnLegacyPreviewer = 1
                        mnXPSPreviewer = 2 'legacy preview overrides xps previewer
                    End If
                Catch

                Finally
                    ' A read failure or a missing value is cached as off, which prevents repeated
                    ' registry reads.
                    If mnLegacyPreviewer = 0 Then
                        'couldn't read registry or not set - assume it's not
                        mnLegacyPreviewer = 2
                    End If
                End Try
            End If

            If mnLegacyPreviewer = 1 Then Return True
            Return False
        End Get

        Set(value As Boolean)
            Dim loRegKey As RegistryKey = Nothing
            Try
                loRegKey = RegCode.GetAppRegistryKey()
                ' Turning legacy on also writes XPS off. Turning it off does not re-enable XPS.
                If value Then
                    loRegKey.SetValue("PreviewLegacyPreviewer", "True", RegistryValueKind.String) 'legacy previewer on
                    loRegKey.SetValue("PreviewXPSPreviewer", "False", RegistryValueKind.String) 'xps previewer off
                    mnLegacyPreviewer = 1
                    mnXPSPreviewer = 2
                Else
                    loRegKey.SetValue("PreviewLegacyPreviewer", "False", RegistryValueKind.String) 'legacy previewer off
                    mnLegacyPreviewer = 2
                End If
            Catch
                ' A registry failure leaves the cache reporting the legacy previewer as off.
                mnLegacyPreviewer = 2
            Finally
                If loRegKey IsNot Nothing Then
                    Try
                        loRegKey.Dispose()
                    Catch

                    End Try
                    loRegKey = Nothing
                End If
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Setting or getting MustUseXPSViewer when XPSPreviewer is set to true already has no effect!
    ''' </summary>
    Public Property MustUseXPSViewer As Boolean
        Get
            ' Reading XPSPreviewer here may trigger its one-time registry load.
            If XPSPreviewer Then Return True
            Return mbMustUseXPSViewer
        End Get
        Set(value As Boolean)
            mbMustUseXPSViewer = value
        End Set
    End Property
    Public Property MustUseClassicViewer As Boolean
        Get
            Return mbMustUseClassicViewer
        End Get
        Set(value As Boolean)
            mbMustUseClassicViewer = value
            ' Changes only the shared caches and writes nothing to the registry, so every control
            ' in the process sees the legacy previewer as on.
            If value Then
                mnLegacyPreviewer = 1 'legacy previewer on
                mnXPSPreviewer = 2
            Else
                ' Resets the legacy, XPS and HTML5 caches to unread, so their next reads reload
                ' from the registry and the system check.
                mnLegacyPreviewer = 0
                mnXPSPreviewer = 0
                mnHTML5Support = 0
            End If
        End Set

    End Property

    Public Property MustUseQuickViewer As Boolean
        Get
            Return mbMustUseQuickViewer
        End Get
        Set(value As Boolean)
            mbMustUseQuickViewer = value
        End Set
    End Property

    Public Shared Property AdobePreviewer As String
        Get
            If String.IsNullOrEmpty(msAdobePreviewer) Then msAdobePreviewer = "Evlavel"
            Return msAdobePreviewer
        End Get
        Set(value As String)
            ' The assigned value is ignored, and the name is always Evlavel.
            msAdobePreviewer = "Evlavel"
        End Set
    End Property


    Public Property Pinned As Boolean
        Get
            Return mbPinned
        End Get
        Set(value As Boolean)
            ' The pin and unpin icons are swapped so that exactly one of them is visible at a
            ' time.
            mbPinned = value
            If value Then
                iPinSet.Visibility = Windows.Visibility.Collapsed
                iUnPin.Visibility = Windows.Visibility.Visible
            Else
                iUnPin.Visibility = Windows.Visibility.Collapsed
                iPinSet.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property
    Public Property ShowPinIcon As Boolean
        Get
            Return mbShowPinIcon
        End Get
        Set(value As Boolean)
            ' The flag is stored before the visibility update, so the getter reflects the request
            ' even if updating the element throws.
            mbShowPinIcon = value
            Try
                If value Then
                    gPin.Visibility = Windows.Visibility.Visible
                Else
                    gPin.Visibility = Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property ShowOpenIcon As Boolean
        Get
            Return mbShowOpenIcon
        End Get
        Set(value As Boolean)
            ' The flag is stored before the element update, whose exceptions are swallowed.
            mbShowOpenIcon = value
            Try
                If mbShowOpenIcon Then
                    gOpenDoc.Visibility = Windows.Visibility.Visible
                Else
                    gOpenDoc.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property ShowDockIcon As Boolean
        Get
            Return mbShowDockIcon
        End Get
        Set(value As Boolean)
            ' The flag is kept even if changing the dock element's visibility fails.
            mbShowDockIcon = value
            Try
                If mbShowDockIcon Then
                    gDock.Visibility = Windows.Visibility.Visible
                Else
                    gDock.Visibility = Windows.Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End Set
    End Property

    Public Property ShowSearchBox As Boolean
        Get
            Return mbShowSearchBox
        End Get
        Set(value As Boolean)
            ' The flag is recorded first, and any failure while updating the search box is
            ' ignored.
            mbShowSearchBox = value
            Try
                If mbShowSearchBox Then
                    gSearch.Visibility = Windows.Visibility.Visible
                Else
                    gSearch.Visibility = Windows.Visibility.Collapsed
                End If
            Catch
            End Try
        End Set
    End Property

    Public Property IsDocked As Boolean
        Set(value As Boolean)
            mbIsDocked = value
        End Set
        Get
            Return mbIsDocked
        End Get
    End Property
#End Region

#Region "General Functions"

    Public Sub Clear()

        tbDocumentName.Text = ""

        Dim loBrowser As WPFBrowser
        Dim lnIndex As Integer
        ' The index advances only for children that are not browsers, because RemoveAt shifts
        ' later children down. For children [A, browser, C], index 0 skips A, index 1 removes the
        ' browser, and C, now at index 1, is checked next.
        Do Until lnIndex >= gPreview.Children.Count
            loBrowser = TryCast(gPreview.Children(lnIndex), WPFBrowser)
            Dim loElement As Windows.UIElement = gPreview.Children(lnIndex)
            If loBrowser Is Nothing Then
                lnIndex += 1
            Else
                gPreview.Children.RemoveAt(lnIndex)
                ' Disposal errors are swallowed so that the remaining children are still
                ' processed.
                Try
                    If loBrowser IsNot Nothing Then loBrowser.Dispose()
                Catch

                End Try
                loBrowser = Nothing
            End If

        Loop

        ' Collapses the not-found, timed-out, multimedia and not-possible panels along with both
        ' viewers, leaving only non-browser children of gPreview in place.
        gNotFound.Visibility = Windows.Visibility.Collapsed
        gTimedOut.Visibility = Windows.Visibility.Collapsed
        gMultiMedia.Visibility = Windows.Visibility.Collapsed
        gPreviewNotPossible.Visibility = Windows.Visibility.Collapsed

        oEvlavelViewer.Visibility = Windows.Visibility.Collapsed
        oDocViewer.Visibility = Windows.Visibility.Collapsed

    End Sub


#End Region

    Private Sub PlayURI()
        ' Plays the URI held in moURIToPlay on the VLC player's media player.
        vlcPlayer.SourceProvider.MediaPlayer.Play(moURIToPlay)
    End Sub

End Class
